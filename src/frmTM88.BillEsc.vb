' Prints one settled check as an ESC/POS receipt. It opens the printer, reads the check header
' from OCHECK and the item rows from ORDERI, and falls back to ORDERH for the table when there are
' no rows. When those options are on, it also reads invoices and the CUST member record.
' Everything goes out as text and control bytes through EP_Put and EP_Line. Many mv/ms form flags,
' globals and GetSetting values steer the layout, but only mvOrderPID, mvServID, mvUserID and
' mvPayTypeDscp are written here. The portion count and deduction total are built while the items
' are walked and printed afterwards, so the order of the sections matters.
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    Function PrintCheckESC(ByVal pvCPrinter As String, ByVal pvCheckNo As String _
            , Optional ByVal pvChangeMsg As String = "", Optional ByVal pvRePrintFlag As String = "") As Boolean
        ' Any runtime error jumps to ErrHand, which logs it and falls into ChkExit, so the printer
        ' is closed and the function returns False.
        On Error GoTo ErrHand
        Dim lhPrinter As IntPtr
        Dim rs As FitsRS, rs1 As FitsRS, rs2 As FitsRS
        Dim errMsg As String
        Dim bc As String
        Dim sEscDH As String = ""
        Dim lcPrintCmd As String            '列印的指令
        Dim lcTemp1 As String
        Dim lcRePrint As Object
        PrintCheckESC = False : errMsg = "" : bc = "" : sEscDH = "" : sEscDH = ""

        'L20170502A:顯示重複列印時間
        If pvRePrintFlag = "" Then
            lcRePrint = ""
        Else
            lcRePrint = pvRePrintFlag
        End If

        ' The 9600 value is passed straight to EP_Open. On failure a message naming the printer is
        ' shown and ChkExit returns False before anything is printed.
        If Not EP_Open(pvCPrinter, lhPrinter, 9600) Then
            errMsg = _T("出單機連線錯誤") & ":" & pvCPrinter
            frmMsg.ShowMsg(errMsg)
            GoTo ChkExit
        End If

        Dim lcInvPrintNoCheckNo As String
        Dim lcInvPrintNoTime As String
        Dim lcInvPrintNoTblName As String
        Dim lcInvPrintBarCode As String
        Dim lcInvPrintInvNo As String
        Dim lcInvPrintSort As String
        Dim lcInvPrintType As String
        Dim lcInvPrintVipName As String
        Dim lcInvPrintVipPoint As String
        Dim lcInvPrintCash As String
        Dim inPos As Integer
        Dim lcInvPrintRemark As String
        Dim lcInvTaxCap As String
        Dim lcInvHead0 As String
        Dim lcInvHead1 As String
        Dim lcInvHead2 As String
        Dim lcInvHead3 As String
        Dim lcFileName As String
        Dim vP As Object
        Dim ff As Integer
        Dim fc As String
        Dim fp As String
        Dim vOrderPID As Object
        Dim vTotalPerson As Object        'ORDERH.PersonTotal+CustNum...
        Dim vSeqPrice As Object
        Dim vQty As Decimal
        Dim vItemName As String
        Dim vItemName1 As Object
        Dim vRemark As String
        Dim vTblName As String, vSeqNo As String
        Dim lcDeductCap As String
        Dim vCustNo As String
        Dim vBillTime As Object
        Dim vOrderAmt As Decimal
        Dim vCheckAmt As Object
        Dim vServiceAmt As Decimal
        Dim vTaxAmt As Decimal
        Dim vDiscountAmt As Decimal
        Dim vDeductAmt As Object
        Dim vSalesID As Object
        Dim vCustomCnt As Integer
        Dim vPayType As String
        Dim vPayDscp As String
        Dim lcCheckNo As Object
        Dim vCustKey As String      'CheckHead
        Dim vCashAmt As Object
        Dim vPayAmt1 As Object
        Dim vPayAmt2 As Object
        Dim vPayAmt3 As Object
        Dim vPayAmt4 As Object
        Dim vAmt As Decimal
        Dim vSeqAmt As Object
        Dim lcItemType As String
        Dim lcTotalCutDisc As Object
        Dim vSalesKPType As String
        Dim vCustCheckBalance As Object
        Dim vSkipFlag As String
        Dim lcServType As String
        Dim vPriceCap As String
        Dim vPrice As Decimal
        Dim vTypeNo As Object
        Dim vLineAmt As Object
        Dim vGiftAmt As Object
        Dim vTotalRemark As String
        Dim vOrderPID1 As String
        Dim vItemLine As Object
        Dim lcRemark As String
        Dim vCheckDate As Object
        Dim lcTotalNondeduct As Object
        Dim sNeedPrint As String
        Dim sCheckNoserial As Object
        Dim vTotalKPType As String
        Dim vVIPNo As Object
        Dim vTotalAmtA As Object
        Dim vTotalAmtC As Object
        Dim vBonusBal As Integer
        Dim lcPayDispCap1 As String
        Dim lcPayDispCap2 As String
        Dim lcPayDispCap3 As String
        Dim lcPayDispCap4 As String
        Dim lcCardType As String
        Dim lcInvNo As String
        Dim vInCheckDesc As String = ""
        Dim lcLine As String
        Dim lcPrintCheckBarCode As String
        Dim pvTemp As Object
        Dim lcPrintCheckNoTblName As String
        Dim lcPrintCheckNoCheckNo As String
        Dim lcChangeMsg As Object
        Dim lcBarCode2 As String, ssCardType As String
        Dim vTotQty As Object
        Dim vRefKPtype As Object
        Dim vServType As Object

        Dim vNowDate As String
        Dim vNowTime As String
        'L20170502A:顯示重複列印時間
        If pvRePrintFlag = "" Then
            lcRePrint = ""
        Else
            lcRePrint = pvRePrintFlag
        End If

        '列印的指令
        'L20170502A: Init the Printer / Select Font
        DoEvents()
        ' ESC @ resets the printer to its power-on modes, so styles left by an earlier job do not
        ' leak into this receipt; the ESC a 0 that follows sets left justification.
        lcLine = Chr(27) & "@"
        EP_Put(pvCPrinter, lhPrinter, lcLine)
        DoEvents()
        lcLine = Chr(27) & "a" & Chr(0)
        EP_Put(pvCPrinter, lhPrinter, lcLine)
        'L20170502A: End

            vSQL = "SELECT *"
            vSQL &= " From OCHECK"
            vSQL &= " WHERE CheckNo = " & QuotStr(pvCheckNo)
            vSQL &= " ORDER BY CheckNo"
            rs = goFC.Execute(vSQL)
            ' If no OCHECK row matches, the printer has already been initialised but nothing is
            ' printed; the handle is closed here and False is returned without a message.
            If rs.EOF Then
                EP_Close(pvCPrinter, lhPrinter)
                Exit Function
            End If

            ' Amount columns go through Val on their string form, so a NULL column becomes 0
            ' instead of raising an error.
            With rs
                vCheckDate = .Item("CheckDate") & ""
                vCheckAmt = Val(.Item("CheckAmt") & "")       'FLOAT    13, 1 '全部帳金額
                vBillTime = .Item("BillTime") & ""
                vServiceAmt = Val(.Item("Service") & "")       'Float    13, 1 ORDERH.Service +CHECKH.Tip  小費(服務費)
                vOrderAmt = Val(.Item("OrderAmt") & "")       'FLOAT    13, 1 '銷售金額總額
                vTaxAmt = Val(.Item("Tax") & "")       'Float    13, 1 營業稅額
                vDiscountAmt = Val(.Item("Discount") & "")       'Float    13, 1 折扣額
                vDeductAmt = Val(.Item("DeductAmt") & "")       'Float    13, 1 抵扣額
                mvServID = .Item("ServID") & ""
                mvUserID = .Item("UserID") & ""        'Varchar  10 結帳使用者
                vTotalRemark = .Item("Remark") & ""
                vCustomCnt = ValFs(.Item("CustTotal") & "")      '   Int 4 3 '客數
                vCustNo = .Item("CustNO") & ""
                vCashAmt = Val(.Item("CashAmt") & "") 'Float    12 1 現收金額
                vPayAmt1 = Val(.Item("PayAmt1") & "")       'Float    12 1         '使用付款方式金額-1
                vPayAmt2 = Val(.Item("PayAmt2") & "")       'Float    12 1         '使用付款方式金額-2
                vPayAmt3 = Val(.Item("PayAmt3") & "")       'Float    12 1         '使用付款方式金額-3
                vPayAmt4 = Val(.Item("PayAmt4") & "")       'Float    12 1         '使用付款方式金額-4
                vVIPNo = .Item("VIPNo") & ""
                vBonusBal = 0
                vPayType = .Item("PayType") & ""
                vPayDscp = ""
                ' Builds mvPayTypeDscp, which is printed beside the check number and compared
                ' later for the SIGN line. An empty PayType means cash: "(現收)" when CheckAmt is
                ' above zero, "(結帳)" for a zero or negative total. A code that GetCodeDscp cannot
                ' resolve becomes "(複式)". A resolved description D gives "(D+現金)" when CashAmt is
                ' above zero, else "(D)".
                If vPayType = "" Then
                    vPayDscp = _T("現收")
                    If vCheckAmt > 0 Then
                        mvPayTypeDscp = "(" & _T("現收") & ")"
                    Else
                        mvPayTypeDscp = "(" & _T("結帳") & ")"
                    End If
                Else
                    If Not GetCodeDscp("PayType", vPayType, vPayDscp) Then
                        mvPayTypeDscp = "(" & _T("複式") & ")"
                    Else
                        If vCashAmt > 0 Then
                            mvPayTypeDscp = "(" & vPayDscp & "+" & _T("現金") & ")"
                        Else
                            mvPayTypeDscp = "(" & vPayDscp & ")"
                        End If
                    End If
                End If

                lcInvNo = ""
                lcCardType = ""
                ' Invoices are only gathered for a billed check (BillTime set) with invoice
                ' printing on. Live invoice numbers are joined in InvNo order with "/", e.g. two
                ' rows give "N1/N2", and card types are joined the same way so their positions
                ' line up.
                If vBillTime <> "" _
                        And msPrintCheckInvNo = "Y" Then
                    vSQL = "Select * From INVOICE "
                    vSQL &= " WHERE CheckNo = " & QuotStr(pvCheckNo)
                    vSQL &= "   AND DelMark = '' "
                    vSQL &= " ORDER BY InvNo"
                    rs1 = goFC.Execute(vSQL)
                    Do Until rs1.EOF
                        If lcInvNo = "" Then
                            lcInvNo = rs1("InvNo") & ""
                            lcCardType = rs1("CardType") & ""
                        Else
                            lcInvNo = lcInvNo & "/" & rs1("InvNo") & ""
                            lcCardType = lcCardType & "/" & rs1("CardType") & ""
                        End If
                        rs1.MoveNext()
                    Loop
                End If
                ' For a credit-card payment with card-type input enabled, the joined card types
                ' are appended straight after the closing parenthesis, e.g. "(D)T1/T2".
                If vPayDscp = _T("信用卡") Then
                    If gvInputCardType = "Y" Then
                        mvPayTypeDscp = mvPayTypeDscp & "" & lcCardType
                    End If

                End If

            End With

            vTblName = ""
            vItemName = ""
            vSeqNo = ""
            '--取第一品項
            If msPrintCheckSort = "Y" Then
                ' Sorted mode merges identical items of one order, table and price into a single
                ' row with summed Qty and Amt, so Remark is not in this result and is fetched
                ' again later. Rows with a price but zero amount are left out here and printed in
                ' their own block after the main list.
                vSQL = "SELECT i.OrderPID, i.TblName, i.TblSeq, i.TypeNo "
                vSQL &= "   , i.ItemType, i.ItemName "
                vSQL &= "   , i.PriceType, i.PriceCap, i.ServType, i.Price, i.RefKPType "
                vSQL &= "   , Sum(i.Qty) as Qty, Sum(i.Amt) as Amt "
                vSQL &= " FROM ORDERI i "
                vSQL &= " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo)
                vSQL &= "   AND Not (i.Price <> 0 AND i.Amt = 0 ) "
                vSQL &= " GROUP BY i.OrderPID, i.TblName, i.TblSeq "
                vSQL &= "   , i.TypeNo, i.ItemName"
                vSQL &= "   , i.ItemType, i.PriceType, i.PriceCap, i.ServType, i.Price, i.RefKPType "
                vSQL &= " ORDER BY i.OrderPID, i.TblName, i.TblSeq, i.TypeNo, i.ItemName  "

            Else
                ' Unsorted mode lists every ORDERI row as stored, in order and entry sequence,
                ' with complimentary rows inline.
                vSQL = "SELECT *"
                vSQL &= " From ORDERI"
                vSQL &= " WHERE RefCheckNo = " & QuotStr(pvCheckNo)
                vSQL &= " order by OrderPID, OrderTime, ListNo"
            End If
            rs = goFC.Execute(vSQL)
            ' The first row supplies the table name and seat sequence for the title and seeds
            ' mvOrderPID. The merged-table marker in the loop therefore appears only when a later
            ' row belongs to another order. Both queries sort by OrderPID, so each change of order
            ' prints one marker.
            If Not rs.EOF Then
                vOrderPID = rs("OrderPID") & ""
                vTblName = rs("TblName") & ""
                vSeqNo = rs("TblSeq") & ""
                mvOrderPID = vOrderPID
            Else
                ' A check with no item rows still gets its table from the first ORDERH row.
                ' mvOrderPID is not set here, but rs is empty, so the item loop never runs.
                vSQL = "SELECT *"
                vSQL &= " FROM ORDERH h "
                vSQL &= " WHERE CheckNo = " & QuotStr(pvCheckNo)
                vSQL &= " order by OrderPID "
                rs2 = goFC.Execute(vSQL)
                If Not rs2.EOF Then
                    vOrderPID = rs2("OrderPID") & ""
                    vTblName = rs2("TblName") & ""
                    vSeqNo = rs2("TblSeq") & ""
                End If
            End If


            ' For one specific gvCustApp value, the company name comes first in enlarged print
            ' (ESC ! 48 for single-byte text, FS ! 12 for double-byte text), and then both modes
            ' are reset to normal.
            If gvCustApp = "TALNONOR" Then
                lcLine = Chr(27) & "!" & Chr(48)
                EP_Put(pvCPrinter, lhPrinter, lcLine)

                lcLine = Chr(28) & "!" & Chr(12)
                EP_Put(pvCPrinter, lhPrinter, lcLine)

                lcLine = "    " & gCorpName & vbCrLf
                EP_Put(pvCPrinter, lhPrinter, lcLine)

                lcLine = Chr(27) & "!" & Chr(0)
                EP_Put(pvCPrinter, lhPrinter, lcLine)

                lcLine = Chr(28) & "!" & Chr(0)
                EP_Put(pvCPrinter, lhPrinter, lcLine)
            End If


            ' The shown check number is reshaped when time marks are hidden. With a dash as the
            ' 7th character, e.g. "170502-0012", the 8th character is dropped and "C" is inserted,
            ' giving "170502-C012". Otherwise the first 8 characters are kept and "-C" plus the
            ' last two are added, e.g. "1705020012" gives "17050200-C12".
            If mvPrintCheckNoTime = "Y" _
                    Or gvHideTimeMark = "P" Then
                If Mid(pvCheckNo, 7, 1) = "-" Then
                    'L20180123A:[]時間轉為依單號月日時分 並將之中文化
                    lcPrintCheckNoCheckNo = LeftFs(pvCheckNo, 7) & "C" & Mid(pvCheckNo, 9)
                Else
                    'L20180123A: 時間轉為依單號月日時分 並將之中文化
                    lcPrintCheckNoCheckNo = LeftFs(pvCheckNo, 8) & "-C" & RightFS(pvCheckNo, 2)
                End If
            Else
                lcPrintCheckNoCheckNo = pvCheckNo
            End If
            ' mvPrintCheckNoCheckNo replaces that with the bill time formatted "hhmm" and only the
            ' last character of the reshaped number, e.g. "170502-C012" contributes "2".
            If mvPrintCheckNoCheckNo = "Y" Then
                'L20180126A:[依主機工作不列月日]
                lcPrintCheckNoCheckNo = Format(vBillTime, "hhmm") & RightFS(lcPrintCheckNoCheckNo, 1)

            End If
            ' The title block uses enlarged print in both modes and is centred with ESC a 1. The
            ' "[帳單] table-seq" title is suppressed when mvPrintCheckNoTblName is "Y", and
            ' msPrintNoSeqNo drops the "-seq" part.
            lcLine = Chr(27) & "!" & Chr(48)
            EP_Put(pvCPrinter, lhPrinter, lcLine)

            lcLine = Chr(28) & "!" & Chr(12)
            EP_Put(pvCPrinter, lhPrinter, lcLine)

            lcLine = Chr(27) & "a" & Chr(1)
            EP_Put(pvCPrinter, lhPrinter, lcLine)
            If mvPrintCheckNoTblName = "Y" Then
            Else
                If msPrintNoSeqNo = "Y" Then
                    lcLine = "[" & _T("帳單") & "] " & vTblName & vbCrLf
                Else
                    lcLine = "[" & _T("帳單") & "] " & vTblName & "-" & vSeqNo & vbCrLf
                End If
                EP_Line(pvCPrinter, lhPrinter, lcLine)
            End If


            ' Normal size and left alignment are restored before the body, so later lines never
            ' inherit the title style; EscSetSpace is then applied.
            lcLine = Chr(27) & "!" & Chr(0)
            EP_Put(pvCPrinter, lhPrinter, lcLine)

            lcLine = Chr(28) & "!" & Chr(0)
            EP_Put(pvCPrinter, lhPrinter, lcLine)

            lcLine = Chr(27) & "a" & Chr(0)
            EP_Put(pvCPrinter, lhPrinter, lcLine)
            EscSetSpace(lhPrinter)


            '2017-05-19 抓發票頭的設定
            lcInvHead0 = ""
            lcInvHead1 = ""
            lcInvHead2 = ""
            lcInvHead3 = ""
            ' Invoice header lines come from parameters InvHead0 to InvHead3, upper-cased when
            ' found and printed centred. InvHead0 is always sent when this option is on, even if
            ' empty, which gives a blank line. InvHead1 and InvHead2 print only when non-empty.
            If msPrintCheckInvHead = "Y" Then

                If goFC.GetParamValue("InvHead0", lcInvHead0) Then
                    lcInvHead0 = UCase(lcInvHead0)
                End If
                If goFC.GetParamValue("InvHead1", lcInvHead1) Then
                    lcInvHead1 = UCase(lcInvHead1)
                End If
                If goFC.GetParamValue("InvHead2", lcInvHead2) Then
                    lcInvHead2 = UCase(lcInvHead2)
                End If
                If goFC.GetParamValue("InvHead3", lcInvHead3) Then
                    lcInvHead3 = UCase(lcInvHead3)
                End If

                lcLine = Chr(27) & "a" & Chr(1)
                EP_Put(pvCPrinter, lhPrinter, lcLine)

                lcLine = "" & lcInvHead0
                EP_Line(pvCPrinter, lhPrinter, lcLine)

                '統一發票第一行發票種類(感謝消費)
                '統一發票第二行發票-期別-字軌
                '統一發票第三行發票起號~發票迄號
                '統一發票第四行交易號 交易時間
                '統一發票第五行防偽隨機碼  銷售額

                If lcInvHead1 <> "" Then
                    lcLine = lcInvHead1
                    EP_Line(pvCPrinter, lhPrinter, lcLine)

                End If
                If lcInvHead2 <> "" Then


                    lcLine = lcInvHead2
                    EP_Line(pvCPrinter, lhPrinter, lcLine)
                End If
                ' InvHead3 is dropped when both InvHead1 and InvHead2 are empty, so it never
                ' appears alone under the first line.
                If lcInvHead1 & lcInvHead2 = "" Then
                    lcInvHead3 = ""
                End If

                If lcInvHead3 <> "" Then
                    lcLine = lcInvHead3
                    EP_Line(pvCPrinter, lhPrinter, lcLine)
                End If
                lcLine = Chr(27) & "a" & Chr(0)
                EP_Put(pvCPrinter, lhPrinter, lcLine)

            End If

            ' With msPrintCheckNoNo "Y", the check number is left out and the line holds only the
            ' payment description and the reprint text. lcRePrint is pvRePrintFlag, or empty when
            ' none was passed.
            If msPrintCheckNoNo <> "Y" Then
                lcLine = "" & _T("單號") & ": " & lcPrintCheckNoCheckNo & " " & mvPayTypeDscp & "" & lcRePrint
            Else
                lcLine = " " & mvPayTypeDscp & "" & lcRePrint
            End If
            EP_Line(pvCPrinter, lhPrinter, lcLine)


            ' On a non-cash check, customer numbers of 16 or more characters are masked to their
            ' last four, e.g. "1234567812345678" prints as "[XXXX-XXXX-XXXX-5678]". Shorter
            ' numbers, and any number on a cash check, print as stored.
            If vCustNo <> "" Then
                If Len(vCustNo) >= 16 _
                        And vPayType <> "" Then
                    lcLine = "[XXXX-XXXX-XXXX-" & RightFS(vCustNo, 4) & "]"
                    EP_Line(pvCPrinter, lhPrinter, lcLine)
                Else
                    lcLine = "[" & vCustNo & "]"
                    EP_Line(pvCPrinter, lhPrinter, lcLine)
                End If
            End If

            lcLine = _T("收銀") & ": " & FixLenLeft(mvUserID, 6)
            EP_Line(pvCPrinter, lhPrinter, lcLine)

            ' The customer count is appended only when CustTotal is at least 1. A zero or missing
            ' count leaves just the business date (gOPDate) and the current clock time.
            If (Val(vCustomCnt) < 1) Then
                lcLine = _T("印單") & ": " & gOPDate & "  " & Format(Now, "HH:mm")
            Else
                lcLine = _T("印單") & ": " & gOPDate & "  " & Format(Now, "HH:mm") & "   " & _T("客數") & ":" & vCustomCnt
            End If
            EP_Line(pvCPrinter, lhPrinter, lcLine)

            ' With VIP name display on, the member line is rebuilt as name and number, with TPoint
            ' added only when gdVIPPointRate is positive. When only point printing is on, the
            ' plain number line is kept, but points and balance are still read.
            If vVIPNo <> "" Then

                lcLine = _T("會員編號") & ": " & vVIPNo & ""

                ' If no CUST row is found, the plain member-number line built above is kept.
                ' TBonusAmt is kept in vBonusBal and shown later as the balance on the deduction
                ' and top-up lines.
                If msPrintCheckVipName = "Y" Or mvInvPrintPoint = "Y" Then
                    vSQL = "select CustNo, CustName, TBonusAmt, TPoint "
                    vSQL &= " From CUST "
                    vSQL &= " Where CustNo = " & QuotStr(vVIPNo)

                    rs1 = goFC.Execute(vSQL)
                    If Not rs1.EOF Then
                        If msPrintCheckVipName <> "Y" Then
                        ElseIf Val(gdVIPPointRate) > 0 Then
                            lcLine = _T("會員") & ": " & rs1("CustName") & "(" & vVIPNo & ")" & " " & _T("點數") & ":" & rs1("TPoint")

                        Else
                            lcLine = _T("會員") & ": " & rs1("CustName") & "(" & vVIPNo & ")"

                        End If
                        vBonusBal = Val(rs1("TBonusAmt") & "")
                        lcInvPrintVipPoint = rs1("TPoint") & ""
                    End If
                End If
                EP_Line(pvCPrinter, lhPrinter, lcLine)

                ' lcInvPrintVipPoint is only assigned when a CUST row was found, so an unknown
                ' member gets no accumulated-points line even with mvInvPrintPoint on.
                If mvInvPrintPoint = "Y" And lcInvPrintVipPoint IsNot Nothing Then
                    lcLine = _T("累積點數") & ": " & lcInvPrintVipPoint
                    EP_Line(pvCPrinter, lhPrinter, lcLine)
                End If
            End If

            ' This uses the same condition as the invoice query above, so lcInvNo is empty here
            ' only when the check has no live invoices.
            If vBillTime <> "" _
                    And msPrintCheckInvNo = "Y" Then
                lcLine = _T("發票號碼") & ": " & lcInvNo
                EP_Line(pvCPrinter, lhPrinter, lcLine)
            End If

            lcLine = Chr(27) & "!" & Chr(0)
            ' Some commands from here on carry a two-byte length in front, low byte first. ESC ! 0
            ' is three bytes, so Chr(3) & Chr(0) precedes it; a 300-byte string would get Chr(44)
            ' & Chr(1).
            lcLine = Chr(Len(lcLine) Mod 256) & Chr(Len(lcLine) \ 256) & lcLine
            EP_Put(pvCPrinter, lhPrinter, lcLine)


            ' Item lines use 38 columns: a 30-character text field, a space and a 7-character
            ' amount; complimentary lines use 32, a space and 5.
            lcLine = "--------------------------------------"
            EP_Line(pvCPrinter, lhPrinter, lcLine)


            lcLine = " " & _T("品名") & " x " & _T("數量") & "                     " & _T("金額")
            EP_Line(pvCPrinter, lhPrinter, lcLine)

            lcLine = "--------------------------------------"
            EP_Line(pvCPrinter, lhPrinter, lcLine)


            '2016-05-17 增加顯示倍高的設定
            sEscDH = GetSetting("AP7", "KP", "EscP_DH", "")
            ' The EscP_DH setting under AP7/KP puts only the item list in double height (ESC ! 16,
            ' FS ! 8). Width is unchanged, so column positions stay the same, and the mode is
            ' reset after the complimentary block.
            If sEscDH = "Y" Then
                lcLine = Chr(27) & "!" & Chr(16)
                EP_Put(pvCPrinter, lhPrinter, lcLine)

                lcLine = Chr(28) & "!" & Chr(8)
                EP_Put(pvCPrinter, lhPrinter, lcLine)
                EscSetSpace(lhPrinter)
            End If


            ' Footer counters: vTotQty counts portions of added, deleted and ordinary lines, and
            ' vGiftAmt collects deduction amounts; both are printed after the list.
            vTotQty = 0
            vGiftAmt = 0
            vTotalAmtC = 0

            ' Each row is decorated in stages before one or two print lines are built: caption
            ' cleanup, service type, the *ND marker, the merged-order marker, item-type rules,
            ' then remarks. Every skip jumps to ChkRs, so the cursor always advances.
            Do Until rs.EOF
                vItemName = rs("ItemName") & ""       'Varchar  20 消費品項名稱
                vSalesKPType = rs("ItemType") & ""       'Varchar 3 判斷該項目是品項 (ND) 或 是備註
                vPriceCap = rs("PriceCap") & ""       'Varchar 10 計數別(售價以計數單位計)ex.杯,罐
                vPrice = Val(rs("Price") & "")       'Float  12 2 單價
                vTypeNo = Val(rs("TypeNo") & "")
                vQty = Val(rs("Qty") & "")       'Int  4 3 '項目數量
                vAmt = ValFs(rs("Amt") & "")       'Float  12 1 項目總金額
                vOrderPID = rs("OrderPID") & ""       'Char    2
                vRefKPtype = rs("RefKPType") & ""     'Varchar 3 類別 (Ex:調理, Bar,...)
                vServType = rs("ServType") & ""

                ' Names already ending in ")" drop the "例" and "小" price captions, so no
                ' "-caption" suffix follows the parenthesis.
                If RightFS(vItemName, 1) = ")" Then
                    Select Case vPriceCap
                        Case _T("例"), _T("小")
                            vPriceCap = ""
                    End Select
                End If

                vItemName1 = vItemName
                ' The service type is added in brackets unless mvChkNoServType is "Y" or the table
                ' name starts with a takeaway or delivery caption. Those Case branches have no
                ' body, so the name stays unchanged.
                If vServType <> "" Then
                    If mvChkNoServType <> "Y" Then
                        Select Case LeftFs(vTblName, 2)
                            Case _T("外賣"), _T("外帶"), _T("外送")
                            Case Else
                                vItemName1 = vItemName1 & "[" & vServType & "]"
                        End Select
                    End If
                End If

                ' A TypeNo of 100 or more, or ItemType "ND", marks the line with "*ND".
                If vTypeNo >= 100 _
                         Or vSalesKPType = "ND" Then
                    vItemName1 = vItemName1 & "*ND"
                End If


                ' This runs before the zero-quantity check, so a marker appears even when the
                ' first row of a new order is then skipped. ESC d 1 feeds one line, and updating
                ' mvOrderPID keeps the marker from repeating within that order.
                If vOrderPID <> mvOrderPID Then
                    lcLine = " ." & _T("併單桌") & ":" & vOrderPID & "."
                    lcLine = Chr(Len(lcLine) Mod 256) & Chr(Len(lcLine) \ 256) & lcLine
                    EP_Put(pvCPrinter, lhPrinter, lcLine)

                    lcLine = Chr(27) & "d" & Chr(1)
                    lcLine = Chr(Len(lcLine) Mod 256) & Chr(Len(lcLine) \ 256) & lcLine
                    EP_Put(pvCPrinter, lhPrinter, lcLine)
                    mvOrderPID = vOrderPID
                End If

                ' Rows whose quantity is zero print nothing and add nothing to the footer
                ' counters.
                If vQty = 0 Then
                    GoTo ChkRs

                End If

                '輸入 1. 還沒有存入資料庫 , 2.之前已存入資料庫但現已刪除
                '更正 之前已存入資料庫 現在有更改量

                Select Case vSalesKPType
                    Case "S1", "SN"           '輸入
                        ' With msPrintCheckSkip on, a zero-priced added item takes its price from
                        ' the numeric MenuItem Remark of the same name and type. For example,
                        ' Remark "50" with quantity 2 gives price 50 and amount 100. An empty,
                        ' non-numeric or non-positive Remark leaves price and amount unchanged.
                        If msPrintCheckSkip = "Y" And vPrice = 0 Then
                            lcTotalCutDisc = 0
                            vSQL = "Select Remark From MenuItem"
                            vSQL = vSQL & " Where ItemName = " & QuotStr(vItemName)
                            vSQL = vSQL & "   And TypeNo = " & Val(vTypeNo)
                            rs2 = goFC.Execute(vSQL)
                            If Not rs2.EOF Then
                                lcTotalCutDisc = Val(rs2("Remark") & "")
                                If lcTotalCutDisc > 0 Then
                                    vPrice = lcTotalCutDisc
                                    vAmt = vPrice * vQty
                                End If
                            End If
                        End If
                    Case "S2", "S3", "SX"          '刪除
                        ' With skipping on, a deleted item is dropped when its amount is zero, or
                        ' when it has a positive price and a name starting with "^". The rest
                        ' print with a " -" prefix and still add to vTotQty.
                        If msPrintCheckSkip = "Y" Then
                            If Val(vAmt) = 0 Then
                                GoTo ChkRs
                            End If
                            If vPrice > 0 And LeftFs(vItemName, 1) = "^" Then
                                GoTo ChkRs
                            End If
                        End If
                        vItemName1 = " -" & vItemName1
                        vTotQty = vTotQty + vQty

                    ' Reversed-discount lines print in parentheses and are not added to the
                    ' portion count vTotQty.
                    Case "A1", "T1", "AN", "TN"           '反折
                        ' With skipping on, reversals with zero amount are not printed.
                        If msPrintCheckSkip = "Y" And Val(vAmt) = 0 Then
                            GoTo ChkRs

                        End If
                        vItemName1 = " (" & vItemName1 & ")"
                    Case "NT"
                        vTotalAmtC = vTotalAmtC + vAmt
                        vTotQty = vTotQty + vQty
                    Case Else
                        vTotQty = vTotQty + vQty
                End Select

                vRemark = ""
                ' Negative-price lines are deductions. With mvChkNoDeductDetail on, those with no
                ' RefKPType and not named with the 支出 prefix are not listed; their amount only
                ' goes into vGiftAmt for the footer.
                If vPrice < 0 Then
                    If mvChkNoDeductDetail = "Y" Then
                        If vRefKPtype = "" _
                                And Not LeftFs(vItemName, 2) = _T("支出") Then
                            vGiftAmt = vGiftAmt + Val(vAmt)
                            GoTo ChkRs
                        End If
                    End If
                    ' Sorted rows are merged, so all matching ORDERI rows are read again to join
                    ' their remarks in entry order. For item types IA, NS, SN and SX, their
                    ' amounts are added to vGiftAmt unless the item is named exactly 支出.
                    If msPrintCheckSort = "Y" Then
                        vSQL = "Select Remark, Amt "
                        vSQL = vSQL & " From ORDERI"
                        vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo)
                        vSQL = vSQL & "   AND OrderPID = " & QuotStr(vOrderPID)
                        vSQL = vSQL & "   AND ItemName = " & QuotStr(vItemName)
                        vSQL = vSQL & "   AND Price = " & Val(vPrice)
                        vSQL = vSQL & " order by OrderTime"
                        rs2 = goFC.Execute(vSQL)
                        Do Until rs2.EOF
                            If Not vItemName = _T("支出") Then
                                Select Case vSalesKPType
                                    Case "IA", "NS", "SN", "SX"
                                        vGiftAmt = vGiftAmt + Val(rs2("Amt") & "")
                                End Select
                            End If
                            vRemark = vRemark & rs2("Remark")
                            rs2.MoveNext()

                        Loop
                    Else
                        ' Unsorted rows carry their own Remark and Amt, so no second query is
                        ' needed.
                        If Not vItemName = _T("支出") Then


                            Select Case vSalesKPType
                                Case "IA", "NS", "SN", "SX"
                                    vGiftAmt = vGiftAmt + vAmt
                            End Select

                        End If
                        vRemark = rs("Remark") & ""
                    End If
                    ' Remarks are joined without separators, e.g. "A" and "B" become "[AB]".
                    If vRemark <> "" Then
                        vItemName1 = vItemName1 & "[" & vRemark & "]"
                    End If
                Else
                    ' Positive-price lines show remarks only when msPrintCheckItemRemark is on,
                    ' using the same re-query in sorted mode.
                    If msPrintCheckItemRemark = "Y" Then
                        If msPrintCheckSort = "Y" Then
                            vSQL = "Select Remark, Amt "
                            vSQL = vSQL & " From ORDERI"
                            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo)
                            vSQL = vSQL & "   AND OrderPID = " & QuotStr(vOrderPID)
                            vSQL = vSQL & "   AND ItemName = " & QuotStr(vItemName)
                            vSQL = vSQL & "   AND Price = " & Val(vPrice)
                            vSQL = vSQL & " order by OrderTime"
                            rs2 = goFC.Execute(vSQL)

                            Do Until rs2.EOF
                                vRemark = vRemark & rs2("Remark")
                                rs2.MoveNext()
                            Loop
                        Else
                            vRemark = rs("Remark") & ""
                        End If
                        If vRemark <> "" Then
                            vItemName1 = vItemName1 & "[" & vRemark & "]"
                        End If
                    End If
                End If

                '2016/05/26 無折扣之招待品項顯示在第一行，並以招待字樣取代數量
                vItemLine = ""
                ' A priced line with zero amount is complimentary. It prints the plain name
                ' without service type, *ND or remarks, plus the quantity. The full value follows
                ' in parentheses unless mvPrintCheckNoFreeAmt is "Y", and the 招待 caption takes the
                ' amount column. E.g. quantity 2 at price 60 prints "name x2(120)".
                If vPrice <> 0 And vAmt = 0 And vQty <> 0 Then
                    vLineAmt = vQty * vPrice
                    vItemLine = ""
                    If vPriceCap = "" Then
                        vItemLine = vItemLine & vItemName
                    Else
                        vItemLine = vItemLine & vItemName & "-" & vPriceCap
                    End If
                    If mvPrintCheckNoFreeAmt = "Y" Then
                        vItemLine = vItemLine & " x" & vQty
                    Else
                        vItemLine = vItemLine & " x" & vQty & "(" & vLineAmt & ")"
                    End If
                    If LenB(vItemLine) <= 32 Then
                        lcLine = FixLenLeft(vItemLine, 32)
                        lcLine = lcLine & " " & FixLenRight(_T("招待"), 5)
                        EP_Line(pvCPrinter, lhPrinter, lcLine)
                    Else
                        lcLine = FixLenLeft(vItemLine, 32)
                        lcLine = lcLine & " " & FixLenRight(_T("招待"), 5)
                        EP_Line(pvCPrinter, lhPrinter, lcLine)
                    End If
                Else
                    vItemLine = ""

                    If vPriceCap = "" Then
                        vItemLine = vItemLine & vItemName1
                    Else
                        ' Market-price items (時價 caption) show the unit price in parentheses
                        ' instead of the caption, e.g. "name(380) x1".
                        If vPriceCap = _T("時價") Then
                            vItemLine = vItemLine & vItemName1 & "(" & vPrice & ")"
                        Else
                            vItemLine = vItemLine & vItemName1 & "-" & vPriceCap
                        End If
                    End If
                    vItemLine = vItemLine & " x" & vQty

                    ' Text up to 30 by LenB fits beside the amount, which is formatted with
                    ' gAmtFmt in 7 columns. Longer text prints on its own line, and the amount
                    ' goes on the next line after 31 spaces, landing in the same column.
                    If LenB(vItemLine) <= 30 Then
                        lcLine = FixLenLeft(vItemLine, 30)
                        lcLine = lcLine & " " & FixLenRight(FormatFS(vAmt, gAmtFmt), 7)
                        EP_Line(pvCPrinter, lhPrinter, lcLine)
                    Else
                        lcLine = vItemLine
                        EP_Line(pvCPrinter, lhPrinter, lcLine)

                        lcLine = Space(31) & FixLenRight(FormatFS(vAmt, gAmtFmt), 7)
                        EP_Line(pvCPrinter, lhPrinter, lcLine)
                    End If

                End If

' Every skip lands here, so the recordset always advances. A row skipped as a hidden deduction may
' already have added to vTotQty and vGiftAmt.
ChkRs:
                rs.MoveNext()


            Loop

            '-- end normal display
            If msPrintCheckSort = "Y" Then
                ' In sorted mode, the complimentary rows left out of the main query are grouped
                ' here by order, name, caption, service type and price. They print after the
                ' normal list in the same format as inline complimentary lines and do not add to
                ' vTotQty.
                vSQL = "SELECT i.OrderPID "
                vSQL &= "   , i.ItemName"
                vSQL &= "   , PriceType, PriceCap, i.ServType, i.Price "
                vSQL &= "   , Sum(Qty) as Qty, Sum(Amt) as Amt "
                vSQL &= " FROM ORDERI i "
                vSQL &= " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo)
                vSQL &= "   AND (i.Price <> 0 AND i.Amt = 0 ) "
                vSQL &= " GROUP BY i.OrderPID"
                vSQL &= "   , i.ItemName"
                vSQL &= "   , PriceType, PriceCap, i.ServType, i.Price "
                vSQL &= " ORDER BY i.OrderPID, i.ItemName, PriceType, PriceCap, i.ServType"
                rs = goFC.Execute(vSQL)
                Do Until rs.EOF
                    vItemName = rs("ItemName") & ""       'Varchar  20 消費品項名稱
                    vPriceCap = rs("PriceCap") & ""       'Varchar 10 計數別(售價以計數單位計)ex.杯,罐
                    vQty = Val(rs("Qty") & "")       'Int  4 3 '項目數量
                    vPrice = Val(rs("Price") & "")       'Float  12 2 單價
                    vLineAmt = vQty * vPrice

                    If vQty = 0 Then
                        GoTo ChkRs1

                    End If
                    vItemLine = ""
                    If vPriceCap = "" Then
                        vItemLine = vItemLine & vItemName
                    Else
                        vItemLine = vItemLine & vItemName & "-" & vPriceCap
                    End If

                    If mvPrintCheckNoFreeAmt = "Y" Then
                        vItemLine = vItemLine & " x" & vQty
                    Else
                        vItemLine = vItemLine & " x" & vQty & "(" & vLineAmt & ")"
                    End If
                    If LenB(vItemLine) <= 32 Then
                        lcLine = FixLenLeft(vItemLine, 32)
                        lcLine = lcLine & " " & FixLenRight(_T("招待"), 5)
                        EP_Line(pvCPrinter, lhPrinter, lcLine)
                    Else
                        lcLine = FixLenLeft(vItemLine, 32)
                        lcLine = lcLine & " " & FixLenRight(_T("招待"), 5)
                        EP_Line(pvCPrinter, lhPrinter, lcLine)
                    End If
ChkRs1:
                    rs.MoveNext()

                Loop
            End If


            ' Leaves the optional double-height mode before the totals.
            lcLine = Chr(27) & "!" & Chr(0)
            EP_Put(pvCPrinter, lhPrinter, lcLine)

            lcLine = Chr(28) & "!" & Chr(0)
            EP_Put(pvCPrinter, lhPrinter, lcLine)

            lcLine = "--------------------------------------"
            EP_Line(pvCPrinter, lhPrinter, lcLine)


            ' chkCountItem under AP7/WS prints the portion count, e.g. counted rows with Qty 2 and
            ' 1 give "3份".
            If GetSetting("AP7", "WS", "chkCountItem", "") = "Y" Then
                lcLine = "                  <" & _T("合計") & ": " & vTotQty & _T("份") & ">"
                EP_Line(pvCPrinter, lhPrinter, lcLine)
            End If

            ' When deductions were collected, the consumption figure is OrderAmt minus vGiftAmt.
            ' E.g. OrderAmt 500 with deductions summing to -50 prints 550, and the 抵扣額 line below
            ' shows -50.
            If vGiftAmt <> 0 Then
                lcLine = _T("消費額") & ": " & FixLenRight(Format(vOrderAmt - vGiftAmt, gAmtFmt), 8) & _T("元")
                EP_Line(pvCPrinter, lhPrinter, lcLine)
            Else
                lcLine = _T("消費額") & ": " & FixLenRight(Format(vOrderAmt, gAmtFmt), 8) & _T("元")
                EP_Line(pvCPrinter, lhPrinter, lcLine)
            End If

            ' Service charge, discount and tax each print only when positive.
            If Val(vServiceAmt) > 0 Then
                lcLine = FixLenRight(Format(vServiceAmt, gAmtFmt), 8) & _T("元")
                lcLine = mvPrintCheckServiceCap & ": " & lcLine
                EP_Line(pvCPrinter, lhPrinter, lcLine)
            End If

            If vGiftAmt <> 0 Then
                lcLine = _T("抵扣額") & ": " & FixLenRight(Format(vGiftAmt, gAmtFmt), 8) & _T("元")
                EP_Line(pvCPrinter, lhPrinter, lcLine)
            End If

            ' When chkNoDiscountNote is off and the check has a Remark, it is appended in angle
            ' brackets after the discount, which is shown with a leading minus sign.
            If Val(vDiscountAmt) > 0 Then
                If GetSetting("AP7", "KP", "chkNoDiscountNote", "") = "Y" Then
                    lcLine = FixLenRight("-" & Format(vDiscountAmt, gAmtFmt), 8) & _T("元") & " "
                    lcLine = _T("折扣額") & ": " & lcLine
                Else
                    If vTotalRemark = "" Then
                        lcLine = FixLenRight("-" & Format(vDiscountAmt, gAmtFmt), 8) & _T("元") & " "
                    Else
                        lcLine = FixLenRight("-" & Format(vDiscountAmt, gAmtFmt), 8) & _T("元") & "  <" & vTotalRemark & ">"
                    End If
                    lcLine = "折扣額: " & lcLine
                End If
                EP_Line(pvCPrinter, lhPrinter, lcLine)
            End If


            If Val(vTaxAmt) > 0 Then
                lcLine = FixLenRight(Format(vTaxAmt, gAmtFmt), 8) & _T("元") & " "
                lcLine = mvTaxCap & ":" & lcLine
                EP_Line(pvCPrinter, lhPrinter, lcLine)
            End If

            ' DeductAmt prints when non-zero, whatever its sign, as whole numbers. With
            ' gvCustCheckType "4", the member balance is appended; without a member number,
            ' vBonusBal stays 0.
            If Val(vDeductAmt) <> 0 Then
                lcLine = FixLenRight(Format(vDeductAmt, "#,##0"), 8) & _T("元") & " "
                lcLine = gvDeductAmtCap + ": " + lcLine

                If gvCustCheckType = "4" Then
                    lcLine = lcLine & ", " & _T("餘額") & ": " & Format(vBonusBal, "#,##0")
                End If
                EP_Line(pvCPrinter, lhPrinter, lcLine)
            End If

            ' A top-up check (table named 會員加值) with gvCustCheckType "4" shows the balance after
            ' the top-up, as read from CUST above.
            If vTblName = _T("會員加值") Then

                If gvCustCheckType = "4" Then
                    lcLine = _T("加值後餘額") & ": " & Format(vBonusBal, "#,##0")
                    EP_Line(pvCPrinter, lhPrinter, lcLine)
                End If
            End If

            lcLine = ""
            EP_Line(pvCPrinter, lhPrinter, lcLine)

            ' The grand total prints in enlarged print, right-aligned through FixLenRight with
            ' PASSTHROUGH, and then normal size is restored.
            lcLine = Chr(27) & "!" & Chr(48)
            lcLine = Chr(Len(lcLine) Mod 256) & Chr(Len(lcLine) \ 256) & lcLine
            EP_Put(pvCPrinter, lhPrinter, lcLine)

            lcLine = Chr(28) & "!" & Chr(12)
            lcLine = Chr(Len(lcLine) Mod 256) & Chr(Len(lcLine) \ 256) & lcLine
            EP_Put(pvCPrinter, lhPrinter, lcLine)


            lcLine = _T("總金額") & ":" & Format(vCheckAmt, gAmtFmt) & _T("元")
            lcLine = FixLenRight(lcLine, PASSTHROUGH)
            EP_Line(pvCPrinter, lhPrinter, lcLine)


            lcLine = Chr(27) & "!" & Chr(0)
            lcLine = Chr(Len(lcLine) Mod 256) & Chr(Len(lcLine) \ 256) & lcLine
            EP_Put(pvCPrinter, lhPrinter, lcLine)

            lcLine = Chr(28) & "!" & Chr(0)
            lcLine = Chr(Len(lcLine) Mod 256) & Chr(Len(lcLine) \ 256) & lcLine
            EP_Put(pvCPrinter, lhPrinter, lcLine)

            '-- print 現收
            If msPrintCheckChange = "Y" Then
                ' pvChangeMsg is sent unchanged with EP_Put only when msPrintCheckChange is on and
                ' the message is non-empty; the blank EP_Line after it is sent in every case.
                If pvChangeMsg = "" Then
                    lcChangeMsg = ""
                Else
                    lcChangeMsg = pvChangeMsg
                End If
                If lcChangeMsg <> "" Then
                    lcLine = lcChangeMsg
                    EP_Put(pvCPrinter, lhPrinter, lcLine)
                End If

            End If

            lcLine = ""
            EP_Line(pvCPrinter, lhPrinter, lcLine)

            '2016/03/23 修改SD列印
            lcPrintCheckBarCode = ""
            lcBarCode2 = ""
            ' mvPrintCheckBarCode holds a three-character code, one skipped character and the
            ' barcode data, e.g. "SK2:ABC" gives "SK2" and "ABC". EscBarCode also receives the
            ' check amount and number, and an "SK2" code later triggers an extra cut.
            If mvPrintCheckBarCode <> "" Then
                lcPrintCheckBarCode = Mid(mvPrintCheckBarCode, 1, 3)
                lcBarCode2 = Mid(mvPrintCheckBarCode, 5)
            End If
            If mvPrintCheckBarCode <> "" Then
                EscBarCode(lhPrinter, lcPrintCheckBarCode, lcBarCode2, vCheckAmt, pvCheckNo)
                lcLine = ""
                EP_Line(pvCPrinter, lhPrinter, lcLine)
            End If


            lcPayDispCap1 = ""
            lcPayDispCap2 = ""
            lcPayDispCap3 = ""
            lcPayDispCap4 = ""
            lcLine = ""
            ' The breakdown prints for PayType "X", or for any other non-cash type that also took
            ' cash. It sends "  (", then cash and the four payment amounts with captions from
            ' getMainPayType, then ")". Cash prints when non-zero; the other amounts print only
            ' when positive.
            If vPayType = "X" Then
                getMainPayType(lcPayDispCap1, lcPayDispCap2, lcPayDispCap3, lcPayDispCap4)

                lcLine = "  ("
                EP_Put(pvCPrinter, lhPrinter, lcLine)
                lcLine = ""

                If vCashAmt <> 0 Then
                    lcLine = lcLine & _T("現金") & ":" & Format(vCashAmt, gAmtFmt) & " "
                End If

                If vPayAmt1 > 0 Then
                    lcLine = lcLine & lcPayDispCap1 & ":" & Format(vPayAmt1, gAmtFmt) & " "
                End If

                If vPayAmt2 > 0 Then
                    lcLine = lcLine & lcPayDispCap2 & ":" & Format(vPayAmt2, gAmtFmt) & " "
                End If

                If vPayAmt3 > 0 Then
                    lcLine = lcLine & lcPayDispCap3 & ":" & Format(vPayAmt3, gAmtFmt) & " "
                End If

                If vPayAmt4 > 0 Then
                    lcLine = lcLine & lcPayDispCap4 & ":" & Format(vPayAmt4, gAmtFmt)
                End If
                EP_Put(pvCPrinter, lhPrinter, lcLine)

                lcLine = ")"
                EP_Line(pvCPrinter, lhPrinter, lcLine)

            ElseIf (vPayType <> "") And (vCashAmt <> 0) Then '  '複式收帳
                ' Same layout as the "X" case; here cash is always non-zero.
                getMainPayType(lcPayDispCap1, lcPayDispCap2, lcPayDispCap3, lcPayDispCap4)
                lcLine = "  ("
                EP_Put(pvCPrinter, lhPrinter, lcLine)
                lcLine = ""

                If vCashAmt <> 0 Then
                    lcLine = lcLine & _T("現金") & ":" & Format(vCashAmt, gAmtFmt) & " "
                End If

                If vPayAmt1 > 0 Then
                    lcLine = lcLine & lcPayDispCap1 & ":" & Format(vPayAmt1, gAmtFmt) & " "
                End If

                If vPayAmt2 > 0 Then
                    lcLine = lcLine & lcPayDispCap2 & ":" & Format(vPayAmt2, gAmtFmt) & " "
                End If

                If vPayAmt3 > 0 Then
                    lcLine = lcLine & lcPayDispCap3 & ":" & Format(vPayAmt3, gAmtFmt) & " "
                End If

                If vPayAmt4 > 0 Then
                    lcLine = lcLine & lcPayDispCap4 & ":" & Format(vPayAmt4, gAmtFmt)
                End If
                EP_Put(pvCPrinter, lhPrinter, lcLine)

                lcLine = ")"
                EP_Line(pvCPrinter, lhPrinter, lcLine)
            End If

            If vCustNo <> "" Then
                ' A SIGN line with the customer number prints for composite payments and
                ' company-complimentary payments, masked by the same rule as the header line.
                If mvPayTypeDscp = "(" & _T("複式") & ")" _
                        Or mvPayTypeDscp = "(" & _T("公司招待") & ")" Then
                    lcLine = " SIGN:[" & IIf(Len(vCustNo) >= 16 And vPayType <> "", "XXXX-XXXX-XXXX-" & RightFS(vCustNo, 4), vCustNo) & "] "
                    EP_Line(pvCPrinter, lhPrinter, lcLine)
                End If
            End If

            ' A batch key only adds a blank line.
            If gsBatchKey <> "" Then
                lcLine = ""
                EP_Line(pvCPrinter, lhPrinter, lcLine)
            End If

            ' mvSlipRemark always prints, even when empty; the four extra remarks are indented two
            ' spaces and print only when non-empty.
            lcLine = mvSlipRemark
            EP_Line(pvCPrinter, lhPrinter, lcLine)

            If mvSlipRemark1 <> "" Then
                lcLine = "  " & mvSlipRemark1
                EP_Line(pvCPrinter, lhPrinter, lcLine)
            End If

            If mvSlipRemark2 <> "" Then
                lcLine = "  " & mvSlipRemark2
                EP_Line(pvCPrinter, lhPrinter, lcLine)
            End If

            If mvSlipRemark3 <> "" Then
                lcLine = "  " & mvSlipRemark3
                EP_Line(pvCPrinter, lhPrinter, lcLine)
            End If

            If mvSlipRemark4 <> "" Then
                lcLine = "  " & mvSlipRemark4
                EP_Line(pvCPrinter, lhPrinter, lcLine)
            End If


            ' FS S 0 0 sets double-byte character spacing to zero, and ESC d 5 then feeds five
            ' lines.
            lcLine = Chr(&H1C) & "S" & Chr(0) & Chr(0)
            lcLine = Chr(Len(lcLine) Mod 256) & Chr(Len(lcLine) \ 256) & lcLine
            EP_Put(pvCPrinter, lhPrinter, lcLine)

            lcLine = Chr(&H1B) & "d" & Chr(5)
            lcLine = Chr(Len(lcLine) Mod 256) & Chr(Len(lcLine) \ 256) & lcLine
            EP_Put(pvCPrinter, lhPrinter, lcLine)

            ' When mvChkPrintCheck455Cut is on, or the barcode code is "SK2", GS V 1 (partial cut)
            ' is sent before the final cut command.
            If mvChkPrintCheck455Cut = "Y" Then
                lcLine = Chr(&H1D) & "V" & Chr(1)
                lcLine = Chr(Len(lcLine) Mod 256) & Chr(Len(lcLine) \ 256) & lcLine
                EP_Put(pvCPrinter, lhPrinter, lcLine)
            Else
                Select Case lcPrintCheckBarCode
                    Case "SK2"
                        lcLine = Chr(&H1D) & "V" & Chr(1)
                        lcLine = Chr(Len(lcLine) Mod 256) & Chr(Len(lcLine) \ 256) & lcLine
                        EP_Put(pvCPrinter, lhPrinter, lcLine)
                End Select
            End If

            ' GS V 66 0 feeds to the cutting position and cuts; DoEvents then processes pending
            ' messages before the printer is closed.
            lcLine = Chr(&H1D) & Chr(86) & Chr(66) & Chr(0)
            EP_Put(pvCPrinter, lhPrinter, lcLine)
            DoEvents()

            ' Reached only when every section was sent; all earlier exits leave the result False.
            PrintCheckESC = True
ChkExit:
            ' Errors while closing are ignored, so cleanup cannot re-enter ErrHand.
            On Error Resume Next

            EP_Close(pvCPrinter, lhPrinter)

            Exit Function

ErrHand:
            ' ErrorProc receives the routine name, and control then returns to ChkExit to close
            ' the printer.
            ErrorProc("frmTM88_PrintCheckESC")
            GoTo ChkExit
            Resume Next

    End Function


End Class
