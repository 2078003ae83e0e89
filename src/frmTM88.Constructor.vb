' Constructs the form by running designer setup, then initForm; Exit hides it instead of closing,
' and load errors go to ErrorProc.
Imports ADODB
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    Dim miKPortLineSpace As Integer = 110

    Public Sub New()
        InitializeComponent()
        ' Runs after InitializeComponent, so the form's controls already exist when initForm runs.
        initForm()
    End Sub

    Private Sub cmdExit_Click(sender As System.Object, e As System.EventArgs) Handles cmdExit.Click
        Me.Hide()
    End Sub

    Private Sub frmTM88II_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        On Error GoTo L0
        Exit Sub
L0:
        ErrorProc("Form_Load")
        Exit Sub
        Resume Next
    End Sub
End Class
