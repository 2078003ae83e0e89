' Handles edits to the invoice grid fgINV and the check grid fg1: it renumbers a run of invoices,
' sets a remark, card type, BNo or VIPNo, and exports the invoice grid to a CSV file. Each handler
' takes the selected grid row and asks for input through a dialog. It then runs an UPDATE through
' FitsDB.goFC.Execute, keyed on RNo for invoices or CheckNo for checks. Finally it reloads the one
' changed row or, after renumbering, the whole grid. The handlers reuse vSQL and vRecAffected,
' which are declared outside them. Each handler sends runtime errors to ErrorProc and leaves
' through ExitHandler.
Partial Public Class fmAP220
    Inherits System.Windows.Forms.Form

#Region "修改發票號碼"
    ''' <summary>
    ''' Renumbers the invoices below the selected row so they run consecutively from the selected
    ''' number. It stops at the first row whose POSID differs, then reloads every invoice for the
    ''' processing date.
    ''' </summary>
    Private Sub cmdInvNoAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdInvNoAdd.Click
        On Error GoTo ErrorHandler
        Dim vMsg As String = ""
        Dim vMsgTitle As String = ""
        Dim vUserID As Object
        Dim vRow As Object
        Dim vCheckNo As Object
        Dim vInvNo As Object
        Dim vRowInvNo As Object
        Dim vOldInvNo As Object
        Dim vCnt As Object = 0
        Dim vRowPOSID As Object
        Dim vInvSeq As Object
        Dim vSelPOSID As Object
        Dim vRowRNo As Object
        Dim vUpdDate As Object
        vRow = fgINV.Row
        ' Row 0 is the header row, so a row below 1 means no invoice is selected.
        If vRow < 1 Then
            vMsg = _T("請先點選要修改的發票..", "")
            DisplblMsg(lblMsg, vMsg, 0)
            Exit Sub
        End If
        ' The last row has no rows after it to renumber.
        If vRow = fgINV.Rows - 1 Then
            vMsg = _T("這是最後一張發票..", "")
            DisplblMsg(lblMsg, vMsg, 0)
            Exit Sub
        End If
        ' Column 0 holds RNo, the key each UPDATE uses, and column 14 holds the POSID that limits
        ' the run.
        vRowRNo = fgINV(vRow, CLng(0))
        vInvNo = fgINV(vRow, FGInv_InvNo)
        vCheckNo = fgINV(vRow, FGInv_CheckNo)
        vSelPOSID = fgINV(vRow, CLng(14))
        ' The last 8 characters are the numeric sequence, and the first 2 characters are reused as
        ' the prefix of every new number.
        vInvSeq = RightFS(vInvNo, 8)
        vUserID = fgINV(vRow, FGInv_UserID)
        vUpdDate = fgINV(vRow, CLng(16))
        vMsg = _T("選取發票:", "") & vInvNo & vbCrLf
        vMsg = vMsg & _T("確定要將以下的發票資料全部依此號碼編流水號?", "")
        If Not frmSure.ShowMsg(vMsg, "", True) Then Exit Sub
        WriteAPLog(App.EXEName, _T("發票號碼調整", ""), vSelPOSID & _T("發票號碼:", "") & vInvNo, Nothing)
        ' vRow is reused as the loop counter and starts after the selection. The grid is loaded in
        ' InvNo order, so later rows are the following numbers.
        For vRow = vRow + 1 To fgINV.Rows - 1
            vRowRNo = fgINV(vRow, CLng(0))
            vRowPOSID = fgINV(vRow, CLng(14))
            vRowInvNo = fgINV(vRow, CLng(2))
            ' At the first row from another POSID, the loop reports how many rows it has changed
            ' so far and stops, so no other POSID's invoices are renumbered.
            If vRowPOSID <> vSelPOSID Then
                vMsg = _T("已調整", "") & vCnt & _T("筆資料", "") & vbCrLf
                vMsg = vMsg & _T("->發票:", "") & vRowInvNo & _T("的POSID不同, 停止往下調整", "")
                frmSure.ShowMsg(vMsg, "", "N", "", "")
                Exit For
            End If
            vOldInvNo = vRowInvNo
            ' Each row gets one more than the previous new number, whatever its old number was.
            ' For example, selecting AB00001234 makes the next rows AB00001235 and then
            ' AB00001236.
            vInvSeq = ValFS(vInvSeq) + 1
            vRowInvNo = LeftFS(vInvNo, 2) & FormatFS(vInvSeq, "00000000")
            vSQL = "UPDATE INVOICE SET InvNo = " & QuotStr(CStr(vRowInvNo), False)
            vSQL = vSQL & " , UpdDate = " & gGetDate
            vSQL = vSQL & " WHERE RNo = " & vRowRNo
            FitsDB.goFC.Execute(vSQL, vRecAffected)
            ' vCnt adds the rows the database reports as changed, not the rows visited.
            vCnt = vCnt + ValFS(vRecAffected)
        Next

        WriteAPLog(App.EXEName, _T("發票號碼調整", ""), vInvNo & _T("以下共:", "") & vCnt & _T("筆自動編流水號", ""), Nothing)

        vMsg = _T("已調整", "") & vCnt & _T("筆資料", "") & vbCrLf
        frmMsg.ShowMsg(vMsg, "", False)

        vSQL = mvSQLINVOICE
        ' When the processing date is gOPDate, invoices with a null OPDate are listed as well.
        If txtProcDate.Text = gOPDate Then
            vSQL = vSQL & "  WHERE OPDate is Null "
            vSQL = vSQL & "     OR OPDate  = " & FitsDB.goFC.QuotDate(txtProcDate.Text)
        Else
            vSQL = vSQL & "  WHERE OPDate  = " & FitsDB.goFC.QuotDate(txtProcDate.Text)
        End If
        vSQL = vSQL & "  ORDER BY InvNo"
        ' The whole grid is reloaded because many rows may have new numbers and a new InvNo order.
        FGLoad(fgINV, vSQL)
ExitHandler:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("cmdInvNoAdd_Click")
        GoTo ExitHandler
        Resume Next
    End Sub
    ''' <summary>
    ''' Asks for a card number and writes a Remark and a CardType to the selected invoice.
    ''' </summary>
    Private Sub cmdUpdateINVremark_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdateINVremark.Click
        On Error GoTo ErrorHandler
        Dim vMsg As String = ""
        Dim vMsgTitle As String = ""
        Dim vRow As Object
        Dim vCardNo As String
        Dim vRemark As String
        Dim vCardType As Object
        Dim vTmpRow As Object
        vRow = fgINV.Row
        If vRow < 1 Then
            vMsg = _T("請先點選要修改的發票..", "")
            DisplblMsg(lblMsg, vMsg, 0)
            Exit Sub
        End If
        vRemark = ""
        vCardNo = ""
        If frmANumKey.ShowInput2(vRemark, _T("請輸入信用卡號", ""), "") = True Then
            ' An empty entry gives the default credit card remark, and 1 to 3 characters are kept
            ' as the remark. Four or more characters are treated as a card number: for example,
            ' 1234 becomes the remark C/N:1234 and also sets vCardNo.
            Select Case Len(vRemark)
                Case 0
                    vRemark = _T("信用卡", "")
                Case Is < 4
                    vRemark = vRemark
                Case Else
                    vCardNo = vRemark
                    vRemark = "C/N:" & vRemark
            End Select
        Else
            vRemark = ""
        End If
        ' The card type comes only from vCardNo, which is set only for entries of 4 or more
        ' characters.
        vCardType = GetCreditCardType(vCardNo)
        vTmpRow = fgINV(vRow, FGInv_RNo)
        vSQL = "UPDATE INVOICE SET Remark = " & QuotStr(vRemark, False)
        vSQL = vSQL & " , CardType = " & QuotStr(vCardType, False)
        vSQL = vSQL & " , UpdDate = " & gGetDate
        vSQL = vSQL & " WHERE RNo = " & vTmpRow
        FitsDB.goFC.Execute(vSQL, vRecAffected)
        ' The single row is reloaded only when exactly one invoice was updated.
        If vRecAffected = 1 Then
            vSQL = mvSQLINVOICE
            vSQL = vSQL & "  WHERE RNo = " & vTmpRow
            FGLoadRow(fgINV, vSQL, False)
        End If
ExitHandler:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("cmdUpdateINVremark_Click")
        GoTo ExitHandler
        Resume Next
    End Sub
    ''' <summary>
    ''' Lets the user pick a CardType code from xxCODE and writes it to the selected invoice.
    ''' </summary>
    Private Sub cmdUpdateCardType_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdateCardType.Click
        On Error GoTo ErrorHandler
        Dim vMsg As String = ""
        Dim vMsgTitle As String = ""
        Dim vRs As FitsRS
        Dim vCardType As String
        Dim vSelText As String
        Dim vRNo As Object
        Dim vRow As Object
        Dim vCardNo As Object
        vRow = fgINV.Row
        If vRow < 1 Then
            Exit Sub
        End If
        vCardType = ""
        vSelText = ""
        vSQL = "Select Code From xxCODE "
        vSQL = vSQL & " WHERE CodeType = 'CardType' Order BY Code "
        vRs = FitsDB.goFC.Execute(vSQL)
        ' When no CardType codes exist, a message is shown and nothing is changed.
        If vRs.EOF = True Then
            vMsg = _T("卡別代碼未建檔", "")
            frmMsg.ShowMsg(vMsg, 7, False)
            Exit Sub
        End If
        ' Cancelling the pick leaves the invoice unchanged.
        If frmCombo.PickRST(vRs, vCardType, "", "", "") = False Then
            vCardType = ""
            Exit Sub
        End If
        ' ValFS makes RNo numeric, so the WHERE clause gets a number literal.
        vRNo = ValFS(fgINV(vRow, FGInv_RNo))
        vCardNo = fgINV(fgINV.Row, FGInv_CheckNo)
        vSQL = "UPDATE INVOICE SET CardType = " & QuotStr(vCardType, False)
        vSQL = vSQL & " , UpdDate = " & gGetDate
        vSQL = vSQL & " WHERE RNo = " & vRNo
        FitsDB.goFC.Execute(vSQL, vRecAffected)
        If vRecAffected = 1 Then
            vSQL = mvSQLINVOICE
            vSQL = vSQL & "  WHERE RNo = " & vRNo
            FGLoadRow(fgINV, vSQL, False)
        End If

ExitHandler:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("cmdUpdateCardType_Click")
        GoTo ExitHandler
        Resume Next
    End Sub

    ''' <summary>
    ''' Exports fgINV to a comma-separated file whose default name carries the processing date in
    ''' YYYYMMDD form.
    ''' </summary>
    Private Sub cmdSaveInv_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSaveInv.Click
        On Error GoTo ErrorHandler
        Dim vMsg As String = ""
        Dim vMsgTitle As String = ""
        Dim vFile As String
        Dim vDate As Object
        vDate = FormatFS(txtProcDate.Text, "YYYYMMDD")
        Dim saveFileDialog1 As New SaveFileDialog()

        saveFileDialog1.InitialDirectory = App.Path & "\..\DAT"
        saveFileDialog1.FileName = _T("發票檔_", "") & vDate & ".CSV"
        saveFileDialog1.RestoreDirectory = True

        If saveFileDialog1.ShowDialog() = DialogResult.OK Then
            vFile = saveFileDialog1.FileName
        Else
            Exit Sub
        End If
        ' FixedRows is set to 0 only for the save and then set back to 1. ExitHandler sets it to 1
        ' again, so an error in SaveGrid does not leave the grid without its fixed header row.
        fgINV.FixedRows = 0
        fgINV.SaveGrid(vFile, C1.Win.C1FlexGrid.FileFormatEnum.TextComma)
        fgINV.FixedRows = 1

        vMsg = _T("存入:", "") & vFile & _T(" - EXCEL資料檔", "")
        DisplblMsg(lblMsg, vMsg, 0)
ExitHandler:
        On Error Resume Next
        fgINV.FixedRows = 1
        Exit Sub
ErrorHandler:
        ErrorProc("cmdSaveInv_Click")
        GoTo ExitHandler
        Resume Next
    End Sub

    ''' <summary>
    ''' Stores the entered text as BNo on the selected invoice and reloads that row.
    ''' </summary>
    Private Sub cmdUpdateBNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdateBNo.Click
        On Error GoTo ErrorHandler
        Dim vMsg As String = ""
        Dim vMsgTitle As String = ""
        Dim vCheckNo As String
        Dim vRNo As Integer

        Dim vRow As Integer
        vRow = fgINV.Row
        If vRow < 1 Then
            Exit Sub
        End If
        Dim vTmp As String
        vTmp = ""
        vCheckNo = fgINV(vRow, FGInv_CheckNo)

        ' Cancelling ends the handler before any update.
        If frmANumKey.ShowInput2(vTmp, "請輸入統編", "") = False Then Exit Sub
        ' RNo is converted to Integer, so a cell value outside Integer range goes to ErrorProc.
        vRNo = Convert.ToInt32(ValFS(fgINV(vRow, FGInv_RNo)))
        vSQL = "UPDATE INVOICE SET BNo = " & QuotStr(vTmp, False)
        vSQL = vSQL & " , UpdDate = " & gGetDate
        vSQL = vSQL & " WHERE RNo = " & vRNo
        FitsDB.goFC.Execute(vSQL, vRecAffected)

        If vRecAffected = 1 Then
            vSQL = mvSQLINVOICE
            vSQL = vSQL & "  WHERE RNo = " & vRNo
            FGLoadRow(fgINV, vSQL, False)
        End If
        ' Only when gvCustApp is CSCLUB is the same value also copied to custno of the check that
        ' shares the invoice's CheckNo, and then logged. This step runs even when the invoice
        ' UPDATE changed no row.
        If gvCustApp = "CSCLUB" Then
            vSQL = "UPDATE ocheck set custno = " & QuotStr(vTmp, False)
            vSQL = vSQL & " , UpdDate = " & gGetDate
            vSQL = vSQL & " WHERE checkno = " & QuotStr(vCheckNo, False)
            FitsDB.goFC.Execute(vSQL)
            WriteLog(gPOSID & "_修改統編:" & vTmp & "/帳單號:" & vCheckNo)
        End If
ExitHandler:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("cmdUpdateBNo_Click")
        GoTo ExitHandler
        Resume Next
    End Sub
    ''' <summary>
    ''' Reloads the single fg1 row for one CheckNo, using msSQLOCHECK and a local vSQL.
    ''' </summary>
    Private Sub RefreshFg1Row(ByVal pvCheckNo As String)
        On Error GoTo ErrorHandler
        Dim vSQL As String = ""
        vSQL = msSQLOCHECK
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
        FGLoadRow(fg1, vSQL, False)
ExitHandler:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("fmOPQuery_RefreshFg1Row")
        GoTo ExitHandler
        Resume Next
    End Sub
    ''' <summary>
    ''' Writes an entered VIPNo to the check selected in fg1, then reloads that row.
    ''' </summary>
    Private Sub cmdVIPNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdVIPNo.Click
        On Error GoTo ErrorHandler
        Dim vMsg As String = ""
        Dim vMsgTitle As String = ""
        Dim vRNo As Object
        Dim vCheckNo As Object
        Dim vTmp As String
        Dim vTranID As Object
        Dim vLoyaltyPoint As Object
        If fg1.Row < 1 Then
            vMsg = _T("請先點選單號", "")
            DisplblMsg(lblMsg, vMsg, 0)
            Exit Sub
        End If
        vRNo = fg1(fg1.Row, FG1_OPDate)
        vTranID = fg1(fg1.Row, FG1_BillTime)
        vCheckNo = fg1(fg1.Row, FG1_CheckNo)
        vLoyaltyPoint = ValFS(fg1(fg1.Row, fg1_CheckAmt))
        vTmp = ""
        ' On cancel no update runs, but the row is still refreshed below.
        If frmANumKey.ShowInput2(vTmp, _T("請輸入會員編號", ""), "") = True Then
            vSQL = "UPDATE OCHECK SET VIPNo = " & QuotStr(vTmp, False)
            vSQL = vSQL & " , UpdDate = " & gGetDate
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(vCheckNo, False)
            FitsDB.goFC.Execute(vSQL)


        End If
        RefreshFg1Row(vCheckNo)

ExitHandler:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("cmdVIPNo_Click")
        GoTo ExitHandler
        Resume Next
    End Sub
#End Region

End Class
