' Holds a version string and three empty string settings, which are set before the constructor
' builds the controls and calls initForm.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB

Partial Public Class fmAP301
    Inherits System.Windows.Forms.Form

    Private msVER_ID As String = "U.250729"

    Private mvWithKPTypeK As String = ""

    Private mvShiftReportByPOSID As String = ""
    Private mvShiftReportItemSum As String = ""

    Public Sub New()
        InitializeComponent()
        ' Runs after InitializeComponent, so the designer controls already exist when it is
        ' called.
        initForm()
    End Sub

End Class
