' Builds and delivers the daily business report for 58 mm receipt paper for one operating date.
' PrintDailyRpt58mm opens a document on moPrintForm.vsp and prints a header. It calls DailySum58mm
' for the day summary, then prints one table row per OCHECK bill of that date in check-number
' order. A bill/customer count line, the payment summary from PrintPaySum58mm and a print-time
' footer follow, and most printed lines are also passed to moPrintForm.AddFGLine. In silent mode
' messages go to the log, only totals are printed and nothing is previewed, printed or sent;
' otherwise the document is previewed or printed directly and may be sent on afterwards.
Imports VSPrinter8Lib

Partial Public Class fmAP301
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' pvOPDate serves both as a SQL date through goFC.QuotDate and as display text in the header
    ''' and footer. pbSilent selects logging instead of message boxes, totals-only output and
    ''' ErrorSave instead of ErrorProc; both the normal and the error path leave through ExitProc.
    ''' </summary>
    Public Sub PrintDailyRpt58mm(ByVal pvOPDate As String, _
                                 Optional ByVal pbSilent As Boolean = False)
        'pvOPDate は、yyyy/MM/dd
        On Error GoTo ErrorHandler
        Dim moRs, rsTmp, rsCashOut As FitsRS
        Dim sField, sItem, sMsg As String
        Dim vParagraph As Object
        Dim vOPDate As Object

        Dim vBillTime, vCheckNo, vCustTotal, vCheckDate, vOrderAmt As Object
        Dim vService, vDeductAmt, vDiscount, vTax As Object
        Dim vCheckAmt, vCashAmt, vPayType, vPayTypeAmt, vRmk, vDelMark As Object
        Dim sPayType, nCashOutAmt As Object
        Dim vPayAmt1, vPayAmt2, vPayAmt3, vPayAmt4 As Decimal
        Dim nCheckSum, nTotalAmt, nCashSum As Decimal
        Dim nServiceSum, nDiscountSum, nTaxSum As Decimal
        Dim nCustSum As Integer, nCount As Integer

        Dim vPay1Cap, vPay2Cap, vPay3Cap As String
        Dim vPay4Cap As String
        Dim vCardCount, sCardType As Object

        Dim nCashBillCnt As Object
        ' The checkbox state is captured before anything changes it, so that ExitProc can restore
        ' it after a silent run has forced totals-only output.
        Dim bTotalOnly As Boolean = chkTotalOnly.Checked

        nTotalAmt = 0 : nCashSum = 0 : nCustSum = 0 : nCheckSum = 0
        nServiceSum = 0 : nDiscountSum = 0 : nTaxSum = 0 : nCount = 0

        sMsg = ""

        vPay1Cap = "" : vPay2Cap = "" : vPay3Cap = "" : vPay4Cap = ""

        Cursor = Cursors.WaitCursor
        ' With '#' as the column separator and ';' as the row separator, every AddTable string
        ' below is built as cell#cell#cell; .
        moPrintForm.vsp.TableSep = "#;"
        moPrintForm.vsp.StartDoc()

        vOPDate = pvOPDate
        getMainPayType(vPay1Cap, vPay2Cap, vPay3Cap, vPay4Cap)

        vSQL = " SELECT  CheckNo, BillTime, CheckDate "
        vSQL &= ", OrderAmt, CustTotal, CheckAmt, CashAmt, DeductAmt "
        vSQL &= " , PayAmt1, PayAmt2, PayAmt3, PayAmt4 "
        vSQL &= ", Service,Discount,Tax,PayType "
        ' PayTypeAmt is computed by the query as the non-cash part of each bill, CheckAmt minus
        ' CashAmt.
        vSQL &= ", (CheckAmt-CashAmt) as PayTypeAmt, Remark, DelMark, CustNo "
        vSQL &= "  From OCHECK "
        vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(vOPDate)
        vSQL &= "  ORDER BY CheckNo "
        moRs = goFC.Execute(vSQL, 0)
        ' An empty result only produces the message. The document is still built and delivered,
        ' with a header, no bill rows and zero totals.
        If moRs.EOF Then
            sMsg = _T("沒有找到資料", "")
            If pbSilent Then
                WriteLog(sMsg)
            Else
                frmMsg.ShowMsg(sMsg, "", False)
            End If
        End If

        moPrintForm.fvHeader = _T("日報表", "") & FormatFS(vOPDate, "YYYYMMDD")
        With moPrintForm.vsp
            ' The BRATAREX customer gets 50-unit side margins instead of 250, which leaves a wider
            ' printable area on the 58 mm paper.
            If gvCustApp = "BRATAREX" Then '2015/03/12 特殊處理
                WriteLog("BRATAREX TEST")
                .MarginLeft = 50 '2015-01-01 250
                .MarginRight = 50 '2015-01-01 250
            Else
                .MarginLeft = 250 '2015-01-01 250
                .MarginRight = 250 '2015-01-01 250
            End If
            .MarginTop = 700
            .FontName = "Tahoma"
            .FontBold = True
            .FontSize = 11
            .LineSpacing = 120
            .SpaceBefore = 70
            .TextAlign = TextAlignSettings.taLeftTop
            vParagraph = "   " & _T("營業日報表", "")
            .Paragraph = vParagraph
            moPrintForm.AddFGLine(vParagraph)

            .TextAlign = TextAlignSettings.taLeftTop
            vParagraph = _T("店名", "") & ": " & gStoreID
            .Paragraph = vParagraph
            moPrintForm.AddFGLine(vParagraph)

            vParagraph = _T("營業日", "") & ": " & vOPDate & "(" & CWeekDay(vOPDate) & ")"
            .Paragraph = vParagraph
            moPrintForm.AddFGLine(vParagraph)
            moPrintForm.AddFGLine("")

            ' This call sits after the three header lines and before the bill table, so its output
            ' lands in that position in the document.
            Call DailySum58mm(vOPDate, gStoreID)

            ' This sets the checkbox itself; its earlier state is put back in the cleanup after a
            ' silent run.
            If pbSilent Then
                chkTotalOnly.Checked = True
            End If


            .CurrentY = .CurrentY + 200
            .FontBold = False
            .FontSize = 9

            ' Three columns of 700, 800 and 1200 twips, aligned left, right and left. Their 2700
            ' total matches the single centered column used for the count line after the loop.
            sField = "<700#>800#<1200;"
            sItem = _T("單號#結帳額#備註/付款;", "")
            sMsg = sItem
            If Not chkTotalOnly.Checked Then
                .AddTable(sField, "", sMsg)
                moPrintForm.AddFGLine(sMsg)
            End If

            Dim nPay1Amt As Decimal
            Dim nPay2Amt As Decimal
            Dim nPay3Amt As Decimal
            Dim nPay4Amt As Decimal

            Dim nPay4Cnt, nPay1Cnt, nPay2Cnt, nPay3Cnt As Object
            Dim nInvCash, nDeleted As Object
            nCashBillCnt = 0 : nPay1Cnt = 0 : nPay2Cnt = 0 : nPay3Cnt = 0 : nPay4Cnt = 0 : nDeleted = 0 : nInvCash = 0

            Do While Not moRs.EOF
                vBillTime = moRs("BillTime") & ""
                vCheckNo = moRs("CheckNo") & ""
                vDelMark = moRs("DelMark") & ""

                vCustTotal = ValFS(moRs("CustTotal") & "")
                vCheckDate = moRs("CheckDate") & ""
                vOrderAmt = ValFS(moRs("OrderAmt") & "")
                vService = ValFS(moRs("Service") & "")
                vDeductAmt = ValFS(moRs("DeductAmt") & "")
                vDiscount = ValFS(moRs("Discount") & "")
                vTax = ValFS(moRs("Tax") & "")

                vCheckAmt = ValFS(moRs("CheckAmt") & "")
                vCashAmt = ValFS(moRs("CashAmt") & "")
                vDeductAmt = ValFS(moRs("DeductAmt") & "")

                vPayAmt1 = ValFS(moRs("PayAmt1") & "")
                vPayAmt2 = ValFS(moRs("PayAmt2") & "")
                vPayAmt3 = ValFS(moRs("PayAmt3") & "")
                vPayAmt4 = ValFS(moRs("PayAmt4") & "")
                vPayType = moRs("PayType") & ""

                sPayType = ""
                sPayType = goFC.CodeDscp("PayType", vPayType)

                '若有使用DM，顯示付款方式為"-DM"
                If vDeductAmt > 0 Then
                    sPayType = "-DM"
                End If
                vPayTypeAmt = ValFS(moRs("PayTypeAmt") & "")
                vRmk = moRs("Remark") & ""

                If vDelMark = "X" Then nDeleted = nDeleted + 1

                nCount = nCount + 1
                nTotalAmt = nTotalAmt + vOrderAmt
                nCustSum = nCustSum + vCustTotal
                nCheckSum = nCheckSum + vCheckAmt
                nCashSum = nCashSum + vCashAmt
                nServiceSum = nServiceSum + vService
                nDiscountSum = nDiscountSum + vDiscount
                nTaxSum = nTaxSum + vTax

                vCardCount = 0
                sCardType = ""
                ' The invoice lookup runs only when one of these switches is on. Otherwise
                ' vCardCount stays 0 and sCardType stays empty, so no card substitution happens
                ' and nInvCash stays 0.
                If chkInvCash.Checked Or gvInputCardType = "Y" Then
                    vSQL = "SELECT * FROM INVOICE "
                    vSQL = vSQL & " WHERE CheckNo = " & QuotStr(vCheckNo, False)
                    vSQL &= "   AND DelMark <> 'X' "
                    rsTmp = goFC.Execute(vSQL, 0)
                    Do While Not rsTmp.EOF
                        vCardCount = vCardCount + 1
                        ' Card types of all live invoice rows are concatenated without a
                        ' separator. This combined text replaces the description only when it
                        ' equals the credit-card label.
                        sCardType = sCardType & rsTmp("CardType") & ""
                        rsTmp.MoveNext()
                    Loop
                    If sPayType = _T("信用卡", "") And sCardType <> "" Then
                        sPayType = sCardType
                    End If
                End If

                ' nCashBillCnt counts every bill that has any cash part.
                If vCashAmt > 0 Then
                    nCashBillCnt = nCashBillCnt + 1
                    ' nInvCash adds a bill's cash part only when that bill has at least one live
                    ' invoice row.
                    If vCardCount > 0 Then
                        nInvCash = nInvCash + vCashAmt
                    End If
                End If

                nCashOutAmt = 0
                ' For a negative bill, the sum of negative-price order items on the same date that
                ' point back to this check and start with the expense label decides the display. A
                ' negative sum relabels the payment text as expense.
                If vCheckAmt < 0 Then
                    vSQL = "Select Sum(Amt) as SumAmt"
                    vSQL = vSQL & "   From Orderi "
                    vSQL = vSQL & "  Where OPDate = " & goFC.QuotDate(vOPDate)
                    vSQL = vSQL & "    And refCheckNo = " & QuotStr(vCheckNo, False)
                    vSQL = vSQL & "    And Price < 0 "
                    vSQL = vSQL & "    And ItemName Like '" & _T("支出", "") & "%' "
                    rsCashOut = goFC.Execute(vSQL, 0)
                    If Not rsCashOut.EOF Then
                        nCashOutAmt = ValFS(rsCashOut("SumAmt") & "")
                    End If
                    If nCashOutAmt < 0 Then
                        sPayType = _T("支出", "")
                    End If
                End If

                ' The non-cash part goes to the total of the bill's pay type. For example,
                ' CheckAmt 500 and CashAmt 200 with PayType "2" add 300 to nPay2Amt and 1 to
                ' nPay2Cnt. An empty type adds nothing anywhere.
                Select Case vPayType
                    Case ""
                    Case "1" '現金
                        nPay1Amt = nPay1Amt + (vCheckAmt - vCashAmt)
                        nPay1Cnt = nPay1Cnt + 1
                    Case "2" '刷卡
                        nPay2Amt = nPay2Amt + (vCheckAmt - vCashAmt)
                        nPay2Cnt = nPay2Cnt + 1
                    Case "3" '轉帳
                        nPay3Amt = nPay3Amt + (vCheckAmt - vCashAmt)
                        nPay3Cnt = nPay3Cnt + 1
                    Case "X" '當有刷卡->不合併, 為PayAmt1 ,  PayAmt2 and PayAmt3
                        ' A split bill adds each of its four stored payment columns to its own
                        ' total but increases only the fourth count.
                        nPay1Amt = nPay1Amt + vPayAmt1
                        nPay2Amt = nPay2Amt + vPayAmt2
                        nPay3Amt = nPay3Amt + vPayAmt3
                        nPay4Amt = nPay4Amt + vPayAmt4
                        nPay4Cnt = nPay4Cnt + 1
                    Case Else
                        nPay4Amt = nPay4Amt + (vCheckAmt - vCashAmt)
                        nPay4Cnt = nPay4Cnt + 1
                End Select

                ' The cash suffix is appended only to coded bills, so the example above shows its
                ' payment text followed by the cash label and 200.
                If vPayType <> "" And vCashAmt > 0 Then
                    If vCashAmt > 0 Then
                        sPayType = sPayType & _T("+現金", "") & CStr(vCashAmt)
                    End If
                End If

                If vDelMark = "X" Then
                    ' A voided bill shows only a short remark. If the first four characters equal
                    ' the cancellation phrase, characters 3 and 4 are kept; otherwise the first
                    ' two characters are kept.
                    Select Case LeftFS(vRmk, 4)
                        Case _T("帳單取消", "")
                            vRmk = Mid(vRmk, 3, 2)
                        Case Else
                            vRmk = LeftFS(vRmk, 2)
                    End Select
                End If

                ' Each row holds the check number, the amount formatted with gAmtFmt, and
                ' remark/payment text. It is added only when detail output is on, but the totals
                ' above are always accumulated.
                sMsg = ""
                sMsg = sMsg & vCheckNo & "#"
                sMsg = sMsg & FormatFS(vCheckAmt, gAmtFmt) & "#"
                sMsg = sMsg & vRmk & "/" & sPayType & ";"
                If Not chkTotalOnly.Checked Then
                    .AddTable(sField, sItem, sMsg, "", "", True)
                    moPrintForm.AddFGLine(sMsg)
                End If
                moRs.MoveNext()
            Loop

            sMsg = ""
            ' nCount includes voided bills, which are reported again in brackets. nCustSum sums
            ' CustTotal over all rows.
            sMsg = sMsg & _T("帳單共", "") & nCount & _T("筆", "")
            If nDeleted > 0 Then
                sMsg = sMsg & _T("(作廢", "") & CStr(nDeleted) & _T("筆)", "")
            End If
            sMsg = sMsg & _T(", 客數:", "") & FormatFS(nCustSum, "#,##0") & ";"

            sField = "^2700;"
            .TextAlign = TextAlignSettings.taCenterMiddle
            .AddTable(sField, "", sMsg)
            moPrintForm.AddFGLine(sMsg)

            .FontSize = 11
            .CurrentY = .CurrentY + 200
            .LineSpacing = 120
            .SpaceBefore = 70
            .TextAlign = TextAlignSettings.taLeftTop
            ' Font, spacing and alignment are reset first so the payment summary prints in the
            ' header style rather than the table style.
            Call PrintPaySum58mm(vOPDate, gStoreID)

            .FontSize = 10
            .FontBold = False
            vParagraph = _T("列印", "") & ": " & FormatFS(Now, "yyyy-MM-dd HH:mm")
            .Paragraph = vParagraph
            .CurrentY = .CurrentY + 300
            vParagraph = _T("日期", "") & ": " & vOPDate & "(" & CWeekDay(vOPDate) & ")"
            .Paragraph = vParagraph
            moPrintForm.AddFGLine(vParagraph)

        End With

        ' The document must be closed here before the preview or print calls below can use it.
        moPrintForm.vsp.EndDoc()

        Cursor = Cursors.Default
        If pbSilent Then
        Else
            Dim NoPreviewDR As String
            NoPreviewDR = goFC.Param("NoPreviewDR", "")

            ' Direct printing without a preview happens only for the AP209 executable with
            ' parameter NoPreviewDR set to Y. One customer setting skips even that print but still
            ' gets the completion message.
            If UCase(App.EXEName) = "AP209" And NoPreviewDR = "Y" Then
                If gvCustApp = "MILK" Then
                Else
                    moPrintForm.vsp.PrintDoc()
                End If
                sMsg = _T("日結完成", "")
                frmMsg.ShowMsg(sMsg, "", False)
            Else
                moPrintForm.ShowDialog()
            End If

            Dim sNotifyProgram As Object
            sNotifyProgram = "C:\LorveRo\notify.exe"
            ' AP209 always sends when the notify program exists. Other executables send only when
            ' the resend box is checked. The same rule applies to SendAR01 below, which depends on
            ' mvAR01Key instead of the file.
            If FileExists(sNotifyProgram) Then
                If UCase(App.EXEName) = "AP209" Then
                    SendAR01_Notify(vOPDate)
                Else
                    If chkResendEMail.Checked Then
                        SendAR01_Notify(vOPDate)
                    End If
                End If
            End If

            If mvAR01Key <> "" Then
                If UCase(App.EXEName) = "AP209" Then
                    SendAR01(vOPDate)
                Else
                    If chkResendEMail.Checked Then
                        SendAR01(vOPDate)
                    End If
                End If
            End If
        End If

ExitProc:
        ' Resume Next keeps cleanup running even if restoring the cursor or the checkbox raises an
        ' error.
        On Error Resume Next
        Cursor = Cursors.Default
        If pbSilent Then chkTotalOnly.Checked = bTotalOnly
        Exit Sub
ErrorHandler:
        ' Silent runs record the error through ErrorSave instead of ErrorProc. Both branches jump
        ' back to ExitProc so that the cursor and the checkbox are restored.
        If pbSilent Then
            ErrorSave("fmAP301_PrintDailyRpt58mm", "")
            GoTo ExitProc
        End If
        ErrorProc("fmAP301_PrintDailyRpt58mm")
        GoTo ExitProc
        Resume Next
    End Sub


End Class
