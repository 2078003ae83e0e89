' Prints the daily invoice summary for one operating date into the print control moPrintForm.vsp.
' Most printed lines are also passed to moPrintForm.AddFGLine. The routine runs SQL through
' goFC.Execute and walks each recordset to build the output. The report runs in this order: the
' tax-exempt total, then per-POS invoice number ranges with totals and voids, then invoices from
' earlier days voided on this date, then the optional checks controlled by the form's checkboxes.
' Running totals carry across sections: lvDayAmt sums the per-POS net amounts, and lvSumAmt is
' reused by the closing cash/card split.
Imports VB = Microsoft.VisualBasic
Imports System.Math
Partial Public Class fmAP301
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' pvOPDate is the operating date. It is quoted with goFC.QuotDate for every date filter below,
    ''' and with a time suffix for the upper bound of the void-date window.
    ''' </summary>
    Private Sub DailyInvoiceSum(ByVal pvOPDate As String)
        On Error GoTo L5

        Dim loRs As FitsRS, loRs1 As FitsRS
        Dim lvCountInvoice As Integer
        Dim lvVoidAmt As Object, lvSumVoid As Object, lvCountVoid As Object
        Dim lvSumAmt As Decimal, lvSumZeroNT As Decimal = 0, lvDayAmt As Decimal = 0
        Dim lvSumNT As Object, lvAmt As Object, lvSumNetAmt As Object
        Dim lvRangeCount As Object
        Dim lvMinInvNo As Object, lvMaxInvNo As Object, lvFirstInvNo As Object
        Dim lvLine As Object
        Dim lvInvNo As Object, lvDelMark As Object
        Dim lvPosID As Object
        Dim lvCheckAmt As Object, lvSumCheckAmt As Object
        Dim lvSumCash As Decimal, lvSumPay As Decimal, lvDiffAmt As Decimal
        Dim lvStr As String
        Dim lvPrtNT As String = ""
        ' If the PrintRptNTcalc parameter is not found, the default is "N". Otherwise the value is
        ' upper-cased, so "y" and "Y" both turn on the taxable/exempt breakdown block.
        If goFC.GetParamValue("PrintRptNTcalc", lvPrtNT) = False Then lvPrtNT = "N" Else lvPrtNT = UCase(lvPrtNT)
        Dim lvBarWidth As Integer = 3200
        With moPrintForm.vsp
            lvSumNT = 0

            vSQL = ""
            ' For each check, this sums the tax-exempt ('NT') item amounts and brings back the
            ' check's own amount through a left join on OCheck.
            vSQL = vSQL & " SELECT i.refCheckNo , Sum(i.Amt) as SumAmt , o.CheckAmt"
            vSQL = vSQL & "   From Orderi i left join OCheck o"
            vSQL = vSQL & "     on i.refCheckNo = o.CheckNo"
            vSQL = vSQL & "  Where i.OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "    AND i.RefCheckNo <> ''"
            vSQL = vSQL & "    AND i.ItemType = 'NT'"
            vSQL = vSQL & "  Group by i.refCheckNo , o.CheckAmt"
            loRs = goFC.Execute(vSQL)
            Do While Not loRs.EOF
                lvCheckAmt = ValFS(loRs.Item("CheckAmt") & "")
                lvSumCheckAmt = ValFS(loRs.Item("SumAmt") & "")
                ' The exempt sum for one check is capped at that check's amount. For example, NT
                ' items totalling 300 on a check of 250 add only 250 to lvSumNT.
                If lvSumCheckAmt > lvCheckAmt Then
                    lvSumCheckAmt = lvCheckAmt
                End If
                lvSumNT = lvSumNT + lvSumCheckAmt
                loRs.MoveNext()
            Loop
            ' The standalone exempt-total line is printed only when there is an exempt amount and
            ' the breakdown block below is off. With the block on, the exempt amount appears
            ' inside it instead.
            If lvSumNT > 0 And lvPrtNT <> "Y" Then
                .Paragraph = ""
                .CurrentY = .CurrentY - 250

                moPrintForm.AddFGLine("")

                lvStr = _T("免稅總額: ") & FormatFS(lvSumNT, gAmtFmt)
                .Paragraph = lvStr
                moPrintForm.AddFGLine(lvStr)
            End If

            If lvPrtNT = "Y" Then
                .DrawLine(.CurrentX, .CurrentY, .CurrentX + lvBarWidth, .CurrentY)
                ' The taxable turnover is muDaySum.SalesNet minus the exempt total. The net figure
                ' removes the 5% tax contained in the taxable part, rounded half up, and then adds
                ' the exempt part back. For example, SalesNet 1150 and NT 100 give taxable 1050,
                ' tax Int(50 + 0.5) = 50, and net 1000 + 100 = 1100.
                Dim lvSumZeroNTtax As Object = muDaySum.SalesNet - lvSumNT
                lvSumNetAmt = lvSumZeroNTtax - Int(lvSumZeroNTtax / 1.05 * 0.05 + 0.5)
                lvSumNetAmt = lvSumNetAmt + lvSumNT
                ' These breakdown lines go only to the print control, not to AddFGLine.
                .Paragraph = _T("應稅商品營業額: ") & FixLenRight(Format(lvSumZeroNTtax, gAmtFmt), 10)
                .Paragraph = _T("免稅商品營業額: ") & FixLenRight(Format(lvSumNT, gAmtFmt), 10)
                .Paragraph = _T("      營業總額: ") & FixLenRight(Format(muDaySum.SalesNet, gAmtFmt), 10)
                .Paragraph = _T("      營業淨額: ") & FixLenRight(Format(lvSumNetAmt, gAmtFmt), 10)
                .DrawLine(.CurrentX, .CurrentY, .CurrentX + lvBarWidth, .CurrentY)
                .CurrentY = .CurrentY + 200
            End If

            ' One row per POS gives the invoice count, the lowest and highest invoice numbers, and
            ' the amount total for the date.
            vSQL = "SELECT POSID, Count(InvNo) as CountInv "
            vSQL = vSQL & " , Min(InvNo) as MinNO"
            vSQL = vSQL & " , Max(InvNo) as MaxNo"
            vSQL = vSQL & " , Sum(InvAmt) as SumInvAmt"
            vSQL = vSQL & " From INVOICE "
            vSQL = vSQL & " Where OPDate  = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & " GROUP BY POSID "
            vSQL = vSQL & " Order BY POSID "
            loRs = goFC.Execute(vSQL)

            Do While Not loRs.EOF
                lvPosID = loRs.Item("POSID") & ""
                lvCountInvoice = ValFS(loRs.Item("CountInv") & "")
                .FontBold = True
                lvStr = lvPosID & _T("_發票起迄號碼: ")
                .Paragraph = lvStr
                moPrintForm.AddFGLine(lvStr)
                .FontBold = False
                ' Mid(..., 3) drops the first two characters, so that the remaining numeric part
                ' can be compared arithmetically.
                lvMinInvNo = Mid(loRs.Item("MinNo") & "", 3)
                lvMaxInvNo = Mid(loRs.Item("MaxNo") & "", 3)
                lvLine = "  " & loRs.Item("MinNo") & "-" & Mid(loRs.Item("MaxNo"), 3)
                ' If max - min + 1 equals the invoice count, the numbers form one unbroken run.
                ' For example, xx00000101 to xx00000150 with 50 invoices prints as the single
                ' range built on the line above.
                lvRangeCount = ValFS(lvMaxInvNo) - ValFS(lvMinInvNo) + 1
                lvFirstInvNo = ""
                lvInvNo = ""
                ' A gap or duplicate in the range, or the by-page checkbox, switches to walking
                ' every invoice of this POS in number order. The walk builds one output line per
                ' run of consecutive numbers.
                If (lvRangeCount <> lvCountInvoice) Or chkInvoiceByPage.Checked Then
                    vSQL = "Select InvNo, DelMark, InvAmt From INVOICE"
                    vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
                    vSQL = vSQL & "   AND POSID = " & QuotStr(lvPosID)
                    vSQL = vSQL & " Order By InvNo "
                    loRs1 = goFC.Execute(vSQL)
                    While Not loRs1.EOF
                        lvInvNo = loRs1.Item("InvNo") & ""
                        lvDelMark = loRs1.Item("DelMark") & ""
                        ' The first invoice opens the first segment. After that, lvFirstInvNo
                        ' holds the previous invoice number rather than the segment start.
                        If lvFirstInvNo = "" Then
                            lvLine = "  " & lvInvNo & "-"
                            lvFirstInvNo = lvInvNo
                        Else
                            ' A jump of more than one in the numeric part closes the current
                            ' segment at the previous number and opens a new one at this invoice.
                            If ValFS(Mid(lvInvNo, 3)) - ValFS(Mid(lvFirstInvNo, 3)) <> 1 Then
                                ' Mid(lvInvNo, 8) takes the characters from position 8 onward.
                                ' When the new invoice ends in 250, 500, 750 or 000, the closing
                                ' segment also prints its subtotal, and the subtotal restarts. A
                                ' gap at any other number closes the segment without printing or
                                ' resetting the subtotal.
                                Select Case Mid(lvInvNo, 8)
                                    Case "250", "500", "750", "000"
                                        lvLine = lvLine & Mid(lvFirstInvNo, 3) & _T(" 計:") & FormatFS(lvSumZeroNT, "#,##0") & vbCrLf
                                        lvSumZeroNT = 0
                                        lvLine = lvLine & "  " & lvInvNo & "-"
                                    Case Else
                                        lvLine = lvLine & Mid(lvFirstInvNo, 3) & vbCrLf
                                        lvLine = lvLine & "  " & lvInvNo & "-"
                                End Select
                            Else
                                ' Consecutive numbers break the line only at those same
                                ' boundaries. For example, ...0249 followed by ...0250 closes a
                                ' segment with its subtotal and starts a new one at ...0250.
                                Select Case Mid(lvInvNo, 8)
                                    Case "250", "500", "750", "000"
                                        lvLine = lvLine & Mid(lvFirstInvNo, 3) & _T(" 計:") & FormatFS(lvSumZeroNT, "#,##0") & vbCrLf
                                        lvSumZeroNT = 0
                                        lvLine = lvLine & "  " & lvInvNo & "-"
                                End Select
                            End If
                        End If
                        ' The amount is added after the break decision, so each invoice counts
                        ' toward the segment it opens or continues. Rows marked "X" add nothing.
                        If lvDelMark <> "X" Then lvSumZeroNT = lvSumZeroNT + ValFS(loRs1.Item("InvAmt") & "")
                        lvFirstInvNo = lvInvNo

                        loRs1.MoveNext()
                    End While
                    ' After the loop, the last segment is closed with the final invoice number and
                    ' its remaining subtotal. The subtotal is then cleared so the next POS starts
                    ' from zero.
                    lvLine = lvLine & Mid(lvInvNo, 3) & _T(" 計:") & FormatFS(lvSumZeroNT, "#,##0")
                    lvSumZeroNT = 0
                End If

                ' Any invoice number that appears more than once for this POS is appended to the
                ' range text, with its repeat count.
                vSQL = "SELECT OPDate, InvNo , count(InvNo) as CountInv "
                vSQL = vSQL & " From INVOICE "
                vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   AND POSID = " & QuotStr(lvPosID)
                vSQL = vSQL & " GROUP by OPDate, InvNo "
                vSQL = vSQL & " Having Count(InvNo) > 1 "
                loRs1 = goFC.Execute(vSQL)

                While Not loRs1.EOF
                    lvLine = lvLine & vbCrLf & _T(" << 重號:") & loRs1.Item("InvNo") & " X" & loRs1.Item("CountInv") & " >>"

                    loRs1.MoveNext()
                End While

                lvStr = lvLine
                .Paragraph = lvStr
                moPrintForm.AddFGLine(lvStr)

                ' This count comes from the grouped query, so it includes voided invoices.
                lvStr = _T("合計張數: ") & loRs.Item("CountInv") & _T("張(含作廢)")
                .Paragraph = lvStr
                moPrintForm.AddFGLine(lvStr)
                ' The POS amount is its full invoice total minus the total of rows with any
                ' non-empty DelMark. It is then added into lvDayAmt for the day-level fallback
                ' further down.
                lvSumAmt = ValFS(loRs.Item("SumInvAmt") & "")
                vSQL = "SELECT Sum(InvAmt) as SumInvAmt "
                vSQL = vSQL & " From INVOICE "
                vSQL = vSQL & " Where OPDate  = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   AND POSID = " & QuotStr(lvPosID)
                vSQL = vSQL & "   AND DelMark <> '' "
                lvAmt = 0
                loRs1 = goFC.Execute(vSQL)
                If Not loRs1.EOF Then
                    lvAmt = ValFS(loRs1.Item("SumInvAmt") & "")
                End If
                lvSumAmt = lvSumAmt - lvAmt
                lvDayAmt = lvDayAmt + lvSumAmt
                lvStr = _T("總計金額: ") & FormatFS(lvSumAmt, gAmtFmt)
                .Paragraph = lvStr
                moPrintForm.AddFGLine(lvStr)

                ' Voided invoices whose BNo is not '00', or is null, are listed one by one,
                ' followed by their count. The amount is added only when at least one exists.
                vSQL = "SELECT * "
                vSQL = vSQL & " From INVOICE "
                vSQL = vSQL & " Where OPDate  = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   AND POSID = " & QuotStr(lvPosID)
                vSQL = vSQL & "   AND DelMark <> '' "
                vSQL = vSQL & "   AND (BNo <> '00' or BNo is null) "
                loRs1 = goFC.Execute(vSQL)

                lvCountVoid = 0
                lvVoidAmt = 0
                lvSumVoid = 0
                Do While Not loRs1.EOF
                    lvVoidAmt = ValFS(loRs1.Item("InvAmt") & "")
                    lvStr = _T("作廢: ") & loRs1.Item("InvNo") & " " & "(" & lvVoidAmt & ")"
                    .Paragraph = lvStr
                    moPrintForm.AddFGLine(lvStr)

                    lvCountVoid = lvCountVoid + 1
                    lvSumVoid = lvSumVoid + lvVoidAmt
                    loRs1.MoveNext()
                Loop

                lvStr = _T("作廢張數: ") & lvCountVoid
                If lvCountVoid > 0 Then
                    lvStr = lvStr & _T(" 金額:") & lvSumVoid
                End If
                .Paragraph = lvStr
                moPrintForm.AddFGLine(lvStr)

                ' 另印補附
                vSQL = "SELECT * "
                vSQL = vSQL & " From INVOICE "
                vSQL = vSQL & " Where OPDate  = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   AND POSID = " & QuotStr(lvPosID)
                vSQL = vSQL & "   AND DelMark <> '' AND BNo = '00' "
                loRs1 = goFC.Execute(vSQL)
                lvCountVoid = 0
                lvVoidAmt = 0
                lvSumVoid = 0
                While Not loRs1.EOF

                    If lvCountVoid = 0 Then
                        .DrawLine(.CurrentX, .CurrentY, .CurrentX + lvBarWidth, .CurrentY)
                    End If

                    lvVoidAmt = ValFS(loRs1.Item("InvAmt") & "")
                    lvStr = _T("作廢: ") & loRs1.Item("InvNo") & " " & "(" & lvVoidAmt & ")"
                    .Paragraph = lvStr
                    moPrintForm.AddFGLine(lvStr)
                    lvCountVoid = lvCountVoid + 1 '總張數
                    lvSumVoid = lvSumVoid + lvVoidAmt '總金額
                    loRs1.MoveNext()
                End While

                If lvCountVoid > 0 Then
                    lvStr = _T("補註作廢: ") & lvCountVoid
                    lvStr = lvStr & _T(" 合計:") & lvSumVoid
                    .Paragraph = lvStr
                    moPrintForm.AddFGLine(lvStr)

                    .DrawLine(.CurrentX, .CurrentY, .CurrentX + lvBarWidth, .CurrentY)
                End If

                loRs.MoveNext()
            Loop

            ' These are invoices from earlier dates whose UpdDate falls after midnight and up to
            ' 23:59:59 of this date with DelMark 'X'. They are printed with their original date,
            ' and only to the print control.
            vSQL = "SELECT * "
            vSQL = vSQL & " From INVOICE "
            vSQL = vSQL & " Where OPDate  < " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND UpdDate > " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND UpdDate <= " & QuotDate(pvOPDate & " 23:59:59")
            vSQL = vSQL & "   AND DelMark = 'X' "
            loRs1 = goFC.Execute(vSQL)
            While Not loRs1.EOF
                .Paragraph = _T("  >>作廢(") & FormatFS(loRs1.Item("OPDate") & "", "MM/DD") & "): " & loRs1.Item("InvNo")
                loRs1.MoveNext()
            End While

            If chkInvAmtCheck.Checked Then
                lvStr = ""
                ' A False result means the amounts differ or the check stopped on an error, and
                ' lvStr then carries whatever detail was collected.
                If InvAmtCheck(pvOPDate, lvStr) = False Then
                    .Paragraph = " <<收款/發票差異檢查>>"
                    .Paragraph = lvStr
                Else
                    .Paragraph = " <<收款/發票金額檢查OK>>"
                End If
            End If

            Dim lvTaxAmt As Decimal = 0
            ' With the checkbox on, the total is recomputed from rows with an empty DelMark and
            ' split into amount before tax and 5% included tax, rounded half up. For example,
            ' 10500 gives tax Int(500 + 0.5) = 500 and 10000 before tax.
            If chkInvDelSum.Checked Then
                vSQL = "SELECT Sum(InvAmt) as SumInvAmt "
                vSQL = vSQL & " From INVOICE "
                vSQL = vSQL & " Where OPDate  = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   AND DelMark = '' "
                loRs1 = goFC.Execute(vSQL)
                If Not loRs1.EOF Then
                    lvSumAmt = ValFS(loRs1.Item("SumInvAmt") & "")
                End If
                lvStr = _T("發票合計: ") & FormatFS(lvSumAmt, "#,##0")
                moPrintForm.AddFGLine(lvStr)
                .Paragraph = lvStr
                lvTaxAmt = Int(lvSumAmt / 1.05 * 0.05 + 0.5)
                lvStr = _T("未稅金額: ") & FormatFS(lvSumAmt - lvTaxAmt, "#,##0")
                moPrintForm.AddFGLine(lvStr)
                .Paragraph = lvStr
                lvStr = _T("稅金: ") & FormatFS(lvTaxAmt, "#,##0")
                moPrintForm.AddFGLine(lvStr)
                .Paragraph = lvStr
            Else
                ' Without the checkbox, the total used for the cash/card split is lvDayAmt, the
                ' sum of the per-POS net amounts.
                lvSumAmt = lvDayAmt
            End If

            lvSumCash = 0
            lvSumPay = 0
            lvDiffAmt = 0
            ' Cash and card totals come from the checks of this date that are referenced by at
            ' least one invoice of the same date with DelMark other than 'X'.
            vSQL = "SELECT  Sum(CashAmt) as CashAmt, sum(PayAmt1) as PayAmt1 "
            vSQL = vSQL & " From OCHECK "
            vSQL = vSQL & " Where OPDate  = " & QuotDate(pvOPDate)
            vSQL = vSQL & "  AND CheckNo in "
            vSQL = vSQL & "  ( Select distinct checkno from invoice where OPDate  = " & QuotDate(pvOPDate) & " AND DelMark <> 'X' )"

            loRs1 = goFC.Execute(vSQL)
            If Not loRs1.EOF Then
                lvSumCash = lvSumCash + Val(loRs1.Item("CashAmt") & "")
                lvSumPay = lvSumPay + Val(loRs1.Item("PayAmt1") & "")
            End If
            ' Whatever part of the invoice total is covered by neither cash nor card is reported
            ' as other payment, and only when it is positive.
            lvDiffAmt = lvSumAmt - lvSumCash - lvSumPay
            If chkInvCash.Checked Then
                lvStr = _T("  現金發票金額: ") & FormatFS(lvSumCash, gAmtFmt)
                .Paragraph = lvStr
                moPrintForm.AddFGLine(lvStr)
                lvStr = _T("  刷卡發票金額: ") & FormatFS(lvSumPay, gAmtFmt)
                .Paragraph = lvStr
                moPrintForm.AddFGLine(lvStr)
                If lvDiffAmt > 0 Then
                    lvStr = _T("  其它發票金額: ") & FormatFS(lvDiffAmt, gAmtFmt)
                    .Paragraph = lvStr
                    moPrintForm.AddFGLine(lvStr)
                End If
            End If
        End With
L4:
        On Error Resume Next
        Exit Sub
' Any runtime error is passed to ErrorProc with this routine's name. Resume Next then continues
' with the statement after the failing one, so a failed query or read does not stop the rest of
' the report.
L5:
        ErrorProc("fmAP301_DailyInvoiceSum")
        Resume Next
    End Sub

End Class
