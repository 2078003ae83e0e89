' Builds the end-of-day summary report for one operating date from the OCHECK, ORDERH, ORDERI,
' INVOICE, MENUITEM and TBLINFO tables, and draws it on moPrintForm.vsp while mirroring most lines
' to moPrintForm through AddFGLine. While it prints, it fills the muDaySum day record, appends
' tagged C/D rows to the fgSlip grid and adds key totals to the mvAR01SendBuf text. The stages run
' in a fixed order because later ones reuse earlier results: day totals from OCHECK, then the
' per-department revenue base, discounts, net sales, deductions, collections on behalf (NI),
' expenses, and finally a reconciliation that rebuilds the POS total and compares it with the
' summed check amounts. Form checkboxes and msDR/gvCustApp settings switch many sections on or
' off, and helper routines print the optional blocks.
Partial Public Class fmAP301
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Summarises the day given by pvOPDate, which filters the date-bound queries. pvStoreID is
    ''' only recorded in muDaySum and the send buffer; no query filters on it. Most queries keep
    ''' only rows whose BillTime is not empty, meaning settled checks, and orders without a bill are
    ''' listed separately near the end. The Sub returns nothing. Its results are the printed report,
    ''' the fgSlip rows, muDaySum and mvAR01SendBuf, which callers read afterwards.
    ''' </summary>
    Private Sub DailySummary(ByVal pvOPDate As String, ByVal pvStoreID As String)
        ' Any runtime error jumps to ErrHand, which reports DailySummary plus the current
        ' lvStep marker and resumes at the next statement.
        On Error GoTo ErrHand
        ' lrItem2 holds the lookups made inside a loop over lrItem, so the outer cursor keeps its
        ' position while the inner query runs and MoveNext continues from the right row.
        Dim lrItem2 As FitsRS, lrItem As FitsRS
        Dim lvError As String = ""
        Dim lvRemark As String = ""
        ' lvCheckAmt starts as the day's summed OCHECK.CheckAmt. Later it is handed to the
        ' per-POS, per-shift, per-table and per-time helpers and reset at .87, so after .04 the
        ' day total must be read from lvOrgCheckAmt instead.
        Dim lvCheckAmt As Decimal, lvCustTotal As Decimal
        Dim lvCheckNo As Object
        Dim lvCheckOrderAmt As Decimal, lvDeductAmt As Decimal, lvDiff_OrderAmt As Decimal, lvDiscount As Decimal
        Dim lvFormat As Object, lvFormat1 As Object, lvTempMsg As Object, lvOPDate As Object
        Dim lvPay1Cap As String, lvPay2Cap As String, lvPay3Cap As String, lvPay4Cap As String
        Dim lvOrgCheckAmt As Object
        Dim lvService As Decimal
        Dim lvShiftID As Object, lvShiftName As Object
        Dim lvAmt As Decimal, lvCash As Decimal, lvPayAmt1 As Decimal, lvPayAmt2 As Decimal, lvPayAmt3 As Decimal, lvPayAmt4 As Decimal
        ' Markers are short strings such as ".05" or ".43" that rise through the procedure; to
        ' find the stage behind a logged error, search for its marker in this Sub.
        Dim lvStep As String = ""
        Dim lvTax As Decimal
        ' lvDOAmt is a running sum reused by several unrelated lists: discount items (.26),
        ' deduction items (.43–.45), the NI-by-shift list (.47), expenses (.51) and the POS/shift
        ' totals (.59). Those sections reset it before summing, so any value needed later is
        ' copied out first, into lvNonItemNI, lvSubTotal or lvDOAmt1.
        Dim lvDOAmt As Object, lvTypeNo As Object
        Dim lvRate As Decimal, lvSumCountAmt As Decimal, lvCashValueAmt As Decimal, lvDepAmt As Decimal, lvAvgCheckCustTotal As Decimal
        Dim lvCardType As String
        Dim lvDOAdjustAmt As Object
        Dim lvSumAmt As Decimal
        Dim lvCheckCnt As Integer
        Dim lvCheckDiscPct As Object
        Dim lvDiscPercent As Decimal
        Dim lvCheckCnt2 As Integer
        ' lvCheckAmt6 holds net sales (營收淨額) from .34 onward, and lvAmt6 is the POS total rebuilt
        ' at .55 that is compared with lvOrgCheckAmt.
        Dim lvAmt6 As Object, lvCheckAmt6 As Object, lvBillDiscount As Object, lvHeadPrinted As Object
        Dim lvPrintTXNDetail As String
        Dim lvDelAmt2 As Decimal
        Dim lvMenuTitle As Object, lvItemFreeAmt As Object
        Dim lvType As String
        ' lvTxn_Amt2 collects the negative-price lines that HS_TXNDetail = Y nets into department
        ' slip rows; at .27 it is taken off the 折價合計 slip row so those lines are not counted twice
        ' in fgSlip.
        Dim lvTxn_Amt2 As Decimal
        Dim lvName As String
        Dim lvExclCheckSQL As String
        Dim lvSumCustTotal As Decimal
        Dim lvBillAmt As Object, lvOrderPIDCount As Object
        ' lvCheckAmt4 is the day's total PayAmt3 over the checks that used it, and lvCheckAmt3 is
        ' the NI amount on those checks, each capped at that check's PayAmt3. Both stay 0 unless
        ' chkPayType3NI is ticked.
        Dim lvPayType3NIAmt As Decimal, lvCheckAmt3 As Decimal, lvPayType3Amt As Decimal, lvCheckAmt4 As Decimal
        Dim lvSumOrderAmt As Decimal, lvSumCheckAmt4 As Decimal
        Dim lvRemark2 As Object, lvRptTimeName As Object
        Dim lvSalesAmt As Decimal
        Dim lvTblCustTotal As Object, lvCnt As Object
        Dim lvTakeOutAmt As Decimal, lvTblCount As Decimal, lvLSCustTotal As Decimal
        Dim lvTblType As Object
        Dim lvPrice2AdjustAmt As Decimal, lvPrice2AdjustCnt As Decimal
        Dim lvTimeB As Object, lvTimeE As Object
        ' lvCheckAmt5 is the department revenue base: the summed ORDERI.Amt of settled non-NI
        ' lines with Price >= 0, plus the free-item value when chkFreeAmt2 is ticked. Department
        ' rates, the 其它 remainder, muDaySum.OrderAmt and lvSalesTotal all derive from it.
        Dim lvCheckAmt5 As Decimal
        ' lvDOAmt1 keeps the expense total from .52 for the reconciliation at .55, because the
        ' POS/shift listing reuses lvDOAmt in between. lvSubTotal holds 扣抵合計 for the same
        ' reconciliation.
        Dim lvDOAmt1 As Object, lvSubTotal As Object
        Dim lvNIAmt As Decimal
        Dim lvSalesTotal As Object
        ' lvNonItemNI copies the gross 折價 item total at .27 before lvDOAmt is reused, and the
        ' net-sales formula at .34 adds it.
        Dim lvNonItemNI As Decimal
        Dim lvSlipAmt As Object, lvDeptFreeAmt As Object
        Dim lvExclAmt As Object
        Dim lvShiftCheckAmt As Object
        Dim lvTempCond As String
        Dim lvPayType1Amt As Object
        Dim lvPOS_Print As String
        Dim lvTimeAmt6 As Object, lvCheck7 As Object, lvTimeRate As Object, lvTimeTotal As Object
        Dim lvItemTotal As Decimal, lvCntTotal As Decimal, lvPriceDiff As Decimal, lvSumPriceDiff As Decimal
        Dim lvPercent As String

        lvAmt = 0
        lvStep = ".00"
        lvOPDate = pvOPDate
        ' muDaySum is the day record filled field by field as the stages run. OPDate and StoreID
        ' come straight from the parameters, so they are set even when the day has no data.
        muDaySum.OPDate = lvOPDate : muDaySum.StoreID = pvStoreID
        ' The send buffer is rebuilt from empty on each call. The store, date and upload-time
        ' header lines come first. The net-sales line, the average line, the NI total (when
        ' positive) and the expense total (when nonzero) are appended as they are printed, each
        ' ending in vbCrLf.
        mvAR01SendBuf = ""
        lvTempMsg = _T("  店代號: ", "") & pvStoreID : mvAR01SendBuf = mvAR01SendBuf & lvTempMsg & vbCrLf
        lvTempMsg = _T("營業日期: ", "") & pvOPDate : mvAR01SendBuf = mvAR01SendBuf & lvTempMsg & vbCrLf
        lvTempMsg = _T("上傳時間: ", "") & FormatFS(Now, "YYYY-MM-DD HH:mm") : mvAR01SendBuf = mvAR01SendBuf & lvTempMsg & vbCrLf

        lvStep = ".01"
        lvPay1Cap = "" : lvPay2Cap = "" : lvPay3Cap = "" : lvPay4Cap = ""
        ' The pay-type labels are read later: lvPay2Cap for the 簽帳 line and lvPay1Cap
        ' for the per-POS credit card line.
        getMainPayType(lvPay1Cap, lvPay2Cap, lvPay3Cap, lvPay4Cap)

        vSQL = ""
        vSQL = vSQL & "SELECT "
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
        ' The twelve aggregates of settled checks feed the lv totals read in the Else branch
        ' below. Later sections use these OCHECK sums for service, discount, tax, deductions and
        ' payments, rather than recomputing them from ORDERI.
        vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & "   AND BillTime <> '' "
        lrItem = goFC.Execute(vSQL, 0)
        If lrItem.EOF Then
            ' With no rows nothing is printed, fgSlip is left untouched and muDaySum keeps only
            ' OPDate and StoreID; the message goes to lblMsg instead.
            lvError = _T("沒有當日交易資料", "") : DisplblMsg(lblMsg, lvError, 0) : Exit Sub
        Else
            lvStep = ".02"
            ' Concatenating each field with "" turns a NULL sum into an empty string before ValFS
            ' converts it, so an empty column is still read as text and not as DBNull.
            lvCustTotal = ValFS(lrItem.Item("CheckCustTotal") & "")
            lvCheckOrderAmt = ValFS(lrItem.Item("CheckOrderAmt") & "")
            lvService = ValFS(lrItem.Item("ServiceAmt") & "")
            lvDiscount = ValFS(lrItem.Item("DiscountAmt") & "")
            lvTax = ValFS(lrItem.Item("TaxAmt") & "")
            lvCheckAmt = ValFS(lrItem.Item("CheckAmt") & "")
            lvDeductAmt = ValFS(lrItem.Item("DeductAmt") & "")
            lvCash = ValFS(lrItem.Item("sumCashAmt") & "")
            lvPayAmt1 = ValFS(lrItem.Item("sumPayAmt1") & "")
            lvPayAmt2 = ValFS(lrItem.Item("SumPayAmt2") & "")
            lvPayAmt3 = ValFS(lrItem.Item("SumPayAmt3") & "")
            lvPayAmt4 = ValFS(lrItem.Item("SumPayAmt4") & "")
        End If
        lvStep = ".03"
        muDaySum.CustTotal = lvCustTotal
        ' fgSlip is cut back to its header rows here. Every later AddItem appends a tab-separated
        ' row made of a C or D tag, a label and an amount; the 訂金沖抵 rows also add a remark column.
        fgSlip.Rows = fgSlip.FixedRows
        muDaySum.CheckAmt = lvCheckAmt
        muDaySum.CashAmt = lvCash
        muDaySum.PayAmt1 = lvPayAmt1 : muDaySum.PayAmt2 = lvPayAmt2 : muDaySum.PayAmt3 = lvPayAmt3 : muDaySum.PayAmt4 = lvPayAmt4
        ' PayAmtOther is everything not paid in cash. For example, CheckAmt 12000 with 7000 in
        ' cash stores 5000.
        muDaySum.PayAmtOther = lvCheckAmt - lvCash

        lvStep = ".04"
        ' lvOrgCheckAmt keeps the summed CheckAmt before lvCheckAmt is reused. It is the figure
        ' the rebuilt POS total must match at .56, and the value muDaySum.CheckAmt is set back to
        ' at .55.
        lvOrgCheckAmt = lvCheckAmt
        lvDiff_OrderAmt = 0
        vSQL = ""
        ' For each settled check number, compares the check's OrderAmt with the sum of its ORDERH
        ' order amounts, and HAVING keeps only the checks where the two differ. The join repeats
        ' the OCHECK row once per order, so Avg gives back that check's OrderAmt when the orders
        ' match one check row. Example: a check OrderAmt of 1000 over orders of 600 and 380 gives
        ' a DiffOrderAmt of 20.
        vSQL = vSQL & "select orderh.checkno"
        vSQL = vSQL & "  , Sum(orderh.orderamt) as SumOrderAmt"
        vSQL = vSQL & "  , Avg(ocheck.orderamt) as SumCheckOrder"
        vSQL = vSQL & "  ,  (Avg(ocheck.orderamt) - Sum(orderh.orderamt)) as DiffOrderAmt "
        vSQL = vSQL & "  from orderh left join ocheck"
        vSQL = vSQL & "    on orderh.checkno = ocheck.checkno"
        vSQL = vSQL & "  Where ORDERH.OPDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & "    AND ORDERH.BillTime <> '' "
        vSQL = vSQL & "  group by orderh.checkno"
        vSQL = vSQL & "  having (Avg(ocheck.orderamt) - Sum(orderh.orderamt)) <> 0"

        lrItem = goFC.Execute(vSQL, 0)
        While Not lrItem.EOF
            ' The per-check differences add up with their signs. The total is printed as 調整金額 at
            ' .24, added to lvSalesTotal, and sent to fgSlip as 溢收調整.
            lvDiff_OrderAmt = lvDiff_OrderAmt + ValFS(lrItem.Item("DiffOrderAmt") & "")
            lrItem.MoveNext()
        End While

        lvStep = ".05"
        ' Everything up to End With draws on moPrintForm.vsp. Most printed lines are also passed
        ' to moPrintForm.AddFGLine, so the same text reaches both outputs; a change to one usually
        ' needs the other.
        With moPrintForm.vsp
            .FontSize = 11 : .FontBold = False

            lvCheckAmt5 = 0
            .CurrentY = .CurrentY + 100
            vSQL = ""
            ' The department base takes ORDERI lines on settled checks through RefCheckNo. It
            ' leaves out NI lines, by either RefKPType or ItemType, and negative prices, which are
            ' reported as discounts or deductions instead. The IS NULL tests keep lines whose type
            ' column is NULL, because in SQL a NULL <> 'NI' comparison is not true and would drop
            ' them.
            vSQL = vSQL & "SELECT Sum(i.Amt) as SumAmt "
            vSQL = vSQL & "  FROM ORDERI i Left Join Ocheck c "
            vSQL = vSQL & "    on i.RefCheckNo = c.CheckNo"
            vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND c.BillTime <> '' "
            vSQL = vSQL & "   AND ( i.RefKPType is NULL or i.RefKPType <> 'NI' )"
            vSQL = vSQL & "   AND (i.itemtype is NULL or i.ItemType <> 'NI' ) "
            vSQL = vSQL & "   AND i.Price >= 0 "
            lrItem = goFC.Execute(vSQL, 0)
            If Not lrItem.EOF Then
                lvAmt = ValFS(lrItem.Item("SumAmt") & "")
                lvCheckAmt5 = lvAmt
            End If

            lvStep = ".06"
            vSQL = ""
            ' Free items are lines with Price > 0 but Amt = 0, valued at Qty * Price. For example,
            ' two gifts priced 150 add 300 to lvItemFreeAmt.
            vSQL = vSQL & "SELECT Sum(Qty * Price) as SumAmt "
            vSQL = vSQL & "  FROM ORDERI i Left Join Ocheck c "
            vSQL = vSQL & "    on i.RefCheckNo = c.CheckNo"
            vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND c.BillTime <> '' "
            vSQL = vSQL & "   AND ( i.RefKPType is NULL or i.RefKPType <> 'NI' )"
            vSQL = vSQL & "   AND i.ItemType <> 'NI' "
            vSQL = vSQL & "   AND i.Amt = 0 "
            vSQL = vSQL & "   AND i.Price > 0 "
            lrItem = goFC.Execute(vSQL, 0)
            If Not lrItem.EOF Then
                lvAmt = ValFS(lrItem.Item("SumAmt") & "")
                lvItemFreeAmt = lvAmt
            Else
                lvItemFreeAmt = 0
            End If
            muDaySum.ItemFreeAmt = lvItemFreeAmt
            ' With chkFreeAmt2 ticked, the free value counts in the base and in each department
            ' below. It is then taken back out of net sales at .34 and shown as 單品招待, so gross
            ' figures include gifts and net sales do not.
            If chkFreeAmt2.Checked Then
                lvCheckAmt5 = lvCheckAmt5 + lvItemFreeAmt
            End If

            lvStep = ".07"
            ' Departments are grouped by ItemCode when chkPrintItemCodeType is ticked, otherwise
            ' by RefKPType. The ItemCode variant filters on ORDERI.OPDate and RefCheckNo alone,
            ' while the RefKPType variant goes through the joined check's OPDate and BillTime.
            If chkPrintItemCodeType.Checked = True Then
                vSQL = ""
                vSQL = vSQL & "SELECT i.ItemCode as KPType, Sum(i.Qty) as SumQty, Sum(i.Amt) as SumAmt "
                vSQL = vSQL & "  FROM ORDERI i "
                vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   AND i.RefKPType <> 'NI' "
                vSQL = vSQL & "   AND i.RefCheckNo <> '' "
                vSQL = vSQL & "   AND i.Price >= 0 "
                vSQL = vSQL & " Group By i.ItemCode "
                vSQL = vSQL & " Order By i.ItemCode "
            Else
                vSQL = ""
                vSQL = vSQL & "SELECT i.RefKPType as KPType, Sum(i.Qty) as SumQty, Sum(i.Amt) as SumAmt "
                vSQL = vSQL & "  FROM ORDERI i Left Join Ocheck c "
                vSQL = vSQL & "    on i.RefCheckNo = c.CheckNo"
                vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   AND c.BillTime <> '' "
                vSQL = vSQL & "   AND i.RefCheckNo <> '' "
                vSQL = vSQL & "   AND ( i.RefKPType is NULL or i.RefKPType <> 'NI' )"
                vSQL = vSQL & "   AND i.Price >= 0 "
                vSQL = vSQL & " GROUP BY i.RefKPType"
                vSQL = vSQL & " Order BY i.RefKPType"
            End If
            lrItem = goFC.Execute(vSQL, 0)
            ' gvCustApp only changes the widths of the amount and rate columns in the department
            ' table.
            If gvCustApp = "8X21" Then
                lvFormat = "<1550#>1250#>600;"
            ElseIf gvCustApp = "A1" Then
                lvFormat = "<1550#>900#>800;"
            Else
                lvFormat = "<1550#>1050#>800;"
            End If
            lvFormat1 = _T("部門別#金額#比率;", "")
            lvStep = ".08"
            ' chkNoDeptTotal hides the department header, rows and the 各部門合計 line. lvSlipAmt and
            ' the department fgSlip rows are still built, so the slip does not depend on this
            ' checkbox.
            If chkNoDeptTotal.Checked = True Then

            Else
                moPrintForm.vsp.AddTable(lvFormat, "", lvFormat1)
                moPrintForm.AddFGLine(lvFormat1)
            End If
            lvType = "" : lvName = "" : lvSlipAmt = 0
            lvStep = ".09"
            lvPrintTXNDetail = ""
            ' HS_TXNDetail is read once. A missing parameter counts as empty, and the value is
            ' upper-cased so that y and Y both switch on the netting further down.
            If goFC.GetParamValue("HS_TXNDetail", lvPrintTXNDetail) = False Then lvPrintTXNDetail = "" Else lvPrintTXNDetail = UCase(lvPrintTXNDetail)
            lvTxn_Amt2 = 0
            lvStep = ".10"
            While Not lrItem.EOF
                lvType = lrItem.Item("KPtype") & ""
                lvCnt = ValFS(lrItem.Item("SumQty") & "")
                lvAmt = ValFS(lrItem.Item("SumAmt") & "")
                ' A row with an empty department code prints nothing and adds nothing to
                ' lvSlipAmt, so its amount ends up in the 其它 remainder at .22.
                If lvType = "" Then

                Else
                    If chkPrintItemCodeType.Checked = True Then
                        lvName = lvType & _T("部門", "")
                    Else
                        ' GetCodeDscp looks up the department's description in the KPTYPE code
                        ' list. On failure the label falls back to the code plus 部門; otherwise it
                        ' is the code, a dash and the description.
                        If GetCodeDscp("KPTYPE", lvType, lvName, "", Nothing) = False Then
                            lvName = lvType & _T("部門", "")
                        Else
                            lvName = lvType & "-" & lvName
                        End If
                    End If
                    ' Adds this department's free-item value to its amount, keyed the same way as
                    ' the main query. This keeps the department rows in step with lvCheckAmt5,
                    ' which got the day's free value at .06. The ItemCode variant joins MENUITEM
                    ' so it can exclude NI by the menu's KPType.
                    If chkFreeAmt2.Checked Then
                        If chkPrintItemCodeType.Checked = True Then   '105.08.04
                            vSQL = ""
                            vSQL = vSQL & "SELECT Sum(i.Qty * i.Price) as DeptFreeAmt "
                            vSQL = vSQL & "  FROM ORDERI i Left Join MENUITEM mi "
                            vSQL = vSQL & "    on i.TypeNo = mi.TypeNo and i.ItemName = mi.ItemName"
                            vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
                            vSQL = vSQL & "   AND mi.KPType <> 'NI' "
                            vSQL = vSQL & "   AND i.RefCheckNo <> '' "
                            vSQL = vSQL & "   AND i.Amt = 0 "
                            vSQL = vSQL & "    AND i.Price > 0 "
                            vSQL = vSQL & "   AND i.ItemCode = " & QuotStr(lvType, False)
                        Else    '105.08.04
                            vSQL = ""
                            vSQL = vSQL & "SELECT Sum(i.Qty * i.Price) as DeptFreeAmt "
                            vSQL = vSQL & "  FROM ORDERI i Left Join Ocheck c "
                            vSQL = vSQL & "    on i.RefCheckNo = c.CheckNo"
                            vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(pvOPDate)
                            vSQL = vSQL & "   AND c.BillTime <> '' "
                            vSQL = vSQL & "   AND i.RefKPType = " & QuotStr(lvType, False)
                            vSQL = vSQL & "   AND i.ItemType <> 'NI' "
                            vSQL = vSQL & "   AND i.Amt = 0 "
                            vSQL = vSQL & "    AND i.Price > 0 "
                        End If   '105.08.04
                        lrItem2 = goFC.Execute(vSQL, 0)
                        If Not lrItem2.EOF Then
                            lvDeptFreeAmt = ValFS(lrItem2.Item("DeptFreeAmt") & "")
                            lvAmt = lvAmt + lvDeptFreeAmt
                        End If
                    End If
                    ' A department whose total is zero is skipped entirely: it gets no print
                    ' line, no slip row and nothing added to lvSlipAmt.
                    If lvAmt = 0 Then GoTo L50
                    lvStep = ".20"
                    If lvCheckAmt5 <= 0 Then
                        lvRate = 0
                    Else
                        ' The rate is the department's percent share of lvCheckAmt5, kept whole
                        ' when exact and otherwise rounded to one decimal. Example: 2500 of 10000
                        ' gives 25, and 3333 of 10000 gives 33.33, which becomes 33.3. Decimal
                        ' Math.Round rounds halves to even by default, so 12.25 becomes 12.2. A
                        ' base of zero or less gives 0, which avoids a division by zero.
                        lvRate = (lvAmt * 100) / lvCheckAmt5
                        If lvRate <> Int(lvRate) Then lvRate = Math.Round(lvRate, 1)
                    End If
                    ' lvSlipAmt sums the printed department amounts, and the 其它 line is the
                    ' base minus this sum.
                    lvSlipAmt = lvSlipAmt + lvAmt
                    lvTempMsg = lvName & "#"
                    lvTempMsg = lvTempMsg & FormatFS(lvAmt, gAmtFmt) & "#"
                    lvTempMsg = lvTempMsg & FormatFS(lvRate, gAmtFmt) & "%#"

                    If chkNoDeptTotal.Checked = True Then
                    Else
                        moPrintForm.vsp.AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                        moPrintForm.AddFGLine(lvTempMsg)
                    End If
                    ' With HS_TXNDetail = Y, the department's negative-price lines are netted
                    ' into its slip row only. The printed line and lvSlipAmt were already
                    ' updated with the gross amount, so the rates and the 其它 remainder stay on
                    ' the gross base.
                    If lvPrintTXNDetail = "Y" Then  'printTxn  105.12.02
                        ' Sums only the lines with Price < 0 for this RefKPType. Negative amounts
                        ' lower lvAmt before the slip row is written, and the same sum goes into
                        ' lvTxn_Amt2.
                        vSQL = "SELECT Sum(Amt) as SumAmt"
                        vSQL = vSQL & " From ORDERI"
                        vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(pvOPDate)
                        vSQL = vSQL & "   AND RefCheckNo <> '' "
                        vSQL = vSQL & "   AND Price < 0 "
                        vSQL = vSQL & "   AND RefKPType = " & QuotStr(lvType, False)

                        lrItem2 = goFC.Execute(vSQL, 0)
                        If Not lrItem2.EOF Then
                            lvAmt = lvAmt + ValFS(lrItem2.Item("SumAmt") & "")
                            lvTxn_Amt2 = lvTxn_Amt2 + ValFS(lrItem2.Item("SumAmt") & "")
                        End If
                    End If
                    ' The slip row carries lvAmt after any netting above, while the printed line
                    ' has already shown the gross figure.
                    fgSlip.AddItem("C" & vbTab & lvName & vbTab & lvAmt)
                    lvStep = ".21"
                End If
L50:
                lrItem.MoveNext()

            End While
            lvStep = ".22"
            ' The remainder is printed only when it is above 0.0001, so an exact match or a
            ' negative remainder gives no 其它 line. Int truncates here, unlike the department
            ' rates. Example: a base of 10000 with departments summing to 9500 gives 500 and
            ' Int(500*100/10000) = 5, printed as 05% by the "00" format.
            If lvCheckAmt5 - lvSlipAmt > 0.0001 Then
                lvTempMsg = _T("其它", "") & "#"
                lvTempMsg = lvTempMsg & FormatFS(lvCheckAmt5 - lvSlipAmt, gAmtFmt) & "#"
                lvRate = Int(((lvCheckAmt5 - lvSlipAmt) * 100) / lvCheckAmt5)
                lvTempMsg = lvTempMsg & FormatFS(lvRate, "00") & "%#"

                If chkNoDeptTotal.Checked = True Then

                Else
                    moPrintForm.vsp.AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                    moPrintForm.AddFGLine(lvTempMsg)
                End If
                ' Arithmetic binds tighter than &, so lvCheckAmt5 - lvSlipAmt is computed
                ' before it is joined into the tab-separated row.
                fgSlip.AddItem("C" & vbTab & _T("其它收入", "") & vbTab & lvCheckAmt5 - lvSlipAmt)

            End If

            lvStep = ".23"
            If chkNoDeptTotal.Checked = True Then

            Else
                .CurrentY = .CurrentY + 50
                lvTempMsg = _T("　各部門合計: ", "") & FixLenRight(Format(lvCheckAmt5, gAmtFmt), 10)
                .Paragraph = lvTempMsg
                moPrintForm.AddFGLine(lvTempMsg)
            End If

            ' OrderAmt records the department base, with free items included when chkFreeAmt2 is
            ' ticked.
            muDaySum.OrderAmt = lvCheckAmt5
            muDaySum.Service = 0
            ' Service is reset to 0 first, so a day without a service fee stores 0; the line and
            ' its slip row appear only when the OCHECK service sum is nonzero.
            If lvService <> 0 Then
                .CurrentY = .CurrentY + 50
                lvTempMsg = _T("　　　服務費: ", "") & FixLenRight(Format(lvService, gAmtFmt), 10)
                .Paragraph = lvTempMsg
                moPrintForm.AddFGLine(lvTempMsg)
                fgSlip.AddItem("C" & vbTab & _T("服務費", "") & vbTab & lvService)
                muDaySum.Service = lvService
            End If
            lvStep = ".24"
            ' The adjustment is written to the log as well as printed, and appears only when some
            ' check's OrderAmt differed from its orders.
            If lvDiff_OrderAmt <> 0 Then
                lvTempMsg = _T("      調整金額: ", "") & FixLenRight(Format(lvDiff_OrderAmt, gAmtFmt), 10)
                WriteLog(lvTempMsg)
                .CurrentY = .CurrentY + 50
                .Paragraph = lvTempMsg
                moPrintForm.AddFGLine(lvTempMsg)
                fgSlip.AddItem("C" & vbTab & _T("溢收調整", "") & vbTab & lvDiff_OrderAmt)
            End If

            lvPrice2AdjustAmt = 0
            lvPrice2AdjustCnt = 0
            ' 營收總額 is base plus service plus order adjustment; for example, 10000 + 500 + 20 =
            ' 10520. It feeds net sales at .34 and the sales-based average at .38.
            lvSalesTotal = lvCheckAmt5 + lvService + lvDiff_OrderAmt
            lvStep = ".25"
            .DrawLine(moPrintForm.vsp.CurrentX, moPrintForm.vsp.CurrentY, moPrintForm.vsp.CurrentX + 3200, moPrintForm.vsp.CurrentY)
            .FontBold = True : .CurrentY = .CurrentY + 100
            lvTempMsg = _T("   營收總額: ", "") & FixLenRight(Format(lvSalesTotal, gAmtFmt), 11)
            .Paragraph = lvTempMsg
            moPrintForm.AddFGLine("")
            moPrintForm.AddFGLine(lvTempMsg)
            moPrintForm.AddFGLine("")

            .FontBold = False
            ' Discount items are negative-price ORDERI lines that carry a department code
            ' (RefKPType not empty), grouped by TypeNo and ItemName. The lines without a code are
            ' listed as deductions at .42.
            vSQL = "SELECT TypeNo, ItemName "
            vSQL = vSQL & "   , Sum(Qty) as SumQty"
            vSQL = vSQL & "   , Sum(Amt) as SumAmt"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND RefCheckNo <> '' "
            vSQL = vSQL & "   AND Price < 0 "
            vSQL = vSQL & "   AND RefKPType <> '' "
            vSQL = vSQL & " GROUP BY TypeNo, ItemName"
            vSQL = vSQL & " ORDER BY TypeNo, ItemName"
            lrItem = goFC.Execute(vSQL, 0)

            .FontSize = 10 : .FontBold = False
            lvFormat = "<1350#>550#>1000;" : lvFormat1 = _T(" 折價項目#數量#金 額 ;", "")
            lvStep = ".26"
            If Not lrItem.EOF Then
                ' msDRNoDoItemDetail = Y hides the header and rows, but the loop still sums
                ' lvDOAmt, so the 折價合計 total and the slip row remain.
                If msDRNoDoItemDetail <> "Y" Then   '105.12.29
                    .AddTable(lvFormat, "", lvFormat1)
                    moPrintForm.AddFGLine(lvFormat1)
                End If
            End If

            lvDOAmt = 0
            While Not lrItem.EOF
                lvName = lrItem.Item("ItemName") & ""
                lvCnt = ValFS(lrItem.Item("SumQty") & "")
                lvAmt = ValFS(lrItem.Item("SumAmt") & "")
                lvDOAmt = lvDOAmt + lvAmt
                lvTempMsg = ""
                lvTempMsg = lvTempMsg & lvName & "#"
                lvTempMsg = lvTempMsg & lvCnt & "#"
                lvTempMsg = lvTempMsg & FormatFS(lvAmt, gAmtFmt) & "#"
                If msDRNoDoItemDetail <> "Y" Then   '105.12.29
                    .AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                    moPrintForm.AddFGLine(lvTempMsg)
                End If
                lrItem.MoveNext()
            End While

            lvStep = ".27"
            .FontSize = 11 : .FontBold = True
            If lvDOAmt <> 0 Then
                .CurrentY = .CurrentY + 100
                lvTempMsg = _T("   折價合計: ", "") & FormatFS(lvDOAmt, gAmtFmt)
                .Paragraph = lvTempMsg
                moPrintForm.AddFGLine(lvTempMsg)
            End If
            moPrintForm.AddFGLine("")
            ' DOAmt is stored with its sign flipped, so discount lines summing to -300 record 300.
            muDaySum.DOAmt = lvDOAmt * -1
            lvNonItemNI = lvDOAmt
            ' Only the slip row is reduced by lvTxn_Amt2; muDaySum.DOAmt and lvNonItemNI above
            ' keep the full total. Example: discounts of -300, with -120 already netted into
            ' departments, give -180 here and a slip amount of 180.
            If lvPrintTXNDetail = "Y" Then  'printTxn  105.12.02
                lvDOAmt = lvDOAmt - lvTxn_Amt2
            End If
            fgSlip.AddItem("D" & vbTab & _T("折價合計", "") & vbTab & (lvDOAmt * -1))

            lvStep = ".28"
            .FontSize = 10 : .FontBold = False
            ' Groups the settled checks with a nonzero Discount by their Remark, counting the
            ' checks and summing the discount for each remark.
            vSQL = "SELECT Remark, Count(*) as CountRemark, Sum(Discount) as SumDiscount"
            vSQL = vSQL & " From OCHECK"
            vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND BillTime <> '' "
            vSQL = vSQL & "   AND Discount <> 0 "
            vSQL = vSQL & " GROUP BY Remark"
            vSQL = vSQL & " Having Sum(Discount) <> 0 "
            vSQL = vSQL & " order By Remark"
            lrItem = goFC.Execute(vSQL, 0)
            If Not lrItem.EOF Then
                .CurrentY = .CurrentY + 100
                lvFormat = "<1250#>650#>900;" : lvFormat1 = _T("折扣異動#筆數#金額;", "")
                ' chkNoDiscountDetail hides the breakdown only. The 折扣合計 total at .31 always
                ' prints, using lvDiscount from the first OCHECK query rather than these rows.
                If chkNoDiscountDetail.Checked = False Then
                    .AddTable(lvFormat, "", lvFormat1)
                    moPrintForm.AddFGLine(lvFormat1)
                End If
            End If

            lvStep = ".29"
            lvFormat = "<1250#>650#>900;"
            While Not lrItem.EOF
                lvRemark = lrItem.Item("Remark") & ""
                If ValFS(lrItem.Item("SumDiscount") & "") = 0 Then
                Else
                    lvTempMsg = ""
                    lvTempMsg = lvTempMsg & lrItem.Item("Remark") & "#"
                    lvTempMsg = lvTempMsg & lrItem.Item("CountRemark") & _T("筆#", "")
                    lvTempMsg = lvTempMsg & lrItem.Item("SumDiscount") & ";"
                    If chkNoDiscountDetail.Checked = False Then
                        .AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                        moPrintForm.AddFGLine(lvTempMsg)
                    End If
                    lvStep = ".30"
                End If
                lrItem.MoveNext()
            End While

            lvStep = ".31"
            If lvDiscount > 0 Then .CurrentY = .CurrentY + 100
            .FontSize = 11 : .FontBold = True
            ' The total is printed negated, while muDaySum.Discount and the slip row keep the
            ' positive OCHECK sum.
            lvTempMsg = _T("   折扣合計: ", "") & FormatFS(lvDiscount * -1, gAmtFmt)
            .Paragraph = lvTempMsg
            moPrintForm.AddFGLine(lvTempMsg)
            moPrintForm.AddFGLine("")
            muDaySum.Discount = lvDiscount
            fgSlip.AddItem("D" & vbTab & _T("折扣合計", "") & vbTab & lvDiscount)

            lvStep = ".32"
            If chkFreeAmt2.Checked Then
                lvTempMsg = _T("   單品招待: ", "") & FormatFS(lvItemFreeAmt * -1, gAmtFmt)
                .Paragraph = lvTempMsg
                moPrintForm.AddFGLine(lvTempMsg)
                fgSlip.AddItem("D" & vbTab & _T("單品招待", "") & vbTab & lvItemFreeAmt)
            End If

            lvPayType3Amt = 0 : lvCheckAmt4 = 0 : lvPayType3NIAmt = 0 : lvCheckAmt3 = 0

            ' For each settled check paid partly with PayAmt3, sums that check's NI lines and caps
            ' the sum at the check's PayAmt3. Example: with PayAmt3 of 500, NI lines of 800 count
            ' as 500 and NI lines of 200 count as 200.
            If chkPayType3NI.Checked Then
                lvPayType3Amt = 0
                lvCheckAmt4 = 0
                lvPayType3NIAmt = 0
                lvCheckAmt3 = 0
                vSQL = "SELECT CheckNo, PayAmt3 "
                vSQL = vSQL & " From OCHECK"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   AND BillTime <> '' "
                vSQL = vSQL & "   AND PayAmt3 > 0 "
                lrItem = goFC.Execute(vSQL, 0)
                While Not lrItem.EOF
                    lvCheckNo = lrItem.Item("CheckNo") & ""
                    lvPayType3Amt = ValFS(lrItem.Item("PayAmt3") & "")
                    vSQL = "Select Sum(Amt) as SumAmt From Orderi"
                    vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(pvOPDate)
                    vSQL = vSQL & "   AND RefCheckNo = " & QuotStr(lvCheckNo, False)
                    vSQL = vSQL & "   AND RefKPType = 'NI' "
                    lrItem2 = goFC.Execute(vSQL, 0)
                    lvPayType3NIAmt = ValFS(lrItem2.Item("SumAmt") & "")

                    If lvPayType3NIAmt > lvPayType3Amt Then
                        lvPayType3NIAmt = lvPayType3Amt
                    End If
                    lvCheckAmt3 = lvCheckAmt3 + lvPayType3NIAmt
                    lvCheckAmt4 = lvCheckAmt4 + lvPayType3Amt
                    lrItem.MoveNext()
                End While
            End If
            lvStep = ".33"
            ' With msDRTaxIsSales = Y the tax total is shown here and included in net sales at
            ' .34. Otherwise it is printed after the averages at .41 and added only to the POS
            ' total at .55, so either way tax enters lvAmt6 once.
            If msDRTaxIsSales = "Y" Then
                lvTempMsg = _T("   溢收合計: ", "") & FormatFS(lvTax, gAmtFmt)
                .Paragraph = lvTempMsg
                moPrintForm.AddFGLine(lvTempMsg)
                fgSlip.AddItem("C" & vbTab & _T("代小加計", "") & vbTab & lvTax)
            End If
            .DrawLine(moPrintForm.vsp.CurrentX, moPrintForm.vsp.CurrentY, moPrintForm.vsp.CurrentX + 3200, moPrintForm.vsp.CurrentY)
            If moPrintForm.vsp.CurrentY < 15000 Then
                .CurrentY = moPrintForm.vsp.CurrentY + 200
            End If
            .FontBold = True
            .FontSize = 11
            moPrintForm.AddFGLine("")

            ' Net sales is gross plus discount items minus check discounts. Free items are then
            ' subtracted under chkFreeAmt2, and under chkPayType3NI the PayAmt3 total is
            ' subtracted and the capped NI added back; tax is added for msDRTaxIsSales = Y.
            ' Example: 10520 + (-300) - 200 = 10020, then 9870 after 150 in free items, then 9370
            ' with PayAmt3 of 800 and capped NI of 300.
            lvCheckAmt6 = (lvSalesTotal + lvNonItemNI) - lvDiscount
            lvStep = ".34"
            If chkFreeAmt2.Checked Then
                lvCheckAmt6 = lvCheckAmt6 - lvItemFreeAmt
            End If
            If chkPayType3NI.Checked Then
                lvCheckAmt6 = lvCheckAmt6 - lvCheckAmt4
                If lvCheckAmt3 <> 0 Then
                    lvCheckAmt6 = lvCheckAmt6 + lvCheckAmt3
                End If
            End If
            If lvTax <> 0 And msDRTaxIsSales = "Y" Then
                lvCheckAmt6 = lvCheckAmt6 + lvTax
            End If

            lvStep = ".36"
            lvTempMsg = _T("   營收淨額: ", "") & FixLenRight(Format(lvCheckAmt6, gAmtFmt), 11)
            .Paragraph = lvTempMsg
            moPrintForm.AddFGLine(lvTempMsg)
            moPrintForm.AddFGLine("")
            mvAR01SendBuf = mvAR01SendBuf & lvTempMsg & vbCrLf
            muDaySum.SalesNet = lvCheckAmt6

            ' The extra line shows net sales without PayAmt2 when that pay type's label is 簽帳, and
            ' either it was used that day or the store ID starts with the literal tested here.
            ' Example: net 9370 with PayAmt2 of 1200 prints 8170.
            If lvPay2Cap = _T("簽帳", "") Then
                If lvPayAmt2 > 0 Or LeftFS(gStoreID, 2) = _T("老虎", "") Then
                    lvTempMsg = _T("(不含簽帳金額: ", "") & FormatFS(lvCheckAmt6 - lvPayAmt2, gAmtFmt) & ")"
                    .FontSize = 10 : .FontBold = False
                    .Paragraph = lvTempMsg
                    moPrintForm.AddFGLine(lvTempMsg)
                    .FontSize = 11 : .FontBold = True
                End If
            End If

            lvStep = ".37"
            ' Takeout covers orders with TblNo 0 or AreaNo >= 90 on settled checks. The query
            ' counts the orders and sums their checks' customers and amounts through the join, so
            ' a check joined by several such orders is summed once per order.
            vSQL = "SELECT Count(h.OrderPID) as CountOrder"
            vSQL = vSQL & "   ,Sum(o.CustTotal) as SumOrderCust "
            vSQL = vSQL & "   ,Sum(o.CheckAmt) as TakeOutAmt"
            vSQL = vSQL & " From ORDERH h Left Join OCHECK o "
            vSQL = vSQL & "   ON h.CheckNo = o.CheckNo "
            vSQL = vSQL & " WHERE o.OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND (h.TblNo = 0 or h.AreaNo >= 90) "
            vSQL = vSQL & "   AND o.BillTime <> '' "
            lrItem = goFC.Execute(vSQL, 0)
            If Not lrItem.EOF Then
                lvTblCount = ValFS(lrItem.Item("CountOrder") & "")
                lvLSCustTotal = ValFS(lrItem.Item("SumOrderCust") & "")
                lvTakeOutAmt = ValFS(lrItem.Item("TakeOutAmt") & "")
            Else
                lvTblCount = 0 : lvTakeOutAmt = 0 : lvLSCustTotal = 0
            End If

            lvStep = ".38"
            lvAvgCheckCustTotal = 0
            lvCheckCnt = 0

            ' When customers were counted, the average is either sales per dine-in customer
            ' (chkAvgCustAmtBySales) or net sales per customer. Without customer counts it falls
            ' back to net sales per check in the Else branch.
            If lvCustTotal > 0 Then
                If .CurrentY < 15000 Then
                    .CurrentY = moPrintForm.vsp.CurrentY + 100
                End If
                .FontSize = 10
                .FontBold = False
                If chkAvgCustAmtBySales.Checked Then
                    ' Takeout sales and customers are removed from both sides. If takeout accounts
                    ' for every customer the denominator would be 0, so the whole total over all
                    ' customers is used instead. Example: (10520 - 1500) / (30 - 5) = 360.8.
                    If lvCustTotal - lvLSCustTotal = 0 Then
                        lvAvgCheckCustTotal = lvSalesTotal / lvCustTotal
                    Else
                        lvAvgCheckCustTotal = (lvSalesTotal - lvTakeOutAmt) / (lvCustTotal - lvLSCustTotal)
                    End If

                    If lvAvgCheckCustTotal <> Int(lvAvgCheckCustTotal) Then lvAvgCheckCustTotal = Math.Round(lvAvgCheckCustTotal, 1)
                    lvTempMsg = _T("總客數:", "") & lvCustTotal & _T("/營收客單價:", "") & FormatFS(lvAvgCheckCustTotal, gAmtFmt)
                Else
                    lvExclAmt = 0
                    If chkPrintNetSales.Checked Then lvExclAmt = lvService
                    ' chkPrintNetSales takes the service fee out before dividing. Example: (9370 -
                    ' 500) / 30 = 295.666…, which rounds to 295.7 and is passed to the #,##0
                    ' format.
                    lvAvgCheckCustTotal = (lvCheckAmt6 - lvExclAmt) / lvCustTotal
                    If lvAvgCheckCustTotal <> Int(lvAvgCheckCustTotal) Then lvAvgCheckCustTotal = Math.Round(lvAvgCheckCustTotal, 1)
                    lvTempMsg = _T(" 客數:", "") & lvCustTotal & _T(" * 客單價:", "") & FormatFS(lvAvgCheckCustTotal, "#,##0")
                End If
                .Paragraph = lvTempMsg
                moPrintForm.AddFGLine(lvTempMsg)
                .FontSize = 10 : .FontBold = False
                mvAR01SendBuf = mvAR01SendBuf & lvTempMsg & vbCrLf
            Else
                ' The fallback counts the settled checks that are not voided and have CheckAmt >=
                ' 0. A1 rounds the average to one decimal and prints it with gAmtFmt, while other
                ' setups print it with #,##0; with no such checks the average is 0.
                vSQL = "Select count(*) as CheckCnt from ocheck "
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   AND BillTime <> '' "
                vSQL = vSQL & "   AND CheckAmt >= 0 "
                vSQL = vSQL & "   AND DelMark <> 'X' "
                lrItem = goFC.Execute(vSQL, 0)
                If Not lrItem.EOF Then
                    lvCheckCnt = ValFS(lrItem.Item("CheckCnt") & "")
                    If lvCheckCnt > 0 Then
                        If gvCustApp = "A1" Then
                            lvAvgCheckCustTotal = Math.Round(lvCheckAmt6 / lvCheckCnt, 1)
                        Else
                            lvAvgCheckCustTotal = lvCheckAmt6 / lvCheckCnt
                        End If
                    Else
                        lvAvgCheckCustTotal = 0
                    End If
                    If .CurrentY < 15000 Then
                        .CurrentY = moPrintForm.vsp.CurrentY + 100
                    End If
                    moPrintForm.AddFGLine("")
                    .FontSize = 10
                    .FontBold = False
                    If gvCustApp = "A1" Then
                        lvTempMsg = _T("帳單數:", "") & lvCheckCnt & _T(" /平均金額:", "") & FormatFS(lvAvgCheckCustTotal, gAmtFmt)
                    Else
                        lvTempMsg = _T("帳單數:", "") & lvCheckCnt & _T(" /平均金額:", "") & FormatFS(lvAvgCheckCustTotal, "#,##0")
                    End If
                    .Paragraph = lvTempMsg
                    moPrintForm.AddFGLine(lvTempMsg)
                    .FontSize = 10 : .FontBold = False
                    mvAR01SendBuf = mvAR01SendBuf & lvTempMsg & vbCrLf
                End If
            End If

            lvStep = ".40"
            If chkPrintTORate.Checked Then
                Call PrintTORate(lvOPDate)
            End If

            ' lvCheckAmt4 and lvCheckAmt3 are 0 unless chkPayType3NI was ticked, so these two
            ' lines appear only in that mode.
            If lvCheckAmt4 <> 0 Then
                lvTempMsg = "   " & _T("公司招待", "") & ": " & FormatFS(lvCheckAmt4 * (-1), gAmtFmt)
                .Paragraph = lvTempMsg
                moPrintForm.AddFGLine(lvTempMsg)
            End If

            If lvCheckAmt3 <> 0 Then
                lvTempMsg = "   " & _T("公招(NI)", "") & ": " & FormatFS(lvCheckAmt3, gAmtFmt)
                .Paragraph = lvTempMsg
                moPrintForm.AddFGLine(lvTempMsg)
            End If

            .DrawLine(moPrintForm.vsp.CurrentX, moPrintForm.vsp.CurrentY, moPrintForm.vsp.CurrentX + 3200, moPrintForm.vsp.CurrentY)
            .Paragraph = ""
            moPrintForm.AddFGLine("")

            lvStep = ".41"
            ' This is the tax line for setups where tax is not sales; muDaySum.Tax below is set in
            ' both modes.
            If lvTax <> 0 And msDRTaxIsSales <> "Y" Then
                If moPrintForm.vsp.CurrentY < 15000 Then
                    .CurrentY = moPrintForm.vsp.CurrentY + 200
                End If
                .FontSize = 11
                .FontBold = True
                lvTempMsg = "   " & _T("溢收合計", "") & ": " & FormatFS(lvTax, gAmtFmt)
                .Paragraph = lvTempMsg
                If moPrintForm.vsp.CurrentY < 15000 Then
                    .CurrentY = moPrintForm.vsp.CurrentY + 100
                End If
                moPrintForm.AddFGLine(lvTempMsg) : moPrintForm.AddFGLine("")
                fgSlip.AddItem("C" & vbTab & _T("代小加計", "") & vbTab & lvTax)
            End If
            muDaySum.Tax = lvTax

            lvStep = ".42"
            ' Deduction items are negative-price lines with no department code. The 併桌結帳-轉出
            ' transfer line is left out, and so is any name starting with 支出, since those are
            ' listed as expenses at .51.
            vSQL = "SELECT TypeNo, ItemName "
            vSQL = vSQL & "   , Sum(Qty) as SumQty"
            vSQL = vSQL & "   , Sum(Amt) as SumAmt"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND RefCheckNo <> ''"
            vSQL = vSQL & "   AND ItemName <> " & QuotStr(_T("併桌結帳-轉出", ""), False)
            vSQL = vSQL & "   AND Price < 0 "
            vSQL = vSQL & "   AND (RefKPType is NULL or RefKPType = '' ) "
            vSQL = vSQL & "   AND not (ItemName like " & QuotStr(_T("支出", "") & "%", False) & ")"
            vSQL = vSQL & " GROUP BY TypeNo, ItemName "
            vSQL = vSQL & " ORDER BY TypeNo, ItemName "
            lrItem = goFC.Execute(vSQL, 0)

            .FontSize = 10 : .FontBold = False
            lvFormat = "<1350#>550#>1000;" : lvFormat1 = _T(" 扣抵項目#數量#金 額 ;", "")
            If Not lrItem.EOF Then
                .AddTable(lvFormat, "", lvFormat1)
                moPrintForm.AddFGLine(lvFormat1)
            End If

            lvStep = ".43"   '105.09.08
            lvDepAmt = 0 : lvCashValueAmt = 0
            lvDOAmt = 0
            While Not lrItem.EOF
                lvName = lrItem.Item("ItemName") & ""
                lvCnt = ValFS(lrItem.Item("SumQty") & "")
                lvAmt = ValFS(lrItem.Item("SumAmt") & "")
                ' Rows with zero quantity and amount are skipped. Outside YNK, names starting with
                ' 振興券 are summed with their sign flipped into lvDepAmt and kept out of this table,
                ' lvDOAmt and fgSlip.
                If lvCnt = 0 And lvAmt = 0 Then GoTo L60
                If gvCustApp = "YNK" Then GoTo L61
                If Mid(lvName, 1, 3) = "振興券" Then
                    lvDepAmt = lvDepAmt - lvAmt
                    GoTo L60
                End If
L61:
                ' Lines starting with 訂金沖抵 are only totalled here; .44 lists them with their
                ' remarks and adds them to lvDOAmt.
                If LeftFS(lvName, 4) = _T("訂金沖抵", "") Then
                    lvCashValueAmt = lvCashValueAmt + lvAmt
                Else
                    lvDOAmt = lvDOAmt + lvAmt
                    lvTempMsg = ""
                    lvTempMsg = lvTempMsg & lvName & "#"
                    lvTempMsg = lvTempMsg & lvCnt & "#"
                    lvTempMsg = lvTempMsg & FormatFS(lvAmt, gAmtFmt) & "#"
                    moPrintForm.vsp.AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                    moPrintForm.AddFGLine(lvTempMsg)
                    ' Each deduction slip row carries the amount negated, for example -200 stored
                    ' as 200.
                    fgSlip.AddItem("D" & vbTab & lvName & vbTab & lvAmt * -1)
                End If
L60:
                lrItem.MoveNext()
            End While
            lvStep = ".44"
            If lvCashValueAmt <> 0 Then
                ' The 訂金沖抵 detail uses the .42 filters plus the name prefix, so these rows add up
                ' to lvCashValueAmt. It groups by ItemName, ItemType and Remark, and IA lines get
                ' *IA appended to their remark.
                vSQL = "SELECT ItemName, ItemType, Remark "
                vSQL = vSQL & "   , Sum(Qty) as SumQty"
                vSQL = vSQL & "   , Sum(Amt) as SumAmt"
                vSQL = vSQL & " From ORDERI"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   AND RefCheckNo <> ''"
                vSQL = vSQL & "   AND Price < 0 "
                vSQL = vSQL & "   AND (RefKPType is NULL or RefKPType = '' ) "
                vSQL = vSQL & "   AND ItemName like " & QuotStr(_T("訂金沖抵", "") & "%", False)
                vSQL = vSQL & " GROUP BY ItemName, ItemType, Remark "
                vSQL = vSQL & " ORDER BY ItemName, ItemType, Remark "
                lrItem = goFC.Execute(vSQL, 0)

                Dim lvItemTypeCap As String

                While Not lrItem.EOF
                    lvName = lrItem.Item("ItemName") & ""
                    lvItemTypeCap = lrItem.Item("ItemType") & ""
                    lvRemark = lrItem.Item("Remark") & ""
                    lvCnt = ValFS(lrItem.Item("SumQty") & "")
                    lvAmt = ValFS(lrItem.Item("SumAmt") & "")
                    If lvItemTypeCap = "IA" Then
                        lvRemark = lvRemark & "*IA"
                    End If
                    lvDOAmt = lvDOAmt + lvAmt
                    lvTempMsg = lvName & "-" & lvRemark & "#"
                    lvTempMsg = lvTempMsg & FormatFS(lvAmt, gAmtFmt) & "#"
                    moPrintForm.vsp.AddTable("<1900#>1000;", lvFormat1, lvTempMsg, "", "", True)
                    moPrintForm.AddFGLine(lvTempMsg)
                    fgSlip.AddItem("D" & vbTab & lvName & vbTab & lvAmt * -1 & vbTab & lvRemark)

                    lrItem.MoveNext()
                End While
                lvStep = ".45"
            End If

            ' Lists each settled check with a stored-value deduction. The label is gvDeductAmtCap
            ' plus the check number from its 8th character on, with the VIP number in brackets
            ' when present, and the amount is shown negated.
            If lvDeductAmt <> 0 Then
                lvFormat = "<1900#>1000;"
                vSQL = "SELECT CheckNo, DeductAmt, VipNo "
                vSQL = vSQL & " From OCHECK"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   AND BillTime <> '' "
                vSQL = vSQL & "   AND DeductAmt <> 0 "
                lrItem = goFC.Execute(vSQL, 0)

                While Not lrItem.EOF
                    lvName = gvDeductAmtCap & Mid(lrItem.Item("CheckNo") & "", 8)
                    If lrItem.Item("VIPNo") & "" <> "" Then lvName = lvName & "(" & lrItem.Item("VIPNo") & ")"
                    lvAmt = ValFS(lrItem.Item("DeductAmt") & "") * -1
                    lvTempMsg = ""
                    lvTempMsg = lvTempMsg & lvName & "#"
                    lvTempMsg = lvTempMsg & FormatFS(lvAmt, gAmtFmt) & ";"
                    .AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                    moPrintForm.AddFGLine(lvTempMsg)
                    lrItem.MoveNext()
                End While

                .CurrentY = .CurrentY + 100
                .FontSize = 10 : .FontBold = True
                lvTempMsg = "" & gvDeductAmtCap & ":" & FormatFS(lvDeductAmt * -1, gAmtFmt)
                .Paragraph = lvTempMsg
                moPrintForm.AddFGLine(lvTempMsg)
                fgSlip.AddItem("D" & vbTab & _T("儲值抵扣", "") & vbTab & lvDeductAmt)
            End If

            lvStep = ".46"
            .FontSize = 11 : .FontBold = True
            ' 扣抵合計 is the deduction items, which are negative, minus the stored-value deductions
            ' minus the price-2 adjustment. lvPrice2AdjustAmt still holds the 0 set at .24,
            ' because it is only read from the database at .57. Example: items of -800 with 300
            ' deducted give -1100, and this figure also enters lvAmt6.
            lvSubTotal = lvDOAmt - lvDeductAmt - lvPrice2AdjustAmt
            lvTempMsg = _T("   扣抵合計: ", "") & FormatFS(lvSubTotal, gAmtFmt)
            .Paragraph = lvTempMsg
            moPrintForm.AddFGLine(lvTempMsg)
            moPrintForm.AddFGLine("")
            .Paragraph = ""
            muDaySum.DeductAmt = lvDeductAmt
            ' PrePayAmt is the deduction items less DeductAmt, which is -1100 in the example
            ' above.
            muDaySum.PrePayAmt = lvDOAmt - lvDeductAmt
            lvNIAmt = 0
            muDaySum.NIAmt = 0 : muDaySum.NIAmt1 = 0 : muDaySum.NIAmt2 = 0 : muDaySum.NIAmt3 = 0

            lvStep = ".47"
            ' NI lines are found by RefKPType or ItemType, with Price >= 0 and 併桌結帳 excluded.
            ' chkNILists lists them per shift and check with their remarks. The other branch
            ' groups them by name and remark, writes slip rows and splits them into NIAmt1–3; both
            ' branches sum lvNIAmt.
            If chkNILists.Checked Then
                vSQL = "SELECT c.ShiftID, c.ShiftName, c.CheckNo, i.ItemName, sum(i.Qty) as sumQty, sum(i.Amt) as sumAmt "
                vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
                vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo  "
                vSQL = vSQL & "  Where i.OPDate = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   AND i.RefCheckNo <> ''"
                vSQL = vSQL & "   AND ( i.RefKPType = 'NI' or i.ItemType = 'NI' ) "
                vSQL = vSQL & "   AND i.Price >= 0 "
                vSQL = vSQL & "   AND i.ItemName <> " & QuotStr(_T("併桌結帳", ""), False)
                vSQL = vSQL & " GROUP BY c.ShiftID, c.ShiftName, c.CheckNo, i.ItemName "
                vSQL = vSQL & " ORDER BY c.ShiftID, c.ShiftName, c.CheckNo, i.ItemName "
                lrItem = goFC.Execute(vSQL, 0)

                .FontSize = 10 : .FontBold = False
                lvFormat = "<800#<1550#>800;" : lvFormat1 = _T("班別#收支單號#金額;", "")
                .AddTable(lvFormat, "", lvFormat1)
                moPrintForm.AddFGLine(lvFormat1)

                lvDOAmt = 0
                lvShiftCheckAmt = 0
                While Not lrItem.EOF
                    lvStep = ".48"
                    lvCheckNo = lrItem.Item("CheckNo") & ""
                    lvName = lrItem.Item("ItemName") & ""
                    lvCnt = ValFS(lrItem.Item("SumQty") & "")
                    lvAmt = ValFS(lrItem.Item("SumAmt") & "")
                    lvShiftName = lrItem.Item("ShiftName") & ""
                    If lvCnt = 0 And lvAmt = 0 Then GoTo L65
                    vSQL = ""
                    vSQL = vSQL & "SELECT i.ItemName, i.Remark  "
                    vSQL = vSQL & "  FROM ORDERI i "
                    vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
                    vSQL = vSQL & "   AND i.RefCheckNo = " & QuotStr(lvCheckNo, False)
                    vSQL = vSQL & "   AND i.ItemName = " & QuotStr(lvName, False)
                    ' Collects every remark on this check's lines with this item name, each
                    ' followed by "/ ".
                    lrItem2 = goFC.Execute(vSQL, 0)

                    lvRemark = ""
                    While Not lrItem2.EOF
                        lvRemark = lvRemark & lrItem2.Item("Remark") & "/ "
                        lrItem2.MoveNext()
                    End While
                    ' Trim drops the trailing space and the next step removes the last slash; for
                    ' example, "A/ B/ " becomes "A/ B/" and then "A/ B".
                    lvRemark = Trim(lvRemark)
                    If RightFS(lvRemark, 1) = "/" Then
                        lvRemark = Mid(lvRemark, 1, Len(lvRemark) - 1)
                    End If
                    lvNIAmt = lvNIAmt + lvAmt
                    ' The label gets the last four characters of the check number in brackets.
                    ' With a remark, "*" and the remark are appended and every "-" in the result
                    ' is removed.
                    lvName = lvName & "[" & RightFS(lvCheckNo & "", 4) & "]"
                    If Not lvRemark = "" Then
                        lvName = Replace(lvName & "*" & lvRemark, "-", "")
                    End If
                    lvTempMsg = "" : lvTempMsg = lvTempMsg & lvShiftName & "#" : lvTempMsg = lvTempMsg & lvName & "#"
                    ' Amounts above 99999 are printed as raw numbers rather than through gAmtFmt.
                    If ValFS(lvAmt) > 99999 Then
                        lvTempMsg = lvTempMsg & lvAmt & "#"
                    Else
                        lvTempMsg = lvTempMsg & FormatFS(lvAmt, gAmtFmt) & "#"
                    End If
                    moPrintForm.vsp.AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                    moPrintForm.AddFGLine(lvTempMsg)
L65:

                    lrItem.MoveNext()
                End While
            Else
                vSQL = ""
                vSQL = vSQL & "SELECT i.ItemName, i.Remark, Sum(i.Qty) as SumQty, Sum(i.Amt) as SumAmt "
                vSQL = vSQL & "  FROM ORDERI i "
                vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   AND i.RefCheckNo <> ''"
                vSQL = vSQL & "   AND ( i.RefKPType = 'NI' or i.ItemType = 'NI' ) "
                vSQL = vSQL & "   AND i.Price >= 0 "
                vSQL = vSQL & "   AND i.ItemName <> " & QuotStr(_T("併桌結帳", ""), False)
                vSQL = vSQL & " GROUP BY i.ItemName, i.Remark "
                vSQL = vSQL & " ORDER BY i.ItemName, i.Remark "
                lrItem = goFC.Execute(vSQL, 0)

                .FontSize = 10 : .FontBold = False
                lvFormat = "<1350#>550#>1000;" : lvFormat1 = _T(" 預收代收#數量#金 額 ;", "")
                If Not lrItem.EOF Then
                    .AddTable(lvFormat, "", lvFormat1)
                    moPrintForm.AddFGLine(lvFormat1)
                End If
                While Not lrItem.EOF
                    lvStep = ".49"
                    lvName = lrItem.Item("ItemName") & ""
                    lvRemark = Trim(lrItem.Item("Remark") & "")
                    lvCnt = ValFS(lrItem.Item("SumQty") & "")
                    lvAmt = ValFS(lrItem.Item("SumAmt") & "")
                    If lvCnt = 0 And lvAmt = 0 Then GoTo L90

                    lvNIAmt = lvNIAmt + lvAmt
                    lvTempMsg = "" : If lvRemark <> "" Then lvTempMsg = lvTempMsg & lvName & "(" & lvRemark & ")" & "#" Else lvTempMsg = lvTempMsg & lvName & "#"
                    lvTempMsg = lvTempMsg & lvCnt & "#"
                    lvTempMsg = lvTempMsg & FormatFS(lvAmt, gAmtFmt) & ";"
                    moPrintForm.vsp.AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                    moPrintForm.AddFGLine(lvTempMsg)
                    fgSlip.AddItem("C" & vbTab & lvName & vbTab & lvAmt)

                    ' Name prefixes route amounts into NIAmt2, NIAmt3 and NIAmt1; a name matching
                    ' none counts only in NIAmt. In the chkNILists branch these three stay at the
                    ' 0 set at .46.
                    If LeftFS(lvName, 2) = _T("禮券", "") Then
                        muDaySum.NIAmt2 = muDaySum.NIAmt2 + lvAmt
                    End If
                    If LeftFS(lvName, 2) = _T("簽帳", "") Then
                        muDaySum.NIAmt3 = muDaySum.NIAmt3 + lvAmt
                    End If
                    If LeftFS(lvName, 2) = _T("訂金", "") Then
                        muDaySum.NIAmt1 = muDaySum.NIAmt1 + lvAmt
                    End If
L90:
                    lrItem.MoveNext()
                End While
            End If
            lvStep = ".50"
            ' The NI total is printed and added to the send buffer only when positive, while
            ' muDaySum.NIAmt is stored either way.
            If lvNIAmt > 0 Then
                .FontSize = 11 : .FontBold = True
                .CurrentY = .CurrentY + 100
                lvTempMsg = _T("   預收代收: ", "") & FormatFS(lvNIAmt, gAmtFmt)
                .Paragraph = lvTempMsg : .Paragraph = "" : .CurrentY = .CurrentY - 250
                moPrintForm.AddFGLine("")
                mvAR01SendBuf = mvAR01SendBuf & lvTempMsg & vbCrLf
            End If
            muDaySum.NIAmt = lvNIAmt

            ' Expenses are every line whose item name starts with 支出 on a check of this date, one
            ' row per line with the shift name, the check number from its 8th character and the
            ' remark. This list does not test BillTime.
            vSQL = "SELECT c.ShiftID, c.ShiftName, c.CheckNo, i.ItemName, i.Remark , i.Amt"
            vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
            vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
            vSQL = vSQL & "  Where c.OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "  AND i.ItemName like " & QuotStr(_T("支出", "") & "%", False)
            vSQL = vSQL & "  Order By c.ShiftID, c.CheckNo"
            lrItem = goFC.Execute(vSQL, 0)
            lvFormat = "<800#<1550#>800;" : lvFormat1 = _T("班別#支出明細#金額;", "")

            If Not lrItem.EOF Then
                .FontSize = 10 : .FontBold = False
                .AddTable(lvFormat, "", lvFormat1)
                moPrintForm.AddFGLine(lvFormat1)
            End If
            lvStep = ".51"
            lvDOAmt = 0
            While Not lrItem.EOF
                lvCheckNo = Mid(lrItem.Item("CheckNo") & "", 8)
                lvName = lrItem.Item("ItemName") & "" & lvCheckNo & " " & lrItem.Item("Remark")
                lvAmt = ValFS(lrItem.Item("Amt") & "")
                lvShiftName = lrItem.Item("ShiftName") & ""
                lvDOAmt = lvDOAmt + lvAmt
                lvTempMsg = "" : lvTempMsg = lvTempMsg & lvShiftName & "#" : lvTempMsg = lvTempMsg & lvName & "#"
                lvTempMsg = lvTempMsg & FormatFS(lvAmt, gAmtFmt) & "#"
                .AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                moPrintForm.AddFGLine(lvTempMsg)
                lrItem.MoveNext()
            End While

            lvStep = ".52"
            lvDOAmt1 = lvDOAmt : .FontSize = 11 : .FontBold = True
            If lvDOAmt <> 0 Then
                lvTempMsg = _T("   支出合計: ", "") & FormatFS(lvDOAmt, gAmtFmt)
                .Paragraph = lvTempMsg
                moPrintForm.AddFGLine(lvTempMsg)
            End If
            .CurrentY = .CurrentY + 100
            moPrintForm.AddFGLine("")
            ' The 支出 slip row is written even when the total is 0, and CashOut stores the total
            ' negated.
            fgSlip.AddItem("D" & vbTab & _T("支出", "") & vbTab & (lvDOAmt * -1))
            muDaySum.CashOut = lvDOAmt * -1

            If lvDOAmt <> 0 Then
                mvAR01SendBuf = mvAR01SendBuf & lvTempMsg & vbCrLf
            End If

            If chkPayType3NI.Checked Then
                If lvCheckAmt4 <> 0 Then
                    lvTempMsg = _T("   公司招待: ", "") & FormatFS(lvCheckAmt4, gAmtFmt)
                    .Paragraph = lvTempMsg
                    moPrintForm.AddFGLine(lvTempMsg)
                End If
            End If
            lvStep = ".55"
            ' For YAMA the tax comes off net sales here, after muDaySum.SalesNet has been stored,
            ' so it affects only the reconciliation.
            If gvCustApp = "YAMA" Then
                lvCheckAmt6 = lvCheckAmt6 - lvTax
            End If

            ' lvAmt6 rebuilds the POS total as net sales plus expenses plus NI plus 扣抵合計, plus tax
            ' when it is not already inside net sales. The chkPayType3NI step reverses its .34
            ' adjustment. Example: 9370 + 0 + 500 - 1100 = 8770, then + 800 - 300 = 9270.
            If msDRTaxIsSales = "Y" Then
                lvAmt6 = lvCheckAmt6 + lvDOAmt1 + lvNIAmt + lvSubTotal
            Else
                lvAmt6 = lvCheckAmt6 + lvTax + lvDOAmt1 + lvNIAmt + lvSubTotal
            End If
            If chkPayType3NI.Checked Then
                lvAmt6 = lvAmt6 + lvCheckAmt4 - lvCheckAmt3
            End If

            ' muDaySum.CheckAmt is set back to the day total captured at .04, whatever has
            ' happened to lvCheckAmt since.
            muDaySum.CheckAmt = lvOrgCheckAmt
            .Paragraph = ""
            .DrawLine(moPrintForm.vsp.CurrentX, moPrintForm.vsp.CurrentY, moPrintForm.vsp.CurrentX + 3200, moPrintForm.vsp.CurrentY) : .FontSize = 7
            .Paragraph = ""
            lvStep = ".56"
            ' On a mismatch the difference (checks minus rebuilt total) is logged and printed as
            ' 檢核誤差. FindBalanceError may return a hint that is printed below it, and a C slip row
            ' carries the same difference.
            If ValFS(lvAmt6) <> ValFS(lvOrgCheckAmt) Then
                lvTempMsg = _T("(檢核誤差:", "") & lvOrgCheckAmt - lvAmt6 & ")"
                WriteLog(lvTempMsg)
                .Paragraph = lvTempMsg
                moPrintForm.AddFGLine(lvTempMsg)

                lvTempCond = ""
                Call FindBalanceError(lvTempCond) : If lvTempCond <> "" Then lvTempMsg = lvTempCond : .Paragraph = lvTempMsg : moPrintForm.AddFGLine(lvTempMsg)
                fgSlip.AddItem("C" & vbTab & _T("檢核誤差", "") & vbTab & lvOrgCheckAmt - lvAmt6)
            End If

            .FontSize = 11 : .FontBold = True
            lvTempMsg = _T("POS結帳總額: ", "") & FixLenRight(Format(lvAmt6, gAmtFmt), 11)
            .Paragraph = lvTempMsg
            moPrintForm.AddFGLine(lvTempMsg)
            moPrintForm.AddFGLine("")
            lvStep = ".57"
            If gvProdAPP = "Y" Then
                Call PrintProdOrder(lvOPDate)
            End If

            ' 券抵 lines are valued at the menu's Price1 times quantity minus the amount charged.
            ' For example, 4 coupons on a 120 item charged 0 give 480; the line is printed only
            ' when the count is positive.
            If chkPrice2AdjustAmt.Checked Then
                vSQL = ""
                vSQL = vSQL & "SELECT Sum(i.Qty) as SumQty, Sum(i.Qty * mi.Price1 - i.Amt) as SumAmt "
                vSQL = vSQL & "  FROM ORDERI i Left Join MENUITEM mi "
                vSQL = vSQL & "    on i.TypeNo = mi.TypeNo and i.ItemName = mi.ItemName"
                vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   AND i.RefCheckNo <> '' "
                vSQL = vSQL & "    AND  i.PriceCap like " & QuotStr(_T("券抵", "") & "%", False)
                lrItem = goFC.Execute(vSQL, 0)
                lvPrice2AdjustAmt = ValFS(lrItem("SumAmt") & "")
                lvPrice2AdjustCnt = ValFS(lrItem("SumQty") & "")
                If lvPrice2AdjustCnt > 0 Then
                    .CurrentY = .CurrentY + 100
                    lvTempMsg = _T("(券抵數:", "") & lvPrice2AdjustCnt & _T(", 金額:", "") & FormatFS(lvPrice2AdjustAmt, gAmtFmt) & ")"
                    .Paragraph = lvTempMsg : moPrintForm.AddFGLine(lvTempMsg)
                    moPrintForm.AddFGLine("")
                End If
            End If

            lvStep = ".58"
            ' Orders with no check number or no bill time are listed unless the table is 換桌.
            ' Voided orders (Remark 點單作廢) get their own label, and only orders with a nonzero
            ' OrderAmt are printed.
            vSQL = "SELECT * FROM ORDERH"
            vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND (CHECKNO = '' OR BILLTIME = '')"
            vSQL = vSQL & "   AND TblName <> " & QuotStr(_T("換桌", ""), False) & ""
            lrItem = goFC.Execute(vSQL, 0)
            If Not lrItem.EOF Then
                .FontSize = 7 : .Paragraph = ""
            End If
            While Not lrItem.EOF
                If lrItem.Item("Remark") = _T("點單作廢", "") Then
                    lvTempMsg = "[" & lrItem.Item("OrderPID") & _T("]點單作廢", "")
                Else
                    lvTempMsg = "[" & lrItem.Item("OrderPID") & _T("]未買單:", "") & lrItem.Item("OrderAmt")
                End If
                If ValFS(lrItem.Item("OrderAmt") & "") <> 0 Then
                    .Paragraph = lvTempMsg
                    moPrintForm.AddFGLine(lvTempMsg)
                End If
                lrItem.MoveNext()
            End While
            .FontSize = 7 : .Paragraph = ""


            lvStep = ".59"
            lvSumAmt = 0 : lvSumCountAmt = 0 : lvSumOrderAmt = 0 : lvSumCustTotal = 0 : lvSumCheckAmt4 = 0 : lvSalesAmt = 0 : lvCheckCnt2 = 0
            ' mvShiftReportByPOSID = Y gives one row per POS; otherwise the section gives one row
            ' per shift with a non-empty ShiftID.
            If mvShiftReportByPOSID = "Y" Then
                vSQL = "SELECT POSID, Sum(CheckAmt) as SumAmt  "
                vSQL = vSQL & " FROM OCHECK"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   AND BillTime <> '' "
                vSQL = vSQL & " GROUP BY POSID"
                vSQL = vSQL & " Order By POSID"

                lrItem = goFC.Execute(vSQL, 0)

                lvFormat = "<800#>900#>1100;" : lvFormat1 = _T("POS#客數#營收額;", "")
                .FontSize = 10 : .FontBold = False
                .AddTable(lvFormat, "", lvFormat1)
                moPrintForm.AddFGLine(lvFormat1)

                lvPOS_Print = ""
                lvDOAmt = 0
                While Not lrItem.EOF

                    lvStep = ".60"
                    lvName = lrItem.Item("POSID") & ""
                    If GetCodeDscp("POSID", lvName, lvPOS_Print, "", Nothing) = False Then
                        lvPOS_Print = lvName
                    End If

                    ' CalcPOSSales gets the day, the POS ID and the shared totals; the row then
                    ' prints lvCheckCnt2 and lvSalesAmt as they stand after the call, under the 客數
                    ' and 營收額 headings.
                    CalcPOSSales(lvOPDate, lvName, lvCheckAmt, lvTax, lvSumCustTotal, lvSumAmt, lvSumCheckAmt4, lvDeductAmt, lvSalesAmt, lvCheckCnt2)

                    lvAmt = ValFS(lrItem.Item("SumAmt") & "")
                    lvDOAmt = lvDOAmt + lvAmt
                    lvTempMsg = "" : lvTempMsg = lvTempMsg & lvPOS_Print & "#" : lvTempMsg = lvTempMsg & lvCheckCnt2 & "#" : lvTempMsg = lvTempMsg & FormatFS(lvSalesAmt, gAmtFmt) & ";"
                    .AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                    moPrintForm.AddFGLine(lvTempMsg)

                    ' When pay type 1 is labelled 信用卡, each POS row is followed by that POS's
                    ' PayAmt1 total for the day.
                    If lvPay1Cap = _T("信用卡", "") Then
                        vSQL = "SELECT Sum(PayAmt1) as SumAmt  "
                        vSQL = vSQL & " FROM OCHECK "
                        vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(pvOPDate)
                        vSQL = vSQL & "   AND BillTime <> '' "
                        vSQL = vSQL & "   And POSID = " & QuotStr(lvName, False)

                        lrItem2 = goFC.Execute(vSQL, 0)

                        lvPayType1Amt = 0
                        If Not lrItem2.EOF Then
                            lvPayType1Amt = ValFS(lrItem2.Item("SumAmt") & "")
                        End If
                        lvTempMsg = "" : lvTempMsg = lvTempMsg & "" & "#" : lvTempMsg = lvTempMsg & _T("  信用卡:", "") & FormatFS(lvPayType1Amt, gAmtFmt) & ";"
                        moPrintForm.vsp.AddTable("<800#<2000;", lvFormat1, lvTempMsg, "", "", True)
                        moPrintForm.AddFGLine(lvTempMsg)
                    End If

                    lrItem.MoveNext()
                End While
            Else
                vSQL = "SELECT ShiftID, ShiftName, Sum(CheckAmt) as SumAmt  "
                vSQL = vSQL & " FROM OCHECK"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   AND BillTime <> '' "
                vSQL = vSQL & "   AND ShiftID <> '' "
                vSQL = vSQL & " GROUP BY ShiftID, ShiftName "
                vSQL = vSQL & " Order By ShiftID, ShiftName"

                lrItem = goFC.Execute(vSQL, 0)
                If Not lrItem.EOF Then
                    lvStep = ".61"
                    lvFormat = "<1000#>1000#^600#>770;" : lvFormat1 = _T("班別#當班營收#客數#客單價;", "")
                    If gvCustApp = "8X21" Then
                        lvFormat = "<1000#>1600#^600#>1;" : lvFormat1 = _T("班別#當班營收#客數#客單價;", "")   '102.07.30
                    End If
                    .FontSize = 10 : .FontBold = False
                    .AddTable(lvFormat, "", lvFormat1)
                    moPrintForm.AddFGLine(lvFormat1)

                    lvDOAmt = 0
                    While Not lrItem.EOF

                        lvShiftID = lrItem.Item("ShiftID") & ""
                        lvShiftName = lrItem.Item("ShiftName") & ""
                        ' CalcDailySales runs per shift, and the row prints lvSalesAmt,
                        ' lvCheckCnt2 and the average as they stand after it; the average is
                        ' rounded to one decimal when not whole.
                        CalcDailySales(lvOPDate, lvShiftID, lvCheckAmt, lvSumAmt, lvSumCountAmt, lvSumOrderAmt, lvDeductAmt, lvSalesAmt, lvCheckCnt2, lvAvgCheckCustTotal, "", 0, 0)

                        lvAmt = ValFS(lrItem.Item("SumAmt") & "")
                        lvDOAmt = lvDOAmt + lvAmt

                        lvTempMsg = ""
                        lvTempMsg = lvTempMsg & lvShiftName & "#"
                        lvTempMsg = lvTempMsg & FormatFS(lvSalesAmt, gAmtFmt) & "#"
                        lvTempMsg = lvTempMsg & lvCheckCnt2 & "#"

                        If lvAvgCheckCustTotal <> Int(lvAvgCheckCustTotal) Then lvAvgCheckCustTotal = Math.Round(lvAvgCheckCustTotal, 1)
                        lvTempMsg = lvTempMsg & FormatFS(lvAvgCheckCustTotal, gAmtFmt) & ";"

                        .AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                        moPrintForm.AddFGLine(lvTempMsg)
                        lrItem.MoveNext()

                    End While
                End If
            End If

            lvStep = ".62"
            .FontSize = 10 : .FontBold = False
            If msDRPrintTblType <> "Y" Then

            Else
                .Paragraph = ""
                moPrintForm.AddFGLine("")

                ' Counts the distinct OrderPID and OrderTime pairs whose table type is not 收支 by
                ' stepping through the rows, rather than asking the database for a count.
                vSQL = "Select Distinct OrderPID, OrderTime"
                vSQL = vSQL & "  From OrderI i Left Join TBLINFO ti"
                vSQL = vSQL & "    on i.TblName = ti.TblName"
                vSQL = vSQL & "  Where OPDate = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "  AND ti.tbltype <> " & QuotStr(_T("收支", ""), False) & ""
                lrItem = goFC.Execute(vSQL, 0)
                lvOrderPIDCount = 0
                While Not lrItem.EOF
                    lvOrderPIDCount = lvOrderPIDCount + 1
                    lrItem.MoveNext()
                End While
                lvStep = ".63"
                .FontSize = 11
                lvTempMsg = _T(" Order單數: ", "") & lvOrderPIDCount : .Paragraph = lvTempMsg : moPrintForm.AddFGLine(lvTempMsg)
                .FontSize = 9 : .FontBold = False
                lvFormat = "<600#>950#^550#^550#>720;" : lvFormat1 = _T("桌別#營收額#桌數#客數#客單價;", "")
                .AddTable(lvFormat, "", lvFormat1)
                moPrintForm.AddFGLine(lvFormat1)

                .FontSize = 10 : .FontBold = False
                vSQL = ""
                vSQL = vSQL & "SELECT ti.TblType, Sum(ti.TblSeat) as SumSeat "
                vSQL = vSQL & " From TblInfo ti "
                vSQL = vSQL & " Group By ti.TblType  "
                vSQL = vSQL & " Order By ti.TblType  "
                lrItem = goFC.Execute(vSQL, 0)
                lvStep = ".64"

                While Not lrItem.EOF
                    lvTblType = lrItem.Item("TblType") & ""
                    lvTblCustTotal = 0
                    ' CalcTblSales runs per table type from TBLINFO, and lvTblCustTotal is reset
                    ' before each call. Only types with customers are printed, with the average
                    ' per check.
                    CalcTblSales(lvOPDate, "", lvTblType, lvCheckAmt, lvTax, lvSumCustTotal, lvSumAmt, lvSumCheckAmt4, lvDeductAmt, lvSalesAmt, lvCheckCnt2, lvTblCustTotal, 0, "")
                    lvStep = ".65"
                    If lvCheckCnt2 > 0 Then
                        lvAvgCheckCustTotal = lvSalesAmt / lvCheckCnt2
                        If lvAvgCheckCustTotal <> Int(lvAvgCheckCustTotal) Then lvAvgCheckCustTotal = Math.Round(lvAvgCheckCustTotal, 1)
                    Else
                        lvAvgCheckCustTotal = 0
                    End If

                    If lvTblCustTotal > 0 Then
                        ' Takeout-style types average per customer and print the customer count in
                        ' both count columns. Example: 3000 in sales over 12 customers gives 250.
                        Select Case LeftFS(lvTblType, 2)
                            Case _T("外賣", ""), _T("外帶", ""), _T("外櫃", ""), _T("外送", "")
                                lvAvgCheckCustTotal = lvSalesAmt / lvTblCustTotal
                                If lvAvgCheckCustTotal <> Int(lvAvgCheckCustTotal) Then lvAvgCheckCustTotal = Math.Round(lvAvgCheckCustTotal, 1)
                                lvTempMsg = lvTblType & "#" & FormatFS(lvSalesAmt, gAmtFmt) & "#" & lvTblCustTotal & "#" & lvTblCustTotal & "#" & FormatFS(lvAvgCheckCustTotal, gAmtFmt) & ";"
                            Case Else
                                lvTempMsg = lvTblType & "#" & FormatFS(lvSalesAmt, gAmtFmt) & "#" & lvTblCustTotal & "#" & lvCheckCnt2 & "#" & FormatFS(lvAvgCheckCustTotal, gAmtFmt) & ";"
                        End Select
                        .AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                        moPrintForm.AddFGLine(lvTempMsg)
                    End If
                    lrItem.MoveNext()
                End While
            End If
            If msDRPrintTimeRpt = "Y" Then
                lvStep = ".66"
                vSQL = "SELECT  RptTimeName, TimeB, TimeE, Remark"
                vSQL = vSQL & " From RPTTIMESET"
                vSQL = vSQL & "  ORDER BY ListNo"
                lrItem = goFC.Execute(vSQL, 0)
                ' With no rows in RPTTIMESET the whole time-slot block is skipped.
                If lrItem.EOF Then GoTo L70
                .CurrentY = .CurrentY + 100
                moPrintForm.AddFGLine("")
                lvFormat = "<1000#>1000#^600#>770;"
                ' Without customer counts the layout has four columns and shows check counts only;
                ' with them, a five-column layout adds customers.
                If lvCustTotal = 0 Then
                    lvFormat1 = _T("時段#營收額#筆數#均單價;", "")
                Else
                    .FontSize = 8 : .FontBold = False
                    lvFormat = "<750#>970#^500#^500#>680;"
                    lvFormat1 = _T("時段#營收額#筆數#客數#客單價;", "")

                    ' For 古典, whole-day sales from 00:00 to 23:59 are computed first to serve as
                    ' the base of each slot's share column.
                    If gvCustApp = "古典" Then
                        lvFormat = "<720#>800#^450#^450#>550#>450;"
                        lvFormat1 = _T("時段#營收額#筆#客#客單#占%;", "")
                        CalcTimeSales(lvOPDate, "00:00", "23:59", lvCheckAmt, lvTax, lvSumCustTotal, lvSumAmt, lvSumCheckAmt4, lvDeductAmt, lvSalesAmt, lvCheckCnt2, lvCheckCnt)
                        lvTimeTotal = lvSalesAmt
                        lvTimeAmt6 = 0 : lvCheck7 = 0 : lvTimeRate = 0
                    End If
                End If

                .AddTable(lvFormat, "", lvFormat1)
                moPrintForm.AddFGLine(lvFormat1)
                .FontSize = 10 : .FontBold = False
                While Not lrItem.EOF
                    lvCheckCnt = 0
                    lvRptTimeName = lrItem.Item("RptTimeName") & ""
                    lvTimeB = lrItem.Item("TimeB") & ""
                    lvTimeE = lrItem.Item("TimeE") & ""
                    CalcTimeSales(lvOPDate, lvTimeB, lvTimeE, lvCheckAmt, lvTax, lvSumCustTotal, lvSumAmt, lvSumCheckAmt4, lvDeductAmt, lvSalesAmt, lvCheckCnt2, lvCheckCnt)
                    If lvCheckCnt2 > 0 Then
                        If gvCustApp = "A1" Then
                            ' A1 rounds halves upward to one decimal, for example 1234 / 7 =
                            ' 176.285…, and Int(1762.857 + 0.5) / 10 = 176.3.
                            lvAvgCheckCustTotal = Int(lvSalesAmt * 10 / lvCheckCnt2 + 0.5) / 10
                        Else
                            lvAvgCheckCustTotal = lvSalesAmt / lvCheckCnt2
                        End If
                    Else
                        lvAvgCheckCustTotal = 0
                    End If
                    lvTempMsg = ""
                    lvTempMsg = lvTempMsg & lvRptTimeName & "#"
                    lvTempMsg = lvTempMsg & FormatFS(lvSalesAmt, gAmtFmt) & "#"
                    If lvCustTotal = 0 Then
                        lvTempMsg = lvTempMsg & lvCheckCnt2 & "#"
                    Else
                        lvTempMsg = lvTempMsg & lvCheckCnt & "#"
                        lvTempMsg = lvTempMsg & lvCheckCnt2 & "#"
                    End If
                    If gvCustApp = "古典" And lvCustTotal <> 0 Then
                        lvTempMsg = lvTempMsg & FormatFS(lvAvgCheckCustTotal, "#,##0") & "#"
                        ' The share is a whole percent rounded half up; for example, 3250 of 10000
                        ' gives Int(32.5 + 0.5) = 33.
                        If ValFS(lvTimeTotal) > 0 Then lvTimeRate = Int(lvSalesAmt * 100 / ValFS(lvTimeTotal) + 0.5) Else lvTimeRate = 0
                        lvTempMsg = lvTempMsg & FormatFS(lvTimeRate, "##0") & "%;"
                    ElseIf gvCustApp = "A1" Then
                        lvTempMsg = lvTempMsg & FormatFS(lvAvgCheckCustTotal, gAmtFmt) & ";"
                    Else
                        lvTempMsg = lvTempMsg & FormatFS(lvAvgCheckCustTotal, "#,##0") & ";"
                    End If
                    .AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                    moPrintForm.AddFGLine(lvTempMsg)
                    lrItem.MoveNext()
                End While
                .CurrentY = .CurrentY + 150
            End If
L70:
            lvStep = ".70"
            .Paragraph = ""
            moPrintForm.AddFGLine("")

            ' Returns are lines with a positive price and negative quantity, so both sums are
            ' negated to print as positive values.
            vSQL = "SELECT " & QuotStr(_T("退單", ""), False) & " as RType, Sum(Qty) as SumQty, Sum(Amt) as SumAmt"
            vSQL = vSQL & "  From ORDERI"
            vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND Price > 0 AND Qty < 0 "
            lrItem = goFC.Execute(vSQL, 0)
            If Not lrItem.EOF Then
                .FontSize = 10 : .FontBold = True
                lvCnt = ValFS(lrItem.Item("SumQty") & "") * -1
                ' Int floors before the sign flip, so a SumAmt of -250.5 becomes -251 and prints
                ' as 251.
                lvAmt = Int(Val(lrItem.Item("SumAmt") & "")) * -1
                If lvCnt <> 0 Then
                    lvTempMsg = _T(" 退單量: ", "") & lvCnt & _T(" / 金額: ", "") & FormatFS(lvAmt, gAmtFmt) : .Paragraph = lvTempMsg : moPrintForm.AddFGLine(lvTempMsg)
                End If
            End If
            ' chkReturnList adds one row per returned line, showing its name, quantity and remark.
            If chkReturnList.Checked = True Then
                .FontSize = 9 : .FontBold = False

                lvStep = ".71"
                vSQL = "" : vSQL = vSQL & " SELECT i.* " : vSQL = vSQL & " FROM ORDERI i LEFT JOIN OCHECK c "
                vSQL = vSQL & "      ON i.RefCheckno = c.Checkno "
                vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   AND ( i.Price > 0 AND i.Qty < 0 ) "
                lrItem = goFC.Execute(vSQL, 0)

                If Not lrItem.EOF Then
                    lvFormat = "<1600#>500#>1200;" : lvFormat1 = _T(" 品 項#數#備 註;", "")
                    .AddTable(lvFormat, "", lvFormat1)
                    moPrintForm.AddFGLine(lvFormat1)
                End If

                While Not lrItem.EOF
                    lvTempMsg = ""
                    lvTempMsg = lvTempMsg & lrItem.Item("ItemName") & "#"
                    lvTempMsg = lvTempMsg & lrItem.Item("Qty") & "#"
                    lvTempMsg = lvTempMsg & lrItem.Item("Remark") & ";"
                    moPrintForm.vsp.AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                    moPrintForm.AddFGLine(lvTempMsg)
                    lrItem.MoveNext()
                End While
            End If

            .FontSize = 10 : .FontBold = True
            If lvItemFreeAmt > 0 Then
                .Paragraph = ""
                lvTempMsg = _T("單品招待金額", "") & ": " & FormatFS(lvItemFreeAmt, gAmtFmt) : .Paragraph = lvTempMsg : moPrintForm.AddFGLine(lvTempMsg)
            End If

            lvStep = ".72" : .CurrentY = .CurrentY + 50
            ' Free-item value per department: lines with Amt = 0 and Price > 0 on checks of this
            ' date, with an empty department printed as 其他.
            If msDRPrintFreeAmtSum = "Y" Then
                lvStep = ".73"
                vSQL = ""
                vSQL = vSQL & "SELECT i.RefKPType as KPType, Sum(i.Qty) as SumQty, Sum(i.Price *     i.Qty) as SumAmt "
                vSQL = vSQL & " From ( OrderI i inner Join Ocheck c on i.RefCheckNo = c.CheckNo )"
                vSQL = vSQL & "       Left Join MenuItem mi "
                vSQL = vSQL & "   ON i.TypeNo = mi.TypeNo and i.ItemName = mi.ItemName "
                vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   AND ( i.RefKPType is NULL or i.RefKPType <> 'NI' )"
                vSQL = vSQL & "   AND i.Amt = 0 "
                vSQL = vSQL & "    AND i.Price > 0 "
                vSQL = vSQL & " GROUP BY i.RefKPType"
                lrItem = goFC.Execute(vSQL, 0)
                .FontSize = 10 : .FontBold = False
                lvFormat = "<1550#>1500;" : lvFormat1 = _T("部門別招待#金額;", "")
                If Not lrItem.EOF Then
                    .AddTable(lvFormat, "", lvFormat1)
                    moPrintForm.AddFGLine(lvFormat1)
                End If
                lvSlipAmt = 0
                While Not lrItem.EOF
                    lvType = lrItem.Item("KPtype") & ""
                    lvCnt = ValFS(lrItem.Item("SumQty") & "")
                    lvAmt = ValFS(lrItem.Item("SumAmt") & "")

                    If lvCheckAmt5 <= 0 Then
                        lvRate = 0
                    Else
                        lvRate = Int(lvAmt * 100 / lvCheckAmt5)
                    End If
                    If lvType = "" Then
                        lvName = _T("其他", "")
                    ElseIf chkPrintItemCodeType.Checked = True Then
                        lvName = lvType & _T("部門", "")
                    Else
                        If GetCodeDscp("KPType", lvType, lvName, "", Nothing) = False Then
                            lvName = lvType & _T("部門", "")
                        Else
                            lvName = lvType & "-" & lvName
                        End If
                    End If
                    lvSlipAmt = lvSlipAmt + lvAmt
                    lvTempMsg = lvName & "#"
                    lvTempMsg = lvTempMsg & FormatFS(lvAmt, gAmtFmt) & "#"
                    moPrintForm.vsp.AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                    moPrintForm.AddFGLine(lvTempMsg)
                    lrItem.MoveNext()
                End While
            End If

            lvStep = ".74"
            ' chkFreeList lists the free items grouped by name and remark, with their quantities.
            If chkFreeList.Checked = True Then
                .FontSize = 9 : .FontBold = False

                lvStep = ".75"
                vSQL = "" : vSQL = vSQL & " SELECT i.itemname, i.remark, sum(Qty) as Qty "
                vSQL = vSQL & " FROM ORDERI i LEFT JOIN OCHECK c "
                vSQL = vSQL & "      ON i.RefCheckno = c.Checkno "
                vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   AND ( i.Price > 0 AND i.Amt = 0 AND Qty <> 0 ) "
                vSQL = vSQL & " Group By  i.ItemName , i.Remark"
                vSQL = vSQL & " Order By i.ItemName , i.Remark"
                lrItem = goFC.Execute(vSQL, 0)

                If Not lrItem.EOF Then
                    lvFormat = "<1550#>500#>1000;" : lvFormat1 = _T("招待品項#數#備 註;", "")
                    .AddTable(lvFormat, "", lvFormat1)
                    moPrintForm.AddFGLine(lvFormat1)
                End If

                While Not lrItem.EOF
                    lvTempMsg = ""
                    lvTempMsg = lvTempMsg & lrItem.Item("ItemName") & "#"
                    lvTempMsg = lvTempMsg & FormatFS(lrItem.Item("Qty") & "", "##0") & "#"
                    lvTempMsg = lvTempMsg & lrItem.Item("Remark") & ";"
                    moPrintForm.vsp.AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                    moPrintForm.AddFGLine(lvTempMsg)
                    lrItem.MoveNext()
                End While
            End If


            ' Covers lines with PriceType D, comparing what was charged with the menu's Price1.
            If chkPriceTypeD.Checked Then
                lvStep = ".76"
                vSQL = "Select TypeNo, ItemName, PriceCap , sum(qty) as SumQty , sum(Amt) as SumAmt from OrderI "
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   and PriceType = 'D' "
                vSQL = vSQL & " Group by TypeNo, ItemName, PriceCap "
                vSQL = vSQL & " order by TypeNo, ItemName, PriceCap "
                lrItem = goFC.Execute(vSQL, 0)
                lvPriceDiff = 0 : lvSumPriceDiff = 0
                .FontSize = 9 : .FontBold = False
                If Not lrItem.EOF Then
                    lvStep = ".77"
                    .Paragraph = "" : moPrintForm.AddFGLine("")
                    lvFormat = "<1900#>450#>1020;" : lvFormat1 = _T(" 品 項#數#金額/差價;", "")

                    If chkPriceTypeD.Checked Then
                        .AddTable(lvFormat, "", lvFormat1)
                        moPrintForm.AddFGLine(lvFormat1)
                    End If
                End If
                lvItemTotal = 0 : lvCntTotal = 0
                While Not lrItem.EOF
                    lvStep = ".78"
                    lvName = lrItem.Item("ItemName") & ""
                    lvCnt = ValFS(lrItem.Item("SumQty") & "")
                    lvAmt = ValFS(lrItem.Item("SumAmt") & "")
                    lvTypeNo = ValFS(lrItem.Item("TypeNo") & "")
                    ' Rows with zero quantity are skipped, and so are items whose menu entry has
                    ' OpenCode = Y; neither enters the totals. Items missing from MENUITEM still
                    ' print, with a difference of 0.
                    If lvCnt = 0 Then GoTo L83
                    vSQL = "Select Price1, OpenCode from menuitem where itemname = " & QuotStr(lvName, False)
                    vSQL = vSQL & " And TypeNo = " & ValFS(lvTypeNo)
                    lrItem2 = goFC.Execute(vSQL, 0)
                    If lrItem2.EOF Then
                        lvPriceDiff = 0
                    Else
                        If lrItem2.Item("OpenCode") & "" = "Y" Then GoTo L83
                        ' The difference is Price1 times quantity minus the amount; for example,
                        ' 120 × 3 - 300 = 60.
                        lvPriceDiff = ValFS(lrItem2.Item("Price1") & "") * lvCnt - lvAmt
                    End If
                    lvSumPriceDiff = lvSumPriceDiff + ValFS(lvPriceDiff)

                    If chkPriceTypeD.Checked Then
                        lvTempMsg = ""
                        lvTempMsg = lvTempMsg & lvName & "-" & lrItem.Item("PriceCap") & "#"
                        lvTempMsg = lvTempMsg & lvCnt & "#"
                        lvTempMsg = lvTempMsg & lvAmt & "(" & lvPriceDiff & ");"
                        .AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                        moPrintForm.AddFGLine(lvTempMsg)
                    End If
                    lvItemTotal = lvItemTotal + lvAmt
                    lvCntTotal = lvCntTotal + lvCnt
L83:
                    lrItem.MoveNext()
                End While
                lvTempMsg = ""
                lvTempMsg = lvTempMsg & "合計" & "#"
                lvTempMsg = lvTempMsg & lvCntTotal & "#"
                lvTempMsg = lvTempMsg & lvItemTotal & ";"
                .AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                moPrintForm.AddFGLine(lvTempMsg)
                lvStep = ".79"


                ' The summed price difference is printed only when nonzero, on vsp alone.
                If ValFS(lvSumPriceDiff) <> 0 Then
                    .CurrentY = .CurrentY + 100
                    .FontSize = 10 : .FontBold = True
                    lvTempMsg = _T("單項折扣總價差:", "") & lvSumPriceDiff
                    .Paragraph = lvTempMsg
                End If
            End If
            ' Counts quantities per department and price caption, leaving out item types A1 and
            ' T1, NI and empty departments, and lines without a check.
            If chkDeptTotalQty.Checked Then
                lvStep = ".80"
                .FontBold = False
                .Paragraph = ""
                .Paragraph = _T("統計部門數量", "")
                vSQL = "       Select RefKPType , PriceCap , sum(Qty) as Qty "
                vSQL = vSQL & "  From ORDERI"
                vSQL = vSQL & " Where OPdate = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   And ItemType <> 'A1'"
                vSQL = vSQL & "   And ItemType <> 'T1'"
                vSQL = vSQL & "   And Price > 0"
                vSQL = vSQL & "   And RefKPType <> 'NI'"
                vSQL = vSQL & "   And RefKPType <> ''"
                vSQL = vSQL & "   And RefCheckNo <> ''"
                vSQL = vSQL & "   Group by RefKPType , PriceCap"
                lrItem = goFC.Execute(vSQL, 0)
                If Not lrItem.EOF Then
                    lvFormat = "<1700#<800#>800;" : lvFormat1 = _T("部門#價別#數量;", "")
                    .AddTable(lvFormat, "", lvFormat1)
                    moPrintForm.AddFGLine(lvFormat1)
                End If

                While Not lrItem.EOF
                    lvType = lrItem("RefKPType")
                    If GetCodeDscp("KPTYPE", lvType, lvName, "", Nothing) = False Then
                        lvName = lvType & _T("部門", "")
                    Else
                        lvName = lvType & "-" & lvName
                    End If
                    lvTempMsg = ""
                    lvTempMsg = lvTempMsg & lvName & "#"
                    lvTempMsg = lvTempMsg & lrItem("PriceCap") & "#"
                    lvTempMsg = lvTempMsg & lrItem("Qty") & ";"
                    .AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                    moPrintForm.AddFGLine(lvTempMsg)
                    lrItem.MoveNext()
                End While

            End If

            lvStep = ".81"
            ' The item summary and the S1 summary exclude each other, and the item summary wins
            ' when both are set; the invoice summary is independent of them.
            If mvDailyReportItemSum = "Y" Then
                Call DailyReportItemSum(lvOPDate, "")
            ElseIf msDRCountS1 = "Y" Then
                Call DailyReportS1Sum(lvOPDate)
            End If
            If msDRInvoiceSum = "Y" Then
                Call DailyInvoiceSum(lvOPDate)
            End If

            lvStep = ".82"
            vSQL = "Select CardType, Count(InvNo) as SumQty, sum(InvAmt) as SumAmt "
            vSQL = vSQL & " From INVOICE "
            ' For the current operating day, invoices that have no OPDate yet are included as
            ' well.
            If lvOPDate = gOPDate Then
                vSQL = vSQL & " Where ( OPDate is NULL "
                vSQL = vSQL & "     OR OPDate  = " & goFC.QuotDate(lvOPDate) & " ) "  '105.12.15
            Else
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(lvOPDate)
            End If
            vSQL = vSQL & "   AND DelMark <> 'X' "
            vSQL = vSQL & "   AND CardType <> '' "
            vSQL = vSQL & "   GROUP By CardType  "
            lrItem = goFC.Execute(vSQL, 0)
            .FontBold = False
            .FontSize = 10
            lvFormat = "^1200#>600#>1100;" : lvFormat1 = _T("卡別#筆數#金額;", "")
            If lrItem.EOF Then
                lvStep = ".83"
                If gvInputCardType = "Y" Then
                    .Paragraph = "" : moPrintForm.AddFGLine("")
                End If

            Else
                .Paragraph = "" : moPrintForm.AddFGLine("")
                .AddTable(lvFormat, "", lvFormat1)
                moPrintForm.AddFGLine(lvFormat1)
                While Not lrItem.EOF
                    lvDelAmt2 = 0
                    lvExclCheckSQL = ""
                    lvCardType = lrItem("CardType") & ""
                    lvCnt = ValFS(lrItem("SumQty") & "")
                    lvAmt = ValFS(lrItem("SumAmt") & "")
                    ' The first adjustment covers invoices of this card type on checks with
                    ' PayType X, a nonzero PayAmt1 and an invoice equal to the check amount.
                    ' AdjustAmt is InvAmt minus PayAmt1, and those checks are added to the IA
                    ' exclusion list.
                    vSQL = "select i.InvNo, i.InvAmt, i.CheckNo"
                    vSQL = vSQL & " , o.PayType, (i.invamt - o.payamt1) as AdjustAmt "
                    vSQL = vSQL & " from invoice i Left Join OCHECK o"
                    vSQL = vSQL & "   on i.CheckNo = o.CheckNo"
                    vSQL = vSQL & " Where i.OPDate = " & goFC.QuotDate(lvOPDate)
                    vSQL = vSQL & "   and i.DelMark <> 'X'"
                    vSQL = vSQL & "   and i.CardType = " & QuotStr(lvCardType, False)
                    vSQL = vSQL & "   and o.paytype = 'X' "
                    vSQL = vSQL & "   and o.PayAmt1 <> 0 "
                    vSQL = vSQL & "   and i.invamt = o.checkamt "
                    vSQL = vSQL & "   and i.invamt > 0 "
                    lrItem2 = goFC.Execute(vSQL, 0)
                    lvDOAdjustAmt = 0
                    While Not lrItem2.EOF
                        lvDOAdjustAmt = lvDOAdjustAmt + ValFS(lrItem2("AdjustAmt") & "")
                        lvExclCheckSQL = lvExclCheckSQL & " and orderi.Refcheckno <> " & QuotStr(lrItem2("CheckNo") & "", False)
                        lrItem2.MoveNext()
                    End While
                    ' Checks with more than one invoice are excluded from the IA adjustment
                    ' too. lvExclCheckSQL is reset for each card type, and every piece starts with
                    ' " and " because it is appended to the subquery's WHERE.
                    vSQL = "select checkno"
                    vSQL = vSQL & " From invoice"
                    vSQL = vSQL & " where opdate = " & goFC.QuotDate(lvOPDate)
                    vSQL = vSQL & " and DelMark <> 'X' "
                    vSQL = vSQL & " Group By CheckNo"
                    vSQL = vSQL & " Having Count(CheckNo) > 1"
                    lrItem2 = goFC.Execute(vSQL, 0)
                    While Not lrItem2.EOF
                        lvExclCheckSQL = lvExclCheckSQL & " and orderi.Refcheckno <> " & QuotStr(lrItem2("CheckNo") & "", False)
                        lrItem2.MoveNext()
                    End While
                    lvStep = ".85"
                    ' The IA adjustment covers invoice minus PayAmt1 for checks that had IA lines
                    ' ordered that day, except the checks excluded above.
                    vSQL = "select  sum(i.invamt - o.payamt1) as AdjustAmt "
                    vSQL = vSQL & " from invoice i Left Join OCHECK o"
                    vSQL = vSQL & "   on i.CheckNo = o.CheckNo"
                    vSQL = vSQL & " Where i.INVDate = " & QuotDate(lvOPDate)
                    vSQL = vSQL & "   and i.DelMark <> 'X'"
                    vSQL = vSQL & "   and i.CardType = " & QuotStr(lvCardType, False)
                    vSQL = vSQL & "   and o.BillTime <> '' "
                    vSQL = vSQL & "   and o.PayAmt1 <> 0 "
                    vSQL = vSQL & "   and i.invamt > 0 "

                    vSQL = vSQL & " and i.checkno in ( "

                    vSQL = vSQL & " select distinct refcheckno from orderi "
                    vSQL = vSQL & "  left join ocheck"
                    vSQL = vSQL & "    on orderi.refcheckno = ocheck.checkno"
                    vSQL = vSQL & " where orderi.orderdate = " & QuotDate(lvOPDate)
                    vSQL = vSQL & " and orderi.itemtype = 'IA'"

                    If lvExclCheckSQL <> "" Then
                        vSQL = vSQL & lvExclCheckSQL
                    End If
                    vSQL = vSQL & ")"

                    lrItem2 = goFC.Execute(vSQL, 0)
                    lvDelAmt2 = 0
                    If Not lrItem2.EOF Then lvDelAmt2 = ValFS(lrItem2("Adjustamt") & "")

                    ' The printed amount is the card total less both adjustments; for example,
                    ' 12000 - 1000 - 500 = 10500.
                    lvTempMsg = lvCardType & "#"
                    lvTempMsg = lvTempMsg & lvCnt & "#"
                    lvTempMsg = lvTempMsg & FormatFS(lvAmt - lvDOAdjustAmt - lvDelAmt2, "#,##0") & ";"
                    moPrintForm.vsp.AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                    moPrintForm.AddFGLine(lvTempMsg)
                    lrItem.MoveNext()
                End While
                lvStep = ".86"
                ' Invoices with no card type whose remark is 信用卡 or starts with C/N: are shown as
                ' N/A when their count is positive.
                vSQL = "Select Count(InvNo) as SumQty, sum(InvAmt) as SumAmt "
                vSQL = vSQL & " From INVOICE "
                If lvOPDate = gOPDate Then
                    vSQL = vSQL & " Where ( OPDate is NULL "
                    vSQL = vSQL & "     OR OPDate  = " & goFC.QuotDate(lvOPDate) & " ) "   '105.12.15
                Else
                    vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(lvOPDate)
                End If
                vSQL = vSQL & "   AND DelMark <> 'X' "
                vSQL = vSQL & "   AND CardType = '' "
                vSQL = vSQL & "   AND ( Remark = " & QuotStr(_T("信用卡", ""), False) & " or substring(Remark, 1, 4) = 'C/N:' ) "

                lrItem2 = goFC.Execute(vSQL, 0)
                If Not lrItem2.EOF Then
                    lvCardType = "N/A"
                    lvCnt = ValFS(lrItem2("SumQty") & "")
                    lvAmt = ValFS(lrItem2("SumAmt") & "")
                    If lvCnt > 0 Then
                        lvTempMsg = lvCardType & "#"
                        lvTempMsg = lvTempMsg & lvCnt & "#"
                        lvTempMsg = lvTempMsg & FormatFS(lvAmt, "#,##0") & ";"
                        moPrintForm.vsp.AddTable(lvFormat, lvFormat1, lvTempMsg, "", "", True)
                        moPrintForm.AddFGLine(lvTempMsg)
                    End If


                End If

            End If
            lvStep = ".87"
            lvBillAmt = 0 : lvBillDiscount = 0
            lvPercent = 0 : lvCheckAmt = 0
            lvCheckNo = "" : lvRemark2 = "" : lvCheckDiscPct = ""

            ' A missing RPT_CheckDiscount counts as empty, and the section runs only for values
            ' from just above 0 up to 99.
            If goFC.GetParamValue("RPT_CheckDiscount", lvCheckDiscPct) = False Then lvCheckDiscPct = ""

            ' lvDiscPercent is the share left after the threshold. A parameter of 20 gives 0.8, so
            ' checks whose discount is more than 20% of OrderAmt are listed.
            If ValFS(lvCheckDiscPct) > 0 And ValFS(lvCheckDiscPct) <= 99 Then    '105.06.01
                lvDiscPercent = 1 - (ValFS(lvCheckDiscPct) / 100)    '105.06.01
                .CurrentY = .CurrentY + 100

                vSQL = ""
                vSQL = vSQL & "SELECT *  "
                vSQL = vSQL & " From OCHECK"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(pvOPDate)
                vSQL = vSQL & "   AND BillTime <> '' "
                vSQL = vSQL & "   AND Discount > 0 "
                vSQL = vSQL & "   AND OrderAmt > 0 "
                lrItem = goFC.Execute(vSQL, 0)

                lvFormat = "<1300#600>#800>#<600;" : lvFormat1 = _T("帳單號#折扣#結帳#折數;", "")

                lvHeadPrinted = ""

                While Not lrItem.EOF

                    lvBillAmt = ValFS(lrItem.Item("OrderAmt") & "")
                    lvBillDiscount = ValFS(lrItem.Item("Discount") & "")

                    lvCheckAmt = lrItem.Item("CheckAmt") & ""
                    lvCheckNo = lrItem.Item("CheckNo") & ""
                    lvRemark2 = lrItem.Item("Remark") & ""
                    lvPercent = 0

                    If lvBillAmt > 0 Then
                        lvPercent = lvBillDiscount / lvBillAmt
                        ' Example: a discount of 300 on an OrderAmt of 1000 gives 0.3, which is
                        ' above 1 - 0.8 = 0.2, so the check is listed.
                        If lvBillDiscount / lvBillAmt > 1 - lvDiscPercent Then

                            If lvHeadPrinted = "" Then
                                ' The header is added once, on the first listed check. These rows
                                ' go to vsp only, with no AddFGLine.
                                .AddTable(lvFormat, "", lvFormat1)
                                lvHeadPrinted = "Y"
                            End If

                            lvTempMsg = ""
                            lvTempMsg = lvTempMsg & lvCheckNo & "#"
                            lvTempMsg = lvTempMsg & lvBillDiscount & "#"
                            lvTempMsg = lvTempMsg & lvCheckAmt & "#"
                            lvTempMsg = lvTempMsg & lvRemark2 & ";"
                            .AddTable(lvFormat, "", lvTempMsg)
                        End If
                    End If
                    lrItem.MoveNext()
                End While
                lvStep = ".90"
            End If
            ' The cash count block prints only when the running executable is AP209 and
            ' msDRPrintCashCount is Y.
            If UCase(App.EXEName) = "AP209" And msDRPrintCashCount = "Y" Then
                .CurrentY = .CurrentY + 50
                PrintCashCount(lvCash)
            End If

            ' CheckCount uses the same filter as the average-per-check fallback at .38.
            vSQL = "Select count(*) as CheckCnt from ocheck "
            vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND BillTime <> '' "
            vSQL = vSQL & "   AND CheckAmt >= 0 "
            vSQL = vSQL & "   AND DelMark <> 'X' "
            lrItem = goFC.Execute(vSQL, 0)
            If lrItem.EOF Then
                muDaySum.CheckCount = 0
            Else
                muDaySum.CheckCount = ValFS(lrItem.Item("CheckCnt") & "")
            End If

            ' TblCount counts the billed orders with a check number, except tables whose names
            ' start with 收支 or 支出.
            vSQL = "Select count(*) as TblCnt from orderh h "
            vSQL = vSQL & " Where h.OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & "   AND h.BillTime <> '' "
            vSQL = vSQL & "   AND h.CheckNo <> '' "
            vSQL = vSQL & "   AND not (h.TblName like " & QuotStr(_T("收支", "") & "%", False) & ")"
            vSQL = vSQL & "   AND not (h.TblName like " & QuotStr(_T("支出", "") & "%", False) & ")"
            lrItem = goFC.Execute(vSQL, 0)
            If lrItem.EOF Then
                muDaySum.TblCount = 0
            Else
                muDaySum.TblCount = ValFS(lrItem.Item("TblCnt") & "")
            End If
            muDaySum.POSID = gPOSID
            muDaySum.UserID = gUserID
            lvStep = ".91"
            ' GetSetting reads IDMENUTITLE from the application's registry settings; either branch
            ' of the test ends the procedure.
            lvMenuTitle = GetSetting("SYS", "ID", "IDMENUTITLE")
            If lvMenuTitle <> "APClient" Then Exit Sub

        End With
ExitSub:
        On Error Resume Next
        Exit Sub
ErrHand:
        ' ErrorProc receives the name with the stage marker, for example "DailySummary.43". Resume
        ' Next then continues with the next statement, so the later stages run with whatever
        ' values the failed stage left.
        ErrorProc("DailySummary" & lvStep)
        Resume Next
    End Sub
End Class
