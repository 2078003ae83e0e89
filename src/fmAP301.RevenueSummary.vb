' Builds and previews a one-day revenue summary for the operating date it is given. It queries the
' invoice, check, order-item, code, shift and menu-type tables through goFC and lays the results
' out on a blank print-preview form. It first collects day totals into local variables and prints
' a full-width summary box. It then switches the printer to three columns and fills them top to
' bottom with fixed-height boxes for discounts, dine types, statistics, payment methods,
' categories, deductions, shifts, family cards and markdown items, then returns to one column for
' the invoice and gift rows. Several later boxes reuse totals gathered earlier, so the order of
' the queries matters, and one markdown total is reduced only after the summary box has printed
' it.
Partial Public Class fmAP301
    Inherits System.Windows.Forms.Form


#Region "Extend Sub"
    Private Sub PrintDailyRptByLANRAREL(ByVal psOPDate As String)
        ' Any runtime error jumps to L1, which reports it and then runs the L0 cleanup, so the
        ' wait cursor and the preview form are not left behind.
        On Error GoTo L1

        Dim msLine As String = ""
        ' Reused as the row counter of each fixed-height box below; every box resets it before its
        ' loop and compares it with that box's row limit to decide on an "其它" row and on padding.
        Dim TotalCount As Integer = 0    'RS number

        ' The three recordsets are reused for many queries, and each Execute replaces the previous
        ' result. In the category and shift loops, oRS3 is queried inside a loop that walks oRS2,
        ' so the outer recordset must not be reassigned inside those loops.
        Dim oRS, oRS2, oRS3 As FitsRS

        ' The whole report is drawn on this form's vsp control and shown modally at the end; the
        ' form is disposed in the L0 cleanup.
        Dim lbmRpt As New frmVSPBlank
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor

        Dim c1gd As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic = fgSort
        ' Wraps the form's sort grid so the discount box can merge rows by name and sort them by
        ' amount; its row count is reset to zero before that box uses it.
        Dim lgd As New FitsGrid(c1gd) : fgSort = c1gd
        ' dbLeft, dbTop, dbRight and dbBottom hold the rectangle of the box being framed. They are
        ' set before and after each box body and passed to the four DrawLine calls.
        Dim dbAvg, dbLeft, dbTop, dbRight, dbBottom As Decimal
        Dim dbCardCashAmt, dbCardCreditAmt, dbCardCheckAmt As Decimal
        Dim iCardCashCnt, iCardCreditCnt, iCardCnt As Integer
        Dim dbCashAmt, dbShiftAvg, dbItemTotal As Decimal
        Dim iItemQty As Integer
        Dim iListRows As Integer
        Dim dbInvAmt, dbInvVoidAmt As Decimal
        Dim iInvCnt, iInvVoidCnt As Integer
        Dim dbBonusAmt As Decimal
        Dim iBonusQty, iDineRows As Integer
        Dim dbPayAmt1, dbPayAmt2, dbPayAmt3, dbPayAmt4 As Decimal
        Dim dbShiftTotal, dbAmt2, dbQty2 As Decimal
        Dim iTypeQty As Integer
        Dim dbCheckAmt As Decimal
        Dim iOrderCnt, iShiftCust, iCustTotal As Integer
        Dim dbDeductAmt, dbCheckDisc, dbDeductQty As Decimal
        Dim iDiscCnt As Integer
        Dim dbMarkdownAmt, dbMarkdownQty, dbNetAmt, dbPrepaidAmt, dbOrdAmt As Decimal
        Dim dbBillTol2, dbDiscAmt, dbDiscQty, dbOrdQty, dbVoidAmt As Decimal
        Dim dbItemDiscAmt, dbItemDiscQty As Decimal
        Dim iVoidCnt As Integer
        Dim msFmt, stMaxInvNo, stMinInvNo As String
        Dim stNote() As String
        Dim dbPayAmt As Decimal
        Dim stPayRemark As String
        Dim dbAmt, dbQty As Decimal
        Dim stItem As String
        Dim RowNo As Integer
        Dim stPayCode, stItemDscp As String
        Dim dbAmt3, dbAmt4, dbAmt5 As Decimal
        Dim iCust As Integer
        Dim stItem2 As String


        With lbmRpt.vsp

            dbLeft = 0 : dbTop = 0 : dbRight = 0 : dbBottom = 0
            msLine = "" : msFmt = ""

            ' Every table string passed to AddTable uses '#' between cells and ';' at the end of a
            ' row, which is why each msLine below is joined with '#' and closed with ';'.
            .TableSep = "#;"

            '設定邊界
            .MarginLeft = 200
            .MarginRight = 200
            .MarginTop = 300
            .MarginBottom = 300

            '設定行距
            .LineSpacing = 110
            .SpaceBefore = 50

            '列印開始
            .StartDoc()

            .FontSize = 12
            .TextAlign = CType(7, VSPrinter8Lib.TextAlignSettings)
            ' The first heading line joins the global customer name and store ID.
            msLine = gCustName & " " & gStoreID
            .Paragraph = msLine

            .Paragraph = "營業彙整總表"
            ' Two cells: a left-aligned cell 5000 wide for the data date and a right-aligned cell
            ' 6000 wide for the user and print time.
            msFmt = "<5000#>6000;"

            .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone
            .TextAlign = CType(6, VSPrinter8Lib.TextAlignSettings)
            msLine = "資料日期:" & psOPDate
            msLine = msLine & "#製表人:" & gUserID & "     列印時間:" & FormatFS(Now, "yyyy-MM-dd HH:mm:ss")
            msLine = msLine & ";"
            .AddTable(msFmt, "", msLine, , , True)

            iInvCnt = 0 : dbInvAmt = 0 : iInvVoidCnt = 0 : dbInvVoidAmt = 0
            stMaxInvNo = "" : stMinInvNo = ""

            'EInvoice
            goFC.SQL = "select count(*) as countRS " _
                         & " , sum(InvAmt) as sumAmt" _
                         & " from invoice " _
                         & " where delmark = ''" _
                         & "    and opdate = " & goFC.QuotDate(psOPDate)
            ' Valid electronic invoices are those with an empty delmark; their count and sum fill
            ' the invoice rows at the foot of the report.
            oRS = goFC.Execute()
            If oRS.EOF = False Then
                dbInvAmt = ValFS(oRS("SumAmt") & "")
                iInvCnt = CInt(ValFS(oRS("countRS") & ""))
            End If

            ' Voided invoices are those marked 'X'. They are reported on their own row and are not
            ' subtracted from the valid count or amount.
            goFC.SQL = "select count(*) as countRS " _
             & " , sum(InvAmt) as sumAmt" _
             & " from invoice " _
             & " where delmark = 'X'" _
                         & "    and opdate = " & goFC.QuotDate(psOPDate)
            oRS = goFC.Execute()
            If oRS.EOF = False Then
                dbInvVoidAmt = ValFS(oRS("SumAmt") & "")
                iInvVoidCnt = CInt(ValFS(oRS("countRS") & ""))
            End If

            ' Delmark is not filtered here, so the number range covers valid and voided invoices
            ' alike; these values become the start and end numbers printed at the foot.
            goFC.SQL = "select max(invno) as MaxNo " _
             & " , min(invno) as MinNo" _
             & " from invoice " _
             & " where opdate = " & goFC.QuotDate(psOPDate)
            oRS = goFC.Execute()
            If oRS.EOF = False Then
                stMaxInvNo = oRS("MaxNo") & ""
                stMinInvNo = oRS("MinNo") & ""
            End If

            dbOrdAmt = 0 : dbMarkdownAmt = 0 : dbCheckDisc = 0 : dbNetAmt = 0
            dbDeductAmt = 0 : dbBillTol2 = 0 : dbCheckAmt = 0 : dbOrdQty = 0
            dbMarkdownQty = 0 : iDiscCnt = 0
            iVoidCnt = 0 : dbVoidAmt = 0 : dbPrepaidAmt = 0

            'Void bills
            goFC.SQL = "Select * from ocheck" _
                         & " where delmark = 'X'" _
                         & "    and opdate = " & goFC.QuotDate(psOPDate)
            oRS = goFC.Execute
            Do Until oRS.EOF

                stPayRemark = oRS("remark") & ""
                If stPayRemark = "" Then
                    'do nothing
                Else
                    stNote = Split(stPayRemark, "|")
                    If stNote.Length >= 5 Then
                        dbPayAmt = ValFS(stNote(4))
                        iVoidCnt = iVoidCnt + 1
                        dbVoidAmt = dbVoidAmt + dbPayAmt
                    End If
                End If


                oRS.MoveNext()
            Loop


            goFC.SQL = "select count(*) as countRS from ocheck" _
             & " where delmark <> 'X' and discount <> 0" _
                         & "    and opdate = " & goFC.QuotDate(psOPDate)
            oRS = goFC.Execute
            If oRS.EOF = False Then
                iDiscCnt = CInt(ValFS(oRS("countRS") & ""))
            End If

            'orderI
            goFC.SQL = "select sum(amt) as sumAmt" _
             & " , sum(qty) as sumQty " _
             & " from orderI" _
             & " where price >= 0" _
             & "  and refkptype <> 'NI'" _
                         & "   and opdate = " & goFC.QuotDate(psOPDate)
            oRS = goFC.Execute
            If oRS.EOF = False Then
                dbOrdQty = ValFS(oRS("sumQty") & "")
                dbOrdAmt = ValFS(oRS("SumAmt") & "")
            End If

            ' Items with refkptype 'NI' are summed on their own as the prepaid amount, which the
            ' summary equation adds back.
            goFC.SQL = "select sum(amt) as sumAmt" _
             & " , sum(qty) as sumQty " _
             & " from orderI" _
             & " where refkptype = 'NI'" _
                         & "     and opdate = " & goFC.QuotDate(psOPDate)
            oRS = goFC.Execute
            If oRS.EOF = False Then
                dbPrepaidAmt = ValFS(oRS("SumAmt") & "")
            End If


            ' Negative-price lines with a non-empty refkptype are markdowns. Their sum is
            ' negative, so it is negated to print as a subtracted positive figure: lines of -50
            ' and -30 give 80.
            goFC.SQL = "select sum(amt) as sumAmt" _
             & " , sum(qty) as sumQty" _
             & " from orderI" _
             & " " _
             & " where price < 0" _
                         & " and refkptype <> ''" _
                         & "    and opdate = " & goFC.QuotDate(psOPDate)
            oRS = goFC.Execute
            If oRS.EOF = False Then
                dbMarkdownAmt = ValFS(oRS("SumAmt") & "") * -1
                dbMarkdownQty = ValFS(oRS("sumQty") & "")
            End If

            ' Negative-price lines with an empty refkptype are deductions, also negated. The
            ' totals feed the summary equation and the "其它" remainder of the deduction box.
            goFC.SQL = "select sum(amt) as sumAmt" _
             & " , sum(qty) as sumQty" _
             & " from orderI" _
             & " where price < 0" _
                         & " and refkptype = ''" _
                         & "    and opdate = " & goFC.QuotDate(psOPDate)
            oRS = goFC.Execute
            If oRS.EOF = False Then
                dbDeductAmt = ValFS(oRS("SumAmt") & "") * -1
                dbDeductQty = ValFS(oRS("sumQty") & "")
            End If

            dbPayAmt1 = 0 : dbPayAmt2 = 0 : dbPayAmt3 = 0 : dbPayAmt4 = 0
            dbCashAmt = 0 : iCustTotal = 0 : iOrderCnt = 0 : dbDiscAmt = 0 : dbDiscQty = 0

            ' Negative-price lines with pricetype 'D' are item discounts, already negated in SQL.
            ' mdQty and mdAmt keep only the part that also has a refkptype, which is the part also
            ' counted in the markdown totals; that part is taken back out of the markdown totals
            ' later.
            goFC.SQL = "select sum(qty) as sumQty" _
                                                 & " , sum(amt* -1) as sumAmt " _
                     & " , sum(case when refkptype <> '' then qty else 0 end) as mdQty" _
                     & " , sum(case when refkptype <> '' then amt * -1 else 0 end) as mdAmt" _
                     & " from orderi " _
                     & " where price < 0 and pricetype = 'D'" _
                                                 & "     and opdate = " & goFC.QuotDate(psOPDate)
            oRS = goFC.Execute
            If oRS.EOF = False Then
                dbDiscAmt = ValFS(oRS("sumAmt") & "")
                dbDiscQty = ValFS(oRS("SumQty") & "")
                dbItemDiscAmt = ValFS(oRS("mdAmt") & "") : dbItemDiscQty = ValFS(oRS("mdQty") & "")
            End If

            ' Adds each discounted bill that is not voided as one use, together with its discount
            ' amount.
            goFC.SQL = "select count(*) as SumQty" _
             & " , sum(Discount) as sumAmt " _
             & " from ocheck " _
             & " where opdate = " & goFC.QuotDate(psOPDate) _
             & "   and discount <> 0 " _
             & "   and delmark <> 'X' "
            oRS = goFC.Execute
            If oRS.EOF = False Then
                ' Adding the check-level figures to the item-level ones makes dbDiscAmt and
                ' dbDiscQty the total of the discount box and the base of its "其它" remainder.
                dbDiscAmt = dbDiscAmt + ValFS(oRS("sumAmt") & "")
                dbDiscQty = dbDiscQty + ValFS(oRS("SumQty") & "")
            End If


            ' Totals over non-void checks. The Discount sum is the check discount used in net
            ' revenue, and PayAmt1 to PayAmt4 are printed for payment codes "1" to "4".
            goFC.SQL = "select sum(CashAmt) as sumCashAmt" _
                          & " ,   sum(Payamt1) as sumPayAmt1" _
                          & " ,   sum(Payamt2) as sumPayAmt2" _
                          & " ,   sum(Payamt3) as sumPayAmt3" _
                          & " ,   sum(Payamt4) as sumPayAmt4" _
                          & " ,   sum(CheckAmt) as sumCheckAmt" _
                          & " ,  sum(Discount) as sumAmt" _
                          & " ,  sum(custTotal) as sumCustTotal" _
                          & "  from ocheck " _
                          & "  where opdate = " & goFC.QuotDate(psOPDate) _
                          & "    and delmark <> 'X' "
            oRS = goFC.Execute
            If oRS.EOF = False Then

                dbCheckDisc = ValFS(oRS("SumAmt") & "")
                dbPayAmt1 = ValFS(oRS("sumPayAmt1") & "")
                dbPayAmt2 = ValFS(oRS("sumPayAmt2") & "")
                dbPayAmt3 = ValFS(oRS("sumPayAmt3") & "")
                dbPayAmt4 = ValFS(oRS("sumPayAmt4") & "")

                dbCashAmt = ValFS(oRS("sumCashAmt") & "")

                dbCheckAmt = ValFS(oRS("sumCheckAmt") & "")
                iCustTotal = CInt(ValFS(oRS("sumCustTotal") & ""))
            End If

            ' Counts non-void checks that have at least one order header on the same date with
            ' areano below 81. The IN test counts each check once, however many headers it has.
            goFC.SQL = "Select count(*) as countRS " _
             & "from ocheck " _
             & " where opdate = " & goFC.QuotDate(psOPDate) _
             & "   and delmark <> 'X'" _
             & "    and checkno in ( " _
             & " select distinct checkno from orderh " _
             & " where opdate = " & goFC.QuotDate(psOPDate) _
             & "    and areano < 81 ) "
            oRS = goFC.Execute
            If oRS.EOF = False Then
                iOrderCnt = CInt(ValFS(oRS("countRS") & ""))
            End If

            dbBillTol2 = 0
            ' Net revenue is gross sales minus markdowns minus check discounts; for example,
            ' 10,000 - 800 - 200 = 9,000. The statistics box divides this figure by customers and
            ' by orders.
            dbNetAmt = dbOrdAmt - dbMarkdownAmt - dbCheckDisc

            'VIP cash card
            iCardCnt = 0 : dbCardCheckAmt = 0 : iCardCreditCnt = 0
            iCardCashCnt = 0 : dbCardCreditAmt = 0 : dbCardCashAmt = 0

            ' Sums over checks that contain one of the two stored-value item names. The cash and
            ' PayAmt1 parts are later subtracted from the cash and credit consumption rows, so
            ' top-ups are not shown as spending.
            goFC.SQL = "Select sum(checkamt) as sumCheckAmt " _
             & ",sum(PayAmt1) as sumCardAmt " _
                     & ", sum(cashamt) as sumCashAmt " _
                     & "from ocheck " _
                     & " where opdate = " & goFC.QuotDate(psOPDate) _
                     & "   and checkno in ( " _
                     & " select distinct refcheckno from orderi  " _
                     & " where opdate = " & goFC.QuotDate(psOPDate) _
                     & "    and ( itemname = '加值金'or itemname = '家族卡儲金') )"
            oRS2 = goFC.Execute
            If oRS2.EOF = False Then
                dbCardCashAmt = ValFS(oRS2("sumCashAmt") & "")
                dbCardCreditAmt = ValFS(oRS2("sumCardAmt") & "")
                dbCardCheckAmt = ValFS(oRS2("sumCheckAmt") & "")
            End If

            ' count(qty) counts item rows, not quantities: three top-up lines give 3 whatever
            ' their qty.
            goFC.SQL = "Select count(qty) as sumQty" _
             & " from orderi   " _
                 & " where opdate = " & goFC.QuotDate(psOPDate) _
                 & "   and ( itemname = '加值金'or itemname = '家族卡儲金') "
            oRS2 = goFC.Execute
            If oRS2.EOF = False Then
                iCardCnt = CInt(ValFS(oRS2("SumQty") & ""))
            End If

            ' These are top-up rows on checks with a non-zero payamt1. A check paid with both
            ' payamt1 and cash is counted here and again in the cash count below.
            goFC.SQL = "Select count(qty) as sumQty" _
             & " from orderi " _
             & " where opdate = " & goFC.QuotDate(psOPDate) _
                 & "   and ( itemname = '加值金'or itemname = '家族卡儲金')" _
                 & "    and refcheckno in ( " _
             & " select distinct checkno from ocheck " _
             & " where opdate = " & goFC.QuotDate(psOPDate) _
             & "    and payamt1 <> 0 ) "
            oRS2 = goFC.Execute
            If oRS2.EOF = False Then
                iCardCreditCnt = CInt(ValFS(oRS2("SumQty") & ""))
            End If

            goFC.SQL = "Select count(qty) as sumQty" _
             & " from orderi " _
             & " where opdate = " & goFC.QuotDate(psOPDate) _
                 & "   and ( itemname = '加值金'or itemname = '家族卡儲金')" _
                 & "    and refcheckno in ( " _
             & " select distinct checkno from ocheck " _
             & " where opdate = " & goFC.QuotDate(psOPDate) _
             & "    and cashamt <> 0 ) "
            oRS2 = goFC.Execute
            If oRS2.EOF = False Then
                iCardCashCnt = CInt(ValFS(oRS2("SumQty") & ""))
            End If

            .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone
            ' A left edge of 200 matches MarginLeft, so the frame sits on the text area's left
            ' edge.
            dbLeft = 200
            dbTop = .CurrentY


            msFmt = "<11000;"

            msLine = "營收總額"
            msLine = msLine & "-折價"
            msLine = msLine & "-折扣"
            msLine = msLine & "=營收淨額"
            msLine = msLine & "-抵扣"
            msLine = msLine & "+預收"
            msLine = msLine & "=收銀金額"
            msLine = msLine & ";"

            ' The first row is the equation written out in words; the next table prints the
            ' numbers in the same order.
            .AddTable(msFmt, "", msLine, , , True)


            msFmt = "<11000;"

            msLine = Format(dbOrdAmt, "#,##0")
            'Order折價
            msLine = msLine & "-" & Format(dbMarkdownAmt, "#,##0")
            'Order折扣
            msLine = msLine & "-" & Format(dbCheckDisc, "#,##0")
            msLine = msLine & "=" & Format(dbNetAmt, "#,##0")

            'Order抵扣
            msLine = msLine & "-" & Format(dbDeductAmt, "#,##0")

            msLine = msLine & "+" & Format(dbPrepaidAmt, "#,##0")
            'Order收銀金額
            msLine = msLine & "=" & Format(dbCheckAmt, "#,##0")

            msLine = msLine & ";"

            .AddTable(msFmt, "", msLine, , , True)

            dbBottom = .CurrentY
            ' The right edge is 200 + 11000 = 11200, matching the single 11000-wide cell.
            dbRight = dbLeft + 11000


            ' The four DrawLine calls draw the left, top, right and bottom edges. The same pattern
            ' closes every box below.
            .DrawLine(dbLeft, dbTop, dbLeft, dbBottom)
            .DrawLine(dbLeft, dbTop, dbRight, dbTop)
            .DrawLine(dbRight, dbTop, dbRight, dbBottom)
            .DrawLine(dbLeft, dbBottom, dbRight, dbBottom)

            .CurrentY = .CurrentY + 200
            ' Moving the top margin to the current position makes the columns that follow start
            ' under the summary box instead of at the original top margin.
            .MarginTop = .CurrentY

            .FontSize = 9

            ' Three columns follow. Each box is 3500 wide, and column 1 is filled first, then 2,
            ' then 3.
            .Columns = 3
            .ColumnSpacing = 30

            '------------折扣分析
            .CurrentColumn = 1
            .TextAlign = CType(6, VSPrinter8Lib.TextAlignSettings)
            .TableBorder = CType(4, VSPrinter8Lib.TableBorderSettings)

            '折扣分析
            msFmt = "<1800~#>800#>900;"
            msLine = "折扣分析#數量#金額;"
            .AddTable(msFmt, "", msLine, , , True)

            .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone

            dbLeft = 200
            dbTop = .CurrentY

            dbItemTotal = 0 : iItemQty = 0

            ' Grid columns are the name, the quantity and the amount stored as nine-digit
            ' zero-padded text.
            lgd.Cols = 3 : lgd.Rows = 0
            TotalCount = 0

            'discount
            goFC.SQL = "select itemname , sum(qty) as sumqty" _
             & " , sum(amt * -1 ) as sumamt " _
             & " from orderi " _
             & " where price < 0 and pricetype = 'D'" _
                         & "    and opdate = " & goFC.QuotDate(psOPDate) _
             & " group by itemname " _
             & " order by sum(qty) desc "
            oRS2 = goFC.Execute
            Do Until oRS2.EOF

                stItem = oRS2("ItemName") & ""
                dbAmt = ValFS(oRS2("SumAmt") & "")
                dbQty = ValFS(oRS2("sumQty") & "")

                ' Names are keyed by the text after the first '-', so "A-Staff" and "B-Staff"
                ' merge into one "Staff" row, and "A-B-C" becomes "B". Names without '-' are used
                ' unchanged.
                stNote = Split(stItem, "-")
                If stNote.Count > 1 Then
                    stItem = stNote(1)
                End If

                If lgd.Rows = 0 Then
                    ' An amount of 1500 is stored as "000001500"; it is read back with ValFS
                    ' wherever it is added to or printed.
                    lgd.AddRow(stItem & vbTab & CStr(dbQty) & vbTab & Format(dbAmt, "000000000"))
                Else
                    ' FindRow searches column 0 for the name; the code treats a negative result as
                    ' "no row yet".
                    RowNo = lgd.FindRow(stItem, 0, 0)
                    If RowNo < 0 Then
                        lgd.AddRow(stItem & vbTab & CStr(dbQty) & vbTab & Format(dbAmt, "000000000"))
                    Else
                        ' An existing row accumulates both quantity and amount, and the amount is
                        ' padded again after each addition.
                        lgd.Item(RowNo, 1) = ValFS(lgd.Item(RowNo, 1)) + dbQty
                        lgd.Item(RowNo, 2) = Format(ValFS(lgd.Item(RowNo, 2)) + dbAmt, "000000000")
                    End If
                End If

                oRS2.MoveNext()
            Loop


            ' Check-level discounts go into the same grid keyed by the check remark, each check
            ' counting as quantity 1. A remark equal to an item-discount name joins that item's
            ' row.
            goFC.SQL = "select remark ,Discount " _
             & " from ocheck " _
             & " where opdate = " & goFC.QuotDate(psOPDate) _
             & "   and discount <> 0 " _
             & "   and delmark <> 'X' "
            oRS2 = goFC.Execute
            Do Until oRS2.EOF

                stItem = oRS2("remark") & ""
                dbAmt = ValFS(oRS2("Discount") & "")
                dbQty = 1

                If lgd.Rows = 0 Then
                    lgd.AddRow(stItem & vbTab & CStr(dbQty) & vbTab & Format(dbAmt, "000000000"))
                Else
                    RowNo = lgd.FindRow(stItem, 0, 0)
                    If RowNo < 0 Then
                        lgd.AddRow(stItem & vbTab & CStr(dbQty) & vbTab & Format(dbAmt, "000000000"))
                    Else
                        lgd.Item(RowNo, 1) = ValFS(lgd.Item(RowNo, 1)) + dbQty
                        lgd.Item(RowNo, 2) = Format(ValFS(lgd.Item(RowNo, 2)) + dbAmt, "000000000")
                    End If
                End If

                oRS2.MoveNext()
            Loop

            If lgd.Rows > 0 Then
                ' Rows are sorted by the amount column in descending numeric order, so the largest
                ' discounts are listed first.
                lgd.SelectColumn(2) : lgd.Sort = C1.Win.C1FlexGrid.Classic.SortSettings.flexSortNumericDescending
            End If

            ' The box has 11 body rows. With more than 11 names, only the top 10 are listed and
            ' the eleventh line becomes "其它"; otherwise up to 11 rows are listed.
            iListRows = 11
            If lgd.Rows > 11 Then
                iListRows = 10
            End If

            For RowNo = 0 To iListRows - 1
                stItem = lgd.Item(RowNo, 0)
                dbQty = ValFS(lgd.Item(RowNo, 1))
                dbAmt = ValFS(lgd.Item(RowNo, 2))
                msLine = stItem & "#"
                ' Zero quantities and amounts print as empty cells rather than 0.
                If dbQty = 0 Then
                    msLine = msLine & "#"
                Else
                    msLine = msLine & CStr(dbQty) & "#"
                End If

                If dbAmt = 0 Then
                    msLine = msLine & ";"
                Else
                    msLine = msLine & FormatFS(dbAmt, "#,##0") & ";"
                End If

                .AddTable(msFmt, "", msLine, , , True)

                dbItemTotal = dbItemTotal + dbAmt
                iItemQty = iItemQty + dbQty

                TotalCount = TotalCount + 1

            Next

            If lgd.Rows > 11 Then
                ' The remainder is the aggregate total minus the listed rows: a total of 5,000
                ' with 4,200 listed prints 800.
                msLine = "其它#" & CStr(dbDiscQty - iItemQty) & "#" & FormatFS(dbDiscAmt - dbItemTotal, "#,##0") & ";"
                .AddTable(msFmt, "", msLine, , , True)
                TotalCount = TotalCount + 1
            End If

            ' Blank rows pad the body to 11 lines so the box keeps a fixed height; the loop does
            ' not run once TotalCount reaches 11.
            For RowNo = 1 To 11 - TotalCount
                msLine = "##;"
                .AddTable(msFmt, "", msLine, , , True)
            Next

            ' The total row prints the aggregate figures from the earlier queries, not a sum of
            ' the printed rows.
            msLine = "合計#" & CStr(dbDiscQty) & "#" & FormatFS(dbDiscAmt, "#,##0") & ";"
            .AddTable(msFmt, "", msLine, , , True)

            dbBottom = .CurrentY
            ' The width 3500 equals the cell widths 1800 + 800 + 900.
            dbRight = dbLeft + 3500

            .DrawLine(dbLeft, dbTop, dbLeft, dbBottom)
            .DrawLine(dbLeft, dbTop, dbRight, dbTop)
            .DrawLine(dbRight, dbTop, dbRight, dbBottom)
            .DrawLine(dbLeft, dbBottom, dbRight, dbBottom)

            .CurrentY = .CurrentY + 200

            '用餐方式
            .TableBorder = CType(4, VSPrinter8Lib.TableBorderSettings)

            msFmt = "<1800#>800#>900;"
            msLine = "用餐方式#數量#金額;"
            .AddTable(msFmt, "", msLine, , , True)

            dbLeft = 200
            dbTop = .CurrentY

            .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone
            iTypeQty = 0 : dbPayAmt = 0 : iDineRows = 0

            ' calcTblTypeByLANRAREL is expected to fill iTypeQty and dbPayAmt for the given type,
            ' which are read right after each call. A type whose count and amount are both zero
            ' gets no row.
            calcTblTypeByLANRAREL(psOPDate, "內用", iTypeQty, dbPayAmt)
            msLine = "內用#" & CStr(iTypeQty) & "#" & FormatFS(dbPayAmt, "#,##0") & ";"

            If dbPayAmt <> 0 Or iTypeQty <> 0 Then
                .AddTable(msFmt, "", msLine, , , True)
                iDineRows = iDineRows + 1
            End If


            calcTblTypeByLANRAREL(psOPDate, "外帶", iTypeQty, dbPayAmt)
            msLine = "外賣#" & CStr(iTypeQty) & "#" & FormatFS(dbPayAmt, "#,##0") & ";"
            If dbPayAmt <> 0 Or iTypeQty <> 0 Then
                .AddTable(msFmt, "", msLine, , , True)
                iDineRows = iDineRows + 1
            End If

            calcTblTypeByLANRAREL(psOPDate, "UE", iTypeQty, dbPayAmt)
            msLine = "UberEats#" & CStr(iTypeQty) & "#" & FormatFS(dbPayAmt, "#,##0") & ";"
            If dbPayAmt <> 0 Or iTypeQty <> 0 Then
                .AddTable(msFmt, "", msLine, , , True)
                iDineRows = iDineRows + 1
            End If


            calcTblTypeByLANRAREL(psOPDate, "FP", iTypeQty, dbPayAmt)
            msLine = "FoodPanada#" & CStr(iTypeQty) & "#" & FormatFS(dbPayAmt, "#,##0") & ";"
            If dbPayAmt <> 0 Or iTypeQty <> 0 Then
                .AddTable(msFmt, "", msLine, , , True)
                iDineRows = iDineRows + 1
            End If


            ' Pads the body to six rows. With at most four types printed, at least two blank rows
            ' follow.
            For RowNo = 1 To 6 - iDineRows
                msLine = "##;"
                .AddTable(msFmt, "", msLine, , , True)
            Next

            dbBottom = .CurrentY
            dbRight = dbLeft + 3500

            .DrawLine(dbLeft, dbTop, dbLeft, dbBottom)
            .DrawLine(dbLeft, dbTop, dbRight, dbTop)
            .DrawLine(dbRight, dbTop, dbRight, dbBottom)
            .DrawLine(dbLeft, dbBottom, dbRight, dbBottom)

            .CurrentY = .CurrentY + 200


            '統計分析
            .TableBorder = CType(4, VSPrinter8Lib.TableBorderSettings)
            ' Two cells of 2500 and 1000, again 3500 wide in total.
            msFmt = "<2500#>1000;"
            msLine = "統計分析#金額;"
            .AddTable(msFmt, "", msLine, , , True)

            dbAvg = 0
            dbLeft = 200
            dbTop = .CurrentY

            .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone

            msLine = "總來客數#" & CStr(iCustTotal) & ";"
            .AddTable(msFmt, "", msLine, , , True)

            msLine = "總點單數#" & CStr(iOrderCnt) & ";"
            .AddTable(msFmt, "", msLine, , , True)

            ' Zero customers prints 0 instead of dividing by zero.
            If iCustTotal = 0 Then
                dbAvg = 0
            Else
                ' Rounds half-up to one decimal: 9,000 / 37 = 243.24, ×10 = 2432.4, +0.5 = 2432.9,
                ' Int gives 2432, /10 gives 243.2; the "#,##0" format then prints 243.
                dbAvg = Int((dbNetAmt / iCustTotal) * 10 + 0.5) / 10
            End If

            msLine = "每人平均客單價#" & FormatFS(dbAvg, "#,##0") & ";"
            .AddTable(msFmt, "", msLine, , , True)

            If iOrderCnt = 0 Then
                dbAvg = 0
            Else
                ' The same rounding per order, with zero orders printing 0.
                dbAvg = Int((dbNetAmt / iOrderCnt) * 10 + 0.5) / 10
            End If

            msLine = "每單平均消費額#" & FormatFS(dbAvg, "#,##0") & ";"
            .AddTable(msFmt, "", msLine, , , True)

            msLine = "#;"
            .AddTable(msFmt, "", msLine, , , True)

            ' Cash consumption leaves out cash taken on checks that contain a stored-value top-up:
            ' 20,000 cash with 3,000 on such checks prints 17,000.
            msLine = "現金消費#" & FormatFS(dbCashAmt - dbCardCashAmt, "#,##0") & ";"
            .AddTable(msFmt, "", msLine, , , True)

            ' The same exclusion applies to PayAmt1, using the PayAmt1 part of the top-up checks.
            msLine = "信用卡消費#" & FormatFS(dbPayAmt1 - dbCardCreditAmt, "#,##0") & ";"
            .AddTable(msFmt, "", msLine, , , True)

            msLine = "#;"
            .AddTable(msFmt, "", msLine, , , True)

            msLine = "作廢帳單張數#" & CStr(iVoidCnt) & ";"
            .AddTable(msFmt, "", msLine, , , True)

            msLine = "作廢帳單金額#" & FormatFS(dbVoidAmt, "#,##0") & ";"
            .AddTable(msFmt, "", msLine, , , True)


            dbBottom = .CurrentY
            dbRight = dbLeft + 3500

            .DrawLine(dbLeft, dbTop, dbLeft, dbBottom)
            .DrawLine(dbLeft, dbTop, dbRight, dbTop)
            .DrawLine(dbRight, dbTop, dbRight, dbBottom)
            .DrawLine(dbLeft, dbBottom, dbRight, dbBottom)


            ' Column 2. Its boxes are framed at (PageWidth - 3500) / 2, which centres a 3500-wide
            ' box on the page.
            .CurrentColumn = 2
            .TextAlign = CType(7, VSPrinter8Lib.TextAlignSettings)
            .TableBorder = CType(4, VSPrinter8Lib.TableBorderSettings)

            '付款方式分析
            msFmt = "<2500#>1000;"
            msLine = "付款方式#金額;"
            .AddTable(msFmt, "", msLine, , , True)

            .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone

            dbLeft = (.PageWidth - 3500) / 2
            dbTop = .CurrentY

            msLine = "現金#" & FormatFS(dbCashAmt, "#,##0") & ";"

            ' dbBillTol2 is the running total of amounts listed in the payment box, starting with
            ' cash. The "其它" row uses it as its remainder base.
            dbBillTol2 = dbBillTol2 + dbCashAmt

            .AddTable(msFmt, "", msLine, , , True)

            ' Payment types come from the code table in code order, and each type's amount is
            ' chosen by its code below.
            goFC.SQL = "select Code , Dscp" _
             & " from xxCode" _
             & " where codetype = 'PayType'" _
             & " order by Code "
            oRS3 = goFC.Execute
            TotalCount = 0
            Do Until oRS3.EOF
                dbPayAmt = 0
                stPayCode = oRS3("Code") & ""
                stItemDscp = oRS3("Dscp") & ""

                ' Moving next before the blank-description test lets a type with no description be
                ' skipped. After this step, oRS3.EOF tells whether more types follow the current
                ' one.
                oRS3.MoveNext()
                If stItemDscp = "" Then
                    Continue Do
                End If

                ' Codes "1" to "4" use the payment columns summed earlier. Any other code sums
                ' checkamt minus CashAmt over checks with that paytype.
                Select Case stPayCode
                    Case "1"
                        msLine = stItemDscp & "#" & FormatFS(dbPayAmt1, "#,##0") & ";"
                        dbPayAmt = dbPayAmt1
                    Case "2"
                        msLine = stItemDscp & "#" & FormatFS(dbPayAmt2, "#,##0") & ";"
                        dbPayAmt = dbPayAmt2
                    Case "3"
                        msLine = stItemDscp & "#" & FormatFS(dbPayAmt3, "#,##0") & ";"
                        dbPayAmt = dbPayAmt3
                    Case "4"
                        msLine = stItemDscp & "#" & FormatFS(dbPayAmt4, "#,##0") & ";"
                        dbPayAmt = dbPayAmt4
                    Case Else

                        goFC.SQL = "select sum(checkamt - CashAmt) as sumAmt from ocheck " _
                         & " Where opdate = " & goFC.QuotDate(psOPDate) _
                         & "   and paytype = " & QuotStr(stPayCode, False)
                        oRS2 = goFC.Execute
                        dbPayAmt = 0

                        If oRS2.EOF = False Then
                            dbPayAmt = ValFS(oRS2("SumAmt") & "")

                        End If
                        msLine = stItemDscp & "#" & FormatFS(dbPayAmt, "#,##0") & ";"


                End Select

                ' After eight rows, if more types follow, the ninth row becomes "其它" with the
                ' check total minus everything listed, cash included: 50,000 with 46,000 listed
                ' prints 4,000. The current type falls into that remainder. If the ninth type is
                ' the last one, it is printed normally.
                If TotalCount = 8 And oRS3.EOF = False Then
                    msLine = "其它#" & FormatFS(dbCheckAmt - dbBillTol2, "#,##0") & ";"
                    .AddTable(msFmt, "", msLine, , , True)
                    TotalCount = TotalCount + 1
                    Exit Do
                End If

                ' A zero-amount type still takes a row slot and is counted, but it prints as a
                ' blank row.
                If dbPayAmt = 0 Then
                    msLine = "#;"
                End If
                .AddTable(msFmt, "", msLine, , , True)

                dbBillTol2 = dbBillTol2 + dbPayAmt

                TotalCount = TotalCount + 1
            Loop

            ' Pads the rows after the cash line up to nine.
            For RowNo = 1 To 9 - TotalCount
                msLine = "#;"
                .AddTable(msFmt, "", msLine, , , True)
            Next

            ' The total is the summed check amount, not the sum of the rows above.
            msLine = "合計#" & FormatFS(dbCheckAmt, "#,##0") & ";"
            .AddTable(msFmt, "", msLine, , , True)

            dbBottom = .CurrentY
            dbRight = dbLeft + 3500

            .DrawLine(dbLeft, dbTop, dbLeft, dbBottom)
            .DrawLine(dbLeft, dbTop, dbRight, dbTop)
            .DrawLine(dbRight, dbTop, dbRight, dbBottom)
            .DrawLine(dbLeft, dbBottom, dbRight, dbBottom)

            .CurrentY = .CurrentY + 200

            '類別分析
            .TableBorder = CType(4, VSPrinter8Lib.TableBorderSettings)
            ' Cell widths 1700 + 700 + 1100 add up to the 3500 box width.
            msFmt = "<1700#>700#>1100;"
            msLine = "類別分析#數量#金額;"
            .AddTable(msFmt, "", msLine, , , True)

            .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone

            dbLeft = (.PageWidth - 3500) / 2
            dbTop = .CurrentY

            ' Sales items with typeno below 130 are grouped by type, largest amount first.
            goFC.SQL = "select typeno" _
             & " , sum(qty) as sumQty" _
             & " , sum(Amt) as sumAmt" _
             & " from orderi " _
             & " where price >=0" _
             & "    and refkptype <> 'NI'" _
             & "    and typeno < 130" _
                         & "    and opdate = " & goFC.QuotDate(psOPDate) _
             & " group by typeno " _
             & " order by sum(amt) desc "

            TotalCount = 0
            dbAmt2 = 0 : dbQty2 = 0
            oRS2 = goFC.Execute
            Do Until oRS2.EOF
                stItem = oRS2("TypeNo") & ""
                dbAmt = ValFS(oRS2("sumAmt") & "")
                dbQty = ValFS(oRS2("sumQty") & "")

                ' Advancing early lets the EOF test below tell whether more categories follow the
                ' current one.
                oRS2.MoveNext()

                ' Each category name is looked up by its number. If no menu type matches, the
                ' label is "類別" followed by the number.
                goFC.SQL = "select typename from menutype" _
                 & " where typeno = " & stItem

                stItemDscp = "類別" & stItem
                oRS3 = goFC.Execute
                If oRS3.EOF = False Then
                    stItemDscp = oRS3("TypeName") & ""
                End If


                ' When ten rows are used and more categories remain, the tenth becomes "其它": gross
                ' sales minus the listed rows. Gross sales include types of 130 and above, so the
                ' remainder and the total also cover those types.
                If TotalCount = 9 And oRS2.EOF = False Then
                    msLine = "其它#" & CStr(dbOrdQty - dbQty2) & "#" & FormatFS(dbOrdAmt - dbAmt2, "#,##0") & ";"
                    .AddTable(msFmt, "", msLine, , , True)
                    TotalCount = TotalCount + 1
                    Exit Do
                End If

                msLine = stItemDscp & "#" & CStr(dbQty) & "#" & FormatFS(dbAmt, "#,##0") & ";"
                .AddTable(msFmt, "", msLine, , , True)

                dbAmt2 = dbAmt2 + dbAmt
                dbQty2 = dbQty2 + dbQty
                TotalCount = TotalCount + 1

            Loop

            ' Pads the body to ten rows.
            For RowNo = 1 To 10 - TotalCount
                msLine = "##;"
                .AddTable(msFmt, "", msLine, , , True)
            Next

            ' The total row shows gross sales quantity and amount, so it can exceed the listed
            ' rows when some types are not listed.
            msLine = "合計#" & CStr(dbOrdQty) & "#" & FormatFS(dbOrdAmt, "#,##0") & ";"
            .AddTable(msFmt, "", msLine, , , True)


            dbBottom = .CurrentY
            dbRight = dbLeft + 3500

            .DrawLine(dbLeft, dbTop, dbLeft, dbBottom)

            .DrawLine(dbLeft, dbTop, dbRight, dbTop)
            .DrawLine(dbRight, dbTop, dbRight, dbBottom)
            .DrawLine(dbLeft, dbBottom, dbRight, dbBottom)

            .CurrentY = .CurrentY + 200


            .TableBorder = CType(4, VSPrinter8Lib.TableBorderSettings)
            msFmt = "<1800~#>800#>900;"
            msLine = "抵扣名稱#數量#金額;"
            .AddTable(msFmt, "", msLine, , , True)

            dbLeft = (.PageWidth - 3500) / 2
            dbTop = .CurrentY

            .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone

            TotalCount = 0
            dbQty2 = 0 : dbAmt2 = 0

            ' Deductions are grouped by item name, highest quantity first, with amounts negated to
            ' positive.
            goFC.SQL = "select itemname" _
                             & " , sum(amt) as sumAmt  " _
                             & " ,sum(Qty) as sumQty" _
                             & " from orderi " _
                             & " where opdate = " & goFC.QuotDate(psOPDate) _
                             & "   and price < 0 " _
                              & "   and refkptype = '' " _
             & " group by itemname " _
             & " order by sum(qty) desc "
            oRS = goFC.Execute
            Do Until oRS.EOF

                dbAmt = ValFS(oRS("SumAmt") & "") * -1

                dbQty = ValFS(oRS("SumQty") & "")

                stItem = oRS("ItemName") & ""
                oRS.MoveNext()


                ' When five rows are used and more names remain, the sixth becomes "其它", equal to
                ' the deduction totals minus the listed rows.
                If TotalCount = 5 And oRS.EOF = False Then
                    msLine = "其它#" & CStr(dbDeductQty - dbQty2) & "#" & FormatFS(dbDeductAmt - dbAmt2, "#,##0") & ";"
                    .AddTable(msFmt, "", msLine, , , True)
                    TotalCount = TotalCount + 1
                    Exit Do
                End If

                msLine = stItem & "#" & CStr(dbQty) & "#" & FormatFS(dbAmt, "#,##0") & ";"
                .AddTable(msFmt, "", msLine, , , True)

                dbAmt2 = dbAmt2 + dbAmt
                dbQty2 = dbQty2 + dbQty
                TotalCount = TotalCount + 1

            Loop

            ' Pads to six body rows; this box has no total row.
            For RowNo = 1 To 6 - TotalCount
                msLine = "##;"
                .AddTable(msFmt, "", msLine, , , True)
            Next

            dbBottom = .CurrentY
            dbRight = dbLeft + 3500

            .DrawLine(dbLeft, dbTop, dbLeft, dbBottom)
            .DrawLine(dbLeft, dbTop, dbRight, dbTop)
            .DrawLine(dbRight, dbTop, dbRight, dbBottom)
            .DrawLine(dbLeft, dbBottom, dbRight, dbBottom)

            '班別分析
            .CurrentColumn = 3
            ' Column 3; its boxes are framed so their right edge sits 200 from the page width.
            .TextAlign = CType(8, VSPrinter8Lib.TextAlignSettings)
            .TableBorder = CType(4, VSPrinter8Lib.TableBorderSettings)

            msFmt = "<800#>800#>800#>1100;"
            msLine = "班別#客單價#人數#金額;"
            .AddTable(msFmt, "", msLine, , , True)

            dbTop = .CurrentY

            dbLeft = .PageWidth - 200 - 3500
            .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone

            ' One row per shift in ID order; nothing limits the number of shift rows, and the
            ' padding below adds nothing once ten are printed.
            goFC.SQL = "select shiftID , shiftName" _
             & " from shift" _
                         & " order by shiftID "
            oRS2 = goFC.Execute
            TotalCount = 0
            iShiftCust = 0 : dbShiftTotal = 0 : dbShiftAvg = 0
            Do Until oRS2.EOF
                stItem = oRS2("ShiftID") & ""
                stItemDscp = oRS2("ShiftName") & ""

                iCust = 0 : dbAmt2 = 0 : dbAvg = 0

                ' Subquery text selecting this shift's check numbers for the date; it is embedded
                ' in the two order-item queries below.
                stItem2 = "  select distinct checkno from ocheck where opdate = " _
                                                 & goFC.QuotDate(psOPDate) _
                        & " and shiftid =  " & QuotStr(stItem, False)

                dbAmt3 = 0 : dbAmt4 = 0 : dbAmt5 = 0

                ' The shift's gross sales: non-negative-price, non-'NI' items on the shift's
                ' checks.
                goFC.SQL = "select sum(Amt) as sumAmt" _
                         & " from orderi where opdate = " & goFC.QuotDate(psOPDate) _
                         & " and refkptype <> 'NI' " _
                 & " and price >= 0 " _
                         & " and refcheckno in ( " & stItem2 & ")"
                oRS3 = goFC.Execute
                If oRS3.EOF = False Then
                    dbAmt3 = ValFS(oRS3("sumAmt") & "")
                End If

                ' The shift's markdowns, negated to a positive figure as in the day totals.
                goFC.SQL = "select sum(Amt) as sumAmt" _
                         & " from orderi where opdate = " & goFC.QuotDate(psOPDate) _
                         & " and price < 0 and refkptype <> '' " _
                         & " and refcheckno in ( " & stItem2 & ")"
                oRS3 = goFC.Execute
                If oRS3.EOF = False Then
                    dbAmt4 = ValFS(oRS3("sumAmt") & "") * -1
                End If


                ' The shift's customer count and check discounts, summed directly by shiftid.
                goFC.SQL = " select sum(custTotal) as sumCust" _
                 & " , sum(discount) as sumAmt" _
                 & " from ocheck" _
                 & " where opdate = " & goFC.QuotDate(psOPDate) _
                                 & "   and shiftid = " & QuotStr(stItem, False)
                oRS3 = goFC.Execute
                If oRS3.EOF = False Then
                    dbAmt5 = ValFS(oRS3("sumAmt") & "")
                    iCust = CInt(ValFS(oRS3("sumCust") & ""))
                End If

                ' Shift net uses the same formula as day net revenue: 4,000 - 300 - 100 = 3,600;
                ' with 12 customers, the average is 300.
                dbAmt2 = dbAmt3 - dbAmt4 - dbAmt5

                If iCust = 0 Then
                    dbAvg = 0
                Else
                    dbAvg = Int((dbAmt2 / iCust) * 10 + 0.5) / 10
                End If

                ' CStr prints the average with its decimal, unlike the statistics box, which
                ' rounds it for display.
                msLine = stItemDscp & "#" & CStr(dbAvg) & "#" _
                                    & CStr(iCust) & "#" & FormatFS(dbAmt2, "#,##0") & ";"
                .AddTable(msFmt, "", msLine, , , True)

                iShiftCust = iShiftCust + iCust
                dbShiftTotal = dbShiftTotal + dbAmt2
                TotalCount = TotalCount + 1
                oRS2.MoveNext()
            Loop

            For RowNo = 1 To 10 - TotalCount
                msLine = "###;"
                .AddTable(msFmt, "", msLine, , , True)
            Next

            ' The overall average is recomputed from the shift sums with the same rounding and the
            ' same zero guard.
            If iShiftCust = 0 Then
                dbShiftAvg = 0
            Else
                dbShiftAvg = Int((dbShiftTotal / iShiftCust) * 10 + 0.5) / 10
            End If

            msLine = "合計#" & CStr(dbShiftAvg) & "#" & CStr(iShiftCust) & "#" & FormatFS(dbShiftTotal, "#,##0") & ";"
            .AddTable(msFmt, "", msLine, , , True)

            dbBottom = .CurrentY
            dbRight = dbLeft + 3500

            .DrawLine(dbLeft, dbTop, dbLeft, dbBottom)
            .DrawLine(dbLeft, dbTop, dbRight, dbTop)
            .DrawLine(dbRight, dbTop, dbRight, dbBottom)
            .DrawLine(dbLeft, dbBottom, dbRight, dbBottom)

            .CurrentY = .CurrentY + 200

            '家族卡分析
            .TableBorder = CType(4, VSPrinter8Lib.TableBorderSettings)
            msFmt = "<1800#>800#>900;"
            msLine = "家族卡分析#數量#金額;"
            .AddTable(msFmt, "", msLine, , , True)

            ' The left edge PageWidth - 3700 equals PageWidth - 200 - 3500, matching the shift box
            ' above.
            dbLeft = (.PageWidth - 3700)
            dbTop = .CurrentY

            .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone

            msLine = "家族卡儲金信用#" & CStr(iCardCreditCnt) & "#" & FormatFS(dbCardCreditAmt, "#,##0") & ";"
            .AddTable(msFmt, "", msLine, , , True)
            msLine = "家族卡儲金現金#" & CStr(iCardCashCnt) & "#" & FormatFS(dbCardCashAmt, "#,##0") & ";"
            .AddTable(msFmt, "", msLine, , , True)

            ' The "其它" row is the total minus the credit and cash parts. Counts come from item
            ' rows, while amounts come from check sums.
            msLine = "家族卡儲金其它#" & CStr(iCardCnt - iCardCashCnt - iCardCreditCnt) & "#" & FormatFS(dbCardCheckAmt - dbCardCreditAmt - dbCardCashAmt, "#,##0") & ";"
            .AddTable(msFmt, "", msLine, , , True)

            goFC.SQL = "select sum(amt) as sumAmt " _
             & ", sum(Qty) as sumQty" _
             & " from orderi " _
             & " where opdate = " & goFC.QuotDate(psOPDate) _
             & "   and itemname = '家族卡開卡'"

            ' dbCardCheckAmt and iCardCnt are reused for card openings only after the "其它" row has
            ' printed them, so this query must stay after that row.
            dbCardCheckAmt = 0 : iCardCnt = 0
            oRS3 = goFC.Execute
            If oRS3.EOF = False Then
                dbCardCheckAmt = ValFS(oRS3("sumAmt") & "")
                iCardCnt = CInt(ValFS(oRS3("sumQty") & ""))
            End If
            msLine = "家族卡開卡#" & CStr(iCardCnt) & "#" & FormatFS(dbCardCheckAmt, "#,##0") & ";"
            .AddTable(msFmt, "", msLine, , , True)

            goFC.SQL = "select sum(amt) as sumAmt " _
             & ", sum(Qty) as sumQty" _
             & " from orderi " _
             & " where opdate = " & goFC.QuotDate(psOPDate) _
             & "   and ( itemname = '家族卡費' or itemname = '卡費' )"

            ' The same variables are reused again for card fees, which accept either of two item
            ' names.
            dbCardCheckAmt = 0 : iCardCnt = 0
            oRS3 = goFC.Execute
            If oRS3.EOF = False Then
                dbCardCheckAmt = ValFS(oRS3("sumAmt") & "")
                iCardCnt = CInt(ValFS(oRS3("sumQty") & ""))
            End If
            msLine = "家族卡費#" & CStr(iCardCnt) & "#" & FormatFS(dbCardCheckAmt, "#,##0") & ";"
            .AddTable(msFmt, "", msLine, , , True)


            dbBottom = .CurrentY
            dbRight = dbLeft + 3500

            .DrawLine(dbLeft, dbTop, dbLeft, dbBottom)
            .DrawLine(dbLeft, dbTop, dbRight, dbTop)
            .DrawLine(dbRight, dbTop, dbRight, dbBottom)
            .DrawLine(dbLeft, dbBottom, dbRight, dbBottom)

            .CurrentY = .CurrentY + 200
            '----------------------------------------

            .TableBorder = CType(4, VSPrinter8Lib.TableBorderSettings)

            msFmt = "<1800~#>800#>900;"
            msLine = "品項名稱#數量#金額;"
            .AddTable(msFmt, "", msLine, , , True)

            dbLeft = (.PageWidth - 3700)
            dbTop = .CurrentY

            .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone
            TotalCount = 0
            dbQty2 = 0 : dbAmt2 = 0

            ' Lists markdown items, excluding pricetype 'D' lines, grouped by name with the
            ' highest quantity first.
            goFC.SQL = "select itemname" _
                             & " , sum(amt) as sumAmt  " _
                             & " ,sum(Qty) as sumQty" _
                             & " from orderi " _
                             & " where opdate = " & goFC.QuotDate(psOPDate) _
                             & "   and price < 0 " _
                             & "   and pricetype <> 'D' " _
                             & "   and refkptype <> '' " _
             & " group by itemname " _
             & " order by sum(qty) desc "
            oRS = goFC.Execute

            ' The markdown totals are reduced by their pricetype 'D' rows because the query above
            ' excludes them. This keeps the remainder in this box's "其它" row
            ' consistent with the rows listed. The top summary box was already printed with the
            ' unreduced figures, so this must stay after it.
            dbMarkdownQty = dbMarkdownQty - dbItemDiscQty : dbMarkdownAmt = dbMarkdownAmt - dbItemDiscAmt
            Do Until oRS.EOF

                dbAmt = ValFS(oRS("SumAmt") & "") * -1
                dbQty = ValFS(oRS("SumQty") & "")

                stItem = oRS("ItemName") & ""
                oRS.MoveNext()

                ' When eleven rows are used and more names remain, the twelfth becomes "其它", using
                ' the reduced markdown totals.
                If TotalCount = 11 And oRS.EOF = False Then
                    msLine = "其它#" & CStr(dbMarkdownQty - dbQty2) & "#" & FormatFS(dbMarkdownAmt - dbAmt2, "#,##0") & ";"
                    .AddTable(msFmt, "", msLine, , , True)
                    TotalCount = TotalCount + 1
                    Exit Do
                End If

                msLine = stItem & "#" & CStr(dbQty) & "#" & FormatFS(dbAmt, "#,##0") & ";"
                .AddTable(msFmt, "", msLine, , , True)

                dbAmt2 = dbAmt2 + dbAmt
                dbQty2 = dbQty2 + dbQty
                TotalCount = TotalCount + 1

            Loop

            ' Pads the body to twelve rows.
            For RowNo = 1 To 12 - TotalCount
                msLine = "##;"
                .AddTable(msFmt, "", msLine, , , True)
            Next

            dbBottom = .CurrentY
            dbRight = dbLeft + 3500

            .DrawLine(dbLeft, dbTop, dbLeft, dbBottom)
            .DrawLine(dbLeft, dbTop, dbRight, dbTop)
            .DrawLine(dbRight, dbTop, dbRight, dbBottom)
            .DrawLine(dbLeft, dbBottom, dbRight, dbBottom)

            '----------------
            .Columns = 1

            .CurrentY = .CurrentY + 100

            .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone
            .TextAlign = CType(6, VSPrinter8Lib.TextAlignSettings)
            dbLeft = 200
            dbTop = .CurrentY
            ' Six cells of 2000, 1200, 1500, 2300, 1500 and 2500 add up to the 11000-wide frame.
            msFmt = ">2000#<1200#>1500#<2300#>1500#<2500;"
            msLine = "電子發票有效張數#"
            msLine = msLine & CStr(iInvCnt) & "#"
            msLine = msLine & "有效金額#"
            msLine = msLine & FormatFS(dbInvAmt, "#,##0") & "#"
            msLine = msLine & "起始號碼#"
            msLine = msLine & stMinInvNo & ";"

            .AddTable(msFmt, "", msLine, , , True)

            msLine = "電子發票作廢張數#"
            msLine = msLine & CStr(iInvVoidCnt) & "#"
            msLine = msLine & "作廢金額#"
            msLine = msLine & FormatFS(dbInvVoidAmt, "#,##0") & "#"
            msLine = msLine & "終止號碼#"
            msLine = msLine & stMaxInvNo & ";"

            .AddTable(msFmt, "", msLine, , , True)

            dbBottom = .CurrentY
            dbRight = dbLeft + 11000

            .DrawLine(dbLeft, dbTop, dbLeft, dbBottom)
            .DrawLine(dbLeft, dbTop, dbRight, dbTop)
            .DrawLine(dbRight, dbTop, dbRight, dbBottom)

            .DrawLine(dbLeft, dbBottom, dbRight, dbBottom)
            '------------------------------------
            .CurrentY = .CurrentY + 100
            .TextAlign = CType(6, VSPrinter8Lib.TextAlignSettings)

            .TableBorder = CType(4, VSPrinter8Lib.TableBorderSettings)
            ' Header cells are centred, while the body rows below use their own left and right
            ' alignment.
            msFmt = ">2000#^1200#^1500;"
            msLine = "#數量#金額;"
            .AddTable(msFmt, "", msLine, , , True)

            dbLeft = 200
            dbTop = .CurrentY

            .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone

            iBonusQty = 0 : dbBonusAmt = 0

            ' Each of the three gift queries overwrites dbBonusAmt and iBonusQty. An empty result
            ' resets them to zero, so one row never carries values from the previous one.
            goFC.SQL = "select sum(amt) as sumAmt " _
                         & " ,sum(Qty) as sumQty" _
                         & " from orderi " _
                         & " where opdate = " & goFC.QuotDate(psOPDate) _
                         & "   and itemname = '紅利點數!'"
            oRS = goFC.Execute
            If oRS.EOF Then
                dbBonusAmt = 0 : iBonusQty = 0
            Else
                dbBonusAmt = ValFS(oRS("SumAmt"))
                iBonusQty = CInt(ValFS(oRS("SumQty")))
            End If

            msFmt = "<2000#>1200#>1500;"
            msLine = "紅利點#" & CStr(iBonusQty) & "#" & FormatFS(dbBonusAmt, "#,##0") & ";"
            .AddTable(msFmt, "", msLine, , , True)

            goFC.SQL = "select sum(amt) as sumAmt " _
                         & " ,sum(Qty) as sumQty" _
                         & " from orderi " _
                         & " where opdate = " & goFC.QuotDate(psOPDate) _
                         & "   and itemname = '記名禮'"
            oRS = goFC.Execute
            If oRS.EOF Then
                dbBonusAmt = 0 : iBonusQty = 0
            Else
                dbBonusAmt = ValFS(oRS("SumAmt"))
                iBonusQty = CInt(ValFS(oRS("SumQty")))
            End If
            msLine = "記名禮#" & CStr(iBonusQty) & "#" & FormatFS(dbBonusAmt, "#,##0") & ";"
            .AddTable(msFmt, "", msLine, , , True)

            goFC.SQL = "select sum(amt) as sumAmt " _
                         & " ,sum(Qty) as sumQty" _
                         & " from orderi " _
                         & " where opdate = " & goFC.QuotDate(psOPDate) _
                         & "   and itemname = '生日禮'"
            oRS = goFC.Execute
            If oRS.EOF Then
                dbBonusAmt = 0 : iBonusQty = 0
            Else
                dbBonusAmt = ValFS(oRS("SumAmt"))
                iBonusQty = CInt(ValFS(oRS("SumQty")))
            End If
            msLine = "生日禮#" & CStr(iBonusQty) & "#" & FormatFS(dbBonusAmt, "#,##0") & ";"
            .AddTable(msFmt, "", msLine, , , True)

            dbBottom = .CurrentY
            ' Width 4700 equals the cell widths 2000 + 1200 + 1500.
            dbRight = dbLeft + 4700

            .DrawLine(dbLeft, dbTop, dbLeft, dbBottom)
            .DrawLine(dbLeft, dbTop, dbRight, dbTop)
            .DrawLine(dbRight, dbTop, dbRight, dbBottom)

            .DrawLine(dbLeft, dbBottom, dbRight, dbBottom)

            ' The document is finished before the preview is shown.
            .EndDoc()

        End With

        ' ShowDialog blocks until the preview closes, and only then does cleanup run.
        lbmRpt.ShowDialog()
L0:
        ' Errors during cleanup are ignored, so a failed Dispose does not stop the cursor from
        ' being restored.
        On Error Resume Next
        lbmRpt.Dispose()
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Exit Sub
L1:
        ' Reports the error under this method's label, then runs the same cleanup as a normal
        ' exit.
        ErrorProc("fmAP301_PrintDailyRptByLANRAREL")
        GoTo L0
        Resume Next
    End Sub
#End Region
End Class
