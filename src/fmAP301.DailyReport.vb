' Builds one operating day's business report from the bills in OCHECK and sends it to the bill
' printer or a preview. PrintDailyRpt sets up the print document on moPrintForm and writes a
' header. It then runs DailyProdSum (when enabled) and DailySummary, and walks the day's bills in
' bill-number order, adding to counts and totals and, unless totals-only is on, adding a table row
' per bill plus one row per part of a split payment. Every printed table line is also passed to
' moPrintForm.AddFGLine. After the bill section come the bill count, optional invoice cash lines
' and PRINTPAYTYPESUM. When the 58mm setting is on, PrintDailyRpt58mm does the work instead.
Partial Public Class fmAP301
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' pvOPDate is the operating date to report. A pvTM88Form of "Y" points the document at the
    ''' stored bill printer and allows the 58mm path. pbSilent sends messages to the log, forces
    ''' totals only, and skips the preview, printing and sending steps at the end.
    ''' </summary>
    Sub PrintDailyRpt(pvOPDate As String _
                     , Optional pvTM88Form As String = "Y" _
                     , Optional pbSilent As Boolean = False _
                      )
        ' In silent mode an error is saved and the routine jumps to LExit, which ends the report.
        ' Otherwise the error is reported and execution resumes at the next statement, so one
        ' failed step does not stop the rest.
        On Error GoTo L2
        Dim rs As FitsRS
        Dim sColFmt, sPara, sLine As String
        Dim msg As String = ""
        Dim sPayType, sStr As String
        Dim sPayType1 As String = "", sPayType2 As String = "", sPayType3 As String = "", sPayType4 As String = ""
        Dim oDate As Object
        Dim BillCnt, vCustNum As Integer
        Dim vCheckTotal, vCashTotal, vDisTotal, vServTotal, vOrderTotal, vTaxTotal As Decimal
        Dim vPayTotal1, vPayTotal2, vPayTotal3, vPayTotal4 As Decimal
        Dim OtherPayCnt, Pay3Cnt, Pay2Cnt, Pay1Cnt As Object
        Dim iDeductAmt, iCashBillCnt As Object
        Dim iBillTime, iCheckNo, iBillVoid, iBillCust As Object
        Dim iPayTotal As Object
        Dim iRemark, iCheckDate, iOrderAmt, iServiceAmt As Object
        Dim iPayAmt1, iPayAmt2, iPayAmt3, iPayAmt4 As Object
        Dim iPayType, iDelMark As Object
        Dim iDisAmt, iTaxAmt, iCheckAmt, iCashAmt As Object
        Dim rsCashOut As FitsRS, inv As FitsRS
        Dim vCardType As String
        Dim InvQty As Object
        Dim sNoPreviewDR As String
        Dim InvCashAmt, InvTotalAmt, iCashOutAmt As Object
        Dim DrPPrinter, sPrintCheck58mm As String
        ' Keeps the user's totals-only choice so LExit can put it back after silent mode has
        ' forced it on.
        Dim bTotalOnly As Boolean = chkTotalOnly.Checked

        DrPPrinter = GetSetting("AP7", "KP", "CPrinter", "")
        moPrintForm = New frmVSPBlank
        moPrintForm.ResetPage(12)

        If pvTM88Form = "Y" Then
            ' A missing printer only produces a message; the device is left unchanged and the
            ' report still runs.
            If Not moPrintForm.IsPrinterInstalled(DrPPrinter) Then
                msg = _T("帳單印表機未設定", "") & ":" & DrPPrinter
                If pbSilent Then
                    WriteLog(msg)
                Else
                    frmMsg.ShowMsg(msg)
                End If
            Else
                moPrintForm.vsp.Device = DrPPrinter
            End If

            sPrintCheck58mm = GetSetting("AP7", "KP", "PrintCheck58mm", "")
            ' The 58mm routine replaces everything below; jumping to LExit skips the main
            ' document. The checkbox has not been changed yet at this point.
            If sPrintCheck58mm = "Y" Then
                msg = _T("[58mm列印程序]", "")
                DisplblMsg(lblMsg, msg)
                WriteLog(msg)
                PrintDailyRpt58mm(pvOPDate, pbSilent)
                GoTo LExit
            End If
        End If

        Me.Cursor = Cursors.WaitCursor
        ' Every format string and row below uses '#' to separate columns and ';' to end a row.
        moPrintForm.vsp.TableSep = "#;"
        moPrintForm.vsp.StartDoc()

        oDate = pvOPDate
        ' Fills the four payment-type names that label the rows for split payments.
        getMainPayType(sPayType1, sPayType2, sPayType3, sPayType4)
        vSQL = " SELECT  CheckNo, BillTime, CheckDate "
        vSQL &= ", OrderAmt, CustTotal, CheckAmt, CashAmt, DeductAmt "
        vSQL &= " , PayAmt1, PayAmt2, PayAmt3, PayAmt4 "
        vSQL &= ", Service,Discount,Tax,PayType "
        vSQL &= ", (CheckAmt-CashAmt) as PayTypeAmt, Remark, DelMark, CustNo "
        vSQL &= "  From OCHECK "
        vSQL &= " Where OPDate = " & goFC.QuotDate(oDate)
        vSQL &= "  ORDER BY CheckNo "
        rs = goFC.Execute(vSQL)
        ' With no bills, only the message is given. The header, summaries and zero totals are
        ' still printed because the loop body never runs.
        If rs.EOF Then
            msg = _T("沒有找到資料", "")
            If pbSilent Then
                WriteLog(msg)
            Else
                frmMsg.ShowMsg(msg)
            End If
        End If

        moPrintForm.fvHeader = _T("日報表", "") & bmBase.FormatFS(oDate, "YYYYMMDD")
        With moPrintForm.vsp
            ' Chooses a layout from the page width: narrow pages get small margins, and wide pages
            ' get two columns and larger spacing. Anything in between uses the middle settings.
            If .PageWidth < 3900 Then
                .MarginLeft = 150
                .MarginRight = 150
            ElseIf .PageWidth > 9000 Then
                .MarginLeft = 750
                .MarginRight = 750
                .Columns = 2
                .LineSpacing = 120
                .SpaceBefore = 70
            Else 'for 210x140mm
                .MarginLeft = 350
                .MarginRight = 350
                .LineSpacing = 100
                .SpaceBefore = 20
                WriteLog("Default Mode:350/350/100/20")
            End If
            .MarginTop = 700
            .FontBold = True
            .FontSize = 12
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftTop

            sPara = "     " & _T("營業日報表", "")
            .Paragraph = sPara
            moPrintForm.AddFGLine(sPara)

            sPara = _T("店名", "") & ": " & gStoreID
            .Paragraph = sPara
            moPrintForm.AddFGLine(sPara)

            sPara = _T("營業日", "") & ": " & oDate & "(" & bmBase.CWeekDay(oDate) & ")"
            .Paragraph = sPara
            moPrintForm.AddFGLine(sPara)
            moPrintForm.AddFGLine("")

            If gvProdAPP = "Y" Then
                .CurrentY += 100
                DailyProdSum(oDate, gStoreID)
            End If

            WriteLog("DailySummary..")
            DailySummary(oDate, gStoreID)
            WriteLog("DailySummary OK")
            ' Silent mode forces totals only, so no per-bill rows are added. The box is put back
            ' afterwards.
            If pbSilent Then chkTotalOnly.Checked = True

            '1.列印訂單明細
            .CurrentY += 200
            .FontBold = False
            .FontSize = 9
            .MarginLeft = 200

            ' Four columns: bill number (left), amount (right), remark (right), payment label
            ' (left). For the 8X21 customer app the amount column is widened from 850 to 1100.
            sColFmt = "<1300#>850#>700#<800;" : sLine = _T("帳單號碼#結帳額#備 註#付款別;", "")
            If gvCustApp = "8X21" Then
                sColFmt = "<1300#>1100#>700#<800;" : sLine = _T("帳單號碼#結帳額#備 註#付款別;", "")
            End If
            sPara = sLine
            ' The column header is added only when per-bill rows will follow.
            If Not chkTotalOnly.Checked Then
                .AddTable(sColFmt, "", sPara)
                moPrintForm.AddFGLine(sPara)
            End If

            ' These counters are Object variables, so they must start at 0 before the loop adds to
            ' them.
            iCashBillCnt = 0
            Pay1Cnt = 0
            Pay2Cnt = 0
            Pay3Cnt = 0
            OtherPayCnt = 0
            iBillVoid = 0
            InvCashAmt = 0

            Do While Not rs.EOF
                ' Appending "" turns database nulls into empty strings, so ValFS and the
                ' comparisons below get text instead of null.
                iBillTime = rs("BillTime") & ""
                iCheckNo = rs("CheckNo") & ""
                iDelMark = rs("DelMark") & ""
                iBillCust = bmBase.ValFS(rs("CustTotal") & "")
                iCheckDate = rs("CheckDate") & ""

                iOrderAmt = bmBase.ValFS(rs("OrderAmt") & "")
                iServiceAmt = bmBase.ValFS(rs("Service") & "")
                iDeductAmt = bmBase.ValFS(rs("DeductAmt") & "")
                iDisAmt = bmBase.ValFS(rs("Discount") & "")
                iTaxAmt = bmBase.ValFS(rs("Tax") & "")

                iCheckAmt = bmBase.ValFS(rs("CheckAmt") & "") : iCashAmt = bmBase.ValFS(rs("CashAmt") & "")
                iDeductAmt = bmBase.ValFS(rs("DeductAmt") & "")
                iPayAmt1 = bmBase.ValFS(rs("PayAmt1") & "") : iPayAmt2 = bmBase.ValFS(rs("PayAmt2") & "")
                iPayAmt3 = bmBase.ValFS(rs("PayAmt3") & "") : iPayAmt4 = bmBase.ValFS(rs("PayAmt4") & "")
                '2.PayType
                iPayType = rs("PayType") & "" : sPayType = ""
                ' An unknown code gives a blank label. Any deduction amount overrides the label
                ' with "-DM".
                If Not bmADODB.GetCodeDscp("PayType", iPayType, sPayType) Then sPayType = ""
                If iDeductAmt > 0 Then sPayType = "-DM"
                iPayTotal = bmBase.ValFS(rs("PayTypeAmt") & "")
                iRemark = rs("Remark") & ""
                'DailySummary
                If iDelMark = "X" Then iBillVoid = iBillVoid + 1
                BillCnt = BillCnt + 1
                vOrderTotal = vOrderTotal + iOrderAmt
                vCustNum = vCustNum + iBillCust
                vCheckTotal = vCheckTotal + iCheckAmt
                vCashTotal = vCashTotal + iCashAmt
                vServTotal = vServTotal + iServiceAmt
                vDisTotal = vDisTotal + iDisAmt
                vTaxTotal = vTaxTotal + iTaxAmt

                InvQty = 0 : vCardType = ""

                ' Counts the bill's non-void invoices and joins their card types. If the label is
                ' the credit-card description and card types were found, the card types replace
                ' it.
                If chkInvCash.Checked Or gvInputCardType = "Y" Then
                    vSQL = "SELECT * FROM INVOICE "
                    vSQL &= " WHERE CheckNo = " & QuotStr(iCheckNo)
                    vSQL &= "   AND DelMark <> 'X' "
                    inv = goFC.Execute(vSQL)
                    Do While Not inv.EOF
                        InvQty = InvQty + 1
                        vCardType = vCardType & inv("CardType") & ""
                        inv.MoveNext()
                    Loop
                    If sPayType = _T("信用卡", "") And vCardType <> "" Then
                        sPayType = vCardType
                    End If
                End If

                ' InvCashAmt is the cash of bills that have at least one invoice. Example: cash bills
                ' of 300 (invoiced) and 200 (not) give 300 invoiced and 200 uninvoiced cash.
                ' InvQty stays 0 when the invoice lookup is off.
                If iCashAmt > 0 Then
                    iCashBillCnt = iCashBillCnt + 1
                    If InvQty > 0 Then
                        InvCashAmt = InvCashAmt + iCashAmt
                    End If
                End If

                iCashOutAmt = 0
                ' For a negative bill, sums its negative-priced items whose name starts with the
                ' expense text. A negative sum relabels the row as an expense.
                If iCheckAmt < 0 Then
                    vSQL = "Select Sum(Amt) as SumAmt"
                    vSQL &= "   From Orderi "
                    vSQL &= "  Where OPDate = " & goFC.QuotDate(oDate)
                    vSQL &= "    And refCheckNo = " & QuotStr(iCheckNo)
                    vSQL &= "    And Price < 0 "
                    vSQL &= "    And ItemName Like '" & _T("支出", "") & "%' "
                    rsCashOut = goFC.Execute(vSQL)

                    If Not rsCashOut.EOF Then
                        iCashOutAmt = bmBase.ValFS(rsCashOut("SumAmt") & "")
                    End If
                    If iCashOutAmt < 0 Then
                        sPayType = _T("支出", "")
                    End If
                End If

                ' Blank codes add nothing to the non-cash totals. Codes 1 to 3 add the non-cash
                ' part to their own total, for example code 2 with CheckAmt 1000 and CashAmt 300
                ' adds 700 to vPayTotal2. Code X is a split, and each PayAmt goes to its own
                ' total. Any other code goes to total 4.
                Select Case iPayType
                    Case ""
                    Case "1" : vPayTotal1 = vPayTotal1 + (iCheckAmt - iCashAmt) : Pay1Cnt = Pay1Cnt + 1
                    Case "2" : vPayTotal2 = vPayTotal2 + (iCheckAmt - iCashAmt) : Pay2Cnt = Pay2Cnt + 1
                    Case "3" : vPayTotal3 = vPayTotal3 + (iCheckAmt - iCashAmt) : Pay3Cnt = Pay3Cnt + 1
                    Case "X"
                        vPayTotal1 += iPayAmt1
                        vPayTotal2 += iPayAmt2
                        vPayTotal3 += iPayAmt3
                        vPayTotal4 += iPayAmt4
                        OtherPayCnt = OtherPayCnt + 1
                    Case Else
                        vPayTotal4 = vPayTotal4 + (iCheckAmt - iCashAmt)
                        OtherPayCnt = OtherPayCnt + 1
                End Select

                ' A non-cash bill that also took cash gets the cash suffix and the cash amount
                ' added to its label.
                If iPayType <> "" And iCashAmt > 0 Then
                    If iCashAmt > 0 Then
                        sPayType = sPayType & _T("+現金", "") & CStr(iCashAmt)
                    End If
                End If

                'DailySummary END
                'TM88
                If iDelMark = "X" Then
                    Select Case LeftFS(iRemark, 4)
                        Case _T("帳單取消", "")
                            iRemark = Mid(iRemark, 3, 2)
                        Case Else
                            iRemark = LeftFS(iRemark, 2)
                    End Select
                End If
                ' Each OrderH row for the bill puts its table name in front of the remark, joined
                ' with ".". With several rows, the last one read ends up first.
                If chkT88TblName.Checked Then
                    vSQL = "Select TblName "
                    vSQL &= "   From OrderH "
                    vSQL &= "  Where OPDate = " & goFC.QuotDate(oDate)
                    vSQL &= "    And CheckNo = " & QuotStr(iCheckNo)
                    inv = goFC.Execute(vSQL)
                    Do While Not inv.EOF
                        If iRemark = "" Then
                            iRemark = inv("TblName") & ""
                        Else
                            iRemark = inv("TblName") & "." & iRemark
                        End If
                        inv.MoveNext()
                    Loop
                End If
                sLine = "" : sLine &= iCheckNo & "#"
                sLine &= FormatFS(iCheckAmt, gAmtFmt) & "#"
                sLine &= iRemark & "#"
                sLine &= sPayType & ";"

                If Not chkTotalOnly.Checked Then
                    ' sPara still holds the column header set before the loop and is passed as the
                    ' table header.
                    .AddTable(sColFmt, sPara, sLine, "", "", True)

                    moPrintForm.AddFGLine(sLine)

                    ' Each nonzero part of a split bill gets its own row. The leading "##" leaves
                    ' the first two columns empty, so the amount lands in the remark column and
                    ' the payment name in the last column. Part 1 shows the card types when
                    ' card-type input is on.
                    If iPayType = "X" Then
                        If iPayAmt1 <> 0 Then
                            If gvInputCardType = "Y" And vCardType <> "" Then

                                sLine = "##" & FormatFS(iPayAmt1, "#,##0") & "#" & vCardType & ";"
                            Else
                                sLine = "##" & FormatFS(iPayAmt1, "#,##0") & "#" & sPayType1 & ";"
                            End If
                            .AddTable(sColFmt, sPara, sLine, "", "", True)
                            moPrintForm.AddFGLine(sLine)
                        End If
                        If iPayAmt2 <> 0 Then
                            sLine = "##" & FormatFS(iPayAmt2, "#,##0") & "#" & sPayType2 & ";"
                            .AddTable(sColFmt, sPara, sLine, "", "", True)
                            moPrintForm.AddFGLine(sLine)
                        End If
                        If iPayAmt3 <> 0 Then
                            sLine = "##" & FormatFS(iPayAmt3, "#,##0") & "#" & sPayType3 & ";"
                            .AddTable(sColFmt, sPara, sLine, "", "", True)
                            moPrintForm.AddFGLine(sLine)
                        End If
                        If iPayAmt4 <> 0 Then
                            sLine = "##" & FormatFS(iPayAmt4, "#,##0") & "#" & sPayType4 & ";"
                            .AddTable(sColFmt, sPara, sLine, "", "", True)
                            moPrintForm.AddFGLine(sLine)
                        End If
                    End If
                End If
                rs.MoveNext()
            Loop
            WriteLog("PrintDailyRpt Detail done.")
            ' Undoes the 200 left margin set for the detail section; the wide layout keeps it.
            If .PageWidth < 3900 Then
                .MarginLeft = 150
                .MarginRight = 150
            ElseIf .PageWidth > 9000 Then 'do nothin
            Else
                .MarginLeft = 350
            End If
            ' One centred line with the bill count, the void count when there are any, and the
            ' customer count.
            sLine = "" : sLine &= _T("帳單共", "") & CStr(BillCnt) & _T("筆", "")
            If iBillVoid > 0 Then sLine &= _T("(作廢", "") & CStr(iBillVoid) & _T("筆)", "")
            sLine &= _T(", 客數:", "") & bmBase.FormatFS(vCustNum, "#,##0") & ";"
            sColFmt = "^3200;"
            .AddTable(sColFmt, "", sLine)
            moPrintForm.AddFGLine(sLine)
            .FontSize = 11
            .CurrentY = .CurrentY + 200
            .LineSpacing = 120
            .SpaceBefore = 70
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftTop


            sColFmt = "^1400#^600#>1400;"
            InvTotalAmt = 0
            ' InvTotalAmt holds the sum of all non-void invoice amounts for the day and prints as
            ' the invoice total. "Cash not invoiced" is total cash minus InvCashAmt.
            If chkInvCash.Checked Then
                vSQL = "SELECT Sum(InvAmt) as SumAmt FROM INVOICE "
                vSQL &= " Where OPDate = " & goFC.QuotDate(oDate)
                vSQL &= "   AND DelMark <> 'X' "
                inv = goFC.Execute(vSQL)
                If Not inv.EOF Then
                    InvTotalAmt = bmBase.ValFS(inv("SumAmt") & "")
                End If
                .FontBold = False
                sStr = "<1250#>1400;"
                ' Three lines are printed: invoiced cash, cash not invoiced, and the invoice
                ' total.
                msg = _T("現金發票", "") & "#"
                sLine = msg & FormatFS(InvCashAmt, gAmtFmt)
                .AddTable(sStr, "", sLine & ";")
                moPrintForm.AddFGLine(sLine)

                msg = _T("現金未開", "") & "#"
                sLine = msg & FormatFS(vCashTotal - InvCashAmt, gAmtFmt)
                .AddTable(sStr, "", sLine & ";")
                moPrintForm.AddFGLine(sLine)

                msg = _T("發票合計", "") & "#"
                sLine = msg & FormatFS(InvTotalAmt, gAmtFmt)
                .AddTable(sStr, "", sLine & ";")
                moPrintForm.AddFGLine(sLine)

                .CurrentY += 100
            End If
            ' Prints the payment-type section below the bill and invoice lines.
            PRINTPAYTYPESUM(oDate, gStoreID)
            WriteLog("PayTypeSum OK")
            .FontSize = 10
            .FontBold = False

            ' The print time goes only to the printed page. Only the operating-date line is passed
            ' to AddFGLine.
            sPara = _T("列印時間", "") & ": " & bmBase.FormatFS(Now, "yyyy-MM-dd HH:mm")
            .Paragraph = sPara
            .CurrentY += 300
            sPara = _T("營業日", "") & ": " & oDate & "(" & bmBase.CWeekDay(oDate) & ")"
            .Paragraph = sPara
            moPrintForm.AddFGLine(sPara)
        End With

        ' Closes the document before any preview, direct print or sending.
        moPrintForm.vsp.EndDoc()

        Me.Cursor = Cursors.Default

        ' Silent runs stop here, so nothing is shown, printed directly or sent.
        If pbSilent Then GoTo LExit

        sNoPreviewDR = goFC.Param("NoPreviewDR", "")

        ' AP209 with NoPreviewDR set to "Y" prints without a preview and then shows a completion
        ' message. For the MILK customer app it skips the direct print. Every other case opens the
        ' preview dialog.
        If UCase$(App.EXEName) = "AP209" And sNoPreviewDR = "Y" Then
            If gvCustApp = "MILK" Then
            Else
                moPrintForm.vsp.PrintDoc()
            End If
            msg = _T("日結完成", "") : frmMsg.ShowMsg(msg)
        Else

            moPrintForm.ShowDialog()
        End If
        ' The notify step runs only if this program file exists. Under AP209 it always sends;
        ' other executables send only when resend is checked.
        sPara = "C:\GoBK\notify.exe"
        If bmBase.FileExists(sPara) Then
            If UCase$(App.EXEName) = "AP209" Then
                SendAR01_Notify(oDate)
            Else
                If chkResendEMail.Checked Then
                    SendAR01_Notify(oDate)
                End If
            End If
        End If
        ' Same rule for SendAR01, which also needs a non-empty mvAR01Key.
        If mvAR01Key = "" Then
        Else
            If UCase$(App.EXEName) = "AP209" Then
                SendAR01(oDate)
            Else
                If chkResendEMail.Checked Then
                    SendAR01(oDate)
                End If
            End If
        End If

LExit:
        '~~<<ErrorTrap
        On Error Resume Next
        Me.Cursor = Cursors.Default
        ' The checkbox is restored only in silent mode, the only case that changed it.
        If pbSilent Then chkTotalOnly.Checked = bTotalOnly
        WriteLog("PrintDailyRpt Done.")
        Exit Sub
L2:
        If pbSilent Then
            bmBase.ErrorSave("fmAP301_PrintDailyRpt", "")
            Resume LExit
        Else
            ErrorProc("fmAP301_PrintDailyRpt")
            Resume Next
        End If
        '~~>>Terminate normally
    End Sub

End Class
