' Handles the grids, buttons and stored-value card reversals on a partial form class. The three
' grid click handlers set the shared mvCheckNo and vMsg and show them in lblMsg, and fgINV also
' shows the invoice's CarrierCode line. The two card buttons check the selected fgVCardLog row and
' call VoidVCardLog, which fills bmSVC input data and sends it through ProcSVC. After a reversal
' succeeds, the grid is reloaded from msSQLVCARDLOG for txtProcDate. Most methods use the shared
' vSQL, so each query must run before the next method that changes it.
Imports VB = Microsoft.VisualBasic

Partial Public Class fmAP220
    Inherits System.Windows.Forms.Form

    Private Sub fgINV_Click(sender As System.Object, e As System.EventArgs) Handles fgINV.Click
        On Error GoTo L1
        Dim lvRow As Object
        ' Row 0 is the header row, so only rows from 1 up are data; mvCheckNo and vMsg are
        ' form-level and stay set for the later handlers.
        lvRow = fgINV.Row
        If lvRow < 1 Then GoTo L0
        If lvRow > 0 Then
            mvCheckNo = fgINV.Item(lvRow, FGInv_CheckNo)
            vMsg = _T("結帳單號:", "") & mvCheckNo
            lblMsg.Text = vMsg
        End If

        Dim rsBCR As FitsRS
        Dim lvInvNo As String
        Dim lvSQL As String
        lvInvNo = fgINV.Item(CInt(lvRow), FGInv_InvNo)
        Dim lvCardNo As String = ""
        ' The carrier is read from the InvE line whose LineType is 'CarrierCode'; with no such
        ' row, lvCardNo stays empty and the label keeps only the check text.
        lvSQL = "select LineText from InvE"
        lvSQL = lvSQL & " where invno = " & QuotStr(lvInvNo, False)
        lvSQL = lvSQL & " and linetype = 'CarrierCode' "
        rsBCR = goFC.Execute(lvSQL, 0)
        If Not rsBCR.EOF Then
            lvCardNo = rsBCR.Item("LineText") & ""
        End If
        If lvCardNo <> "" Then
            ' The carrier text is added to vMsg, which was set above, so it shows after the check
            ' number.
            lblMsg.Text = vMsg & " 載具號碼:" & lvCardNo
        End If
L0:
        On Error Resume Next
        Exit Sub
L1:
        ' ErrorProc reports the failure, then Resume Next goes on at the statement after the one
        ' that failed.
        ErrorProc("fmAP220_fgINV_Click")
        Resume Next
    End Sub
    Private Sub fg2_Click(sender As System.Object, e As System.EventArgs) Handles fg2.Click
        On Error GoTo L1
        Dim lvRow As Object
        lvRow = fg2.Row
        ' The label only changes for a data row with a non-empty check number; otherwise the last
        ' message stays.
        If lvRow > 0 Then
            mvCheckNo = fg2.Item(lvRow, FG2_CheckNo)
            If mvCheckNo <> "" Then
                vMsg = _T("結帳單號:", "") & mvCheckNo
                lblMsg.Text = vMsg
            End If
        End If
L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorProc("fmAP220_fg2_Click")
        Resume Next
    End Sub
    Private Sub fg1_Click(sender As System.Object, e As System.EventArgs) Handles fg1.Click
        On Error GoTo L1
        ' Rows > 1 makes sure there is at least one data row under the header before the grid is
        ' read.
        If fg1.Rows > 1 AndAlso fg1.Row >= 1 Then
            mvCheckNo = fg1.Item(fg1.Row, FG1_CheckNo)
            vMsg = _T("結帳單號:", "") & mvCheckNo
            lblMsg.Text = vMsg
        End If
L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorProc("fmAP220_fg1_Click")
        Resume Next
    End Sub

    Private Sub lblTitle_Click(sender As System.Object, e As System.EventArgs) Handles lblTitle.Click
    End Sub


    Private Sub cmdPrintMIE_Click(sender As System.Object, e As System.EventArgs) Handles cmdPrintMIE.Click
    End Sub


    Private Sub cmdSaveSlip_Click(sender As System.Object, e As System.EventArgs) Handles cmdSaveSlip.Click

    End Sub

    Private Sub fgINV_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles fgINV.DoubleClick
        On Error GoTo L1
        Dim lvRow As Integer
        lvRow = fgINV.Row
        If lvRow < 1 Then GoTo L0
        Dim lvInvNo As String
        lvInvNo = fgINV.Item(lvRow, FGInv_InvNo)

        Dim lvCheckNo As String
        lvCheckNo = fgINV.Item(lvRow, FGInv_CheckNo)
        ' The InvE query is run before TestSaveInvE, because that method also writes the shared
        ' vSQL.
        vSQL = "Select ListNo, LineType, LineText "
        vSQL = vSQL & " FROM InvE Where InvNo = " & QuotStr(lvInvNo, False)
        vSQL = vSQL & " Order By RNo"

        Dim rsRST As FitsRS
        rsRST = goFC.Execute(vSQL, 0)

        ' TestSaveInvE runs only when CheckIDE returns True; the picker below is shown either way
        ' when InvE has rows.
        If CheckIDE() Then
            Dim lvUBNO As String
            Dim lvTaxAmt As Decimal
            lvUBNO = fgINV.Item(lvRow, FGInv_BNo)
            lvTaxAmt = ValFS(fgINV.Item(lvRow, FGInv_InvAmt))
            TestSaveInvE(lvInvNo, lvTaxAmt, lvCheckNo, lvUBNO)
        End If

        If rsRST.EOF Then GoTo L0

        Dim lvColDef As String
        lvColDef = _T("項次|類別|說明", "")

        ' 列出視窗供選擇
        frmSelect.PickRST(rsRST, lvColDef, "", True, 0)
L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorProc("fgInv_DoubleClick")
        Resume Next
    End Sub

    ''' <summary>
    ''' Rebuilds an invoice's InvE lines through saveInvE from its check's totals in ocheck and its
    ''' ORDERI items, with fixed date and POS values.
    ''' </summary>
    Private Sub TestSaveInvE(ByVal psInvNo As String, ByVal pdInvAmt As Decimal, ByVal psCheckNo As String, psUBNo As String)

        On Error GoTo L1
        Dim rsRC As FitsRS
        Dim rsOR As FitsRS
        Dim lvSQL As String
        Dim INV As New PrinterClass.OCHECK
        Dim prtClass As New PrinterClass.InvPrinter
        lvSQL = " select checkamt, service , discount , tax , paytype from ocheck"
        lvSQL = lvSQL & " where checkno = " & QuotStr(psCheckNo, False)
        vSQL = lvSQL
        rsRC = goFC.Execute(vSQL, 0)
        ' With no ocheck row the check number is logged and nothing is saved.
        If rsRC.EOF Then
            WriteLog("checkno Error:" & psCheckNo)
            Exit Sub
        End If

        INV.CheckAmt = ValFS(rsRC.Item("checkamt") & "")
        INV.Service = ValFS(rsRC.Item("Service") & "")
        INV.Discount = ValFS(rsRC.Item("Discount") & "")
        INV.Tax = ValFS(rsRC.Item("Tax") & "")
        INV.PayType = rsRC.Item("paytype") & ""

        prtClass.InvNO = psInvNo
        ' The invoice date and POS id here are fixed values, not the invoice's own.
        prtClass.InvDate = "2000/01/01"
        prtClass.POSID = "PID"
        prtClass.BNo = psUBNo
        prtClass.CheckNo = psCheckNo
        prtClass.InvAmt = pdInvAmt

        Dim lPrintDetail As String
        lPrintDetail = GetSetting("BK3", "IP", "PrintDetail", "")

        Dim lList As List(Of String)
        lList = New List(Of String)
        ' With gvPrintCheckSort "Y", items with the same order, table, name, type and price are
        ' merged and their Qty and Amt summed. Otherwise each ORDERI row is kept in OrderPID,
        ' OrderTime, ListNo order.
        If gvPrintCheckSort = "Y" Then
            vSQL = "SELECT i.OrderPID, i.TblName, i.TblSeq, i.TypeNo "
            vSQL = vSQL & "   , i.ItemName, i.RefKPType "
            vSQL = vSQL & "   , i.ItemType, i.PriceType, i.PriceCap, i.ServType, i.Price "
            vSQL = vSQL & "   , Sum(i.Qty) as Qty, Sum(i.Amt) as Amt "
            vSQL = vSQL & " FROM ORDERI i "
            vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(psCheckNo, False)
            ' With gvInvNoPrintS2 "Y", zero-price rows are dropped unless ItemType is empty, S1 or
            ' SN. A zero-price S2 row is left out, while a zero-price S1 row stays.
            If gvInvNoPrintS2 = "Y" Then
                vSQL = vSQL & "   AND ( i.Price <> 0 or i.ItemType = '' or i.ItemType = 'S1' or i.ItemType = 'SN' ) "
            End If
            vSQL = vSQL & " GROUP BY i.OrderPID, i.TblName, i.TblSeq "
            vSQL = vSQL & "   , i.TypeNo, i.ItemName, i.RefKPType"
            vSQL = vSQL & "   , i.ItemType, i.PriceType, i.PriceCap, i.ServType, i.Price "
            vSQL = vSQL & " ORDER BY i.OrderPID, i.TblName, i.TblSeq, i.TypeNo, i.ItemName, i.ItemType  "
        Else
            vSQL = "SELECT * "
            vSQL = vSQL & " From ORDERI i "
            vSQL = vSQL & " WHERE RefCheckNo =  " & QuotStr(psCheckNo, False)
            If gvInvNoPrintS2 = "Y" Then
                vSQL = vSQL & "   AND ( i.Price <> 0 or i.ItemType = '' or i.ItemType = 'S1' or i.ItemType = 'SN' ) "
            End If
            vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"
        End If
        rsOR = goFC.Execute(vSQL, 0)
        Dim lvSvcAmt As Decimal = 0
        Dim lvOPDate As String
        Dim lvPOSID As String
        ' gPOSID and gOPDate are saved and replaced only for the saveInvE call. If an error comes
        ' out of that call, Resume Next goes on to the restore lines, so they are restored either
        ' way.
        lvPOSID = gPOSID
        lvOPDate = gOPDate
        gPOSID = "T01"
        gOPDate = "2000/01/01"
        saveInvE(prtClass, INV, rsOR, lList, lvSvcAmt)
        gPOSID = lvPOSID
        gOPDate = lvOPDate
L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorProc("TestSaveInvE")
        Resume Next
    End Sub

    Private Sub cmdVCardTXN85_Click(sender As System.Object, e As System.EventArgs) Handles cmdVCardTXN85.Click
        On Error GoTo L1
        Dim rsOCHECK As FitsRS
        Dim lvSQL As String
        Dim lvRow As Integer
        lvRow = fgVCardLog.Row
        ' The row must be a data row: from 1 through Rows - 1.
        If lvRow >= 1 And lvRow <= fgVCardLog.Rows - 1 Then
        Else : GoTo L0
        End If

        ' Only rows listed for the current operating date can be processed.
        If Me.txtProcDate.Text <> gOPDate Then
            lvSQL = "這筆資料不是當日交易, 無法作業"
            frmMsg.ShowMsg(lvSQL, "", False)
            GoTo L0
        End If

        Dim lvPOSID As String
        lvPOSID = fgVCardLog.Item(lvRow, fgVCardLog_POSID)

        ' Only for BRIROVO must the row come from this POS. Other customers may reverse any
        ' terminal's top-up.
        If gvCustApp = "BRIROVO" And gPOSID <> lvPOSID Then
            lvSQL = "非本機交易請確認, 無法作業"
            frmMsg.ShowMsg(lvSQL, "", False)
            GoTo L0
        End If

        Dim lvTxnCode As Object
        lvTxnCode = fgVCardLog.Item(lvRow, fgVCardLog_TxnType)

        Dim lvCheckNo As String
        lvCheckNo = fgVCardLog.Item(lvRow, fgVCardLog_CheckNo)

        ' Only rows with type "86" pass. In VoidVCardLog that type always gives TransType "85".
        If lvTxnCode <> "86" Then
            lvSQL = "這筆資料不是加值交易, 無法作業"
            frmMsg.ShowMsg(lvSQL, "", False)
            GoTo L0
        End If
        ' The card reversal is sent before the check is read. If the reversal does not succeed,
        ' the void prompt is not shown.
        If VoidVCardLog(lvRow) = False Then GoTo L0
        vSQL = "Select * From Ocheck Where CheckNo = " & QuotStr(lvCheckNo, False)
        rsOCHECK = goFC.Execute(vSQL, 0)

        ' By this point the card reversal is done. A missing check or one with DelMark "X" ends
        ' the handler with no message and no grid reload.
        If rsOCHECK.EOF Then GoTo L0

        Dim lvDelMark As String
        lvDelMark = rsOCHECK.Item("DelMark") & ""
        If lvDelMark = "X" Then GoTo L0

        lvSQL = "帳單號碼:" & lvCheckNo & vbCrLf
        lvSQL = lvSQL & "要作廢這張帳單嗎?"
        If frmSure.ShowMsg(lvSQL, "", True) = False Then GoTo L0

        ' The check is voided only after the user confirms. If CheckVoid fails, an error is shown
        ' and the grid is not reloaded.
        If CheckVoid(lvCheckNo) = False Then
            lvSQL = "作廢帳單錯誤"
            frmMsg.ShowMsg(lvSQL, "", False)
            GoTo L0
        End If

        ' Reloads the log for the same date so the grid shows the changed rows.
        vSQL = msSQLVCARDLOG
        vSQL = vSQL & "   Where TxnDate = " & goFC.QuotDate(Me.txtProcDate.Text)
        vSQL = vSQL & "   Order By RNo "

        GridFunc.FGLoad(fgVCardLog, vSQL)

L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorProc("cmdVCardTXN85_Click")
        Resume Next
    End Sub

    Private Sub cmdVCardTXN_Click(sender As System.Object, e As System.EventArgs) Handles cmdVCardTXN.Click
        On Error GoTo L1
        Dim lvRow As Integer
        lvRow = fgVCardLog.Row
        If lvRow >= 1 And lvRow <= fgVCardLog.Rows - 1 Then
        Else : GoTo L0
        End If

        ' Reverses the selected row whatever its type: VoidVCardLog picks 85 or 82 from it.
        If VoidVCardLog(lvRow) = False Then GoTo L0

        vSQL = msSQLVCARDLOG
        vSQL = vSQL & "   Where TxnDate = " & goFC.QuotDate(Me.txtProcDate.Text)
        vSQL = vSQL & "   Order By RNo "
        GridFunc.FGLoad(fgVCardLog, vSQL)

L0:
        On Error Resume Next
        Exit Sub
L1:
        ErrorProc("cmdVCardTXN_Click")
        ' Unlike the other handlers, an error here resumes at L0, so the method exits after
        ' ErrorProc.
        Resume L0
    End Sub
    ''' <summary>
    ''' Returns True and shows a message on the first ORDERI row of the check whose ItemName
    ''' contains pvItemName, ignoring case. For example, "Gift Card 500" matches "gift card". With
    ''' no rows or no match it returns False. An empty pvItemName matches the first row, because
    ''' InStr then returns 1.
    ''' </summary>
    Public Function CheckOrderIItemName(ByVal pvCheckNo As String, pvItemName As String) As Boolean
        On Error GoTo L1
        Dim rsTmp As FitsRS
        CheckOrderIItemName = False
        vSQL = "select ItemName from OrderI where RefCheckNo = " & QuotStr(pvCheckNo, False)
        rsTmp = goFC.Execute(vSQL, 0)
        If rsTmp.EOF Then
        Else
            Do While Not rsTmp.EOF
                If InStr(1, rsTmp.Item("ItemName"), pvItemName, CompareMethod.Text) > 0 Then
                    frmMsg.ShowMsg("本筆交易中的品項有 - " & pvItemName, "", False)
                    CheckOrderIItemName = True
                    Exit Do
                End If
                rsTmp.MoveNext()
            Loop
        End If
L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorProc("fmBK0220_CheckOrderIItemName")
        Resume Next
    End Function
    ''' <summary>
    ''' Returns True only when ProcSVC accepts the reversal. A bad row, an empty ROC or a failed
    ''' ProcSVC returns False, and the last two also show a message.
    ''' </summary>
    Private Function VoidVCardLog(ByVal pvRow As Object) As Boolean
        On Error GoTo L1

        '1. 定義變數
        Dim lvMsg As String
        Dim lvSVCPath As String
        VoidVCardLog = False
        Dim lvTxnCode As Object
        Dim lvSvcType As Object
        Dim SVC_InData As bmSVC.UDT_SVC_InData
        Dim SVC_OutData As bmSVC.UDT_SVC_OutData

        Dim lvRow As Integer
        lvRow = pvRow
        If lvRow >= 1 And lvRow <= fgVCardLog.Rows - 1 Then
        Else : GoTo L0
        End If
        '  1. SVC : 取得電票相關參數 (類別)
        If GetParamValue("SVC_DIR", lvSVCPath, Nothing) = False Then
            lvSVCPath = ""
        Else
            lvSVCPath = UCase(lvSVCPath)
            If DirExists(lvSVCPath) = False Then
                lvMsg = "SVC_DIR參數設定錯誤, 目錄不存在:" & lvSVCPath
                frmMsg.ShowMsg(lvMsg, "", False)
            End If
        End If
        '  0. 取得電票相關參數 (類別)
        If GetParamValue("SVCTYPE", lvSvcType, Nothing) = False Then
            lvSvcType = ""
        Else
            lvSvcType = UCase(lvSvcType)
        End If
        '  1. 取得交易種類
        lvTxnCode = fgVCardLog.Item(lvRow, fgVCardLog_TxnType)
        '  2. 設定沖正資料
        SVC_InData.CardType = "82"
        SVC_InData.CouponID = gvSVC_CouponID
        SVC_InData.CheckNo = fgVCardLog.Item(lvRow, fgVCardLog_CheckNo)
        ' The output's CheckNo is set beforehand to the same check number as the input.
        SVC_OutData.CheckNo = SVC_InData.CheckNo
        '  4. 指定交易種類
        Select Case lvTxnCode
            Case "86"   '加值交易(需指定原單號)
                SVC_InData.TransType = "85"
            Case "92", "93"
                SVC_InData.TransType = "85"
            Case Else
                SVC_InData.TransType = "82"
        End Select
        '  3. 找出原交易調閱編號
        SVC_InData.ROC = fgVCardLog.Item(lvRow, fgVCardLog_Remark)
        If SVC_InData.ROC = "" Then
            lvMsg = "無調閱編號"
            frmMsg.ShowMsg(lvMsg, "", False)
            GoTo L0
        End If
        If ProcSVC(SVC_InData, SVC_OutData) = False Then
            lvMsg = "沖正作業失敗!!"
            frmMsg.ShowMsg(lvMsg, "", False)
            GoTo L0
        End If
        '  1. 記錄Terminal Log
        lvMsg = "卡號: " & SVC_OutData.CardNo & "=> " & "沖正, " & "點數餘額: " & SVC_OutData.BalPoint
        WriteLog(lvMsg)
        DisplblMsg(lblMsg, lvMsg, 0)
        VoidVCardLog = True
L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorProc("fmBK0220_VoidVCardLog")
        Resume Next
    End Function
End Class
