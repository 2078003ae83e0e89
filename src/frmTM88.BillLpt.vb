' Prints one bill to an ESC/POS receipt printer reached through a port that bmBase opens. The
' check header comes from OCHECK, invoice numbers from INVOICE, item lines from ORDERI (falling
' back to ORDERH for the table), member data from CUST, and fixed headings from goFC parameters.
' Escape commands and text lines are sent through bmBase.PortPut in a fixed order: table heading,
' invoice heading, check and staff lines, items, complimentary items, totals, payment split,
' remarks, then feed and cut. Y/N option fields choose which sections appear, and the form fields
' mvServID, mvUserID, mvPayTypeDscp and mvOrderPID are overwritten along the way.
Imports C1.Win.C1Sizer
Imports C1.Win.C1FlexGrid
Imports C1.Win.C1Command
Imports QREncrypter
Imports ADODB

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' pvCheckNo keys every query in this method, and pvLPTport is both passed to PortOpen and
    ''' shown in the failure message. pvChangeMsg is printed only for a settled bill with the change
    ''' option on, and pvRePrintFlag is appended to the check-number line. The result is an Object
    ''' holding False until the cut command has been sent, then True; both failure paths and the
    ''' error path return False.
    ''' </summary>
    Public Function TM_LPTCheck(ByVal pvLPTport As Object, ByVal pvCheckNo As Object, _
                                Optional ByVal pvChangeMsg As Object = "", _
                                Optional ByVal pvRePrintFlag As Object = "") As Object
        ' Any runtime error jumps to ErrorHandler, which logs through ErrorProc and then falls
        ' into ExitFunc, so the port is still closed and the result stays False.
        On Error GoTo ErrorHandler
        Dim vPort As System.IntPtr
        Dim oRs, oRsDt, oRsO As FitsRS
        Dim vMsg, vStr0, vPayTypeDscp, vStr1 As String

        ' False is the default for every early way out: the port cannot be opened, no OCHECK row
        ' exists for the check, or an error occurs. Only the final step after the paper cut sets
        ' True.
        TM_LPTCheck = False
        vStr0 = ""
        vStr1 = ""

        Dim vAmt1, vBillTime As Object
        Dim vCardType As String
        Dim vTotCash, vTotAmt, vCustNoN, vCheckNoOpDate, vCustTotal, vDeductAmt As Object
        Dim vAmt, vAmt0 As Object
        Dim vTmp As String
        Dim vInvNo As String
        Dim vTotQty, vItemRemark, vItemName, vRemark, vItemType, vStrItem, vOrderAmt As Object
        Dim vOrderPID As String = ""
        Dim vFreeAmt As Object
        Dim vMainPayment1, vMainPayment2, vMainPayment3, vMainPayment4 As Object
        Dim vPayType, vPrice As Object
        Dim vPriceCap As String
        Dim vCheckNoCheckNo As String
        Dim vQty As Object
        Dim vKPType As String
        Dim vMemo As String
        Dim vServAmt, vServType, vTaxAmt As Object
        Dim vTblName, vTblSeq, vStr5 As String
        Dim vTBonusAmt As Integer
        Dim vTypeNo, vVIPNo As Object
        Dim vChangeMsg As Object

        Dim vReprint As Object
        ' An empty flag leaves vReprint empty, so nothing is added after the check number; any
        ' other value is printed as given after a space.
        If pvRePrintFlag = "" Then
            vReprint = ""
        Else
            vReprint = pvRePrintFlag
        End If

        If mvPrintCheckENG = "Y" Then
        End If

        vMsg = ""
        vPort = IntPtr.Zero

        ' When the port cannot be opened, only a message with the localized text and the port name
        ' is shown; nothing is printed, but ExitFunc still calls PortClose on the unopened handle
        ' under Resume Next.
        If bmBase.PortOpen(pvLPTport, vPort, 9600, 0, 1000, 8) = False Then
            vMsg = bmBase._T("無法開啟通訊埠") & ":" & pvLPTport
            frmMsg.ShowMsg(vMsg)
        Else

            ' ESC @ resets the printer, followed by a pause and a UI message pump; ESC a 0 then
            ' selects left alignment for the whole slip.
            vStr0 = Chr(27) & Chr(64) 'Initialize
            bmBase.PortPut(vPort, vStr0)
            bmBase.Pause(0.5)
            bmBase.DoEvents()
            vStr0 = Chr(27) & Chr(97) & Chr(0)
            bmBase.PortPut(vPort, vStr0)

            ' CheckNo is compared for equality, so at most the first matching row is read. If none
            ' exists, only the reset commands above reach the printer and the method returns
            ' False.
            vSQL = "SELECT *"
            vSQL = vSQL & " From OCHECK"
            vSQL = vSQL & " WHERE CheckNo = " & bmBase.QuotStr(pvCheckNo)
            vSQL = vSQL & " ORDER BY CheckNo"
            oRs = goFC.Execute(vSQL)

            If oRs.EOF = False Then
                ' Appending "" turns a Null field into an empty string, and Val on that yields 0,
                ' so missing amounts count as zero rather than raising an error.
                vCheckNoOpDate = oRs.Item("CheckDate") & ""
                vTotAmt = Val(oRs.Item("CheckAmt") & "")
                vBillTime = oRs.Item("BillTime") & ""
                vServAmt = Val(oRs.Item("Service") & "")
                vOrderAmt = Val(oRs.Item("OrderAmt") & "")
                vTaxAmt = Val(oRs.Item("Tax") & "")
                vAmt = Val(oRs.Item("Discount") & "")
                vDeductAmt = Val(oRs.Item("DeductAmt") & "")
                mvServID = oRs.Item("ServID") & ""
                mvUserID = oRs.Item("UserID") & ""
                vMemo = oRs.Item("Remark") & ""
                vCustTotal = oRs.Item("CustTotal") & ""
                vCustNoN = oRs.Item("CustNO") & ""    '信用卡號
                vTotCash = Val(oRs.Item("CashAmt") & "")
                vMainPayment1 = Val(oRs.Item("PayAmt1") & "")  '主要付款(付現)
                vMainPayment2 = Val(oRs.Item("PayAmt2") & "")  '主要付款(刷卡)
                vMainPayment3 = Val(oRs.Item("PayAmt3") & "")  '主要付款(簽帳)
                vMainPayment4 = Val(oRs.Item("PayAmt4") & "")  '主要付款(其他)
                vVIPNo = oRs.Item("VIPNo") & ""
                ' The bonus balance stays 0 unless the member lookup further down runs and finds
                ' the member; the deduct and top-up lines print whatever it holds then.
                vTBonusAmt = 0
                vPayType = oRs.Item("PayType") & ""
                vPayTypeDscp = ""
                ' An empty pay type means cash: the heading shows "(cash received)" for a positive
                ' total and "(settle)" otherwise. A code missing from the PayType table gives
                ' "(mixed)". A known code shows its description, with "+cash" added when some cash
                ' was also taken, e.g. a card code with CashAmt 100 prints "(card+cash)".
                If vPayType = "" Then
                    vPayTypeDscp = bmBase._T("現收")
                    If vTotAmt > 0 Then
                        mvPayTypeDscp = "(" & bmBase._T("現收") & ")"
                    Else
                        mvPayTypeDscp = "(" & bmBase._T("結帳") & ")"
                    End If
                Else
                    If bmADODB.GetCodeDscp("PayType", vPayType, vPayTypeDscp) = False Then
                        mvPayTypeDscp = "(" & bmBase._T("複式") & ")"
                    Else
                        If vTotCash > 0 Then
                            mvPayTypeDscp = "(" & vPayTypeDscp & "+" & bmBase._T("現金") & ")"
                        Else
                            mvPayTypeDscp = "(" & vPayTypeDscp & ")"
                        End If
                    End If

                End If

                vInvNo = ""
                vCardType = ""

                ' Invoices are gathered only for a settled bill (BillTime set) with the invoice
                ' option on; the same condition guards the invoice line printed later, so vInvNo
                ' is filled whenever that line appears. Several invoices are joined in InvNo
                ' order, e.g. "AA01/AA02", with their card types joined the same way.
                If vBillTime <> "" And msPrintCheckInvNo = "Y" Then
                    vSQL = "Select * From INVOICE "
                    vSQL = vSQL & " WHERE CheckNo = " & bmBase.QuotStr(pvCheckNo)
                    vSQL = vSQL & "   AND DelMark = '' "
                    vSQL = vSQL & " ORDER BY InvNo"
                    oRsO = goFC.Execute(vSQL)
                    While oRsO.EOF = False
                        If vInvNo = "" Then
                            vInvNo = oRsO.Item("InvNo") & ""
                            vCardType = oRsO.Item("CardType") & ""
                        Else
                            vInvNo = vInvNo & "/" & oRsO.Item("InvNo") & ""
                            vCardType = vCardType & "/" & oRsO.Item("CardType") & ""
                        End If
                        oRsO.MoveNext()
                    End While
                End If

                ' The card types gathered above are appended only when the looked-up description
                ' equals the localized credit-card label and card-type input is enabled.
                If vPayTypeDscp = bmBase._T("信用卡") Then
                    If gvInputCardType = "Y" Then '是否輸入卡種
                        mvPayTypeDscp = mvPayTypeDscp & "" & vCardType
                    End If
                End If

                vTblName = ""
                vStr5 = ""
                vTblSeq = ""

                ' In sorted mode identical lines are grouped and their Qty and Amt summed, and
                ' complimentary rows (nonzero price with zero amount) are left out here; they are
                ' printed afterwards by a separate query. In unsorted mode every row comes back in
                ' order time and list order, complimentary rows included, and the item loop
                ' handles them itself.
                If msPrintCheckSort = "Y" Then
                    vSQL = "SELECT i.OrderPID, i.TblName, i.TblSeq, i.TypeNo "
                    vSQL = vSQL & "   , i.ItemType, i.ItemName "
                    vSQL = vSQL & "   , i.PriceType, i.PriceCap, i.ServType, i.Price, i.RefKPType "
                    vSQL = vSQL & "   , Sum(i.Qty) as Qty, Sum(i.Amt) as Amt "
                    vSQL = vSQL & " FROM ORDERI i "
                    vSQL = vSQL & " WHERE i.RefCheckNo = " & bmBase.QuotStr(pvCheckNo)
                    vSQL = vSQL & "   AND Not (i.Price <> 0 AND i.Amt = 0 ) "
                    vSQL = vSQL & " GROUP BY i.OrderPID, i.TblName, i.TblSeq "
                    vSQL = vSQL & "   , i.TypeNo, i.ItemName"
                    vSQL = vSQL & "   , i.ItemType, i.PriceType, i.PriceCap, i.ServType, i.Price, i.RefKPType "
                    vSQL = vSQL & " ORDER BY i.OrderPID, i.TblName, i.TblSeq, i.TypeNo, i.ItemName  "
                Else
                    vSQL = "SELECT *"
                    vSQL = vSQL & " From ORDERI"
                    vSQL = vSQL & " WHERE RefCheckNo = " & bmBase.QuotStr(pvCheckNo)
                    vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"
                End If
                oRsO = goFC.Execute(vSQL)
                ' The first item row supplies the table name and sequence. The cursor is not
                ' moved, so the item loop below starts on this same row. Seeding mvOrderPID from
                ' it means the merged-table marker appears only when a later row carries a
                ' different OrderPID.
                If oRsO.EOF = False Then
                    vOrderPID = oRsO.Item("OrderPID") & ""

                    vTblName = oRsO.Item("TblName") & ""
                    vTblSeq = oRsO.Item("TblSeq") & ""
                    mvOrderPID = vOrderPID
                Else
                    ' With no item rows the table name comes from the earliest ORDERH row instead.
                    ' The item loop then prints nothing, and the totals still come from OCHECK.
                    vSQL = "SELECT *"
                    vSQL = vSQL & " FROM ORDERH h "
                    vSQL = vSQL & " WHERE CheckNo = " & bmBase.QuotStr(pvCheckNo)
                    vSQL = vSQL & " order by OrderPID "
                    oRsDt = goFC.Execute(vSQL)
                    If oRsDt.EOF = False Then

                        vOrderPID = oRsDt.Item("OrderPID") & ""
                        vTblName = oRsDt.Item("TblName") & ""
                        vTblSeq = oRsDt.Item("TblSeq") & ""
                    End If

                End If

                ' ESC ! and FS ! select the print mode for single-byte and double-byte characters;
                ' the matching zero values sent later restore the normal mode. ESC SP sets the
                ' right-side character spacing.
                vStr0 = Chr(27) & Chr(33) & Chr(48)
                bmBase.PortPut(vPort, vStr0)
                vStr0 = Chr(28) & Chr(33) & Chr(12)
                bmBase.PortPut(vPort, vStr0)
                vStr0 = ""
                bmBase.PortPut(vPort, vStr0)
                vStr0 = Chr(27) & Chr(32) & Chr(1)
                bmBase.PortPut(vPort, vStr0)

                If gvCustApp = "A1" Then

                Else
                    ' GS B 1 turns on reverse (white on black) printing for the heading lines;
                    ' both name branches below send GS B 0 to turn it off. When gvCustApp is "A1"
                    ' it is never turned on.
                    vStr0 = Chr(29) & "B" & Chr(1)
                    bmBase.PortPut(vPort, vStr0)
                End If
                ' Only table names whose first two characters match a localized take-out label get
                ' a number line, and that number is the table sequence.
                If mvPrintTakeOutNo = "Y" Then 'show out TakeOutNo
                    Select Case Mid(vTblName, 1, 2)
                        Case bmBase._T("外帶"), bmBase._T("外賣")
                            vStr0 = "      " & bmBase._T("號碼") & ": " & vTblSeq & ""
                            bmBase.PortPut(vPort, vStr0 & vbCrLf)
                    End Select

                End If

                '客戶姓名
                If mvPrintCheckCustName = "Y" Then
                    ' With the customer name shown, the name line is followed by a full reset to
                    ' normal mode and a blank line. The larger mode is then selected again, so the
                    ' table line below prints in it.
                    vStr0 = "" & gCustName & ""
                    bmBase.PortPut(vPort, vStr0 & vbCrLf)
                    vStr0 = Chr(29) & "B" & Chr(0)
                    bmBase.PortPut(vPort, vStr0)
                    vStr0 = Chr(27) & "!" & Chr(0)
                    bmBase.PortPut(vPort, vStr0)
                    vStr0 = Chr(28) & "!" & Chr(0)
                    bmBase.PortPut(vPort, vStr0)
                    bmBase.PortPut(vPort, vbCrLf)
                    vStr0 = Chr(27) & Chr(33) & Chr(48)
                    bmBase.PortPut(vPort, vStr0)
                    vStr0 = Chr(28) & Chr(33) & Chr(12)
                    bmBase.PortPut(vPort, vStr0)

                    ' mvPrintCheckNoTblName set to "Y" hides the table line entirely.
                    ' msPrintNoSeqNo drops the "-sequence" part, so table "A" with sequence "3"
                    ' prints "A" instead of "A-3".
                    If mvPrintCheckNoTblName = "Y" Then
                    Else
                        If msPrintNoSeqNo = "Y" Then
                            vStr0 = "     " & vTblName
                            bmBase.PortPut(vPort, vStr0 & vbCrLf)
                        Else
                            vStr0 = "     " & vTblName & "-" & vTblSeq
                            bmBase.PortPut(vPort, vStr0 & vbCrLf)

                        End If

                    End If
                Else
                    If mvPrintCheckNoTblName = "Y" Then

                    Else
                        If msPrintNoSeqNo = "Y" Then
                            ' Without the customer name, the table line carries a bracketed
                            ' localized bill label instead of leading spaces.
                            vStr0 = "[" & bmBase._T("帳單") & "] " & vTblName
                        Else
                            vStr0 = "[" & bmBase._T("帳單") & "] " & vTblName & "-" & vTblSeq
                        End If
                        bmBase.PortPut(vPort, vStr0 & vbCrLf)
                    End If
                    vStr0 = Chr(29) & "B" & Chr(0)
                    bmBase.PortPut(vPort, vStr0)
                End If
                ' Both character modes are reset to normal before the body, and a blank line
                ' separates it from the heading.
                vStr0 = Chr(27) & Chr(33) & Chr(0)
                bmBase.PortPut(vPort, vStr0)
                vStr0 = Chr(28) & Chr(33) & Chr(0)
                bmBase.PortPut(vPort, vStr0)
                bmBase.PortPut(vPort, vbCrLf)

                ' ESC 3 sets the line spacing. This larger value is used for the text blocks; it
                ' is switched to a smaller value around the dashed rules and back again after
                ' them.
                vStr0 = Chr(27) & Chr(51) & Chr(70)
                bmBase.PortPut(vPort, vStr0)

                '列印發票表頭
                Dim vInvHead0, vInvHead1, vInvHead2, vInvHead3 As String
                vInvHead0 = ""
                vInvHead1 = ""
                vInvHead2 = ""
                vInvHead3 = ""

                ' Each heading parameter is upper-cased only when GetParamValue finds it. Heading
                ' 0 is always printed, as a blank line when empty. Headings 1 and 2 are printed
                ' only when non-empty, and heading 3 only when at least one of 1 or 2 was present.
                If msPrintCheckInvHead = "Y" Then
                    If goFC.GetParamValue("InvHead0", vInvHead0) Then
                        vInvHead0 = UCase(vInvHead0)
                    End If
                    If goFC.GetParamValue("InvHead1", vInvHead1) Then
                        vInvHead1 = UCase(vInvHead1)
                    End If
                    If goFC.GetParamValue("InvHead2", vInvHead2) Then
                        vInvHead2 = UCase(vInvHead2)
                    End If
                    If goFC.GetParamValue("InvHead3", vInvHead3) Then
                        vInvHead3 = UCase(vInvHead3)
                    End If

                    vStr0 = "" & vInvHead0
                    bmBase.PortPut(vPort, vStr0 & vbCrLf)

                    If vInvHead1 <> "" Then
                        vStr0 = vInvHead1
                        bmBase.PortPut(vPort, vStr0 & vbCrLf)
                    End If

                    If vInvHead2 <> "" Then
                        vStr0 = vInvHead2
                        bmBase.PortPut(vPort, vStr0 & vbCrLf)
                    End If

                    If vInvHead1 & vInvHead2 = "" Then
                        vInvHead3 = ""
                    End If

                    If vInvHead3 <> "" Then
                        vStr0 = vInvHead3
                        bmBase.PortPut(vPort, vStr0 & vbCrLf)
                    End If

                End If

                ' Example: a check number "ABCDEF-X12" (a dash seventh) becomes "ABCDEF-C12", the
                ' eighth character being replaced by C. "ABCDEFGH12" becomes "ABCDEFGH-C12": the
                ' first eight characters, then "-C", then the last two characters.
                If mvPrintCheckNoTime = "Y" Or gvHideTimeMark = "P" Then
                    '收據要印時間但帳單號不是時間
                    If Mid(pvCheckNo, 7, 1) = "-" Then
                        vCheckNoCheckNo = Mid(pvCheckNo, 1, 7) & "C" & Mid(pvCheckNo, 9)
                    Else
                        vCheckNoCheckNo = Mid(pvCheckNo, 1, 8) & "-C" & Mid(pvCheckNo, Len(pvCheckNo) - 1, 2)
                    End If
                Else
                    vCheckNoCheckNo = pvCheckNo
                End If

                ' This replaces the whole number with the bill time formatted as "hhmm", followed
                ' by the last character of the number built above.
                If mvPrintCheckNoCheckNo = "Y" Then '印到分鐘
                    vCheckNoCheckNo = Format(vBillTime, "hhmm") & Mid(vCheckNoCheckNo, Len(vCheckNoCheckNo), 1)
                End If

                If gvHideTimeMark = "Y" Or gvHideTimeMark = "C" Then

                Else
                    ' The pay-type description in brackets is added only once the bill is settled;
                    ' the reprint flag follows it when given.
                    If vBillTime = "" Then
                        vStr0 = bmBase._T("帳單號") & ": " & vCheckNoCheckNo
                    Else
                        vStr0 = bmBase._T("帳單號") & ": " & vCheckNoCheckNo & " " & mvPayTypeDscp
                    End If
                    If vReprint <> "" Then
                        vStr0 = vStr0 & " " & vReprint
                    End If

                End If

                bmBase.PortPut(vPort, vStr0 & vbCrLf)

                ' A number of 16 or more characters on a bill with a pay type is masked to its
                ' last four, e.g. one ending 3456 prints "[XXXX-XXXX-XXXX-3456]". Shorter numbers,
                ' or any number when the pay type is empty, print in full.
                If vCustNoN <> "" Then
                    If Len(vCustNoN) >= 16 And vPayType <> "" Then
                        vStr0 = "[XXXX-XXXX-XXXX-" + Mid(vCustNoN, Len(vCustNoN) - 3, 4) + "]"
                        bmBase.PortPut(vPort, vStr0 & vbCrLf)
                    Else
                        vStr0 = "[" & vCustNoN & "]"
                        bmBase.PortPut(vPort, vStr0 & vbCrLf)
                    End If
                End If

                ' Staff IDs are padded to six columns each through FixLenLeft, so the collector's
                ' ID lines up after the server's.
                If gvInputServID = "Y" Then
                    vStr0 = bmBase._T("服務員") & ": " & bmBase.FixLenLeft(mvServID, 6) & "      " & bmBase._T("收款") & ": " & bmBase.FixLenLeft(mvUserID, 6)
                Else
                    vStr0 = bmBase._T("收銀員") & ": " & bmBase.FixLenLeft(mvUserID, 6)
                End If
                bmBase.PortPut(vPort, vStr0 & vbCrLf)

                ' In the hide-time or check-number-time mode only the guest count prints, and only
                ' when present. Otherwise the print time uses gOPDate with the current clock time,
                ' and the guest count is appended when OCHECK has one.
                If mvHideTimeMark = "Y" Or mvPrintCheckNoTime = "Y" Then
                    If vCustTotal <> "" Then
                        vStr0 = bmBase._T("客數") & ":" & vCustTotal
                        bmBase.PortPut(vPort, vStr0 & vbCrLf)
                    End If
                Else
                    If vCustTotal = "" Then '現收不出現客數
                        vStr0 = bmBase._T("印單時間") & ": " & gOPDate & "  " & Format(Now, "HH:mm")
                    Else
                        vStr0 = bmBase._T("印單時間") & ": " & gOPDate & "  " & Format(Now, "HH:mm") & "   " & bmBase._T("客數") & ":" & vCustTotal
                    End If

                    bmBase.PortPut(vPort, vStr0 & vbCrLf)
                End If

                ' By default the member line shows only the number. With the name option on and
                ' the member found in CUST, it shows name and number, plus points when
                ' gdVIPPointRate is positive, and the bonus balance used by the deduct and top-up
                ' lines is loaded. This line ends in a bare line feed, not CR LF.
                If vVIPNo <> "" Then
                    vStr0 = bmBase._T("會員編號") & ": " & vVIPNo & Chr(10)
                    If msPrintCheckVipName = "Y" Then '顯示顧客名稱
                        vSQL = "select CustNo, CustName, TBonusAmt, TPoint "
                        vSQL = vSQL & " From CUST "
                        vSQL = vSQL & " Where CustNo = " & bmBase.QuotStr(vVIPNo)
                        oRs = goFC.Execute(vSQL)
                        If oRs.EOF = False Then
                            If Val(gdVIPPointRate) > 0 Then
                                vStr0 = bmBase._T("會員") & ": " & oRs.Item("CustName") & "(" & vVIPNo & ")" & " " & bmBase._T("點數") & ":" & oRs.Item("TPoint") & Chr(10)
                            Else
                                vStr0 = bmBase._T("會員") & ": " & oRs.Item("CustName") & "(" & vVIPNo & ")" & Chr(10)
                            End If
                            vTBonusAmt = Val(oRs.Item("TBonusAmt") & "")
                        End If
                    End If
                    bmBase.PortPut(vPort, vStr0)
                End If

                If vBillTime <> "" And msPrintCheckInvNo = "Y" Then
                    vStr0 = bmBase._T("發票號碼") & ": " & vInvNo
                    bmBase.PortPut(vPort, vStr0 & vbCrLf)
                End If

                ' The column heading sits between two dashed rules printed with the tighter line
                ' spacing; spacing returns to the wider value before the items.
                vStr0 = Chr(27) & Chr(33) & Chr(0)
                bmBase.PortPut(vPort, vStr0)
                vStr0 = Chr(27) & Chr(51) & Chr(20)
                bmBase.PortPut(vPort, vStr0)
                vStr0 = "---------------------------------------"
                bmBase.PortPut(vPort, vStr0 & vbCrLf)
                vStr0 = "     " & bmBase._T("品名") & " x " & bmBase._T("數量") & "                 " & bmBase._T("金額")
                bmBase.PortPut(vPort, vStr0 & vbCrLf)
                vStr0 = "---------------------------------------"
                bmBase.PortPut(vPort, vStr0 & vbCrLf)
                vStr0 = Chr(27) & Chr(51) & Chr(70)
                bmBase.PortPut(vPort, vStr0)

                ' vTotQty counts only main items and S2/S3/SX lines; A1/T1/AN/TN add-ons and
                ' complimentary rows from the second query are excluded. vFreeAmt sums the amounts
                ' of negative-price deduction lines.
                vTotQty = 0
                vFreeAmt = 0
                While oRsO.EOF = False
                    ' In sorted mode Qty and Amt are group sums; in unsorted mode they belong to a
                    ' single order row.
                    vItemName = oRsO.Item("ItemName") & ""
                    vItemType = oRsO.Item("ItemType") & ""
                    vPriceCap = oRsO.Item("PriceCap") & ""
                    vPrice = Val(oRsO.Item("Price") & "")
                    vTypeNo = Val(oRsO.Item("TypeNo") & "")
                    vQty = Val(oRsO.Item("Qty") & "")
                    vAmt1 = Val(oRsO.Item("Amt") & "")
                    vOrderPID = oRsO.Item("OrderPID") & ""
                    vKPType = oRsO.Item("RefKPType") & ""
                    vServType = oRsO.Item("ServType") & ""

                    ' For names ending in ")" the localized regular and small price captions are
                    ' dropped, so no "-caption" suffix follows the name.
                    If vItemName.EndsWith(")") Then
                        Select Case vPriceCap
                            Case bmBase._T("例"), bmBase._T("小")
                                vPriceCap = ""
                        End Select
                    End If

                    vItemRemark = vItemName

                    ' The service-type tag is appended in brackets unless disabled, or the first
                    ' two characters of the table name match a take-out, take-away or delivery
                    ' label.
                    If vServType <> "" Then
                        If mvChkNoServType <> "Y" Then
                            Select Case Mid(vTblName, 1, 2)
                                Case bmBase._T("外賣")
                                Case bmBase._T("外帶")
                                Case bmBase._T("外送")
                                Case Else
                                    '服務人員代號
                                    vItemRemark = vItemRemark & "[" & vServType & "]"
                            End Select
                        End If
                    End If
                    ' TypeNo 100 or higher, or item type "ND", adds the "*ND" mark to the printed
                    ' name.
                    If vTypeNo >= 100 Or vItemType = "ND" Then
                        vItemRemark = vItemRemark & "*ND"
                    End If

                    '併單顯示
                    If vOrderPID <> mvOrderPID Then
                        vStr0 = " ." & bmBase._T("併單桌") & ":" & vOrderPID & "."
                        bmBase.PortPut(vPort, vStr0 & vbCrLf)
                        mvOrderPID = vOrderPID
                    End If

                    ' Zero-quantity rows print nothing but still reach the MoveNext at NextLine.
                    If vQty = 0 Then
                    Else
                        Select Case vItemType
                            ' With the skip option on, a zero price is replaced by MenuItem.Remark
                            ' read as a number when that is positive. Example: Remark "120" and
                            ' Qty 2 give Price 120 and Amt 240.
                            Case "S1", "SN"
                                If msPrintCheckSkip = "Y" And vPrice = 0 Then
                                    Dim vItemTypeRemark As Object = 0
                                    '查詢是否為本日時價，如「是」則用該時價計算價格
                                    vSQL = "Select Remark From MenuItem"
                                    vSQL = vSQL & " Where ItemName = " & bmBase.QuotStr(vItemName)
                                    vSQL = vSQL & "   And TypeNo = " & Val(vTypeNo)
                                    oRsDt = goFC.Execute(vSQL)
                                    If oRsDt.EOF = False Then
                                        vItemTypeRemark = Val(oRsDt.Item("Remark") & "")
                                        If vItemTypeRemark > 0 Then
                                            vPrice = vItemTypeRemark
                                            vAmt1 = vPrice * vQty
                                        End If
                                    End If

                                End If
                            ' With the skip option on, zero-amount lines are dropped, and so are
                            ' positive-price lines whose name starts with "^". Kept lines are
                            ' indented with " -" and counted in the total quantity.
                            Case "S2", "S3", "SX"

                                If msPrintCheckSkip = "Y" Then
                                    If Val(vAmt1) = 0 Then
                                        '相同品名為0元, 不印
                                        GoTo NextLine
                                    Else
                                        If vPrice > 0 And Mid(vItemName, 1, 1) = "^" Then
                                            GoTo NextLine
                                        End If
                                    End If
                                End If
                                '縮排表示為中類
                                vItemRemark = " -" & vItemRemark
                                vTotQty = vTotQty + vQty
                            ' These lines are dropped at zero amount when skipping is on, are
                            ' wrapped in parentheses, and are left out of the total quantity.
                            Case "A1", "T1", "AN", "TN"
                                If msPrintCheckSkip = "Y" And Val(vAmt1) = 0 Then
                                    '相同品名為0元, 不印
                                    GoTo NextLine
                                End If
                                '小類要包含括號
                                vItemRemark = " (" & vItemRemark & ")"
                            Case Else
                                vTotQty = vTotQty + vQty
                        End Select

                        vRemark = ""

                        ' A negative price marks a deduction. Its amount is added to vFreeAmt only
                        ' for item types IA, NS, SN and SX whose name is not exactly the localized
                        ' expense label, or through the no-detail branch just below.
                        If vPrice < 0 Then

                            ' With deduction detail hidden, a line with no RefKPType whose name
                            ' does not start with the expense label is only added to vFreeAmt and
                            ' is not printed.
                            If mvChkNoDeductDetail = "Y" Then
                                If vKPType = "" And Mid(vItemName, 1, 2) <> bmBase._T("支出") Then
                                    vFreeAmt = vFreeAmt + Val(vAmt1)
                                    GoTo NextLine
                                End If
                            End If

                            ' The grouped query has no Remark column, so the underlying rows are
                            ' fetched again by order, name and price. Their remarks are
                            ' concatenated in order time, and vFreeAmt adds each row's own Amt,
                            ' which together equal the grouped sum.
                            If msPrintCheckSort = "Y" Then
                                vSQL = "Select Remark, Amt "
                                vSQL = vSQL & " From ORDERI"
                                vSQL = vSQL & " WHERE RefCheckNo = " & bmBase.QuotStr(pvCheckNo)
                                vSQL = vSQL & "   AND OrderPID = " & bmBase.QuotStr(vOrderPID)
                                vSQL = vSQL & "   AND ItemName = " & bmBase.QuotStr(vItemName)
                                vSQL = vSQL & "   AND Price = " & Val(vPrice)
                                vSQL = vSQL & " order by OrderTime"
                                oRsDt = goFC.Execute(vSQL)

                                While oRsDt.EOF = False

                                    If vItemName <> bmBase._T("支出") Then
                                        Select Case vItemType
                                            Case "IA", "NS", "SN", "SX"
                                                vFreeAmt = vFreeAmt + Val(oRsDt.Item("Amt") & "")
                                        End Select

                                    End If

                                    vRemark = vRemark & oRsDt.Item("Remark")
                                    oRsDt.MoveNext()
                                End While
                            Else
                                If vItemName <> bmBase._T("支出") Then
                                    Select Case vItemType
                                        Case "IA", "NS", "SN", "SX"
                                            vFreeAmt = vFreeAmt + vAmt1
                                    End Select
                                End If
                                vRemark = oRsO.Item("Remark") & ""
                            End If
                            If vRemark <> "" Then
                                vItemRemark = vItemRemark & "[" & vRemark & "]"
                            End If
                        Else
                            ' Positive-price lines carry remarks only with the item-remark option
                            ' on; sorted mode again fetches them from the ungrouped rows.
                            If msPrintCheckItemRemark = "Y" Then
                                If msPrintCheckSort = "Y" Then
                                    vSQL = "Select Remark, Amt "
                                    vSQL = vSQL & " From ORDERI"
                                    vSQL = vSQL & " WHERE RefCheckNo = " & bmBase.QuotStr(pvCheckNo)
                                    vSQL = vSQL & "   AND OrderPID = " & bmBase.QuotStr(vOrderPID)
                                    vSQL = vSQL & "   AND ItemName = " & bmBase.QuotStr(vItemName)
                                    vSQL = vSQL & "   AND Price = " & Val(vPrice)
                                    vSQL = vSQL & " order by OrderTime"
                                    oRsDt = goFC.Execute(vSQL)

                                    While oRsDt.EOF = False
                                        '顯示備註
                                        vRemark = vRemark & oRsDt.Item("Remark")
                                        oRsDt.MoveNext()
                                    End While
                                Else
                                    vRemark = oRsO.Item("Remark") & ""
                                End If
                                If vRemark <> "" Then
                                    vItemRemark = vItemRemark & "[" & vRemark & "]"
                                End If

                            End If

                        End If

                        vStrItem = ""

                        ' A nonzero price with zero amount is complimentary. Example: Qty 2 at
                        ' Price 80 gives vAmt0 160, so the text is "name x2(160)" (or "name x2"
                        ' with the free-amount option), padded to 32 and followed by the bracketed
                        ' complimentary label instead of an amount.
                        If vPrice <> 0 And vAmt1 = 0 And vQty <> 0 Then
                            '招待
                            vAmt0 = vQty * vPrice
                            vAmt1 = bmBase._T("招待")

                            vStrItem = ""
                            If vPriceCap = "" Then
                                vStrItem = vStrItem & vItemName
                            Else
                                vStrItem = vStrItem & vItemName & "-" & vPriceCap
                            End If

                            If mvPrintCheckNoFreeAmt = "Y" Then
                                vStrItem = vStrItem & " x" & vQty
                            Else
                                vStrItem = vStrItem & " x" & vQty & "(" & vAmt0 & ")"
                            End If

                            ' Text whose LenB is 32 or less is padded so the label lines up;
                            ' longer text is printed as is with the label attached directly.
                            If bmBase.LenB(vStrItem) <= 32 Then
                                vStr0 = bmBase.FixLenLeft(vStrItem, 32)
                                vStr0 = vStr0 & "[" & bmBase._T("招待") & "]"
                                bmBase.PortPut(vPort, vStr0 & vbCrLf)
                            Else

                                vStr0 = vStrItem & "[" & bmBase._T("招待") & "]"
                                bmBase.PortPut(vPort, vStr0 & vbCrLf)

                            End If

                        Else
                            ' A market-price caption shows the actual price in brackets, and other
                            ' captions are added after a dash. The text is padded to 30, then a
                            ' space and the amount right-aligned in 7 columns, 38 columns in all.
                            If vPriceCap = "" Then
                                vStrItem = vStrItem & vItemRemark
                            Else
                                If vPriceCap = bmBase._T("時價") Then
                                    vStrItem = vStrItem & vItemRemark & "(" & vPrice & ")"
                                Else
                                    vStrItem = vStrItem & vItemRemark & "-" & vPriceCap
                                End If

                            End If

                            vStrItem = vStrItem & " x" & vQty
                            If bmBase.LenB(vStrItem) <= 30 Then
                                vStr0 = bmBase.FixLenLeft(vStrItem, 30)
                                vStr0 = vStr0 & " " & bmBase.FixLenRight(vAmt1, 7)
                                bmBase.PortPut(vPort, vStr0 & vbCrLf)
                            Else
                                vStr0 = vStrItem
                                bmBase.PortPut(vPort, vStr0 & vbCrLf)
                                vStr0 = Space(31) & bmBase.FixLenRight(vAmt1, 7)
                                bmBase.PortPut(vPort, vStr0 & vbCrLf)
                            End If
                        End If
                    End If

' Skipped lines jump here, so the cursor always advances and the loop always ends.
NextLine:
                    oRsO.MoveNext()
                End While

                ' Sorted mode excluded complimentary rows from the item query, so they are listed
                ' here with the opposite filter, grouped by order, name, price type, caption,
                ' service type and price. Like the complimentary branch above, each prints as
                ' "name x qty(qty×price)" plus the label.
                If msPrintCheckSort = "Y" Then

                    vSQL = "SELECT i.OrderPID "
                    vSQL = vSQL & "   , i.ItemName"
                    vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price "
                    vSQL = vSQL & "   , Sum(Qty) as Qty, Sum(Amt) as Amt "
                    vSQL = vSQL & " FROM ORDERI i "
                    vSQL = vSQL & " WHERE i.RefCheckNo = " & bmBase.QuotStr(pvCheckNo)
                    vSQL = vSQL & "   AND (i.Price <> 0 AND i.Amt = 0 ) "
                    vSQL = vSQL & " GROUP BY i.OrderPID"
                    vSQL = vSQL & "   , i.ItemName"
                    vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price "
                    vSQL = vSQL & " ORDER BY i.OrderPID, i.ItemName, PriceType, PriceCap, i.ServType"
                    oRsO = goFC.Execute(vSQL)

                    While oRsO.EOF = False
                        vItemName = oRsO.Item("ItemName") & ""
                        vPriceCap = oRsO.Item("PriceCap") & ""
                        vQty = Val(oRsO.Item("Qty") & "")
                        vPrice = Val(oRsO.Item("Price") & "")
                        vAmt0 = vQty * vPrice
                        vAmt1 = bmBase._T("招待")
                        If vAmt0 = 0 And UCase(vPayType) = "F" Then
                            vAmt1 = bmBase._T("招待")
                        End If

                        If vQty = 0 Then
                            GoTo NextDt
                        Else
                            vStrItem = ""
                            If vPriceCap = "" Then
                                vStrItem = vStrItem & vItemName
                            Else
                                vStrItem = vStrItem & vItemName & "-" & vPriceCap
                            End If
                            If mvPrintCheckNoFreeAmt = "Y" Then
                                vStrItem = vStrItem & " x" & vQty
                            Else
                                vStrItem = vStrItem & " x" & vQty & "(" & vAmt0 & ")"
                            End If

                            If bmBase.LenB(vStrItem) <= 32 Then
                                vStr0 = bmBase.FixLenLeft(vStrItem, 32)
                                vStr0 = vStr0 & "[" & bmBase._T("招待") & "]"
                                bmBase.PortPut(vPort, vStr0 & vbCrLf)
                            Else

                                vStr0 = vStrItem & "[" & bmBase._T("招待") & "]"
                                bmBase.PortPut(vPort, vStr0 & vbCrLf)

                            End If
                        End If

NextDt:
                        oRsO.MoveNext()
                    End While

                End If

                '結帳
                vStr0 = Chr(27) & Chr(33) & Chr(0)
                bmBase.PortPut(vPort, vStr0)
                vStr0 = Chr(28) & Chr(33) & Chr(0)
                bmBase.PortPut(vPort, vStr0)
                ' Both character modes are reset and the tighter spacing is set for the rule that
                ' closes the item list.
                vStr0 = Chr(27) & Chr(51) & Chr(20)
                bmBase.PortPut(vPort, vStr0)
                vStr0 = "---------------------------------------"
                bmBase.PortPut(vPort, vStr0 & vbCrLf)
                ' The item count reads the registry setting chkCountItem under AP7/WS through the
                ' VB GetSetting function; any value other than "Y" hides it.
                If GetSetting("AP7", "WS", "chkCountItem", "") = "Y" Then
                    vStr0 = "                  <" & bmBase._T("合計") & ": " & vTotQty & bmBase._T("份") & ">"
                    bmBase.PortPut(vPort, vStr0 & vbCrLf)
                End If

                vStr0 = Chr(27) & Chr(51) & Chr(70)
                bmBase.PortPut(vPort, vStr0)

                ' Deduction amounts are negative, so subtracting vFreeAmt raises the shown amount.
                ' Example: OrderAmt 500 with a -100 deduction prints 600, and the deduction line
                ' below shows -100.
                If vFreeAmt <> 0 Then
                    vStr0 = bmBase._T("消費額") & ": " & bmBase.FixLenRight(Format(vOrderAmt - vFreeAmt, gAmtFmt), 8) & bmBase._T("元")
                    bmBase.PortPut(vPort, vStr0 & vbCrLf)
                Else
                    vStr0 = bmBase._T("消費額") & ": " & bmBase.FixLenRight(Format(vOrderAmt, gAmtFmt), 8) & bmBase._T("元")
                    bmBase.PortPut(vPort, vStr0 & vbCrLf)
                End If

                ' The service charge prints only when positive, under the caption held in
                ' mvPrintCheckServiceCap.
                If Val(vServAmt) > 0 Then
                    vStr0 = bmBase.FixLenRight(Format(vServAmt, gAmtFmt), 8) & bmBase._T("元")
                    vStr0 = mvPrintCheckServiceCap & ": " & vStr0 & Chr(10)
                    bmBase.PortPut(vPort, vStr0)
                End If

                ' Receivable is OrderAmt minus vFreeAmt plus service. Example: 500, -100 and 50
                ' give 650, printed in a larger mode and followed by a shorter rule.
                If GetSetting("AP7", "KP", "chkPrintSalesTotal", "") = "Y" Then '顯示應收and實收
                    vStr0 = Chr(27) & Chr(33) & Chr(32)
                    bmBase.PortPut(vPort, vStr0)
                    vStr0 = Chr(28) & Chr(33) & Chr(4)
                    bmBase.PortPut(vPort, vStr0)
                    vStr0 = bmBase._T("應收金額") & ": " & Format(vOrderAmt - vFreeAmt + vServAmt, gAmtFmt) & bmBase._T("元")
                    bmBase.PortPut(vPort, vStr0 & vbCrLf)
                    vStr0 = Chr(27) & Chr(33) & Chr(0)
                    bmBase.PortPut(vPort, vStr0)
                    vStr0 = Chr(28) & Chr(33) & Chr(0)
                    bmBase.PortPut(vPort, vStr0)
                    vStr0 = "-------------------------------------"
                    bmBase.PortPut(vPort, vStr0 & vbCrLf)

                End If
                ' The deduction sum uses the localized "points deducted" label for gvCustApp
                ' "YAYA" and the "offset" label otherwise.
                If vFreeAmt <> 0 Then
                    If gvCustApp = "YAYA" Then
                        vStr0 = bmBase._T("扣點額") & ": " & bmBase.FixLenRight(Format(vFreeAmt, gAmtFmt), 8) & bmBase._T("元")
                        bmBase.PortPut(vPort, vStr0 & vbCrLf)
                    Else
                        vStr0 = bmBase._T("抵扣額") & ": " & bmBase.FixLenRight(Format(vFreeAmt, gAmtFmt), 8) & bmBase._T("元")
                        bmBase.PortPut(vPort, vStr0 & vbCrLf)
                    End If
                End If

                ' Discount prints only when positive and with a leading minus. The OCHECK remark
                ' follows it in angle brackets unless the registry setting chkNoDiscountNote is
                ' "Y".
                If Val(vAmt) > 0 Then
                    If GetSetting("AP7", "KP", "chkNoDiscountNote", "") = "Y" Then

                        vStr0 = bmBase.FixLenRight("-" & Format(vAmt, gAmtFmt), 8) & bmBase._T("元")
                        vStr0 = bmBase._T("折扣額") & ": " & vStr0 & Chr(10)

                    Else

                        If vMemo = "" Then
                            vStr0 = bmBase.FixLenRight("-" & Format(vAmt, gAmtFmt), 8) & bmBase._T("元")
                        Else
                            vStr0 = bmBase.FixLenRight("-" & Format(vAmt, gAmtFmt), 8) & bmBase._T("元") & " " & " <" & vMemo & ">"
                        End If
                        vStr0 = bmBase._T("折扣額") & ": " & vStr0 & Chr(10)

                    End If

                    bmBase.PortPut(vPort, vStr0)
                End If

                ' Tax uses the caption in mvTaxCap and prints only when positive.
                If Val(vTaxAmt) > 0 Then
                    vStr0 = bmBase.FixLenRight(Format(vTaxAmt, gAmtFmt), 8) & bmBase._T("元")
                    vStr0 = mvTaxCap & ":" & vStr0 & Chr(10)
                    bmBase.PortPut(vPort, vStr0)
                End If

                ' The deduct amount uses the fixed "#,##0" format rather than gAmtFmt. For
                ' gvCustCheckType "4" the member's bonus balance follows; it is 0 when the member
                ' lookup did not run.
                If Val(vDeductAmt) <> 0 Then
                    vStr0 = bmBase.FixLenRight(Format(vDeductAmt, "#,##0"), 8) & bmBase._T("元") & " "
                    vStr0 = gvDeductAmtCap + ": " + vStr0
                    '會員餘額
                    If gvCustCheckType = "4" Then    'TCARD
                        vStr0 = vStr0 & ", " & bmBase._T("餘額") & ": " & Format(vTBonusAmt, "#,##0")
                    End If

                    vStr0 = vStr0 & Chr(10)
                    bmBase.PortPut(vPort, vStr0)
                End If

                ' The post-top-up balance is printed only for the top-up table name and only when
                ' gvCustCheckType is "4".
                If vTblName = bmBase._T("會員加值") Then

                    If gvCustCheckType = "4" Then    'TCARD
                        vStr0 = bmBase._T("加值後餘額") & ": " & Format(vTBonusAmt, "#,##0")
                        vStr0 = vStr0 & Chr(10)
                        bmBase.PortPut(vPort, vStr0)
                    End If

                End If

                ' ESC d 1 feeds one line. The total then prints in the larger mode, padded on the
                ' left by FixLenRight to the width PASSTHROUGH, before both modes are reset.
                vStr0 = Chr(27) & Chr(100) & Chr(1)
                bmBase.PortPut(vPort, vStr0)
                vStr0 = Chr(27) & Chr(33) & Chr(48) 'total amount
                bmBase.PortPut(vPort, vStr0)
                vStr0 = Chr(28) & Chr(33) & Chr(12) 'total amount
                bmBase.PortPut(vPort, vStr0)
                vStr0 = bmBase._T("總金額") & ": " & Format(vTotAmt, gAmtFmt) & bmBase._T("元")
                vStr0 = bmBase.FixLenRight(vStr0, PASSTHROUGH)
                bmBase.PortPut(vPort, vStr0 & vbCrLf)
                vStr0 = Chr(27) & Chr(33) & Chr(0)
                bmBase.PortPut(vPort, vStr0)
                vStr0 = Chr(28) & Chr(33) & Chr(0)
                bmBase.PortPut(vPort, vStr0)
                bmBase.PortPut(vPort, vbCrLf)

                Dim vPayType1 As String = ""
                Dim vPayType2 As String = ""
                Dim vPayType3 As String = ""
                Dim vPayType4 As String = ""
                vStr0 = ""

                ' Pay type "X" always prints the bracketed breakdown: cash when nonzero, then each
                ' PayAmt1 to PayAmt4 that is positive, captioned by getMainPayType, e.g. "
                ' (cash:200 card:300 )".
                If vPayType = "X" Then
                    getMainPayType(vPayType1, vPayType2, vPayType3, vPayType4)

                    bmBase.PortPut(vPort, "  (")
                    If vTotCash <> 0 Then
                        vStr0 = vStr0 & bmBase._T("現金") & ":" & Format(vTotCash, gAmtFmt) & " "
                    End If

                    If vMainPayment1 > 0 Then '付現
                        vStr0 = vStr0 & vPayType1 & ":" & Format(vMainPayment1, gAmtFmt) & " "
                    End If

                    If vMainPayment2 > 0 Then '刷卡
                        vStr0 = vStr0 & vPayType2 & ":" & Format(vMainPayment2, gAmtFmt) & " "
                    End If

                    If vMainPayment3 > 0 Then '簽帳
                        vStr0 = vStr0 & vPayType3 & ":" & Format(vMainPayment3, gAmtFmt) & " "
                    End If

                    If vMainPayment4 > 0 Then
                        vStr0 = vStr0 & vPayType4 & ":" & Format(vMainPayment4, gAmtFmt)
                    End If

                    bmBase.PortPut(vPort, vStr0)
                    vStr0 = ")" & vbCrLf
                    bmBase.PortPut(vPort, vStr0)

                ElseIf vPayType <> "" And vTotCash <> 0 Then
                    ' Any other nonempty pay type gets the same breakdown, but only when some cash
                    ' was also taken; an empty pay type prints none.
                    getMainPayType(vPayType1, vPayType2, vPayType3, vPayType4)

                    vStr0 = "  ("
                    bmBase.PortPut(vPort, vStr0)
                    vStr0 = ""
                    If vTotCash <> 0 Then
                        vStr0 = vStr0 & bmBase._T("現金") & ":" & Format(vTotCash, gAmtFmt) & " "
                    End If

                    If vMainPayment1 > 0 Then '付現
                        vStr0 = vStr0 & vPayType1 & ":" & Format(vMainPayment1, gAmtFmt) & " "
                    End If

                    If vMainPayment2 > 0 Then '刷卡
                        vStr0 = vStr0 & vPayType2 & ":" & Format(vMainPayment2, gAmtFmt) & " "
                    End If

                    If vMainPayment3 > 0 Then '簽帳
                        vStr0 = vStr0 & vPayType3 & ":" & Format(vMainPayment3, gAmtFmt) & " "
                    End If

                    If vMainPayment4 > 0 Then
                        vStr0 = vStr0 & vPayType4 & ":" & Format(vMainPayment4, gAmtFmt)
                    End If

                    bmBase.PortPut(vPort, vStr0)

                    vStr0 = ")" & vbCrLf
                    bmBase.PortPut(vPort, vStr0)
                End If
                ' The change message is printed only for a settled bill with the change option on;
                ' an empty message adds nothing.
                If msPrintCheckChange = "Y" And vBillTime <> "" Then
                    If pvChangeMsg = "" Then
                        vChangeMsg = ""
                    Else
                        vChangeMsg = pvChangeMsg
                    End If
                    If vChangeMsg <> "" Then
                        vStr0 = vChangeMsg & vbCrLf
                        bmBase.PortPut(vPort, vStr0)
                    End If
                End If

                ' A signature line, masked the same way as the card line above, appears only for
                ' the "(mixed)" or "(company hosted)" headings and only when OCHECK holds a
                ' customer number.
                If vCustNoN <> "" Then
                    If (mvPayTypeDscp = "(" & bmBase._T("複式") & ")" Or mvPayTypeDscp = "(" & bmBase._T("公司招待") & ")") Then
                        vStr0 = " SIGN:[" & IIf(Len(vCustNoN) >= 16 And vPayType <> "", "XXXX-XXXX-XXXX-" & bmBase.RightFS(vCustNoN, 4), vCustNoN) & "] "
                        bmBase.PortPut(vPort, vStr0 & vbCrLf)
                    End If
                End If

                ' A blank line and a "VIP: member/order" line are added when a batch key is set or
                ' gvCustCheckType is "V"; vOrderPID then holds the last item row's order.
                If gsBatchKey <> "" Or gvCustCheckType = "V" Then
                    vStr0 = ""
                    bmBase.PortPut(vPort, vStr0 & vbCrLf)

                    vStr0 = "VIP: " & vVIPNo & "/" & vOrderPID

                    bmBase.PortPut(vPort, vStr0 & vbCrLf)

                End If

                vTmp = ""

                ' The seating time comes from the earliest ORDERH row by FileDate, formatted as
                ' hours and minutes.
                If mvPrintCheckEnterTime = "Y" Then
                    '入座時間
                    vSQL = "SELECT *"
                    vSQL = vSQL & " FROM ORDERH h "
                    vSQL = vSQL & " WHERE CheckNo = " & bmBase.QuotStr(pvCheckNo)
                    vSQL = vSQL & " order by FileDate "
                    oRsDt = goFC.Execute(vSQL)
                    If oRsDt.EOF = False Then
                        vTmp = "<" & bmBase._T("入座時間") & ":" & Format(oRsDt.Item("FileDate"), "HH:mm") & ">"
                    End If
                End If

                ' In this mode the seating time gets its own line, and mvSlipRemark prints in a
                ' larger mode before both modes are reset to normal.
                If mvChkLPTRemarkDW = "Y" Then
                    vStr0 = ""

                    bmBase.PortPut(vPort, vbCrLf)
                    vStr0 = vTmp
                    bmBase.PortPut(vPort, vStr0 & vbCrLf)

                    vStr0 = Chr(27) & Chr(33) & Chr(12)
                    bmBase.PortPut(vPort, vStr0)
                    vStr0 = Chr(28) & Chr(33) & Chr(4)
                    bmBase.PortPut(vPort, vStr0)
                    vStr0 = mvSlipRemark
                    bmBase.PortPut(vPort, vStr0 & vbCrLf)
                    vStr0 = Chr(27) & Chr(33) & Chr(0)
                    bmBase.PortPut(vPort, vStr0)
                    vStr0 = Chr(28) & Chr(33) & Chr(0)
                    bmBase.PortPut(vPort, vStr0)

                Else
                    ' Otherwise, when both the seating time and the remark are empty, the blank
                    ' line and remark line are skipped.
                    If vTmp = "" And mvSlipRemark = "" Then
                        GoTo skipTmrPrint
                    End If
                    bmBase.PortPut(vPort, vbCrLf)
                    vStr0 = vTmp & "  " & mvSlipRemark
                    bmBase.PortPut(vPort, vStr0 & vbCrLf)

                End If
skipTmrPrint:
                ' Each of the four extra remark lines prints indented only when non-empty.
                If mvSlipRemark1 <> "" Then
                    vStr0 = "  " & mvSlipRemark1
                    bmBase.PortPut(vPort, vStr0 & vbCrLf)
                End If
                If mvSlipRemark2 <> "" Then
                    vStr0 = "  " & mvSlipRemark2
                    bmBase.PortPut(vPort, vStr0 & vbCrLf)
                End If
                If mvSlipRemark3 <> "" Then
                    vStr0 = "  " & mvSlipRemark3
                    bmBase.PortPut(vPort, vStr0 & vbCrLf)
                End If
                If mvSlipRemark4 <> "" Then
                    vStr0 = "  " & mvSlipRemark4
                    bmBase.PortPut(vPort, vStr0 & vbCrLf)
                End If

                ' FS S 0 0 sets double-byte character spacing to zero and ESC d 4 feeds four lines
                ' so the last text clears the cutter before GS V 1 cuts.
                vStr0 = Chr(28) & "S" & Chr(0) & Chr(0)
                bmBase.PortPut(vPort, vStr0)
                vStr0 = Chr(27) & Chr(100) & Chr(4)
                bmBase.PortPut(vPort, vStr0)
                vStr0 = Chr(29) & Chr(86) & Chr(1) 'cut paper
                bmBase.PortPut(vPort, vStr0)
                TM_LPTCheck = True

            End If
        End If
' Every path ends here; errors are ignored while closing so the result set earlier is kept.
ExitFunc:
        On Error Resume Next
        bmBase.PortClose(vPort)
        Exit Function
' The error is reported through ErrorProc under the method's name, then control returns to
' ExitFunc to close the port; the result stays False.
ErrorHandler:
        Call bmBase.ErrorProc("TM_lptCheck")
        GoTo ExitFunc
        Resume Next
    End Function

End Class
