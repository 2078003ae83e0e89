' Builds the 58mm daily summary for one business date from settled checks (OCHECK), order headers
' (ORDERH), order items (ORDERI) and invoices. Each section is printed onto moPrintForm.vsp, most
' lines are also passed to AddFGLine, and rows tagged C or D are added to fgSlip. Totals go into
' the muDaySum fields as they are worked out, and a few key lines are appended to mvAR01SendBuf.
' Sections run in a fixed order because later ones reuse earlier totals: the order amount feeds
' department shares and revenue, and the net amount feeds the average and the reconciliation
' against the settled check total. Checkbox and parameter switches such as chkFreeAmt2,
' chkPayType3NI and msDRTaxIsSales decide what is printed and which terms enter the net and check
' totals.
Imports FitsLib

Partial Public Class fmAP301
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' pvOPDate is the business date used in every query, while pvStoreID only labels muDaySum and
    ''' the send-buffer header, since no query filters on it. Errors jump to ErrHand, which logs the
    ''' method name with the current mvVersion stage and resumes at the next statement, so one
    ''' failing query does not stop the rest of the report.
    ''' </summary>
    Private Sub DailySum58mm(ByVal pvOPDate As String, ByVal pvStoreID As String)
        On Error GoTo ErrHand
        ' koRS holds the main query of each section, and koRS2 holds the per-row lookups nested
        ' inside koRS loops, so the outer cursor keeps its position.
        Dim koRS2, koRS As FitsRS
        Dim mvMsg As String = ""
        Dim mvStr As String = ""
        Dim mvChkSumCheckAmt As Decimal
        Dim mvChkSumCustTotal As Integer
        Dim mvCheckNo As Object
        Dim mvChkSumOrderAmt, mvChkSumDeductAmt, mvDiffOrderAmt, mvChkSumDiscountAmt As Decimal
        Dim mvDisplayX1, mvTitle, mvItemName, mvPrintX, mvOPDate As Object
        Dim mvPay1Cap, mvPay2Cap, mvPay3Cap, mvPay4Cap As String
        Dim mvSumCheckOrder As Decimal
        Dim mvPOSID As Object
        Dim mvChkSumServiceAmt As Decimal
        Dim mvShiftID, mvShiftName As Object
        Dim mvSumCashAmt, mvSumPayAmt1, mvSumPayAmt2, mvSumPayAmt3, mvSumPayAmt4 As Decimal
        Dim mvVersion As String = ""
        Dim mvSumAmt As Decimal = 0
        Dim mvChkSumTaxAmt As Decimal
        Dim mvItemSumAmt As Object
        Dim mvShiftAmt1, mvShiftAmt2, mvShiftAmt3 As Decimal
        Dim mvAmt2 As Object
        Dim mvCrossDayAmt As Integer
        Dim mvAvgCustAmt As Decimal
        Dim mvCardType As String
        Dim mvDOAdjustAmt As Object
        Dim mvCheckCount, mvSumCustCnt As Integer
        Dim mvTotalSum, mvAmt As Object
        Dim mvPrtLine As String
        Dim mvAdjustAmt As Decimal
        Dim mvMenuTitle, mvFreeAmtDept As Object
        Dim mvKPType As String
        Dim mvSumAmt_S As Object
        Dim mvDeptName As String
        Dim mvDisplayX2 As Object
        Dim mvSubSQL As String
        Dim mvSumCustAmt As Decimal
        Dim mvOrderCnt As Object
        Dim mvNIAmt, mvSumNIAmt As Decimal
        Dim mvPayAmt3NI As Object
        Dim mvCustAmt1, mvCustAmt_Pos, mvSalesNetAmt As Decimal
        Dim mvSumQty, mvTakeoutAmt, mvSumOrderCnt, mvSumOrderCust As Object
        Dim mvZero, mvItemTran03, mvOrderAmt As Object
        Dim mvItemSumAmtCopy As Decimal
        Dim mvDeductTotal As Object
        Dim mvPreCollectAmt As Decimal
        Dim mvTotalAmt, mvBackItemSumAmt, mvValue1, mvValue, mvDeptFreeAmt As Object
        Dim mvDiscountRemark, mvFreeCustTotal, mvItemType, mvRemark As Object
        Dim mvCountNI, mvListRemark, mvPayAmt3 As Object
        Dim mvName1 As String

        ' mvOPDate is an Object copy of the date; the later comparison with bmBK3.gOPDate and the
        ' calls that pass CStr(mvOPDate) use it rather than the parameter.
        mvOPDate = pvOPDate

        muDaySum.OPDate = mvOPDate : muDaySum.StoreID = pvStoreID
        ' Resets the send buffer so it holds only this run's header and summary lines.
        mvAR01SendBuf = ""

        ' Three header lines go into the send buffer: store ID, business date and the current time
        ' to the minute.
        mvPrintX = bmBase._T("  店代號: ", "") & pvStoreID : mvAR01SendBuf = mvAR01SendBuf & mvPrintX & vbCrLf
        mvPrintX = bmBase._T("營業日期: ", "") & pvOPDate : mvAR01SendBuf = mvAR01SendBuf & mvPrintX & vbCrLf
        mvPrintX = bmBase._T("上傳時間: ", "") & bmBase.FormatFS(Now, "YYYY-MM-DD HH:mm") : mvAR01SendBuf = mvAR01SendBuf & mvPrintX & vbCrLf

        mvPay1Cap = ""
        mvPay2Cap = ""
        mvPay3Cap = ""
        mvPay4Cap = ""
        ' getMainPayType fills the four caption strings. Only mvPay1Cap and mvPay2Cap are used
        ' later, compared against fixed labels to decide the per-POS credit card line and the line
        ' that leaves out PayAmt2.
        bmBK3.getMainPayType(mvPay1Cap, mvPay2Cap, mvPay3Cap, mvPay4Cap)

        ' mvVersion marks progress through the method; ErrHand appends it to the logged name, so a
        ' log entry shows the last stage reached.
        mvVersion = ".01"

        '營收及人數
        vSQL = "" : vSQL = vSQL & "SELECT "
        ' Totals every check for the date that has a non-empty BillTime; the same BillTime filter
        ' marks settled checks in most queries below.
        vSQL = vSQL & "     Sum(CustTotal) as CheckCustTotal"
        vSQL = vSQL & "   , Sum(OrderAmt) as CheckOrderAmt"
        vSQL = vSQL & "   , Sum(Service) as ServiceAmt"
        vSQL = vSQL & "   , Sum(Discount) as DiscountAmt"
        vSQL = vSQL & "   , Sum(DeductAmt) as DeductAmt"
        vSQL = vSQL & "   , Sum(CashAmt) as SumCashAmt "
        vSQL = vSQL & "   , Sum(PayAmt1) as SumPayAmt1 "
        vSQL = vSQL & "   , Sum(PayAmt2) as SumPayAmt2 "
        vSQL = vSQL & "   , Sum(PayAmt3) as SumPayAmt3 "
        vSQL = vSQL & "   , Sum(PayAmt4) as SumPayAmt4 "
        vSQL = vSQL & "   , Sum(Tax) as TaxAmt"
        vSQL = vSQL & "   , Sum(CheckAmt) as CheckAmt"
        vSQL = vSQL & " From OCHECK"
        vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(mvOPDate)
        vSQL = vSQL & "   AND BillTime <> '' "
        koRS = goFC.Execute(vSQL, 0)
        ' With no row, the message goes to lblMsg and the method exits before printing, leaving
        ' only the header in the send buffer and only OPDate and StoreID set in muDaySum.
        If koRS.EOF Then
            mvMsg = bmBase._T("沒有當日交易資料", "")
            bmBase.DisplblMsg(lblMsg, mvMsg, 0)
            Exit Sub
        End If

        mvVersion = ".02"

        ' Each field is concatenated with "" before ValFS, so a NULL sum reaches it as a string.
        ' The customer total is then narrowed to Integer with CInt.
        mvChkSumCustTotal = CInt(bmBase.ValFS(koRS!CheckCustTotal & ""))
        mvChkSumOrderAmt = bmBase.ValFS(koRS!CheckOrderAmt & "")
        mvChkSumServiceAmt = bmBase.ValFS(koRS!ServiceAmt & "")
        mvChkSumDiscountAmt = bmBase.ValFS(koRS!DiscountAmt & "")
        mvChkSumTaxAmt = bmBase.ValFS(koRS!TaxAmt & "")
        mvChkSumCheckAmt = bmBase.ValFS(koRS!CheckAmt & "")
        mvChkSumDeductAmt = bmBase.ValFS(koRS!DeductAmt & "")
        mvSumCashAmt = bmBase.ValFS(koRS!sumCashAmt & "")
        mvSumPayAmt1 = bmBase.ValFS(koRS!sumPayAmt1 & "")
        mvSumPayAmt2 = bmBase.ValFS(koRS!SumPayAmt2 & "")
        mvSumPayAmt3 = bmBase.ValFS(koRS!SumPayAmt3 & "")
        mvSumPayAmt4 = bmBase.ValFS(koRS!SumPayAmt4 & "")

        muDaySum.CustTotal = mvChkSumCustTotal
        ' Clears fgSlip down to its fixed rows so the slip holds only this run's C and D rows.
        fgSlip.Rows = fgSlip.FixedRows
        muDaySum.CheckAmt = mvChkSumCheckAmt : muDaySum.CashAmt = mvSumCashAmt : muDaySum.PayAmt1 = mvSumPayAmt1
        muDaySum.PayAmt2 = mvSumPayAmt2 : muDaySum.PayAmt3 = mvSumPayAmt3 : muDaySum.PayAmt4 = mvSumPayAmt4

        ' Everything not paid in cash counts as other payment; a check total of 10,000 with 6,500
        ' cash gives 3,500.
        muDaySum.PayAmtOther = mvChkSumCheckAmt - mvSumCashAmt

        ' mvSumCheckOrder keeps the settled check total as the target for the reconciliation near
        ' the end, where it is written back to muDaySum.CheckAmt.
        mvSumCheckOrder = mvChkSumCheckAmt

        mvDiffOrderAmt = 0

        vSQL = ""
        ' Per check, compares the check's own OrderAmt with the sum of its order headers. The join
        ' repeats the check's OrderAmt on every header row, so Avg recovers the single value. Only
        ' checks with a non-zero difference come back; a check of 1,200 over orders of 500 and 600
        ' gives 100.
        vSQL = vSQL & "select orderh.checkno"
        vSQL = vSQL & "  , Sum(orderh.orderamt) as SumOrderAmt"
        vSQL = vSQL & "  , Avg(ocheck.orderamt) as SumCheckOrder"
        vSQL = vSQL & "  ,  (Avg(ocheck.orderamt) - Sum(orderh.orderamt)) as DiffOrderAmt "
        vSQL = vSQL & "  from orderh left join ocheck"
        vSQL = vSQL & "    on orderh.checkno = ocheck.checkno"
        vSQL = vSQL & "  Where ORDERH.OPDate = " & goFC.QuotDate(mvOPDate)
        vSQL = vSQL & "    AND ORDERH.BillTime <> '' "
        vSQL = vSQL & "  group by orderh.checkno"
        vSQL = vSQL & "  having (Avg(ocheck.orderamt) - Sum(orderh.orderamt)) <> 0"
        koRS = goFC.Execute(vSQL, 0)

        Do Until koRS.EOF
            ' The summed differences become the adjustment line and are added into gross revenue.
            mvDiffOrderAmt = mvDiffOrderAmt + bmBase.ValFS(koRS!DiffOrderAmt & "")
            koRS.MoveNext()
        Loop

        mvVersion = ".03"
        ' All printing below goes through moPrintForm.vsp, and most printed lines are also passed
        ' to moPrintForm.AddFGLine with the same text.
        With moPrintForm.vsp
            .FontSize = 10 : .FontBold = False

            mvOrderAmt = 0
            .CurrentY = .CurrentY + 100

            vSQL = ""
            ' Order amount is item Amt on settled checks, leaving out NI items and negative-price
            ' lines, which the discount and deduction sections handle. Unlike the department
            ' query, this one keeps items with a NULL ItemType, so those reach mvOrderAmt without
            ' a department line and show up in the other-income row.
            vSQL = vSQL & "SELECT Sum(i.Amt) as SumAmt "
            vSQL = vSQL & "  FROM ORDERI i Left Join Ocheck c "
            vSQL = vSQL & "    on i.RefCheckNo = c.CheckNo"
            vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(mvOPDate)
            vSQL = vSQL & "   AND c.BillTime <> '' "
            vSQL = vSQL & "   AND ( i.RefKPType is NULL or i.RefKPType <> 'NI' )"
            vSQL = vSQL & "   AND (i.itemtype is NULL or i.ItemType <> 'NI' ) "
            vSQL = vSQL & "   AND i.Price >= 0 "
            koRS = goFC.Execute(vSQL, 0)
            If Not koRS.EOF Then
                mvSumAmt = bmBase.ValFS(koRS!SumAmt & "")
                mvOrderAmt = mvSumAmt
            End If

            vSQL = ""
            ' Free amount is the list value Qty*Price of items with zero Amt and a positive price;
            ' two items priced 150 at Amt 0 add 300.
            vSQL = vSQL & "SELECT Sum(Qty * Price) as SumAmt "
            vSQL = vSQL & "  FROM ORDERI i Left Join Ocheck c "
            vSQL = vSQL & "    on i.RefCheckNo = c.CheckNo"
            vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(mvOPDate)
            vSQL = vSQL & "   AND c.BillTime <> '' "
            vSQL = vSQL & "   AND ( i.RefKPType is NULL or i.RefKPType <> 'NI' )"
            vSQL = vSQL & "   AND i.ItemType <> 'NI' "
            vSQL = vSQL & "   AND i.Amt = 0 "
            vSQL = vSQL & "   AND i.Price > 0 "
            koRS = goFC.Execute(vSQL, 0)
            If Not koRS.EOF Then
                mvSumAmt = bmBase.ValFS(koRS!SumAmt & "")
                mvFreeAmtDept = mvSumAmt
            Else
                mvFreeAmtDept = 0
            End If

            muDaySum.ItemFreeAmt = mvFreeAmtDept
            ' With chkFreeAmt2 the free amount is counted as revenue here and per department, then
            ' taken back out of the net amount and shown as its own deduction line.
            If chkFreeAmt2.Checked Then mvOrderAmt = mvOrderAmt + mvFreeAmtDept

            '按部門統計金額與數量
            vSQL = ""
            ' Groups the same item set by RefKPType. Items with a NULL RefKPType form one group
            ' whose key reads as "" and is skipped in the loop, so their amount falls into the
            ' other-income row.
            vSQL = vSQL & "SELECT i.RefKPType as KPType, Sum(i.Qty) as SumQty, Sum(i.Amt) as SumAmt "
            vSQL = vSQL & "  FROM ORDERI i Left Join Ocheck c "
            vSQL = vSQL & "    on i.RefCheckNo = c.CheckNo"
            vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(mvOPDate)
            vSQL = vSQL & "   AND c.BillTime <> '' "
            vSQL = vSQL & "   AND ( i.RefKPType is NULL or i.RefKPType <> 'NI' )"
            vSQL = vSQL & "   AND i.ItemType <> 'NI' "
            vSQL = vSQL & "   AND i.Price >= 0 "
            vSQL = vSQL & " GROUP BY i.RefKPType"
            vSQL = vSQL & " Order BY i.RefKPType"
            koRS = goFC.Execute(vSQL, 0)

            mvTitle = bmBase._T("部門別#金額#比率;", "")
            ' Column layout for AddTable, one width per '#'-separated column, matching the three
            ' column titles.
            mvDisplayX1 = "<1100#>900#>700;"

            ' chkNoDeptTotal hides the department table and subtotal from print and AddFGLine, but
            ' the loop still adds every department to fgSlip and to mvValue.
            If chkNoDeptTotal.Checked Then
            Else
                .AddTable(CStr(mvDisplayX1), "", CStr(mvTitle))
                moPrintForm.AddFGLine(mvTitle)
            End If

            mvKPType = ""
            mvDeptName = ""
            mvValue = 0
            mvPrtLine = ""

            ' HS_TXNDetail is read once. When the parameter is missing mvPrtLine stays empty, and
            ' only a value of Y, in either case, turns on the negative-price fold-in below.
            If Not goFC.GetParamValue("HS_TXNDetail", mvPrtLine) Then mvPrtLine = "" Else mvPrtLine = UCase(mvPrtLine)

            mvSumAmt_S = 0
            Do Until koRS.EOF
                mvKPType = koRS!KPtype & ""
                mvSumQty = bmBase.ValFS(koRS!SumQty & "")
                mvSumAmt = bmBase.ValFS(koRS!SumAmt & "")
                If mvKPType = "" Then GoTo L2010
                ' With chkPrintItemCodeType the label is the code plus the department suffix.
                ' Otherwise the KPTYPE description is looked up, falling back to the same
                ' code-plus-suffix text when none is found.
                If chkPrintItemCodeType.Checked Then
                    mvDeptName = (mvKPType & bmBase._T("部門", ""))
                Else
                    If bmADODB.GetCodeDscp("KPTYPE", mvKPType, mvDeptName, "", Nothing) = False Then
                        mvDeptName = (mvKPType & bmBase._T("部門", ""))
                    Else
                        mvDeptName = (mvKPType & "-" & mvDeptName)
                    End If
                End If

                ' Adds this department's free list value to its amount so its share is measured
                ' against an order amount that already includes free items.
                If chkFreeAmt2.Checked Then
                    vSQL = ""
                    vSQL = vSQL & "SELECT Sum(i.Qty * i.Price) as DeptFreeAmt "
                    vSQL = vSQL & "  FROM ORDERI i Left Join Ocheck c "
                    vSQL = vSQL & "    on i.RefCheckNo = c.CheckNo"
                    vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(mvOPDate)
                    vSQL = vSQL & "   AND c.BillTime <> '' "
                    vSQL = vSQL & "   AND i.RefKPType = " & bmBase.QuotStr(mvKPType, False)
                    vSQL = vSQL & "   AND i.ItemType <> 'NI' "
                    vSQL = vSQL & "   AND i.Amt = 0 "
                    vSQL = vSQL & "    AND i.Price > 0 "
                    koRS2 = goFC.Execute(vSQL, 0)
                    If Not koRS2.EOF Then
                        mvDeptFreeAmt = bmBase.ValFS(koRS2!DeptFreeAmt & "")
                        mvSumAmt = mvSumAmt + mvDeptFreeAmt
                    End If
                End If

                If mvOrderAmt <= 0 Then
                    mvValue1 = ""
                Else
                    ' Share of the order amount in percent, kept whole when exact and otherwise
                    ' rounded to one decimal; 3,250 of 10,000 gives 32.5. A zero or negative order
                    ' amount leaves the share blank.
                    mvValue1 = mvSumAmt * 100 / mvOrderAmt
                    If mvValue1 <> Int(mvValue1) Then mvValue1 = Math.Round(mvValue1, 1)
                End If

                ' mvValue sums the department amounts, free amounts included, so the remainder
                ' against mvOrderAmt can be printed as other income.
                mvValue = mvValue + mvSumAmt

                mvPrintX = (mvDeptName) & "#" : mvPrintX = mvPrintX & bmBase.FormatFS(mvSumAmt, gAmtFmt) & "#"
                mvPrintX = mvPrintX & bmBase.FormatFS(mvValue1, gAmtFmt) & "%" & "#"

                If chkNoDeptTotal.Checked Then
                Else
                    .AddTable(CStr(mvDisplayX1), CStr(mvTitle), CStr(mvPrintX), "", "", True)
                    moPrintForm.AddFGLine(mvPrintX)
                End If

                ' The department's negative-price amounts are added to the slip amount only,
                ' not to the printed line. mvSumAmt_S keeps their running sum for use at 433.
                If mvPrtLine = "Y" Then
                    vSQL = "SELECT Sum(Amt) as SumAmt"
                    vSQL = vSQL & " From ORDERI"
                    vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(mvOPDate)
                    vSQL = vSQL & "   AND RefCheckNo <> '' "
                    vSQL = vSQL & "   AND Price < 0 "
                    vSQL = vSQL & "   AND RefKPType = " & bmBase.QuotStr(mvKPType, False)
                    koRS2 = goFC.Execute(vSQL, 0)
                    If Not koRS2.EOF Then
                        ' This runs after mvValue was updated, so the negative-price part changes
                        ' neither the share nor the other-income remainder.
                        mvSumAmt = mvSumAmt + (bmBase.ValFS(koRS2!SumAmt & ""))
                        mvSumAmt_S = mvSumAmt_S + (bmBase.ValFS(koRS2!SumAmt & ""))
                    End If
                End If

                ' Slip rows are tag, name and amount separated by tabs; every fgSlip.AddItem below
                ' uses this layout, and deposit-offset rows add a remark column.
                fgSlip.AddItem("C" & vbTab & mvDeptName & vbTab & CStr(mvSumAmt))

L2010:
                koRS.MoveNext()
            Loop

            '其它收入
            If mvOrderAmt - mvValue > 0.0001 Then

                ' The row appears only when the remainder exceeds 0.0001. Order 10,000 against
                ' departments of 9,430 gives 570, and Int truncates the 5.7 share to 5, printed as
                ' 05%.
                mvPrintX = (bmBase._T("其它", "") & "#")
                mvPrintX = mvPrintX & bmBase.FormatFS(mvOrderAmt - mvValue, gAmtFmt) & "#"

                mvValue1 = Int((mvOrderAmt - mvValue) * 100 / mvOrderAmt)
                mvPrintX = mvPrintX & bmBase.FormatFS(mvValue1, "00") & "%" & "#"

                If chkNoDeptTotal.Checked Then
                Else
                    .AddTable(CStr(mvDisplayX1), CStr(mvTitle), CStr(mvPrintX), "", "", True)
                    moPrintForm.AddFGLine(mvPrintX)
                End If

                fgSlip.AddItem("C" & vbTab & bmBase._T("其它收入", "") & vbTab & mvOrderAmt - mvValue)

            End If

            If chkNoDeptTotal.Checked Then
            Else
                .CurrentY = .CurrentY + 50

                ' The subtotal prints mvOrderAmt rather than mvValue, padded by FixLenRight to
                ' width 7.
                mvPrintX = bmBase._T("　各部門合計:", "") & bmBase.FixLenRight(Format(mvOrderAmt, gAmtFmt), 7)

                .Paragraph = mvPrintX
                moPrintForm.AddFGLine(mvPrintX)
            End If

            muDaySum.OrderAmt = mvOrderAmt
            ' Service is zeroed first so muDaySum.Service stays 0 when no service charge was
            ' collected.
            muDaySum.Service = 0

            '服務費
            If mvChkSumServiceAmt <> Decimal.Zero Then
                mvStr = .FontName
                mvStr = .FontSize
                .CurrentY = .CurrentY + 50

                mvPrintX = bmBase._T("　　　服務費:", "") & bmBase.FixLenRight(Format(mvChkSumServiceAmt, gAmtFmt), 7)

                .Paragraph = mvPrintX
                moPrintForm.AddFGLine(mvPrintX)

                fgSlip.AddItem("C" & vbTab & bmBase._T("服務費", "") & vbTab & CStr(mvChkSumServiceAmt))

                muDaySum.Service = mvChkSumServiceAmt
            End If

            '溢收調整
            If mvDiffOrderAmt <> Decimal.Zero Then
                ' The adjustment from per-check order differences is also written to the log and
                ' added to the slip as a C row.
                mvPrintX = bmBase._T("   調整金額:", "") & bmBase.FixLenRight(Format(mvDiffOrderAmt, gAmtFmt), 7)

                bmBase.WriteLog(mvPrintX)
                .CurrentY = .CurrentY + 50
                .Paragraph = mvPrintX
                moPrintForm.AddFGLine(mvPrintX)

                fgSlip.AddItem("C" & vbTab & bmBase._T("溢收調整", "") & vbTab & CStr(mvDiffOrderAmt))
            End If

            '營收總額
            mvZero = 0 : mvItemTran03 = 0
            ' Gross revenue is order amount plus service plus adjustment, for example 10,000 + 500
            ' + 100 = 10,600. It feeds the net amount and the revenue-based average.
            mvTotalAmt = mvOrderAmt + mvChkSumServiceAmt + mvDiffOrderAmt

            ' mvDisplayX2 is the length of each separator line drawn from CurrentX.
            mvDisplayX2 = 2700

            .DrawLine(.CurrentX, .CurrentY, .CurrentX + mvDisplayX2, .CurrentY)
            .FontBold = True
            .CurrentY = .CurrentY + 100

            mvPrintX = bmBase._T("   營收總額:", "") & bmBase.FixLenRight(Format(mvTotalAmt, gAmtFmt), 7)

            .Paragraph = mvPrintX
            moPrintForm.AddFGLine("")
            moPrintForm.AddFGLine(mvPrintX)
            moPrintForm.AddFGLine("")

            .FontBold = False

            '折價項目
            vSQL = "SELECT TypeNo, ItemName "
            ' Discount items are negative-price lines that belong to a department (non-empty
            ' RefKPType), grouped by TypeNo and item name. Negative-price lines with an empty or
            ' NULL RefKPType appear as deductions further down.
            vSQL = vSQL & "   , Sum(Qty) as SumQty"
            vSQL = vSQL & "   , Sum(Amt) as SumAmt"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(mvOPDate)
            vSQL = vSQL & "   AND RefCheckNo <> '' "
            vSQL = vSQL & "   AND Price < 0 "
            vSQL = vSQL & "   AND RefKPType <> '' "
            vSQL = vSQL & " GROUP BY TypeNo, ItemName"
            vSQL = vSQL & " ORDER BY TypeNo, ItemName"
            koRS = goFC.Execute(vSQL, 0)

            .FontSize = 10 : .FontBold = False
            mvDisplayX1 = "<1250#>650#>800;"

            mvTitle = bmBase._T(" 折價項目#數量#金額;", "")
            If Not koRS.EOF Then
                ' msDRNoDoItemDetail = "Y" hides the title and item rows, but the discount total
                ' below still prints.
                If msDRNoDoItemDetail <> "Y" Then
                    .AddTable(CStr(mvDisplayX1), "", CStr(mvTitle))
                    moPrintForm.AddFGLine(mvTitle)
                End If
            End If

            mvItemSumAmt = 0

            Do Until koRS.EOF

                mvItemName = koRS!ItemName & ""

                mvSumQty = bmBase.ValFS(koRS!SumQty & "")

                mvSumAmt = bmBase.ValFS(koRS!SumAmt & "")

                ' The amounts are negative, so mvItemSumAmt runs below zero; -500 and -300 give
                ' -800.
                mvItemSumAmt = mvItemSumAmt + mvSumAmt
                mvPrintX = "" : mvPrintX = mvPrintX & mvItemName & "#"
                mvPrintX = mvPrintX & mvSumQty & "#"

                mvPrintX = mvPrintX & bmBase.FormatFS(mvSumAmt, gAmtFmt) & "#"
                If msDRNoDoItemDetail <> "Y" Then
                    .AddTable(CStr(mvDisplayX1), CStr(mvTitle), CStr(mvPrintX), "", "", True)
                    moPrintForm.AddFGLine(mvPrintX)
                End If
                koRS.MoveNext()
            Loop

            '折價合計
            .FontSize = 10
            .FontBold = True
            If mvItemSumAmt <> 0 Then
                .CurrentY = .CurrentY + 100
                mvPrintX = bmBase._T("   折價合計:", "") & bmBase.FormatFS(mvItemSumAmt, gAmtFmt)

                .Paragraph = mvPrintX
                moPrintForm.AddFGLine(mvPrintX)
            End If
            moPrintForm.AddFGLine("")

            ' muDaySum.DOAmt stores the discount total as a positive number.
            muDaySum.DOAmt = (mvItemSumAmt * -1)

            ' mvBackItemSumAmt keeps the full discount sum for the net amount, because
            ' mvItemSumAmt is adjusted for the slip next and later reused for deductions, NI
            ' lists, expenses and the shift or POS tables.
            mvBackItemSumAmt = mvItemSumAmt

            ' Removes the part already added to department slip rows so the slip does not count it
            ' twice. Discounts of -800 with -300 already in department rows leave -500, and the
            ' slip shows 500.
            If mvPrtLine = "Y" Then mvItemSumAmt = mvItemSumAmt - mvSumAmt_S

            fgSlip.AddItem("D" & vbTab & bmBase._T("折價合計", "") & vbTab & mvItemSumAmt * -1)

            .FontSize = 10 : .FontBold = False

            '折扣異動
            vSQL = "SELECT Remark, Count(*) as CountRemark, Sum(Discount) as SumDiscount"
            ' Discount reasons come from the check Remark with their check counts, and HAVING
            ' drops reasons whose discounts sum to zero.
            vSQL = vSQL & " From OCHECK"
            vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(mvOPDate)
            vSQL = vSQL & "   AND BillTime <> '' "
            vSQL = vSQL & "   AND Discount <> 0 "
            vSQL = vSQL & " GROUP BY Remark"
            vSQL = vSQL & " Having Sum(Discount) <> 0 "
            vSQL = vSQL & " order By Remark"
            koRS = goFC.Execute(vSQL, 0)

            If Not koRS.EOF Then
                .CurrentY = .CurrentY + 100
                mvDisplayX1 = "<1250#>650#>800;"
                mvTitle = bmBase._T("折扣異動#筆數#金額;", "")
                ' chkNoDiscountDetail hides only the title and rows; the discount total and its
                ' slip row below are produced either way.
                If Not chkNoDiscountDetail.Checked Then
                    .AddTable(CStr(mvDisplayX1), "", CStr(mvTitle))
                    moPrintForm.AddFGLine(mvTitle)
                End If
            End If

            mvDisplayX1 = "<1250#>650#>800;"
            Do Until koRS.EOF

                mvDiscountRemark = koRS!Remark & ""
                If bmBase.ValFS(koRS!SumDiscount & "") = Decimal.Zero Then GoTo L3000

                mvPrintX = ""
                mvPrintX = mvPrintX & koRS!Remark & "#"
                mvPrintX = mvPrintX & koRS!CountRemark & bmBase._T("筆#", "")
                mvPrintX = mvPrintX & koRS!SumDiscount & ";"

                If Not chkNoDiscountDetail.Checked Then
                    .AddTable(CStr(mvDisplayX1), CStr(mvTitle), CStr(mvPrintX), "", "", True)
                    moPrintForm.AddFGLine(mvPrintX)
                End If

L3000:
                koRS.MoveNext()
            Loop

            '折扣合計
            If mvChkSumDiscountAmt > 0 Then .CurrentY = .CurrentY + 100

            .FontSize = 10
            .FontBold = True

            ' The total prints with its sign flipped, while muDaySum.Discount and the slip D row
            ' keep the stored sign.
            mvPrintX = bmBase._T("   折扣合計:", "") & bmBase.FormatFS(mvChkSumDiscountAmt * -1, gAmtFmt)

            .Paragraph = mvPrintX
            moPrintForm.AddFGLine(mvPrintX)

            moPrintForm.AddFGLine("")

            muDaySum.Discount = mvChkSumDiscountAmt

            fgSlip.AddItem("D" & vbTab & bmBase._T("折扣合計", "") & vbTab & CStr(mvChkSumDiscountAmt))

            ' This line matches the free amount added to the order amount when chkFreeAmt2 is on.
            ' It prints negated and goes to the slip as a D row with the unflipped value.
            If chkFreeAmt2.Checked Then

                mvPrintX = bmBase._T("   單品招待: ", "") & bmBase.FormatFS(mvFreeAmtDept * -1, gAmtFmt)

                .Paragraph = mvPrintX
                moPrintForm.AddFGLine(mvPrintX)

                fgSlip.AddItem("D" & vbTab & bmBase._T("單品招待", "") & vbTab & mvFreeAmtDept)

            End If

            ' These sums stay 0 unless chkPayType3NI is on, so the net and reconciliation terms
            ' built from them drop out.
            mvCustAmt1 = 0
            mvNIAmt = 0
            mvSumNIAmt = 0

            If chkPayType3NI.Checked Then

                mvPayAmt3NI = 0
                mvCustAmt1 = 0
                mvNIAmt = 0
                mvSumNIAmt = 0

                vSQL = "SELECT CheckNo, PayAmt3 "
                vSQL = vSQL & " From OCHECK"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(mvOPDate)
                vSQL = vSQL & "   AND BillTime <> '' "
                vSQL = vSQL & "   AND PayAmt3 > 0 "
                koRS = goFC.Execute(vSQL, 0)

                ' For each check with PayAmt3 above zero, adds the full PayAmt3 to mvCustAmt1 and
                ' the check's NI item amount, capped at that PayAmt3, to mvSumNIAmt. PayAmt3 300
                ' with NI items of 500 adds 300 to both; with NI items of 120 it adds 300 and 120.
                Do Until koRS.EOF
                    mvCheckNo = koRS!CheckNo & ""
                    mvPayAmt3NI = bmBase.ValFS(koRS!PayAmt3 & "")

                    vSQL = "Select Sum(Amt) as SumAmt From Orderi"
                    vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(mvOPDate)
                    vSQL = vSQL & "   AND RefCheckNo = " & bmBase.QuotStr(CStr(mvCheckNo), False)
                    vSQL = vSQL & "   AND RefKPType = 'NI' "
                    koRS2 = goFC.Execute(vSQL, 0)
                    ' An aggregate query without GROUP BY returns one row, so the field is read
                    ' without an EOF check.
                    mvNIAmt = bmBase.ValFS(koRS2!SumAmt & "")
                    If mvNIAmt > mvPayAmt3NI Then mvNIAmt = mvPayAmt3NI
                    mvSumNIAmt = mvSumNIAmt + mvNIAmt
                    mvCustAmt1 = mvCustAmt1 + mvPayAmt3NI

                    koRS.MoveNext()
                Loop

            End If

            ' When tax counts as sales it is printed here, added to the slip as a C row and
            ' included in the net. Otherwise the same line and slip row appear after the average
            ' section, and the tax enters only the reconciliation total.
            If msDRTaxIsSales = "Y" Then
                mvPrintX = bmBase._T("   溢收合計: ", "") & bmBase.FormatFS(mvChkSumTaxAmt, gAmtFmt)

                .Paragraph = mvPrintX
                moPrintForm.AddFGLine(mvPrintX)
                fgSlip.AddItem("C" & vbTab & bmBase._T("代小加計", "") & vbTab & CStr(mvChkSumTaxAmt))

            End If

            .DrawLine(.CurrentX, .CurrentY, .CurrentX + mvDisplayX2, .CurrentY)

            ' Checks against 15000 skip the extra spacing once the print position has passed that
            ' point.
            If .CurrentY < 15000 Then .CurrentY = .CurrentY + 200

            .FontBold = True : .FontSize = 10
            moPrintForm.AddFGLine("")

            ' Net revenue starts from gross revenue plus the negative discount-item sum, minus
            ' check discounts: 10,600 - 800 - 200 = 9,600. The free amount, PayAmt3 and tax are
            ' then applied according to their switches.
            mvAmt = mvTotalAmt + mvBackItemSumAmt - mvChkSumDiscountAmt

            If chkFreeAmt2.Checked Then mvAmt = mvAmt - mvFreeAmtDept

            ' With chkPayType3NI the PayAmt3 total is removed and the capped NI part is put back;
            ' PayAmt3 of 300 and NI of 120 lower the net by 180.
            If chkPayType3NI.Checked Then
                mvAmt = mvAmt - mvCustAmt1
                If mvSumNIAmt <> Decimal.Zero Then mvAmt = mvAmt + mvSumNIAmt
            End If

            ' The comparison binds before Not, so this reads as tax non-zero and tax counted as
            ' sales.
            If Not mvChkSumTaxAmt = Decimal.Zero And msDRTaxIsSales = "Y" Then mvAmt = mvAmt + mvChkSumTaxAmt

            mvPrintX = bmBase._T("   營收淨額:", "") & bmBase.FixLenRight(Format(mvAmt, gAmtFmt), 7)

            .Paragraph = mvPrintX
            moPrintForm.AddFGLine(mvPrintX)

            moPrintForm.AddFGLine("")

            ' The net line goes into the send buffer, and muDaySum.SalesNet gets the same value.
            mvAR01SendBuf = mvAR01SendBuf & mvPrintX & vbCrLf

            muDaySum.SalesNet = mvAmt

            ' When the second payment caption equals the charge label, and either some PayAmt2 was
            ' taken or the store ID starts with a fixed two-character prefix, an extra line shows
            ' the net without PayAmt2; a net of 9,600 with 1,000 charged shows 8,600.
            If mvPay2Cap = bmBase._T("簽帳", "") Then
                If mvSumPayAmt2 > 0 Or bmBase.LeftFS(bmBK3.gStoreID, 2) = bmBase._T("老虎", "") Then
                    mvPrintX = bmBase._T("(不含簽帳金額: ", "") & bmBase.FormatFS(mvAmt - mvSumPayAmt2, gAmtFmt) & ")"
                    .FontSize = 10 : .FontBold = False
                    .Paragraph = mvPrintX
                    moPrintForm.AddFGLine(mvPrintX)
                    .FontSize = 10 : .FontBold = True
                End If
            End If

            '單數
            vSQL = "SELECT Count(h.OrderPID) as CountOrder"
            ' Counts order headers with table number 0 or area number 90 and above, with their
            ' check customers and check amounts. The revenue-based average removes them from both
            ' sides of the division.
            vSQL = vSQL & "   ,Sum(o.CustTotal) as SumOrderCust "
            vSQL = vSQL & "   ,Sum(o.CheckAmt) as TakeOutAmt"
            vSQL = vSQL & " From ORDERH h Left Join OCHECK o "
            vSQL = vSQL & "   ON h.CheckNo = o.CheckNo "
            vSQL = vSQL & " WHERE o.OPDate = " & goFC.QuotDate(mvOPDate)
            vSQL = vSQL & "   AND (h.TblNo = 0 or h.AreaNo >= 90) "
            vSQL = vSQL & "   AND o.BillTime <> '' "

            koRS = goFC.Execute(vSQL, 0)

            If Not koRS.EOF Then
                mvSumOrderCnt = bmBase.ValFS(koRS!CountOrder & "")
                mvSumOrderCust = bmBase.ValFS(koRS!SumOrderCust & "")
                mvTakeoutAmt = bmBase.ValFS(koRS!TakeOutAmt & "")
            Else
                mvSumOrderCnt = 0 : mvTakeoutAmt = 0 : mvSumOrderCust = 0
            End If

            mvAvgCustAmt = 0 : mvCheckCount = 0

            If mvChkSumCustTotal > 0 Then

                If .CurrentY < 15000 Then .CurrentY = .CurrentY + 100

                .FontSize = 10
                .FontBold = False
                ' Revenue-based average is gross revenue over all customers when the customer
                ' totals are equal. Otherwise it is gross revenue minus those orders' check
                ' amounts, over the remaining customers: (10,600 - 1,600) / (50 - 5) = 200.
                If chkAvgCustAmtBySales.Checked Then
                    If mvChkSumCustTotal - mvSumOrderCust = 0 Then
                        mvAvgCustAmt = mvTotalAmt / mvChkSumCustTotal
                    Else
                        mvAvgCustAmt = (mvTotalAmt - mvTakeoutAmt) / (mvChkSumCustTotal - mvSumOrderCust)
                    End If

                    If mvAvgCustAmt <> Int(mvAvgCustAmt) Then mvAvgCustAmt = Math.Round(mvAvgCustAmt, 1)

                    mvPrintX = bmBase._T("總客數:", "") & CStr(mvChkSumCustTotal) & bmBase._T("/營收客單價:", "") & bmBase.FormatFS(mvAvgCustAmt, gAmtFmt)
                Else
                    ' Net-based average is the net amount, less service when chkPrintNetSales is
                    ' on, over all customers: (9,600 - 500) / 40 = 227.5, which the #,##0 format
                    ' prints without decimals.
                    mvFreeCustTotal = 0

                    If chkPrintNetSales.Checked Then mvFreeCustTotal = mvChkSumServiceAmt

                    mvAvgCustAmt = (mvAmt - mvFreeCustTotal) / mvChkSumCustTotal
                    If mvAvgCustAmt <> Int(mvAvgCustAmt) Then mvAvgCustAmt = Math.Round(mvAvgCustAmt, 1)

                    mvPrintX = bmBase._T(" 客數:", "") & CStr(mvChkSumCustTotal) & bmBase._T(" * 客單價:", "") & bmBase.FormatFS(mvAvgCustAmt, "#,##0")
                End If

                .Paragraph = mvPrintX
                moPrintForm.AddFGLine(mvPrintX)

                .FontSize = 10
                .FontBold = False

                mvAR01SendBuf = mvAR01SendBuf & mvPrintX & vbCrLf

            Else
                ' With no customer count, the average falls back to net amount per check, counting
                ' settled, non-negative checks not marked X. Only gvCustApp A1 rounds to one
                ' decimal before formatting, and zero checks print an average of 0.
                vSQL = "Select count(*) as CheckCnt from ocheck "
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(mvOPDate)
                vSQL = vSQL & "   AND BillTime <> '' "
                vSQL = vSQL & "   AND CheckAmt >= 0 "
                vSQL = vSQL & "   AND DelMark <> 'X' "
                koRS = goFC.Execute(vSQL, 0)
                If Not koRS.EOF Then
                    mvCheckCount = CInt(bmBase.ValFS(koRS!CheckCnt & ""))
                    If mvCheckCount > 0 Then
                        If bmBK3.gvCustApp = "A1" Then
                            mvAvgCustAmt = Math.Round(mvAmt / mvCheckCount, 1)
                        Else
                            mvAvgCustAmt = mvAmt / mvCheckCount
                        End If
                    Else
                        mvAvgCustAmt = 0
                    End If

                    If .CurrentY < 15000 Then .CurrentY = .CurrentY + 100

                    moPrintForm.AddFGLine("")

                    .FontSize = 10
                    .FontBold = False
                    mvPrintX = bmBase._T("帳單數:", "") & CStr(mvCheckCount) & bmBase._T(" /平均額:", "") & bmBase.FormatFS(mvAvgCustAmt, "#,##0")

                    .Paragraph = mvPrintX
                    moPrintForm.AddFGLine(mvPrintX)

                    .FontSize = 10
                    .FontBold = False

                    mvAR01SendBuf = mvAR01SendBuf & mvPrintX & vbCrLf

                End If
            End If

            '公司招待和公招
            If mvCustAmt1 <> Decimal.Zero Then
                ' The PayAmt3 total prints negated and the capped NI total prints as is, each only
                ' when non-zero.
                mvPrintX = "   " & bmBase._T("公司招待", "") & ": " & bmBase.FormatFS(mvCustAmt1 * -1, gAmtFmt)
                .Paragraph = mvPrintX
                moPrintForm.AddFGLine(mvPrintX)
            End If

            If mvSumNIAmt <> Decimal.Zero Then
                mvPrintX = "   " & bmBase._T("公招(NI)", "") & ": " & bmBase.FormatFS(mvSumNIAmt, gAmtFmt)
                .Paragraph = mvPrintX
                moPrintForm.AddFGLine(mvPrintX)
            End If

            .DrawLine(.CurrentX, .CurrentY, .CurrentX + mvDisplayX2, .CurrentY)

            .Paragraph = ""
            moPrintForm.AddFGLine("")
            ' Tax not counted as sales is printed here instead, and muDaySum.Tax receives the tax
            ' in either mode.
            If Not mvChkSumTaxAmt = Decimal.Zero And Not msDRTaxIsSales = "Y" Then

                If .CurrentY < 15000 Then .CurrentY = .CurrentY + 200

                .FontSize = 10
                .FontBold = True

                mvPrintX = "   " & bmBase._T("溢收合計", "") & ":" & bmBase.FormatFS(mvChkSumTaxAmt, gAmtFmt)

                .Paragraph = mvPrintX

                If .CurrentY < 15000 Then .CurrentY = .CurrentY + 100

                moPrintForm.AddFGLine(mvPrintX)
                moPrintForm.AddFGLine("")
                fgSlip.AddItem("C" & vbTab & bmBase._T("代小加計", "") & vbTab & CStr(mvChkSumTaxAmt))
            End If
            muDaySum.Tax = mvChkSumTaxAmt

            '抵扣
            vSQL = "SELECT TypeNo, ItemName "
            ' Deductions are negative-price lines with no department, leaving out the table-merge
            ' transfer item and expense-prefixed items, which have their own section. Rows with
            ' zero quantity and zero amount are skipped.
            vSQL = vSQL & "   , Sum(Qty) as SumQty"
            vSQL = vSQL & "   , Sum(Amt) as SumAmt"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(mvOPDate)
            vSQL = vSQL & "   AND RefCheckNo <> ''"
            vSQL = vSQL & "   AND Price < 0 "
            vSQL = vSQL & "   AND ItemName <> " & bmBase.QuotStr(bmBase._T("併桌結帳-轉出", ""), False)
            vSQL = vSQL & "   AND (RefKPType is NULL or RefKPType = '' ) "
            vSQL = vSQL & "   AND not (ItemName like " & bmBase.QuotStr(bmBase._T("支出", "") & "%", False) & ")"
            vSQL = vSQL & " GROUP BY TypeNo, ItemName "
            vSQL = vSQL & " ORDER BY TypeNo, ItemName "
            koRS = goFC.Execute(vSQL, 0)

            .FontSize = 10
            .FontBold = False

            mvDisplayX1 = "<1250#>550#>900;"

            mvTitle = bmBase._T(" 扣抵項#數量#金額;", "")

            If Not koRS.EOF Then
                .AddTable(CStr(mvDisplayX1), "", CStr(mvTitle))
                moPrintForm.AddFGLine(mvTitle)
            End If

            mvCrossDayAmt = 0 : mvAmt2 = 0 : mvItemSumAmt = 0
            Do Until koRS.EOF
                mvItemName = koRS!ItemName & ""
                mvSumQty = bmBase.ValFS(koRS!SumQty & "")
                mvSumAmt = bmBase.ValFS(koRS!SumAmt & "")

                If mvSumQty = 0 And mvSumAmt = 0 Then GoTo L5000

                ' Except for gvCustApp YNK, items whose name starts with the fixed three-character
                ' voucher prefix are summed into mvCrossDayAmt with the sign flipped. They are
                ' left out of the list, the slip and the deduction total.
                If bmBK3.gvCustApp = "YNK" Then

                Else
                    If Mid(mvItemName, 1, 3) = "振興券" Then
                        mvCrossDayAmt = mvCrossDayAmt - mvSumAmt
                        GoTo L5000
                    End If
                End If
                ' Deposit-offset items are held in mvAmt2 and listed by the next query with their
                ' ItemType and Remark. Other rows print now and add a D slip row with the amount
                ' negated.
                If bmBase.LeftFS(mvItemName, 4) = bmBase._T("訂金沖抵", "") Then
                    mvAmt2 = mvAmt2 + mvSumAmt
                Else
                    mvItemSumAmt = mvItemSumAmt + mvSumAmt
                    mvPrintX = "" : mvPrintX = mvPrintX & mvItemName & "#"
                    mvPrintX = mvPrintX & mvSumQty & "#"

                    mvPrintX = mvPrintX & bmBase.FormatFS(mvSumAmt, gAmtFmt) & "#"

                    .AddTable(CStr(mvDisplayX1), CStr(mvTitle), CStr(mvPrintX), "", "", True)
                    moPrintForm.AddFGLine(mvPrintX)
                    fgSlip.AddItem("D" & vbTab & mvItemName & vbTab & mvSumAmt * -1)
                End If

L5000:
                koRS.MoveNext()
            Loop

            If mvAmt2 <> 0 Then

                vSQL = "SELECT ItemName, ItemType, Remark "
                vSQL = vSQL & "   , Sum(Qty) as SumQty"
                vSQL = vSQL & "   , Sum(Amt) as SumAmt"
                vSQL = vSQL & " From ORDERI"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(mvOPDate)
                vSQL = vSQL & "   AND RefCheckNo <> ''"
                vSQL = vSQL & "   AND Price < 0 "
                vSQL = vSQL & "   AND (RefKPType is NULL or RefKPType = '' ) "
                vSQL = vSQL & "   AND ItemName like " & bmBase.QuotStr(bmBase._T("訂金沖抵", "") & "%", False)
                vSQL = vSQL & " GROUP BY ItemName, ItemType, Remark "
                vSQL = vSQL & " ORDER BY ItemName, ItemType, Remark "

                koRS = goFC.Execute(vSQL, 0)

                Do Until koRS.EOF
                    mvItemName = koRS!ItemName & ""
                    mvItemType = koRS!ItemType & ""
                    mvRemark = koRS!Remark & ""
                    mvSumQty = bmBase.ValFS(koRS!SumQty & "")
                    mvSumAmt = bmBase.ValFS(koRS!SumAmt & "")

                    ' IA-type rows get *IA appended to the remark, which shows on the printed line
                    ' and in the slip's fourth column.
                    If mvItemType = "IA" Then
                        mvRemark = mvRemark & "*IA"
                    End If

                    ' Deposit offsets also add to mvItemSumAmt, so they count in the deduction
                    ' total.
                    mvItemSumAmt = mvItemSumAmt + mvSumAmt
                    mvPrintX = mvItemName & "-" & mvRemark & "#"
                    mvPrintX = mvPrintX & bmBase.FormatFS(mvSumAmt, gAmtFmt) & "#"

                    .AddTable("<1900#>1000;", CStr(mvTitle), CStr(mvPrintX), "", "", True)
                    moPrintForm.AddFGLine(mvPrintX)

                    fgSlip.AddItem("D" & vbTab & mvItemName & vbTab & mvSumAmt * -1 & vbTab & mvRemark)
                    koRS.MoveNext()
                Loop
            End If

            ' Stored-value deductions are listed per check under the part of the check number from
            ' its eighth character on, followed by the VIP number in parentheses when present.
            If mvChkSumDeductAmt <> Decimal.Zero Then

                mvDisplayX1 = "<1800#>900;"
                vSQL = "SELECT CheckNo, DeductAmt, VipNo "
                vSQL = vSQL & " From OCHECK"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(mvOPDate)
                vSQL = vSQL & "   AND BillTime <> '' "
                vSQL = vSQL & "   AND DeductAmt <> 0 "
                koRS = goFC.Execute(vSQL, 0)
                Do Until koRS.EOF
                    mvItemName = bmBK3.gvDeductAmtCap & Mid(koRS!CheckNo & "", 8)
                    If koRS!VIPNo & "" <> "" Then
                        mvItemName = mvItemName & "(" & koRS!VIPNo & ")"
                    End If

                    mvSumAmt = bmBase.ValFS(koRS!DeductAmt & "") * -1
                    mvPrintX = "" : mvPrintX = mvPrintX & mvItemName & "#"
                    mvPrintX = mvPrintX & bmBase.FormatFS(mvSumAmt, gAmtFmt) & ";"

                    .AddTable(CStr(mvDisplayX1), CStr(mvTitle), CStr(mvPrintX), "", "", True)
                    moPrintForm.AddFGLine(mvPrintX)

                    koRS.MoveNext()
                Loop

                .CurrentY = .CurrentY + 100

                .FontSize = 10
                .FontBold = True

                ' The stored-value total prints negated, while the slip D row keeps the stored
                ' sign.
                mvPrintX = "" & bmBK3.gvDeductAmtCap & ":" & bmBase.FormatFS(mvChkSumDeductAmt * -1, gAmtFmt)

                .Paragraph = mvPrintX
                moPrintForm.AddFGLine(mvPrintX)

                fgSlip.AddItem("D" & vbTab & bmBase._T("儲值抵扣", "") & vbTab & CStr(mvChkSumDeductAmt))

            End If

            .FontSize = 10
            .FontBold = True

            ' The deduction total is item deductions minus stored-value deductions.
            ' mvZero stays 0 throughout this method. Example: -400 - 300 = -700.
            mvDeductTotal = (mvItemSumAmt - mvChkSumDeductAmt - mvZero)

            mvPrintX = bmBase._T("   扣抵合計:", "") & bmBase.FormatFS(mvDeductTotal, gAmtFmt)

            .Paragraph = mvPrintX
            moPrintForm.AddFGLine(mvPrintX)

            moPrintForm.AddFGLine("")

            .Paragraph = ""

            muDaySum.DeductAmt = mvChkSumDeductAmt

            ' Holds the same value as mvDeductTotal, since mvZero is 0.
            muDaySum.PrePayAmt = mvItemSumAmt - mvChkSumDeductAmt
            ' mvPreCollectAmt gathers NI item amounts from whichever of the two listings runs
            ' below.
            mvPreCollectAmt = 0

            ' NIAmt1 to NIAmt3 are filled only by the grouped listing. With chkNILists on they
            ' stay 0 and only NIAmt receives the total.
            muDaySum.NIAmt = 0
            muDaySum.NIAmt1 = 0
            muDaySum.NIAmt2 = 0
            muDaySum.NIAmt3 = 0

            ' chkNILists lists NI lines per shift, check and item. It prints the title even when
            ' there are no rows and adds no fgSlip rows.
            If chkNILists.Checked Then
                vSQL = "SELECT c.ShiftID, c.ShiftName, c.CheckNo, i.ItemName, sum(i.Qty) as sumQty, sum(i.Amt) as sumAmt "
                vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
                vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo  "
                vSQL = vSQL & "  Where i.OPDate = " & goFC.QuotDate(mvOPDate)
                vSQL = vSQL & "   AND i.RefCheckNo <> ''"
                vSQL = vSQL & "   AND ( i.RefKPType = 'NI' or i.ItemType = 'NI' ) "
                vSQL = vSQL & "   AND i.Price >= 0 "
                vSQL = vSQL & "   AND i.ItemName <> " & bmBase.QuotStr(bmBase._T("併桌結帳", ""), False)
                vSQL = vSQL & " GROUP BY c.ShiftID, c.ShiftName, c.CheckNo, i.ItemName "
                vSQL = vSQL & " ORDER BY c.ShiftID, c.ShiftName, c.CheckNo, i.ItemName "
                koRS = goFC.Execute(vSQL, 0)

                .FontSize = 10
                .FontBold = False

                mvDisplayX1 = "<800#<1100#>800;"

                mvTitle = bmBase._T("班別#收支單號#金額;", "")

                .AddTable(CStr(mvDisplayX1), "", CStr(mvTitle))
                moPrintForm.AddFGLine(mvTitle)

                mvItemSumAmt = 0 : mvCountNI = 0
                Do Until koRS.EOF
                    mvCheckNo = koRS!CheckNo & ""
                    mvItemName = koRS!ItemName & ""
                    mvSumQty = bmBase.ValFS(koRS!SumQty & "")
                    mvSumAmt = bmBase.ValFS(koRS!SumAmt & "")
                    mvShiftName = koRS!ShiftName & ""

                    If mvSumQty = 0 And mvSumAmt = 0 Then GoTo L5020

                    vSQL = ""
                    vSQL = vSQL & "SELECT i.ItemName, i.Remark  "
                    vSQL = vSQL & "  FROM ORDERI i "
                    vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(mvOPDate)
                    vSQL = vSQL & "   AND i.RefCheckNo = " & bmBase.QuotStr(CStr(mvCheckNo), False)
                    vSQL = vSQL & "   AND i.ItemName = " & bmBase.QuotStr(CStr(mvItemName), False)
                    koRS2 = goFC.Execute(vSQL, 0)

                    mvStr = ""
                    Do Until koRS2.EOF
                        mvStr = mvStr & koRS2!Remark & "/ "
                        koRS2.MoveNext()
                    Loop
                    mvStr = Trim(mvStr)

                    If bmBase.RightFS(mvStr, 1) = "/" Then
                        mvStr = Mid(mvStr, 1, Len(mvStr) - 1)
                    End If

                    mvPreCollectAmt = mvPreCollectAmt + mvSumAmt
                    ' The check appears as its last four characters in brackets, and amounts above
                    ' 99999 print unformatted.
                    mvItemName = "[" & bmBase.RightFS(mvCheckNo & "", 4) & "]"

                    mvPrintX = "" : mvPrintX = mvPrintX & mvShiftName & "#"
                    mvPrintX = mvPrintX & mvItemName & "#"
                    If bmBase.ValFS(CStr(mvSumAmt)) > 99999 Then
                        mvPrintX = mvPrintX & mvSumAmt & "#"
                    Else
                        mvPrintX = mvPrintX & bmBase.FormatFS(mvSumAmt, gAmtFmt) & "#"
                    End If

                    .AddTable(CStr(mvDisplayX1), CStr(mvTitle), CStr(mvPrintX), "", "", True)
                    moPrintForm.AddFGLine(mvPrintX)

L5020:
                    koRS.MoveNext()
                Loop

            Else

                ' The grouped listing shows NI lines by item name and remark, with the remark in
                ' parentheses when present, and adds each to the slip as a C row.
                vSQL = ""
                vSQL = vSQL & "SELECT i.ItemName, i.Remark, Sum(i.Qty) as SumQty, Sum(i.Amt) as SumAmt "
                vSQL = vSQL & "  FROM ORDERI i "
                vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(mvOPDate)
                vSQL = vSQL & "   AND i.RefCheckNo <> ''"
                vSQL = vSQL & "   AND ( i.RefKPType = 'NI' or i.ItemType = 'NI' ) "
                vSQL = vSQL & "   AND i.Price >= 0 "
                vSQL = vSQL & "   AND i.ItemName <> " & bmBase.QuotStr(bmBase._T("併桌結帳", ""), False)
                vSQL = vSQL & " GROUP BY i.ItemName, i.Remark "
                vSQL = vSQL & " ORDER BY i.ItemName, i.Remark "
                koRS = goFC.Execute(vSQL, 0)

                .FontSize = 10
                .FontBold = False

                mvDisplayX1 = "<1300#>550#>850;"

                mvTitle = bmBase._T("預代收#數量#金 額;", "")

                If Not koRS.EOF Then
                    .AddTable(CStr(mvDisplayX1), "", CStr(mvTitle))
                    moPrintForm.AddFGLine(mvTitle)
                End If

                Do Until koRS.EOF
                    mvItemName = koRS!ItemName & ""
                    mvListRemark = Trim(koRS!Remark & "")
                    mvSumQty = bmBase.ValFS(koRS!SumQty & "")
                    mvSumAmt = bmBase.ValFS(koRS!SumAmt & "")

                    If mvSumQty = 0 And mvSumAmt = 0 Then GoTo L5030

                    mvPreCollectAmt = mvPreCollectAmt + mvSumAmt

                    mvPrintX = ""
                    If mvListRemark <> "" Then
                        mvPrintX = mvPrintX & mvItemName & "(" & mvListRemark & ")" & "#"
                    Else
                        mvPrintX = mvPrintX & mvItemName & "#"
                    End If
                    mvPrintX = mvPrintX & mvSumQty & "#"

                    mvPrintX = mvPrintX & bmBase.FormatFS(mvSumAmt, gAmtFmt) & ";"

                    .AddTable(CStr(mvDisplayX1), CStr(mvTitle), CStr(mvPrintX), "", "", True)

                    moPrintForm.AddFGLine(mvPrintX)

                    fgSlip.AddItem("C" & vbTab & mvItemName & vbTab & mvSumAmt)
                    ' Names starting with these two-character prefixes add to NIAmt2, NIAmt3 and
                    ' NIAmt1 in turn; other names count only toward NIAmt.
                    If bmBase.LeftFS(mvItemName, 2) = bmBase._T("禮券", "") Then muDaySum.NIAmt2 = muDaySum.NIAmt2 + mvSumAmt
                    If bmBase.LeftFS(mvItemName, 2) = bmBase._T("簽帳", "") Then muDaySum.NIAmt3 = muDaySum.NIAmt3 + mvSumAmt
                    If bmBase.LeftFS(mvItemName, 2) = bmBase._T("訂金", "") Then muDaySum.NIAmt1 = muDaySum.NIAmt1 + mvSumAmt

L5030:
                    koRS.MoveNext()
                Loop

            End If

            '預收代收
            If mvPreCollectAmt > 0 Then

                ' The pre-collected total prints and enters the send buffer only when positive,
                ' but muDaySum.NIAmt receives it in every case.
                .FontSize = 10 : .FontBold = True

                .CurrentY = .CurrentY + 100

                mvPrintX = bmBase._T("   預收代收: ", "") & bmBase.FormatFS(mvPreCollectAmt, gAmtFmt)
                ' The total is printed but not passed to AddFGLine. CurrentY then moves back 250
                ' after the blank paragraph, so the next section starts higher.
                .Paragraph = mvPrintX

                .Paragraph = ""
                .CurrentY = .CurrentY - 250
                moPrintForm.AddFGLine("")

                mvAR01SendBuf = mvAR01SendBuf & mvPrintX & vbCrLf
            End If
            muDaySum.NIAmt = mvPreCollectAmt

            '支出
            vSQL = "SELECT c.ShiftID, c.ShiftName, c.CheckNo, i.ItemName, i.Remark , i.Amt"
            ' Expenses are items whose name starts with the expense prefix on checks of the date,
            ' one row each with shift, name plus check number from its eighth character, and
            ' remark.
            vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
            vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
            vSQL = vSQL & "  Where c.OPDate = " & goFC.QuotDate(mvOPDate)
            vSQL = vSQL & "  AND i.ItemName like " & bmBase.QuotStr(bmBase._T("支出", "") & "%", False)
            vSQL = vSQL & "  Order By c.ShiftID, c.CheckNo"
            koRS = goFC.Execute(vSQL, 0)

            mvDisplayX1 = "<700#<1300#>700;"

            mvTitle = bmBase._T("班別#支出#金額;", "")
            If Not koRS.EOF Then
                .FontSize = 9
                .FontBold = False

                .AddTable(CStr(mvDisplayX1), "", CStr(mvTitle))
                moPrintForm.AddFGLine(mvTitle)
            End If

            mvItemSumAmt = 0
            Do Until koRS.EOF
                mvCheckNo = Mid(koRS!CheckNo & "", 8)

                mvItemName = koRS!ItemName & "" & mvCheckNo & " " & koRS!Remark
                mvSumAmt = bmBase.ValFS(koRS!Amt & "")
                mvShiftName = koRS!ShiftName & ""
                mvItemSumAmt = mvItemSumAmt + mvSumAmt
                mvPrintX = "" : mvPrintX = mvPrintX & mvShiftName & "#"
                mvPrintX = mvPrintX & mvItemName & "#"
                mvPrintX = mvPrintX & bmBase.FormatFS(mvSumAmt, gAmtFmt) & "#"

                .AddTable(CStr(mvDisplayX1), CStr(mvTitle), CStr(mvPrintX), "", "", True)
                moPrintForm.AddFGLine(mvPrintX)

                koRS.MoveNext()
            Loop

            ' The copy keeps the expense total for the reconciliation, because the shift and POS
            ' tables reuse mvItemSumAmt.
            mvItemSumAmtCopy = mvItemSumAmt
            .FontSize = 10 : .FontBold = True
            mvPrintX = bmBase._T("   支出合計:", "") & bmBase.FormatFS(mvItemSumAmt, gAmtFmt)

            .CurrentY = .CurrentY + 100

            .Paragraph = mvPrintX
            moPrintForm.AddFGLine(mvPrintX)

            .CurrentY = .CurrentY + 100

            moPrintForm.AddFGLine("")

            fgSlip.AddItem("D" & vbTab & bmBase._T("支出", "") & vbTab & mvItemSumAmt * -1)

            ' CashOut stores the expense total negated, matching the D slip row.
            muDaySum.CashOut = mvItemSumAmt * -1

            If mvItemSumAmt <> 0 Then mvAR01SendBuf = mvAR01SendBuf & mvPrintX & vbCrLf

            ' Reconciliation rebuilds the settled check total as net + expenses + pre-collected +
            ' deduction total, adding tax only when it was kept out of the net: 9,600 - 200 + 300
            ' - 700 = 9,000.
            If msDRTaxIsSales = "Y" Then
                mvTotalSum = mvAmt + mvItemSumAmtCopy + mvPreCollectAmt + mvDeductTotal
            Else
                mvTotalSum = mvAmt + mvChkSumTaxAmt + mvItemSumAmtCopy + mvPreCollectAmt + mvDeductTotal
            End If

            ' Adds back what the net took away for PayAmt3 and the capped NI amounts.
            If chkPayType3NI.Checked Then
                mvTotalSum = mvTotalSum + mvCustAmt1 - mvSumNIAmt
            End If

            muDaySum.CheckAmt = mvSumCheckOrder

            .Paragraph = ""

            .DrawLine(.CurrentX, .CurrentY, .CurrentX + mvDisplayX2, .CurrentY)

            .FontSize = 7 : .Paragraph = ""

            '檢核誤差
            If bmBase.ValFS(CStr(mvTotalSum)) <> bmBase.ValFS(CStr(mvSumCheckOrder)) Then
                ' Both sides pass through CStr and ValFS so the Object total and the Decimal
                ' target compare as numbers. A mismatch is logged, printed small and added to the
                ' slip as a C row; a target of 9,050 against 9,000 gives 50.
                mvPrintX = bmBase._T("(檢核誤差:", "") & mvSumCheckOrder - mvTotalSum & ")"
                bmBase.WriteLog(mvPrintX)
                .Paragraph = mvPrintX
                moPrintForm.AddFGLine(mvPrintX)

                fgSlip.AddItem("C" & vbTab & bmBase._T("檢核誤差", "") & vbTab & mvSumCheckOrder - mvTotalSum)
            End If

            .FontSize = 10 : .FontBold = True

            ' The POS total line prints the rebuilt sum, not the check total, so any error line
            ' above accounts for the gap.
            mvPrintX = bmBase._T("POS結帳總額:", "") & bmBase.FixLenRight(Format(mvTotalSum, gAmtFmt), 7)

            .Paragraph = mvPrintX
            moPrintForm.AddFGLine(mvPrintX)

            moPrintForm.AddFGLine("")

            If bmBK3.gvProdAPP = "Y" Or bmBK3.gvCustApp = "MILK" Then
                Call PrintProdOrder_58mm(mvOPDate)
            End If

            '未結帳
            vSQL = "SELECT * FROM ORDERH"
            ' Lists orders of the date with no check or no BillTime, leaving out table-swap
            ' entries. Voided orders print as voided and others print with their amount, but only
            ' orders with a non-zero amount appear.
            vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(mvOPDate)
            vSQL = vSQL & "   AND (CHECKNO = '' OR BILLTIME = '')"
            vSQL = vSQL & "   AND TblName <> " & bmBase.QuotStr(bmBase._T("換桌", ""), False) & ""

            koRS = goFC.Execute(vSQL, 0)

            If Not koRS.EOF Then
                .FontSize = 7
                .Paragraph = ""
            End If

            Do Until koRS.EOF

                If koRS!Remark = bmBase._T("點單作廢", "") Then
                    mvPrintX = "[" & koRS!OrderPID & bmBase._T("]點單作廢", "")
                Else
                    mvPrintX = "[" & koRS!OrderPID & bmBase._T("]未買單:", "") & koRS!OrderAmt
                End If

                If bmBase.ValFS(koRS!OrderAmt & "") <> Decimal.Zero Then
                    .Paragraph = mvPrintX
                    moPrintForm.AddFGLine(mvPrintX)
                End If

                koRS.MoveNext()
            Loop

            .FontSize = 7

            .Paragraph = ""

            mvShiftAmt1 = 0
            mvShiftAmt2 = 0
            mvShiftAmt3 = 0
            mvSumCustAmt = 0
            mvCustAmt_Pos = 0
            mvSalesNetAmt = 0
            mvSumCustCnt = 0

            ' mvShiftReportByPOSID chooses between a per-POS table and a per-shift table.
            If mvShiftReportByPOSID = "Y" Then
                vSQL = "SELECT POSID, Sum(CheckAmt) as SumAmt  "
                vSQL = vSQL & " FROM OCHECK"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(mvOPDate)
                vSQL = vSQL & "   AND BillTime <> '' "
                vSQL = vSQL & " GROUP BY POSID"
                vSQL = vSQL & " Order By POSID"
                koRS = goFC.Execute(vSQL, 0)

                mvDisplayX1 = "<800#>900#>1100;"
                mvTitle = bmBase._T("POS#客數#營收額;", "")

                .FontSize = 10
                .FontBold = False

                .AddTable(CStr(mvDisplayX1), "", CStr(mvTitle))
                moPrintForm.AddFGLine(mvTitle)

                mvName1 = ""

                mvItemSumAmt = 0
                Do Until koRS.EOF
                    mvPOSID = koRS!POSID & ""

                    If Not bmADODB.GetCodeDscp("POSID", CStr(mvPOSID), mvName1, "", Nothing) Then mvName1 = CStr(mvPOSID)

                    ' The row prints mvSumCustCnt and mvSalesNetAmt as they stand after
                    ' CalcPOSSales; the check sum in mvSumAmt only feeds mvItemSumAmt.
                    Call bmBK3.CalcPOSSales(mvOPDate, mvPOSID, mvChkSumCheckAmt, mvChkSumTaxAmt, mvSumCustAmt, mvShiftAmt1, mvCustAmt_Pos, mvChkSumDeductAmt, mvSalesNetAmt, mvSumCustCnt)

                    mvSumAmt = bmBase.ValFS(koRS!SumAmt & "")
                    mvItemSumAmt = mvItemSumAmt + mvSumAmt

                    mvPrintX = "" : mvPrintX = mvPrintX & mvName1 & "#"
                    mvPrintX = mvPrintX & mvSumCustCnt & "#"
                    mvPrintX = mvPrintX & bmBase.FormatFS(mvSalesNetAmt, gAmtFmt) & ";"

                    .AddTable(CStr(mvDisplayX1), CStr(mvTitle), CStr(mvPrintX), "", "", True)
                    moPrintForm.AddFGLine(mvPrintX)

                    ' When the first payment caption equals the credit card label, a sub-row under
                    ' each POS shows that POS's PayAmt1 total, held in mvPayAmt3.
                    If mvPay1Cap = bmBase._T("信用卡", "") Then

                        vSQL = "SELECT Sum(PayAmt1) as SumAmt  "
                        vSQL = vSQL & " FROM OCHECK "
                        vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(mvOPDate)
                        vSQL = vSQL & "   AND BillTime <> '' "
                        vSQL = vSQL & "   And POSID = " & bmBase.QuotStr(CStr(mvPOSID), False)
                        koRS2 = goFC.Execute(vSQL, 0)

                        mvPayAmt3 = 0
                        If Not koRS2.EOF Then
                            mvPayAmt3 = bmBase.ValFS(koRS2!SumAmt & "")
                        End If
                        mvPrintX = ""
                        mvPrintX = mvPrintX & "" & "#"
                        mvPrintX = mvPrintX & bmBase._T("  信用卡:", "") & bmBase.FormatFS(mvPayAmt3, gAmtFmt) & ";"

                        .AddTable("<800#<2000;", CStr(mvTitle), CStr(mvPrintX), "", "", True)
                        moPrintForm.AddFGLine(mvPrintX)

                    End If
                    koRS.MoveNext()
                Loop
            Else
                ' The per-shift table covers shifts with a non-empty ShiftID. Each row shows the
                ' net, customer count and average as they stand after CalcDailySales, and the
                ' average is rounded to one decimal when not whole.
                vSQL = "SELECT ShiftID, ShiftName, Sum(CheckAmt) as SumAmt  "
                vSQL = vSQL & " FROM OCHECK"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(mvOPDate)
                vSQL = vSQL & "   AND BillTime <> '' "
                vSQL = vSQL & "   AND ShiftID <> '' "
                vSQL = vSQL & " GROUP BY ShiftID, ShiftName "
                vSQL = vSQL & " Order By ShiftID, ShiftName"
                koRS = goFC.Execute(vSQL, 0)

                If Not koRS.EOF Then
                    '班別報表
                    mvDisplayX1 = "<700#>900#^500#>600;"

                    mvTitle = bmBase._T("班別#當班營收#客數#客單;", "")

                    .FontSize = 9
                    .FontBold = False

                    .AddTable(CStr(mvDisplayX1), "", CStr(mvTitle))
                    moPrintForm.AddFGLine(mvTitle)

                    mvItemSumAmt = 0
                    Do Until koRS.EOF
                        mvShiftID = koRS!ShiftID & ""
                        mvShiftName = koRS!ShiftName & ""

                        Call bmBK3.CalcDailySales(mvOPDate, mvShiftID, mvChkSumCheckAmt, mvShiftAmt1, mvShiftAmt2, mvShiftAmt3, mvChkSumDeductAmt, mvSalesNetAmt, mvSumCustCnt, mvAvgCustAmt, "", 0, 0)

                        mvSumAmt = bmBase.ValFS(koRS!SumAmt & "")
                        mvItemSumAmt = mvItemSumAmt + mvSumAmt

                        mvPrintX = ""
                        mvPrintX = mvPrintX & mvShiftName & "#"
                        mvPrintX = mvPrintX & bmBase.FormatFS(mvSalesNetAmt, gAmtFmt) & "#"
                        mvPrintX = mvPrintX & mvSumCustCnt & "#"

                        If mvAvgCustAmt <> Int(mvAvgCustAmt) Then mvAvgCustAmt = Math.Round(mvAvgCustAmt, 1)
                        mvPrintX = mvPrintX & bmBase.FormatFS(mvAvgCustAmt, gAmtFmt) & ";"

                        .AddTable(CStr(mvDisplayX1), CStr(mvTitle), CStr(mvPrintX), "", "", True)
                        moPrintForm.AddFGLine(mvPrintX)

                        koRS.MoveNext()
                    Loop
                End If
            End If
            .FontSize = 10 : .FontBold = False

            '點單數
            If msDRPrintTblType = "Y" Then
                .Paragraph = ""
                moPrintForm.AddFGLine("")

                ' Counts distinct pairs of order number and order time by walking the rows. Items
                ' whose table has no TBLINFO row drop out, because the tbltype comparison against
                ' NULL is not true.
                vSQL = "Select Distinct OrderPID, OrderTime"
                vSQL = vSQL & "  From OrderI i Left Join TBLINFO ti"
                vSQL = vSQL & "    on i.TblName = ti.TblName"
                vSQL = vSQL & "  Where OPDate = " & goFC.QuotDate(mvOPDate)
                vSQL = vSQL & "  AND ti.tbltype <> " & bmBase.QuotStr(bmBase._T("收支", ""), False) & ""

                koRS = goFC.Execute(vSQL, 0)

                mvOrderCnt = 0
                Do Until koRS.EOF
                    mvOrderCnt = mvOrderCnt + 1
                    koRS.MoveNext()
                Loop

                .FontSize = 10

                mvPrintX = bmBase._T(" 點單數: ", "") & mvOrderCnt
                .Paragraph = mvPrintX
                moPrintForm.AddFGLine(mvPrintX)

                .FontSize = 9 : .FontBold = False
            End If

            .Paragraph = ""
            moPrintForm.AddFGLine("")

            '退單
            vSQL = "SELECT " & bmBase.QuotStr(bmBase._T("退單", ""), False) & " as RType, Sum(Qty) as SumQty, Sum(Amt) as SumAmt"
            ' Returns are lines with a positive price and negative quantity, summed over the date.
            vSQL = vSQL & "  From ORDERI"
            vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(mvOPDate)
            vSQL = vSQL & "   AND Price > 0 AND Qty < 0 "
            koRS = goFC.Execute(vSQL, 0)

            If Not koRS.EOF Then
                .FontSize = 10 : .FontBold = True

                mvSumQty = bmBase.ValFS(koRS!SumQty & "") * -1
                ' Both sums are negated for printing, and the amount goes through Int first, so -3
                ' and -450.5 print as 3 and 451. The line appears only when the quantity is
                ' non-zero.
                mvSumAmt = Int(Val(koRS!SumAmt & "")) * -1
                If mvSumQty <> 0 Then
                    mvPrintX = bmBase._T(" 退單量: ", "") & mvSumQty & bmBase._T(" / 金額: ", "") & bmBase.FormatFS(mvSumAmt, gAmtFmt)

                    .Paragraph = mvPrintX
                    moPrintForm.AddFGLine(mvPrintX)
                End If
            End If

            '退單明細
            If chkReturnList.Checked Then

                ' Return detail lists each returned line with its quantity and remark, without
                ' grouping.
                .FontSize = 9 : .FontBold = False

                vSQL = ""
                vSQL = vSQL & " SELECT i.* "
                vSQL = vSQL & " FROM ORDERI i LEFT JOIN OCHECK c "
                vSQL = vSQL & "      ON i.RefCheckno = c.Checkno "
                vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(mvOPDate)
                vSQL = vSQL & "   AND ( i.Price > 0 AND i.Qty < 0 ) "
                koRS = goFC.Execute(vSQL, 0)

                If Not koRS.EOF Then
                    mvDisplayX1 = "<1400#>500#>800;"

                    mvTitle = bmBase._T(" 品 項#數#備 註;", "")

                    .AddTable(CStr(mvDisplayX1), "", CStr(mvTitle))
                    moPrintForm.AddFGLine(mvTitle)
                End If

                Do Until koRS.EOF
                    mvPrintX = ""
                    mvPrintX = mvPrintX & koRS!ItemName & "#"
                    mvPrintX = mvPrintX & koRS!Qty & "#"
                    mvPrintX = mvPrintX & koRS!Remark & ";"

                    .AddTable(CStr(mvDisplayX1), CStr(mvTitle), CStr(mvPrintX), "", "", True)
                    moPrintForm.AddFGLine(mvPrintX)

                    koRS.MoveNext()
                Loop
            End If

            .FontSize = 10 : .FontBold = True

            ' The free item amount prints whenever it is positive, whether or not chkFreeAmt2 is
            ' on.
            If mvFreeAmtDept > 0 Then
                .Paragraph = ""

                mvPrintX = bmBase._T("單品招待金額", "") & ": " & bmBase.FormatFS(mvFreeAmtDept, gAmtFmt)
                .Paragraph = mvPrintX
                moPrintForm.AddFGLine(mvPrintX)
            End If

            .CurrentY = .CurrentY + 50

            If msDRPrintFreeAmtSum = "Y" Then
                '部門別招待
                vSQL = ""
                ' Free amounts by department at list value for zero-Amt, positive-price lines,
                ' with no BillTime filter. A NULL department is shown under the other label.
                vSQL = vSQL & "SELECT i.RefKPType as KPType, Sum(i.Qty) as SumQty, Sum(i.Price *     i.Qty) as SumAmt "
                vSQL = vSQL & " From ( OrderI i inner Join Ocheck c on i.RefCheckNo = c.CheckNo )"
                vSQL = vSQL & "       Left Join MenuItem mi "
                vSQL = vSQL & "   ON i.TypeNo = mi.TypeNo and i.ItemName = mi.ItemName "
                vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(mvOPDate)
                vSQL = vSQL & "   AND ( i.RefKPType is NULL or i.RefKPType <> 'NI' )"
                vSQL = vSQL & "   AND i.Amt = 0 "
                vSQL = vSQL & "    AND i.Price > 0 "
                vSQL = vSQL & " GROUP BY i.RefKPType"
                koRS = goFC.Execute(vSQL, 0)

                .FontSize = 10 : .FontBold = False
                mvDisplayX1 = "<1400#>1200;"

                mvTitle = bmBase._T("部門別招待#金額;", "")

                If Not koRS.EOF Then
                    .AddTable(CStr(mvDisplayX1), "", CStr(mvTitle))
                    moPrintForm.AddFGLine(mvTitle)
                End If

                mvValue = 0
                Do Until koRS.EOF
                    mvKPType = koRS!KPtype & ""
                    mvSumQty = bmBase.ValFS(koRS!SumQty & "")
                    mvSumAmt = bmBase.ValFS(koRS!SumAmt & "")

                    If mvOrderAmt <= 0 Then
                        mvValue1 = ""
                    Else
                        mvValue1 = Int(mvSumAmt * 100 / mvOrderAmt)
                    End If

                    If mvKPType = "" Then
                        mvDeptName = bmBase._T("其他", "")
                    ElseIf chkPrintItemCodeType.Checked Then
                        mvDeptName = (mvKPType & bmBase._T("部門", ""))
                    Else
                        If bmADODB.GetCodeDscp("KPType", mvKPType, mvDeptName, "", Nothing) = False Then
                            mvDeptName = (mvKPType & bmBase._T("部門", ""))
                        Else
                            mvDeptName = (mvKPType & "-" & mvDeptName)
                        End If
                    End If

                    mvValue = mvValue + mvSumAmt

                    mvPrintX = ((mvDeptName) & "#")
                    mvPrintX = mvPrintX & bmBase.FormatFS(mvSumAmt, gAmtFmt) & "#"

                    .AddTable(CStr(mvDisplayX1), CStr(mvTitle), CStr(mvPrintX), "", "", True)
                    moPrintForm.AddFGLine(mvPrintX)

                    koRS.MoveNext()
                Loop
            End If

            '招待明細
            If chkFreeList.Checked Then

                .FontSize = 9 : .FontBold = False
                vSQL = ""
                ' Free items are listed by name and remark with their summed quantity, on checks
                ' not marked X.
                vSQL = vSQL & " SELECT i.itemname, i.remark, sum(Qty) as Qty "
                vSQL = vSQL & " FROM ORDERI i LEFT JOIN OCHECK c "
                vSQL = vSQL & "      ON i.RefCheckno = c.Checkno "
                vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(mvOPDate)
                vSQL = vSQL & "   AND c.delmark <> 'X' "
                vSQL = vSQL & "   AND ( i.Price > 0 AND i.Amt = 0 ) "
                vSQL = vSQL & " Group By  i.ItemName , i.Remark"
                vSQL = vSQL & " Order By i.ItemName , i.Remark"
                koRS = goFC.Execute(vSQL, 0)

                If Not koRS.EOF Then
                    mvDisplayX1 = "<1400#>500#>800;"

                    mvTitle = bmBase._T("招待品項#數#備 註;", "")

                    .AddTable(CStr(mvDisplayX1), "", CStr(mvTitle))
                    moPrintForm.AddFGLine(mvTitle)
                End If

                Do Until koRS.EOF
                    mvPrintX = ""
                    mvPrintX = mvPrintX & koRS!ItemName & "#"
                    mvPrintX = mvPrintX & bmBase.FormatFS(koRS!Qty & "", "##0") & "#"
                    mvPrintX = mvPrintX & koRS!Remark & ";"

                    .AddTable(CStr(mvDisplayX1), CStr(mvTitle), CStr(mvPrintX), "", "", True)
                    moPrintForm.AddFGLine(mvPrintX)

                    koRS.MoveNext()
                Loop

            End If

            '每日售類
            If mvDailyReportItemSum = "Y" Then
                DailyReportItemSum(CStr(mvOPDate), "Y")
            End If

            If msDRInvoiceSum = "Y" Then
                DailyInvoiceSum(CStr(mvOPDate))
            End If

            '發票卡別
            vSQL = "Select CardType, Count(InvNo) as SumQty, sum(InvAmt) as SumAmt "
            ' For the current business date, invoices with no OPDate are counted along with those
            ' dated today; for past dates only a matching OPDate counts.
            vSQL = vSQL & " From INVOICE "
            If mvOPDate = bmBK3.gOPDate Then
                vSQL = vSQL & " Where ( OPDate is NULL "
                vSQL = vSQL & "     OR OPDate  = " & goFC.QuotDate(mvOPDate) & " ) "
            Else
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(mvOPDate)
            End If
            vSQL = vSQL & "   AND DelMark <> 'X' "
            vSQL = vSQL & "   AND CardType <> '' "
            vSQL = vSQL & "   GROUP By CardType  "
            koRS = goFC.Execute(vSQL, 0)

            .FontBold = False
            .FontSize = 10

            mvDisplayX1 = "^1000#>600#>1100;"

            mvTitle = bmBase._T("卡別#筆數#金額;", "")
            If koRS.EOF Then
                mvVersion = ".83"
                If bmBK3.gvInputCardType = "Y" Then
                    .Paragraph = ""
                    moPrintForm.AddFGLine("")
                End If
            Else
                .Paragraph = ""
                moPrintForm.AddFGLine("")

                .AddTable(CStr(mvDisplayX1), "", CStr(mvTitle))
                moPrintForm.AddFGLine(mvTitle)

                Do Until koRS.EOF

                    mvAdjustAmt = 0
                    mvSubSQL = ""

                    mvCardType = koRS!CardType & ""

                    mvSumQty = bmBase.ValFS(koRS!SumQty & "")

                    mvSumAmt = bmBase.ValFS(koRS!SumAmt & "")

                    ' For this card type, selects invoices equal to the bill amount on PayType
                    ' 'X' bills that have a non-zero PayAmt1. Their InvAmt - PayAmt1 is summed
                    ' into mvDOAdjustAmt, and their bill numbers are excluded from the IA
                    ' adjustment below.
                    vSQL = "select i.InvNo, i.InvAmt, i.CheckNo"
                    vSQL = vSQL & " , o.PayType, (i.invamt - o.payamt1) as AdjustAmt "
                    vSQL = vSQL & " from invoice i Left Join OCHECK o"
                    vSQL = vSQL & "   on i.CheckNo = o.CheckNo"
                    vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(mvOPDate)
                    vSQL = vSQL & "   and i.DelMark <> 'X'"
                    vSQL = vSQL & "   and i.CardType = " & bmBase.QuotStr(mvCardType, False)
                    vSQL = vSQL & "   and o.paytype = 'X' "
                    vSQL = vSQL & "   and o.PayAmt1 <> 0 "
                    vSQL = vSQL & "   and i.invamt = o.checkamt "
                    vSQL = vSQL & "   and i.invamt > 0 "
                    koRS2 = goFC.Execute(vSQL, 0)
                    mvDOAdjustAmt = 0

                    Do Until koRS2.EOF
                        mvDOAdjustAmt = mvDOAdjustAmt + bmBase.ValFS(koRS2!AdjustAmt & "")
                        mvSubSQL = mvSubSQL & " and orderi.Refcheckno <> " & bmBase.QuotStr(koRS2!CheckNo & "", False)

                        koRS2.MoveNext()
                    Loop

                    '重複帳單排除
                    vSQL = "select checkno"
                    ' Checks with more than one live invoice on the date are also left out of the
                    ' IA adjustment. This query does not depend on the card type and runs again
                    ' for each one.
                    vSQL = vSQL & " From invoice"
                    vSQL = vSQL & " where opdate = " & goFC.QuotDate(mvOPDate)
                    vSQL = vSQL & " and DelMark <> 'X' "
                    vSQL = vSQL & " Group By CheckNo"
                    vSQL = vSQL & " Having Count(CheckNo) > 1"
                    koRS2 = goFC.Execute(vSQL, 0)

                    Do Until koRS2.EOF
                        mvSubSQL = mvSubSQL & " and orderi.Refcheckno <> " & bmBase.QuotStr(koRS2!CheckNo & "", False)
                        koRS2.MoveNext()
                    Loop

                    mvVersion = ".85"

                    ' The IA adjustment is InvAmt minus PayAmt1 for this card's positive invoices
                    ' whose check holds an IA item. It filters on invoice date and order date
                    ' instead of OPDate.
                    vSQL = "select  sum(i.invamt - o.payamt1) as AdjustAmt "
                    vSQL = vSQL & " from invoice i Left Join OCHECK o"
                    vSQL = vSQL & "   on i.CheckNo = o.CheckNo"
                    vSQL = vSQL & " Where i.INVDate = " & bmBase.QuotDate(mvOPDate)
                    vSQL = vSQL & "   and i.DelMark <> 'X'"
                    vSQL = vSQL & "   and i.CardType = " & bmBase.QuotStr(mvCardType, False)
                    vSQL = vSQL & "   and o.BillTime <> '' "
                    vSQL = vSQL & "   and o.PayAmt1 <> 0 "
                    vSQL = vSQL & "   and i.invamt > 0 "
                    vSQL = vSQL & " and i.checkno in ( "
                    vSQL = vSQL & " select distinct refcheckno from orderi "
                    vSQL = vSQL & "  left join ocheck"
                    vSQL = vSQL & "    on orderi.refcheckno = ocheck.checkno"
                    vSQL = vSQL & " where orderi.orderdate = " & bmBase.QuotDate(mvOPDate)
                    vSQL = vSQL & " and orderi.itemtype = 'IA'"
                    If mvSubSQL <> "" Then
                        vSQL = vSQL & mvSubSQL
                    End If
                    vSQL = vSQL & ")"

                    koRS2 = goFC.Execute(vSQL, 0)

                    mvAdjustAmt = 0
                    If Not koRS2.EOF Then
                        mvAdjustAmt = bmBase.ValFS(koRS2!Adjustamt & "")
                    End If

                    mvPrintX = (mvCardType & "#")
                    mvPrintX = mvPrintX & mvSumQty & "#"

                    ' Printed card amount is the invoice sum minus the PayType X adjustment minus
                    ' the IA adjustment: 20,000 - 300 - 500 = 19,200.
                    mvPrintX = mvPrintX & bmBase.FormatFS(mvSumAmt - mvDOAdjustAmt - mvAdjustAmt, "#,##0") & ";"
                    .AddTable(CStr(mvDisplayX1), CStr(mvTitle), CStr(mvPrintX), "", "", True)
                    moPrintForm.AddFGLine(mvPrintX)
                    koRS.MoveNext()
                Loop

                '無卡別
                mvVersion = ".86"

                ' Invoices with no card type but with the credit card remark or a C/N: prefix form
                ' an N/A row, printed when their count is positive. This sits inside the Else, so
                ' it runs only when at least one card-type row exists.
                vSQL = "Select Count(InvNo) as SumQty, sum(InvAmt) as SumAmt "
                vSQL = vSQL & " From INVOICE "
                If mvOPDate = bmBK3.gOPDate Then
                    vSQL = vSQL & " Where ( OPDate is NULL "
                    vSQL = vSQL & "     OR OPDate  = " & goFC.QuotDate(mvOPDate) & " ) "
                Else
                    vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(mvOPDate)
                End If
                vSQL = vSQL & "   AND DelMark <> 'X' "
                vSQL = vSQL & "   AND CardType = '' "
                vSQL = vSQL & "   AND ( Remark = " & bmBase.QuotStr(bmBase._T("信用卡", ""), False) & " or substring(Remark, 1, 4) = 'C/N:' ) "
                koRS2 = goFC.Execute(vSQL, 0)

                If Not koRS2.EOF Then
                    mvCardType = "N/A"
                    mvSumQty = bmBase.ValFS(koRS2!SumQty & "")
                    mvSumAmt = bmBase.ValFS(koRS2!SumAmt & "")

                    If mvSumQty > 0 Then
                        mvPrintX = (mvCardType & "#")
                        mvPrintX = mvPrintX & mvSumQty & "#"
                        mvPrintX = mvPrintX & bmBase.FormatFS(mvSumAmt, "#,##0") & ";"
                        .AddTable(CStr(mvDisplayX1), CStr(mvTitle), CStr(mvPrintX), "", "", True)
                        moPrintForm.AddFGLine(mvPrintX)
                    End If
                End If
            End If

            ' The cash count prints only for the AP209 executable with msDRPrintCashCount set.
            If UCase(App.EXEName) = "AP209" And msDRPrintCashCount = "Y" Then
                .CurrentY = .CurrentY + 50
                Call PrintCashCount(mvSumCashAmt)
            End If

            '帳單數及總人數
            vSQL = "Select count(*) as CheckCnt from ocheck "
            ' CheckCount uses the same filter as the per-check average: settled, non-negative and
            ' not marked X.
            vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(mvOPDate)
            vSQL = vSQL & "   AND BillTime <> '' "
            vSQL = vSQL & "   AND CheckAmt >= 0 "
            vSQL = vSQL & "   AND DelMark <> 'X' "
            koRS = goFC.Execute(vSQL, 0)
            If koRS.EOF Then
                muDaySum.CheckCount = 0
            Else
                muDaySum.CheckCount = CInt(bmBase.ValFS(koRS!CheckCnt & ""))
            End If

            ' TblCount counts settled order headers that have a check, excluding table names that
            ' start with the income-expense or expense prefixes.
            vSQL = "Select count(*) as TblCnt from orderh h "
            vSQL = vSQL & " Where h.OPDate = " & goFC.QuotDate(mvOPDate)
            vSQL = vSQL & "   AND h.BillTime <> '' "
            vSQL = vSQL & "   AND h.CheckNo <> '' "
            vSQL = vSQL & "   AND not (h.TblName like " & bmBase.QuotStr(bmBase._T("收支", "") & "%", False) & ")"
            vSQL = vSQL & "   AND not (h.TblName like " & bmBase.QuotStr(bmBase._T("支出", "") & "%", False) & ")"
            koRS = goFC.Execute(vSQL, 0)
            If koRS.EOF Then
                muDaySum.TblCount = 0
            Else
                muDaySum.TblCount = CInt(bmBase.ValFS(koRS!TblCnt & ""))
            End If

            muDaySum.POSID = bmBK3.gPOSID : muDaySum.UserID = gUserID

            ' IDMENUTITLE is read through GetSetting from the SYS section ID key.
            mvMenuTitle = GetSetting("SYS", "ID", "IDMENUTITLE", "")
            If mvMenuTitle <> "APClient" Then Exit Sub
        End With

        On Error Resume Next
        Exit Sub
ErrHand:
        ' Logs the method name with the stage suffix, then resumes after the failing statement, so
        ' later sections run with whatever values were set before the error.
        bmBase.ErrorSave("DailySum58mm" & mvVersion, "")
        Resume Next
    End Sub

End Class
