' Handles voiding and un-voiding the bill selected in grid fg1, plus an order lookup and a file
' rebuild. cmdDelete_Click checks the row and asks for confirmation. It then voids the bill
' through either CheckVoid or, for a past date with invoice discounts on, a refund and genVoidTXN
' path. After that it voids or discounts each live invoice, reloads the row and runs
' customer-specific uploads and file generation. cmdCheckUnVoid_Click reverses a void through
' CheckUnVoid and clears invoice void marks. Each handler shares the form-level vSQL and leaves
' through an exit label that restores the UI, and most compare txtProcDate with gOPDate to tell
' the operating day from past days.
Option Explicit On
Imports ADODB

Partial Public Class fmAP220
    Inherits System.Windows.Forms.Form

    Private Sub cmdDelete_Click(sender As System.Object, e As System.EventArgs) Handles cmdDelete.Click
        Dim vDiscCheckNo As String
        Dim vCancelR As String
        On Error GoTo cmdDelete_Click_Error
        Dim bVoid As Boolean
        Dim vSameMonth As Boolean
        Dim bDisc As Boolean
        Dim vInvNoList As List(Of String)
        Dim nRS As FitsRS
        Dim vCheckNo As String
        Dim vUpFlag As String
        Dim vPayType As String
        Dim vInvoiceNo As String
        Dim vMsg As String = ""
        Dim vPayTypeCode As String
        Dim vPrintPayType As String
        Dim vUseInvDisc As String
        Dim vUseInvDiscTest As String
        Dim vVIPNo As String
        Dim vBillTime As String
        Dim vBNo As Object
        Dim vDeductAmt As String
        Dim vInvCnt As Integer
        Dim vInvNO As String
        Dim vInvPrintType As Object
        Dim vOPDate As String
        Dim vPosID As Object
        Dim vCheckRemark As Object

        ' Row 0 is the grid header, so a value below 1 means no bill row is selected.
        If fg1.Row < 1 Then
            vMsg = _T("請先點選單號")
            DisplblMsg(lblMsg, vMsg, 0)
            GoTo cmdDelete_Click_Exit
        End If

        vInvPrintType = GetSetting("BK3", "IP", "InvPrintType", "")

        vOPDate = CType(fg1.Item(fg1.Row, FG1_OPDate), String)

        vBillTime = CType(fg1.Item(fg1.Row, FG1_BillTime), String)
        vCheckNo = CType(fg1.Item(fg1.Row, FG1_CheckNo), String)

        vCheckRemark = fg1.Item(fg1.Row, FG1_Remark)

        vDeductAmt = ValFS(CType(fg1.Item(fg1.Row, FG1_DeductAmt), String))
        vVIPNo = CType(fg1.Item(fg1.Row, FG1_VIPNo), String)

        vPayTypeCode = CType(fg1.Item(fg1.Row, fg1_PayType), String)

        ' A bill counts as already voided if its remark starts with the translated void marker or
        ' its deduction column reads "X"; either case stops here.
        If LeftFS(vCheckRemark, 2) = _T("作廢") Or vDeductAmt = "X" Then
            vMsg = _T("本帳單已經作廢了") & ":" & vCheckNo
            frmMsg.ShowMsg(vMsg)

        ElseIf vBillTime = "" And vOPDate = "" Then
            vMsg = _T("本帳單還沒有收款") & ":" & vCheckNo
            frmMsg.ShowMsg(vMsg)

        Else

            bVoid = True
            bDisc = True

            ' bVoid decides whether the user is asked before invoices are voided; bDisc
            ' decides whether invoices are processed at all. For DRADAVEX, invoices are
            ' processed only when the shown date is the operating date.
            Select Case gvCustApp
                Case "DRADAVEX"
                    bVoid = False
                    If txtProcDate.Text <> gOPDate Then
                        bDisc = False
                    Else
                        bDisc = True
                    End If

                Case "LYSD", "LYSG", "LY9Y", "LYST", "LY9T", "LYSL"
                    bVoid = False
                    bDisc = True
            End Select

            vUpFlag = "N"

            If gvCustApp = "DRADAVEX" Then
                vMsg = vbCrLf & _T("帳單號碼") & ":" & vCheckNo & vbCrLf & vbCrLf
                vMsg = vMsg & _T("即將發動自動沖正與作廢") & vbCrLf & vbCrLf
                vMsg = vMsg & _T("發動後將無法復原") & vbCrLf & vbCrLf
                vMsg = vMsg & _T("請確認號碼與內容後是否要繼續?")

                If Not frmSure.ShowMsg(vMsg) Then GoTo cmdDelete_Click_Exit

                ' HIQbm_VoidCheckItem must reverse every detail item first; if any item remains,
                ' the whole void is abandoned so the user can run it again.
                If Not HIQbm_VoidCheckItem(vCheckNo, vUpFlag) Then
                    vMsg = _T("明細內有尚未沖正完成品項, 請重新發動")
                    frmMsg.ShowMsg(vMsg, "")
                    GoTo cmdDelete_Click_Exit
                End If
            Else

                bmBase.vMsg = _T("帳單號碼") & ":" & vCheckNo & vbCrLf
                bmBase.vMsg = bmBase.vMsg & _T("確定要作廢嗎?")
                If Not frmSure.ShowMsg(bmBase.vMsg) Then
                    GoTo cmdDelete_Click_Exit
                End If

            End If

            ' The POS ID is read now because InvE_CheckPOSID needs it later on the discount path.
            vPosID = fg1.Item(fg1.Row, FG1_POSID)

            ' The form stays disabled with a wait cursor from here to the exit label, and DoEvents
            ' lets the change paint before the long work starts.
            Me.Enabled = False
            Me.Cursor = Cursors.WaitCursor
            DoEvents()

            ' When ticket voiding is on, tickets must be cancelled before any invoice work, and a
            ' failure ends the void.
            If mvVoidTK = "Y" Then
                If Not VoidTK(vCheckNo) Then
                    vMsg = "票券取消失敗,無法作廢發票!"
                    frmMsg.ShowMsg(vMsg)
                    GoTo cmdDelete_Click_Exit
                End If
            End If

            vUseInvDisc = FitsDB.goFC.Param("UseInvDisc")
            vSameMonth = False

            ' Characters 6-7 of a "yyyy/MM/dd" date are the month, so vSameMonth becomes True only
            ' when the shown date's month differs from the operating date's month.
            If Mid(txtProcDate.Text, 6, 2) <> Mid(gOPDate, 6, 2) Then
                vSameMonth = True
            End If

            vUseInvDiscTest = FitsDB.goFC.Param("UseInvDiscTest")
            ' The test switch forces the InvE_Disc path whatever the month. It is also the
            ' only place in this method that assigns vDiscCheckNo; while it is unset, the
            ' ocheck remark updates below are skipped, because Nothing compares equal to "".
            If vUseInvDiscTest = "Y" Then
                vSameMonth = True
                vDiscCheckNo = FormatFS(Now, "yyMMddHHmmss")
            End If

            vPrintPayType = ""

            ' The refund and genVoidTXN path runs only when invoice discounts are on and the bill
            ' is from a past date; every other case uses CheckVoid.
            If vUseInvDisc = "Y" Then
                If txtProcDate.Text <> gOPDate Then
                    If gvUseInvE = "Y" Then
                        If Not InvE_CheckPOSID(vPosID) Then
                            GoTo cmdDelete_Click_Exit
                        End If
                    End If

                    ' A LinePay refund failure does not stop the void by itself; the user chooses,
                    ' and a cancel is logged with the bill number.
                    If Not Void_LinePayment(vOPDate, vCheckNo) Then
                        vMsg = "LinePay退款失敗,是否繼續作業?"
                        If Not frmSure.ShowMsg(vMsg) Then
                            WriteLog(gPOSID & "_LinePay退款失敗,選擇取消作業,帳單編號:" & vCheckNo)
                            GoTo cmdDelete_Click_Exit
                        End If
                    End If
                    If Not genVoidTXN(vCheckNo, vDiscCheckNo, vSameMonth) Then
                        GoTo cmdDelete_Click_Exit
                    End If

                    ' vPrintPayType feeds only the ocheck remark written when the bill has no
                    ' invoices: an empty code gives the cash text, and a failed code lookup gives
                    ' the mixed-payment text.
                    If vPayTypeCode = "" Then
                        vPrintPayType = "現金"
                    Else
                        If Not FitsDB.goFC.GetCodeDscp("PayType", vPayTypeCode, vPrintPayType) Then
                            vPrintPayType = "複式"
                        End If
                    End If
                Else
                    If Not CheckVoid(vCheckNo) Then
                        GoTo cmdDelete_Click_Exit
                    End If
                End If
            Else
                If Not CheckVoid(vCheckNo) Then
                    GoTo cmdDelete_Click_Exit
                End If
            End If

            ' Only invoices with an empty DelMark are collected. After the loop, vInvNO,
            ' vBNo and vPayType hold the values of the last row read.
            vSQL = "Select InvNo , BNo, Remark From INVOICE"
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(vCheckNo)
            vSQL = vSQL & "  AND DelMark = ''"
            nRS = FitsDB.goFC.Execute(vSQL)

            vInvCnt = 0
            vInvNoList = New List(Of String)
            vInvoiceNo = ""
            ' With no live invoices, control goes to the Else branch below, which can only update
            ' the ocheck remark.
            If Not nRS.EOF Then
                vInvNO = ""
                vBNo = ""
                vPayType = ""
                Do While Not nRS.EOF
                    vInvCnt = vInvCnt + 1
                    vInvNO = nRS("InvNo") & ""
                    vInvNoList.Add(vInvNO)
                    If vInvoiceNo = "" Then
                        vInvoiceNo = vInvNO
                    Else
                        vInvoiceNo = vInvoiceNo & vbCrLf & vInvNO
                    End If
                    vBNo = nRS("BNo")
                    vPayType = nRS("Remark")
                    nRS.MoveNext()
                Loop

                ' When bVoid is set, the user sees every collected invoice number and can decline,
                ' which clears bDisc and skips all invoice processing.
                If bVoid Then
                    vMsg = _T("原發票號碼:") & vbCrLf & vInvoiceNo
                    vMsg = vMsg & _T("是否作廢?")
                    If Not frmSure.ShowMsg(vMsg) Then
                        bDisc = False
                    Else
                        bDisc = True
                    End If
                End If

                If bDisc Then
                    ' Each invoice is discounted via InvE_Disc when discounts are on and
                    ' vSameMonth is True; otherwise it is voided. A failure is only logged, so the
                    ' loop carries on with the next invoice.
                    For i As Integer = 0 To vInvNoList.Count - 1
                        Dim item As String = vInvNoList(i)
                        WriteLog(_T("cmdDelete.發票作廢, 發票號碼:") & item)
                        If vUseInvDisc = "Y" And vSameMonth Then
                            If Not InvE_Disc(item, vDiscCheckNo, vCheckNo) Then
                                WriteAPLog(App.EXEName, _T("發票折讓失敗"), _T("發票號碼:") & item)
                            End If
                        Else
                            If Not InvoiceVoid(item, False) Then
                                WriteAPLog(App.EXEName, _T("發票作廢失敗"), _T("發票號碼:") & item)
                            End If
                        End If

                        '作廢修改訂單備註
                        If vDiscCheckNo <> "" Then
                            ' Once replaced with the credit-card text, vPayType keeps that value
                            ' for all later iterations, because it is not read again from the
                            ' recordset.
                            If InStr(vPayType, "C/N") > 0 Then
                                vPayType = "信用卡"
                            End If
                            vSQL = "update ocheck set remark = " & QuotStr(item & vPayType)
                            vSQL = vSQL & " where checkno = " & QuotStr(vDiscCheckNo)
                            FitsDB.goFC.Execute(vSQL)
                        End If
                    Next
                End If
            Else
                If vDiscCheckNo <> "" Then
                    vSQL = "update ocheck set remark = " & QuotStr(vCheckNo & vPrintPayType)
                    vSQL = vSQL & " where checkno = " & QuotStr(vDiscCheckNo)
                    FitsDB.goFC.Execute(vSQL)
                End If
            End If

            ' The row is reloaded with the same date filter the grid uses. On the operating day,
            ' rows with a null OPDate also match, because unfinished bills have none yet.
            vSQL = msSQLOCHECK
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(vCheckNo)
            If txtProcDate.Text = gOPDate Then
                vSQL = vSQL & "    AND (OPDate is Null "
                vSQL = vSQL & "     OR OPDate  = " & FitsDB.goFC.QuotDate(txtProcDate.Text) & ") "
            Else
                vSQL = vSQL & "    AND OPDate  = " & FitsDB.goFC.QuotDate(txtProcDate.Text)
            End If
            FGLoadRow(fg1, vSQL)

            vMsg = _T("帳單作廢") & ": " & vCheckNo
            DisplblMsg(lblMsg, vMsg, 0)

            ' The notifier is optional; it gets the store ID, then the operating date and the
            ' voided bill number.
            If FileExists("C:\GoBK\notify.exe") Then
                vMsg = "營業日:" & vOPDate
                vMsg = vMsg & vbCrLf & "帳單作廢:" & vCheckNo
                StartProg("C:\GoBK\notify.exe", gStoreID & vbCrLf & vMsg, 0)
            End If

            Select Case gvCustApp
                Case "DRADAVEX"
                    ' For that customer code, a past-date void also generates its void transaction
                    ' and rebuilds the DD file for the shown date.
                    If txtProcDate.Text <> gOPDate Then
                        genVoidTXN_DRADAVEX(vCheckNo)
                        genDDFile(txtProcDate.Text)
                    End If

                    ' A bill with a VIP number must have its void uploaded; the user is offered
                    ' one retry, and a second failure only warns, leaving the local void in place.
                    If gvCustApp = "DRADAVEX" And vVIPNo <> "" Then

                        If HIQbm_VoidUploadDetail(vCheckNo, vVIPNo) Then
                            HIQbm_VoidFlagCheck(vCheckNo, "UNSET")
                        Else

                            vMsg = "上傳交易取消失敗, 請問是否要重傳?"
                            If Not frmSure.ShowMsg(vMsg) Then
                                WriteAPLog(App.EXEName, _T("交易明細取消上傳失敗, 取消重傳"), vCheckNo)
                                GoTo cmdDelete_Click_Exit
                            End If

                            If HIQbm_VoidUploadDetail(vCheckNo, vVIPNo) Then
                                HIQbm_VoidFlagCheck(vCheckNo, "UNSET")
                            Else
                                WriteAPLog(App.EXEName, _T("交易明細取消上傳失敗, 二次失敗"), vCheckNo)
                                vMsg = "上傳交易取消失敗, 帳務將會作廢" & vbCrLf & vbCrLf
                                vMsg = vMsg & "請與資訊單位聯繫, 後台作廢APP本筆帳務資料"
                                frmMsg.ShowMsg(vMsg)
                            End If
                        End If
                    End If
            End Select

            ' A missing CancelR parameter counts as off; the value is uppercased, so "y" also
            ' turns it on.
            If GetParamValue("CancelR", vCancelR) = False Then
                vCancelR = ""
            Else
                vCancelR = UCase(vCancelR)
            End If

            If vCancelR = "Y" Then
                ' Only past-date voids reach this part. The void transaction is skipped when the
                ' discount path already ran for a month change, but the DD file is always rebuilt.
                If txtProcDate.Text <> gOPDate Then
                    If vSameMonth And vUseInvDisc = "Y" Then

                    Else
                        genVoidTXN_DRADAVEX(vCheckNo)
                    End If

                    genDDFile(txtProcDate.Text)
                End If
            End If
        End If

' Every path, including errors, ends here. On Error Resume Next keeps the UI restore from raising
' again, and the form is re-enabled.
cmdDelete_Click_Exit:
        On Error Resume Next
        Me.Enabled = True
        Me.Cursor = Cursors.Default
        Exit Sub

cmdDelete_Click_Error:
        ' ErrorProc reports the failure under the handler's name, and control then jumps to the
        ' exit label.
        ErrorProc("cmdDelete_Click")
        GoTo cmdDelete_Click_Exit
        Resume Next
    End Sub

    Private Sub cmdCheckUnVoid_Click(sender As System.Object, e As System.EventArgs) Handles cmdCheckUnVoid.Click
        On Error GoTo cmdCheckUnVoid_Click_Error
        Dim nRS As FitsRS
        Dim vMsg As String = ""
        Dim vBillTime As String
        Dim vCheckNo As String
        Dim iCount As Integer
        Dim vInvoiceNo As Object
        Dim vOPDate As String
        Dim vPosID As String
        Dim vCheckRemark As String

        If fg1.Row < 1 Then
            vMsg = _T("請先點選帳單")
            DisplblMsg(lblMsg, vMsg, 0)
            GoTo cmdCheckUnVoid_Click_Exit
        End If

        ' Hiding the button prevents a second click while the restore runs; the exit label shows
        ' it again.
        cmdCheckUnVoid.Visible = False
        DoEvents()

        vOPDate = CType(fg1.Item(fg1.Row, FG1_OPDate), String)
        If vOPDate = "" Then vOPDate = txtProcDate.Text

        vBillTime = CType(fg1.Item(fg1.Row, FG1_BillTime), String)
        vCheckNo = CType(fg1.Item(fg1.Row, FG1_CheckNo), String)

        vCheckRemark = CType(fg1.Item(fg1.Row, FG1_Remark), String)
        vPosID = CType(fg1.Item(fg1.Row, FG1_POSID), String)

        vSQL = "Select * From OCHECK "
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(vCheckNo)
        nRS = FitsDB.goFC.Execute(vSQL)
        ' The bill must still exist in OCHECK; its DelMark, not the grid, decides whether it is
        ' voided.
        If nRS.EOF Then
            vMsg = _T("查詢帳單檔錯誤") & ":" & vbCrLf & vCheckNo
            frmMsg.ShowMsg(vMsg)
            GoTo cmdCheckUnVoid_Click_Exit
        End If

        If (nRS("DelMark") & "") = "" Then
            vMsg = _T("本筆帳單沒有作廢, 無法復原") & vbCrLf & vCheckNo
            frmMsg.ShowMsg(vMsg)
            GoTo cmdCheckUnVoid_Click_Exit
        End If

        ' The remark must start with the void marker, accepted either as the translated text or as
        ' the literal text, before the stored data is trusted for a restore.
        If LeftFS(vCheckRemark, 2) <> _T("作廢") And LeftFS(vCheckRemark, 2) <> "作廢" Then
            vMsg = _T("備份欄位格式錯誤無法復原") & vbCrLf
            vMsg = vMsg & ":" & vCheckNo
            frmMsg.ShowMsg(vMsg)
            WriteLog(_T("作廢") & "=>" & vCheckRemark)
            GoTo cmdCheckUnVoid_Click_Exit
        End If

        vMsg = _T("確定要復原這張帳單的交易資料嗎?") & vbCrLf
        vMsg = vMsg & "=>" & vCheckNo
        If Not frmSure.ShowMsg(vMsg) Then
            GoTo cmdCheckUnVoid_Click_Exit
        End If

        ' CheckUnVoid restores the bill's transaction data; if it fails, invoices are left
        ' untouched.
        If CheckUnVoid(vCheckNo) = False Then GoTo cmdCheckUnVoid_Click_Exit

        vSQL = "Select InvNo From INVOICE"
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(vCheckNo)
        vSQL = vSQL & "  AND DelMark = 'X' "
        nRS = FitsDB.goFC.Execute(vSQL)
        iCount = 0
        ' Only invoices marked 'X' are gathered, each followed by a line break, so a single
        ' invoice leaves one trailing break.
        If nRS.EOF Then
        Else
            vInvoiceNo = ""
            Do While Not nRS.EOF
                iCount += 1
                vInvoiceNo = vInvoiceNo & nRS("InvNo") & vbCrLf
                nRS.MoveNext()
            Loop

            If iCount = 1 Then
                ' Keeping the first ten characters drops the trailing line break the loop added
                ' for a ten-character invoice number.
                vInvoiceNo = LeftFS(vInvoiceNo, 10)
                If Not InvoiceUnVoid(vInvoiceNo) Then
                    WriteAPLog(App.EXEName, _T("發票作廢取消失敗"), _T("發票號碼:") & vInvoiceNo)
                End If
            Else
                vMsg = "原作廢發票:" & vbCrLf & vInvoiceNo
                vMsg = vMsg & "是否一併取消作廢?"
                ' For several invoices the user is asked once, and the update clears DelMark and
                ' stamps UpdDate on every invoice of the bill, not only the 'X' ones.
                If frmSure.ShowMsg(vMsg) Then
                    vSQL = "UPDATE INVOICE SET DelMark = '' "
                    vSQL = vSQL & " , UpdDate = " & gGetDate
                    vSQL = vSQL & " WHERE CheckNo = " & QuotStr(vCheckNo)
                    FitsDB.goFC.Execute(vSQL, vRecAffected)
                    ' The confirmation message and log appear only if at least one invoice row
                    ' changed.
                    If vRecAffected >= 1 Then
                        WriteAPLog(App.EXEName, "發票復原", "帳單號碼:" & vCheckNo)
                        vMsg = "相關發票已復原."
                        frmMsg.ShowMsg(vMsg)
                    End If
                End If
            End If
        End If

        ' Unlike cmdDelete_Click, the reload here matches by bill number alone, with no date
        ' filter.
        vSQL = msSQLOCHECK
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(vCheckNo)
        FGLoadRow(fg1, vSQL)

cmdCheckUnVoid_Click_Exit:
        On Error Resume Next

        cmdCheckUnVoid.Visible = True

        Exit Sub

cmdCheckUnVoid_Click_Error:
        ErrorProc("cmdCheckUnVoid_Click")
        GoTo cmdCheckUnVoid_Click_Exit
        Resume Next
    End Sub

    Private Sub fg1_DoubleClick(sender As System.Object, e As System.EventArgs) Handles fg1.DoubleClick
        On Error GoTo fg1_DblClick_Error
        Dim vMsg As String
        Dim vCheckNo As String
        vCheckNo = ""

        vMsg = ""

        ' A grid holding only its header row has no bill to open.
        If fg1.Rows = 1 Then GoTo fg1_DblClick_Exit
        Dim r As Object
        r = fg1.Row
        ' The selected row must lie between the first data row and the last row.
        If r < 1 Or r > fg1.Rows - 1 Then
            GoTo fg1_DblClick_Exit
        End If

        vCheckNo = CType(fg1.Item(r, FG1_CheckNo), String)

        lblMsg.Text = vCheckNo

        ' fmQryOrder shows the order behind the double-clicked bill number.
        fmQryOrder.QryOrder(vCheckNo)

fg1_DblClick_Exit:
        On Error Resume Next
        Exit Sub

fg1_DblClick_Error:
        ErrorProc("fg1_DoubleClick")
        GoTo fg1_DblClick_Exit
        Resume Next
    End Sub

    Private Sub cmdGenDDfile_Click(sender As Object, e As EventArgs) Handles cmdGenDDfile.Click
        ' Labels are local to each procedure, so these labels are separate from the double-click
        ' handler's labels of the same name.
        On Error GoTo fg1_DblClick_Error
        Dim vMsg As String
        Dim vCheckNo As String
        vCheckNo = ""

        vMsg = ""

        Dim r As Object
        Dim vProcDate As Object

        r = fg1.Row

        If fg1.Rows > 1 Then
            ' The date comes from the first data row, not the selected row; the grid is expected
            ' to hold bills of one date.
            vProcDate = fg1.Item(1, FG1_OPDate)

            ' An empty date or the operating date is refused, so the DD file is rebuilt only for a
            ' closed past day.
            If vProcDate = "" Or vProcDate = gOPDate Then
                vMsg = _T("當日資料不能重轉")
                frmMsg.ShowMsg(vMsg)
            Else
                Me.Cursor = Cursors.WaitCursor
                cmdGenDDfile.Visible = False
                genDDFile(vProcDate)
            End If

        End If

fg1_DblClick_Exit:
        On Error Resume Next
        ' The cursor and button are restored on every path, because the button was hidden before
        ' genDDFile ran.
        Me.Cursor = Cursors.Default

        cmdGenDDfile.Visible = True

        Exit Sub

fg1_DblClick_Error:
        ErrorProc("cmdGenDDfile_Click")
        GoTo fg1_DblClick_Exit
        Resume Next
    End Sub

End Class
