' Voids the invoice on the grid's selected row after a chain of guards: the row must have no
' delete mark, must pass the e-invoice POS and business-date checks, must not be deleted, must
' have a check number, and for some customer app codes must belong to the current operating day.
' When cmdUpdate.Tag is "REDOTXN" the prompt changes, the transaction is saved to a temp file
' first, and False instead of True goes to InvoiceVoid as its second argument. After a successful
' void only that row is reloaded and an external notifier is started if present.
Imports ADODB

Partial Public Class fmAP220
    Inherits System.Windows.Forms.Form

    Private Sub cmdUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdate.Click
        On Error GoTo ERR_PROC
        Dim mvMSG, mvDiscCheckNo As String
        Dim mvVoidCheck As Boolean

        Dim mvBNO, mvINVNO, mvCheckNo, mvDelMark, mvUpdDate, mvInvType As String
        Dim mvInvoiceID As Object
        Dim mvInvFormat As String = GetSetting("BK3", "IP", "InvPrintType", "")

        Dim mvUserID, mvInvAmt As String
        Dim mvPOSID As Object
        Dim mvBDate As String
        Dim mvRptFlag As Object
        Dim mvRNO As Integer

        ' Rows below 1 are not data rows, so the handler returns before it disables the form or
        ' touches cmdUpdate.Tag.
        If fgINV.Row < 1 Then
            Exit Sub
        End If

        mvRNO = fgINV.Item(fgINV.Row, FGInv_RNo)
        mvBDate = fgINV.Item(fgINV.Row, FGInv_OPDate)
        ' An empty operating date on the row falls back to txtProcDate, and this date then drives
        ' the e-invoice prefix check and the notifier text.
        If mvBDate = "" Then
            mvBDate = txtProcDate.Text
        End If

        mvDelMark = fgINV.Item(fgINV.Row, FGInv_DelMark)
        mvINVNO = fgINV.Item(fgINV.Row, FGInv_InvNo)
        mvBNO = fgINV.Item(fgINV.Row, FGInv_BNo)
        mvCheckNo = fgINV.Item(fgINV.Row, FGInv_CheckNo)
        mvInvAmt = fgINV.Item(fgINV.Row, FGInv_InvAmt)
        mvUserID = fgINV.Item(fgINV.Row, FGInv_UserID)
        mvUpdDate = fgINV.Item(fgINV.Row, FGInv_UpdDate)
        mvInvoiceID = fgINV.Item(fgINV.Row, FGInv_InvNo)

        ' Any non-empty delete mark counts as already voided; jumping to EXIT_SUB still clears
        ' cmdUpdate.Tag.
        If mvDelMark <> "" Then
            mvMSG = _T("本發票已作廢", "")
            frmMsg.ShowMsg(mvMSG)

            GoTo EXIT_SUB
        End If

        mvPOSID = fgINV.Item(fgINV.Row, FGInv_POSID)
        If bmBK3.gvUseInvE = "Y" Then
            If Not InvE_CheckPOSID(mvPOSID) Then
                GoTo EXIT_SUB
            End If
            ' The first six characters of an e-invoice check number must equal the business date
            ' formatted as YYMMDD, so a row whose business date was changed afterwards is refused
            ' here.
            If LeftFS(mvCheckNo, 6) <> FormatFS(mvBDate, "YYMMDD") Then
                mvMSG = _T("本發票已修改過營業日, 無法由POS作廢!", "")
                frmMsg.ShowMsg(mvMSG)
                GoTo EXIT_SUB
            End If
        End If

        If mvINVNO = "XX" Then
            mvMSG = _T("本發票已刪除", "")
            frmMsg.ShowMsg(mvMSG)

        ElseIf mvCheckNo = "" Or mvINVNO = "XX" Then
            mvMSG = _T("帳單號碼錯誤", "")
            frmMsg.ShowMsg(mvMSG)

        Else
            ' For the listed customer app codes, the processing date must equal gOPDate.
            Select Case bmBK3.gvCustApp
                Case "DRADAVEX", "LYST", "LYSD", "LY9Y", "LYCK", "LYSG", "LY9T", "LYSL"
                    If txtProcDate.Text <> bmBK3.gOPDate Then
                        mvMSG = _T("非當日帳務, 無法作廢發票", "")
                        frmMsg.ShowMsg(mvMSG)
                        GoTo EXIT_SUB
                    End If
            End Select

            mvMSG = _T("發票號碼:", "") & mvINVNO & vbCrLf
            mvMSG = mvMSG & _T("交易編號:", "") & mvCheckNo & vbCrLf
            mvMSG = mvMSG & _T("請確定是否要作廢此筆交易?", "")
            If cmdUpdate.Tag = "REDOTXN" Then
                mvMSG = _T("發票號碼:", "") & mvINVNO & vbCrLf
                mvMSG = mvMSG & _T("帳單號碼:", "") & mvCheckNo & vbCrLf
                mvMSG = mvMSG & _T("是否要作廢此筆發票號碼?", "")
            End If

            If Not frmSure.ShowMsg(mvMSG) Then
                GoTo EXIT_SUB
            End If

            If cmdUpdate.Tag = "REDOTXN" Then
                ' A failed temp-file save is shown and logged but does not stop the void.
                If bmBK3.TxnTmpFileSave(mvBDate, mvCheckNo) = False Then
                    mvMSG = _T("產生TxnTmp_", "") & bmBK3.gPOSID & ".txt" & _T("失敗", "")
                    frmMsg.ShowMsg(mvMSG)

                    WriteAPLog(App.EXEName, _T("作廢重開"), mvMSG)
                End If
            End If

            ' The form stays disabled with a wait cursor until EXIT_SUB restores it. DoEvents lets
            ' the screen repaint before the slow work starts.
            Me.Enabled = False
            Me.Cursor = Cursors.WaitCursor
            DoEvents()

            ' Tickets are cancelled before the invoice, and a ticket failure aborts while the
            ' invoice is still untouched.
            If mvVoidTK = "Y" Then
                If Not VoidTK(mvCheckNo) Then
                    mvMSG = "票券取消失敗,無法作廢發票!"
                    frmMsg.ShowMsg(mvMSG)
                    GoTo EXIT_SUB
                End If
            End If

            If cmdUpdate.Tag = "REDOTXN" Then
                mvVoidCheck = False
            Else
                mvVoidCheck = True
            End If

            WriteLog(_T("cmdUpdate.發票作廢, 發票號碼:", "") & mvInvoiceID)
            ' On success only this row is re-queried by RNo, so the grid shows the new state. On
            ' failure the attempt is logged and the notifier is skipped.
            If InvoiceVoid(mvInvoiceID, mvVoidCheck) Then
                vSQL = mvSQLINVOICE
                vSQL = vSQL & "  WHERE RNo = " & mvRNO
                FGLoadRow(fgINV, vSQL)

                WriteAPLog(App.EXEName, _T("發票作廢"), _T("發票號碼:", "") & mvInvoiceID)

            Else
                WriteAPLog(App.EXEName, _T("發票作廢失敗"), _T("發票號碼:", "") & mvInvoiceID)
                GoTo EXIT_SUB
            End If

            If FileExists("C:\GoBK\notify.exe") Then
                mvMSG = "營業日:" & mvBDate
                mvMSG = mvMSG & vbCrLf & "發票作廢:" & mvInvoiceID
                ' The notifier gets the store ID and the message as one argument, separated by
                ' CRLF.
                StartProg("C:\GoBK\notify.exe", bmBK3.gStoreID & vbCrLf & mvMSG)
            End If

        End If

EXIT_SUB:
        ' Cleanup runs on every path, including errors. Resume Next keeps a cleanup error from
        ' re-entering ERR_PROC.
        On Error Resume Next

        cmdUpdate.Tag = ""
        Me.Enabled = True
        Me.Cursor = Cursors.Default
        Exit Sub

ERR_PROC:
        ErrorProc("cmdUpdate_Click")
        ' Resume clears the error and routes through the cleanup, so the form is always
        ' re-enabled.
        Resume EXIT_SUB
    End Sub

    Public Function InvE_CheckPOSID(ByVal pvPOSID As Object) As Boolean
        On Error GoTo ERR_PROC
        Dim mvMSG As String

        ' Setting False first means the error path also returns False.
        InvE_CheckPOSID = False
        ' An e-invoice may only be changed on the POS that issued it.
        If pvPOSID <> bmBK3.gPOSID Then
            mvMSG = _T("電子發票必需在同一台POS機上作異動處理", "")
            frmMsg.ShowMsg(mvMSG)

        Else
            InvE_CheckPOSID = True
        End If

EXIT_FUNC:
        On Error Resume Next
        Exit Function

ERR_PROC:
        ErrorProc("InvE_CheckPOSID")
        Resume EXIT_FUNC
        Return InvE_CheckPOSID
    End Function

    ''' <summary>
    ''' Runs ProcInvE_Disc, then starts InvPost.exe and writes a VCardLog record with zero points.
    ''' The record stores the invoice number as CardNo, the original check as Remark and the
    ''' allowance check as RefCheckNo. The result is True only after AddNew succeeds.
    ''' </summary>
    Private Function InvE_Disc(ByVal psInvNo As String, ByVal psDiscCheckNo As String, ByVal psCheckNo As String) As Boolean
        On Error GoTo ERR_PROC

        InvE_Disc = False
        If Not ProcInvE_Disc(psInvNo, psDiscCheckNo, psCheckNo, True) Then
            WriteLog(bmBK3.gPOSID & "_ProcInvE_Disc err.")
            GoTo EXIT_FUNC
        End If

        ' InvPost.exe is launched only after ProcInvE_Disc has reported success.
        StartProg("InvPost.exe")

        Dim oVCard As New VCardLog
        oVCard.TxnType = _T("發票折讓", "")
        oVCard.Remark = psCheckNo
        oVCard.CardNo = psInvNo
        oVCard.POSID = bmBK3.gPOSID
        oVCard.TxnPoint = 0
        oVCard.RefCheckNo = psDiscCheckNo
        oVCard.TxnDate = bmBK3.gOPDate
        oVCard.TxnDept = bmBK3.gStoreID
        oVCard.UserID = gUserID
        oVCard.AddNew(FitsDB.goFC)

        InvE_Disc = True

EXIT_FUNC:
        On Error Resume Next
        Exit Function

ERR_PROC:
        ErrorProc("InvE_Disc")
        Resume EXIT_FUNC
    End Function


End Class
