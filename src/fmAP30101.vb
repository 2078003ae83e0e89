Imports C1.Win.C1FlexGrid.Classic
Imports ADODB

Partial Public Class fmAP301
    Inherits System.Windows.Forms.Form

#Region "Dim"
#End Region

#Region "Function"

    ''' <summary>
    ''' Prints the day-end payment summary for the operating date pvOPDate on the 58 mm layout,
    ''' fills fgSlip and appends a text summary to mvAR01SendBuf; any runtime error goes to
    ''' ErrorHandler, which logs it and leaves quietly.
    ''' </summary>
    Private Sub PrintPaySum58mm(ByVal pvOPDate As Object, ByVal pvStoreID As Object)
        On Error GoTo ErrorHandler

        Dim rsQuot As FitsRS
        Dim rs As FitsRS

        Dim is_header As String
        Dim is_format As String = ""
        Dim is_data As String = ""
        Dim is_BillTime As String
        Dim is_footer As String
        Dim is_msgbox As Object

        Dim idc_sumamt59 As Decimal = 0
        Dim idc_sumamt69 As Decimal = 0
        Dim iobj_SlipOffer As String
        Dim iln_sumnumfu As Object
        Dim iobj_checkno As String
        Dim iobj_sumnum As Integer

        Dim ln_sumamt4 As Object
        Dim ln_accu1 As Object
        Dim ln_daccu1 As Object
        Dim ln_daccu2 As Object
        Dim ln_daccu3 As Object
        Dim ln_daccu4 As Object
        Dim ln_dat4 As Object
        Dim iobj_Num As Integer
        Dim ln_SumInvAmt As Decimal = 0
        Dim iobj_delmark As Object
        Dim idc_Discount As Decimal = 0
        Dim idc_TotDiscount As Object
        Dim li_dcnt As Object
        Dim is_PayType As String = ""
        Dim iobj_billtime As Object
        Dim iln_ordernum As Decimal = 0
        Dim ser_pay1 As Decimal = 0
        Dim ser_pay2 As Decimal = 0
        Dim ser_pay3 As Decimal = 0
        Dim ser_pay4 As Decimal = 0
        Dim is_PayTypeChg As String = ""
        Dim iobj_pa64A As Object
        Dim iobj_sumpay3A As Object
        Dim ln_PayTypeAmt As Decimal = 0
        Dim is_Remark As String = ""
        Dim idc_Service As Decimal = 0
        Dim idc_Tax As Decimal = 0

        Dim idc_sumamt47 As Decimal = 0
        Dim idc_sumamt48 As Decimal = 0
        Dim ii_MealNum As Integer = 0
        Dim idc_SumDiscount As Decimal = 0
        Dim iobj_sumfu As Decimal = 0
        Dim idc_sumamt As Decimal = 0
        Dim all_pay1 As Decimal = 0
        Dim all_pay2 As Decimal = 0
        Dim all_pay3 As Decimal = 0
        Dim all_pay4 As Decimal = 0
        Dim idc_Pay3NI As Decimal = 0
        Dim idc_SumTax As Decimal = 0

        Dim iobj_InvAmt As Object
        Dim iobj_SumExpense As Object
        Dim iobj_NAmt As Object
        Dim is_payid As Object
        Dim is_ProgID As Object
        Dim lobj_SNo As Object

        Dim bIsTotalOnly As String = ""
        ' With no WriteSlip parameter the value is empty; it is upper-cased so the later "HOLA"
        ' check ignores case.
        If Not goFC.GetParamValue("WriteSlip", bIsTotalOnly) Then
            bIsTotalOnly = ""
        Else
            bIsTotalOnly = UCase(bIsTotalOnly)
        End If

        ' ====================================================

        '找出帳單資料
        iobj_billtime = pvOPDate
        vSQL = " SELECT  CheckNo, BillTime, CheckDate "
        vSQL = vSQL & ", OrderAmt, CustTotal, CheckAmt, CashAmt "
        vSQL = vSQL & ",  PayAmt1, PayAmt2, PayAmt3, PayAmt4 "
        vSQL = vSQL & ", Service,Discount,Tax,PayType "
        vSQL = vSQL & ", (CheckAmt-CashAmt) as PayTypeAmt, Remark, DelMark "
        vSQL = vSQL & "  From OCHECK "
        vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(iobj_billtime)
        ' Only bills with a BillTime are summarized; the later OCHECK queries repeat this filter
        ' so their figures cover the same bills.
        vSQL = vSQL & "   AND BillTime <> ''"
        vSQL = vSQL & "  ORDER BY CheckNo "
        rsQuot = goFC.Execute(vSQL, 0)

        ' With no bills, a past date ends here with nothing printed, but the current operating
        ' date gOPDate still prints a summary of zero counts.
        If rsQuot.EOF Then
            If iobj_billtime <> gOPDate Then
                GoTo EXIT_PROC
            End If
        End If

        ' Clean all variables
        iobj_pa64A = 0
        iobj_sumpay3A = 0
        ln_sumamt4 = 0
        ln_dat4 = 0
        ln_accu1 = 0
        ln_daccu1 = 0
        ln_daccu2 = 0
        ln_daccu3 = 0
        ln_daccu4 = 0
        '--
        all_pay1 = 0
        all_pay2 = 0
        all_pay3 = 0
        all_pay4 = 0
        ln_SumInvAmt = 0
        '---
        iln_sumnumfu = 0
        li_dcnt = 0
        idc_TotDiscount = 0
        '-----
        is_header = "<1600#>1100;"
        is_format = _T("帳單異動#備 註;", "")

        Do While Not rsQuot.EOF
            is_BillTime = rsQuot!BillTime & ""
            iobj_checkno = rsQuot!CheckNo & ""
            iobj_Num = ValFS(rsQuot!CustTotal & "")
            iobj_SlipOffer = rsQuot!CheckDate & ""
            iln_ordernum = ValFS(rsQuot!OrderAmt & "")
            idc_Service = ValFS(rsQuot!Service & "")
            idc_Discount = ValFS(rsQuot!Discount & "")
            idc_Tax = ValFS(rsQuot!Tax & "")
            idc_sumamt59 = ValFS(rsQuot!CheckAmt & "")
            idc_sumamt69 = ValFS(rsQuot!CashAmt & "")
            ser_pay1 = ValFS(rsQuot!PayAmt1 & "")
            ser_pay2 = ValFS(rsQuot!PayAmt2 & "")
            ser_pay3 = ValFS(rsQuot!PayAmt3 & "")
            ser_pay4 = ValFS(rsQuot!PayAmt4 & "")
            is_PayTypeChg = rsQuot!PayType & ""
            iobj_delmark = rsQuot!DelMark & ""
            ' Discounts are tallied here, before the cancelled-bill skip, so li_dcnt and
            ' idc_TotDiscount include cancelled bills, while idc_SumDiscount below does not.
            If idc_Discount <> 0 Then
                idc_TotDiscount = idc_TotDiscount + idc_Discount
                li_dcnt = li_dcnt + 1
            End If
            is_PayType = "" '20120211 modify for PayType like "1+1000", "2" etc
            ' An empty PayType or "-" means no non-cash type; any other code is looked up in
            ' xxCODE, and is_PayType stays empty when no row matches.
            If is_PayTypeChg = "" Or is_PayTypeChg = "-" Then
            Else
                '20121005 modify to deal with ppn like "2+1000" or "18" etc.
                vSQL = "SELECT * FROM xxCODE "
                ' Postgres compares strings case-sensitively, so CodeType is upper-cased there
                ' before matching.
                If goFC.Dscp = DBType.Postgres Then
                    vSQL = vSQL & " WHERE upper(CodeType) = 'PAYTYPE' "
                Else
                    vSQL = vSQL & " WHERE CodeType = 'PayType' "
                End If
                vSQL = vSQL & "   AND Code = " & QuotStr(is_PayTypeChg, False)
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
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(iobj_checkno, False)
            rs = goFC.Execute(vSQL, 0)
            ' Only invoices without a DelMark add to ln_SumInvAmt, but every invoice number goes
            ' into the remark. With an empty remark and invoices A and B the result is "/A", then
            ' "/B" on a new line.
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
                ' A cancelled bill reads 作廢 when its remark starts with that word, otherwise 取消,
                ' and then skips every total.
                If iobj_delmark = "X" Then
                    If Not chkNoCheckUpdList.Checked Then
                        If LeftFS(is_Remark, 2) = _T("作廢", "") Then
                            is_data = iobj_checkno & "#" & _T("作廢", "") & ";"
                        Else
                            is_data = iobj_checkno & "#" & _T("取消", "") & ";"
                        End If
                        ' 20151208 列印取消的帳單要顯示
                        If iln_sumnumfu = 0 Then
                            moPrintForm.vsp.AddTable(is_header, is_format, is_data)
                            moPrintForm.AddFGLine(is_data)
                        Else
                            moPrintForm.vsp.AddTable(is_header, is_format, is_data, "", "", True)
                            moPrintForm.AddFGLine(is_data)
                        End If
                    End If
                    iln_sumnumfu = iln_sumnumfu + 1
                    GoTo Continue_Next
                End If
                ' Check numbers 12 characters long that contain "-" are listed with their
                ' CheckAmt, but unlike cancelled bills they still fall through into the totals.
                If Len(iobj_checkno) = 12 And InStr(1, iobj_checkno, "-") > 0 Then
                    If Not chkNoCheckUpdList.Checked Then
                        is_data = iobj_checkno & "#" & CStr(idc_sumamt59) & ";"
                        If iln_sumnumfu = 0 Then
                            moPrintForm.vsp.AddTable(is_header, is_format, is_data)
                            moPrintForm.AddFGLine(is_data)
                        Else
                            moPrintForm.vsp.AddTable(is_header, is_format, is_data, "", "", True)
                            moPrintForm.AddFGLine(is_data)
                        End If
                    End If
                    iln_sumnumfu = iln_sumnumfu + 1
                End If
            End If
            ' Cancelled bills are left out of the totals in every mode, not only in total-only
            ' mode.
            If iobj_delmark = "X" Then
                GoTo Continue_Next
            End If

            iobj_sumnum = iobj_sumnum + 1

            iobj_sumfu = iobj_sumfu + iln_ordernum

            ii_MealNum = ii_MealNum + iobj_Num
            idc_sumamt47 = idc_sumamt47 + idc_sumamt59
            idc_sumamt48 = idc_sumamt48 + idc_sumamt69
            idc_Pay3NI = idc_Pay3NI + idc_Service
            idc_SumDiscount = idc_SumDiscount + idc_Discount
            idc_SumTax = idc_SumTax + idc_Tax
            ' The NI part of a bill is capped at its PayAmt3, so NI items of 500 on a bill with
            ' PayAmt3 of 300 add 300.
            If chkPayType3NI.Checked Then
                vSQL = "Select Sum(Amt) as SumAmt From Orderi"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(iobj_billtime)
                vSQL = vSQL & "   AND RefCheckNo = " & QuotStr(iobj_checkno, False)
                vSQL = vSQL & "   AND RefKPType = 'NI' "
                rs = goFC.Execute(vSQL, 0)

                iobj_pa64A = ValFS(rs!SumAmt & "")

                If iobj_pa64A > ser_pay3 Then
                    iobj_pa64A = ser_pay3
                End If
                iobj_sumpay3A = iobj_sumpay3A + iobj_pa64A

            End If

            ' "" is a cash-only bill, counted only when cash is above zero. Codes "1" to "4"
            ' credit the non-cash part, CheckAmt minus CashAmt, to that type. "X" is a split bill
            ' whose PayAmt1 to PayAmt4 go to their own types. Any other code goes to idc_sumamt
            ' and ln_accu1.
            Select Case is_PayTypeChg
                Case ""
                    If idc_sumamt69 > 0 Then
                        ln_sumamt4 = ln_sumamt4 + 1
                    End If

                Case "1"
                    all_pay1 = all_pay1 + (idc_sumamt59 - idc_sumamt69)
                    ln_daccu1 = ln_daccu1 + 1

                Case "2"
                    all_pay2 = all_pay2 + (idc_sumamt59 - idc_sumamt69)
                    ln_daccu2 = ln_daccu2 + 1

                Case "3"
                    all_pay3 = all_pay3 + (idc_sumamt59 - idc_sumamt69)
                    ln_daccu3 = ln_daccu3 + 1

                Case "4"
                    all_pay4 = all_pay4 + (idc_sumamt59 - idc_sumamt69)
                    ln_daccu4 = ln_daccu4 + 1

                ' A split bill is counted once in ln_dat4; the per-type counts rise only under
                ' WriteSlip HOLA, and then only for the parts above zero.
                Case "X"
                    all_pay1 = all_pay1 + ser_pay1
                    all_pay2 = all_pay2 + ser_pay2
                    all_pay3 = all_pay3 + ser_pay3
                    all_pay4 = all_pay4 + ser_pay4

                    ln_dat4 = ln_dat4 + 1

                    If bIsTotalOnly = "HOLA" Then
                        If idc_sumamt69 > 0 Then
                            ln_sumamt4 = ln_sumamt4 + 1
                        End If
                        If ser_pay1 > 0 Then
                            ln_daccu1 = ln_daccu1 + 1
                        End If
                        If ser_pay2 > 0 Then
                            ln_daccu2 = ln_daccu2 + 1
                        End If
                        If ser_pay3 > 0 Then
                            ln_daccu3 = ln_daccu3 + 1
                        End If
                        If ser_pay4 > 0 Then
                            ln_daccu4 = ln_daccu4 + 1
                        End If
                    End If
                Case Else
                    idc_sumamt = idc_sumamt + (idc_sumamt59 - idc_sumamt69)
                    ln_accu1 = ln_accu1 + 1
            End Select
            '----------------------------------------------------------------------------------------------------

            If Not is_PayTypeChg = "" And idc_sumamt69 > 0 Then
                If idc_sumamt69 > 0 Then
                    is_PayType = is_PayType & _T("+現金", "") & CStr(idc_sumamt69)
                End If
            End If

Continue_Next:
            rsQuot.MoveNext()
        Loop
        '============== print sum
        '筆數(count)
        If iln_sumnumfu > 0 Then
            is_msgbox = " *" & _T("帳單異動筆數", "") & ": " & iln_sumnumfu & vbNewLine
            mvAR01SendBuf = mvAR01SendBuf & is_msgbox & vbNewLine
        End If

        With moPrintForm.vsp

            .TextAlign = 6
            iobj_SumExpense = 0

            'Find Total of The Expense
            vSQL = "SELECT Count(i.ItemName) as CountExpense, Sum(i.Amt) as SumExpense "
            vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c ON i.Refcheckno = c.checkno "
            vSQL = vSQL & "  Where i.OPDate = " & goFC.QuotDate(iobj_billtime)
            vSQL = vSQL & "  AND i.ItemName like " & QuotStr(_T("支出", "") & "%", False)
            vSQL = vSQL & "  AND c.BillTime <> '' "
            rsQuot = goFC.Execute(vSQL, 0)
            If Not rsQuot.EOF Then
                iobj_InvAmt = ValFS(rsQuot!CountExpense & "")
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
            getMainPayType(ls_pt1, ls_pt2, ls_pt3, ls_pt4)

            ' Three columns: payment name, count, amount.
            is_header = "<1100#>700#>900;"
            ' The cash line is always printed, even when its count and amount are zero.
            is_msgbox = _T("收銀現金", "") & "#" & ln_sumamt4 & _T("筆", "") & "#" & FormatFS(idc_sumamt48, gAmtFmt)
            .AddTable(is_header, "", is_msgbox & ";")
            moPrintForm.AddFGLine(is_msgbox)

            ' A main type is skipped only when its count, amount and name are all empty, so a
            ' named type still prints at zero.
            If ln_daccu1 = 0 And all_pay1 = 0 And ls_pt1 = "" Then
            Else
                is_msgbox = ls_pt1 & "#" & ln_daccu1 & _T("筆", "") & "#" & FormatFS(all_pay1, gAmtFmt)
                .AddTable(is_header, "", is_msgbox & ";")
                moPrintForm.AddFGLine(is_msgbox)
            End If
            If ln_daccu2 = 0 And all_pay2 = 0 And ls_pt2 = "" Then
            Else
                is_msgbox = ls_pt2 & "#" & ln_daccu2 & _T("筆", "") & "#" & FormatFS(all_pay2, gAmtFmt)
                .AddTable(is_header, "", is_msgbox & ";")
                moPrintForm.AddFGLine(is_msgbox)
            End If
            If ln_daccu3 = 0 And all_pay3 = 0 And ls_pt3 = "" Then
            Else
                is_msgbox = ls_pt3 & "#" & ln_daccu3 & _T("筆", "") & "#" & FormatFS(all_pay3, gAmtFmt)
                .AddTable(is_header, "", is_msgbox & ";")
                moPrintForm.AddFGLine(is_msgbox)
            End If
            If ln_daccu4 = 0 And all_pay4 = 0 And ls_pt4 = "" Then
            Else
                is_msgbox = ls_pt4 & "#" & ln_daccu4 & _T("筆", "") & "#" & FormatFS(all_pay4, gAmtFmt)
                .AddTable(is_header, "", is_msgbox & ";")
                moPrintForm.AddFGLine(is_msgbox)
            End If

            ' Split bills get a count line only; their amounts are already included in the
            ' per-type lines above.
            If ln_dat4 > 0 Then
                is_msgbox = "複式" & ln_dat4 & _T("筆", "") & "##"
                .AddTable(is_header, "", is_msgbox & ";")
                moPrintForm.AddFGLine(is_msgbox)
            End If

            ' Other codes are regrouped straight from OCHECK; the excluded list has to match the
            ' Case labels above, or a code would appear twice or not at all.
            If ln_accu1 > 0 Then
                vSQL = "SELECT PayType, Count(*) as CountPayType "
                vSQL = vSQL & "    , Sum(CheckAmt - CashAmt) as PayAmt "
                vSQL = vSQL & " From OCHECK"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(iobj_billtime)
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
                    is_PayTypeChg = rsQuot!PayType & ""
                    is_data = ""

                    If Not GetCodeDscp("PayType", is_PayTypeChg, is_PayType, "", Nothing) Then

                    Else
                        is_PayTypeChg = is_PayType & ""
                    End If

                    iobj_NAmt = rsQuot!PayAmt & ""

                    is_msgbox = is_PayType & "#" & rsQuot!CountPayType & _T("筆", "") & "#" & FormatFS(iobj_NAmt, gAmtFmt)
                    .AddTable(is_header, "", is_msgbox & ";")
                    moPrintForm.AddFGLine(is_msgbox)
                    rsQuot.MoveNext()
                Loop
            End If

            Dim iobj_Cnt As Integer = 0
            Dim iobj_TotAmt As Decimal = 0

            ' Vouchers are order lines with a negative price, so the amount is negated before
            ' printing. A Sum(Amt) of -1000 prints as 1000.
            vSQL = "SELECT sum(i.qty)  as CountPayIA, Sum(i.Amt) as TotalIAAmt "
            vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c ON i.Refcheckno = c.checkno "
            vSQL = vSQL & "  Where i.OPDate = " & goFC.QuotDate(iobj_billtime)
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

            ' For YNK the voucher line is suppressed and its value is not added to the total.
            If gvCustApp = "YNK" Then
                iobj_Cnt = 0
                iobj_TotAmt = 0
            End If

            If iobj_TotAmt <> 0 Then
                is_msgbox = "振興券#" & CStr(iobj_Cnt) & "張#" & FormatFS(iobj_TotAmt, gAmtFmt)
                .AddTable(is_header, "", is_msgbox & ";")
                moPrintForm.AddFGLine(is_msgbox)
                ' The voucher value is added to the bill total, so 結帳總額 covers CheckAmt of bills
                ' that are not cancelled plus vouchers.
                idc_sumamt47 = idc_sumamt47 + iobj_TotAmt
            End If

            is_msgbox = _T("結帳總額##", "") & FormatFS(idc_sumamt47, gAmtFmt)
            .AddTable(is_header, "", is_msgbox & ";")
            moPrintForm.AddFGLine(is_msgbox)

            ' The slip grid always gets a cash row and a row for each named type, even at zero;
            ' the text summary below lists types only when their amount is above zero.
            fgSlip.AddItem("D" & vbTab & _T("現金收入", "") & vbTab & CStr(idc_sumamt48))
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

            is_msgbox = "=>" & _T("現金收入", "") & ": " & CStr(idc_sumamt48)
            mvAR01SendBuf = mvAR01SendBuf & is_msgbox & vbNewLine
            If ValFS(all_pay1) > 0 Then
                is_msgbox = "=>" & ls_pt1 & ": " & CStr(all_pay1)
                mvAR01SendBuf = mvAR01SendBuf & is_msgbox & vbNewLine
            End If
            If ValFS(all_pay2) > 0 Then
                is_msgbox = "=>" & ls_pt2 & ": " & CStr(all_pay2)
                mvAR01SendBuf = mvAR01SendBuf & is_msgbox & vbNewLine
            End If
            If ValFS(all_pay3) > 0 Then
                is_msgbox = "=>" & ls_pt3 & ": " & CStr(all_pay3)
                mvAR01SendBuf = mvAR01SendBuf & is_msgbox & vbNewLine
            End If
            If ValFS(all_pay4) > 0 Then
                is_msgbox = "=>" & ls_pt4 & ": " & CStr(all_pay4)
                mvAR01SendBuf = mvAR01SendBuf & is_msgbox & vbNewLine
            End If

            .CurrentY = .CurrentY + 100

            ' Discount breakdown by bill remark, over bills that are not cancelled. The heading
            ' prints only if a group exists, and groups summing to zero are skipped.
            If chkSumByDiscType.Checked Then

                vSQL = "SELECT Remark, Count(*) as CountRemark, Sum(CheckAmt) as SumCheckAmt "
                vSQL = vSQL & " From OCHECK"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(iobj_billtime)
                vSQL = vSQL & "   AND BillTime <> '' "
                vSQL = vSQL & "   AND delmark <> 'X'"
                vSQL = vSQL & " GROUP BY Remark"
                vSQL = vSQL & " order By Remark"
                rs = goFC.Execute(vSQL, 0)

                If Not rs.EOF Then
                    .CurrentY = .CurrentY + 200
                    is_header = "<1100#>800#>900;"
                    is_format = _T("折扣異動#筆數#業績;", "")
                    .AddTable(is_header, "", is_format)
                    moPrintForm.AddFGLine(is_format)
                End If

                is_msgbox = "<1100#>800#>900;"
                While Not rs.EOF
                    is_payid = rs("Remark") & ""
                    If ValFS(rs("sumCheckAmt") & "") = 0 Then
                        GoTo next_Discount
                    End If

                    is_data = ""
                    is_data = is_data & rs("Remark") & "#"
                    is_data = is_data & rs("CountRemark") & _T("筆", "") & "#"
                    is_data = is_data & FormatFS(ValFS(rs("sumCheckAmt") & ""), gAmtFmt) & ";"

                    .AddTable(is_header, is_format, is_data, "", "", True)
                    moPrintForm.AddFGLine(is_data)

next_Discount:
                    rs.MoveNext()
                End While

                ' Price-cap breakdown. The blank-label line covers bills with no 'D' priced item;
                ' then each cap gets one line, so a bill with items under two caps is counted in
                ' both.
                vSQL = "select distinct pricecap from orderi "
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(iobj_billtime)
                vSQL = vSQL & "   and pricetype = 'D' "
                vSQL = vSQL & " order by pricecap "
                rsQuot = goFC.Execute(vSQL, 0)

                If Not rsQuot.EOF Then
                    .CurrentY = .CurrentY + 200
                    is_header = "<1100#>800#>900;"
                    is_format = _T("折價異動#筆數#業績;", "")
                    .AddTable(is_header, "", is_format)
                    moPrintForm.AddFGLine(is_format)

                    vSQL = "SELECT Count(*) as CountRemark, Sum(CheckAmt) as SumCheckAmt "
                    vSQL = vSQL & " From OCHECK"
                    vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(iobj_billtime)
                    vSQL = vSQL & "   AND BillTime <> '' "
                    vSQL = vSQL & "   AND delmark <> 'X'"
                    vSQL = vSQL & "   And checkno not in ( "
                    vSQL = vSQL & " select distinct refcheckno from orderi "
                    vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(iobj_billtime)
                    vSQL = vSQL & "   and pricetype = 'D' "
                    vSQL = vSQL & " )"
                    rs = goFC.Execute(vSQL, 0)

                    ' An aggregate without GROUP BY always returns one row, so only a zero sum is
                    ' tested here.
                    If ValFS(rs("sumCheckAmt") & "") = 0 Then
                    Else
                        is_data = ""
                        is_data = is_data & "#"
                        is_data = is_data & rs("CountRemark") & _T("筆#", "")
                        is_data = is_data & FormatFS(ValFS(rs("sumCheckAmt") & ""), gAmtFmt) & ";"
                        .AddTable(is_header, is_format, is_data, "", "", True)
                        moPrintForm.AddFGLine(is_data)
                    End If
                End If

                '--------------------------------------------------------------------------------
                Do While Not rsQuot.EOF
                    is_PayTypeChg = rsQuot!PriceCap & ""
                    vSQL = "SELECT Count(*) as CountRemark, Sum(CheckAmt) as SumCheckAmt "
                    vSQL = vSQL & " From OCHECK"
                    vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(iobj_billtime)
                    vSQL = vSQL & "   AND BillTime <> '' "
                    vSQL = vSQL & "   AND delmark <> 'X'"
                    vSQL = vSQL & "   And checkno in ( "
                    vSQL = vSQL & " select distinct refcheckno from orderi "
                    vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(iobj_billtime)
                    vSQL = vSQL & "   and pricetype = 'D' "
                    vSQL = vSQL & "   and pricecap = " & QuotStr(is_PayTypeChg, False)
                    vSQL = vSQL & " )"
                    rs = goFC.Execute(vSQL, 0)
                    If ValFS(rs("sumCheckAmt") & "") = 0 Then
                    Else
                        is_data = ""
                        is_data = is_data & is_PayTypeChg & "#"
                        is_data = is_data & rs("CountRemark") & _T("筆", "") & "#"
                        is_data = is_data & FormatFS(ValFS(rs("sumCheckAmt") & ""), gAmtFmt) & ";"
                        .AddTable(is_header, is_format, is_data, "", "", True)
                        moPrintForm.AddFGLine(is_data)
                    End If

                    rsQuot.MoveNext()
                Loop
            End If

            ' Log entries are keyed by the operating date in YYYYMMDD form followed by LOG, and
            ' listed in FileDate order.
            is_ProgID = FormatFS(pvOPDate, "YYYYMMDD") & "LOG"
            vSQL = "Select * From xxAPLog"
            vSQL = vSQL & " Where ProgID = " & QuotStr(is_ProgID, False)
            vSQL = vSQL & " Order By FileDate "
            rs = goFC.Execute(vSQL, 0)
            If Not rs.EOF Then

                .CurrentY = .CurrentY + 200
                .FontSize = 10
                .FontBold = False

                is_header = "<1400#<1300;"
                is_format = _T(" 異常記錄# 說 明;", "")
                .AddTable(is_header, "", is_format)
                moPrintForm.AddFGLine(is_format)
                Do While Not rs.EOF

                    is_data = ""
                    is_data = is_data & rs("ActionID") & "#"
                    is_data = is_data & rs("LogMsg") & ";"

                    .AddTable(is_header, is_format, is_data, "", "", True)
                    moPrintForm.AddFGLine(is_data)

                    rs.MoveNext()
                Loop
                .CurrentY = .CurrentY + 200
            End If

            is_footer = ""
            ' The Sign0301 footer is trimmed, and each literal two-character "\n" becomes a line
            ' break; an empty footer prints nothing.
            If goFC.GetParamValue("Sign0301", is_footer) = False Then
                is_footer = ""
            Else
                is_footer = Trim(is_footer)
                is_footer = Replace(is_footer, "\n", vbNewLine)
            End If

            If is_footer <> "" Then
                .FontSize = 11
                .FontBold = True
                ' The empty paragraph leaves a blank line before the footer.
                .Paragraph = ""
                is_data = is_footer
                .Paragraph = is_data
            End If

            .TextAlign = 6
        End With

        lobj_SNo = GetSetting("SYS", "ID", "IDMENUTITLE", "")

Exit_Proc:
        ' Errors are ignored from here on, so leaving the routine cannot trigger the handler
        ' again.
        On Error Resume Next
        Exit Sub

ErrorHandler:
        ErrorProc("fmAP301_PrintPaySum58mm")
        GoTo Exit_Proc
        Resume Next

    End Sub
#End Region

End Class
