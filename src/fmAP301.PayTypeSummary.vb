' Builds the end-of-day payment-type summary for one business date and writes it to the print
' preview (moPrintForm.vsp), the grid copy kept through moPrintForm.AddFGLine, the fgSlip grid and
' the text buffer mvAR01SendBuf. A single pass over the date's billed OCHECK rows looks up
' pay-type and invoice data for each check, can list changed bills, and adds non-deleted checks
' into cash, four numbered payment slots, split ("X") and other-pay-type totals. Later sections
' run their own aggregate queries against OCHECK, ORDERI and PO_H. They print expenses, other pay
' types, vouchers, the grand total, an optional discount breakdown, the VCard log, the exception
' log and a signature. Rows are appended in order to shared output that this method never clears,
' so callers set up the print form and buffers beforehand.
Imports C1.Win.C1FlexGrid

Partial Public Class fmAP301
    Inherits Form

    'PrintPayTypeSum(p_OPDate, prv_Store_ID)
    Private Sub PRINTPAYTYPESUM(ByVal pvOPDate As Object, ByVal pvStoreID As Object)
        ' Any runtime error jumps to Err_, which reports it under this method's tag and leaves
        ' through EndProc, so rows already added to the preview, grids and send buffer stay in
        ' place.
        On Error GoTo Err_
        Dim rsTmp As FitsRS
        Dim rsCheck As FitsRS
        Dim rsInvoice As FitsRS
        Dim rsDiscType As FitsRS
        Dim lsColFmt As String
        Dim lsLine As String = ""
        Dim lsLine2 As String = ""
        ' These Object-typed locals hold database values and counters, so their additions and
        ' comparisons are late-bound. The counters are given explicit zeros before the loop so
        ' they start out numeric.
        Dim vBillTime, vCheckNo, vCheckDate As Object
        Dim vCustTotal As Object
        Dim vCheckAmt, vCashAmt As Object
        Dim vDelMark As Object
        Dim lsPayTypeDscp As String = ""
        Dim vPayType As Object
        Dim vPayAmt, vPayTypeAmt As Object
        Dim vRemark As Object
        Dim vOrderAmt, vService, vDiscount, vTax As Object
        Dim vPayAmt1, vPayAmt2, vPayAmt3, vPayAmt4 As Decimal

        Dim vIANotInCash As Object
        Dim vCheckAmtCredit3NI As Object

        ' Typed totals such as vTotOrderAmt, vTotCashAmt and vidxBillCount have no explicit reset
        ' and rely on the VB default of zero for a fresh local.
        Dim vTotOrderAmt As Decimal
        Dim vTotCustTotal As Integer
        Dim vTotCheckAmt, vTotCashAmt As Decimal
        Dim vidxBillCount As Integer
        Dim vTotTaxAmt As Decimal
        Dim vTotDiscAmt, vTotServiceAmt As Decimal
        Dim vCashBillCount As Object
        Dim vTotPayAmt1, vTotPayAmt2, vTotPayAmt3, vTotPayAmt4 As Decimal
        Dim vCredit1Count, vCredit2Count, vCredit3Count, vCredit4Count As Object
        Dim vidxOtherPayType As Object
        Dim vTotOtherPayAmt As Decimal
        Dim vidxTwin As Object
        Dim vOPDate As Object
        Dim vWriteSlipType As String
        Dim vExpenseQty, vExpenseAmt As Object

        Dim lsSign As String
        Dim lsSetRevenue As String

        Dim vRemarkCnt As Object
        Dim vDiscTotal As Object
        Dim vTotInvAmt As Decimal
        Dim vMiscAmt As Decimal
        Dim vIAQty As Integer
        Dim vIAAmt As Decimal

        Dim vTxnDetail As String
        Dim vfm As Object
        Dim vMenuTitle As Object
        Dim vText As Object
        Dim vPriceCap As Object
        Dim vDiscRemark As Object
        Dim vLogProgID As Object
        Dim lsPay1Cap, lsPay2Cap, lsPay3Cap, lsPay4Cap As String
        Dim vLineCount As Object

        ' The WriteSlip parameter is upper-cased so the later "HOLA" test ignores case. A missing
        ' parameter leaves it empty, which turns off the HOLA-only counting.
        vWriteSlipType = ""
        If Not FitsDB.goFC.GetParamValue("WriteSlip", vWriteSlipType) Then
            vWriteSlipType = ""
        Else
            vWriteSlipType = UCase(vWriteSlipType)
        End If

        ' vOPDate carries the business date, and every query below filters on it.
        vOPDate = pvOPDate

        ' Only checks with a non-empty BillTime are read, ordered by CheckNo so the change list
        ' prints in check order. PayTypeAmt is the non-cash part of each check (CheckAmt minus
        ' CashAmt).
        bmADODB.vSQL = " SELECT  CheckNo, BillTime, CheckDate "
        bmADODB.vSQL = bmADODB.vSQL & ", OrderAmt, CustTotal, CheckAmt, CashAmt "
        bmADODB.vSQL = bmADODB.vSQL & ",  PayAmt1, PayAmt2, PayAmt3, PayAmt4 "
        bmADODB.vSQL = bmADODB.vSQL & ", Service,Discount,Tax,PayType "
        bmADODB.vSQL = bmADODB.vSQL & ", (CheckAmt-CashAmt) as PayTypeAmt, Remark, DelMark "
        bmADODB.vSQL = bmADODB.vSQL & "  From OCHECK "
        bmADODB.vSQL = bmADODB.vSQL & " Where OPDate = " & FitsDB.goFC.QuotDate(vOPDate)
        bmADODB.vSQL = bmADODB.vSQL & "   AND BillTime <> ''"

        bmADODB.vSQL = bmADODB.vSQL & "  ORDER BY CheckNo "
        rsTmp = FitsDB.goFC.Execute(bmADODB.vSQL)

        ' An empty day ends the report only when the date differs from bmBK3.gOPDate. For that
        ' date the method goes on and prints zero totals along with the later sections, which are
        ' queried separately.
        If rsTmp.EOF Then
            If vOPDate <> bmBK3.gOPDate Then GoTo EndProc
        End If
        vIANotInCash = 0
        vCheckAmtCredit3NI = 0
        vCashBillCount = 0
        vidxTwin = 0
        vidxOtherPayType = 0

        vCredit1Count = 0
        vCredit2Count = 0
        vCredit3Count = 0
        vCredit4Count = 0

        vTotPayAmt1 = 0
        vTotPayAmt2 = 0
        vTotPayAmt3 = 0
        vTotPayAmt4 = 0

        vTotInvAmt = 0
        vLineCount = 0
        vRemarkCnt = 0
        vDiscTotal = 0

        ' lsLine is the header row for the change list. It goes with every AddTable call, but only
        ' the first row shows it, because later calls pass True for the NoHeader argument.
        lsColFmt = "<1700#>1100;"
        lsLine = bmBase._T("帳單異動明細#備 註;")
        Do While Not rsTmp.EOF

            vBillTime = "" & rsTmp("BillTime")
            vCheckNo = "" & rsTmp("CheckNo")
            ' Prefixing "" converts a DBNull column to an empty string before ValFS sees it.
            vCustTotal = ValFS("" & rsTmp("CustTotal"))
            vCheckDate = "" & rsTmp("CheckDate")
            vOrderAmt = ValFS("" & rsTmp("OrderAmt"))
            vService = ValFS("" & rsTmp("Service"))
            vDiscount = ValFS("" & rsTmp("Discount"))
            vTax = ValFS("" & rsTmp("Tax"))

            vCheckAmt = ValFS("" & rsTmp("CheckAmt"))
            vCashAmt = ValFS("" & rsTmp("CashAmt"))

            vPayAmt1 = ValFS("" & rsTmp("PayAmt1"))
            vPayAmt2 = ValFS("" & rsTmp("PayAmt2"))
            vPayAmt3 = ValFS("" & rsTmp("PayAmt3"))
            vPayAmt4 = ValFS("" & rsTmp("PayAmt4"))

            vPayType = "" & rsTmp("PayType")
            vDelMark = "" & rsTmp("DelMark")
            ' Discount count and amount are gathered before the DelMark check, so deleted bills
            ' are included. vDiscTotal holds the summed discount amount.
            If vDiscount <> 0 Then
                vDiscTotal = vDiscTotal + vDiscount
                vRemarkCnt = vRemarkCnt + 1
            End If
            lsPayTypeDscp = ""
            ' An empty or "-" pay type skips the lookup and leaves the description blank.
            ' Otherwise one xxCODE query runs per check. On Postgres the code type is matched
            ' through upper(), and on other databases it is compared as 'PayType'.
            If (vPayType = "") Or (vPayType = "-") Then
            Else
                bmADODB.vSQL = "SELECT * FROM xxCODE "
                If FitsDB.goFC.Dscp = DBType.Postgres Then
                    bmADODB.vSQL = bmADODB.vSQL & " WHERE upper(CodeType) = 'PAYTYPE' "
                Else
                    bmADODB.vSQL = bmADODB.vSQL & " WHERE CodeType = 'PayType' "
                End If
                bmADODB.vSQL = bmADODB.vSQL & "   AND Code = " & QuotStr(vPayType)
                rsCheck = FitsDB.goFC.Execute(bmADODB.vSQL)
                If Not rsCheck.EOF Then
                    lsPayTypeDscp = "" & rsCheck("Dscp")
                End If
            End If
            vPayTypeAmt = ValFS("" & rsTmp("PayTypeAmt"))
            vRemark = "" & rsTmp("Remark")

            ' Every invoice number on the check, deleted or not, is appended to vRemark with a "/"
            ' prefix, and a line break comes first when vRemark is already non-empty. For example,
            ' remark "A" with invoices 001 and 002 gives "A", break, "/001", break, "/002", while
            ' an empty remark gives "/001", break, "/002". Only non-deleted invoice amounts go
            ' into vTotInvAmt, and this happens before the DelMark check, so deleted bills
            ' contribute too.
            bmADODB.vSQL = "SELECT * FROM INVOICE "
            bmADODB.vSQL = bmADODB.vSQL & " WHERE CheckNo = " & QuotStr(vCheckNo)
            rsInvoice = FitsDB.goFC.Execute(bmADODB.vSQL)
            Do While Not rsInvoice.EOF
                If "" & rsInvoice("DelMark") = "" Then
                    vTotInvAmt = vTotInvAmt + ValFS("" & rsInvoice("InvAmt"))
                End If
                If vRemark <> "" Then
                    vRemark = vRemark & vbCrLf & "/" & rsInvoice("InvNo")
                Else
                    vRemark = vRemark & "/" & rsInvoice("InvNo")
                End If
                rsInvoice.MoveNext()
            Loop

            '逐筆輸出
            If chkTotalOnly.Checked Then
                ' A deleted bill is labelled void when its remark starts with the void text,
                ' otherwise cancelled. It is counted in vLineCount even when chkNoCheckUpdList
                ' hides the row, then jumps to NextBatch so it adds to no totals.
                If vDelMark = "X" Then
                    If chkNoCheckUpdList.Checked = False Then
                        If bmBase.LeftFS(vRemark, 2) = bmBase._T("作廢") Then
                            lsLine2 = vCheckNo & "#" & bmBase._T("作廢") & ";"
                        Else
                            lsLine2 = vCheckNo & "#" & bmBase._T("取消") & ";"
                        End If
                        ' The first change-list row carries the header. Every later row passes
                        ' True to suppress a repeated header.
                        If vLineCount = 0 Then
                            moPrintForm.vsp.AddTable(lsColFmt, lsLine, lsLine2)
                            moPrintForm.AddFGLine(lsLine2)
                        Else
                            moPrintForm.vsp.AddTable(lsColFmt, lsLine, lsLine2, "", "", True)
                            moPrintForm.AddFGLine(lsLine2)
                        End If
                    End If
                    vLineCount = vLineCount + 1
                    GoTo NextBatch
                End If
                ' A check number exactly 12 characters long that contains a hyphen is listed with
                ' its check amount. Unlike a deleted bill, it then falls through and is still
                ' added to the totals below.
                If Len(vCheckNo) = 12 And InStr(1, vCheckNo, "-") > 0 Then
                    If chkNoCheckUpdList.Checked = False Then
                        lsLine2 = vCheckNo & "#" & vCheckAmt & ";"
                        If vLineCount = 0 Then
                            moPrintForm.vsp.AddTable(lsColFmt, lsLine, lsLine2)
                            moPrintForm.AddFGLine(lsLine2)
                        Else
                            moPrintForm.vsp.AddTable(lsColFmt, lsLine, lsLine2, "", "", True)
                            moPrintForm.AddFGLine(lsLine2)
                        End If
                    End If
                    vLineCount = vLineCount + 1
                End If
            End If
            ' Deleted bills never reach the totals. With chkTotalOnly on they have already jumped
            ' to NextBatch, and with it off this test skips them.
            If vDelMark = "X" Then
            Else
                vidxBillCount = vidxBillCount + 1

                vTotOrderAmt = vTotOrderAmt + vOrderAmt
                vTotCustTotal = vTotCustTotal + vCustTotal
                vTotCheckAmt = vTotCheckAmt + vCheckAmt
                vTotCashAmt = vTotCashAmt + vCashAmt
                vTotServiceAmt = vTotServiceAmt + vService
                vTotDiscAmt = vTotDiscAmt + vDiscount
                vTotTaxAmt = vTotTaxAmt + vTax

                ' With chkPayType3NI set, the check's ORDERI lines of type 'NI' for the date are
                ' summed and capped at PayAmt3. For example, a sum of 150 against PayAmt3 of 100
                ' adds 100 to vCheckAmtCredit3NI. A check with no such lines gives a null sum,
                ' which reaches ValFS as an empty string. The query reuses rsInvoice.
                If chkPayType3NI.Checked Then
                    '統計當天發票現金折抵
                    bmADODB.vSQL = "Select Sum(Amt) as SumAmt From Orderi"
                    bmADODB.vSQL = bmADODB.vSQL & " Where OPDate = " & FitsDB.goFC.QuotDate(vOPDate)
                    bmADODB.vSQL = bmADODB.vSQL & "   AND RefCheckNo = " & QuotStr(vCheckNo)
                    bmADODB.vSQL = bmADODB.vSQL & "   AND RefKPType = 'NI' "
                    rsInvoice = FitsDB.goFC.Execute(bmADODB.vSQL)
                    vIANotInCash = ValFS("" & rsInvoice("SumAmt"))
                    If vIANotInCash > vPayAmt3 Then vIANotInCash = vPayAmt3

                    vCheckAmtCredit3NI = vCheckAmtCredit3NI + vIANotInCash
                End If

                ' Pay types "1" to "4" add the non-cash part to their slot. For example, type "2"
                ' with CheckAmt 500 and CashAmt 200 adds 300 to vTotPayAmt2 and 1 to its count. A
                ' cash-only check ("") is counted only when CashAmt is positive. Any other code is
                ' pooled into the other-pay-type total and count.
                Select Case vPayType
                    Case ""
                        If vCashAmt > 0 Then vCashBillCount = vCashBillCount + 1
                    Case "1"
                        vTotPayAmt1 = vTotPayAmt1 + (vCheckAmt - vCashAmt)
                        vCredit1Count = vCredit1Count + 1
                    Case "2"
                        vTotPayAmt2 = vTotPayAmt2 + (vCheckAmt - vCashAmt)
                        vCredit2Count = vCredit2Count + 1
                    Case "3"
                        vTotPayAmt3 = vTotPayAmt3 + (vCheckAmt - vCashAmt)
                        vCredit3Count = vCredit3Count + 1
                    Case "4"
                        vTotPayAmt4 = vTotPayAmt4 + (vCheckAmt - vCashAmt)
                        vCredit4Count = vCredit4Count + 1
                    ' A split bill adds each of PayAmt1 to PayAmt4 to its own slot and counts once
                    ' as a split. It raises the cash and slot counts only under WriteSlip HOLA,
                    ' and then only for the parts above zero.
                    Case "X"
                        vTotPayAmt1 = vTotPayAmt1 + vPayAmt1
                        vTotPayAmt2 = vTotPayAmt2 + vPayAmt2
                        vTotPayAmt3 = vTotPayAmt3 + vPayAmt3
                        vTotPayAmt4 = vTotPayAmt4 + vPayAmt4

                        vidxTwin = vidxTwin + 1
                        If vWriteSlipType = "HOLA" Then
                            If vCashAmt > 0 Then vCashBillCount = vCashBillCount + 1
                            If vPayAmt1 > 0 Then vCredit1Count = vCredit1Count + 1
                            If vPayAmt2 > 0 Then vCredit2Count = vCredit2Count + 1
                            If vPayAmt3 > 0 Then vCredit3Count = vCredit3Count + 1
                            If vPayAmt4 > 0 Then vCredit4Count = vCredit4Count + 1

                        End If
                    Case Else
                        vTotOtherPayAmt = vTotOtherPayAmt + (vCheckAmt - vCashAmt)
                        vidxOtherPayType = vidxOtherPayType + 1
                End Select

                If vPayType <> "" And vCashAmt > 0 Then
                    If vCashAmt > 0 Then
                        lsPayTypeDscp = lsPayTypeDscp & bmBase._T("+現金") & vCashAmt
                    End If
                End If
            End If
NextBatch:
            rsTmp.MoveNext()
        Loop


        ' The change count includes rows that chkNoCheckUpdList kept off the page. It goes to the
        ' send buffer only when at least one such bill was seen.
        If vLineCount > 0 Then
            vText = " *" & bmBase._T("帳單異動筆數") & ": " & vLineCount & vbCrLf

            mvAR01SendBuf = mvAR01SendBuf & vText & vbCrLf
        End If

        With moPrintForm.vsp
            ' For customer app "YZX", the discount count and amount gathered in the loop are
            ' printed (these include deleted bills). Freight is printed as the PO_H MiscAmt sum
            ' for orders dated on the business date.
            If gvCustApp = "YZX" Then
                vfm = "<1250#>1400;"

                vText = bmBase._T("折扣筆數") & "#" & vRemarkCnt
                .AddTable(vfm, "", vText & ";")
                moPrintForm.AddFGLine(vText)

                vText = bmBase._T("折扣金額") & "#" & bmBase.FormatFS(vDiscTotal, gAmtFmt)
                .AddTable(vfm, "", vText & ";")
                moPrintForm.AddFGLine(vText)

                vMiscAmt = 0
                bmADODB.vSQL = "Select Sum(MiscAmt) as MiscAmt From PO_H"
                bmADODB.vSQL = bmADODB.vSQL & " Where OrderDate = " & FitsDB.goFC.QuotDate(vOPDate)
                rsTmp = FitsDB.goFC.Execute(bmADODB.vSQL)
                If Not rsTmp.EOF Then
                    vMiscAmt = ValFS("" & rsTmp("MiscAmt"))
                End If

                vText = bmBase._T("運費金額") & "#" & bmBase.FormatFS(vMiscAmt, gAmtFmt)
                .AddTable(vfm, "", vText & ";")
                moPrintForm.AddFGLine(vText)


            End If

            .TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle

            vExpenseAmt = 0
            ' Expenses are ORDERI lines for the date whose item name starts with the localized
            ' expense prefix. The BillTime filter on the joined check drops lines with no matching
            ' check, and deleted checks are not filtered out here.
            bmADODB.vSQL = "SELECT Count(i.ItemName) as CountExpense, Sum(i.Amt) as SumExpense "
            bmADODB.vSQL = bmADODB.vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c ON i.Refcheckno = c.checkno "
            bmADODB.vSQL = bmADODB.vSQL & "  Where i.OPDate = " & FitsDB.goFC.QuotDate(vOPDate)

            bmADODB.vSQL = bmADODB.vSQL & "  AND i.ItemName like " & QuotStr(bmBase._T("支出") & "%")
            bmADODB.vSQL = bmADODB.vSQL & "  AND c.BillTime <> '' "
            rsTmp = FitsDB.goFC.Execute(bmADODB.vSQL)

            If Not rsTmp.EOF Then
                vExpenseQty = ValFS("" & rsTmp("CountExpense"))
                vExpenseAmt = ValFS("" & rsTmp("SumExpense"))
            End If

            ' When expenses exist, cash income is printed net of them. For example, cash of 10,000
            ' with 1,200 of expenses prints 8,800 income and 1,200 expense.
            If vExpenseAmt <> 0 Then
                .FontBold = False
                vfm = "<1250#>1400;"
                vText = bmBase._T("現金收入") & "#" & bmBase.FormatFS(vTotCashAmt - vExpenseAmt, gAmtFmt)
                .AddTable(vfm, "", vText & ";")
                moPrintForm.AddFGLine(vText)

                vText = bmBase._T("現金支出") & "#" & bmBase.FormatFS(vExpenseAmt, gAmtFmt)
                .AddTable(vfm, "", vText & ";")
                moPrintForm.AddFGLine(vText)
            End If
            If vWriteSlipType = "HOLA" Then
            End If


            .FontSize = 11
            .FontBold = True
            .CurrentY = .CurrentY + 100


            moPrintForm.AddFGLine("")
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle

            lsPay1Cap = ""
            lsPay2Cap = ""
            lsPay3Cap = ""
            lsPay4Cap = ""
            ' getMainPayType supplies the four slot captions. A slot row is left out only when its
            ' count, its amount and its caption are all empty or zero, so a slot with a caption
            ' prints even with nothing in it.
            getMainPayType(lsPay1Cap, lsPay2Cap, lsPay3Cap, lsPay4Cap)
            'Print:現金 刷卡 其他
            lsColFmt = "<1200#>900#>1300;"
            vText = bmBase._T("收銀現金") & "#" & vCashBillCount & bmBase._T("筆") & "#" & bmBase.FormatFS(vTotCashAmt, gAmtFmt)
            .AddTable(lsColFmt, "", vText & ";")
            moPrintForm.AddFGLine(vText)
            If (vCredit1Count = 0) And (vTotPayAmt1 = 0) And (lsPay1Cap = "") Then
            Else
                vText = lsPay1Cap & "#" & vCredit1Count & bmBase._T("筆") & "#" & bmBase.FormatFS(vTotPayAmt1, gAmtFmt)
                .AddTable(lsColFmt, "", vText & ";")
                moPrintForm.AddFGLine(vText)
            End If

            If (vCredit2Count = 0) And (vTotPayAmt2 = 0) And (lsPay2Cap = "") Then
            Else
                vText = lsPay2Cap & "#" & vCredit2Count & bmBase._T("筆") & "#" & bmBase.FormatFS(vTotPayAmt2, gAmtFmt)
                .AddTable(lsColFmt, "", vText & ";")
                moPrintForm.AddFGLine(vText)
            End If

            If (vCredit3Count = 0) And (vTotPayAmt3 = 0) And (lsPay3Cap = "") Then
            Else
                vText = lsPay3Cap & "#" & vCredit3Count & bmBase._T("筆") & "#" & bmBase.FormatFS(vTotPayAmt3, gAmtFmt)
                .AddTable(lsColFmt, "", vText & ";")
                moPrintForm.AddFGLine(vText)
            End If

            If (vCredit4Count = 0) And (vTotPayAmt4 = 0) And (lsPay4Cap = "") Then
            Else
                vText = lsPay4Cap & "#" & vCredit4Count & bmBase._T("筆") & "#" & bmBase.FormatFS(vTotPayAmt4, gAmtFmt)
                .AddTable(lsColFmt, "", vText & ";")
                moPrintForm.AddFGLine(vText)
            End If

            ' The split row shows only the count. Its two empty trailing columns leave the amount
            ' cell blank.
            If vidxTwin > 0 Then
                vText = "複式" & vidxTwin & bmBase._T("筆") & "##"
                .AddTable(lsColFmt, "", vText & ";")
                moPrintForm.AddFGLine(vText)
            End If

            If vidxOtherPayType > 0 Then
                ' The loop kept only a pooled total for other pay types, so they are re-queried
                ' here and grouped per code. The filter leaves out the same codes handled in the
                ' loop ('', 1 to 4, X) and deleted checks. Each group prints its description,
                ' count and non-cash sum.
                bmADODB.vSQL = "SELECT PayType, Count(*) as CountPayType "
                bmADODB.vSQL = bmADODB.vSQL & "    , Sum(CheckAmt - CashAmt) as PayAmt "
                bmADODB.vSQL = bmADODB.vSQL & " From OCHECK"
                bmADODB.vSQL = bmADODB.vSQL & " Where OPDate = " & FitsDB.goFC.QuotDate(vOPDate)
                bmADODB.vSQL = bmADODB.vSQL & "   AND BillTime <> ''"
                bmADODB.vSQL = bmADODB.vSQL & "   and PayType <> ''"
                bmADODB.vSQL = bmADODB.vSQL & "   and PayType <> '1'"
                bmADODB.vSQL = bmADODB.vSQL & "   and PayType <> '2'"
                bmADODB.vSQL = bmADODB.vSQL & "   and PayType <> '3'"
                bmADODB.vSQL = bmADODB.vSQL & "   and PayType <> '4'"
                bmADODB.vSQL = bmADODB.vSQL & "   and PayType <> 'X'"
                bmADODB.vSQL = bmADODB.vSQL & "   and DelMark <> 'X'"
                bmADODB.vSQL = bmADODB.vSQL & " group by paytype "
                bmADODB.vSQL = bmADODB.vSQL & " order by PayType"
                rsTmp = FitsDB.goFC.Execute(bmADODB.vSQL)
                Do While Not rsTmp.EOF
                    vPayType = "" & rsTmp("PayType")

                    lsLine2 = ""

                    If Not bmADODB.GetCodeDscp("PayType", vPayType, lsPayTypeDscp) Then
                    Else
                        vPayType = lsPayTypeDscp & ""
                    End If

                    vPayAmt = "" & rsTmp("PayAmt")
                    vText = lsPayTypeDscp & "#" & rsTmp("CountPayType") & bmBase._T("筆") & "#" & bmBase.FormatFS(vPayAmt, gAmtFmt)
                    .AddTable(lsColFmt, "", vText & ";")
                    moPrintForm.AddFGLine(vText)

                    rsTmp.MoveNext()
                Loop
            End If


            vIAQty = 0
            vIAAmt = 0
            ' Voucher redemptions are ORDERI lines named with the voucher prefix and a negative
            ' price, on billed, non-deleted checks. The sum is negated to make it positive, so
            ' -1,000 becomes 1,000.
            bmADODB.vSQL = "SELECT sum(i.qty)  as CountPayIA, Sum(i.Amt) as TotalIAAmt "
            bmADODB.vSQL = bmADODB.vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c ON i.Refcheckno = c.checkno "
            bmADODB.vSQL = bmADODB.vSQL & "  Where i.OPDate = " & FitsDB.goFC.QuotDate(vOPDate)
            bmADODB.vSQL = bmADODB.vSQL & "  AND c.BillTime <> '' "
            bmADODB.vSQL = bmADODB.vSQL & "  AND c.delmark <> 'X' "
            bmADODB.vSQL = bmADODB.vSQL & "  AND Left(i.ItemName, 3) = '振興券' "
            bmADODB.vSQL = bmADODB.vSQL & "  AND i.price < 0 "
            rsTmp = FitsDB.goFC.Execute(bmADODB.vSQL)

            If rsTmp.EOF Then
                vIAQty = 0
                vIAAmt = 0
            Else
                vIAQty = ValFS("" & rsTmp("CountPayIA"))
                vIAAmt = ValFS("" & rsTmp("TotalIAAmt")) * -1
            End If
            '瘋狂篇:振興券_系統設成消費中不可用，不用加總項，免扣完又算出來了
            If gvCustApp = "YNK" Then
                vIAQty = 0
                vIAAmt = 0
            End If

            ' A non-zero voucher amount prints its own row and is added to vTotCheckAmt. For
            ' example, 20,000 of checks plus 1,000 in vouchers prints a grand total of 21,000.
            If vIAAmt <> 0 Then
                vText = "振興券" & "#" & vIAQty & "張#" & bmBase.FormatFS(vIAAmt, gAmtFmt)
                .AddTable(lsColFmt, "", vText & ";")
                moPrintForm.AddFGLine(vText)
                vTotCheckAmt = vTotCheckAmt + vIAAmt
            End If

            ' The grand-total count is the number of non-deleted checks. The amount is their
            ' CheckAmt sum plus any voucher amount.
            vText = bmBase._T("結帳總額#") & vidxBillCount & "筆#" & bmBase.FormatFS(vTotCheckAmt, gAmtFmt)
            .AddTable(lsColFmt, "", vText & ";")
            moPrintForm.AddFGLine(vText)

            'Add to fgSlip: CashIn 
            fgSlip.AddItem("D" & vbTab & bmBase._T("現金收入") & vbTab & vTotCashAmt)
            ' fgSlip gets one tab-separated row per item: the marker "D", the caption and the
            ' amount. Cash is always added, and a slot is added only when it has a caption, even
            ' if its amount is zero.
            If lsPay1Cap <> "" Then
                fgSlip.AddItem("D" & vbTab & lsPay1Cap & vbTab & ValFS(vTotPayAmt1))
            End If
            If lsPay2Cap <> "" Then
                fgSlip.AddItem("D" & vbTab & lsPay2Cap & vbTab & ValFS(vTotPayAmt2))
            End If
            If lsPay3Cap <> "" Then
                fgSlip.AddItem("D" & vbTab & lsPay3Cap & vbTab & ValFS(vTotPayAmt3))
            End If
            If lsPay4Cap <> "" Then
                fgSlip.AddItem("D" & vbTab & lsPay4Cap & vbTab & ValFS(vTotPayAmt4))
            End If

            ' In the send buffer, cash is always written and a slot line appears only when its
            ' total is above zero.
            vText = "=>" & bmBase._T("現金收入") & ": " & vTotCashAmt
            mvAR01SendBuf = mvAR01SendBuf & vText & vbCrLf
            If ValFS(vTotPayAmt1) > 0 Then
                vText = "=>" & lsPay1Cap & ": " & vTotPayAmt1
                mvAR01SendBuf = mvAR01SendBuf & vText & vbCrLf
            End If
            If ValFS(vTotPayAmt2) > 0 Then
                vText = "=>" & lsPay2Cap & ": " & vTotPayAmt2
                mvAR01SendBuf = mvAR01SendBuf & vText & vbCrLf
            End If

            If ValFS(vTotPayAmt3) > 0 Then
                vText = "=>" & lsPay3Cap & ": " & vTotPayAmt3
                mvAR01SendBuf = mvAR01SendBuf & vText & vbCrLf
            End If
            If ValFS(vTotPayAmt4) > 0 Then
                vText = "=>" & lsPay4Cap & ": " & vTotPayAmt4
                mvAR01SendBuf = mvAR01SendBuf & vText & vbCrLf
            End If

            .CurrentY = .CurrentY + 100


            If chkSumByDiscType.Checked Then
                ' The discount breakdown groups billed, non-deleted checks by their stored Remark
                ' column, not by the invoice-extended remark built in the loop. Groups summing to
                ' zero are skipped, and the header prints once when any group exists.
                bmADODB.vSQL = "SELECT Remark, Count(*) as CountRemark, Sum(CheckAmt) as SumCheckAmt "
                bmADODB.vSQL = bmADODB.vSQL & " From OCHECK"
                bmADODB.vSQL = bmADODB.vSQL & " Where OPDate = " & FitsDB.goFC.QuotDate(vOPDate)
                bmADODB.vSQL = bmADODB.vSQL & "   AND BillTime <> '' "
                bmADODB.vSQL = bmADODB.vSQL & "   AND delmark <> 'X'"
                bmADODB.vSQL = bmADODB.vSQL & " GROUP BY Remark"
                bmADODB.vSQL = bmADODB.vSQL & " order By Remark"
                rsTmp = FitsDB.goFC.Execute(bmADODB.vSQL)
                If Not rsTmp.EOF Then
                    .CurrentY = .CurrentY + 200
                    lsColFmt = "<1100#>800#>900;"
                    lsLine = bmBase._T("折扣異動#筆數#業績;")
                    .AddTable(lsColFmt, "", lsLine)
                    moPrintForm.AddFGLine(lsLine)
                End If
                vfm = "<1100#>800#>900;"
                Do While Not rsTmp.EOF
                    vDiscRemark = "" & rsTmp("Remark")
                    If ValFS("" & rsTmp("sumCheckAmt")) = 0 Then
                    Else
                        lsLine2 = ""
                        lsLine2 = lsLine2 & rsTmp("Remark") & "#"
                        lsLine2 = lsLine2 & rsTmp("CountRemark") & bmBase._T("筆") & "#"
                        lsLine2 = lsLine2 & bmBase.FormatFS(ValFS("" & rsTmp("sumCheckAmt")), gAmtFmt) & ";"

                        .AddTable(lsColFmt, lsLine, lsLine2, "", "", True)
                        moPrintForm.AddFGLine(lsLine2)
                    End If
                    rsTmp.MoveNext()
                Loop
                'Discount with no checknoDetail
                bmADODB.vSQL = "select distinct pricecap from orderi "
                ' Each distinct PriceCap among the date's price-type 'D' lines becomes its own
                ' row. Before those rows comes one row with a blank label for checks that have no
                ' 'D' line at all.
                bmADODB.vSQL = bmADODB.vSQL & " Where OPDate = " & FitsDB.goFC.QuotDate(vOPDate)
                bmADODB.vSQL = bmADODB.vSQL & "   and pricetype = 'D' "
                bmADODB.vSQL = bmADODB.vSQL & " order by pricecap "
                rsDiscType = FitsDB.goFC.Execute(bmADODB.vSQL)
                If Not rsDiscType.EOF Then
                    .CurrentY = .CurrentY + 200

                    lsColFmt = "<1100#>800#>900;"
                    lsLine = bmBase._T("折價異動#筆數#業績;")
                    .AddTable(lsColFmt, "", lsLine)
                    moPrintForm.AddFGLine(lsLine)

                    bmADODB.vSQL = "SELECT Count(*) as CountRemark, Sum(CheckAmt) as SumCheckAmt "
                    bmADODB.vSQL = bmADODB.vSQL & " From OCHECK"
                    bmADODB.vSQL = bmADODB.vSQL & " Where OPDate = " & FitsDB.goFC.QuotDate(vOPDate)
                    bmADODB.vSQL = bmADODB.vSQL & "   AND BillTime <> '' "
                    bmADODB.vSQL = bmADODB.vSQL & "   AND delmark <> 'X'"
                    bmADODB.vSQL = bmADODB.vSQL & "   And checkno not in ( "
                    bmADODB.vSQL = bmADODB.vSQL & " select distinct refcheckno from orderi "
                    bmADODB.vSQL = bmADODB.vSQL & " Where OPDate = " & FitsDB.goFC.QuotDate(vOPDate)
                    bmADODB.vSQL = bmADODB.vSQL & "   and pricetype = 'D' "
                    bmADODB.vSQL = bmADODB.vSQL & " )"
                    rsTmp = FitsDB.goFC.Execute(bmADODB.vSQL)
                    ' An aggregate query with no GROUP BY always returns a row, so the sum is read
                    ' without an EOF check. A zero sum prints nothing.
                    If ValFS("" & rsTmp("sumCheckAmt")) <> 0 Then
                        lsLine2 = ""
                        lsLine2 = lsLine2 & "#"
                        lsLine2 = lsLine2 & rsTmp("CountRemark") & bmBase._T("筆#")
                        lsLine2 = lsLine2 & bmBase.FormatFS(ValFS("" & rsTmp("sumCheckAmt")), gAmtFmt) & ";"

                        .AddTable(lsColFmt, lsLine, lsLine2, "", "", True)
                        moPrintForm.AddFGLine(lsLine2)
                    End If

                End If
                Do While Not rsDiscType.EOF
                    vPriceCap = "" & rsDiscType("PriceCap")

                    ' A check is counted under every PriceCap it has a 'D' line for. So a check
                    ' with two different price caps appears in both rows, and these rows can add
                    ' up to more than the grand total.
                    bmADODB.vSQL = "SELECT Count(*) as CountRemark, Sum(CheckAmt) as SumCheckAmt "
                    bmADODB.vSQL = bmADODB.vSQL & " From OCHECK"
                    bmADODB.vSQL = bmADODB.vSQL & " Where OPDate = " & FitsDB.goFC.QuotDate(vOPDate)
                    bmADODB.vSQL = bmADODB.vSQL & "   AND BillTime <> '' "
                    bmADODB.vSQL = bmADODB.vSQL & "   AND delmark <> 'X'"
                    bmADODB.vSQL = bmADODB.vSQL & "   And checkno in ( "
                    bmADODB.vSQL = bmADODB.vSQL & " select distinct refcheckno from orderi "
                    bmADODB.vSQL = bmADODB.vSQL & " Where OPDate = " & FitsDB.goFC.QuotDate(vOPDate)
                    bmADODB.vSQL = bmADODB.vSQL & "   and pricetype = 'D' "
                    bmADODB.vSQL = bmADODB.vSQL & "   and pricecap = " & QuotStr(vPriceCap)
                    bmADODB.vSQL = bmADODB.vSQL & " )"
                    rsTmp = FitsDB.goFC.Execute(bmADODB.vSQL)
                    If ValFS("" & rsTmp("sumCheckAmt")) <> 0 Then
                        lsLine2 = ""
                        lsLine2 = lsLine2 & vPriceCap & "#"
                        lsLine2 = lsLine2 & rsTmp("CountRemark") & bmBase._T("筆") & "#"
                        lsLine2 = lsLine2 & bmBase.FormatFS(ValFS("" & rsTmp("sumCheckAmt")), gAmtFmt) & ";"

                        .AddTable(lsColFmt, lsLine, lsLine2, "", "", True)
                        moPrintForm.AddFGLine(lsLine2)
                    End If
                    rsDiscType.MoveNext()
                Loop

            End If
            '===============================================================================================
            'VCARD
            If mvBatchKey <> "" Then
                ' The VCard log prints only when mvBatchKey is set. The business date and store
                ' are passed through to it.
                .CurrentY = .CurrentY + 100
                '20110705: With StoreID
                PrintVCardLog(vOPDate, pvStoreID)
            End If


            'Print Log
            vLogProgID = bmBase.FormatFS(pvOPDate, "YYYYMMDD") & "LOG"

            ' Exception-log rows are found by a ProgID made of the business date in YYYYMMDD form
            ' followed by "LOG". They are printed in FileDate order under their own header.
            bmADODB.vSQL = "Select * From xxAPLog"
            bmADODB.vSQL = bmADODB.vSQL & " Where ProgID = " & QuotStr(vLogProgID)

            bmADODB.vSQL = bmADODB.vSQL & " Order By FileDate "

            rsTmp = FitsDB.goFC.Execute(bmADODB.vSQL)
            If Not rsTmp.EOF Then
                .CurrentY = .CurrentY + 200
                .FontSize = 10
                .FontBold = False
                lsColFmt = "<1400#<2000;"
                lsLine = bmBase._T(" 異常記錄#  說  明;")
                .AddTable(lsColFmt, "", lsLine)
                moPrintForm.AddFGLine(lsLine)

                Do While Not rsTmp.EOF
                    lsLine2 = ""
                    lsLine2 = lsLine2 & rsTmp("ActionID") & "#"
                    lsLine2 = lsLine2 & rsTmp("LogMsg") & ";"
                    .AddTable(lsColFmt, lsLine, lsLine2, "", "", True)
                    moPrintForm.AddFGLine(lsLine2)
                    rsTmp.MoveNext()
                Loop
                .CurrentY = .CurrentY + 200
            End If

            lsSign = ""
            ' The Sign0301 parameter is trimmed, and each literal "\n" becomes a line break. For
            ' example, "Cashier\nManager" prints on two lines as a 14-point bold paragraph after a
            ' blank one. An empty or missing value prints nothing.
            If Not FitsDB.goFC.GetParamValue("Sign0301", lsSign) Then
                lsSign = ""
            Else
                lsSign = Trim(lsSign)
                lsSign = Replace(lsSign, "\n", vbCrLf)
            End If
            If lsSign <> "" Then
                .FontSize = 14
                .FontBold = True
                .Paragraph = ""
                lsLine2 = lsSign
                .Paragraph = lsLine2
            End If
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle
        End With

        vMenuTitle = GetSetting("SYS", "ID", "IDMENUTITLE", "")

        lsSetRevenue = ""
        vTxnDetail = ""
        If Not FitsDB.goFC.GetParamValue("WriteInvoice", lsSetRevenue) Then
            lsSetRevenue = ""
        Else
            lsSetRevenue = UCase(lsSetRevenue)
        End If


        If Not FitsDB.goFC.GetParamValue("HS_TXNDetail", vTxnDetail) Then
            vTxnDetail = ""
        Else
            vTxnDetail = UCase(vTxnDetail)
        End If

        Select Case lsSetRevenue
            Case "WISE"
            Case "ANGL"
        End Select


' Both the normal path and the error path finish here. Resume Next keeps any error during exit
' from being raised again.
EndProc:
        On Error Resume Next
        Exit Sub

' The tag passed to ErrorProc names this routine, so reported errors can be traced to this report.
Err_:
        Call bmBase.ErrorProc("fmAP301_PrintPayTypeSum")
        GoTo EndProc
        Resume Next
    End Sub


End Class
