' PrintCheck58mm prints a customer bill for one check on a 58 mm receipt printer. It reads the
' check header from OCHECK, optional invoice numbers from INVOICE, and the item lines from ORDERI,
' falling back to ORDERH for the table name. It streams text and ESC/POS control sequences through
' EP_Open, EP_Put, EP_Line and EP_Close. The output runs in a fixed order: printer reset, header
' block, item lines, complimentary lines, totals, barcode, payment breakdown, slip remarks, then a
' cut. Form fields such as mvOrderPID, mvPayTypeDscp and mvUserID are written here and read by
' later steps, and many Y/N fields switch whole sections on or off. Any runtime error goes to
' errHand, which resumes at lExit so the printer handle is always closed.
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' pvCPrinter is passed to every EP_ call with the handle from EP_Open, and pvCheckNo is the
    ''' key for every query. pvChangeMsg is printed only near the end, and pvRePrintFlag is appended
    ''' to the check-number line. The function returns True only when the final cut command has been
    ''' sent. It returns False if the printer cannot be opened, the check row is missing, or an
    ''' error occurs.
    ''' </summary>
    Function PrintCheck58mm(ByVal pvCPrinter As String,
                  ByVal pvCheckNo As String,
                  Optional ByVal pvChangeMsg As String = "",
                  Optional ByVal pvRePrintFlag As String = "") As Boolean

        Dim vhPrinter As IntPtr

        ' Every runtime error below jumps to errHand, which logs it and resumes at lExit, so
        ' EP_Close still runs on the handle opened here.
        On Error GoTo errHand
        ' Starts as False and is set True only after the cut command. Each early GoTo lExit
        ' therefore reports failure.
        PrintCheck58mm = False

        Dim oRst As FitsRS
        Dim oRst1 As FitsRS
        Dim oRst2 As FitsRS
        Dim vMsg As String = ""

        Dim vstrData As String
        Dim vPayType As String
        Dim v_CEscDH As String = ""
        Dim vrsPID As String
        vstrData = ""

        Dim pvBarCodeNo As Object
        ' The barcode source is the form field mvPrintCheckBarCode, not a parameter. It is split
        ' into two parts just before EscBarCode is called.
        pvBarCodeNo = mvPrintCheckBarCode

        Dim vstrData2 As String
        Dim vbarCodePID As String

        Dim vBillTime As Object
        Dim v_CCardType As String
        Dim v_CCustNo As Object

        Dim v_CCashAmt As Object
        Dim v_CCheckAmt As Object
        Dim v_CCheckDate As Object

        Dim v_CCustTotal As Integer
        Dim v_CDeductAmt As Object
        Dim vPayTypeDscp As String
        Dim v_CDiscAmt As Decimal
        Dim v_CAddOn As Object

        Dim vItemRemark As String
        Dim vInvHead1 As String
        Dim vInvHead2 As String
        Dim vRemark As String
        Dim vInvNo As String

        Dim v_CCount As Integer
        Dim v_CShortNo As Object
        Dim vItemName As String
        Dim vItemType As Object
        Dim v_vItemName As String
        Dim v_vAddOn As Object
        Dim vOrderAmt As Decimal
        Dim vPID As String

        Dim vPay1Cap As String
        Dim vPay2Cap As String
        Dim vPay3Cap As String
        Dim vPay4Cap As String

        Dim v_CDeduct As Object
        Dim v_CPayAmt1 As Object
        Dim v_CPayAmt2 As Object
        Dim v_CPayAmt3 As Object
        Dim v_CPayAmt4 As Object
        Dim v_CPayType As Object

        Dim v_CChgPrice As Decimal
        Dim vPriceCap As String
        Dim vPrintCheckNo As Object
        Dim v_CQty As Decimal
        Dim vRefKPType As Object
        Dim vCheckRemark As String
        Dim vRePrintFlag As Object
        Dim v_CAmt As Decimal

        Dim v_CServiceAmt As Decimal
        Dim vServType As String
        Dim v_CTaxAmt As Decimal
        Dim vTableName As String
        Dim vTableNo As String
        Dim vTableSeq As String
        Dim v_CVipBonus As Integer
        Dim v_CTypeNo As Object
        Dim v_CVipNo As Object
        Dim vCountFree As Object
        Dim v_CTitle As String
        Dim v_CServDscp As Object
        Dim vRecAffected As Integer

        ' vRePrintFlag ends up equal to pvRePrintFlag, and an empty flag adds nothing to the
        ' check-number line.
        If pvRePrintFlag = "" Then
            vRePrintFlag = ""
        Else
            vRePrintFlag = pvRePrintFlag
        End If
        ' If the printer cannot be opened, a message naming pvCPrinter is shown and the function
        ' leaves with False. lExit still calls EP_Close on the unopened handle, under On Error
        ' Resume Next.
        If Not EP_Open(pvCPrinter, vhPrinter, 9600, 0) Then
            vMsg = _T("出單機連線錯誤") & ":" & pvCPrinter
            frmMsg.ShowMsg(vMsg)
            GoTo lExit
        End If

        vPayTypeDscp = ""
        If pvRePrintFlag = "" Then
            vRePrintFlag = ""
        Else
            vRePrintFlag = pvRePrintFlag
        End If

        DoEvents()

        ' ESC @ initialises the printer so that size, alignment and mode settings left by an
        ' earlier job do not carry into this bill.
        vstrData = Chr(27) & "@"
        EP_Put(pvCPrinter, vhPrinter, vstrData)

        DoEvents()
        ' ESC a 0 selects left justification before anything is printed.
        vstrData = Chr(27) & "a" & Chr(0)
        EP_Put(pvCPrinter, vhPrinter, vstrData)

        ' The check header must exist. With no OCHECK row the function exits with False after the
        ' printer has already been reset, so nothing else is printed.
        vSQL = "SELECT *"
        vSQL = vSQL & " From OCHECK"
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)
        vSQL = vSQL & " ORDER BY CheckNo"
        vRecAffected = 0
        oRst2 = goFC.Execute(vSQL, vRecAffected)
        If oRst2.EOF Then GoTo lExit

        ' Appending "" turns a database null into an empty string before conversion. Missing
        ' numeric columns therefore become 0 through ValFS or Val instead of raising an error.
        v_CCheckDate = oRst2("CheckDate") & ""
        v_CCheckAmt = ValFS(oRst2("CheckAmt") & "")

        vBillTime = oRst2("BillTime") & ""
        v_CServiceAmt = ValFS(oRst2("Service") & "")
        vOrderAmt = Val(oRst2("OrderAmt") & "")
        v_CTaxAmt = ValFS(oRst2("Tax") & "")
        v_CDiscAmt = ValFS(oRst2("Discount") & "")
        v_CDeductAmt = ValFS(oRst2("DeductAmt") & "")
        ' mvServID and mvUserID are form fields overwritten for every check printed. mvUserID
        ' decides below whether the operator line shows the cashier or the POS id.
        mvServID = oRst2("ServID") & ""
        mvUserID = oRst2("UserID") & ""
        vCheckRemark = oRst2("Remark") & ""

        v_CCustTotal = ValFS(oRst2("CustTotal") & "")
        v_CCustNo = oRst2("CustNO") & ""

        v_CCashAmt = Val(oRst2("CashAmt") & "")
        v_CPayAmt1 = Val(oRst2("PayAmt1") & "")
        v_CPayAmt2 = Val(oRst2("PayAmt2") & "")
        v_CPayAmt3 = Val(oRst2("PayAmt3") & "")
        v_CPayAmt4 = Val(oRst2("PayAmt4") & "")
        v_CVipNo = oRst2("VIPNo") & ""
        v_CVipBonus = 0

        ' The payment-type caption is built here. An empty PayType gives "(現收)" when CheckAmt > 0,
        ' otherwise "(結帳)". A code that GetCodeDscp cannot resolve gives "(複式)". A resolved code
        ' gives "(desc)", or "(desc+現金)" when CashAmt > 0; for example, a code described as 信用卡
        ' with CashAmt 100 gives "(信用卡+現金)".
        v_CPayType = oRst2("PayType") & ""

        vPayType = ""
        If v_CPayType = "" Then
            vPayType = _T("現收")
            If v_CCheckAmt > 0 Then
                mvPayTypeDscp = "(" & _T("現收") & ")"
            Else
                mvPayTypeDscp = "(" & _T("結帳") & ")"
            End If
        Else
            If GetCodeDscp("PayType", v_CPayType, vPayType) = False Then
                mvPayTypeDscp = "(" & _T("複式") & ")"
            Else
                If v_CCashAmt > 0 Then      '20070208 如果有收現金，算收現付
                    mvPayTypeDscp = "(" & vPayType & "+" & _T("現金") & ")"
                Else
                    mvPayTypeDscp = "(" & vPayType & ")"
                End If
            End If
        End If


        vInvNo = ""
        v_CCardType = ""
        ' Invoice data is read only for a bill that has a BillTime and when msPrintCheckInvNo is
        ' "Y". Rows with a DelMark are excluded. Several invoices are joined with "/": invoices A1
        ' and A2 give "A1/A2", and their card types are joined the same way.
        If vBillTime <> "" And msPrintCheckInvNo = "Y" Then
            '加入發票號
            vSQL = "Select * From INVOICE "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & "   AND DelMark = '' "
            vSQL = vSQL & " ORDER BY InvNo"
            vRecAffected = 0
            oRst = goFC.Execute(vSQL, vRecAffected)
            Do While Not oRst.EOF
                If vInvNo = "" Then
                    vInvNo = oRst("InvNo") & ""
                    v_CCardType = oRst("CardType") & ""
                Else
                    vInvNo = vInvNo & "/" & oRst("InvNo") & ""
                    v_CCardType = v_CCardType & "/" & oRst("CardType") & ""
                End If
                oRst.MoveNext()
            Loop
        End If
        ' For a credit-card payment with gvInputCardType "Y", the joined card types are appended
        ' directly after the closing parenthesis of the caption. This relies on the invoice loop
        ' above having filled v_CCardType.
        If vPayType = _T("信用卡") Then '10.18.2006 增加列印信用卡末四碼
            If gvInputCardType = "Y" Then
                mvPayTypeDscp = mvPayTypeDscp & "" & v_CCardType
            End If
        End If
        vTableName = ""
        vTableNo = ""
        vTableSeq = ""
        ' There are two item queries. The sorted form groups rows with equal name, price and
        ' attributes, summing Qty and Amt, and drops rows with a non-zero price but zero amount.
        ' Those dropped rows are printed later as complimentary lines. The sorted form does not
        ' return Remark, which is why remarks are fetched row by row inside the loop.
        If msPrintCheckSort = "Y" Then
            '107/06 將同樣品名及相同價格加總
            vSQL = "SELECT i.OrderPID, i.TblName, i.TblSeq, i.TypeNo "
            vSQL = vSQL & "   , i.ItemType, i.ItemName "
            vSQL = vSQL & "   , i.PriceType, i.PriceCap, i.ServType, i.Price, i.RefKPType "
            vSQL = vSQL & "   , Sum(i.Qty) as Qty, Sum(i.Amt) as Amt "
            vSQL = vSQL & " FROM ORDERI i "
            vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & "   AND Not (i.Price <> 0 AND i.Amt = 0 ) "    'Add 20070401不印出req單
            vSQL = vSQL & " GROUP BY i.OrderPID, i.TblName, i.TblSeq "
            vSQL = vSQL & "   , i.TypeNo, i.ItemName"
            vSQL = vSQL & "   , i.ItemType, i.PriceType, i.PriceCap, i.ServType, i.Price, i.RefKPType "
            vSQL = vSQL & " ORDER BY i.OrderPID, i.TblName, i.TblSeq, i.TypeNo, i.ItemName  "
        Else
            ' The unsorted form returns every column, Remark included, in OrderPID, OrderTime and
            ' ListNo order. Priced rows with zero amount stay in this result and are printed
            ' inline as complimentary by the item loop.
            vSQL = "SELECT *"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"
        End If
        vRecAffected = 0
        oRst = goFC.Execute(vSQL, vRecAffected)

        ' The first item row gives the table name and sequence. It also seeds mvOrderPID, so the
        ' first order group does not print a merged-table marker. With no item rows, ORDERH
        ' supplies only the table name and sequence.
        If Not oRst.EOF Then
            vrsPID = oRst("OrderPID") & ""
            vTableName = oRst("TblName") & ""
            vTableSeq = oRst("TblSeq") & ""
            mvOrderPID = vrsPID
        Else
            vSQL = "SELECT *"
            vSQL = vSQL & " FROM ORDERH h "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & " order by OrderPID "
            vRecAffected = 0
            oRst1 = goFC.Execute(vSQL, vRecAffected)
            If Not oRst1.EOF Then
                vrsPID = oRst1("OrderPID") & ""
                vTableName = oRst1("TblName") & ""
                vTableSeq = oRst1("TblSeq") & ""
            End If
        End If

        ' For this one gvCustApp value, gCorpName is printed first in double size (ESC ! "0" and
        ' FS ! 12). Both modes are then reset to normal.
        If gvCustApp = "TALNONOR" Then
            vstrData = Chr(27) & "!0"
            EP_Put(pvCPrinter, vhPrinter, vstrData)

            vstrData = Chr(28) & "!" & Chr(12)
            EP_Put(pvCPrinter, vhPrinter, vstrData)

            vstrData = "    " & gCorpName & vbCrLf
            EP_Put(pvCPrinter, vhPrinter, vstrData)

            vstrData = Chr(27) & "!" & Chr(0)
            EP_Put(pvCPrinter, vhPrinter, vstrData)

            vstrData = Chr(28) & "!" & Chr(0)
            EP_Put(pvCPrinter, vhPrinter, vstrData)

        End If

        '2003/06/10 根據開關決定是否列印原帳單號
        If mvPrintCheckNoTime = "Y" Or gvHideTimeMark = "P" Then
            '由於合併帳單後的時間會比帳單號新，因此列印原帳單號
            If Mid(pvCheckNo, 7, 1) = "-" Then
                ' When position 7 is "-", the printed number is LeftFS of 7 characters, then "C",
                ' then everything from position 9, so position 8 is dropped. For example,
                ' "123456-78" becomes "123456-C8". Otherwise "-C" is inserted between LeftFS of 8
                ' characters and RightFS of 2.
                vPrintCheckNo = LeftFS(pvCheckNo, 7) & "C" & Mid(pvCheckNo, 9)
            Else
                vPrintCheckNo = LeftFS(pvCheckNo, 8) & "-C" & RightFS(pvCheckNo, 2)
            End If
        Else
            vPrintCheckNo = pvCheckNo
        End If
        ' This switch replaces the whole printed number with the bill time as hhmm plus the last
        ' character of the number built above.
        If mvPrintCheckNoCheckNo = "Y" Then
            vPrintCheckNo = Format(vBillTime, "hhmm") & RightFS(vPrintCheckNo, 1)
        End If

        ' ESC ! with the character "0" and FS ! 12 turn on double height and double width for the
        ' table header line.
        vstrData = Chr(27) & "!0"
        EP_Put(pvCPrinter, vhPrinter, vstrData)

        vstrData = Chr(28) & "!" & Chr(12)
        EP_Put(pvCPrinter, vhPrinter, vstrData)

        vstrData = Chr(27) & "a" & Chr(0) & ""
        EP_Put(pvCPrinter, vhPrinter, vstrData)
        ' When mvPrintCheckNoTblName is "Y", the table header is skipped entirely. Otherwise it
        ' reads "[帳單] name-seq", or "[帳單] name" when msPrintNoSeqNo is "Y".
        If mvPrintCheckNoTblName = "Y" Then
        Else
            If msPrintNoSeqNo = "Y" Then
                vstrData = "[" & _T("帳單") & "] " & vTableName & vbCrLf
            Else
                vstrData = "[" & _T("帳單") & "] " & vTableName & "-" & vTableSeq & vbCrLf
            End If
            EP_Line(pvCPrinter, vhPrinter, vstrData)
        End If

        ' Both print modes are reset to normal and alignment is set back to left before the body
        ' text.
        vstrData = Chr(27) & "!" & Chr(0)
        EP_Put(pvCPrinter, vhPrinter, vstrData)

        vstrData = Chr(28) & "!" & Chr(0)
        EP_Put(pvCPrinter, vhPrinter, vstrData)

        vstrData = Chr(27) & "a" & Chr(0)
        EP_Put(pvCPrinter, vhPrinter, vstrData)         '靠左列印

        EscSetSpace(vhPrinter)

        vItemRemark = ""
        vInvHead1 = ""
        vInvHead2 = ""
        vRemark = ""
        ' Up to four header lines come from the InvHead0 to InvHead3 parameters, uppercased only
        ' when GetParamValue succeeds, and printed centred with ESC a 1. InvHead0 is always
        ' printed, even when empty. InvHead3 is suppressed unless InvHead1 or InvHead2 has text.
        If msPrintCheckInvHead = "Y" Then
            If goFC.GetParamValue("InvHead0", vItemRemark) Then vItemRemark = UCase(vItemRemark)
            If goFC.GetParamValue("InvHead1", vInvHead1) Then vInvHead1 = UCase(vInvHead1)
            If goFC.GetParamValue("InvHead2", vInvHead2) Then vInvHead2 = UCase(vInvHead2)
            If goFC.GetParamValue("InvHead3", vRemark) Then vRemark = UCase(vRemark)

            vstrData = Chr(27) & "a" & Chr(1) & ""
            EP_Put(pvCPrinter, vhPrinter, vstrData)
            vstrData = "" & vItemRemark
            EP_Line(pvCPrinter, vhPrinter, vstrData)
            If vInvHead1 <> "" Then
                vstrData = vInvHead1
                EP_Line(pvCPrinter, vhPrinter, vstrData)
            End If
            If vInvHead2 <> "" Then
                vstrData = vInvHead2
                EP_Line(pvCPrinter, vhPrinter, vstrData)
            End If
            If vInvHead1 & vInvHead2 = "" Then
                vRemark = ""
            End If
            If vRemark <> "" Then
                vstrData = vRemark
                EP_Line(pvCPrinter, vhPrinter, vstrData)
            End If
            vstrData = Chr(27) & "a" & Chr(0) & ""
            EP_Put(pvCPrinter, vhPrinter, vstrData)           'set Print Left
        End If
        ' msPrintCheckNoNo "Y" leaves out the check number but keeps the payment caption and the
        ' reprint flag.
        If msPrintCheckNoNo <> "Y" Then
            vstrData = "" & _T("單號") & ": " & vPrintCheckNo & " " & mvPayTypeDscp & "" & vRePrintFlag
        Else
            vstrData = " " & mvPayTypeDscp & "" & vRePrintFlag
        End If
        EP_Line(pvCPrinter, vhPrinter, vstrData)
        ' A customer number of 16 or more characters on a bill with a pay type is masked, keeping
        ' only the RightFS four characters. For example, a 16-character number ending in 4321
        ' prints "[XXXX-XXXX-XXXX-4321]". Shorter numbers print as they are.
        If v_CCustNo <> "" Then
            If Len(v_CCustNo) >= 16 And v_CPayType <> "" Then
                vstrData = "[XXXX-XXXX-XXXX-" & RightFS(v_CCustNo, 4) & "]"
                EP_Line(pvCPrinter, vhPrinter, vstrData)
            Else
                vstrData = "[" & v_CCustNo & "]"
                EP_Line(pvCPrinter, vhPrinter, vstrData)
            End If
        End If

        ' This line shows the cashier when OCHECK recorded a UserID, otherwise the POS id from
        ' gPOSID.
        If mvUserID = "" Then
            vstrData = "" & _T("機台") & ": " & gPOSID
            EP_Line(pvCPrinter, vhPrinter, vstrData)
        Else
            vstrData = "" & _T("收銀") & ": " & mvUserID
            EP_Line(pvCPrinter, vhPrinter, vstrData)
        End If
        ' The print-time line combines the operation date gOPDate with the current clock in HH:mm,
        ' so a reprint shows when it was printed, not when the bill was made.
        If Val(v_CCustTotal) < 1 Then
            vstrData = _T("印單") & ": " & gOPDate & "  " & Format$(Now, "HH:mm")
        Else
            vstrData = _T("印單") & ": " & gOPDate & "  " & Format$(Now, "HH:mm")
        End If
        EP_Line(pvCPrinter, vhPrinter, vstrData)

        ' With msPrintCheckVipName "Y", the member's name is looked up in CUST, and points are
        ' added only when gdVIPPointRate is positive. TBonusAmt is kept in v_CVipBonus for the
        ' balance lines near the end. If no CUST row matches, the line keeps the number-only form
        ' and the balance stays 0.
        If v_CVipNo <> "" Then
            vstrData = "" & _T("會員編號") & ": " & v_CVipNo & ""
            If msPrintCheckVipName = "Y" Then   '1/16/09 增加於帳單上顯示會員姓名及目前點數
                vSQL = "select CustNo, CustName, TBonusAmt, TPoint "
                vSQL = vSQL & " From CUST "
                vSQL = vSQL & " Where CustNo = " & QuotStr(v_CVipNo)
                vRecAffected = 0
                ' oRst2 is reused for the CUST lookup. This is only possible because every OCHECK
                ' field needed was copied into locals earlier.
                oRst2 = goFC.Execute(vSQL, vRecAffected)
                If Not oRst2.EOF Then
                    If Val(gdVIPPointRate) > 0 Then
                        vstrData = _T("會員") & ": " & oRst2("CustName") & "(" & v_CVipNo & ")" & " " & _T("點數") & ":" & oRst2("TPoint")
                    Else
                        vstrData = _T("會員") & ": " & oRst2("CustName") & "(" & v_CVipNo & ")"
                    End If
                    v_CVipBonus = Val(oRst2("TBonusAmt") & "")
                End If
            End If
            EP_Line(pvCPrinter, vhPrinter, vstrData)
        End If

        ' The same condition as the invoice query applies here, so vInvNo is filled whenever this
        ' line is printed.
        If vBillTime <> "" And msPrintCheckInvNo = "Y" Then
            vstrData = _T("發票號碼") & ": " & vInvNo
            EP_Line(pvCPrinter, vhPrinter, vstrData)
        End If

        vstrData = Chr(27) & "!" & Chr(0)
        ' A two-byte length prefix, low byte first, is placed before the 3-byte ESC ! 0 command,
        ' giving Chr(3) & Chr(0) & ESC ! 0. Other commands in this function are sent through
        ' EP_Put without such a prefix.
        vstrData = Chr(Len(vstrData) Mod 256) & Chr(Len(vstrData) \ 256) & vstrData
        EP_Put(pvCPrinter, vhPrinter, vstrData)

        ' The 30-dash rule sets the bill width that item lines are padded to: 24 name columns, a
        ' space, and 5 amount columns.
        vstrData = "------------------------------"
        EP_Line(pvCPrinter, vhPrinter, vstrData)

        vstrData = " " & _T("品名") & " x " & _T("數量") & "             " & _T("金額")
        EP_Line(pvCPrinter, vhPrinter, vstrData)

        vstrData = "------------------------------"
        EP_Line(pvCPrinter, vhPrinter, vstrData)

        ' The registry value AP7\KP\EscP_DH = "Y" prints the item lines in double height only (ESC
        ' ! 16 and FS ! 8). The sizes are reset after both item loops.
        v_CEscDH = GetSetting("AP7", "KP", "EscP_DH", "")
        If v_CEscDH = "Y" Then
            vstrData = Chr(27) & "!" & Chr(16)
            EP_Put(pvCPrinter, vhPrinter, vstrData)
            vstrData = Chr(28) & "!" & Chr(8)
            EP_Put(pvCPrinter, vhPrinter, vstrData)
        End If

        ' v_CCount counts printed portions for the "合計" line. v_CDeduct sums the deduction rows
        ' used in the 消費額 and 抵扣額 lines. v_vAddOn sums the amounts of NT rows.
        v_CCount = 0

        v_CDeduct = 0
        v_vAddOn = 0

        Do While Not oRst.EOF
            vItemName = oRst("ItemName") & ""
            vItemType = oRst("ItemType") & ""
            vPriceCap = oRst("PriceCap") & ""
            v_CChgPrice = ValFS(oRst("Price") & "")
            v_CTypeNo = Val(oRst("TypeNo") & "")
            v_CQty = Val(oRst("Qty") & "")
            v_CAmt = Val(oRst("Amt") & "")
            vPID = oRst("OrderPID") & ""
            vRefKPType = oRst("RefKPType") & ""
            vServType = oRst("ServType") & ""

            ' For item names ending in ")", a price caption of 例 or 小 is cleared, so the line
            ' prints without the "-caption" suffix.
            If RightFS(vItemName, 1) = ")" Then        '雞、庫、特殊時價 隱藏金額為0_Add 20070406
                Select Case vPriceCap
                    Case _T("例"), _T("小")
                        vPriceCap = ""
                End Select
            End If

            ' v_CShortNo is the displayed name. It gets "[ServType]" unless mvChkNoServType is "Y"
            ' or the table name already starts with 外賣, 外帶 or 外送. It gets "*ND" for TypeNo 100 or
            ' higher, or for ItemType ND.
            v_CShortNo = vItemName
            If vServType <> "" Then             'ADD 20070401外賣顯示為[外賣]
                If mvChkNoServType <> "Y" Then
                    Select Case LeftFS(vTableName, 2)   'ADD 20070409_外賣類帳單不再加註
                        Case _T("外賣"), _T("外帶"), _T("外送")
                        Case Else
                            v_CShortNo = v_CShortNo & "[" & vServType & "]"
                    End Select
                End If
            End If
            If v_CTypeNo >= 100 Or vItemType = "ND" Then
                v_CShortNo = v_CShortNo & "*ND"
            End If
            ' Rows arrive ordered by OrderPID, so each change of order id prints one
            ' length-prefixed merged-table marker and then ESC d 1 to feed a line. mvOrderPID is
            ' updated so the marker is not repeated within that group. The marker prints even if
            ' every row of the group is skipped afterwards.
            If vPID <> mvOrderPID Then      '併單桌_Modify 20070108
                vstrData = " ." & _T("併單桌") & ":" & vPID & "."
                vstrData = Chr(Len(vstrData) Mod 256) & Chr(Len(vstrData) \ 256) & vstrData
                EP_Put(pvCPrinter, vhPrinter, vstrData)

                vstrData = Chr(27) & "d" & Chr(1)
                vstrData = Chr(Len(vstrData) Mod 256) & Chr(Len(vstrData) \ 256) & vstrData
                EP_Put(pvCPrinter, vhPrinter, vstrData)
                mvOrderPID = vPID
            End If
            ' Zero-quantity rows are skipped after the marker check, so they never print or count.
            If v_CQty = 0 Then GoTo NextRecord


            ' ItemType decides skipping, indenting and counting. For S1 and SN rows with price 0
            ' and msPrintCheckSkip "Y", a numeric MenuItem Remark becomes the price; for example,
            ' Remark "50" with Qty 2 gives price 50 and amount 100.
            Select Case vItemType
                Case "S1", "SN"
                    If msPrintCheckSkip = "Y" And v_CChgPrice = 0 Then
                        vCountFree = 0
                        vSQL = "Select Remark From MenuItem"
                        vSQL = vSQL & " Where ItemName = " & QuotStr(vItemName)
                        vSQL = vSQL & "   And TypeNo = " & Val(v_CTypeNo)
                        vRecAffected = 0
                        oRst1 = goFC.Execute(vSQL, vRecAffected)
                        If Not oRst1.EOF Then
                            vCountFree = Val(oRst1("Remark") & "")
                            If vCountFree > 0 Then
                                v_CChgPrice = vCountFree
                                v_CAmt = v_CChgPrice * v_CQty
                            End If
                        End If
                    End If
                ' S2, S3 and SX rows are indented with " -". When skipping is on, rows with zero
                ' amount are dropped, and so are rows whose name starts with "^" and whose price
                ' is positive.
                Case "S2", "S3", "SX"
                    If msPrintCheckSkip = "Y" Then
                        If Val(v_CAmt) = 0 Then
                            '免費消費，不印在帳單上
                            GoTo NextRecord
                        End If
                        If v_CChgPrice > 0 And LeftFS(vItemName, 1) = "^" Then
                            '改價且為餐券，不印在帳單上
                            GoTo NextRecord
                        End If
                    End If
                    v_CShortNo = " -" & v_CShortNo
                    If v_CChgPrice >= 0 Then v_CCount = v_CCount + v_CQty
                ' A1, T1, AN and TN rows are printed in parentheses and are never added to
                ' v_CCount.
                Case "A1", "T1", "AN", "TN"    '立即沖銷
                    If msPrintCheckSkip = "Y" Then
                        If Val(v_CAmt) = 0 Then GoTo NextRecord
                    End If
                    v_CShortNo = " (" & v_CShortNo & ")"
                Case "NT"      '次低價
                    v_vAddOn = v_vAddOn + v_CAmt
                    '增加計算點菜數量部份
                    If v_CChgPrice >= 0 Then v_CCount = v_CCount + v_CQty
                Case Else
                    If v_CChgPrice >= 0 Then v_CCount = v_CCount + v_CQty
            End Select

            ' A negative price marks a deduction row. With mvChkNoDeductDetail "Y", rows with an
            ' empty RefKPType whose name does not start with 支出 are only added to v_CDeduct and
            ' are not printed.
            vItemRemark = ""
            If v_CChgPrice < 0 Then
                If mvChkNoDeductDetail = "Y" Then
                    '消費者帳單，不印折抵之明細 2002/06/03
                    If vRefKPType = "" And LeftFS(vItemName, 2) <> _T("支出") Then
                        v_CDeduct = v_CDeduct + Val(v_CAmt)
                        GoTo NextRecord
                    End If
                End If

                ' In sorted mode the grouped row has no Remark, so the underlying ORDERI rows with
                ' the same order, name and price are re-read. Their Amt values are summed for IA,
                ' NS, SN and SX types, and their remarks are concatenated. Two rows of -50
                ' therefore add -100, the same total as the grouped Amt.
                If msPrintCheckSort = "Y" Then
                    '107/06 將同樣品名及相同價格加總
                    vSQL = "Select Remark, Amt "
                    vSQL = vSQL & " From ORDERI"
                    vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo)
                    vSQL = vSQL & "   AND OrderPID = " & QuotStr(vPID)
                    vSQL = vSQL & "   AND ItemName = " & QuotStr(vItemName)
                    vSQL = vSQL & "   AND Price = " & Val(v_CChgPrice)
                    vSQL = vSQL & " order by OrderTime"
                    vRecAffected = 0
                    oRst1 = goFC.Execute(vSQL, vRecAffected)
                    Do While Not oRst1.EOF

                        If vItemName <> _T("支出") Then
                            Select Case vItemType
                                Case "IA", "NS", "SN", "SX"
                                    v_CDeduct = v_CDeduct + Val(oRst1("Amt") & "")
                            End Select
                        End If
                        vItemRemark = vItemRemark & oRst1("Remark")

                        oRst1.MoveNext()
                    Loop
                Else
                    ' In unsorted mode the current row's own amount and Remark are used directly,
                    ' with the same 支出 exclusion and type filter.
                    If vItemName <> _T("支出") Then        '2002/08/27 支出項目不應列入計算
                        Select Case vItemType
                            Case "IA", "NS", "SN", "SX"
                                v_CDeduct = v_CDeduct + v_CAmt
                        End Select
                    End If
                    vItemRemark = oRst("Remark") & ""
                End If

                If vItemRemark <> "" Then
                    v_CShortNo = v_CShortNo & "[" & vItemRemark & "]"
                End If

            Else
                ' Positive-price rows get remarks only when msPrintCheckItemRemark is "Y". In
                ' sorted mode the remarks are gathered the same way as for deductions, but no
                ' amounts are summed.
                If msPrintCheckItemRemark = "Y" Then
                    '消費者帳單顯示項目備註 2003/06/24
                    If msPrintCheckSort = "Y" Then
                        vSQL = "Select Remark, Amt "
                        vSQL = vSQL & " From ORDERI"
                        vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo)
                        vSQL = vSQL & "   AND OrderPID = " & QuotStr(vPID)
                        vSQL = vSQL & "   AND ItemName = " & QuotStr(vItemName)
                        vSQL = vSQL & "   AND Price = " & Val(v_CChgPrice)
                        vSQL = vSQL & " order by OrderTime"
                        vRecAffected = 0
                        oRst1 = goFC.Execute(vSQL, vRecAffected)
                        Do While Not oRst1.EOF
                            vItemRemark = vItemRemark & oRst1("Remark")
                            oRst1.MoveNext()
                        Loop
                    Else
                        vItemRemark = oRst("Remark") & ""
                    End If

                    If vItemRemark <> "" Then
                        v_CShortNo = v_CShortNo & "[" & vItemRemark & "]"
                    End If
                End If
            End If

            v_vItemName = ""

            '有單價但金額為0的項目列為招待
            If v_CChgPrice <> 0 And v_CAmt = 0 And v_CQty <> 0 Then
                ' A row with a price and quantity but zero amount prints as 招待 (complimentary)
                ' with its nominal value Qty × Price. For example, Qty 2 at 80 shows "x2(160)", or
                ' just "x2" when mvPrintCheckNoFreeAmt is "Y". The name is padded to 24 columns in
                ' both branches.
                v_CAddOn = v_CQty * v_CChgPrice
                v_vItemName = ""
                If vPriceCap = "" Then
                    v_vItemName = v_vItemName & vItemName
                Else
                    v_vItemName = v_vItemName & vItemName & "-" & vPriceCap
                End If

                If mvPrintCheckNoFreeAmt = "Y" Then
                    v_vItemName = v_vItemName & " x" & v_CQty
                Else
                    v_vItemName = v_vItemName & " x" & v_CQty & "(" & v_CAddOn & ")"
                End If
                If LenB(v_vItemName) <= 24 Then
                    vstrData = FixLenLeft(v_vItemName, 24)
                    vstrData = vstrData & " " & _T("招待")
                    EP_Line(pvCPrinter, vhPrinter, vstrData)
                Else
                    vstrData = FixLenLeft(v_vItemName, 24)
                    vstrData = vstrData & " " & _T("招待")
                    EP_Line(pvCPrinter, vhPrinter, vstrData)
                End If
            Else
                ' Normal lines show "name", "name(price)" for 時價 items, or "name-caption", then "
                ' xQty". For example, "Soup-大 x2" fits in 24 columns and gets the amount
                ' right-aligned in 5 columns on the same line. A longer name prints alone, and the
                ' amount follows on the next line after 25 spaces.
                If vPriceCap = "" Then
                    v_vItemName = v_vItemName & v_CShortNo
                ElseIf vPriceCap = _T("時價") Then
                    v_vItemName = v_vItemName & v_CShortNo & "(" & v_CChgPrice & ")"
                Else
                    v_vItemName = v_vItemName & v_CShortNo & "-" & vPriceCap
                End If
                v_vItemName = v_vItemName & " x" & v_CQty
                If LenB(v_vItemName) <= 24 Then
                    vstrData = FixLenLeft(v_vItemName, 24)
                    vstrData = vstrData & " " & FixLenRight(FormatFS(v_CAmt, gAmtFmt), 5)
                    EP_Line(pvCPrinter, vhPrinter, vstrData)
                Else
                    vstrData = v_vItemName
                    EP_Line(pvCPrinter, vhPrinter, vstrData)
                    vstrData = Space(25) & FixLenRight(FormatFS(v_CAmt, gAmtFmt), 5)
                    EP_Line(pvCPrinter, vhPrinter, vstrData)
                End If
            End If
' Every skip path lands here, so the recordset always advances and the loop ends at EOF.
NextRecord:
            oRst.MoveNext()
        Loop

        ' In sorted mode the priced rows with zero amount excluded above are grouped and printed
        ' here as 招待 lines. Unlike the first pass, every one of these rows is added to v_CCount.
        If msPrintCheckSort = "Y" Then
            '107/06 將同樣品名及相同價格加總,且併入單號中
            vSQL = "SELECT i.OrderPID "
            vSQL = vSQL & "   , i.ItemName"
            vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price "
            vSQL = vSQL & "   , Sum(Qty) as Qty, Sum(Amt) as Amt "
            vSQL = vSQL & " FROM ORDERI i "
            vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & "   AND (i.Price <> 0 AND i.Amt = 0 ) "
            vSQL = vSQL & " GROUP BY i.OrderPID"
            vSQL = vSQL & "   , i.ItemName"
            vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price "
            vSQL = vSQL & " ORDER BY i.OrderPID, i.ItemName, PriceType, PriceCap, i.ServType"
            vRecAffected = 0
            oRst = goFC.Execute(vSQL, vRecAffected)
            Do While Not oRst.EOF
                vItemName = oRst("ItemName") & ""
                vPriceCap = oRst("PriceCap") & ""
                v_CQty = Val(oRst("Qty") & "")
                v_CChgPrice = Val(oRst("Price") & "")

                v_CAddOn = v_CQty * v_CChgPrice

                v_CTitle = _T("招待")
                If v_CAmt = 0 And UCase(vPayTypeDscp) = "F" Then      '2007/10 新增Free 為>F
                    v_CTitle = _T("招待")
                End If
                ' Zero-quantity groups are skipped before they are counted or printed.
                If v_CQty = 0 Then GoTo NextCheckItem
                v_CCount = v_CCount + v_CQty
                v_vItemName = ""
                If vPriceCap = "" Then
                    v_vItemName = v_vItemName & vItemName
                Else
                    v_vItemName = v_vItemName & vItemName & "-" & vPriceCap
                End If
                If mvPrintCheckNoFreeAmt = "Y" Then
                    v_vItemName = v_vItemName & " x" & v_CQty
                Else
                    v_vItemName = v_vItemName & " x" & v_CQty & "(" & v_CAddOn & ")"
                End If
                If LenB(v_vItemName) <= 24 Then
                    vstrData = FixLenLeft(v_vItemName, 24)
                    vstrData = vstrData & " " & _T("招待")
                    EP_Line(pvCPrinter, vhPrinter, vstrData)
                Else
                    vstrData = FixLenLeft(v_vItemName, 24)
                    vstrData = vstrData & " " & _T("招待")
                    EP_Line(pvCPrinter, vhPrinter, vstrData)
                End If
NextCheckItem:
                oRst.MoveNext()
            Loop

        End If

        ' Both print modes are reset so that the totals print in normal size even when EscP_DH
        ' made the items double height.
        vstrData = Chr(27) & "!" & Chr(0)
        EP_Put(pvCPrinter, vhPrinter, vstrData)     '還原大小

        vstrData = Chr(28) & "!" & Chr(0)
        EP_Put(pvCPrinter, vhPrinter, vstrData)

        vstrData = "------------------------------"
        EP_Line(pvCPrinter, vhPrinter, vstrData)

        ' The portion count prints only when the registry value AP7\WS\chkCountItem is "Y".
        If GetSetting("AP7", "WS", "chkCountItem", "") = "Y" Then
            vstrData = "                  <" & _T("合計") & ": " & v_CCount & _T("份") & ">"
            EP_Line(pvCPrinter, vhPrinter, vstrData)
        End If

        ' When deductions were collected, the consumption line shows OrderAmt minus v_CDeduct. For
        ' example, OrderAmt 500 with v_CDeduct -100 shows 600.
        If v_CDeduct <> 0 Then
            vstrData = "" & _T("消費額") & ": " & FixLenRight(Format$(vOrderAmt - v_CDeduct, gAmtFmt), 8) & _
        _T("元")
            EP_Line(pvCPrinter, vhPrinter, vstrData)
        Else

            vstrData = "" & _T("消費額") & ": " & FixLenRight(Format$(vOrderAmt, gAmtFmt), 8) & _
        _T("元")
            EP_Line(pvCPrinter, vhPrinter, vstrData)

        End If

        ' The service charge prints only when it is positive, with the caption from
        ' mvPrintCheckServiceCap.
        If Val(v_CServiceAmt) > 0 Then
            vstrData = FixLenRight(Format$(v_CServiceAmt, gAmtFmt), 8) & _
           _T("元")
            vstrData = mvPrintCheckServiceCap & ": " & vstrData
            EP_Line(pvCPrinter, vhPrinter, vstrData)
        End If


        If v_CDeduct <> 0 Then
            vstrData = "" & _T("抵扣額") & ": " & FixLenRight(Format$(v_CDeduct, gAmtFmt), 8) & _
        _T("元")
            EP_Line(pvCPrinter, vhPrinter, vstrData)
        End If

        ' The discount is shown as a negative amount. Unless AP7\KP\chkNoDiscountNote is "Y", the
        ' check remark follows in angle brackets when present.
        If Val(v_CDiscAmt) > 0 Then
            If GetSetting("AP7", "KP", "chkNoDiscountNote", "") = "Y" Then
                vstrData = FixLenRight("-" & Format$(v_CDiscAmt, gAmtFmt), 8) & _
               _T("元") & " "
                vstrData = "" & _T("折扣額") & ": " & vstrData
            Else
                If vCheckRemark = "" Then
                    vstrData = FixLenRight("-" & Format$(v_CDiscAmt, gAmtFmt), 8) & _
                   _T("元") & " "
                Else
                    vstrData = FixLenRight("-" & Format$(v_CDiscAmt, gAmtFmt), 8) & _
                   _T("元") & "  <" & vCheckRemark & ">"
                End If
                vstrData = "折扣額: " & vstrData
            End If
            EP_Line(pvCPrinter, vhPrinter, vstrData)
        End If

        ' Tax prints only when it is positive, with the caption mvTaxCap.
        If Val(v_CTaxAmt) > 0 Then
            vstrData = FixLenRight(Format$(v_CTaxAmt, gAmtFmt), 8) & _
           _T("元") & " "

            vstrData = mvTaxCap & ":" & vstrData        '2003/03/03 需可由參數設定
            EP_Line(pvCPrinter, vhPrinter, vstrData)
        End If

        ' DeductAmt is formatted as #,##0 rather than gAmtFmt. With gvCustCheckType "4", the
        ' member balance read from CUST is appended; it is 0 when no member lookup ran.
        If Val(v_CDeductAmt) <> 0 Then
            vstrData = FixLenRight(Format$(v_CDeductAmt, "#,##0"), 8) & _
           _T("元") & " "

            vstrData = gvDeductAmtCap + ": " + vstrData
            If gvCustCheckType = "4" Then    '20081017 POS列印額度餘額
                vstrData = vstrData & ", " & _T("餘額") & ": " & Format$(v_CVipBonus, "#,##0")   '2009/01/12 目前會員餘額
            End If
            EP_Line(pvCPrinter, vhPrinter, vstrData)
        End If

        ' A bill whose table name is 會員加值 also prints the balance after top-up when
        ' gvCustCheckType is "4".
        If vTableName = _T("會員加值") Then
            If gvCustCheckType = "4" Then    '20081017 POS列印額度餘額
                vstrData = _T("加值後餘額") & ": " & Format$(v_CVipBonus, "#,##0")   '2009/01/12 目前會員餘額
                EP_Line(pvCPrinter, vhPrinter, vstrData)
            End If
        End If


        vstrData = ""
        EP_Line(pvCPrinter, vhPrinter, vstrData)      '空一行

        ' The grand total prints in double height and double width. Each mode command is
        ' length-prefixed, and both are reset to normal immediately afterwards.
        vstrData = Chr(27) & "!0"
        vstrData = Chr(Len(vstrData) Mod 256) & Chr(Len(vstrData) \ 256) & vstrData
        EP_Put(pvCPrinter, vhPrinter, vstrData)
        vstrData = Chr(28) & "!" & Chr(12)      '使用倍高倍寬
        vstrData = Chr(Len(vstrData) Mod 256) & Chr(Len(vstrData) \ 256) & vstrData
        EP_Put(pvCPrinter, vhPrinter, vstrData)

        vstrData = _T("總計") & ":" & Format(v_CCheckAmt, gAmtFmt) & _T("元")
        vstrData = FixLenLeft(vstrData, PASSTHROUGH)
        EP_Line(pvCPrinter, vhPrinter, vstrData)

        vstrData = Chr(27) & "!" & Chr(0)         ''還原正常大小
        vstrData = Chr(Len(vstrData) Mod 256) & Chr(Len(vstrData) \ 256) & vstrData
        EP_Put(pvCPrinter, vhPrinter, vstrData)
        vstrData = Chr(28) & "!" & Chr(0)
        vstrData = Chr(Len(vstrData) Mod 256) & Chr(Len(vstrData) \ 256) & vstrData
        EP_Put(pvCPrinter, vhPrinter, vstrData)

        ' pvChangeMsg prints only when msPrintCheckChange is "Y" and the bill has a BillTime. It
        ' is sent with EP_Put and no line end, so the blank EP_Line that follows ends its line.
        If msPrintCheckChange = "Y" And vBillTime <> "" Then    '餘額_Add 20070328
            If pvChangeMsg = "" Then
                v_CServDscp = ""
            Else
                v_CServDscp = pvChangeMsg
            End If
            If v_CServDscp <> "" Then
                vstrData = v_CServDscp
                EP_Put(pvCPrinter, vhPrinter, vstrData)
            End If
        End If
        vstrData = ""
        EP_Line(pvCPrinter, vhPrinter, vstrData)

        vstrData2 = ""
        vbarCodePID = ""
        ' The barcode value is split into its first three characters and everything from position
        ' 5, skipping position 4. For example, "ABC-12345" gives "ABC" and "12345". An empty value
        ' passes two empty strings.
        If pvBarCodeNo <> "" Then
            vstrData2 = Mid$(pvBarCodeNo, 1, 3)
            vbarCodePID = Mid$(pvBarCodeNo, 5)
        End If
        EscBarCode(vhPrinter, vstrData2, vbarCodePID, v_CCheckAmt, pvCheckNo)

        vstrData = ""
        EP_Line(pvCPrinter, vhPrinter, vstrData)

        vPay1Cap = ""
        vPay2Cap = ""
        vPay3Cap = ""
        vPay4Cap = ""

        vstrData = ""

        ' For PayType "X", each amount is listed inside "  (" and ")" with captions from
        ' getMainPayType. Cash is listed when it is non-zero, and the four other amounts only when
        ' they are positive.
        If v_CPayType = "X" Then
            Call getMainPayType(vPay1Cap, vPay2Cap, vPay3Cap, vPay4Cap)

            vstrData = "  ("
            EP_Put(pvCPrinter, vhPrinter, vstrData)
            vstrData = ""

            If v_CCashAmt <> 0 Then
                vstrData = vstrData & _T("現金") & ":" & Format(v_CCashAmt, gAmtFmt) & " "
            End If

            If v_CPayAmt1 > 0 Then
                vstrData = vstrData & vPay1Cap & ":" & Format(v_CPayAmt1, gAmtFmt) & " "
            End If

            If v_CPayAmt2 > 0 Then
                vstrData = vstrData & vPay2Cap & ":" & Format(v_CPayAmt2, gAmtFmt) & " "
            End If

            If v_CPayAmt3 > 0 Then
                vstrData = vstrData & vPay3Cap & ":" & Format(v_CPayAmt3, gAmtFmt) & " "
            End If

            If v_CPayAmt4 > 0 Then
                vstrData = vstrData & vPay4Cap & ":" & Format(v_CPayAmt4, gAmtFmt)
            End If

            EP_Put(pvCPrinter, vhPrinter, vstrData)

            vstrData = ")"
            EP_Line(pvCPrinter, vhPrinter, vstrData)

        Else    '2002/08/27 修正多種付款方式沒有印到
            ' Any other non-empty pay type gets the same breakdown, but only when cash was also
            ' taken.
            If v_CPayType <> "" And v_CCashAmt <> 0 Then
                Call getMainPayType(vPay1Cap, vPay2Cap, vPay3Cap, vPay4Cap)
                vstrData = "  ("
                EP_Put(pvCPrinter, vhPrinter, vstrData)
                vstrData = ""
                If v_CCashAmt <> 0 Then
                    vstrData = vstrData & _T("現金") & ":" & Format(v_CCashAmt, gAmtFmt) & " "   '2002/09/21 加空白
                End If
                If v_CPayAmt1 > 0 Then
                    vstrData = vstrData & vPay1Cap & ":" & Format(v_CPayAmt1, gAmtFmt) & " "   '2002/09/21 加空白
                End If

                If v_CPayAmt2 > 0 Then
                    vstrData = vstrData & vPay2Cap & ":" & Format(v_CPayAmt2, gAmtFmt) & " "   '2002/09/21 加空白
                End If

                If v_CPayAmt3 > 0 Then
                    vstrData = vstrData & vPay3Cap & ":" & Format(v_CPayAmt3, gAmtFmt) & " "   '2002/09/21 加空白
                End If

                If v_CPayAmt4 > 0 Then
                    vstrData = vstrData & vPay4Cap & ":" & Format(v_CPayAmt4, gAmtFmt)
                End If

                EP_Put(pvCPrinter, vhPrinter, vstrData)
                vstrData = ")"
                EP_Line(pvCPrinter, vhPrinter, vstrData)

            End If
        End If

        '加入簽單

        If v_CCustNo <> "" Then
            ' A signature line is added for customer bills captioned (複式) or (公司招待), using the
            ' same 16-character masking as the header.
            If mvPayTypeDscp = "(" & _T("複式") & ")" Or mvPayTypeDscp = "(" & _T("公司招待") & ")" Then
                vstrData = " SIGN:[" & IIf(Len(v_CCustNo) >= 16 And v_CPayType <> "", "XXXX-XXXX-XXXX-" & RightFS(v_CCustNo, 4), v_CCustNo) & "] "
                EP_Line(pvCPrinter, vhPrinter, vstrData)
            End If
        End If

        ' One extra blank line is printed when gsBatchKey is set.
        If gsBatchKey <> "" Then
            vstrData = ""
            EP_Line(pvCPrinter, vhPrinter, vstrData)
        End If

        ' mvSlipRemark always prints, even when empty. The four numbered remarks print indented by
        ' two spaces, and only when they have text.
        vstrData = mvSlipRemark
        EP_Line(pvCPrinter, vhPrinter, vstrData)
        If mvSlipRemark1 <> "" Then
            vstrData = "  " & mvSlipRemark1
            EP_Line(pvCPrinter, vhPrinter, vstrData)
        End If
        If mvSlipRemark2 <> "" Then
            vstrData = "  " & mvSlipRemark2
            EP_Line(pvCPrinter, vhPrinter, vstrData)
        End If
        If mvSlipRemark3 <> "" Then
            vstrData = "  " & mvSlipRemark3
            EP_Line(pvCPrinter, vhPrinter, vstrData)
        End If
        If mvSlipRemark4 <> "" Then
            vstrData = "  " & mvSlipRemark4
            EP_Line(pvCPrinter, vhPrinter, vstrData)
        End If
        ' FS S 0 0 sets the left and right spacing of double-byte characters to zero, sent with
        ' the two-byte length prefix.
        vstrData = Chr(28) & Chr(83) & Chr(0) & Chr(0)
        vstrData = Chr(Len(vstrData) Mod 256) & Chr(Len(vstrData) \ 256) & vstrData
        EP_Put(pvCPrinter, vhPrinter, vstrData)
        ' GS V 66 0 feeds the paper to the cutting position and performs a partial cut, which ends
        ' the bill.
        vstrData = Chr(29) & Chr(86) & Chr(66) & Chr(0)
        EP_Put(pvCPrinter, vhPrinter, vstrData)

        DoEvents()
        ' Reached only after every section and the cut have been sent.
        PrintCheck58mm = True

lExit:
        ' Resume Next keeps a failing EP_Close from re-entering errHand and looping back to lExit.
        On Error Resume Next
        EP_Close(pvCPrinter, vhPrinter)
        Exit Function

errHand:
        ' The error is reported under this function's name, and Resume lExit closes the printer
        ' with the result still False.
        ErrorProc("frmTM88_PrintCheck58mm") : Resume lExit
    End Function

End Class
