' Builds two sections of a daily sales report for one operating date from the ORDERI order lines,
' writing each row both to the moPrintForm.vsp preview through AddTable and to
' moPrintForm.AddFGLine. DailyReportItemSum lists every item grouped by category, with category
' subtotals and a grand total; DailyReportS1Sum lists only a selected subset of items with one
' total. Both rebuild the shared bmADODB.vSQL buffer before every query. For each grouped row they
' run a second query for the complimentary quantity (priced lines whose amount is zero), subtract
' it from the shown quantity and print it on its own line. Rows are '#'-separated cells ending in
' ';', laid out by a column spec string, and any runtime error goes to ErrorProc and ends that
' section.
Partial Public Class fmAP301
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Prints the per-item section for pvOPDate; only ps58mm = "Y" switches to the narrower column
    ''' spec, and any other value keeps the default layout.
    ''' </summary>
    Private Sub DailyReportItemSum(pvOPDate As String, Optional ps58mm As String = "")
        On Error GoTo ErrorHandler

        Dim loRs As FitsRS, loRs2 As FitsRS
        Dim lsHeaderLeft As String = "", lvGrandAmt As Object
        Dim lvPrevTypeNo As String
        Dim lsHeaderRight As String = "", lsHeaderParam As String = "", lvGrandQty As Object
        Dim lvOPDate As Object, lvItemName As Object, lvPriceCap As Object
        Dim liLine As Integer = 0, lvPrice As Object, lvQty As Object, lvAmt As Object
        Dim lvReturnQty As Object
        Dim lvTypeNo As Object, lvTypeName As Object
        ' Running subtotal of the current category, zeroed at every category break.
        Dim lcSumQty As Decimal, lcSumAmt As Decimal

        lvOPDate = pvOPDate

        With moPrintForm.vsp
            .Paragraph = ""          '清除上一KEY值的PARAGRAPH內容 (這行一定要加,否則第二張起會有上一頁的資料)
            moPrintForm.AddFGLine("")

            bmADODB.vSQL = ""
            bmADODB.vSQL = bmADODB.vSQL & "Select  i.TypeNo,  i.ItemName, i.PriceCap, i.Price, Sum(Qty) as SumQty, Sum(Amt) as SumAmt"
            bmADODB.vSQL = bmADODB.vSQL & "   From ORDERI i"
            bmADODB.vSQL = bmADODB.vSQL & " Where i.OPDate = " & goFC.QuotDate(lvOPDate)
            bmADODB.vSQL = bmADODB.vSQL & "    AND i.Price >= 0 "
            bmADODB.vSQL = bmADODB.vSQL & "    AND i.refCheckNo <> '' "
            bmADODB.vSQL = bmADODB.vSQL & "    AND i.Qty <> 0 "
            bmADODB.vSQL = bmADODB.vSQL & "  Group By  i.TypeNo,  i.ItemName, i.PriceCap, i.Price "
            bmADODB.vSQL = bmADODB.vSQL & "  Order By  i.TypeNo,  i.ItemName, i.PriceCap, i.Price "


            ' Ordering by TypeNo first keeps each category's rows together, which the subtotal
            ' break in the loop relies on; the left join to menuitem only adds m.ItemNo as the
            ' order inside a category, and lines with no menu match still appear.
            bmADODB.vSQL = ""
            bmADODB.vSQL = bmADODB.vSQL & "Select  i.TypeNo, i.ItemName, i.PriceCap, i.Price, Sum(Qty) as SumQty, Sum(Amt) as SumAmt"
            bmADODB.vSQL = bmADODB.vSQL & "  from orderi i left join menuitem m on ( i.typeno = m.typeno and i.itemname = m.itemname )"
            bmADODB.vSQL = bmADODB.vSQL & " Where i.OPDate = " & goFC.QuotDate(lvOPDate)
            ' Every figure counts only lines with a check reference, a nonzero quantity and a
            ' non-negative price.
            bmADODB.vSQL = bmADODB.vSQL & "    AND i.Price >= 0 "
            bmADODB.vSQL = bmADODB.vSQL & "    AND i.refCheckNo <> '' "
            bmADODB.vSQL = bmADODB.vSQL & "    AND i.Qty <> 0 "
            bmADODB.vSQL = bmADODB.vSQL & "  Group By  i.TypeNo, m.ItemNo, i.ItemName, i.PriceCap, i.Price "
            bmADODB.vSQL = bmADODB.vSQL & "  Order By  i.TypeNo, m.ItemNo, i.ItemName, i.PriceCap, i.Price "
            loRs = goFC.Execute(bmADODB.vSQL, 0)

            '--印出表頭
            If Not loRs.EOF Then
                ' The heading and column titles print only when the day has rows.
                .FontBold = False
                .FontSize = 9
                lsHeaderLeft = _T("單品銷售統計", "")
                .Paragraph = lsHeaderLeft
                moPrintForm.AddFGLine(lsHeaderLeft)

                ' The same spec string is passed to every AddTable call below, so all rows keep
                ' the columns chosen here.
                lsHeaderParam = "1700#>580#>500#>680;"
                If ps58mm = "Y" Then
                    lsHeaderParam = "1400#1#>599#>700;"
                End If
                lsHeaderRight = _T("單品項目#單價#數#金額;", "")
                .AddTable(lsHeaderParam, "", lsHeaderRight)

                moPrintForm.AddFGLine(lsHeaderRight)
            End If

            ' lvGrandQty and lvGrandAmt build up the grand total quantity and amount across all
            ' categories.
            lvGrandQty = 0
            lvGrandAmt = 0
            lvPrevTypeNo = ""
            lcSumQty = 0
            lcSumAmt = 0

            Do Until loRs.EOF
                lvItemName = loRs("ItemName") & ""
                lvTypeNo = ValFS(loRs("TypeNo") & "")
                lvPriceCap = loRs("PriceCap") & ""
                lvPrice = ValFS(loRs("Price") & "")
                lvQty = ValFS(loRs("SumQty") & "")
                lvAmt = ValFS(loRs("SumAmt") & "")

                ' Holds the category of the row just read; lvTypeNo is later overwritten with the
                ' next row's category so the two can be compared.
                lvPrevTypeNo = lvTypeNo

                ' The subtotal adds the full SumQty, complimentary portions included.
                lcSumQty = lcSumQty + lvQty
                lcSumAmt = lcSumAmt + lvAmt

                ' Counts the complimentary quantity for this exact group (same date, item,
                ' category, PriceCap and price) as lines that carry a price but a zero amount;
                ' numeric typeno and price go in unquoted, text values through QuotStr.
                bmADODB.vSQL = ""
                bmADODB.vSQL = bmADODB.vSQL & "Select  Sum(Qty) as SumQty"
                bmADODB.vSQL = bmADODB.vSQL & "   From ORDERI i"
                bmADODB.vSQL = bmADODB.vSQL & " Where i.OPDate = " & goFC.QuotDate(lvOPDate)
                bmADODB.vSQL = bmADODB.vSQL & "    AND i.ItemName = " & QuotStr(lvItemName, False)
                bmADODB.vSQL = bmADODB.vSQL & "    AND i.typeno = " & lvTypeNo
                bmADODB.vSQL = bmADODB.vSQL & "    AND i.pricecap = " & QuotStr(lvPriceCap, False)
                bmADODB.vSQL = bmADODB.vSQL & "    AND i.price = " & lvPrice
                bmADODB.vSQL = bmADODB.vSQL & "   AND ( i.Price > 0 AND i.Amt = 0 ) "
                bmADODB.vSQL = bmADODB.vSQL & "    AND i.refCheckNo <> '' "
                bmADODB.vSQL = bmADODB.vSQL & "    AND i.Qty <> 0 "

                loRs2 = goFC.Execute(bmADODB.vSQL, 0)
                ' When no line matches, the sum comes back empty and ValFS turns it into the value
                ' used in the subtraction below.
                lvReturnQty = ValFS(loRs2("SumQty") & "")

                '單品價錢不同列為不同項目
                If lvPriceCap <> "" Then lvItemName = lvItemName & "-" & lvPriceCap

                ' Grand totals, like the subtotals, include complimentary quantity.
                lvGrandQty = lvGrandQty + lvQty
                lvGrandAmt = lvGrandAmt + lvAmt

                lsHeaderLeft = lvItemName & "#"
                lsHeaderLeft = lsHeaderLeft & lvPrice & "#"
                ' Prints the paid quantity, leaving the cell blank when it nets to zero. Example:
                ' 4 paid at 60 plus 1 complimentary gives SumQty 5, SumAmt 240, lvReturnQty 1, so
                ' the row shows 4 and 240.
                If lvQty - lvReturnQty = 0 Then
                    lsHeaderLeft = lsHeaderLeft & "#"
                Else
                    lsHeaderLeft = lsHeaderLeft & lvQty - lvReturnQty & "#"
                End If
                If lvAmt = 0 Then
                    lsHeaderLeft = lsHeaderLeft & ";"
                Else
                    lsHeaderLeft = lsHeaderLeft & lvAmt & ";"
                End If
                ' Each row goes both to the preview table and to the FG line list, with the same
                ' text.
                .AddTable(lsHeaderParam, lsHeaderRight, lsHeaderLeft, "", "", True)

                moPrintForm.AddFGLine(lsHeaderLeft)

                ' In the example above this adds a line with price 60, quantity 1 and an empty
                ' amount.
                If lvReturnQty <> 0 Then
                    lsHeaderLeft = _T("  -招待份數-", "") & "#"
                    lsHeaderLeft = lsHeaderLeft & lvPrice & "#"
                    lsHeaderLeft = lsHeaderLeft & lvReturnQty & "#"
                    lsHeaderLeft = lsHeaderLeft & ";"
                    .AddTable(lsHeaderParam, lsHeaderRight, lsHeaderLeft, "", "", True)

                    moPrintForm.AddFGLine(lsHeaderLeft)
                End If

                loRs.MoveNext()
                ' Peeks at the next row's category; at EOF lvTypeNo keeps the current value and
                ' the EOF test below forces the last subtotal.
                If Not loRs.EOF Then lvTypeNo = ValFS(loRs("TypeNo") & "")

                If lvPrevTypeNo <> "" Then
                    ' Example: rows of categories 1, 1, 2 print the category-1 subtotal after the
                    ' second row and the category-2 subtotal after the third, at EOF.
                    If lvTypeNo <> lvPrevTypeNo Or loRs.EOF Then
                        lvTypeName = getTypeName(lvPrevTypeNo)
                        ' Falls back to a label with the raw category number when getTypeName
                        ' returns nothing.
                        If lvTypeName = "" Then lvTypeName = _T("NA 類別:", "") & lvPrevTypeNo

                        lsHeaderLeft = "[" & lvTypeName & "]#"
                        lsHeaderLeft = lsHeaderLeft & _T("加總", "") & "#"
                        lsHeaderLeft = lsHeaderLeft & lcSumQty & "#"
                        lsHeaderLeft = lsHeaderLeft & lcSumAmt & ";"
                        .AddTable(lsHeaderParam, lsHeaderRight, lsHeaderLeft, "", "", True)

                        lcSumQty = 0
                        lcSumAmt = 0
                        .CurrentY = .CurrentY + 50
                    End If
                End If
            Loop

            ' Grand total row with an empty first cell; it reports gross quantity, complimentary
            ' included, unlike the item rows.
            lsHeaderLeft = "" & "#"
            lsHeaderLeft = lsHeaderLeft & _T("合計", "") & "#"
            lsHeaderLeft = lsHeaderLeft & lvGrandQty & "#"
            lsHeaderLeft = lsHeaderLeft & lvGrandAmt & ";"
            .AddTable(lsHeaderParam, lsHeaderRight, lsHeaderLeft, "", "", True)

            moPrintForm.AddFGLine(lsHeaderLeft)

            moPrintForm.AddFGLine("")

            ' Leaves vertical space before whatever section prints next.
            .CurrentY = .CurrentY + 200

        End With


' After ErrorProc reports the failure, Resume ExitProc skips the rest of the section, and On Error
' Resume Next keeps the exit path from raising again.
ExitProc:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("fmAP301_DailyReportItemSum")
        Resume ExitProc

    End Sub


    ''' <summary>
    ''' Prints a section limited to item types S1, ST or SN, or names ending in '!', with one total
    ''' row and no category breaks.
    ''' </summary>
    Private Sub DailyReportS1Sum(pvOPDate As String)
        On Error GoTo ErrorHandler

        Dim loRs As FitsRS, loRs2 As FitsRS
        Dim lvHeaderParam As Object, lvHeaderRight As Object
        Dim lvItemName As String, lvPrice As Object, lvPriceCap As String
        Dim lvTypeNo As String
        Dim lvHeaderLeft As Object
        Dim lcTotalQty As Decimal = 0, lcTotalAmt As Decimal = 0
        Dim lvQty As Decimal, lvAmt As Decimal
        Dim lvReturnQty As Object

        With moPrintForm.vsp
            .Paragraph = ""          '清除上一KEY值的PARAGRAPH內容 (這行一定要加,否則第二張起會有上一頁的資料)
            moPrintForm.AddFGLine("")

            bmADODB.vSQL = ""
            bmADODB.vSQL = bmADODB.vSQL & "Select  i.TypeNo, i.ItemName, i.PriceCap, i.Price, Sum(Qty) as SumQty, Sum(Amt) as SumAmt"
            bmADODB.vSQL = bmADODB.vSQL & "   From ORDERI i"
            bmADODB.vSQL = bmADODB.vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
            bmADODB.vSQL = bmADODB.vSQL & "    AND ( i.itemtype in ('S1', 'ST', 'SN')"
            bmADODB.vSQL = bmADODB.vSQL & "          OR i.ItemName like '%!' ) "
            ' Names ending in '.' are left out even when their type or '!' suffix would select
            ' them.
            bmADODB.vSQL = bmADODB.vSQL & "    AND not (i.Itemname like '%.' ) "
            bmADODB.vSQL = bmADODB.vSQL & "    AND i.Price >= 0 "
            bmADODB.vSQL = bmADODB.vSQL & "    AND i.refCheckNo <> '' "
            bmADODB.vSQL = bmADODB.vSQL & "    AND i.Qty <> 0 "
            bmADODB.vSQL = bmADODB.vSQL & "  Group By i.TypeNo, i.ItemName, i.PriceCap, i.Price "
            ' With no menuitem join, rows appear in category then name order.
            bmADODB.vSQL = bmADODB.vSQL & "  Order By i.TypeNo, i.ItemName, i.PriceCap"
            loRs = goFC.Execute(bmADODB.vSQL, 0)

            .FontBold = False
            .FontSize = 10
            ' The layout is fixed here; this section has no 58mm option.
            lvHeaderParam = "1700#>580#>500#>680;"
            lvHeaderRight = _T("[S1/!]項目#單價#數#金額;", "")

            '--印出表頭
            If Not loRs.EOF Then
                lvHeaderLeft = _T("重要單品項目統計", "")
                .Paragraph = lvHeaderLeft
                moPrintForm.AddFGLine(lvHeaderLeft)

                .AddTable(lvHeaderParam, "", lvHeaderRight)

                moPrintForm.AddFGLine(lvHeaderRight)
            End If

            lcTotalQty = 0
            lcTotalQty = 0
            ' Each pass prints one grouped row, then its complimentary line if any, then adds to
            ' the section totals.
            Do Until loRs.EOF
                lvTypeNo = ValFS(loRs("TypeNo") & "")
                lvItemName = loRs("ItemName") & ""
                lvPriceCap = loRs("PriceCap") & ""
                lvPrice = ValFS(loRs("Price") & "")
                lvQty = ValFS(loRs("SumQty") & "")
                lvAmt = ValFS(loRs("SumAmt") & "")

                bmADODB.vSQL = ""
                bmADODB.vSQL = bmADODB.vSQL & "Select  Sum(Qty) as SumQty"
                bmADODB.vSQL = bmADODB.vSQL & "   From ORDERI i"
                bmADODB.vSQL = bmADODB.vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
                bmADODB.vSQL = bmADODB.vSQL & "    AND i.ItemName = " & QuotStr(lvItemName, False)
                bmADODB.vSQL = bmADODB.vSQL & "    AND i.typeno = " & lvTypeNo
                bmADODB.vSQL = bmADODB.vSQL & "    AND i.pricecap = " & QuotStr(lvPriceCap, False)
                ' As in the per-item section, the complimentary count here is also matched on
                ' price.
                bmADODB.vSQL = bmADODB.vSQL & "    AND i.price = " & lvPrice
                bmADODB.vSQL = bmADODB.vSQL & "   AND ( i.Price > 0 AND i.Amt = 0 ) "
                bmADODB.vSQL = bmADODB.vSQL & "    AND i.refCheckNo <> '' "
                bmADODB.vSQL = bmADODB.vSQL & "    AND i.Qty <> 0 "

                ' Same complimentary count as in the item section, scoped to this row's group.
                loRs2 = goFC.Execute(bmADODB.vSQL, 0)
                lvReturnQty = ValFS(loRs2("SumQty") & "")

                If lvPriceCap <> "" Then lvItemName = lvItemName & "-" & lvPriceCap

                lvHeaderLeft = lvItemName & "#"
                lvHeaderLeft = lvHeaderLeft & lvPrice & "#"
                ' Unlike the item section, zero net quantity and zero amount still print as 0
                ' instead of a blank cell.
                lvHeaderLeft = lvHeaderLeft & (lvQty - lvReturnQty) & "#"
                lvHeaderLeft = lvHeaderLeft & lvAmt & ";"
                .AddTable(lvHeaderParam, lvHeaderRight, lvHeaderLeft, "", "", True)

                moPrintForm.AddFGLine(lvHeaderLeft)

                If lvReturnQty <> 0 Then
                    lvHeaderLeft = _T("  -招待份數-", "") & "#"
                    lvHeaderLeft = lvHeaderLeft & lvPrice & "#"
                    lvHeaderLeft = lvHeaderLeft & lvReturnQty & "#"
                    lvHeaderLeft = lvHeaderLeft & "" & ";"
                    .AddTable(lvHeaderParam, lvHeaderRight, lvHeaderLeft, "", "", True)

                    moPrintForm.AddFGLine(lvHeaderLeft)
                End If

                ' Totals add the gross SumQty, so complimentary quantity counts here as well.
                lcTotalQty = lcTotalQty + lvQty
                lcTotalAmt = lcTotalAmt + lvAmt

                loRs.MoveNext()

            Loop

            '    合計
            If lcTotalQty > 0 Then
                ' The total row and its trailing blank FG line appear only when the summed
                ' quantity is positive, so a day with no matching rows prints nothing after the
                ' paragraph reset.
                lvHeaderLeft = "#"
                lvHeaderLeft = lvHeaderLeft & _T("合計", "") & "#"
                lvHeaderLeft = lvHeaderLeft & lcTotalQty & "#"
                lvHeaderLeft = lvHeaderLeft & lcTotalAmt & ";"
                .AddTable(lvHeaderParam, lvHeaderRight, lvHeaderLeft, "", "", True)

                moPrintForm.AddFGLine(lvHeaderLeft)

                moPrintForm.AddFGLine("")
            End If
        End With


' On error the section stops at once after ErrorProc reports it under its own tag.
ExitProc:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("fmAP301_DailyReportSISum")
        Resume ExitProc
    End Sub

End Class
