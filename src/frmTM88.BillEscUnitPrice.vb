' Prints one customer bill for a check number on an ESC/POS receipt printer. It opens the printer
' connection, reads the check header from OCHECK, the items from ORDERI and, when needed, invoice,
' member and menu rows, then sends each formatted line with EP_Put or EP_Line. Output follows a
' fixed order: reset, enlarged table header, heading lines, check details, item table,
' complimentary items, totals, enlarged grand total, payment breakdown, slip remarks, feed and
' cut. Form-level flags and GetSetting values switch sections on or off. The method also sets the
' form fields mvServID, mvUserID, mvOrderPID and mvPayTypeDscp as it runs.
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when the whole bill reaches the feed-and-cut commands. A failed
    ''' connection, a check number with no OCHECK row, or any runtime error leaves it False.
    ''' pvRePrintFlag is printed after the payment description on the check-number line, and
    ''' pvChangeMsg is printed only when msPrintCheckChange is "Y".
    ''' </summary>
    Function PrintCheck_RPSC(ByVal pvCPrinter As String, ByVal pvCheckNo As String, Optional ByVal pvChangeMsg As String = "", Optional ByVal pvRePrintFlag As String = "") As Boolean
        Dim lhPrinter As IntPtr
        On Error GoTo EH
        Const PROC_NAME As String = "frmTM88_PrintCheck_RPSC"
        PrintCheck_RPSC = False
        Dim rsTBL As FitsRS '-- 主檔
        Dim rsDTL As FitsRS '-- 明細檔
        Dim rs4 As FitsRS '-- 輔助檔
        Dim iBufferStr As String = "" ' 要輸出的字串
        Dim oBufferStr As String = ""
        Dim JustResult As String = ""
        Dim Chk39 As String = ""
        Dim sGroupNo As String = ""
        Dim iItemAmt As Decimal
        Dim iBarCode As Object = mvPrintCheckBarCode
        Dim iPayTypeDscp As String
        Dim iPayType As String
        Dim iParam As String
        Dim iTol As Object
        Dim iBillTime As Object
        Dim iCheckDate As String
        Dim iTolCheckAmt, iTolDiscount As Object
        Dim iTolOrderAmt As Decimal
        Dim iServAmt, iTaxAmt As Decimal
        Dim iDeductAmt As Object
        Dim iCustNo As String
        Dim iCustTotal As Integer
        Dim iCashAmt, iCardAmt As Object
        Dim iPay4Amt, iPay2Amt, iPay3Amt, iPay1Amt As Object
        Dim iSlipRemark, iSLipRemark1, iSLipRemark2, iSLipRemark3, iSLipRemark4 As String
        Dim iDiscount As Decimal
        Dim iDiscountNote As String
        Dim n, iQty, iPrice As Decimal
        Dim iAmt As Object
        Dim iItemDisp, iItemName, iPriceType, iPriceCap, iItemLine, iRemark As String
        Dim sFreeItem, sFreeItemName, iItemType, iServType As Object
        Dim jTotDeduct, jTotAmt As Object
        Dim iFreeAmt, iDeductAmt2 As Decimal
        Dim iOrderPID, iTblName, iTblSeq As String
        Dim iRefKPType As Object
        Dim iVIPNo As String
        Dim iBonusAmt As Integer
        Dim iRemarkPrice As Object
        Dim iRePrint As Object
        Dim iInvNo As String
        Dim iCardType As String
        Dim sName1 As String
        Dim of1, ci1 As Object
        Dim iTypeNo As Object
        Dim iPayType1, iPayType2, iPayType3, iPayType4 As Object
        Dim iFreeAmt1, iFreeAmt2, iFreeAmt3, iFreeAmt4 As Object
        Dim iPayAmt1, iPayAmt2, iPayAmt3, iPayAmt4 As Object
        '=================================
        Dim iItemRemark, iPayName1, iPayName2, iPayName3, iPayName4 As String
        Dim iMainRemark As Object
        Dim iHideTimeMark, iPrintCheckTime As String

        Dim rn As Decimal
        ' A blank reprint flag becomes an empty string, so nothing extra is appended to the header
        ' line.
        If pvRePrintFlag = "" Then
            iRePrint = ""
        Else
            iRePrint = pvRePrintFlag
        End If

        '-- 開啟出單機連線 --'
        If EP_Open(pvCPrinter, lhPrinter, 9600, 0) = False Then
            iBufferStr = _T("出單機連線錯誤", "") & ":" & pvCPrinter
            frmMsg.ShowMsg(iBufferStr, "", False)
            GoTo L_END
        End If

        JustResult = "" : iInvNo = ""

        '====================== 開始輸出 ======================'
        ' 初始化
        If pvRePrintFlag = "" Then
            iRePrint = ""
        Else
            iRePrint = pvRePrintFlag
        End If

        ' DoEvents lets the form handle pending window messages between printer writes.
        DoEvents()
        ' ESC @ resets the printer to its power-on modes before any formatting, so leftover bold,
        ' size or alignment from an earlier job cannot carry over.
        iBufferStr = ESC & "@"
        EP_Put(pvCPrinter, lhPrinter, iBufferStr)  '初始化印表機 ESC 64
        DoEvents()
        iBufferStr = ESC & "a" & NUL  '對齊 ESC 97 n  n＝0左，1中，2右
        EP_Put(pvCPrinter, lhPrinter, iBufferStr)

        '-- 帳單主檔資料 --'
        vSQL = "SELECT *"
        vSQL = vSQL & " From OCHECK"
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
        vSQL = vSQL & " ORDER BY CheckNo"
        ' The check row is read once. Its values are copied into locals at once because rsTBL is
        ' later reused for the member lookup.
        rsTBL = goFC.Execute(vSQL, 0)

        ' With no matching check nothing but the reset is printed, and the function returns False
        ' through L_END.
        If rsTBL.EOF = True Then GoTo L_END

        iCheckDate = rsTBL("CheckDate") & ""
        ' Appending "" turns each field into text, so an empty field reads as 0 through Val
        ' instead of failing the conversion.
        iTolCheckAmt = Val(rsTBL("CheckAmt") & "")
        iBillTime = rsTBL("BillTime") & ""
        iServAmt = CDec(Val(rsTBL("Service") & ""))
        iTolOrderAmt = CDec(Val(rsTBL("OrderAmt") & ""))
        iTaxAmt = CDec(Val(rsTBL("Tax") & ""))
        iDiscount = CDec(Val(rsTBL("Discount") & ""))
        iDeductAmt = Val(rsTBL("DeductAmt") & "")
        ' mvServID and mvUserID are form fields. mvUserID is printed further down as the cashier
        ' name.
        mvServID = rsTBL("ServID") & ""
        mvUserID = rsTBL("UserID") & ""
        iDiscountNote = rsTBL("Remark") & ""
        iCustTotal = ValFS(rsTBL("CustTotal") & "")
        iCustNo = rsTBL("CustNO") & ""
        iCashAmt = Val(rsTBL("CashAmt") & "")
        iPay1Amt = Val(rsTBL("PayAmt1") & "")
        iPay2Amt = Val(rsTBL("PayAmt2") & "")
        iPay3Amt = Val(rsTBL("PayAmt3") & "")
        iPay4Amt = Val(rsTBL("PayAmt4") & "")
        iVIPNo = rsTBL("VIPNo") & ""
        iBonusAmt = 0
        '-------------------------------------
        '-- List 主要付款方式 --'
        iPayType = rsTBL("PayType") & ""
        iPayTypeDscp = ""
        If iPayType = "" Then
            iPayTypeDscp = _T("現收", "")
            If iTolCheckAmt > 0 Then
                mvPayTypeDscp = "(" & _T("現收", "") & ")"
            Else
                mvPayTypeDscp = "(" & _T("結帳", "") & ")"
            End If
        Else
            If GetCodeDscp("PayType", iPayType, iPayTypeDscp, "", Nothing) = False Then
                mvPayTypeDscp = "(" & _T("複式", "") & ")"
            Else
                If iCashAmt > 0 Then
                    mvPayTypeDscp = "(" & iPayTypeDscp & "+" & _T("現金", "") & ")"
                Else
                    mvPayTypeDscp = "(" & iPayTypeDscp & ")"
                End If
            End If
        End If
        '-- 發票號碼
        iInvNo = "" : iCardType = ""
        ' Invoices are listed only for a check that has a bill time and only when
        ' msPrintCheckInvNo is "Y". Several invoices are joined in InvNo order with "/", for
        ' example "AA1" and "AA2" give "AA1/AA2", and their card types are joined the same way.
        If iBillTime <> "" And msPrintCheckInvNo = "Y" Then
            vSQL = "Select * From INVOICE "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & "   AND DelMark = '' "
            vSQL = vSQL & " ORDER BY InvNo"
            rsDTL = goFC.Execute(vSQL, 0)
            Do While rsDTL.EOF = False
                If iInvNo = "" Then
                    iInvNo = rsDTL("InvNo") & ""
                    iCardType = rsDTL("CardType") & ""
                Else
                    iInvNo = iInvNo & "/" & rsDTL("InvNo") & ""
                    iCardType = iCardType & "/" & rsDTL("CardType") & ""
                End If
                rsDTL.MoveNext()
            Loop
        End If

        '信用卡加註卡別
        If iPayTypeDscp = _T("信用卡", "") Then
            If gvInputCardType = "Y" Then
                mvPayTypeDscp = mvPayTypeDscp & "" & iCardType
            End If
        End If

        'Add for OrderPID, TblName, TblSeq -----------------
        iOrderPID = "" : iTblName = "" : iTblSeq = ""
        ' In sorted mode, identical items are grouped and their Qty and Amt summed. Rows with a
        ' nonzero price but zero amount are left out here and printed later as complimentary
        ' items. Because Remark is not in the grouped columns, remarks are fetched per item with
        ' extra queries inside the loop.
        If msPrintCheckSort = "Y" Then
            vSQL = "SELECT i.OrderPID, i.TblName, i.TblSeq, i.TypeNo "
            vSQL = vSQL & "   , i.ItemType, i.ItemName "
            vSQL = vSQL & "   , i.PriceType, i.PriceCap, i.ServType, i.Price, i.RefKPType "
            vSQL = vSQL & "   , Sum(i.Qty) as Qty, Sum(i.Amt) as Amt "
            vSQL = vSQL & " FROM ORDERI i "
            vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & "   AND Not (i.Price <> 0 AND i.Amt = 0 ) "
            vSQL = vSQL & " GROUP BY i.OrderPID, i.TblName, i.TblSeq "
            vSQL = vSQL & "   , i.TypeNo, i.ItemName"
            vSQL = vSQL & "   , i.ItemType, i.PriceType, i.PriceCap, i.ServType, i.Price, i.RefKPType "
            vSQL = vSQL & " ORDER BY i.OrderPID, i.TblName, i.TblSeq, i.TypeNo, i.ItemName  "
        Else
            ' Unsorted mode reads every raw ORDERI row by order, time and list number, so
            ' complimentary rows stay inline with the others.
            vSQL = "SELECT *"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"
        End If
        rsDTL = goFC.Execute(vSQL, 0)
        ' The first item row supplies the table name and sequence. It also seeds mvOrderPID, so a
        ' merged-table banner is printed only when a later row belongs to a different order.
        If rsDTL.EOF = False Then
            iOrderPID = rsDTL("OrderPID") & ""
            iTblName = rsDTL("TblName") & ""
            iTblSeq = rsDTL("TblSeq") & ""
            mvOrderPID = iOrderPID
        Else
            ' When the check has no item rows, the table name and sequence come from the first
            ' ORDERH row instead.
            vSQL = "SELECT *"
            vSQL = vSQL & " FROM ORDERH h "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & " order by OrderPID "
            rs4 = goFC.Execute(vSQL, 0)
            If rs4.EOF = False Then
                iOrderPID = rs4("OrderPID") & ""
                iTblName = rs4("TblName") & ""
                iTblSeq = rs4("TblSeq") & ""
            End If
        End If

        '-- 帳單號碼(多行顯示) --'
        If mvPrintCheckNoTime = "Y" Or gvHideTimeMark = "P" Then
            If Mid(pvCheckNo, 7, 1) = "-" Then
                iPrintCheckTime = LeftFS(pvCheckNo, 7) & "C" & Mid(pvCheckNo, 9)
            Else
                iPrintCheckTime = LeftFS(pvCheckNo, 8) & "-C" & RightFS(pvCheckNo, 2)
            End If
        Else
            iPrintCheckTime = pvCheckNo
        End If

        If mvPrintCheckNoCheckNo = "Y" Then
            ' This replaces the shown number with the bill time formatted as "hhmm", followed by
            ' the last character of the value built above.
            iPrintCheckTime = Format(iBillTime, "hhmm") & RightFS(iPrintCheckTime, 1)
        End If

        iBufferStr = ESC & "!" & (&H0)
        EP_Put(pvCPrinter, lhPrinter, iBufferStr)

        '-- 放大標題(國字)
        iBufferStr = FS & "!" & Chr(&HC)
        EP_Put(pvCPrinter, lhPrinter, iBufferStr)

        '-- 對齊:置中
        iBufferStr = ESC & "a" & Chr(1)
        EP_Put(pvCPrinter, lhPrinter, iBufferStr)

        '-- 帳單桌號
        If mvPrintCheckNoTblName = "Y" Then

        Else
            ' msPrintNoSeqNo drops the "-sequence" part, giving "[Bill] T5" instead of "[Bill]
            ' T5-2".
            If msPrintNoSeqNo = "Y" Then
                iBufferStr = "[" & _T("帳單", "") & "] " & iTblName & vbCrLf
            Else
                iBufferStr = "[" & _T("帳單", "") & "] " & iTblName & "-" & iTblSeq & vbCrLf
            End If
            EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        End If

        '-- 取消放大
        iBufferStr = ESC & "!" & Chr(&H0)
        EP_Put(pvCPrinter, lhPrinter, iBufferStr)

        '-- 取消放大(國字)
        iBufferStr = FS & "!" & Chr(&H0)
        EP_Put(pvCPrinter, lhPrinter, iBufferStr)

        '-- 對齊:靠左
        iBufferStr = ESC & "a" & Chr(0)
        EP_Put(pvCPrinter, lhPrinter, iBufferStr)


        Call EscSetSpace(lhPrinter)       '設定印表機行距
        Dim InvHead0, InvHead1, InvHead2, InvHead3 As String
        InvHead0 = "" : InvHead1 = "" : InvHead2 = "" : InvHead3 = ""
        ' The flag is set just before the test, so the heading block below always runs.
        msPrintCheckInvHead = "Y"
        If msPrintCheckInvHead = "Y" Then       '印發票抬頭
            ' Each heading line comes from a stored parameter and is upper-cased. A line stays
            ' empty when the parameter is not found.
            If goFC.GetParamValue("InvHead0", InvHead0) = True Then
                InvHead0 = UCase(InvHead0)
            End If
            If goFC.GetParamValue("InvHead1", InvHead1) = True Then
                InvHead1 = UCase(InvHead1)
            End If
            If goFC.GetParamValue("InvHead2", InvHead2) = True Then
                InvHead2 = UCase(InvHead2)
            End If
            If goFC.GetParamValue("InvHead3", InvHead3) = True Then
                InvHead3 = UCase(InvHead3)
            End If


            iBufferStr = ESC & "a" & Chr(1)      '置中對齊
            EP_Put(pvCPrinter, lhPrinter, iBufferStr)

            iBufferStr = "" & InvHead0
            EP_Line(pvCPrinter, lhPrinter, iBufferStr)
            If InvHead1 <> "" Then
                iBufferStr = InvHead1
                EP_Line(pvCPrinter, lhPrinter, iBufferStr)
            End If
            If InvHead2 <> "" Then
                iBufferStr = InvHead2
                EP_Line(pvCPrinter, lhPrinter, iBufferStr)
            End If

            ' The third heading is dropped when both the second and third parameters are empty. So
            ' InvHead3 alone never prints without InvHead1 or InvHead2.
            If (InvHead1 & InvHead2) = "" Then InvHead3 = ""
            If InvHead3 <> "" Then
                iBufferStr = InvHead3
                EP_Line(pvCPrinter, lhPrinter, iBufferStr)
            End If

            '向左對齊
            iBufferStr = ESC & "a" & Chr(0)
            EP_Put(pvCPrinter, lhPrinter, iBufferStr)

        End If

        ' When msPrintCheckNoNo is "Y", the "No." caption and number are omitted and only the
        ' payment label and reprint flag remain, after a leading space.
        If msPrintCheckNoNo <> "Y" Then
            iBufferStr = _T("單號", "") & ": " & iPrintCheckTime & " " & mvPayTypeDscp & "" & iRePrint
        Else
            iBufferStr = " " & mvPayTypeDscp & "" & iRePrint
        End If
        EP_Line(pvCPrinter, lhPrinter, iBufferStr)

        If iCustNo <> "" Then
            ' A customer number of 16 or more characters on a non-cash bill is masked to its last
            ' four characters. For example, "1234567812345678" prints as "[XXXX-XXXX-XXXX-5678]".
            If Len(iCustNo) >= 16 And iPayType <> "" Then
                iBufferStr = "[XXXX-XXXX-XXXX-" & RightFS(iCustNo, 4) & "]"
                EP_Line(pvCPrinter, lhPrinter, iBufferStr)
            Else
                iBufferStr = "[" & iCustNo & "]"
                EP_Line(pvCPrinter, lhPrinter, iBufferStr)
            End If
        End If

        iBufferStr = _T("收銀", "") & ": " & FixLenLeft(mvUserID, 6)
        EP_Line(pvCPrinter, lhPrinter, iBufferStr)

        ' The guest count is added to the print-time line only when it is at least 1.
        If Val(iCustTotal) < 1 Then
            iBufferStr = _T("印單", "") & ": " & gOPDate & "  " & Format(Now, "HH:mm")
        Else
            iBufferStr = _T("印單", "") & ": " & gOPDate & "  " & Format(Now, "HH:mm") & "   " & _T("客數", "") & ":" & iCustTotal
        End If
        EP_Line(pvCPrinter, lhPrinter, iBufferStr)

        If iVIPNo <> "" Then
            iBufferStr = _T("會員編號", "") & ": " & iVIPNo & ""
            If msPrintCheckVipName = "Y" Then
                ' With msPrintCheckVipName "Y", the plain member-number line is replaced by name
                ' and number, plus points when gdVIPPointRate > 0. TBonusAmt is kept in iBonusAmt
                ' for the balance lines near the totals. Without this lookup iBonusAmt stays 0.
                vSQL = "select CustNo, CustName, TBonusAmt, TPoint "
                vSQL = vSQL & " From CUST "
                vSQL = vSQL & " Where CustNo = " & QuotStr(iVIPNo, False)
                rsTBL = goFC.Execute(vSQL, 0)
                If rsTBL.EOF = False Then
                    If Val(gdVIPPointRate) > 0 Then
                        iBufferStr = _T("會員", "") & ": " & rsTBL("CustName") & "(" & iVIPNo & ")" & " " & _T("點數", "") & ":" & rsTBL("TPoint")
                    Else
                        iBufferStr = _T("會員", "") & ": " & rsTBL("CustName") & "(" & iVIPNo & ")"
                    End If
                    '--取得會員帳號餘額
                    iBonusAmt = Val(rsTBL("TBonusAmt") & "")
                End If
            End If
            EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        End If

        If iBillTime <> "" And msPrintCheckInvNo = "Y" Then
            iBufferStr = _T("發票號碼", "") & ": " & iInvNo
            EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        End If

        iBufferStr = ESC & "!" & Chr(&H0)
        ' The two characters put in front are the command length split into low and high byte. For
        ' this three-character command they are Chr(3) then Chr(0).
        iBufferStr = Chr(Len(iBufferStr) Mod 256) & Chr(Len(iBufferStr) \ 256) & iBufferStr
        EP_Put(pvCPrinter, lhPrinter, iBufferStr)

        '----------------------------------
        iBufferStr = "--------------------------------------"
        EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        ' The column heading lines up with the item rows below: name and quantity, then unit price
        ' and amount.
        iBufferStr = " " & _T("品名", "") & " x " & _T("數量", "") & "             單價    " & _T("金額", "")
        EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        iBufferStr = "--------------------------------------"
        EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        Dim escDH As String
        ' When the registry value EscP_DH is "Y", item rows print in double height for both
        ' character sets. Both modes are cleared again after the complimentary list.
        escDH = GetSetting("AP7", "KP", "EscP_DH", "")
        If escDH = "Y" Then
            iBufferStr = ESC & "!" & Chr(&H10)
            EP_Put(pvCPrinter, lhPrinter, iBufferStr)
            iBufferStr = FS & "!" & Chr(&H8)
            EP_Put(pvCPrinter, lhPrinter, iBufferStr)
            Call EscSetSpace(lhPrinter)
        End If

        ' iTol counts the printed portions for the optional total-count line. iFreeAmt1 collects
        ' the amounts of negative-price deduction rows, which are shown as a separate line under
        ' the totals.
        iTol = 0 : iFreeAmt1 = 0 : iFreeAmt2 = 0
        Do While rsDTL.EOF = False
            '-- 品名
            iItemName = rsDTL("ItemName") & ""
            iItemType = rsDTL("ItemType") & ""
            iPriceCap = rsDTL("PriceCap") & ""
            iPrice = ValFS(rsDTL("Price") & "")
            iTypeNo = Val(rsDTL("TypeNo") & "")
            iQty = CDec(Val(rsDTL("Qty") & ""))
            iItemAmt = ValFS(rsDTL("Amt") & "")
            iOrderPID = rsDTL("OrderPID") & ""
            iRefKPType = rsDTL("RefKPType") & ""
            iServType = rsDTL("ServType") & ""

            ' For a name ending in ")", the cap values for regular and small are cleared so no
            ' "-cap" suffix is added after the bracket.
            sName1 = RightFS(iItemName, 1)
            If sName1 = ")" Then
                Select Case iPriceCap
                    Case _T("例", ""), _T("小", "")
                        iPriceCap = ""
                End Select
            End If
            iItemDisp = iItemName
            ' The service type is added in brackets unless mvChkNoServType is "Y" or the table
            ' name starts with a takeout or delivery prefix.
            If iServType <> "" Then
                If mvChkNoServType <> "Y" Then
                    Select Case LeftFS(iTblName, 2)
                        Case _T("外賣", ""), _T("外帶", ""), _T("外送", "")

                        Case Else
                            iItemDisp = iItemDisp & "[" & iServType & "]"

                    End Select
                End If
            End If

            ' Items with TypeNo of 100 or more, or item type "ND", get a "*ND" suffix on the
            ' display name.
            If iTypeNo >= 100 Or iItemType = "ND" Then
                iItemDisp = iItemDisp & "*ND"
            End If

            ' A change of OrderPID means the rows now belong to a merged table. A banner with that
            ' order ID and a one-line feed (ESC d 1) are printed once, and mvOrderPID is updated
            ' so the banner is not repeated.
            If iOrderPID <> mvOrderPID Then
                iBufferStr = " ." & _T("併單桌", "") & ":" & iOrderPID & "."
                iBufferStr = Chr(Len(iBufferStr) Mod 256) & Chr(Len(iBufferStr) \ 256) & iBufferStr
                EP_Put(pvCPrinter, lhPrinter, iBufferStr)
                iBufferStr = ESC & "d" & Chr(&H1)
                iBufferStr = Chr(Len(iBufferStr) Mod 256) & Chr(Len(iBufferStr) \ 256) & iBufferStr
                EP_Put(pvCPrinter, lhPrinter, iBufferStr)
                mvOrderPID = iOrderPID
            End If

            ' Rows with zero quantity are skipped before they are counted in iTol or printed.
            If iQty = 0 Then GoTo NEXT_RECORD

            Select Case iItemType
                Case "S1", "SN"     '-- 類別調整 ('S1','SN') 送出
                    ' With msPrintCheckSkip "Y", a zero-price S1/SN item takes its price from the
                    ' numeric Remark of the matching MenuItem row. For example, Remark "50" with
                    ' quantity 2 gives price 50 and amount 100. A Remark that is not positive
                    ' leaves the row unchanged.
                    If msPrintCheckSkip = "Y" And iPrice = 0 Then
                        iRemarkPrice = 0
                        vSQL = "Select Remark From MenuItem"
                        vSQL = vSQL & " Where ItemName = " & QuotStr(iItemName, False)
                        vSQL = vSQL & "   And TypeNo = " & Val(iTypeNo)
                        rs4 = goFC.Execute(vSQL, 0)
                        If rs4.EOF = False Then
                            iRemarkPrice = Val(rs4("Remark") & "")
                            If iRemarkPrice > 0 Then
                                iPrice = iRemarkPrice
                                '輸入價格的品項>價格改->帳單沒更新
                                iItemAmt = iPrice * iQty
                            End If
                        End If
                    End If
                Case "S2", "S3", "SX"       '-- 類別調整 ('S2', 'S3', 'SX') 折讓
                    ' With msPrintCheckSkip "Y", allowance rows with zero amount are dropped, and
                    ' so are positive-price rows whose name starts with "^". The rest are shown
                    ' with a leading " -" and counted.
                    If msPrintCheckSkip = "Y" Then
                        If Val(iItemAmt) = 0 Then GoTo NEXT_RECORD
                        If iPrice > 0 And LeftFS(iItemName, 1) = "^" Then GoTo NEXT_RECORD
                    End If
                    iItemDisp = " -" & iItemDisp
                    iTol = iTol + iQty
                Case "A1", "T1", "AN", "TN"     '-- 類別調整 ('A1', 'T1', 'AN', 'TN') 現打
                    ' A1/T1/AN/TN rows are shown in parentheses and are not added to iTol. With
                    ' msPrintCheckSkip "Y", those with zero amount are dropped.
                    If msPrintCheckSkip = "Y" And Val(iItemAmt) = 0 Then GoTo NEXT_RECORD
                    iItemDisp = " (" & iItemDisp & ")"
                Case "NT"   '-- 類別調整 ('NT') 電子支出
                    iFreeAmt2 = iFreeAmt2 + iItemAmt
                    iTol = iTol + iQty
                Case Else
                    iTol = iTol + iQty    '-- 類別調整 ('S') 其他, 增加合計數量
            End Select

            iRemark = ""

            ' Negative-price rows are deductions. With mvChkNoDeductDetail "Y", a row with no
            ' RefKPType whose name does not start with the expense caption is only added to
            ' iFreeAmt1 and is not printed.
            If iPrice < 0 Then
                If mvChkNoDeductDetail = "Y" Then
                    If iRefKPType = "" And Not (LeftFS(iItemName, 2) = _T("支出", "")) Then
                        iFreeAmt1 = iFreeAmt1 + Val(iItemAmt)
                        GoTo NEXT_RECORD
                    End If
                End If


                ' Grouped rows carry no Remark, so the matching ungrouped rows are read again to
                ' join their remarks. For IA/NS/SN/SX types each row's own Amt is summed into
                ' iFreeAmt1.
                If msPrintCheckSort = "Y" Then
                    vSQL = "Select Remark, Amt "
                    vSQL = vSQL & " From ORDERI"
                    vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
                    vSQL = vSQL & "   AND OrderPID = " & QuotStr(iOrderPID, False)
                    vSQL = vSQL & "   AND ItemName = " & QuotStr(iItemName, False)
                    vSQL = vSQL & "   AND Price = " & Val(iPrice)
                    vSQL = vSQL & " order by OrderTime"
                    rs4 = goFC.Execute(vSQL, 0)
                    Do While rs4.EOF = False
                        If iItemName <> _T("支出", "") Then
                            Select Case iItemType
                                Case "IA", "NS", "SN", "SX"
                                    iFreeAmt1 = iFreeAmt1 + Val(rs4("Amt") & "")
                            End Select
                        End If
                        iRemark = iRemark & rs4("Remark")
                        rs4.MoveNext()
                    Loop
                Else
                    If iItemName <> _T("支出", "") Then
                        Select Case iItemType
                            Case "IA", "NS", "SN", "SX"
                                iFreeAmt1 = iFreeAmt1 + iItemAmt
                        End Select
                    End If
                    iRemark = rsDTL("Remark") & ""
                End If

                If iRemark <> "" Then iItemDisp = iItemDisp & "[" & iRemark & "]"
            Else
                '-- 列印其他四項備註
                If msPrintCheckItemRemark = "Y" Then
                    If msPrintCheckSort = "Y" Then
                        vSQL = "Select Remark, Amt "
                        vSQL = vSQL & " From ORDERI"
                        vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
                        vSQL = vSQL & "   AND OrderPID = " & QuotStr(iOrderPID, False)
                        vSQL = vSQL & "   AND ItemName = " & QuotStr(iItemName, False)
                        vSQL = vSQL & "   AND Price = " & Val(iPrice)
                        vSQL = vSQL & " order by OrderTime"
                        rs4 = goFC.Execute(vSQL, 0)
                        Do While rs4.EOF = False
                            iRemark = iRemark & rs4("Remark")
                            rs4.MoveNext()
                        Loop
                    Else
                        iRemark = rsDTL("Remark") & ""
                    End If

                    If iRemark <> "" Then iItemDisp = iItemDisp & "[" & iRemark & "]"
                End If

            End If

            iItemLine = ""
            ' A row with a price but no amount is printed as complimentary. Its value is quantity
            ' × price, so 2 × 80 shows "x2(160)" unless mvPrintCheckNoFreeAmt hides the value. The
            ' 32-wide text plus a space and a 5-wide label make 38 columns.
            If iPrice <> 0 And iItemAmt = 0 And iQty <> 0 Then
                iAmt = iQty * iPrice
                iItemLine = ""
                If iPriceCap = "" Then
                    iItemLine = iItemLine & iItemName
                Else
                    iItemLine = iItemLine & iItemName & "-" & iPriceCap
                End If
                If mvPrintCheckNoFreeAmt = "Y" Then
                    iItemLine = iItemLine & " x" & iQty
                Else
                    iItemLine = iItemLine & " x" & iQty & "(" & iAmt & ")"
                End If

                If LenB(iItemLine) <= 32 Then
                    iBufferStr = FixLenLeft(iItemLine, 32)
                    iBufferStr = iBufferStr & " " & FixLenRight(_T("招待", ""), 5)
                    EP_Line(pvCPrinter, lhPrinter, iBufferStr)
                Else
                    iBufferStr = FixLenLeft(iItemLine, 32)
                    iBufferStr = iBufferStr & " " & FixLenRight(_T("招待", ""), 5)
                    EP_Line(pvCPrinter, lhPrinter, iBufferStr)
                End If
            Else
                ' The market-price cap prints the actual price in parentheses. Any other cap is
                ' appended after "-".
                If iPriceCap = "" Then
                    iItemLine = iItemLine & iItemDisp
                ElseIf iPriceCap = _T("時價", "") Then
                    iItemLine = iItemLine & iItemDisp & "(" & iPrice & ")"
                Else
                    iItemLine = iItemLine & iItemDisp & "-" & iPriceCap
                End If
                iItemLine = iItemLine & " x" & iQty

                ' A short line fits one row: 24 for the name, a space, 5 for the unit price, a
                ' space and 7 for the amount, 38 columns in all. A longer name prints on its own
                ' row and the price and amount move to the next row, after 24 spaces.
                If LenB(iItemLine) <= 24 Then
                    iBufferStr = FixLenLeft(iItemLine, 24)
                    iBufferStr = iBufferStr & " " & FixLenRight(FormatFS(iPrice, gAmtFmt), 5)
                    iBufferStr = iBufferStr & " " & FixLenRight(FormatFS(iItemAmt, gAmtFmt), 7)
                    EP_Line(pvCPrinter, lhPrinter, iBufferStr)
                Else
                    iBufferStr = iItemLine
                    EP_Line(pvCPrinter, lhPrinter, iBufferStr)
                    iBufferStr = Space(24) & " " & FixLenRight(FormatFS(iPrice, gAmtFmt), 5)
                    iBufferStr = iBufferStr & " " & FixLenRight(FormatFS(iItemAmt, gAmtFmt), 7)
                    EP_Line(pvCPrinter, lhPrinter, iBufferStr)
                End If
            End If
NEXT_RECORD:
            rsDTL.MoveNext()
        Loop

        '-- List 印帳單招待項目
        If msPrintCheckSort = "Y" Then
            vSQL = "SELECT i.OrderPID "
            vSQL = vSQL & "   , i.ItemName"
            vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price "
            vSQL = vSQL & "   , Sum(Qty) as Qty, Sum(Amt) as Amt "
            vSQL = vSQL & " FROM ORDERI i "
            vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & "   AND (i.Price <> 0 AND i.Amt = 0 ) "
            vSQL = vSQL & " GROUP BY i.OrderPID"
            vSQL = vSQL & "   , i.ItemName"
            vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price "
            vSQL = vSQL & " ORDER BY i.OrderPID, i.ItemName, PriceType, PriceCap, i.ServType"
            rsDTL = goFC.Execute(vSQL, 0)
            Do While rsDTL.EOF = False
                iItemName = rsDTL("ItemName") & ""
                iPriceCap = rsDTL("PriceCap") & ""
                iQty = CDec(Val(rsDTL("Qty") & ""))
                iPrice = CDec(Val(rsDTL("Price") & ""))
                iAmt = iQty * iPrice
                If iQty = 0 Then GoTo Next_Record1
                iItemLine = ""
                If iPriceCap = "" Then
                    iItemLine = iItemLine & iItemName
                Else
                    iItemLine = iItemLine & iItemName & "-" & iPriceCap
                End If
                If mvPrintCheckNoFreeAmt = "Y" Then
                    iItemLine = iItemLine & " x" & iQty
                Else
                    iItemLine = iItemLine & " x" & iQty & "(" & iAmt & ")"
                End If

                If LenB(iItemLine) <= 32 Then
                    iBufferStr = FixLenLeft(iItemLine, 32)
                    iBufferStr = iBufferStr & " " & FixLenRight(_T("招待", ""), 5)
                    EP_Line(pvCPrinter, lhPrinter, iBufferStr)
                Else
                    iBufferStr = FixLenLeft(iItemLine, 32)
                    iBufferStr = iBufferStr & " " & FixLenRight(_T("招待", ""), 5)
                    EP_Line(pvCPrinter, lhPrinter, iBufferStr)
                End If
Next_Record1:
                rsDTL.MoveNext()
            Loop
        End If
        '-- End of List 印帳單招待項目

        iBufferStr = ESC & "!" & Chr(&H0)
        EP_Put(pvCPrinter, lhPrinter, iBufferStr)
        iBufferStr = FS & "!" & Chr(&H0)
        EP_Put(pvCPrinter, lhPrinter, iBufferStr)

        iBufferStr = "--------------------------------------"
        EP_Line(pvCPrinter, lhPrinter, iBufferStr)

        ' The total count line appears only when the registry value chkCountItem is "Y". It counts
        ' the quantities added to iTol above.
        If GetSetting("AP7", "WS", "chkCountItem", "") = "Y" Then
            iBufferStr = "                  <" & _T("合計", "") & ": " & iTol & _T("份", "") & ">"
            EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        End If

        ' iFreeAmt1 holds negative amounts, so subtracting it shows the amount before deductions.
        ' For example, OrderAmt 1000 with deductions of -100 prints 1100, and the deduction line
        ' below prints -100.
        If iFreeAmt1 <> 0 Then
            iBufferStr = _T("消費額", "") & ": " & FixLenRight(Format(iTolOrderAmt - iFreeAmt1, gAmtFmt), 8) & _T("元", "")
            EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        Else
            iBufferStr = _T("消費額", "") & ": " & FixLenRight(Format(iTolOrderAmt, gAmtFmt), 8) & _T("元", "")
            EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        End If

        If Val(iServAmt) > 0 Then
            iBufferStr = FixLenRight(Format(iServAmt, gAmtFmt), 8) & _T("元", "")
            iBufferStr = _T("服務費", "") & ": " & iBufferStr
            EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        End If

        If iFreeAmt1 <> 0 Then
            iBufferStr = _T("抵扣額", "") & ": " & FixLenRight(Format(iFreeAmt1, gAmtFmt), 8) & _T("元", "")
            EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        End If

        ' A positive discount prints with a minus sign. When chkNoDiscountNote is not "Y", the
        ' check Remark is added in angle brackets.
        If Val(iDiscount) > 0 Then
            If GetSetting("AP7", "KP", "chkNoDiscountNote", "") = "Y" Then
                iBufferStr = FixLenRight("-" & Format(iDiscount, gAmtFmt), 8) & _T("元", "") & " "
                iBufferStr = _T("折扣額", "") & ": " & iBufferStr
            Else
                If iDiscountNote = "" Then
                    iBufferStr = FixLenRight("-" & Format(iDiscount, gAmtFmt), 8) & _T("元", "") & " "
                Else
                    iBufferStr = FixLenRight("-" & Format(iDiscount, gAmtFmt), 8) & _T("元", "") & "  <" & iDiscountNote & ">"
                End If
                iBufferStr = "折扣額: " & iBufferStr
            End If
            EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        End If

        ' A negative discount is shown as a member price adjustment with its sign flipped, so -30
        ' prints as 30.
        If Val(iDiscount) < 0 Then
            iBufferStr = FixLenRight("" & Format(CDec(iDiscount * -1), gAmtFmt), 7) & _T("元", "") & " "
            iBufferStr = _T("會員調價", "") & ": " & iBufferStr
            EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        End If


        If Val(iTaxAmt) > 0 Then
            iBufferStr = FixLenRight(Format(iTaxAmt, gAmtFmt), 8) & _T("元", "") & " "
            iBufferStr = mvTaxCap & ":" & iBufferStr
            EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        End If

        ' The deduction amount always uses "#,##0". When gvCustCheckType is "4", the member
        ' balance read earlier is appended, which is 0 unless the member lookup ran.
        If Val(iDeductAmt) <> 0 Then
            iBufferStr = FixLenRight(Format(iDeductAmt, "#,##0"), 8) & _T("元", "") & " "
            iBufferStr = gvDeductAmtCap + ": " + iBufferStr
            If gvCustCheckType = "4" Then
                iBufferStr = iBufferStr & ", " & _T("餘額", "") & ": " & Format(iBonusAmt, "#,##0")
            End If
            EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        End If

        ' For a member top-up table, the balance after the top-up is printed, again only when
        ' gvCustCheckType is "4".
        If iTblName = _T("會員加值", "") Then
            If gvCustCheckType = "4" Then
                iBufferStr = _T("加值後餘額", "") & ": " & Format(iBonusAmt, "#,##0")
                EP_Line(pvCPrinter, lhPrinter, iBufferStr)
            End If
        End If

        '-----------------------------------
        iBufferStr = ""
        EP_Line(pvCPrinter, lhPrinter, iBufferStr)

        iBufferStr = ESC & "!" & (&H0)
        iBufferStr = Chr(Len(iBufferStr) Mod 256) & Chr(Len(iBufferStr) \ 256) & iBufferStr
        EP_Put(pvCPrinter, lhPrinter, iBufferStr)
        ' The grand total is printed with enlarged Chinese characters (FS ! &HC). Both modes are
        ' cleared right after it.
        iBufferStr = FS & "!" & Chr(&HC)
        iBufferStr = Chr(Len(iBufferStr) Mod 256) & Chr(Len(iBufferStr) \ 256) & iBufferStr
        EP_Put(pvCPrinter, lhPrinter, iBufferStr)

        iBufferStr = _T("總金額", "") & ":" & Format(iTolCheckAmt, gAmtFmt) & _T("元", "")
        iBufferStr = FixLenRight(iBufferStr, PASSTHROUGH)
        EP_Line(pvCPrinter, lhPrinter, iBufferStr)

        iBufferStr = ESC & "!" & Chr(&H0)
        iBufferStr = Chr(Len(iBufferStr) Mod 256) & Chr(Len(iBufferStr) \ 256) & iBufferStr
        EP_Put(pvCPrinter, lhPrinter, iBufferStr)
        iBufferStr = FS & "!" & Chr(&H0)
        iBufferStr = Chr(Len(iBufferStr) Mod 256) & Chr(Len(iBufferStr) \ 256) & iBufferStr
        EP_Put(pvCPrinter, lhPrinter, iBufferStr)

        ' The change message is sent with EP_Put after a blank line, and only when
        ' msPrintCheckChange is "Y" and a message was passed in.
        If msPrintCheckChange = "Y" Then
            Dim iChangeMsg As Object
            If pvChangeMsg = "" Then
                iChangeMsg = ""
            Else
                iChangeMsg = pvChangeMsg
            End If
            If iChangeMsg <> "" Then
                iBufferStr = ""
                EP_Line(pvCPrinter, lhPrinter, iBufferStr)
                iBufferStr = iChangeMsg
                EP_Put(pvCPrinter, lhPrinter, iBufferStr)
            End If
        End If

        iBufferStr = ""
        EP_Line(pvCPrinter, lhPrinter, iBufferStr)

        '增加券號+券金額
        Dim iTicketNo, iBarCode2, ip2 As String
        iTicketNo = "" : iBarCode2 = "" : ip2 = ""
        ' The first three characters of the barcode become the ticket number, and everything from
        ' the fifth character on becomes iBarCode2. For example, "ABC-123" gives "ABC" and "123".
        If iBarCode <> "" Then
            iTicketNo = Mid(iBarCode, 1, 3)
            iBarCode2 = Mid(iBarCode, 5)
        End If

        iBufferStr = ""
        EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        Dim iPayName5 As String
        iPayName1 = "" : iPayName2 = "" : iPayName3 = "" : iPayName4 = ""
        iBufferStr = ""
        ' For pay type "X", every tender with an amount is listed in brackets after two spaces.
        ' Cash is listed when nonzero and the four other tenders only when positive. A non-"X" pay
        ' type gets the same breakdown only when some cash was also taken. getMainPayType supplies
        ' the four tender captions.
        If iPayType = "X" Then
            getMainPayType(iPayName1, iPayName2, iPayName3, iPayName4)
            iBufferStr = "  ("
            EP_Put(pvCPrinter, lhPrinter, iBufferStr)
            iBufferStr = ""
            If iCashAmt <> 0 Then
                iBufferStr = iBufferStr & _T("現金", "") & ":" & Format(iCashAmt, gAmtFmt) & " "
            End If
            If iPay1Amt > 0 Then
                iBufferStr = iBufferStr & iPayName1 & ":" & Format(iPay1Amt, gAmtFmt) & " "
            End If
            If iPay2Amt > 0 Then
                iBufferStr = iBufferStr & iPayName2 & ":" & Format(iPay2Amt, gAmtFmt) & " "
            End If
            If iPay3Amt > 0 Then
                iBufferStr = iBufferStr & iPayName3 & ":" & Format(iPay3Amt, gAmtFmt) & " "
            End If
            If iPay4Amt > 0 Then
                iBufferStr = iBufferStr & iPayName4 & ":" & Format(iPay4Amt, gAmtFmt)
            End If
            EP_Put(pvCPrinter, lhPrinter, iBufferStr)
            iBufferStr = ")"
            EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        ElseIf iPayType <> "" And iCashAmt <> 0 Then
            getMainPayType(iPayName1, iPayName2, iPayName3, iPayName4)
            iBufferStr = "  ("
            EP_Put(pvCPrinter, lhPrinter, iBufferStr)
            iBufferStr = ""
            If iCashAmt <> 0 Then
                iBufferStr = iBufferStr & _T("現金", "") & ":" & Format(iCashAmt, gAmtFmt) & " "
            End If
            If iPay1Amt > 0 Then
                iBufferStr = iBufferStr & iPayName1 & ":" & Format(iPay1Amt, gAmtFmt) & " "
            End If
            If iPay2Amt > 0 Then
                iBufferStr = iBufferStr & iPayName2 & ":" & Format(iPay2Amt, gAmtFmt) & " "
            End If
            If iPay3Amt > 0 Then
                iBufferStr = iBufferStr & iPayName3 & ":" & Format(iPay3Amt, gAmtFmt) & " "
            End If
            If iPay4Amt > 0 Then
                iBufferStr = iBufferStr & iPayName4 & ":" & Format(iPay4Amt, gAmtFmt)
            End If
            EP_Put(pvCPrinter, lhPrinter, iBufferStr)
            iBufferStr = ")"
            EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        End If

        '-- SIGN --
        If iCustNo <> "" Then
            If mvPayTypeDscp = "(" & _T("複式", "") & ")" Or mvPayTypeDscp = "(" & _T("公司招待", "") & ")" Then
                iBufferStr = " SIGN:[" & IIf(Len(iCustNo) >= 16 And iPayType <> "", "XXXX-XXXX-XXXX-" & RightFS(iCustNo, 4), iCustNo) & "] "
                EP_Line(pvCPrinter, lhPrinter, iBufferStr)
            End If
        End If

        ' A blank line is added when gsBatchKey is set.
        If gsBatchKey <> "" Then
            iBufferStr = ""
            EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        End If

        ' The main slip remark line is always sent, even when empty. The four extra remarks print
        ' only when set, indented by two spaces.
        iBufferStr = mvSlipRemark
        EP_Line(pvCPrinter, lhPrinter, iBufferStr)

        If mvSlipRemark1 <> "" Then
            iBufferStr = "  " & mvSlipRemark1
            EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        End If

        If mvSlipRemark2 <> "" Then
            iBufferStr = "  " & mvSlipRemark2
            EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        End If

        If mvSlipRemark3 <> "" Then
            iBufferStr = "  " & mvSlipRemark3
            EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        End If

        If mvSlipRemark4 <> "" Then
            iBufferStr = "  " & mvSlipRemark4
            EP_Line(pvCPrinter, lhPrinter, iBufferStr)
        End If

        ' FS S 0 0 sets zero left and right spacing for Chinese characters, and ESC d 1 feeds one
        ' line before the cut.
        iBufferStr = FS & "S" & NUL & NUL
        iBufferStr = Chr(Len(iBufferStr) Mod 256) & Chr(Len(iBufferStr) \ 256) & iBufferStr
        EP_Put(pvCPrinter, lhPrinter, iBufferStr)
        iBufferStr = ESC & "d" & Chr(&H1)
        iBufferStr = Chr(Len(iBufferStr) Mod 256) & Chr(Len(iBufferStr) \ 256) & iBufferStr
        EP_Put(pvCPrinter, lhPrinter, iBufferStr)

        ' GS V with "B" and 0 feeds the paper to the cutting position and performs a partial cut.
        iBufferStr = GS & "VB" & Chr(0)
        EP_Put(pvCPrinter, lhPrinter, iBufferStr)

        DoEvents()
        ' The result becomes True only here, after the cut command has been sent.
        PrintCheck_RPSC = True
L_END:
        ' Errors are ignored from here on, so a failing close cannot jump back into EH and repeat
        ' the cleanup.
        On Error Resume Next
        EP_Close(pvCPrinter, lhPrinter)

        Exit Function
EH:
        ' ErrorProc gets the procedure name. Control then goes to L_END, so the printer is still
        ' closed and the function returns False.
        ErrorProc(PROC_NAME)
        GoTo L_END
        Resume Next
    End Function

End Class
