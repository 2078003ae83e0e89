Imports VSPrinter8Lib

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Prints or previews one check. It returns True only after the document is finished. A missing
    ''' printer, a missing check, a failed barcode connection or any runtime error leaves it False.
    ''' </summary>
    Public Function PrintCheck58S1(pvCPrinter As String, pvCheckNo As String, pvPreview As Boolean, Optional pvChangeMsg As String = "", Optional pvRePrintFlag As String = "") As Boolean
        On Error GoTo ErrHand
        ' Every Exit Function and the error path rely on this value to report failure.
        PrintCheck58S1 = False

        Dim rsH As FitsRS, rsI As FitsRS, rsC As FitsRS
        Dim vPID As String, IPID As String
        Dim J1 As String, iK1 As Decimal, B1 As Decimal, H1 As String, J7 As String, C1 As String, J2 As String
        Dim J3 As String, K3 As Decimal, B3 As String, Qty3 As Decimal, J9 As String, ID3 As String, J6 As String
        Dim vLenPID As String, vStr As String, VStr4 As String, vInvNo As String, vInvList As String, vSpace As String, vTopY As String
        Dim iT As Integer, J6a As String, DiscAmt As Integer, custAddr As String, custAddr1 As String, VStr5 As String
        Dim sPayTypeIDA As Integer, sPayTypeIDy As Integer, sPayDscp As String
        Dim pICheckNo As String
        Dim IS2 As Double, Y As String, VStr2 As String
        Dim sPayTypeID As String, mCheckAmt As Decimal, mCashAmt As Decimal, vCardType As String
        Dim vDept As String, VAmtFmtx As String, ISUDRemark As Decimal, IQD As Decimal
        Dim VStr3 As String, VAmtFmt As String
        Dim C1B As String, Iq2 As String
        Dim tTNO As String
        Dim vPayTypeID1 As Decimal, vDate As String, vTime As String, vCustNo As String
        Dim mBarCode1 As String, mBarCode2 As String, mhTemp As IntPtr
        Dim vPayTypeID2 As Decimal, vPayTypeID3 As Decimal, vPayTypeID4 As Decimal
        Dim tB2 As String
        Dim mNonTaxAmt As Decimal
        Dim AllowStock As Decimal, BStock As Decimal, C1A As String
        Dim Iq3 As String, [iS] As Integer
        Dim vMemo As String
        Dim C2 As String
        Dim IQD2 As Decimal

        ' C2 is appended after the pay description on the check-number line, which carries it only
        ' for settled checks.
        If pvRePrintFlag = "" Then
            C2 = ""
        Else
            C2 = pvRePrintFlag
        End If

        vStr = vsp.Device
        If IsPrinterInstalled(pvCPrinter) = False Then
            vMsg = _T("沒有安裝印表機", "") & ":" & pvCPrinter
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If

        vsp.Device = pvCPrinter
        If pvPreview = True Then
            vsp.Preview = True
        Else
            vsp.Preview = False
        End If


        vSQL = "SELECT *"
        vSQL = vSQL & " From OCHECK"
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)
        vSQL = vSQL & " ORDER BY CheckNo"
        rsH = goFC.Execute(vSQL)
        If rsH.EOF = True Then Exit Function

        ' Every header field is read here because rsH is reused for other queries further down,
        ' after which the check row is no longer available.
        vDate = rsH.Item("CheckDate") & ""
        mvCheckNo = rsH.Item("CheckNo") & ""
        mCheckAmt = Val(rsH.Item("CheckAmt") & "")
        vTime = rsH.Item("BillTime") & ""
        vCustNo = rsH.Item("CustNO") & ""
        [iS] = Val(rsH.Item("Service") & "")
        mNonTaxAmt = Val(rsH.Item("OrderAmt") & "")
        iT = Val(rsH.Item("Tax") & "")
        DiscAmt = Val(rsH.Item("Discount") & "")
        ISUDRemark = Val(rsH.Item("DeductAmt") & "")
        mvCustTotal = Val(rsH.Item("CustTotal") & "")
        mvServID = rsH.Item("ServID") & ""
        mvUserID = rsH.Item("UserID") & ""
        tB2 = rsH.Item("Remark") & ""
        mvVIPNo = rsH.Item("VIPNo") & ""
        '印條碼
        If mvPrintCheckBarCode <> "" Then
            mBarCode1 = LeftFS(mvPrintCheckBarCode, 3)
            mBarCode2 = Mid(mvPrintCheckBarCode, 5)
            ' If the printer cannot be opened, the function returns False before anything else is
            ' printed.
            If EscP_Open(pvCPrinter, mhTemp) = False Then
                VStr2 = _T("出單機連線錯誤", "") & ":" & pvCPrinter
                frmMsg.ShowMsg(VStr2, "", False)
                Exit Function
            End If
            EscBarCode(mhTemp, mBarCode1, mBarCode2, mCheckAmt, pvCheckNo)
            EscP_Close(mhTemp)
        End If


        mCashAmt = Val(rsH.Item("CashAmt") & "")
        vPayTypeID1 = Val(rsH.Item("PayAmt1") & "")
        vPayTypeID2 = Val(rsH.Item("PayAmt2") & "")
        vPayTypeID3 = Val(rsH.Item("PayAmt3") & "")
        vPayTypeID4 = Val(rsH.Item("PayAmt4") & "")
        sPayTypeID = rsH.Item("PayType") & ""

        sPayDscp = ""
        ' An empty PayType is treated as cash, and the label then depends on whether CheckAmt is
        ' positive. A pay type with no code description gets the mixed-payment label.
        If sPayTypeID = "" Then
            sPayDscp = _T("現收", "")
            If mCheckAmt > 0 Then
                mvPayTypeDscp = "(" & _T("現收", "") & ")"
            Else
                mvPayTypeDscp = "(" & _T("結帳", "") & ")"
            End If
        Else
            If GetCodeDscp("PayType", sPayTypeID, sPayDscp) = False Then
                mvPayTypeDscp = "(" & _T("複式", "") & ")"
            Else
                If mCashAmt > 0 Then
                    mvPayTypeDscp = "(" & sPayDscp & "+" & _T("現金", "") & ")"
                Else
                    mvPayTypeDscp = "(" & sPayDscp & ")"
                End If
            End If
        End If

        '得到發票號碼範圍
        vInvNo = ""
        J6a = ""
        J6 = ""
        vInvList = ""
        ' A non-empty BillTime marks a settled check. Invoice numbers and the settled wording
        ' print only in that case.
        If vTime <> "" And msPrintCheckInvNo = "Y" Then
            vSQL = "Select * From INVOICE "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & "   AND DelMark = '' "
            vSQL = vSQL & " ORDER BY InvNo"
            rsI = goFC.Execute(vSQL)
            Do While rsI.EOF = False
                Iq3 = rsI.Item("Remark") & ""
                If rsI.Item("BNo") & "" <> "" Then
                    vInvList = rsI.Item("BNo") & ""
                End If
                ' Only the last four characters of a "C/N:" remark are kept, so "C/N:12345678"
                ' becomes "5678". Any other remark contributes an empty entry.
                If Mid(Iq3, 1, 4) = "C/N:" Then
                    Iq3 = Mid(Iq3, Len(Iq3) - 3, 4)
                Else
                    Iq3 = ""
                End If

                ' The three slash-joined lists grow in step, so the nth entry of each belongs to
                ' the same invoice. An empty card type or C/N still adds its slash.
                If vInvNo = "" Then
                    vInvNo = rsI.Item("InvNo") & ""
                    J6 = rsI.Item("CardType") & ""
                    J6a = Iq3
                Else
                    vInvNo = vInvNo & "/" & rsI.Item("InvNo") & ""
                    J6 = J6 & "/" & rsI.Item("CardType") & ""
                    J6a = J6a & "/" & Iq3
                End If
                rsI.MoveNext()
            Loop
        End If
        ' Card types are appended with no separator, and only on credit-card checks when card type
        ' entry is on.
        If sPayDscp = _T("信用卡", "") Then
            If gvInputCardType = "Y" Then
                mvPayTypeDscp = mvPayTypeDscp & "" & J6
            End If
        End If


        If msPrintCheckSort = "Y" Then
            vSQL = "SELECT i.OrderPID "
            vSQL = vSQL & "   , i.TypeNo, i.ItemName, i.ItemType "
            vSQL = vSQL & "   , i.PriceType, i.PriceCap, i.ServType, i.RefKPType "
            vSQL = vSQL & "   , i.Price , Sum(i.Qty) as Qty, Sum(i.Amt) as Amt "
            vSQL = vSQL & " FROM ORDERI i "
            vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo)
            ' Rows with a price but a zero amount are left out here. The free-item section after
            ' the loop selects exactly those rows with the opposite condition.
            vSQL = vSQL & "   AND Not (i.Price <> 0 AND i.Amt = 0 ) "
            vSQL = vSQL & " GROUP BY i.OrderPID "
            vSQL = vSQL & "   , i.TypeNo, i.ItemName"
            vSQL = vSQL & "   , i.ItemType, i.PriceType, i.PriceCap, i.ServType, i.Price, i.RefKPType "
            vSQL = vSQL & " ORDER BY i.OrderPID, i.TypeNo, i.ItemName "
        ElseIf msPrintCheckSort = "NR" Then
            '按單上列印不顯示退菜
            vSQL = "SELECT * "
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & "   AND Qty > 0 "
            vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"
        Else
            vSQL = "SELECT * "
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"
        End If

        rsI = goFC.Execute(vSQL)
        ' If neither ORDERI nor ORDERH returns a row, mvOrderPID keeps whatever value it already
        ' held.
        If rsI.EOF = False Then
            mvOrderPID = rsI.Item("OrderPID") & ""
        Else
            vSQL = "SELECT *"
            vSQL = vSQL & " FROM ORDERH h "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & " order by OrderPID"
            rsH = goFC.Execute(vSQL)
            If rsH.EOF = False Then
                mvOrderPID = rsH.Item("OrderPID") & ""
            End If
        End If

        '印客戶
        vsp.StartDoc()
        ' The table name is the order ID up to the first "-", so "A12-03" gives "A12". Without a
        ' dash, or with one in first place, the whole ID is used.
        vLenPID = InStr(1, mvOrderPID, "-") - 1
        If vLenPID < 1 Then vLenPID = Len(mvOrderPID)
        vPID = Mid(mvOrderPID, 1, vLenPID)

        With vsp
            .TableSep = "#;"
            vSpace = ""
            vTopY = 0
            .MarginLeft = mvXLT
            ' "Y" places a small logo beside the title and indents the title with spaces. "L"
            ' places a wide logo above and moves the text down 850 through vTopY.
            If mvPrintCheckLogo = "Y" Then
                .X1 = 0100 - 0000
                .Y1 = 0100 - 0000
                .X2 = .X1 + 0950
                .Y2 = .Y1 + 0950
                .Picture = picLogo.Image
                vSpace = "     "
            ElseIf mvPrintCheckLogo = "L" Then
                .X1 = 0100 - 0000
                .Y1 = 0100 - 0000
                .X2 = .X1 + 2800
                .Y2 = .Y1 + 0850
                .Picture = picLogo.Image
                vSpace = ""
                vTopY = 0850
            End If

            .FontName = "Tahoma"
            .LineSpacing = 110
            .SpaceBefore = 50
            .TextAlign = TextAlignSettings.taCenterBottom
            .CurrentY = mvYLT + 0100 + vTopY
            .CurrentX = mvXLT + 200

            If mvPrintCheckNoTblName = "Y" Then
                If mvPrintCheckCustName = "Y" Then
                    .FontSize = 10
                    .FontBold = True
                    .CtlText = vSpace & gCustName & vbCrLf
                End If
            Else
                If mvPrintCheckCustName = "Y" Then
                    .FontSize = 10
                    .FontBold = True
                    If msPrintNoSeqNo = "Y" Then
                        .CtlText = vSpace & gCustName & ":" & vPID & vbCrLf
                    ElseIf gvHideTimeMark = "Y" Then
                        ' This prints the table name, "-C" and the last two characters of the
                        ' order ID, so "A12-0930" prints "A12-C30".
                        .CtlText = vSpace & gCustName & ":" & vPID & "-C" & Mid(mvOrderPID, Len(mvOrderPID) - 1, 2) & vbCrLf
                    Else
                        .CtlText = vSpace & gCustName & ":" & mvOrderPID & vbCrLf
                    End If
                Else
                    .FontSize = 14
                    .FontBold = True
                    If msPrintNoSeqNo = "Y" Then
                        .CtlText = vSpace & _T("桌名", "") & ":" & vPID & vbCrLf
                    ElseIf gvHideTimeMark = "Y" Then
                        .CtlText = vSpace & _T("桌次", "") & ":" & vPID & "-C" & Mid(mvOrderPID, Len(mvOrderPID) - 1, 2) & vbCrLf
                    Else
                        .CtlText = vSpace & _T("桌次", "") & ":" & mvOrderPID & vbCrLf
                    End If
                End If
            End If

            .CurrentY = .CurrentY + 200
            ' With the small logo, the next line is pushed further down to clear it, and the
            ' indent grows for the invoice heading.
            If vSpace <> "" Then
                .CurrentY = .CurrentY + 300
                vSpace = vSpace & "   "
            End If

            '印單號
            .FontSize = miPrintCheckFontSize - 1
            VStr5 = ""
            VStr4 = ""
            VAmtFmt = ""
            VAmtFmtx = ""
            If msPrintCheckInvHead = "Y" Then
                If goFC.GetParamValue("InvHead0", VStr5) = True Then
                    VStr5 = UCase(VStr5)
                End If
                If goFC.GetParamValue("InvHead1", VStr4) = True Then
                    VStr4 = UCase(VStr4)
                End If
                If goFC.GetParamValue("InvHead2", VAmtFmt) = True Then
                    VAmtFmt = UCase(VAmtFmt)
                End If
                If goFC.GetParamValue("InvHead3", VAmtFmtx) = True Then
                    VAmtFmtx = UCase(VAmtFmtx)
                End If
                Iq2 = vSpace & VStr5
                .CtlText = Iq2 & vbCrLf
                If VStr4 <> "" Then
                    Iq2 = VStr4
                    .CtlText = Iq2 & vbCrLf
                End If
                If VAmtFmt <> "" Then
                    Iq2 = VAmtFmt
                    .CtlText = Iq2 & vbCrLf
                End If
                If VAmtFmtx <> "" Then
                    Iq2 = VAmtFmtx
                    .CtlText = Iq2 & vbCrLf
                End If
            End If

            Iq3 = pvCheckNo
            ' With a "-" in position 7, the eighth character is replaced by "C", so "123456-7890"
            ' becomes "123456-C890". Otherwise the first eight characters, "-C" and the last two
            ' are used, so "123456789012" becomes "12345678-C12".
            If mvPrintCheckNoTime = "Y" Or gvHideTimeMark = "P" Then
                If Mid(pvCheckNo, 7, 1) = "-" Then
                    Iq3 = Mid(pvCheckNo, 1, 7) & "C" & Mid(pvCheckNo, 9)
                Else
                    Iq3 = Mid(pvCheckNo, 1, 8) & "-" & "C" & Mid(pvCheckNo, Len(pvCheckNo) - 1, 2)
                End If
            End If
            ' This overrides any form built above. The number becomes BillTime as hhmm, or the
            ' current time as 24-hour HHmm for an unsettled check, followed by the last character
            ' of the check number.
            If mvPrintCheckNoCheckNo = "Y" Then
                If vTime = "" Then
                    Iq3 = Format(Now, "HHmm") & Mid(pvCheckNo, Len(pvCheckNo), 1)
                Else
                    Iq3 = Format(vTime, "hhmm") & Mid(pvCheckNo, Len(pvCheckNo), 1)
                End If
            End If
            .FontSize = 10


            If vTime = "" Then
                If msPrintCheckNoNo <> "Y" Then
                    .CtlText = _T("單號", "") & ":" & Iq3 & vbCrLf
                End If
                If mvPrintCheckNoTime <> "Y" Then
                    .CtlText = _T("印單時間", "") & ":" & Format(Now, "HH:mm") & "   "
                End If
                .CtlText = _T("人員", "") & ":" & FixLenLeft(mvUserID, 6) & vbCrLf
            Else
                If msPrintCheckNoNo <> "Y" Then
                    .CtlText = _T("單號", "") & ":" & Iq3 & " " & mvPayTypeDscp & "" & C2 & vbCrLf
                End If
                If mvPrintCheckNoTime <> "Y" Then
                    .CtlText = _T("印單", "") & ":" & Format(Now, "HH:mm") & "   "
                End If
                .CtlText = _T("收款", "") & ":" & FixLenLeft(mvUserID, 6) & vbCrLf
            End If

            If msPrintCheckHRemark = "Y" Then
                vSQL = "SELECT *"
                vSQL = vSQL & " FROM ORDERH h "
                vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)
                vSQL = vSQL & " order by OrderPID"
                rsH = goFC.Execute(vSQL)

                If rsH.EOF = False Then
                    C1B = rsH.Item("Remark") & ""
                    .CtlText = C1B & vbCrLf
                End If
            End If

            '信用卡號
            If vCustNo <> "" Then
                ' A customer number of 13 or more characters on a non-cash check is printed as a
                ' card number showing only its last four characters, e.g. "[XXXX-XXXX-XXXX-1234]".
                If Len(vCustNo) >= 13 And sPayTypeID <> "" Then
                    .CtlText = "[XXXX-XXXX-XXXX-" & Mid(vCustNo, Len(vCustNo) - 3, 4) & "]" & vbCrLf
                Else
                    .CtlText = "[" & vCustNo & "]" & vbCrLf
                End If
            End If

            .FontBold = False
            IPID = 0
            C1 = ""
            H1 = ""
            '客數及VIP
            If mvVIPNo = "" Then
                If Val(mvCustTotal) > 0 Then
                    vStr = _T("客數", "") & ":" & mvCustTotal
                    .Paragraph = vStr
                End If
            Else
                vSQL = "Select CustNo, CustName, TBonusAmt, Tel1, BillAddr1, BillAddr2, TPoint "
                vSQL = vSQL & " From Cust"
                vSQL = vSQL & " Where CustNo = " & QuotStr(mvVIPNo)
                rsC = goFC.Execute(vSQL)
                If rsC.EOF = False Then
                    C1 = rsC.Item("CustName") & ""
                    IPID = Val(rsC.Item("TBonusAmt") & "")
                    H1 = rsC.Item("Tel1") & "." & rsC.Item("BillAddr1") & rsC.Item("BillAddr2")
                End If
                If msPrintCheckVipName = "Y" Then
                    vStr = _T("客數", "") & ":" & mvCustTotal & " (VIP: " & mvVIPNo & " " & C1 & ")"
                Else
                    vStr = _T("客數", "") & ":" & mvCustTotal & " (VIP:" & mvVIPNo & ")"
                End If
                .Paragraph = vStr
                ' The points line needs the Cust row. With no matching customer, only the guest
                ' count and VIP number print.
                If Val(gdVIPPointRate) > 0 Or mvInvPrintPoint = "Y" Then
                    If rsC.EOF = False Then
                        vStr = _T("累積點數", "") & ": " & rsC.Item("TPoint") & ""
                        .Paragraph = vStr
                    End If
                End If
            End If

            If vTime <> "" And msPrintCheckInvNo = "Y" Then
                vStr = _T("發票號碼", "") & ": " & vInvNo
                If J6a <> "" Then
                    vStr = vStr & " C/N:" & J6a
                End If
                vsp.Paragraph = vStr
            End If


            '印品名
            Y = "<1580#^490#>690"
            ' Both layouts total 2760 (1580+490+690 and 1520+490+750). Only the split between the
            ' name and amount columns differs.
            If gvCustApp = "DORRALIO" Then
                Y = "<1520#^490#>750"
            End If
            .DrawLine(mvXLT, .CurrentY, 2800, .CurrentY)
            .TableBorder = TableBorderSettings.tbNone
            vStr = "      " & _T("品名", "") & "#" & _T("數量", "") & "#" & _T("金額", "") & ";"
            .AddTable(Y, "", vStr)
            .FontBold = False
            .DrawLine(mvXLT, .CurrentY, 2800, .CurrentY)
            .CurrentY = .CurrentY + 20
        End With

        Dim C3 As Decimal, C2A As Decimal
        C3 = 0
        IQD = 0
        vsp.FontSize = 10
        vsp.TableBorder = TableBorderSettings.tbNone
        ' This must match the heading layout so the item columns line up under the headings.
        Y = "<1580#^490#>690"
        If gvCustApp = "DORRALIO" Then
            Y = "<1520#^490#>750"
        End If

        sPayTypeIDy = 0
        IS2 = 0
        C2A = 0
        IQD2 = 0
        Do While rsI.EOF = False
            J3 = rsI.Item("ItemName") & ""
            J7 = rsI.Item("ItemType") & ""
            B3 = rsI.Item("PriceCap") & ""
            K3 = Val(rsI.Item("Price") & "" & "")
            tTNO = Val(rsI.Item("TypeNo") & "")
            Qty3 = Val(rsI.Item("Qty") & "")
            iK1 = Val(rsI.Item("Amt") & "")
            J9 = rsI.Item("OrderPID") & ""
            C1A = rsI.Item("ServType") & ""
            J2 = rsI.Item("RefKPType") & ""
            Iq3 = rsI.Item("ItemName") & ""

            If msPrintCheckSort = "NR" Then
                ' DelMark is read only in this mode, because the grouped query for "Y" does not
                ' select it. Its value is subtracted from the quantity: Qty 3, DelMark 1 and Price
                ' 120 give Qty 2 and amount 240. A line reduced to zero drops out at the
                ' zero-quantity check.
                vDept = rsI.Item("DelMark") & ""
                If ValFS(vDept) > 0 Then
                    Qty3 = Qty3 - ValFS(vDept)
                    iK1 = Qty3 * K3
                End If
            End If


            ' For names ending in ")", the regular and small size captions are dropped, leaving
            ' only the name.
            If J3.EndsWith(")") Then
                Select Case B3
                    Case _T("例", ""), _T("小", "")
                        B3 = ""
                End Select
            End If
            C1B = J3

            ' The service type is appended unless the table name begins with one of the three
            ' takeaway or delivery prefixes, or the option turns it off.
            If C1A <> "" Then
                If mvChkNoServType <> "Y" Then
                    Select Case Mid(vPID, 1, 2)
                        Case _T("外賣", ""), _T("外帶", ""), _T("外送", "")
                        Case Else
                            C1B = C1B & "[" & C1A & "]"
                    End Select
                End If
            End If

            ' A TypeNo of 100 or more, or item type "ND", gets a trailing "*".
            If ValFS(tTNO) >= 100 Or J7 = "ND" Then
                C1B = C1B & "*"
            End If

            '併單桌
            If J9 <> mvOrderPID Then
                vStr = " ." & _T("併單桌", "") & ":" & J9 & ".##;"
                vsp.AddTable(Y, "", vStr)
                mvOrderPID = J9
            End If


            ' This check comes after the merged-table heading and the "NR" adjustment, so lines
            ' with nothing left to charge drop out here.
            If Qty3 = 0 Then GoTo NextRec
            Select Case J7
                Case "S1", "SN"
                    Select Case msPrintCheckSkip
                        Case "Y"
                            ' A zero-price line of this type takes its price from the numeric
                            ' Remark of the matching menu item, but only when that value is
                            ' positive.
                            If K3 = 0 Then
                                B1 = 0
                                vSQL = "Select Remark From MenuItem"
                                vSQL = vSQL & " Where ItemName = " & QuotStr(J3)
                                vSQL = vSQL & "   And TypeNo = " & ValFS(tTNO)
                                rsH = goFC.Execute(vSQL)
                                If rsH.EOF = False Then
                                    B1 = Val(rsH.Item("Remark") & "")
                                    If B1 > 0 Then
                                        K3 = B1
                                        iK1 = K3 * Qty3
                                    End If
                                End If
                            End If
                        Case "S"
                            ' Skip mode "S" takes the price from the name: "Soup*85" with Qty 2
                            ' prints "Soup" at price 85 with amount 170. A "*" in first place is
                            ' ignored because J1 must exceed 1.
                            J1 = InStr(1, J3, "*")
                            If J1 > 1 Then
                                C1B = Mid(J3, 1, J1 - 1)
                                K3 = Val(Mid(J3, J1 + 1))
                                iK1 = K3 * Qty3
                            End If
                        Case "F"
                            If iK1 = 0 Then GoTo NextRec
                    End Select
                Case "S2", "S3", "SX"
                    Select Case msPrintCheckSkip
                        Case "Y"
                            If iK1 = 0 Then GoTo NextRec
                            If K3 > 0 And Mid(J3, 1, 1) = "^" Then GoTo NextRec
                            C1B = " -" & C1B
                        Case "S"
                            J1 = InStr(1, J3, "*")
                            If J1 > 1 Then
                                C1B = Mid(J3, 1, J1 - 1)
                                K3 = Val(Mid(J3, J1 + 1))
                                iK1 = K3 * Qty3
                            Else
                                GoTo NextRec
                            End If
                        Case "F"
                            If iK1 = 0 Then GoTo NextRec
                        Case Else
                            C1B = " -" & C1B
                    End Select
                    ' The item count printed under the list counts only non-negative-price lines
                    ' of these types, of "NT" and of the default case. S1, SN and the A1/T1/AN/TN
                    ' group never add to it.
                    If K3 >= 0 Then
                        sPayTypeIDy = sPayTypeIDy + Qty3
                    End If
                Case "A1", "T1", "AN", "TN"
                    Select Case msPrintCheckSkip
                        Case "S"
                            J1 = InStr(1, J3, "*")
                            If J1 > 1 Then
                                C1B = Mid(J3, 1, J1 - 1)
                                K3 = Val(Mid(J3, J1 + 1))
                                iK1 = K3 * Qty3
                            Else
                                If iK1 = 0 Then GoTo NextRec
                                If Mid(J3, 1, 1) = "^" Then GoTo NextRec
                            End If
                        Case "Y"
                            If iK1 = 0 Then GoTo NextRec
                            If K3 > 0 And Mid(J3, 1, 1) = "^" Then GoTo NextRec
                        Case "F"
                            If iK1 = 0 Then GoTo NextRec
                    End Select
                    C1B = " (" & C1B & ") "
                Case "NT"
                    ' NT amounts are totalled for the tax-free figure. That figure is printed
                    ' together with CheckAmt minus it as the taxable part.
                    IQD2 = IQD2 + iK1
                    If K3 >= 0 Then
                        sPayTypeIDy = sPayTypeIDy + Qty3
                    End If
                Case Else
                    Select Case msPrintCheckSkip
                        Case "F"
                            If iK1 = 0 Then GoTo NextRec
                    End Select
                    If K3 >= 0 Then
                        sPayTypeIDy = sPayTypeIDy + Qty3
                    End If
            End Select

            ID3 = ""
            If K3 < 0 Then
                ' Deposit deductions are summed into IS2 and never printed as item lines. They
                ' appear once, as a total, below the list.
                If J3 = _T("訂金抵扣", "") Then
                    IS2 = IS2 + Val(iK1)
                    GoTo NextRec
                End If

                ' With this option, qualifying deductions are summed into C3 and not listed.
                ' Expense lines are never summed into C3 and always print.
                If mvChkNoDeductDetail = "Y" Then
                    If J3 <> _T("支出", "") Then
                        Select Case J7
                            Case "IA", "NS", "SN", "SX"
                                C3 = C3 + Val(iK1)
                                GoTo NextRec
                            Case Else
                                If J2 = "" Then
                                    C3 = C3 + Val(iK1)
                                    GoTo NextRec
                                End If
                        End Select
                    End If
                End If
                If msPrintCheckSort = "Y" Then
                    If J3 <> _T("支出", "") Then
                        Select Case J7
                            Case "IA", "NS", "SN", "SX"
                                C3 = C3 + Val(iK1)
                            Case Else
                                If J2 = "" Then
                                    C3 = C3 + Val(iK1)
                                End If
                        End Select
                    End If
                    ' The remarks of all matching rows are concatenated without a separator and
                    ' cut to 20 characters.
                    vSQL = "Select Remark, Amt "
                    vSQL = vSQL & " From ORDERI"
                    vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo)
                    vSQL = vSQL & "   AND OrderPID = " & QuotStr(J9)
                    vSQL = vSQL & "   AND ItemName = " & QuotStr(J3)
                    vSQL = vSQL & "   AND Price = " & Val(K3)
                    vSQL = vSQL & " order by OrderTime"
                    rsH = goFC.Execute(vSQL)
                    Do While rsH.EOF = False
                        ID3 = ID3 & rsH.Item("Remark")
                        rsH.MoveNext()
                    Loop
                    If Len(ID3) > 20 Then ID3 = Mid(ID3, 1, 20)
                Else
                    If J3 <> _T("支出", "") Then
                        Select Case J7
                            Case "IA", "NS", "SN", "SX"
                                C3 = C3 + iK1
                            Case Else
                                If J2 = "" Then
                                    C3 = C3 + iK1
                                End If
                        End Select
                    End If
                    ID3 = rsI.Item("Remark") & ""
                End If
            Else
                ' NI amounts are totalled as IQD, which is shown on its own line and taken out of
                ' the consumption figure.
                If J2 = "NI" Then
                    IQD = IQD + iK1
                End If

                If msPrintCheckItemRemark = "Y" Then
                    If msPrintCheckSort = "Y" Then
                        ID3 = ""
                        vSQL = "Select Qty, DelMark , Remark "
                        vSQL = vSQL & " From ORDERI"
                        vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo)
                        vSQL = vSQL & "   AND OrderPID = " & QuotStr(J9)
                        vSQL = vSQL & "   AND ItemName = " & QuotStr(J3)
                        vSQL = vSQL & "   AND TypeNo = " & ValFS(tTNO)
                        vSQL = vSQL & "   AND Price = " & ValFS(K3)
                        vSQL = vSQL & "   AND Qty > 0 "
                        rsH = goFC.Execute(vSQL)
                        Do While rsH.EOF = False
                            BStock = ValFS(rsH.Item("Qty") & "")
                            AllowStock = Val(rsH.Item("DelMark") & "")
                            ' Rows whose quantity equals DelMark add no remark. The remaining rows
                            ' are joined with "/".
                            If BStock = AllowStock Then
                            Else
                                If ID3 = "" Then
                                    ID3 = rsH.Item("Remark") & ""
                                Else
                                    ID3 = ID3 & "/" & rsH.Item("Remark")
                                End If
                            End If

                            rsH.MoveNext()
                        Loop
                    Else
                        ID3 = rsI.Item("Remark") & ""
                    End If
                End If
            End If


            vStr = ""
            If B3 = "" Then
                vStr = vStr & C1B & "#"
            Else
                ' For the market-price caption, the unit price goes in parentheses in place of the
                ' caption.
                If B3 = _T("時價", "") Then
                    vStr = vStr & C1B & "(" & K3 & ")#"
                Else
                    vStr = vStr & C1B & "-" & B3 & "#"
                End If
            End If

            vStr = vStr & Qty3 & "#"
            vStr = vStr & iK1 & ";"
            vsp.AddTable(Y, "", vStr)
            If ID3 <> "" Then
                vsp.AddTable("3000", "", "  [" & ID3 & "]")
            End If

' Every skip in the loop jumps here so MoveNext still runs; jumping past it would read the same
' row forever.
NextRec:
            rsI.MoveNext()
        Loop

        vsp.DrawLine(mvXLT, vsp.CurrentY, 2800, vsp.CurrentY)

        If GetSetting("AP7", "WS", "chkCountItem", "") = "Y" Then
            vStr = "<" & _T("合計", "") & ":" & sPayTypeIDy & _T("份", "") & ">"
            vsp.Paragraph = vStr
        End If

        pICheckNo = ""
        If GetSetting("AP7", "KP", "CheckFreeRemark", "") = "Y" Then
            pICheckNo = "Y"
        End If

        ' Free items get their own list only in grouped mode when the skip mode is not "F".
        If msPrintCheckSort = "Y" And msPrintCheckSkip <> "F" Then
            If pICheckNo = "Y" Then
                vSQL = "SELECT i.OrderPID "
                vSQL = vSQL & "   , i.ItemName"
                vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price, i.Remark "
                vSQL = vSQL & "   , Sum(Qty) as Qty, Sum(Amt) as Amt "
                vSQL = vSQL & " FROM ORDERI i "
                vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo)
                vSQL = vSQL & "   AND (i.Price <> 0 AND i.Amt = 0 ) "
                vSQL = vSQL & " GROUP BY i.OrderPID"
                vSQL = vSQL & "   , i.ItemName"
                vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price, i.Remark "
                vSQL = vSQL & " ORDER BY i.OrderPID, i.ItemName, PriceType, PriceCap, i.ServType, i.Remark"
            Else
                vSQL = "SELECT i.OrderPID "
                vSQL = vSQL & "   , i.ItemName"
                vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price"
                vSQL = vSQL & "   , Sum(Qty) as Qty, Sum(Amt) as Amt "
                vSQL = vSQL & " FROM ORDERI i "
                vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo)
                vSQL = vSQL & "   AND (i.Price <> 0 AND i.Amt = 0 ) "
                vSQL = vSQL & " GROUP BY i.OrderPID"
                vSQL = vSQL & "   , i.ItemName"
                vSQL = vSQL & "   , PriceType, PriceCap, i.ServType, i.Price "
                vSQL = vSQL & " ORDER BY i.OrderPID, i.ItemName, PriceType, PriceCap, i.ServType"
            End If

            rsI = goFC.Execute(vSQL)
            Do While rsI.EOF = False
                J3 = rsI.Item("ItemName") & ""
                B3 = rsI.Item("PriceCap") & ""
                Qty3 = Val(rsI.Item("Qty") & "")
                K3 = Val(rsI.Item("Price") & "")
                ' The value shown for a free item is quantity times list price. It appears only
                ' when positive and not suppressed by mvPrintCheckNoFreeAmt.
                B1 = Qty3 * K3
                If pICheckNo = "Y" Then
                    C1A = rsI.Item("Remark") & ""
                Else
                    C1A = ""
                End If
                ' With CheckFreeRemark on, the grouped Remark replaces the default free label in
                ' the amount column.
                If C1A = "" Then
                    vCardType = _T("招待", "")
                Else
                    vCardType = C1A
                End If
                If Qty3 = 0 Then GoTo NextFreeRec
                If mvPrintCheckNoFreeAmt = "Y" Then B1 = 0
                vStr = ""
                If B3 = "" Then
                    vStr = vStr & J3
                Else
                    vStr = vStr & J3 & "-" & B3
                End If
                If B1 > 0 Then
                    vStr = vStr & "(" & B1 & ")#"
                Else
                    vStr = vStr & "#"
                End If
                vStr = vStr & Qty3 & "#"
                vStr = vStr & vCardType & ";"
                vsp.AddTable(Y, "", vStr)
NextFreeRec:
                rsI.MoveNext()
            Loop
        End If

        vsp.CurrentY = vsp.CurrentY + 100
        vsp.FontSize = 12
        vsp.FontBold = True
        vsp.TableBorder = TableBorderSettings.tbNone
        vsp.TextAlign = TextAlignSettings.taCenterBottom
        Y = ">1450#>1350;"

        If IQD <> 0 Then
            vStr = _T("預代收", "") & ":#" & Format(IQD, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(Y, "", vStr, "", "", True)
            mNonTaxAmt = mNonTaxAmt - IQD
        End If


        If C3 + IS2 <> 0 Then
            ' C3 and IS2 are sums of negative-price lines, so subtracting them adds the deductions
            ' back. OrderAmt 900 with C3 of -100 prints 1000, and the deduction line below then
            ' shows -100.
            vStr = _T("消費額", "") & ":#" & Format(mNonTaxAmt - C3 - IS2, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(Y, "", vStr, "", "", True)
        Else
            vStr = _T("消費額", "") & ":#" & Format(mNonTaxAmt, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(Y, "", vStr, "", "", True)
        End If

        If Val([iS]) > 0 Then
            vStr = mvPrintCheckServiceCap & ":" & "#" & Format([iS], gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(Y, "", vStr, "", "", True)
        End If

        ' The setting forces the plain discount label. Otherwise a remark longer than three
        ' characters replaces the label, and a shorter one goes in parentheses after it.
        If Val(DiscAmt) > 0 Then
            If GetSetting("AP7", "KP", "chkNoDiscountNote", "") = "Y" Then
                vStr = _T("折扣", "") & ":#-" & Format(DiscAmt, gAmtFmt) & _T("元", "") & ";"
            ElseIf Len(tB2) > 3 Then
                vStr = "(" & tB2 & ")#-" & Format(DiscAmt, gAmtFmt) & _T("元", "") & ";"
            ElseIf tB2 = "" Then
                vStr = _T("折扣", "") & ":#-" & Format(DiscAmt, gAmtFmt) & _T("元", "") & ";"
            Else
                vStr = _T("折扣", "") & ":(" & tB2 & ")#-" & Format(DiscAmt, gAmtFmt) & _T("元", "") & ";"
            End If
            vsp.AddTable(Y, "", vStr, "", "", True)
        End If

        If GetSetting("AP7", "KP", "chkPrintSalesTotal", "") = "Y" Then
            ' Adding IQD undoes its earlier subtraction from mNonTaxAmt. OrderAmt 900, IQD 100,
            ' discount 50, C3 -100, IS2 0 and service 90 give 800 + 100 - 50 + 100 + 90 = 1040.
            vStr = "  " & _T("合計", "") & ":#" & Format(mNonTaxAmt + IQD - DiscAmt - C3 - IS2 + [iS], gAmtFmt) & _T("元", "") & ";"
            vsp.TableBorder = TableBorderSettings.tbTop
            vsp.AddTable(Y, "", vStr, "", "", True)
            vsp.TableBorder = TableBorderSettings.tbNone
        End If

        If C3 <> 0 Then
            ' C3 is already negative, so no minus sign is added here. The discount line differs:
            ' it prints only positive values behind a "-".
            vStr = _T("抵扣額", "") & ":#" & Format(C3, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(Y, "", vStr, "", "", True)
        End If


        If IS2 <> 0 Then
            vStr = _T("訂金抵扣", "") & ":#" & Format(IS2, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(Y, "", vStr, "", "", True)
        End If

        If Val(iT) > 0 Then
            vStr = mvTaxCap & "#" & Format(iT, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(Y, "", vStr, "", "", True)
        End If


        If Val(ISUDRemark) <> 0 Then
            vStr = gvDeductAmtCap & "#-" & Format(ISUDRemark, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(Y, "", vStr, "", "", True)
        End If

        vsp.TableBorder = TableBorderSettings.tbTop
        ' The amount due comes from the stored CheckAmt, not from the figures printed above.
        vStr = _T("結帳額", "") & ":#" & Format(mCheckAmt, gAmtFmt) & _T("元", "") & ";"
        vsp.AddTable(Y, "", vStr, "", "", True)
        vsp.TableBorder = TableBorderSettings.tbNone
        If mvPrintCheckNTAmt = "Y" Then
            vStr = _T("免稅金額", "") & ": " & IQD2 & ", " & _T("應稅", "") & ": " & mCheckAmt - IQD2
            vsp.FontSize = 11
            vsp.CurrentX = mvXLT + 50
            vsp.CurrentY = vsp.CurrentY + 50
            vsp.Paragraph = vStr
        End If

        Dim vPayTypeDscpx As String
        Dim vPayTypeDscp2x As String, vPayTypeDscp3x As String, vPayTypeDscp4x As String
        vPayTypeDscpx = ""
        vPayTypeDscp2x = ""
        vPayTypeDscp3x = ""
        vPayTypeDscp4x = ""
        ' Pay type "X" always prints the split, while another pay type prints it only when cash
        ' was taken. Amounts use "#,##0" rather than gAmtFmt. Cash appears whenever nonzero, other
        ' tenders only when positive.
        If sPayTypeID = "X" Then
            getMainPayType(vPayTypeDscpx, vPayTypeDscp2x, vPayTypeDscp3x, vPayTypeDscp4x)
            vStr = "("
            If mCashAmt <> 0 Then
                vStr = vStr & _T("現金", "") & ":" & Format(mCashAmt, "#,##0") & " "
            End If
            If vPayTypeID1 > 0 Then
                vStr = vStr & vPayTypeDscpx & ":" & Format(vPayTypeID1, "#,##0") & " "
            End If
            If vPayTypeID2 > 0 Then
                vStr = vStr & vPayTypeDscp2x & ":" & Format(vPayTypeID2, "#,##0") & " "
            End If
            If vPayTypeID3 > 0 Then
                vStr = vStr & vPayTypeDscp3x & ":" & Format(vPayTypeID3, "#,##0") & " "
            End If
            If vPayTypeID4 > 0 Then
                vStr = vStr & vPayTypeDscp4x & ":" & Format(vPayTypeID4, "#,##0")
            End If
            vStr = vStr & ")"
            vsp.FontSize = 11
            vsp.CurrentX = mvXLT + 50
            vsp.CurrentY = vsp.CurrentY + 50
            vsp.Paragraph = vStr
        ElseIf sPayTypeID <> "" And mCashAmt <> 0 Then
            getMainPayType(vPayTypeDscpx, vPayTypeDscp2x, vPayTypeDscp3x, vPayTypeDscp4x)
            vStr = "("
            If mCashAmt <> 0 Then
                vStr = vStr & _T("現金", "") & ":" & Format(mCashAmt, "#,##0") & " "
            End If
            If vPayTypeID1 > 0 Then
                vStr = vStr & vPayTypeDscpx & ":" & Format(vPayTypeID1, "#,##0") & " "
            End If
            If vPayTypeID2 > 0 Then
                vStr = vStr & vPayTypeDscp2x & ":" & Format(vPayTypeID2, "#,##0") & " "
            End If
            If vPayTypeID3 > 0 Then
                vStr = vStr & vPayTypeDscp3x & ":" & Format(vPayTypeID3, "#,##0") & " "
            End If
            If vPayTypeID4 > 0 Then
                vStr = vStr & vPayTypeDscp4x & ":" & Format(vPayTypeID4, "#,##0")
            End If
            vStr = vStr & ")"
            vsp.FontSize = 11
            vsp.CurrentX = mvXLT + 50
            vsp.CurrentY = vsp.CurrentY + 50
            vsp.Paragraph = vStr
        End If

        ' The change message prints only for settled checks, and only when this setting is on.
        If msPrintCheckChange = "Y" And vTime <> "" Then
            If pvChangeMsg = "" Then
                vMemo = ""
            Else
                vMemo = pvChangeMsg
            End If
            If vMemo <> "" Then
                vsp.Paragraph = vMemo
            End If
        End If

        vsp.FontBold = True
        vsp.TextAlign = TextAlignSettings.taCenterBottom
        vsp.FontSize = 10
        vsp.CurrentY = vsp.CurrentY + 250
        vsp.FontSize = 10
        If mvSlipRemark1 <> "" Then
            vsp.CurrentY = vsp.CurrentY + 100
            vsp.Paragraph = " " & mvSlipRemark1
        End If
        If mvSlipRemark2 <> "" Then
            vsp.Paragraph = " " & mvSlipRemark2
        End If
        If mvSlipRemark3 <> "" Then
            vsp.Paragraph = " " & mvSlipRemark3
        End If
        If mvSlipRemark4 <> "" Then
            vsp.Paragraph = " " & mvSlipRemark4
        End If

        vsp.CurrentY = vsp.CurrentY + 100
        vsp.FontSize = 10

        ' Y is reused here. It stays empty unless the earliest FileDate of the check's orders is
        ' found, so the slip remark below prints either way.
        Y = ""
        If mvPrintCheckEnterTime = "Y" Then
            vSQL = "SELECT *"
            vSQL = vSQL & " FROM ORDERH h "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & " order by FileDate "
            rsH = goFC.Execute(vSQL)
            If rsH.EOF = False Then
                Y = "<" & _T("入座時間", "") & ":" & FormatFS(rsH.Item("FileDate"), "HH:mm") & ">"
            End If
        End If

        vsp.CurrentX = mvXLT + 50
        vsp.FontBold = False
        vsp.FontSize = 10
        vsp.Paragraph = Y & " " & mvSlipRemark

        If gsBatchKey <> "" Then
            sPayTypeIDA = 1
        End If
        If mvVIPNo <> "" Then
            VStr4 = goFC.Param("PrintCheckCustAddr", "")
            If VStr4 = "Y" Then
                vCardType = ""
                vStr = ""
                VAmtFmt = ""
                VStr3 = ""
                custAddr = ""
                custAddr1 = ""
                vSQL = "Select CUSTNO, CUSTNAME, Tel1 , BillAddr1 , BillAddr2, Remark, Remark1 From Cust "
                vSQL = vSQL & " Where CustNo = " & QuotStr(mvVIPNo)

                rsC = goFC.Execute(vSQL)
                If rsC.EOF = False Then
                    VStr3 = rsC.Item("CustName") & ""
                    vCardType = rsC.Item("Tel1") & ""
                    vStr = rsC.Item("BillAddr1") & ""
                    VAmtFmt = rsC.Item("BillAddr2") & ""
                    custAddr1 = rsC.Item("Remark1") & ""
                    custAddr = rsC.Item("Remark") & ""
                End If
                vsp.Paragraph = "."
                vsp.Paragraph = _T("客戶", "") & ":" & VStr3
                vsp.Paragraph = _T("電話", "") & ":" & vCardType
                vsp.Paragraph = _T("地址", "") & ":" & vStr & "" & VAmtFmt
                vsp.Paragraph = _T("備註", "") & ":" & custAddr & "" & custAddr1
            End If
        End If

        If gvCustCheckType = "R" And mvVIPNo <> "" Then
            vSQL = "Select * "
            vSQL = vSQL & " From Cust"
            vSQL = vSQL & " Where CustNo = " & QuotStr(mvVIPNo)
            rsC = goFC.Execute(vSQL)
            If rsC.EOF = False Then
                vsp.CurrentY = vsp.CurrentY + 100
                vsp.FontBold = False
                vsp.FontSize = 11
                vsp.Paragraph = " " & _T("會員名稱", "") & ": " & rsC.Item("CustName") & ""
                vsp.Paragraph = " " & _T("累積消費", "") & ": " & rsC.Item("TPoint") & ""
                vsp.Paragraph = " " & "(" & _T("未含本次結帳金額", "") & ")"
                vsp.Paragraph = " " & _T("有效期限", "") & ": " & rsC.Item("GoodThru") & ""
            End If
        End If

        vsp.EndDoc()
        vsp.TableBorder = TableBorderSettings.tbBox
        If vsp.Preview = True Then
            vMsg = _T("結帳單印表完成", "") & ".."
            lblMsg.Text = vMsg
            DoEvents()
            ' In preview the form is shown modally, so the function returns only after the form is
            ' closed.
            Me.ShowDialog()
        End If

        DoEvents()
        PrintCheck58S1 = True

ExitHere:
        On Error Resume Next
        EscP_Close(mhTemp)
        Exit Function
ErrHand:
        ErrorProc("frmTM88_PrintCheck58S1")
        GoTo ExitHere
        Resume Next
    End Function

End Class
