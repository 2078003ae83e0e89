Option Strict Off
Option Explicit On

''' <summary>
''' Yes/No question, used through its default instance: frmSure.ShowMsg(msg[, title[, flag[, yes
''' caption[, no caption]]]]). The frmMsg box with the buttons cmdYes (是, answers True) and cmdNo
''' (否, Esc or the close box, answers False).
''' </summary>
Public Class frmSure
    Inherits frmMsg

    Public Sub New()
        MyBase.New()
        cmdOK.Name = "cmdYes"
        cmdCancel.Name = "cmdNo"
        Name = "frmSure"
    End Sub

    ''' <summary>
    ''' True = yes. pvFlag True/"Y" (or left out) puts the focus on yes, False/"N" on no.
    ''' A text other than "Y"/"N"/"" in pvFlag is the (msg, title, yes caption, no caption) form
    ''' of the bank choice in fmEDC.ECR2Sale.vb/fmEDC.CardSale.vb: then the 3rd and 4th arguments
    ''' are the captions.
    ''' </summary>
    Public Shadows Function ShowMsg(ByVal psMsg As String, Optional ByVal psTitle As Object = "", Optional ByVal pvFlag As Object = True, Optional ByVal psYesText As String = "", Optional ByVal psNoText As String = "") As Boolean
        Dim lsFlag As String
        lsFlag = UCase(CStr(pvFlag))
        If TypeOf pvFlag Is String AndAlso lsFlag <> "Y" AndAlso lsFlag <> "N" AndAlso lsFlag <> "" Then
            psNoText = psYesText
            psYesText = pvFlag
            lsFlag = "Y"
        End If
        If psYesText = "" Then psYesText = _T("是", "")
        If psNoText = "" Then psNoText = _T("否", "")
        ShowMsg = ShowBox(psMsg, psTitle, psYesText, psNoText, lsFlag <> "N" AndAlso lsFlag <> "FALSE")
    End Function

End Class
