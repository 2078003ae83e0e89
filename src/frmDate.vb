Option Strict Off
Option Explicit On

''' <summary>
''' Date picker, used through its default instance: If frmDate.PickDate([start date, ""]) Then
''' x = frmDate.DatePicked. A calendar (calDate) with cmdOK (True) and cmdCancel (Esc, close box:
''' False). The form is only hidden after ShowDialog, so DatePicked stays readable.
''' </summary>
Public Class frmDate
    Inherits System.Windows.Forms.Form

    Friend WithEvents calDate As System.Windows.Forms.MonthCalendar
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button

    ''' <summary>The date picked by the last PickDate that answered True, in gCalendar format.</summary>
    Public DatePicked As String = ""

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.calDate = New System.Windows.Forms.MonthCalendar()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'calDate
        '
        Me.calDate.Location = New System.Drawing.Point(20, 15)
        Me.calDate.MaxSelectionCount = 1
        Me.calDate.Name = "calDate"
        Me.calDate.TabIndex = 0
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdOK.ForeColor = System.Drawing.Color.Black
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(100, 43)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Text = _T("確定", "")
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdCancel.ForeColor = System.Drawing.Color.Black
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(100, 43)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = _T("取消", "")
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'frmDate
        '
        Me.AcceptButton = Me.cmdOK
        Me.CancelButton = Me.cmdCancel
        Me.BackColor = System.Drawing.Color.FromArgb(255, 224, 192)
        Me.Controls.Add(Me.calDate)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDate"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = _T("請選擇日期", "")
        Me.TopMost = True
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Shows the calendar at psStartDate (today when it is no date). True: DatePicked = the
    ''' chosen day; False: cancelled, DatePicked "". psX is passed as "" and changes nothing.
    ''' </summary>
    Public Function PickDate(Optional ByVal psStartDate As String = "", Optional ByVal psX As String = "") As Boolean
        On Error GoTo ErrHand
        PickDate = False
        DatePicked = ""
        If IsDate(psStartDate) Then calDate.SetDate(CDate(psStartDate)) Else calDate.SetDate(Today)
        ClientSize = New Size(calDate.Width + 40, calDate.Height + 90)
        cmdOK.Location = New Point(ClientSize.Width \ 2 - 110, calDate.Bottom + 20)
        cmdCancel.Location = New Point(ClientSize.Width \ 2 + 10, calDate.Bottom + 20)
        ActiveControl = calDate
        ' Mono keeps the last answer of a reused form until it is cleared.
        DialogResult = System.Windows.Forms.DialogResult.None
        If ShowDialog() <> System.Windows.Forms.DialogResult.OK Then GoTo EndFunc
        DatePicked = Format(calDate.SelectionStart, gCalendar)
        PickDate = True
EndFunc:
        Exit Function
ErrHand:
        ErrorProc("PickDate")
        Resume EndFunc
    End Function

End Class
