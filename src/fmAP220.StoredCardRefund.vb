' Lets an operator reverse a card or point deduction, or a UPay payment, picked in the fgVCardLog
' grid. cmdVCardTXN82_Click checks the row's age and, for BRIROVO, its POS and bill items. It then
' voids the row and its paired row through VoidVCardLog. A same-day bill is handed to cmdDelete;
' an older one gets a new negative-amount OCHECK, ORDERH and ORDERI set, and its INVOICE is voided
' before the grid reloads. cmdVoidUPay_Click sends an ORREFUND request through bmCTK.ProcCTK,
' marks the matching VCardLog rows voided and reloads that day's log. Both handlers disable or
' hide a control while they run and restore it at ExitSub, which all of their exits and error
' paths reach.
Partial Public Class fmAP220
    Inherits System.Windows.Forms.Form

    Private Sub cmdVCardTXN82_Click(sender As System.Object, e As System.EventArgs) Handles cmdVCardTXN82.Click
        On Error GoTo ErrHand
        Dim i As Integer
        Dim rsT As FitsRS
        Dim vMSG As String

        Dim vNPOSID2 As String
        Dim vTemp As String
        Dim vPairCell As String
        Dim vSingleSeq As String

        Dim vBNo As String
        Dim tblSeqNew As String
        Dim rChkRow As Integer
        Dim vInvNo As Object
        Dim vCheckNo As String
        Dim vCheckSeq As String
        Dim vNewCheckNo As Object

        Dim chkInfo As OCHECK
        Dim ordInfo As ORDERI
        Dim ordHead As ORDERH

        Dim vPointRef As String
        Dim vCardRef As String

        Dim vRowPOSID As String
        Dim vTxnType As String


        ' The POS suffix used in single-sequence check numbers is the last two characters of
        ' gPOSID, with a leading "0" replaced by "P": "03" becomes "P3" and "12" stays "12", so
        ' the suffix is always two characters.
        vNPOSID2 = bmBase.RightFS(bmBK3.gPOSID, 2)

        If bmBase.LeftFS(vNPOSID2, 1) = "0" Then
            vNPOSID2 = "P" & bmBase.RightFS(bmBK3.gPOSID, 1)
        End If

        ' A missing SingleSEQ parameter counts as "N". Uppercasing lets "y" match the "Y" test
        ' that later picks the check-number format.
        If bmADODB.GetParamValue("SingleSEQ", vSingleSeq, Nothing) = False Then
            vSingleSeq = "N"
        Else
            vSingleSeq = UCase(vSingleSeq)
        End If

        rChkRow = fgVCardLog.Row
        ' Any selected row outside 1 to Rows-1, such as a negative one, exits before anything is
        ' changed.
        If rChkRow < 1 Or rChkRow > fgVCardLog.Rows - 1 Then GoTo ExitSub

        ' Days are counted from the processing date to the operating date. Processing on day 1
        ' with operating day 8 gives 7 and is refused; operating day 7 gives 6 and goes on.
        If DateDiff("d", txtProcDate.Text, bmBK3.gOPDate) >= 7 Then
            vMSG = "7日內交易才能退貨, 無法作業"
            frmMsg.ShowMsg(vMSG, "", False)
            GoTo ExitSub
        End If

        vRowPOSID = fgVCardLog(rChkRow, fgVCardLog_POSID)

        ' For BRIROVO, column 6 of the log row must match this POS.
        If bmBK3.gvCustApp = "BRIROVO" And bmBK3.gPOSID <> vRowPOSID Then
            vMSG = "非本機交易請確認, 無法作業"
            frmMsg.ShowMsg(vMSG, "", False)
            GoTo ExitSub
        End If

        vTxnType = fgVCardLog(rChkRow, fgVCardLog_TxnType)
        vCheckNo = fgVCardLog(rChkRow, fgVCardLog_CheckNo)

        ' When CheckOrderIItemName matches the bill's items against the given text, the refund is
        ' refused and the operator is pointed to the same-day void in another function.
        If bmBK3.gvCustApp = "BRIROVO" And CheckOrderIItemName(vCheckNo, "寄") Then
            vMSG = "本交易有寄杯捲或提領, 無法作業, 請與總部聯繫, 當日作廢請使用 POS02 查詢功能作廢"
            frmMsg.ShowMsg(vMSG, "", False)
            GoTo ExitSub
        End If

        ' The form stays disabled through the card-device waits and database writes so a second
        ' click cannot start another reversal. ExitSub enables it again.
        Me.Enabled = False
        bmBase.DoEvents()


        vCardRef = ""
        vPointRef = ""
        ' Type "81" rows supply vCardRef and type "71" rows supply vPointRef. vTemp gathers the
        ' remarks of both rows, joined by "/". Every other type is refused.
        Select Case vTxnType
            Case "81"
                vTemp = fgVCardLog(rChkRow, fgVCardLog_Remark)
                vCardRef = vTemp
                ' If the selected row cannot be voided, the method stops before any bill, order or
                ' invoice is written.
                If VoidVCardLog(rChkRow) = False Then GoTo ExitSub
                ' A paired row has the same check number. An "81" looks one row up for it, and a
                ' "71" looks one row down for an "81". A pair logged in that order can therefore
                ' be reversed from either row.
                If rChkRow > 1 Then
                    vPairCell = fgVCardLog(rChkRow - 1, fgVCardLog_CheckNo)
                    If vPairCell = vCheckNo Then
                        ' Before the second void there are thirty one-second pauses with a
                        ' countdown in lblMsg, giving the card device time to return to standby.
                        For i = 1 To 30
                            vMSG = "等待卡機回復待機狀態:" & i
                            lblMsg.Text = vMSG
                            bmBase.DoEvents()
                            bmBase.Pause(1)
                        Next
                        vPairCell = fgVCardLog(rChkRow - 1, fgVCardLog_TxnType)


                        ' Only paired types "71" and "93" prompt for a second void. Whatever the
                        ' answer, the paired remark is still appended to vTemp and taken as
                        ' vPointRef.
                        Select Case vPairCell
                            Case "71"
                                vMSG = "尚有點數抵扣,是否要一起沖正?"
                                If frmSure.ShowMsg(vMSG, "", True) = True Then VoidVCardLog(rChkRow - 1)
                            Case "93"
                                vMSG = "尚有寄杯交易,是否要一起沖正?"
                                If frmMsg.ShowMsg(vMSG, "", False) = True Then VoidVCardLog(rChkRow - 1)
                        End Select

                        vTemp = vTemp & "/" & fgVCardLog(rChkRow - 1, fgVCardLog_Remark)
                        vPointRef = fgVCardLog(rChkRow - 1, fgVCardLog_Remark)
                    End If
                End If

            Case "71"
                vTemp = fgVCardLog(rChkRow, fgVCardLog_Remark)
                vPointRef = vTemp
                If VoidVCardLog(rChkRow) = False Then GoTo ExitSub
                ' On the last grid row there is no row below, so no pair is sought.
                If rChkRow < fgVCardLog.Rows - 1 Then
                    vPairCell = fgVCardLog(rChkRow + 1, fgVCardLog_TxnType)
                    If vPairCell = "81" Then
                        vPairCell = fgVCardLog(rChkRow + 1, fgVCardLog_CheckNo)
                        If vPairCell = vCheckNo Then

                            For i = 1 To 30
                                vMSG = "等待卡機回復待機狀態:" & i
                                lblMsg.Text = vMSG
                                bmBase.DoEvents()
                                bmBase.Pause(1)
                            Next
                            vMSG = "尚有隨享卡抵扣交易,是否要一起沖正?"
                            ' Only when the operator confirms is the paired row voided and its
                            ' remark recorded as vCardRef.
                            If frmSure.ShowMsg(vMSG, "", True) = True Then
                                VoidVCardLog(rChkRow + 1)

                                vTemp = vTemp & "/" & fgVCardLog(rChkRow + 1, fgVCardLog_Remark)
                                vCardRef = fgVCardLog(rChkRow + 1, fgVCardLog_Remark)
                            End If

                        End If
                    End If
                End If

            Case Else
                vMSG = "這筆資料不是抵扣, 無法作業"
                frmMsg.ShowMsg(vMSG, "", False)
                GoTo ExitSub

        End Select

        ' A same-day sale gets no reversal bill. Its bill is located in fg1 by column 3 and
        ' deleted via cmdDelete, on the bill tab with the form enabled: a button that cannot be
        ' selected ignores PerformClick.
        If DateDiff("d", txtProcDate.Text, bmBK3.gOPDate) = 0 Then
            ' A FindRow result below 1 means no bill row matched. The log rows stay voided and no
            ' bill is changed.
            TabPage.SelectedIndex = 1
            rChkRow = fg1.FindRow(vCheckNo, 0, 3)
            If rChkRow < 1 Then
                vMSG = "沒找到對應帳單資料"
                frmMsg.ShowMsg(vMSG, "", False)
                GoTo ExitSub
            End If
            fg1.Row = rChkRow
            vMSG = "當日交易, 自動作廢帳單發票"
            frmMsg.ShowMsg(vMSG, "", False)
            Me.Enabled = True
            cmdDelete.PerformClick()
            GoTo ExitSub
        End If

        ' The reversal bill copies the customer and VIP numbers from the original OCHECK and
        ' negates PayAmt2 and PayAmt3. With 120 and 30, the new check holds -120 and -30, so
        ' CheckAmt and OrderAmt are -150.
        chkInfo = New OCHECK
        bmADODB.vSQL = "Select * from ocheck where checkno =  " & bmBase.QuotStr(vCheckNo, False)
        rsT = FitsDB.goFC.Execute(bmADODB.vSQL)
        chkInfo.CustNo = rsT("CustNO") & ""
        chkInfo.VIPNO = rsT("VIPNo") & ""

        chkInfo.PayAmt2 = bmBase.ValFS(rsT("PayAmt2") & "")
        chkInfo.PayAmt3 = bmBase.ValFS(rsT("PayAmt3") & "")

        chkInfo.CashAmt = 0
        chkInfo.PayAmt1 = 0

        chkInfo.PayAmt2 = chkInfo.PayAmt2 * -1
        chkInfo.PayAmt3 = chkInfo.PayAmt3 * -1
        chkInfo.PayAmt4 = 0

        chkInfo.CheckAmt = chkInfo.PayAmt2 + chkInfo.PayAmt3
        chkInfo.OrderAmt = chkInfo.CheckAmt
        chkInfo.Service = 0
        chkInfo.Discount = 0
        chkInfo.Tax = 0
        chkInfo.UserID = bmBase.gUserID
        chkInfo.POSID = bmBK3.gPOSID
        chkInfo.BillTime = bmBase.FormatFS(Now(), "HH:mm")
        ' PayType becomes "2" for a card amount only, "3" for points only and "X" for both. With
        ' both amounts zero it keeps its initial value.
        If chkInfo.PayAmt2 <> 0 Then
            chkInfo.PayType = "2"
        End If
        If chkInfo.PayAmt3 <> 0 Then
            chkInfo.PayType = "3"
        End If
        If chkInfo.PayAmt3 <> 0 And chkInfo.PayAmt2 <> 0 Then
            chkInfo.PayType = "X"
        End If
        chkInfo.CustCount01 = 0
        chkInfo.CustCount02 = 0
        chkInfo.CustCount03 = 0
        chkInfo.CustCount04 = 0
        chkInfo.CustTotal = 0
        chkInfo.DeductAmt = 0
        chkInfo.DelMark = ""
        chkInfo.MiscAmt = 0
        chkInfo.Remark = "原單號:" & vCheckNo
        chkInfo.ShiftID = ""
        chkInfo.ShiftName = ""
        chkInfo.ServID = ""
        chkInfo.OPDate = ""
        chkInfo.CheckDate = bmBK3.gOPDate
' The loop returns to this point whenever a generated number already exists, drawing a fresh
' sequence each time.
Next_CheckNo:
        If FitsDB.goFC.GetNextXXNo("CK", bmBK3.gvNoByDate, vCheckSeq, vNewCheckNo) = False Then
            vMSG = "帳單編號作業錯誤!"
            frmMsg.ShowMsg(vMSG, "", "N")
            GoTo ExitSub
        End If

        ' The new number starts with the last six characters of gvNoByDate. In single-sequence
        ' mode the POS suffix and a four-digit sequence follow. Otherwise sequences under 1000 use
        ' the "-000" mask and larger ones use four digits.
        If vSingleSeq = "Y" Then
            vNewCheckNo = bmBase.RightFS(bmBK3.gvNoByDate, 6) & vNPOSID2 & bmBase.FormatFS(vCheckSeq, "0000")
        Else
            If bmBase.ValFS(vCheckSeq) < 1000 Then
                vNewCheckNo = bmBase.RightFS(bmBK3.gvNoByDate, 6) & bmBase.FormatFS(vCheckSeq, "-000")
            Else
                vNewCheckNo = bmBase.RightFS(bmBK3.gvNoByDate, 6) & bmBase.FormatFS(vCheckSeq, "0000")
            End If
        End If
        tblSeqNew = vCheckSeq

        chkInfo.CheckNo = vNewCheckNo
        bmADODB.vSQL = "Select CheckNo From OCHECK"
        ' The prefix LIKE match treats any existing check that begins with the new number as a
        ' clash.
        bmADODB.vSQL = bmADODB.vSQL & " WHERE CheckNo like " & bmBase.QuotStr(vNewCheckNo & "%", False)
        rsT = FitsDB.goFC.Execute(bmADODB.vSQL)
        If rsT.EOF = False Then
            lblMsg.Text = "帳單號重覆:" & vNewCheckNo & ", 再抓一次"
            GoTo Next_CheckNo
        End If

        ordHead = New ORDERH

        ' The 補帳 table entry supplies the area and table numbers. Without it, both default to "1".
        bmADODB.vSQL = "Select * From tblinfo Where TblName = '" & "補帳" & "'"
        rsT = FitsDB.goFC.Execute(bmADODB.vSQL)
        If rsT.EOF Then
            ordHead.AreaNo = "1"
            ordHead.TblNo = "1"
        Else
            ordHead.AreaNo = rsT("AreaNo") & ""
            ordHead.TblNo = rsT("TblNo") & ""
            rsT.Close()
        End If

        ordHead.OPDate = chkInfo.OPDate
        ordHead.CheckNo = chkInfo.CheckNo
        ordHead.OrderAmt = chkInfo.CheckAmt
        ordHead.BillTime = chkInfo.BillTime
        ordHead.TblName = "補帳"
        ordHead.UserID = bmBase.gUserID
        ordHead.POSID = bmBK3.gPOSID
        ordHead.OrderDate = bmBK3.gOPDate
        ordHead.TblSeq = tblSeqNew
        ' OrderPID joins the fixed table name and the new sequence, and it links the head to its
        ' item rows.
        ordHead.OrderPID = "補帳-" & ordHead.TblSeq
        ordHead.CustCount01 = 0
        ordHead.CustCount02 = 0
        ordHead.CustCount03 = 0
        ordHead.CustCount04 = 0
        ordHead.CustTotal = 0
        ordHead.Remark = ""
        ordHead.ServID = ""
        ordHead.StoreID = ""

        ' One ORDERI object is reused. The fields set here are shared by each item row written
        ' below, which overwrite only the name, remark, price and amount.
        ordInfo = New ORDERI
        ordInfo.OPDate = chkInfo.OPDate
        ordInfo.OrderDate = ordHead.OrderDate
        ordInfo.OrderPID = ordHead.OrderPID
        ordInfo.OrderTime = ordHead.BillTime
        ordInfo.TblName = ordHead.TblName
        ordInfo.TblSeq = ordHead.TblSeq
        ordInfo.ListNo = "1"
        ordInfo.TypeNo = "201"
        ordInfo.ItemName = "隨享卡退貨"
        ordInfo.ItemCode = ""
        ordInfo.ItemType = "-"
        ordInfo.PriceCap = ""
        ordInfo.PriceType = "1"
        ordInfo.Price = chkInfo.CheckAmt
        ordInfo.Qty = "1"
        ordInfo.Amt = chkInfo.CheckAmt
        ordInfo.DelMark = ""
        ordInfo.KPMark = ""
        ordInfo.KPort = "P"
        ordInfo.KSMark = ""
        ordInfo.OrderUserID = bmBase.gUserID
        ordInfo.RefCheckNo = chkInfo.CheckNo
        ordInfo.RefKPType = ""
        ordInfo.ServType = ""
        ordInfo.StoreID = ""
        ordInfo.POSID = bmBK3.gPOSID

        ordInfo.Remark = "ROC:" & vTemp

        ' One item row is written for each nonzero payment. The card item cites vCardRef and the
        ' point item cites vPointRef.
        If chkInfo.PayAmt2 <> 0 Then
            ordInfo.ItemName = "隨享卡退貨"
            ordInfo.Remark = "ROC:" & vCardRef
            ordInfo.Price = chkInfo.PayAmt2
            ordInfo.Amt = chkInfo.PayAmt2
            ordInfo.AddNew(FitsDB.goFC)
        End If
        If chkInfo.PayAmt3 <> 0 Then
            ordInfo.ItemName = "紅利點數退貨"
            ordInfo.Remark = "ROC:" & vPointRef
            ordInfo.Price = chkInfo.PayAmt3
            ordInfo.Amt = chkInfo.PayAmt3
            ordInfo.AddNew(FitsDB.goFC)
        End If

        ' The check and order head are written even when both payments are zero; in that case no
        ' item row exists.
        chkInfo.AddNew(FitsDB.goFC)
        ordHead.AddNew(FitsDB.goFC)

        ' Only an invoice not already marked "X" for the original check is used. When none exists,
        ' the method ends without reloading the grid.
        bmADODB.vSQL = "Select InvNo, BNo From INVOICE"
        bmADODB.vSQL = bmADODB.vSQL & " WHERE CheckNo = " & bmBase.QuotStr(vCheckNo, False)
        bmADODB.vSQL = bmADODB.vSQL & "  AND DelMark <> 'X' "
        rsT = FitsDB.goFC.Execute(bmADODB.vSQL)
        If rsT.EOF Then
            vMSG = "沒有找到對應發票!"
        Else
            vInvNo = rsT("InvNo") & ""
            vBNo = rsT("BNo") & ""
            vMSG = "是否作廢對應發票:" & vInvNo
            ' Declining exits before the invoice is touched.
            If frmMsg.ShowMsg(vMSG, "", False) = False Then GoTo ExitSub
            ' The update marks every INVOICE row of the original check, not only the one shown.
            bmADODB.vSQL = "UPDATE INVOICE SET DelMark = 'X' "
            bmADODB.vSQL = bmADODB.vSQL & " , UpdDate = " & bmBase.gGetDate
            bmADODB.vSQL = bmADODB.vSQL & " WHERE CheckNo = " & bmBase.QuotStr(vCheckNo, False)
            FitsDB.goFC.Execute(bmADODB.vSQL, bmADODB.vRecAffected)
            If bmADODB.vRecAffected >= 1 Then
                bmADODB.WriteAPLog(App.EXEName, "發票作廢", "帳單號碼:" & vCheckNo, Nothing)
                vMSG = "相關發票已作廢."
            End If

            ' Errors are trapped inline here so that a failed void-file write is caught through
            ' Err.Number rather than by ErrHand.
            On Error Resume Next
            Err.Clear()

            ' Line breaks are removed from the invoice number because it becomes the void file's
            ' name.
            vInvNo = Replace(vInvNo, vbCrLf, "")
            ' The void record holds the processing date, the current date, the current time and
            ' BNo, separated by commas. It is written to the Void folder under mvBackupDir only
            ' when gvInvE is "Y".
            vTemp = txtProcDate.Text & ","
            vTemp = vTemp & Format(Now, "yyyy/MM/dd") & ","
            vTemp = vTemp & Format(Now, "HH:mm:ss") & ","
            vTemp = vTemp & vBNo

            If bmBK3.gvInvE = "Y" Then
                bmBase.WriteText(vTemp, bmBase.AddBackslash(mvBackupDir, "\") & "Void\" & vInvNo & ".txt", Nothing)
                If Err.Number <> 0 Then
                    vMSG = "寫入USB有問題,無法刪除發票" & vInvNo
                    bmADODB.WriteAPLog(App.EXEName, "發票作廢", vMSG, Nothing)
                    frmMsg.ShowMsg(vMSG, "", False)
                    GoTo ExitSub
                End If
            End If
            On Error GoTo ErrHand
            vMSG = "對應發票已作廢"
            If bmBK3.gvCustApp = "BRIROVO" Then
                If DateDiff("d", txtProcDate.Text, bmBK3.gOPDate) <> 0 Then
                    genDDFile(txtProcDate.Text)
                End If
            End If

            ' Reloading the processing date's log shows the voided rows.
            bmADODB.vSQL = msSQLVCARDLOG
            bmADODB.vSQL = bmADODB.vSQL & "   Where TxnDate = " & FitsDB.goFC.QuotDate(txtProcDate.Text)
            bmADODB.vSQL = bmADODB.vSQL & "   Order By RNo "
            GridFunc.FGLoad(fgVCardLog, bmADODB.vSQL)

        End If


' Cleanup runs with errors ignored so that re-enabling the form cannot raise again.
ExitSub:
        On Error Resume Next
        Me.Enabled = True
        Exit Sub


ErrHand:
        ' The error is reported under this handler's name, then cleanup runs.
        bmBase.ErrorProc("cmdVCardTXN82_Click")
        GoTo ExitSub
        Resume Next
    End Sub


    Private Sub cmdVoidUPay_Click(sender As Object, e As System.EventArgs) Handles cmdVoidUPay.Click

        On Error GoTo ErrHand
        Dim OrgRow As Integer
        Dim vSureMsg As String
        Dim vAMT As Decimal
        Dim vCheckNo As String
        Dim uData As bmCTK.UDT_CTK
        Dim vCTK_ID As String
        Dim vTxnType As String

        ' Rows outside 1 to Rows-1 leave before the button is hidden; ExitSub still shows it.
        OrgRow = fgVCardLog.Row
        If OrgRow < 1 Or OrgRow > fgVCardLog.Rows - 1 Then GoTo ExitSub

        ' Hiding the button blocks repeat clicks while the refund request is outstanding.
        cmdVoidUPay.Visible = False
        bmBase.DoEvents()

        vCTK_ID = fgVCardLog(OrgRow, fgVCardLog_CardNo)
        ' Val keeps only a leading number, so a non-numeric amount cell gives 0.
        vAMT = Val(fgVCardLog(OrgRow, fgVCardLog_TxnAmt))
        vTxnType = fgVCardLog(OrgRow, fgVCardLog_TxnType)

        vCheckNo = fgVCardLog(OrgRow, fgVCardLog_CheckNo)

        vSureMsg = "單號:" & vCheckNo & vbCrLf & "金額:" & vAMT & vbCrLf
        vSureMsg = vSureMsg & "確定要發動悠遊付退款?"
        ' Cancelling leaves without contacting the payment service.
        If frmSure.ShowMsg(vSureMsg, "", True) = False Then GoTo ExitSub

        If UCase(vTxnType) <> "悠遊付付款" Then
            bmBase.vMsg = "並非悠遊付_付款交易, 請重新選擇"
            frmMsg.ShowMsg(bmBase.vMsg, "", False)
            GoTo ExitSub
        End If


        ' The request carries the row's card-number column as the transaction id, together with
        ' the amount and check number. On failure, ProcCTK's ErrorMsg is shown and no log row is
        ' changed.
        uData.TKAPID = "UPAY"
        uData.TxnType = "ORREFUND"
        uData.CTK_TxnID = vCTK_ID
        uData.TxnAmt = vAMT
        uData.CheckNo = vCheckNo


        If bmCTK.ProcCTK(uData, False) = False Then
            bmBase.vMsg = uData.ErrorMsg
            frmMsg.ShowMsg(bmBase.vMsg, "", False)
            GoTo ExitSub
        End If

        ' Every UPay payment row of the check gets the voided type, so the same row no longer
        ' passes the type check on a second attempt.
        bmADODB.vSQL = "UPDATE VCardLog set TxnType = '悠遊付付款_作廢'"
        bmADODB.vSQL = bmADODB.vSQL & " WHERE RefCheckNo =" & bmBase.QuotStr(vCheckNo, False)
        bmADODB.vSQL = bmADODB.vSQL & " AND TxnType = '悠遊付付款'"
        FitsDB.goFC.Execute(bmADODB.vSQL)


        ' The reload uses the operating date gOPDate, not txtProcDate.
        bmADODB.vSQL = " Select RNo, RefCheckNo, TxnType, CardNo, "
        bmADODB.vSQL = bmADODB.vSQL & "    TxnAmt, TxnPoint,"
        bmADODB.vSQL = bmADODB.vSQL & "    POSID , UserID, Remark, FileDate, TxnDept, TxnDate "
        bmADODB.vSQL = bmADODB.vSQL & " From VCardLog "
        bmADODB.vSQL = bmADODB.vSQL & "   Where TxnDate = " & bmBase.QuotDate(bmBK3.gOPDate, "")
        bmADODB.vSQL = bmADODB.vSQL & "   Order By RNo "
        GridFunc.FGLoad(fgVCardLog, bmADODB.vSQL)

        ' Column 1 of the reloaded grid is RefCheckNo. When mvCheckNo is longer than six
        ' characters, the matching row is selected and scrolled to the top.
        If Len(mvCheckNo) > 6 Then
            OrgRow = fgVCardLog.FindRow(mvCheckNo, 0, 1)
            If OrgRow > 0 Then
                fgVCardLog.Row = OrgRow
                fgVCardLog.TopRow = fgVCardLog.Row
            End If

        End If

' The button reappears on every exit path, including after errors.
ExitSub:

        On Error Resume Next
        cmdVoidUPay.Visible = True
        Exit Sub

ErrHand:
        ' The error is reported under this fixed label, and then the button is restored.
        bmBase.ErrorProc("fmOPQuery_cmdVoidLinePay_Click")
        GoTo ExitSub
        Resume Next
    End Sub


End Class
