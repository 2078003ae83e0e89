' Builds a daily payment summary for one operating date, sized for a 58mm print layout, from the
' bills in OCHECK and related rows in INVOICE, ORDERI, xxCODE and xxAPLog. A single pass over the
' date's bills in CheckNo order builds per-payment-type counts and amounts, and optionally lists
' deleted or changed bills. Later aggregate queries then add rows for other pay types, the voucher
' total, the grand total, discount groupings and log entries. Each printed row goes both to
' moPrintForm.vsp through AddTable and to moPrintForm.AddFGLine, while fgSlip and the text buffer
' mvAR01SendBuf get their own copies of the totals. The query text is built in vSQL, and a
' parameter-driven footer ends the output.
Imports C1.Win.C1FlexGrid.Classic
Imports ADODB

Partial Public Class fmAP301
    Inherits System.Windows.Forms.Form

#Region "Dim"
#End Region

#Region "Function"

    ''' <summary>
    ''' pvOPDate is the operating date used in every date filter through goFC.QuotDate, and again as
    ''' YYYYMMDD text to find the log entries at the end.
    ''' </summary>
    Private Sub PrintPaySum58mm(ByVal pvOPDate As Object, ByVal pvStoreID As Object)
        ' Any runtime error, including a failed query, goes to ErrorHandler, which reports it and
        ' leaves, so nothing after the failing step is printed.
        On Error GoTo ErrorHandler

        Dim rsQuot As FitsRS
        Dim rs As FitsRS

        Dim is_colFmt As String
        Dim is_header As String = ""
        Dim is_data As String = ""
        Dim is_BillTime As String
        Dim is_footer As String
        Dim is_line As Object

        Dim idc_CheckAmt As Decimal = 0
        Dim idc_CashAmt As Decimal = 0
        Dim iobj_CheckDate As String
        Dim iln_ChgCnt As Object
        Dim iobj_checkno As String
        Dim iobj_sumnum As Integer

        Dim ln_CashCnt As Object
        Dim ln_OtherCnt As Object
        Dim ln_Pay1Cnt As Object
        Dim ln_Pay2Cnt As Object
        Dim ln_Pay3Cnt As Object
        Dim ln_Pay4Cnt As Object
        Dim ln_SplitCnt As Object
        Dim iobj_CustTotal As Integer
        Dim ln_SumInvAmt As Decimal = 0
        Dim iobj_delmark As Object
        Dim idc_Discount As Decimal = 0
        Dim idc_TotDiscount As Object
        Dim li_dcnt As Object
        Dim is_PayType As String = ""
        Dim iobj_OPDate As Object
        Dim iln_OrderAmt As Decimal = 0
        Dim idc_PayAmt1 As Decimal = 0
        Dim idc_PayAmt2 As Decimal = 0
        Dim idc_PayAmt3 As Decimal = 0
        Dim idc_PayAmt4 As Decimal = 0
        Dim is_PayTypeCode As String = ""
        Dim iobj_NIAmt As Object
        Dim iobj_SumNIAmt As Object
        Dim ln_PayTypeAmt As Decimal = 0
        Dim is_Remark As String = ""
        Dim idc_Service As Decimal = 0
        Dim idc_Tax As Decimal = 0

        ' These running totals count only bills without DelMark "X", because deleted bills jump to
        ' Continue_Next before reaching the sums; all_pay1 to all_pay4 hold the amount credited to
        ' payment types 1 to 4.
        Dim idc_SumCheckAmt As Decimal = 0
        Dim idc_SumCashAmt As Decimal = 0
        Dim ii_MealNum As Integer = 0
        Dim idc_SumDiscount As Decimal = 0
        Dim iobj_SumOrderAmt As Decimal = 0
        Dim idc_SumOtherPay As Decimal = 0
        Dim all_pay1 As Decimal = 0
        Dim all_pay2 As Decimal = 0
        Dim all_pay3 As Decimal = 0
        Dim all_pay4 As Decimal = 0
        Dim idc_SumService As Decimal = 0
        Dim idc_SumTax As Decimal = 0

        Dim iobj_ExpenseCnt As Object
        Dim iobj_SumExpense As Object
        Dim iobj_NAmt As Object
        Dim is_payid As Object
        Dim is_ProgID As Object
        Dim lobj_MenuTitle As Object

        Dim is_WriteSlip As String = ""
        ' The WriteSlip value is upper-cased so the later comparison with "HOLA" ignores case;
        ' when the parameter is missing it stays empty and split bills add to the per-type counts
        ' no more.
        If Not goFC.GetParamValue("WriteSlip", is_WriteSlip) Then
            is_WriteSlip = ""
        Else
            is_WriteSlip = UCase(is_WriteSlip)
        End If

        ' ====================================================

        '找出帳單資料
        iobj_OPDate = pvOPDate
        ' Only OCHECK rows for the date with a non-empty BillTime are read, and PayTypeAmt is
        ' worked out by the database as CheckAmt minus CashAmt; the CheckNo order sets the order
        ' of the change rows.
        vSQL = " SELECT  CheckNo, BillTime, CheckDate "
        vSQL = vSQL & ", OrderAmt, CustTotal, CheckAmt, CashAmt "
        vSQL = vSQL & ",  PayAmt1, PayAmt2, PayAmt3, PayAmt4 "
        vSQL = vSQL & ", Service,Discount,Tax,PayType "
        vSQL = vSQL & ", (CheckAmt-CashAmt) as PayTypeAmt, Remark, DelMark "
        vSQL = vSQL & "  From OCHECK "
        vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(iobj_OPDate)
        vSQL = vSQL & "   AND BillTime <> ''"
        vSQL = vSQL & "  ORDER BY CheckNo "
        rsQuot = goFC.Execute(vSQL, 0)

        ' An empty result ends the method only for a date other than gOPDate; for gOPDate the
        ' summary still prints, with every total at zero.
        If rsQuot.EOF Then
            If iobj_OPDate <> gOPDate Then
                GoTo EXIT_PROC
            End If
        End If

        ' Clean all variables
        iobj_NIAmt = 0
        iobj_SumNIAmt = 0
        ln_CashCnt = 0
        ln_SplitCnt = 0
        ln_OtherCnt = 0
        ln_Pay1Cnt = 0
        ln_Pay2Cnt = 0
        ln_Pay3Cnt = 0
        ln_Pay4Cnt = 0
        '--
        all_pay1 = 0
        all_pay2 = 0
        all_pay3 = 0
        all_pay4 = 0
        ln_SumInvAmt = 0
        '---
        iln_ChgCnt = 0
        li_dcnt = 0
        idc_TotDiscount = 0
        '-----
        is_colFmt = "<1600#>1100;"
        is_header = _T("帳單異動#備 註;", "")

        Do While Not rsQuot.EOF
            is_BillTime = rsQuot!BillTime & ""
            iobj_checkno = rsQuot!CheckNo & ""
            ' Appending "" to each field turns a database Null into an empty string before ValFS
            ' converts it, so a missing value never reaches ValFS as Null.
            iobj_CustTotal = ValFS(rsQuot!CustTotal & "")
            iobj_CheckDate = rsQuot!CheckDate & ""
            iln_OrderAmt = ValFS(rsQuot!OrderAmt & "")
            idc_Service = ValFS(rsQuot!Service & "")
            idc_Discount = ValFS(rsQuot!Discount & "")
            idc_Tax = ValFS(rsQuot!Tax & "")
            idc_CheckAmt = ValFS(rsQuot!CheckAmt & "")
            idc_CashAmt = ValFS(rsQuot!CashAmt & "")
            idc_PayAmt1 = ValFS(rsQuot!PayAmt1 & "")
            idc_PayAmt2 = ValFS(rsQuot!PayAmt2 & "")
            idc_PayAmt3 = ValFS(rsQuot!PayAmt3 & "")
            idc_PayAmt4 = ValFS(rsQuot!PayAmt4 & "")
            is_PayTypeCode = rsQuot!PayType & ""
            iobj_delmark = rsQuot!DelMark & ""
            ' The discount count and total are taken before the DelMark test, so deleted bills are
            ' included here although they are left out of every other total.
            If idc_Discount <> 0 Then
                idc_TotDiscount = idc_TotDiscount + idc_Discount
                li_dcnt = li_dcnt + 1
            End If
            is_PayType = "" '20120211 modify for PayType like "1+1000", "2" etc
            ' An empty or "-" code leaves the description blank; any other code is looked up in
            ' xxCODE and keeps a blank description when no row matches.
            If is_PayTypeCode = "" Or is_PayTypeCode = "-" Then
            Else
                '20121005 modify to deal with ppn like "2+1000" or "18" etc.
                vSQL = "SELECT * FROM xxCODE "
                ' On Postgres the CodeType column is upper-cased before it is compared with
                ' 'PAYTYPE', so its stored case does not matter there; other engines compare it
                ' with 'PayType' directly.
                If goFC.Dscp = DBType.Postgres Then
                    vSQL = vSQL & " WHERE upper(CodeType) = 'PAYTYPE' "
                Else
                    vSQL = vSQL & " WHERE CodeType = 'PayType' "
                End If
                vSQL = vSQL & "   AND Code = " & QuotStr(is_PayTypeCode, False)
                rs = goFC.Execute(vSQL, 0)
                If Not rs.EOF Then
                    is_PayType = rs!Dscp & ""
                End If
                'End 20121005
            End If
            ln_PayTypeAmt = ValFS(rsQuot!PayTypeAmt & "")
            is_Remark = rsQuot!Remark & ""

            '0519 找出發票金額
            vSQL = "SELECT * FROM INVOICE "
            ' Only invoices with an empty DelMark add to ln_SumInvAmt, but every invoice number is
            ' appended to is_Remark. For example, Remark "VIP" with invoices A1 and A2 becomes
            ' "VIP", newline, "/A1", newline, "/A2"; an empty Remark gives "/A1" first, since the
            ' string is empty only for the first append.
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(iobj_checkno, False)
            rs = goFC.Execute(vSQL, 0)
            Do While Not rs.EOF
                If rs!DelMark & "" = "" Then
                    ln_SumInvAmt = ln_SumInvAmt + ValFS(rs!InvAmt & "")
                End If
                If is_Remark <> "" Then
                    is_Remark = is_Remark & vbNewLine & "/" & rs!InvNo
                Else
                    is_Remark = is_Remark & "/" & rs!InvNo
                End If
                rs.MoveNext()
            Loop
            '==========================================
            If chkTotalOnly.Checked Then
                If iobj_delmark = "X" Then
                    If Not chkNoCheckUpdList.Checked Then
                        ' The void text is shown only when the stored Remark begins with 作廢; an
                        ' empty Remark now begins with "/" from the invoice numbers, so such a
                        ' bill is shown with the 取消 text.
                        If LeftFS(is_Remark, 2) = _T("作廢", "") Then
                            is_data = iobj_checkno & "#" & _T("作廢", "") & ";"
                        Else
                            is_data = iobj_checkno & "#" & _T("取消", "") & ";"
                        End If
                        ' 20151208 列印取消的帳單要顯示
                        If iln_ChgCnt = 0 Then
                            moPrintForm.vsp.AddTable(is_colFmt, is_header, is_data)
                            moPrintForm.AddFGLine(is_data)
                        Else
                            moPrintForm.vsp.AddTable(is_colFmt, is_header, is_data, "", "", True)
                            moPrintForm.AddFGLine(is_data)
                        End If
                    End If
                    iln_ChgCnt = iln_ChgCnt + 1
                    ' A deleted bill is counted as a change and then skips every total.
                    GoTo Continue_Next
                End If
                ' A check number 12 characters long that contains a dash, such as "ABCDEFGH-123",
                ' is listed with its CheckAmt and counted as a change, but unlike a deleted bill
                ' it still falls through to the totals below.
                If Len(iobj_checkno) = 12 And InStr(1, iobj_checkno, "-") > 0 Then
                    If Not chkNoCheckUpdList.Checked Then
                        is_data = iobj_checkno & "#" & CStr(idc_CheckAmt) & ";"
                        If iln_ChgCnt = 0 Then
                            moPrintForm.vsp.AddTable(is_colFmt, is_header, is_data)
                            moPrintForm.AddFGLine(is_data)
                        Else
                            moPrintForm.vsp.AddTable(is_colFmt, is_header, is_data, "", "", True)
                            moPrintForm.AddFGLine(is_data)
                        End If
                    End If
                    iln_ChgCnt = iln_ChgCnt + 1
                End If
            End If
            ' This test repeats the deleted-bill skip for the case where chkTotalOnly is off, so
            ' deleted bills never reach the totals.
            If iobj_delmark = "X" Then
                GoTo Continue_Next
            End If

            iobj_sumnum = iobj_sumnum + 1

            iobj_SumOrderAmt = iobj_SumOrderAmt + iln_OrderAmt

            ii_MealNum = ii_MealNum + iobj_CustTotal
            idc_SumCheckAmt = idc_SumCheckAmt + idc_CheckAmt
            idc_SumCashAmt = idc_SumCashAmt + idc_CashAmt
            idc_SumService = idc_SumService + idc_Service
            idc_SumDiscount = idc_SumDiscount + idc_Discount
            idc_SumTax = idc_SumTax + idc_Tax
            ' With chkPayType3NI on, the NI amount is the sum of this bill's ORDERI Amt values
            ' marked RefKPType 'NI', capped at PayAmt3. For example, NI items of 500 on a bill
            ' with PayAmt3 of 300 add 300 to iobj_SumNIAmt.
            If chkPayType3NI.Checked Then
                vSQL = "Select Sum(Amt) as SumAmt From Orderi"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(iobj_OPDate)
                vSQL = vSQL & "   AND RefCheckNo = " & QuotStr(iobj_checkno, False)
                vSQL = vSQL & "   AND RefKPType = 'NI' "
                rs = goFC.Execute(vSQL, 0)

                iobj_NIAmt = ValFS(rs!SumAmt & "")

                If iobj_NIAmt > idc_PayAmt3 Then
                    iobj_NIAmt = idc_PayAmt3
                End If
                iobj_SumNIAmt = iobj_SumNIAmt + iobj_NIAmt

            End If

            ' "" is a cash-only bill, counted only when cash is above zero. Codes "1" to "4"
            ' credit the non-cash part, CheckAmt minus CashAmt, to that type. "X" is a split bill
            ' whose PayAmt1 to PayAmt4 go to their own types. Any other code goes to idc_SumOtherPay
            ' and ln_OtherCnt.
            Select Case is_PayTypeCode
                Case ""
                    If idc_CashAmt > 0 Then
                        ln_CashCnt = ln_CashCnt + 1
                    End If

                ' For example, CheckAmt 1000 and CashAmt 200 under code "1" add 800 to all_pay1
                ' and 1 to ln_Pay1Cnt; the 200 was already added to idc_SumCashAmt above.
                Case "1"
                    all_pay1 = all_pay1 + (idc_CheckAmt - idc_CashAmt)
                    ln_Pay1Cnt = ln_Pay1Cnt + 1

                Case "2"
                    all_pay2 = all_pay2 + (idc_CheckAmt - idc_CashAmt)
                    ln_Pay2Cnt = ln_Pay2Cnt + 1

                Case "3"
                    all_pay3 = all_pay3 + (idc_CheckAmt - idc_CashAmt)
                    ln_Pay3Cnt = ln_Pay3Cnt + 1

                Case "4"
                    all_pay4 = all_pay4 + (idc_CheckAmt - idc_CashAmt)
                    ln_Pay4Cnt = ln_Pay4Cnt + 1

                ' A split bill is counted once in ln_SplitCnt; the per-type counts rise only under
                ' WriteSlip HOLA, and then only for the parts above zero.
                Case "X"
                    all_pay1 = all_pay1 + idc_PayAmt1
                    all_pay2 = all_pay2 + idc_PayAmt2
                    all_pay3 = all_pay3 + idc_PayAmt3
                    all_pay4 = all_pay4 + idc_PayAmt4

                    ln_SplitCnt = ln_SplitCnt + 1

                    If is_WriteSlip = "HOLA" Then
                        ' Under HOLA a single split bill can raise several counts: cash 100 with
                        ' PayAmt2 400 adds one each to ln_CashCnt, ln_Pay2Cnt and ln_SplitCnt.
                        If idc_CashAmt > 0 Then
                            ln_CashCnt = ln_CashCnt + 1
                        End If
                        If idc_PayAmt1 > 0 Then
                            ln_Pay1Cnt = ln_Pay1Cnt + 1
                        End If
                        If idc_PayAmt2 > 0 Then
                            ln_Pay2Cnt = ln_Pay2Cnt + 1
                        End If
                        If idc_PayAmt3 > 0 Then
                            ln_Pay3Cnt = ln_Pay3Cnt + 1
                        End If
                        If idc_PayAmt4 > 0 Then
                            ln_Pay4Cnt = ln_Pay4Cnt + 1
                        End If
                    End If
                Case Else
                    idc_SumOtherPay = idc_SumOtherPay + (idc_CheckAmt - idc_CashAmt)
                    ln_OtherCnt = ln_OtherCnt + 1
            End Select
            '----------------------------------------------------------------------------------------------------

            If Not is_PayTypeCode = "" And idc_CashAmt > 0 Then
                If idc_CashAmt > 0 Then
                    is_PayType = is_PayType & _T("+現金", "") & CStr(idc_CashAmt)
                End If
            End If

' Deleted bills jump here, so they skip every sum while the cursor still moves on to the next
' bill.
Continue_Next:
            rsQuot.MoveNext()
        Loop
        '============== print sum
        '筆數(count)
        If iln_ChgCnt > 0 Then
            ' The change count goes only into mvAR01SendBuf, followed by an empty line, and not
            ' onto the printed page.
            is_line = " *" & _T("帳單異動筆數", "") & ": " & iln_ChgCnt & vbNewLine
            mvAR01SendBuf = mvAR01SendBuf & is_line & vbNewLine
        End If

        With moPrintForm.vsp

            .TextAlign = 6
            iobj_SumExpense = 0

            'Find Total of The Expense
            vSQL = "SELECT Count(i.ItemName) as CountExpense, Sum(i.Amt) as SumExpense "
            vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c ON i.Refcheckno = c.checkno "
            vSQL = vSQL & "  Where i.OPDate = " & goFC.QuotDate(iobj_OPDate)
            vSQL = vSQL & "  AND i.ItemName like " & QuotStr(_T("支出", "") & "%", False)
            vSQL = vSQL & "  AND c.BillTime <> '' "
            rsQuot = goFC.Execute(vSQL, 0)
            If Not rsQuot.EOF Then
                iobj_ExpenseCnt = ValFS(rsQuot!CountExpense & "")
                iobj_SumExpense = ValFS(rsQuot!SumExpense & "")
            End If

            If iobj_SumExpense <> 0 Then
            End If
            '-------------------------------------------------------------
            'Print sum by PayType
            '-----------------------------------------------------------------------------
            .FontSize = 10
            .FontBold = True
            '-------------------------------
            .CurrentY = .CurrentY + 100
            moPrintForm.AddFGLine("")
            .TextAlign = 6

            Dim ls_pt1 As String = ""
            Dim ls_pt2 As String = ""
            Dim ls_pt3 As String = ""
            Dim ls_pt4 As String = ""
            ' The four labels used below come from getMainPayType; a type's row is hidden only
            ' when its label is empty and both its count and its amount are zero.
            getMainPayType(ls_pt1, ls_pt2, ls_pt3, ls_pt4)

            ' The summary rows have three cells: name, count with the 筆 suffix, and the amount
            ' formatted with gAmtFmt.
            is_colFmt = "<1100#>700#>900;"
            ' The cash row is always printed, even when the count and the amount are zero.
            is_line = _T("收銀現金", "") & "#" & ln_CashCnt & _T("筆", "") & "#" & FormatFS(idc_SumCashAmt, gAmtFmt)
            .AddTable(is_colFmt, "", is_line & ";")
            moPrintForm.AddFGLine(is_line)

            ' A labelled type with no bills still prints, showing a count of 0 and a zero amount;
            ' an unlabelled type with an amount prints with an empty name.
            If ln_Pay1Cnt = 0 And all_pay1 = 0 And ls_pt1 = "" Then
            Else
                is_line = ls_pt1 & "#" & ln_Pay1Cnt & _T("筆", "") & "#" & FormatFS(all_pay1, gAmtFmt)
                .AddTable(is_colFmt, "", is_line & ";")
                moPrintForm.AddFGLine(is_line)
            End If
            If ln_Pay2Cnt = 0 And all_pay2 = 0 And ls_pt2 = "" Then
            Else
                is_line = ls_pt2 & "#" & ln_Pay2Cnt & _T("筆", "") & "#" & FormatFS(all_pay2, gAmtFmt)
                .AddTable(is_colFmt, "", is_line & ";")
                moPrintForm.AddFGLine(is_line)
            End If
            If ln_Pay3Cnt = 0 And all_pay3 = 0 And ls_pt3 = "" Then
            Else
                is_line = ls_pt3 & "#" & ln_Pay3Cnt & _T("筆", "") & "#" & FormatFS(all_pay3, gAmtFmt)
                .AddTable(is_colFmt, "", is_line & ";")
                moPrintForm.AddFGLine(is_line)
            End If
            If ln_Pay4Cnt = 0 And all_pay4 = 0 And ls_pt4 = "" Then
            Else
                is_line = ls_pt4 & "#" & ln_Pay4Cnt & _T("筆", "") & "#" & FormatFS(all_pay4, gAmtFmt)
                .AddTable(is_colFmt, "", is_line & ";")
                moPrintForm.AddFGLine(is_line)
            End If

            ' The split row shows only the count, because split amounts were already spread into
            ' all_pay1 to all_pay4.
            If ln_SplitCnt > 0 Then
                is_line = "複式" & ln_SplitCnt & _T("筆", "") & "##"
                .AddTable(is_colFmt, "", is_line & ";")
                moPrintForm.AddFGLine(is_line)
            End If

            ' Other codes are queried again from OCHECK, grouped by PayType, leaving out empty,
            ' "1" to "4", "X" and deleted bills, so each remaining code, "-" included, gets its
            ' own row with its count and its sum of CheckAmt minus CashAmt.
            If ln_OtherCnt > 0 Then
                vSQL = "SELECT PayType, Count(*) as CountPayType "
                vSQL = vSQL & "    , Sum(CheckAmt - CashAmt) as PayAmt "
                vSQL = vSQL & " From OCHECK"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(iobj_OPDate)
                vSQL = vSQL & "   AND BillTime <> ''"
                vSQL = vSQL & "   and PayType <> ''"
                vSQL = vSQL & "   and PayType <> '1'"
                vSQL = vSQL & "   and PayType <> '2'"
                vSQL = vSQL & "   and PayType <> '3'"
                vSQL = vSQL & "   and PayType <> '4'"
                vSQL = vSQL & "   and PayType <> 'X'"
                vSQL = vSQL & "   AND delmark <> 'X'"
                vSQL = vSQL & " group by paytype "
                vSQL = vSQL & " order by PayType"
                rsQuot = goFC.Execute(vSQL, 0)
                Do While Not rsQuot.EOF
                    is_PayTypeCode = rsQuot!PayType & ""
                    is_data = ""

                    If Not GetCodeDscp("PayType", is_PayTypeCode, is_PayType, "", Nothing) Then

                    Else
                        is_PayTypeCode = is_PayType & ""
                    End If

                    iobj_NAmt = rsQuot!PayAmt & ""

                    is_line = is_PayType & "#" & rsQuot!CountPayType & _T("筆", "") & "#" & FormatFS(iobj_NAmt, gAmtFmt)
                    .AddTable(is_colFmt, "", is_line & ";")
                    moPrintForm.AddFGLine(is_line)
                    rsQuot.MoveNext()
                Loop
            End If

            Dim iobj_Cnt As Integer = 0
            Dim iobj_TotAmt As Decimal = 0

            ' The voucher query sums qty as the count and Amt as the amount for ORDERI items whose
            ' name's first three characters are 振興券 and whose price is below zero, on non-deleted
            ' bills; the amount is negated, so an Amt sum of -1000 prints as 1000.
            vSQL = "SELECT sum(i.qty)  as CountPayIA, Sum(i.Amt) as TotalIAAmt "
            vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c ON i.Refcheckno = c.checkno "
            vSQL = vSQL & "  Where i.OPDate = " & goFC.QuotDate(iobj_OPDate)
            vSQL = vSQL & "  AND c.BillTime <> '' "
            vSQL = vSQL & "  AND c.delmark <> 'X' "
            vSQL = vSQL & "  AND Left(i.ItemName, 3) = '振興券' "
            vSQL = vSQL & "  AND i.price < 0 "
            rsQuot = goFC.Execute(vSQL, 0)
            If rsQuot.EOF Then
                iobj_Cnt = 0
                iobj_TotAmt = 0
            Else
                iobj_Cnt = ValFS(rsQuot!CountPayIA & "")
                iobj_TotAmt = ValFS(rsQuot!TotalIAAmt & "") * (-1)
            End If

            ' When gvCustApp is "YNK" the voucher figures are zeroed, so neither the voucher row
            ' nor its addition to the grand total happens.
            If gvCustApp = "YNK" Then
                iobj_Cnt = 0
                iobj_TotAmt = 0
            End If

            If iobj_TotAmt <> 0 Then
                is_line = "振興券#" & CStr(iobj_Cnt) & "張#" & FormatFS(iobj_TotAmt, gAmtFmt)
                .AddTable(is_colFmt, "", is_line & ";")
                moPrintForm.AddFGLine(is_line)
                ' The grand total is then the CheckAmt sum of non-deleted bills plus the voucher
                ' amount.
                idc_SumCheckAmt = idc_SumCheckAmt + iobj_TotAmt
            End If

            is_line = _T("結帳總額##", "") & FormatFS(idc_SumCheckAmt, gAmtFmt)
            .AddTable(is_colFmt, "", is_line & ";")
            moPrintForm.AddFGLine(is_line)

            ' Each fgSlip row is "D", a label and an amount separated by tabs; cash is always
            ' added, while a payment type is added only when its label is non-empty, even with a
            ' zero amount.
            fgSlip.AddItem("D" & vbTab & _T("現金收入", "") & vbTab & CStr(idc_SumCashAmt))
            If ls_pt1 <> "" Then
                fgSlip.AddItem("D" & vbTab & ls_pt1 & vbTab & CStr(ValFS(all_pay1)))
            End If
            If ls_pt2 <> "" Then
                fgSlip.AddItem("D" & vbTab & ls_pt2 & vbTab & CStr(ValFS(all_pay2)))
            End If
            If ls_pt3 <> "" Then
                fgSlip.AddItem("D" & vbTab & ls_pt3 & vbTab & CStr(ValFS(all_pay3)))
            End If
            If ls_pt4 <> "" Then
                fgSlip.AddItem("D" & vbTab & ls_pt4 & vbTab & CStr(ValFS(all_pay4)))
            End If

            ' The text buffer gets cash always, but a payment type only when its amount is above
            ' zero, whatever its label.
            is_line = "=>" & _T("現金收入", "") & ": " & CStr(idc_SumCashAmt)
            mvAR01SendBuf = mvAR01SendBuf & is_line & vbNewLine
            If ValFS(all_pay1) > 0 Then
                is_line = "=>" & ls_pt1 & ": " & CStr(all_pay1)
                mvAR01SendBuf = mvAR01SendBuf & is_line & vbNewLine
            End If
            If ValFS(all_pay2) > 0 Then
                is_line = "=>" & ls_pt2 & ": " & CStr(all_pay2)
                mvAR01SendBuf = mvAR01SendBuf & is_line & vbNewLine
            End If
            If ValFS(all_pay3) > 0 Then
                is_line = "=>" & ls_pt3 & ": " & CStr(all_pay3)
                mvAR01SendBuf = mvAR01SendBuf & is_line & vbNewLine
            End If
            If ValFS(all_pay4) > 0 Then
                is_line = "=>" & ls_pt4 & ": " & CStr(all_pay4)
                mvAR01SendBuf = mvAR01SendBuf & is_line & vbNewLine
            End If

            .CurrentY = .CurrentY + 100

            ' With chkSumByDiscType on, non-deleted bills are grouped by their stored Remark,
            ' without the invoice numbers appended above; groups whose CheckAmt sum is zero are
            ' skipped, and the header prints only when at least one group exists.
            If chkSumByDiscType.Checked Then

                vSQL = "SELECT Remark, Count(*) as CountRemark, Sum(CheckAmt) as SumCheckAmt "
                vSQL = vSQL & " From OCHECK"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(iobj_OPDate)
                vSQL = vSQL & "   AND BillTime <> '' "
                vSQL = vSQL & "   AND delmark <> 'X'"
                vSQL = vSQL & " GROUP BY Remark"
                vSQL = vSQL & " order By Remark"
                rs = goFC.Execute(vSQL, 0)

                If Not rs.EOF Then
                    .CurrentY = .CurrentY + 200
                    is_colFmt = "<1100#>800#>900;"
                    is_header = _T("折扣異動#筆數#業績;", "")
                    .AddTable(is_colFmt, "", is_header)
                    moPrintForm.AddFGLine(is_header)
                End If

                is_line = "<1100#>800#>900;"
                While Not rs.EOF
                    is_payid = rs("Remark") & ""
                    If ValFS(rs("sumCheckAmt") & "") = 0 Then
                        GoTo next_Discount
                    End If

                    is_data = ""
                    is_data = is_data & rs("Remark") & "#"
                    is_data = is_data & rs("CountRemark") & _T("筆", "") & "#"
                    is_data = is_data & FormatFS(ValFS(rs("sumCheckAmt") & ""), gAmtFmt) & ";"

                    .AddTable(is_colFmt, is_header, is_data, "", "", True)
                    moPrintForm.AddFGLine(is_data)

next_Discount:
                    rs.MoveNext()
                End While

                ' When any ORDERI item of the date has pricetype 'D', one row with an empty name
                ' first covers the bills with no such item, and then one row per pricecap covers
                ' the bills holding items with that pricecap; a bill with items under two
                ' pricecaps counts in both rows.
                vSQL = "select distinct pricecap from orderi "
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(iobj_OPDate)
                vSQL = vSQL & "   and pricetype = 'D' "
                vSQL = vSQL & " order by pricecap "
                rsQuot = goFC.Execute(vSQL, 0)

                If Not rsQuot.EOF Then
                    .CurrentY = .CurrentY + 200
                    is_colFmt = "<1100#>800#>900;"
                    is_header = _T("折價異動#筆數#業績;", "")
                    .AddTable(is_colFmt, "", is_header)
                    moPrintForm.AddFGLine(is_header)

                    vSQL = "SELECT Count(*) as CountRemark, Sum(CheckAmt) as SumCheckAmt "
                    vSQL = vSQL & " From OCHECK"
                    vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(iobj_OPDate)
                    vSQL = vSQL & "   AND BillTime <> '' "
                    vSQL = vSQL & "   AND delmark <> 'X'"
                    vSQL = vSQL & "   And checkno not in ( "
                    vSQL = vSQL & " select distinct refcheckno from orderi "
                    vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(iobj_OPDate)
                    vSQL = vSQL & "   and pricetype = 'D' "
                    vSQL = vSQL & " )"
                    ' The no-discount totals go into rs and not rsQuot, so rsQuot stays on its
                    ' first pricecap for the loop below; when no pricecap exists rsQuot is at EOF
                    ' and the loop does not run.
                    rs = goFC.Execute(vSQL, 0)

                    If ValFS(rs("sumCheckAmt") & "") = 0 Then
                    Else
                        is_data = ""
                        is_data = is_data & "#"
                        is_data = is_data & rs("CountRemark") & _T("筆#", "")
                        is_data = is_data & FormatFS(ValFS(rs("sumCheckAmt") & ""), gAmtFmt) & ";"
                        .AddTable(is_colFmt, is_header, is_data, "", "", True)
                        moPrintForm.AddFGLine(is_data)
                    End If
                End If

                '--------------------------------------------------------------------------------
                Do While Not rsQuot.EOF
                    is_PayTypeCode = rsQuot!PriceCap & ""
                    vSQL = "SELECT Count(*) as CountRemark, Sum(CheckAmt) as SumCheckAmt "
                    vSQL = vSQL & " From OCHECK"
                    vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(iobj_OPDate)
                    vSQL = vSQL & "   AND BillTime <> '' "
                    vSQL = vSQL & "   AND delmark <> 'X'"
                    vSQL = vSQL & "   And checkno in ( "
                    vSQL = vSQL & " select distinct refcheckno from orderi "
                    vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(iobj_OPDate)
                    vSQL = vSQL & "   and pricetype = 'D' "
                    vSQL = vSQL & "   and pricecap = " & QuotStr(is_PayTypeCode, False)
                    vSQL = vSQL & " )"
                    rs = goFC.Execute(vSQL, 0)
                    If ValFS(rs("sumCheckAmt") & "") = 0 Then
                    Else
                        is_data = ""
                        is_data = is_data & is_PayTypeCode & "#"
                        is_data = is_data & rs("CountRemark") & _T("筆", "") & "#"
                        is_data = is_data & FormatFS(ValFS(rs("sumCheckAmt") & ""), gAmtFmt) & ";"
                        .AddTable(is_colFmt, is_header, is_data, "", "", True)
                        moPrintForm.AddFGLine(is_data)
                    End If

                    rsQuot.MoveNext()
                Loop
            End If

            ' The log entries are the xxAPLog rows whose ProgID is the date as YYYYMMDD followed
            ' by "LOG", printed in FileDate order as ActionID and LogMsg, in non-bold type.
            is_ProgID = FormatFS(pvOPDate, "YYYYMMDD") & "LOG"
            vSQL = "Select * From xxAPLog"
            vSQL = vSQL & " Where ProgID = " & QuotStr(is_ProgID, False)
            vSQL = vSQL & " Order By FileDate "
            rs = goFC.Execute(vSQL, 0)
            If Not rs.EOF Then

                .CurrentY = .CurrentY + 200
                .FontSize = 10
                .FontBold = False

                is_colFmt = "<1400#<1300;"
                is_header = _T(" 異常記錄# 說 明;", "")
                .AddTable(is_colFmt, "", is_header)
                moPrintForm.AddFGLine(is_header)
                Do While Not rs.EOF

                    is_data = ""
                    is_data = is_data & rs("ActionID") & "#"
                    is_data = is_data & rs("LogMsg") & ";"

                    .AddTable(is_colFmt, is_header, is_data, "", "", True)
                    moPrintForm.AddFGLine(is_data)

                    rs.MoveNext()
                Loop
                .CurrentY = .CurrentY + 200
            End If

            is_footer = ""
            ' The Sign0301 footer is trimmed, and each literal backslash-n pair in it becomes a
            ' line break; an empty paragraph before it adds space above the bold size 11 text.
            If goFC.GetParamValue("Sign0301", is_footer) = False Then
                is_footer = ""
            Else
                is_footer = Trim(is_footer)
                is_footer = Replace(is_footer, "\n", vbNewLine)
            End If

            If is_footer <> "" Then
                .FontSize = 11
                .FontBold = True
                .Paragraph = ""
                is_data = is_footer
                .Paragraph = is_data
            End If

            .TextAlign = 6
        End With

        lobj_MenuTitle = GetSetting("SYS", "ID", "IDMENUTITLE", "")

' Resume Next here keeps an error on the way out from entering the handler again.
Exit_Proc:
        On Error Resume Next
        Exit Sub

ErrorHandler:
        ' ErrorProc is given the form and method name, and control then returns to Exit_Proc to
        ' leave.
        ErrorProc("fmAP301_PrintPaySum58mm")
        GoTo Exit_Proc
        Resume Next

    End Sub
#End Region

End Class
