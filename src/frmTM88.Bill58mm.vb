' Builds and prints one customer check slip for a single check number as a VSPrinter document,
' with every rule drawn 2800 twips wide. PrintCheck58S1 reads the OCHECK header first and may send
' a barcode through a separate ESC/P handle. It then gathers invoice numbers, ORDERI item rows and
' Cust data through goFC.Execute and writes a header, item table, complimentary table, totals
' table, payment breakdown and footer lines in that order. Many form-level mv, ms and g options
' choose which parts print, and the method writes form fields such as mvCheckNo, mvOrderPID and
' mvPayTypeDscp as it runs. The totals depend on sums gathered while the item rows are walked, so
' the list must be processed first.
Imports VSPrinter8Lib

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Returns True only after EndDoc, and in preview only after the form's dialog closes; every
    ''' earlier exit, the error path included, keeps the False set at the start. pvCheckNo selects
    ''' the OCHECK, INVOICE, ORDERI and ORDERH rows. pvCPrinter becomes vsp.Device and the ESC/P
    ''' target. pvChangeMsg prints only on a settled check with msPrintCheckChange on. pvRePrintFlag
    ''' goes on the check-number line.
    ''' </summary>
    Public Function PrintCheck58S1(pvCPrinter As String, pvCheckNo As String, pvPreview As Boolean, Optional pvChangeMsg As String = "", Optional pvRePrintFlag As String = "") As Boolean
        On Error GoTo ErrHand
        PrintCheck58S1 = False

        Dim rsH As FitsRS, rsI As FitsRS, rsC As FitsRS
        Dim vPID As String, vBonusBal As String
        Dim iStarPos As String, vItemAmt As Decimal, B1 As Decimal, vCustTelAddr As String, vItemType As String, vCustName As String, vRefKPType As String
        Dim vItemName As String, vPrice As Decimal, vPriceCap As String, vQty As Decimal, vOrderPID As String, vRemark As String, vCardTypes As String
        Dim vLenPID As String, vStr As String, vInvHead1 As String, vInvNo As String, vBNo As String, vSpace As String, vTopY As String
        Dim vTax As Integer, vCardTails As String, DiscAmt As Integer, vCustRemark As String, vCustRemark1 As String, vInvHead0 As String
        Dim sPayTypeIDA As Integer, vTotQty As Integer, sPayDscp As String
        Dim vShowCheckNo As String
        Dim vDepositDeduct As Double, vColFmt As String, VStr2 As String
        Dim sPayTypeID As String, mCheckAmt As Decimal, mCashAmt As Decimal, vCardType As String
        Dim vDelMark As String, vInvHead3 As String, vDeductAmt As Decimal, vPreCollectAmt As Decimal
        Dim VStr3 As String, vInvHead2 As String
        Dim vItemText As String, vHeadLine As String
        Dim vTypeNo As String
        Dim vPayAmt1 As Decimal, vDate As String, vTime As String, vCustNo As String
        Dim mBarCode1 As String, mBarCode2 As String, mhPrinter As IntPtr
        Dim vPayAmt2 As Decimal, vPayAmt3 As Decimal, vPayAmt4 As Decimal
        Dim vCheckRemark As String
        Dim mOrderAmt As Decimal
        Dim vLineDelQty As Decimal, vLineQty As Decimal, C1A As String
        Dim Iq3 As String, vService As Integer
        Dim vMemo As String
        Dim vRePrintFlag As String
        Dim vTaxFreeAmt As Decimal

        ' vRePrintFlag is appended after the pay description on the check-number line, which carries it only
        ' for settled checks.
        If pvRePrintFlag = "" Then
            vRePrintFlag = ""
        Else
            vRePrintFlag = pvRePrintFlag
        End If

        vStr = vsp.Device
        ' A missing printer ends the call with a message before vsp.Device changes, so nothing is
        ' sent and the result stays False.
        If IsPrinterInstalled(pvCPrinter) = False Then
            vMsg = _T("沒有安裝印表機", "") & ":" & pvCPrinter
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If

        ' Preview is set on both branches, so a value left by an earlier call does not carry over.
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
        ' A check number with no OCHECK row returns False silently: no message is shown and no
        ' document is started.
        If rsH.EOF = True Then Exit Function

        ' Header values are read once here because rsH is reused for other queries later, so
        ' anything needed from OCHECK must be taken now. The Val(x & "") form turns an empty
        ' column into 0.
        vDate = rsH.Item("CheckDate") & ""
        mvCheckNo = rsH.Item("CheckNo") & ""
        mCheckAmt = Val(rsH.Item("CheckAmt") & "")
        vTime = rsH.Item("BillTime") & ""
        vCustNo = rsH.Item("CustNO") & ""
        vService = Val(rsH.Item("Service") & "")
        mOrderAmt = Val(rsH.Item("OrderAmt") & "")
        vTax = Val(rsH.Item("Tax") & "")
        DiscAmt = Val(rsH.Item("Discount") & "")
        vDeductAmt = Val(rsH.Item("DeductAmt") & "")
        mvCustTotal = Val(rsH.Item("CustTotal") & "")
        mvServID = rsH.Item("ServID") & ""
        mvUserID = rsH.Item("UserID") & ""
        vCheckRemark = rsH.Item("Remark") & ""
        mvVIPNo = rsH.Item("VIPNo") & ""
        '印條碼
        If mvPrintCheckBarCode <> "" Then
            mBarCode1 = LeftFS(mvPrintCheckBarCode, 3)
            mBarCode2 = Mid(mvPrintCheckBarCode, 5)
            If EscP_Open(pvCPrinter, mhPrinter) = False Then
                VStr2 = _T("出單機連線錯誤", "") & ":" & pvCPrinter
                frmMsg.ShowMsg(VStr2, "", False)
                Exit Function
            End If
            EscBarCode(mhPrinter, mBarCode1, mBarCode2, mCheckAmt, pvCheckNo)
            EscP_Close(mhPrinter)
        End If


        ' These payment amounts are used only by the payment breakdown near the end.
        mCashAmt = Val(rsH.Item("CashAmt") & "")
        vPayAmt1 = Val(rsH.Item("PayAmt1") & "")
        vPayAmt2 = Val(rsH.Item("PayAmt2") & "")
        vPayAmt3 = Val(rsH.Item("PayAmt3") & "")
        vPayAmt4 = Val(rsH.Item("PayAmt4") & "")
        sPayTypeID = rsH.Item("PayType") & ""

        ' mvPayTypeDscp is the bracketed payment text on a settled check's number line. No pay
        ' type gives the cash-received label, or the settle label when CheckAmt is 0 or below. A
        ' pay type that GetCodeDscp cannot resolve gives the compound label. A resolved one gives
        ' its description, with "+" and the cash label added when CashAmt is above 0.
        sPayDscp = ""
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
        vCardTails = ""
        vCardTypes = ""
        vBNo = ""
        ' Invoice numbers are gathered only for a settled check (BillTime present) with
        ' msPrintCheckInvNo on, from undeleted INVOICE rows in InvNo order. Numbers, card types
        ' and card tails are joined with "/" in step, so their positions match, and the last
        ' non-empty BNo wins. A Remark starting "C/N:" yields its last four characters, so
        ' "C/N:12345678" gives "5678". Any other remark gives an empty tail that still takes a
        ' slot.
        If vTime <> "" And msPrintCheckInvNo = "Y" Then
            vSQL = "Select * From INVOICE "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & "   AND DelMark = '' "
            vSQL = vSQL & " ORDER BY InvNo"
            rsI = goFC.Execute(vSQL)
            Do While rsI.EOF = False
                Iq3 = rsI.Item("Remark") & ""
                If rsI.Item("BNo") & "" <> "" Then
                    vBNo = rsI.Item("BNo") & ""
                End If
                If Mid(Iq3, 1, 4) = "C/N:" Then
                    Iq3 = Mid(Iq3, Len(Iq3) - 3, 4)
                Else
                    Iq3 = ""
                End If

                If vInvNo = "" Then
                    vInvNo = rsI.Item("InvNo") & ""
                    vCardTypes = rsI.Item("CardType") & ""
                    vCardTails = Iq3
                Else
                    vInvNo = vInvNo & "/" & rsI.Item("InvNo") & ""
                    vCardTypes = vCardTypes & "/" & rsI.Item("CardType") & ""
                    vCardTails = vCardTails & "/" & Iq3
                End If
                rsI.MoveNext()
            Loop
        End If
        ' Card types are added only when the resolved pay description equals the credit-card label
        ' and gvInputCardType is on; vCardTypes stays empty unless the invoice loop ran.
        If sPayDscp = _T("信用卡", "") Then
            If gvInputCardType = "Y" Then
                mvPayTypeDscp = mvPayTypeDscp & "" & vCardTypes
            End If
        End If


        ' Sort "Y" merges identical rows per table into one line with summed Qty and Amt, and
        ' leaves out rows with a non-zero Price but zero Amt, which are listed later in the
        ' complimentary section. "NR" keeps each row but drops those whose Qty is not above 0. Any
        ' other value lists every row in order-time and list order.
        If msPrintCheckSort = "Y" Then
            vSQL = "SELECT i.OrderPID "
            vSQL = vSQL & "   , i.TypeNo, i.ItemName, i.ItemType "
            vSQL = vSQL & "   , i.PriceType, i.PriceCap, i.ServType, i.RefKPType "
            vSQL = vSQL & "   , i.Price , Sum(i.Qty) as Qty, Sum(i.Amt) as Amt "
            vSQL = vSQL & " FROM ORDERI i "
            vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo)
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

        ' mvOrderPID starts as the first item's table id. The merged-table test in the loop
        ' compares against it, so the first row never prints a merged-table line. With no items,
        ' it comes from the first ORDERH row; if that is missing too, it keeps whatever the form
        ' field held before.
        rsI = goFC.Execute(vSQL)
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
        ' vPID is mvOrderPID up to its first "-", so "A12-0315" gives "A12". With no dash InStr
        ' returns 0, the length falls to -1, and the whole id is used.
        vLenPID = InStr(1, mvOrderPID, "-") - 1
        If vLenPID < 1 Then vLenPID = Len(mvOrderPID)
        vPID = Mid(mvOrderPID, 1, vLenPID)

        With vsp
            ' With "#;" as separators, AddTable strings below use "#" between columns and ";" to
            ' end a row.
            .TableSep = "#;"
            vSpace = ""
            vTopY = 0
            .MarginLeft = mvXLT
            ' Logo "Y" draws a 950-twip square and indents the header text after it with spaces.
            ' "L" draws a 2800 by 850 banner and instead moves the first text line down by 850.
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

            ' mvPrintCheckNoTblName hides the table id, leaving only the store name if that is
            ' enabled. Otherwise the id follows the store name in 10 pt, or a table label in 14
            ' pt, in one of three forms. msPrintNoSeqNo prints vPID alone. gvHideTimeMark "Y"
            ' prints vPID, "-C" and the id's last two characters, so "A12-0315" becomes "A12-C15".
            ' Otherwise the full id prints.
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

            ' With the square logo, text drops a further 300 twips and the indent grows by three
            ' spaces, which only the first invoice-head line below uses.
            .CurrentY = .CurrentY + 200
            If vSpace <> "" Then
                .CurrentY = .CurrentY + 300
                vSpace = vSpace & "   "
            End If

            '印單號
            .FontSize = miPrintCheckFontSize - 1
            vInvHead0 = ""
            vInvHead1 = ""
            vInvHead2 = ""
            vInvHead3 = ""
            ' InvHead0 is always printed when msPrintCheckInvHead is on, even when empty, and
            ' carries the logo indent. InvHead1 to 3 print only when non-empty. Each value read is
            ' upper-cased.
            If msPrintCheckInvHead = "Y" Then
                If goFC.GetParamValue("InvHead0", vInvHead0) = True Then
                    vInvHead0 = UCase(vInvHead0)
                End If
                If goFC.GetParamValue("InvHead1", vInvHead1) = True Then
                    vInvHead1 = UCase(vInvHead1)
                End If
                If goFC.GetParamValue("InvHead2", vInvHead2) = True Then
                    vInvHead2 = UCase(vInvHead2)
                End If
                If goFC.GetParamValue("InvHead3", vInvHead3) = True Then
                    vInvHead3 = UCase(vInvHead3)
                End If
                vHeadLine = vSpace & vInvHead0
                .CtlText = vHeadLine & vbCrLf
                If vInvHead1 <> "" Then
                    vHeadLine = vInvHead1
                    .CtlText = vHeadLine & vbCrLf
                End If
                If vInvHead2 <> "" Then
                    vHeadLine = vInvHead2
                    .CtlText = vHeadLine & vbCrLf
                End If
                If vInvHead3 <> "" Then
                    vHeadLine = vInvHead3
                    .CtlText = vHeadLine & vbCrLf
                End If
            End If

            ' Iq3 holds the displayed check number. With mvPrintCheckNoTime or gvHideTimeMark "P",
            ' a "-" in seventh place keeps the first seven characters and puts "C" before the text
            ' from the ninth, so "ABCDEF-12" becomes "ABCDEF-C2". Otherwise the first eight
            ' characters, "-C" and the last two are used, so "ABCDEFGH0012" becomes
            ' "ABCDEFGH-C12".
            Iq3 = pvCheckNo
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


            ' An unsettled check (no BillTime) prints number, print time and staff with one set of
            ' labels. A settled check uses shorter labels and adds mvPayTypeDscp and the reprint
            ' flag after the number. Time and staff share a line because the time text ends
            ' without vbCrLf.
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
                    .CtlText = _T("單號", "") & ":" & Iq3 & " " & mvPayTypeDscp & "" & vRePrintFlag & vbCrLf
                End If
                If mvPrintCheckNoTime <> "Y" Then
                    .CtlText = _T("印單", "") & ":" & Format(Now, "HH:mm") & "   "
                End If
                .CtlText = _T("收款", "") & ":" & FixLenLeft(mvUserID, 6) & vbCrLf
            End If

            ' The header remark comes from the first ORDERH row by OrderPID for this check; OCHECK
            ' values are already held in variables, so reusing rsH here loses nothing.
            If msPrintCheckHRemark = "Y" Then
                vSQL = "SELECT *"
                vSQL = vSQL & " FROM ORDERH h "
                vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)
                vSQL = vSQL & " order by OrderPID"
                rsH = goFC.Execute(vSQL)

                If rsH.EOF = False Then
                    vItemText = rsH.Item("Remark") & ""
                    .CtlText = vItemText & vbCrLf
                End If
            End If

            '信用卡號
            If vCustNo <> "" Then
                If Len(vCustNo) >= 13 And sPayTypeID <> "" Then
                    .CtlText = "[XXXX-XXXX-XXXX-" & Mid(vCustNo, Len(vCustNo) - 3, 4) & "]" & vbCrLf
                Else
                    .CtlText = "[" & vCustNo & "]" & vbCrLf
                End If
            End If

            .FontBold = False
            vBonusBal = 0
            vCustName = ""
            vCustTelAddr = ""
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
                    vCustName = rsC.Item("CustName") & ""
                    vBonusBal = Val(rsC.Item("TBonusAmt") & "")
                    vCustTelAddr = rsC.Item("Tel1") & "." & rsC.Item("BillAddr1") & rsC.Item("BillAddr2")
                End If
                If msPrintCheckVipName = "Y" Then
                    vStr = _T("客數", "") & ":" & mvCustTotal & " (VIP: " & mvVIPNo & " " & vCustName & ")"
                Else
                    vStr = _T("客數", "") & ":" & mvCustTotal & " (VIP:" & mvVIPNo & ")"
                End If
                .Paragraph = vStr
                ' The points line needs a positive gdVIPPointRate or mvInvPrintPoint "Y", and also
                ' a found Cust row.
                If Val(gdVIPPointRate) > 0 Or mvInvPrintPoint = "Y" Then
                    If rsC.EOF = False Then
                        vStr = _T("累積點數", "") & ": " & rsC.Item("TPoint") & ""
                        .Paragraph = vStr
                    End If
                End If
            End If

            ' Uses the same settled-and-option test as the invoice query, so vInvNo here is the
            ' "/" list built there.
            If vTime <> "" And msPrintCheckInvNo = "Y" Then
                vStr = _T("發票號碼", "") & ": " & vInvNo
                If vCardTails <> "" Then
                    vStr = vStr & " C/N:" & vCardTails
                End If
                vsp.Paragraph = vStr
            End If


            '印品名
            vColFmt = "<1580#^490#>690"
            If gvCustApp = "DORRALIO" Then
                vColFmt = "<1520#^490#>750"
            End If
            .DrawLine(mvXLT, .CurrentY, 2800, .CurrentY)
            .TableBorder = TableBorderSettings.tbNone
            vStr = "      " & _T("品名", "") & "#" & _T("數量", "") & "#" & _T("金額", "") & ";"
            .AddTable(vColFmt, "", vStr)
            .FontBold = False
            .DrawLine(mvXLT, .CurrentY, 2800, .CurrentY)
            .CurrentY = .CurrentY + 20
        End With

        ' vDeductSum, vDepositDeduct, vPreCollectAmt, vTaxFreeAmt and vTotQty are filled by the
        ' item loop and read by the lines after it, so they must start at 0 here.
        Dim vDeductSum As Decimal, C2A As Decimal
        vDeductSum = 0
        vPreCollectAmt = 0
        vsp.FontSize = 10
        vsp.TableBorder = TableBorderSettings.tbNone
        vColFmt = "<1580#^490#>690"
        If gvCustApp = "DORRALIO" Then
            vColFmt = "<1520#^490#>750"
        End If

        vTotQty = 0
        vDepositDeduct = 0
        C2A = 0
        vTaxFreeAmt = 0
        ' Each row is read, adjusted for deletions and price rules, filtered by msPrintCheckSkip
        ' and item type, and added to the running sums. It is then printed as a name, quantity and
        ' amount row with an optional remark row. Every skip jumps to NextRec, which advances the
        ' recordset, so the loop still reaches EOF.
        Do While rsI.EOF = False
            vItemName = rsI.Item("ItemName") & ""
            vItemType = rsI.Item("ItemType") & ""
            vPriceCap = rsI.Item("PriceCap") & ""
            vPrice = Val(rsI.Item("Price") & "" & "")
            vTypeNo = Val(rsI.Item("TypeNo") & "")
            vQty = Val(rsI.Item("Qty") & "")
            vItemAmt = Val(rsI.Item("Amt") & "")
            vOrderPID = rsI.Item("OrderPID") & ""
            C1A = rsI.Item("ServType") & ""
            vRefKPType = rsI.Item("RefKPType") & ""
            Iq3 = rsI.Item("ItemName") & ""

            ' In "NR" mode DelMark holds a deleted quantity: Qty 3, DelMark 1 and Price 50 give
            ' Qty 2 and amount 100. A fully deleted row reaches Qty 0 and is skipped below.
            If msPrintCheckSort = "NR" Then
                vDelMark = rsI.Item("DelMark") & ""
                If ValFS(vDelMark) > 0 Then
                    vQty = vQty - ValFS(vDelMark)
                    vItemAmt = vQty * vPrice
                End If
            End If


            ' For names ending in ")", the two size-label price caps are dropped, and the name
            ' prints without a cap.
            If vItemName.EndsWith(")") Then
                Select Case vPriceCap
                    Case _T("例", ""), _T("小", "")
                        vPriceCap = ""
                End Select
            End If
            vItemText = vItemName

            ' ServType is shown in brackets unless mvChkNoServType is on or the table id begins
            ' with one of the three takeaway or delivery labels.
            If C1A <> "" Then
                If mvChkNoServType <> "Y" Then
                    Select Case Mid(vPID, 1, 2)
                        Case _T("外賣", ""), _T("外帶", ""), _T("外送", "")
                        Case Else
                            vItemText = vItemText & "[" & C1A & "]"
                    End Select
                End If
            End If

            ' TypeNo 100 or above, or item type "ND", adds a trailing "*" to the printed name.
            If ValFS(vTypeNo) >= 100 Or vItemType = "ND" Then
                vItemText = vItemText & "*"
            End If

            '併單桌
            If vOrderPID <> mvOrderPID Then
                vStr = " ." & _T("併單桌", "") & ":" & vOrderPID & ".##;"
                vsp.AddTable(vColFmt, "", vStr)
                mvOrderPID = vOrderPID
            End If


            If vQty = 0 Then GoTo NextRec
            ' The item type decides which msPrintCheckSkip rules apply and whether Qty counts
            ' toward vTotQty. S1/SN and A1/T1/AN/TN rows never add to the count.
            Select Case vItemType
                Case "S1", "SN"
                    ' In skip mode "Y", a zero-priced S1/SN row takes its price from the MenuItem
                    ' Remark for the same name and TypeNo: Remark 45 with Qty 2 gives price 45 and
                    ' amount 90. A remark of 0 or no match leaves the row at 0.
                    Select Case msPrintCheckSkip
                        Case "Y"
                            If vPrice = 0 Then
                                B1 = 0
                                vSQL = "Select Remark From MenuItem"
                                vSQL = vSQL & " Where ItemName = " & QuotStr(vItemName)
                                vSQL = vSQL & "   And TypeNo = " & ValFS(vTypeNo)
                                rsH = goFC.Execute(vSQL)
                                If rsH.EOF = False Then
                                    B1 = Val(rsH.Item("Remark") & "")
                                    If B1 > 0 Then
                                        vPrice = B1
                                        vItemAmt = vPrice * vQty
                                    End If
                                End If
                            End If
                        Case "S"
                            ' Skip mode "S" takes the price from the name: "Soup*85" with Qty 2
                            ' prints "Soup" at price 85 with amount 170. A "*" in first place is
                            ' ignored because iStarPos must exceed 1.
                            iStarPos = InStr(1, vItemName, "*")
                            If iStarPos > 1 Then
                                vItemText = Mid(vItemName, 1, iStarPos - 1)
                                vPrice = Val(Mid(vItemName, iStarPos + 1))
                                vItemAmt = vPrice * vQty
                            End If
                        ' For S1/SN, only mode "F" skips a zero-amount row; modes "Y" and "S"
                        ' still print it.
                        Case "F"
                            If vItemAmt = 0 Then GoTo NextRec
                    End Select
                ' For S2/S3/SX, mode "Y" drops zero-amount rows and positive-priced rows whose
                ' name starts with "^", and indents the rest with " -". Mode "S" prints only names
                ' that carry a price after "*" and drops the others.
                Case "S2", "S3", "SX"
                    Select Case msPrintCheckSkip
                        Case "Y"
                            If vItemAmt = 0 Then GoTo NextRec
                            If vPrice > 0 And Mid(vItemName, 1, 1) = "^" Then GoTo NextRec
                            vItemText = " -" & vItemText
                        Case "S"
                            iStarPos = InStr(1, vItemName, "*")
                            If iStarPos > 1 Then
                                vItemText = Mid(vItemName, 1, iStarPos - 1)
                                vPrice = Val(Mid(vItemName, iStarPos + 1))
                                vItemAmt = vPrice * vQty
                            Else
                                GoTo NextRec
                            End If
                        Case "F"
                            If vItemAmt = 0 Then GoTo NextRec
                        ' Any skip mode other than "Y", "S" or "F" indents S2/S3/SX names the same
                        ' way as mode "Y".
                        Case Else
                            vItemText = " -" & vItemText
                    End Select
                    ' Only non-negative prices add to vTotQty, so deduction rows never raise the
                    ' portion count.
                    If vPrice >= 0 Then
                        vTotQty = vTotQty + vQty
                    End If
                ' For A1/T1/AN/TN, mode "S" falls back to the zero-amount and "^" checks when the
                ' name has no "*" price. Mode "Y" applies the "^" check only to positive prices.
                ' Every printed row of these types is wrapped in parentheses.
                Case "A1", "T1", "AN", "TN"
                    Select Case msPrintCheckSkip
                        Case "S"
                            iStarPos = InStr(1, vItemName, "*")
                            If iStarPos > 1 Then
                                vItemText = Mid(vItemName, 1, iStarPos - 1)
                                vPrice = Val(Mid(vItemName, iStarPos + 1))
                                vItemAmt = vPrice * vQty
                            Else
                                If vItemAmt = 0 Then GoTo NextRec
                                If Mid(vItemName, 1, 1) = "^" Then GoTo NextRec
                            End If
                        Case "Y"
                            If vItemAmt = 0 Then GoTo NextRec
                            If vPrice > 0 And Mid(vItemName, 1, 1) = "^" Then GoTo NextRec
                        Case "F"
                            If vItemAmt = 0 Then GoTo NextRec
                    End Select
                    vItemText = " (" & vItemText & ") "
                ' NT rows add their amount to vTaxFreeAmt, which feeds the tax-free line after the
                ' check amount.
                Case "NT"
                    vTaxFreeAmt = vTaxFreeAmt + vItemAmt
                    If vPrice >= 0 Then
                        vTotQty = vTotQty + vQty
                    End If
                ' All other types are skipped only in mode "F" with a zero amount.
                Case Else
                    Select Case msPrintCheckSkip
                        Case "F"
                            If vItemAmt = 0 Then GoTo NextRec
                    End Select
                    If vPrice >= 0 Then
                        vTotQty = vTotQty + vQty
                    End If
            End Select

            vRemark = ""
            ' Negative-price rows are deductions and are summed instead of being listed, or summed
            ' and listed, depending on the options below.
            If vPrice < 0 Then
                ' Deposit deductions are summed into vDepositDeduct and never printed as item lines. They
                ' appear once, as a total, below the list.
                If vItemName = _T("訂金抵扣", "") Then
                    vDepositDeduct = vDepositDeduct + Val(vItemAmt)
                    GoTo NextRec
                End If

                ' With this option, qualifying deductions are summed into vDeductSum and not listed.
                ' Expense lines are never summed into vDeductSum and always print.
                If mvChkNoDeductDetail = "Y" Then
                    If vItemName <> _T("支出", "") Then
                        Select Case vItemType
                            Case "IA", "NS", "SN", "SX"
                                vDeductSum = vDeductSum + Val(vItemAmt)
                                GoTo NextRec
                            Case Else
                                If vRefKPType = "" Then
                                    vDeductSum = vDeductSum + Val(vItemAmt)
                                    GoTo NextRec
                                End If
                        End Select
                    End If
                End If
                ' With sort "Y", a qualifying deduction is both summed and listed. Its remark is
                ' gathered from every underlying ORDERI row with the same table, name and price in
                ' order-time order, joined without separators and cut to 20 characters.
                If msPrintCheckSort = "Y" Then
                    If vItemName <> _T("支出", "") Then
                        Select Case vItemType
                            Case "IA", "NS", "SN", "SX"
                                vDeductSum = vDeductSum + Val(vItemAmt)
                            Case Else
                                If vRefKPType = "" Then
                                    vDeductSum = vDeductSum + Val(vItemAmt)
                                End If
                        End Select
                    End If
                    vSQL = "Select Remark, Amt "
                    vSQL = vSQL & " From ORDERI"
                    vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo)
                    vSQL = vSQL & "   AND OrderPID = " & QuotStr(vOrderPID)
                    vSQL = vSQL & "   AND ItemName = " & QuotStr(vItemName)
                    vSQL = vSQL & "   AND Price = " & Val(vPrice)
                    vSQL = vSQL & " order by OrderTime"
                    rsH = goFC.Execute(vSQL)
                    Do While rsH.EOF = False
                        vRemark = vRemark & rsH.Item("Remark")
                        rsH.MoveNext()
                    Loop
                    If Len(vRemark) > 20 Then vRemark = Mid(vRemark, 1, 20)
                Else
                    ' Without sort "Y", the same rule (not an expense, and type IA/NS/SN/SX or an
                    ' empty RefKPType) sums the deduction, and the row's own Remark is shown.
                    If vItemName <> _T("支出", "") Then
                        Select Case vItemType
                            Case "IA", "NS", "SN", "SX"
                                vDeductSum = vDeductSum + vItemAmt
                            Case Else
                                If vRefKPType = "" Then
                                    vDeductSum = vDeductSum + vItemAmt
                                End If
                        End Select
                    End If
                    vRemark = rsI.Item("Remark") & ""
                End If
            Else
                ' NI amounts are totalled as vPreCollectAmt, which is shown on its own line and taken out of
                ' the consumption figure.
                If vRefKPType = "NI" Then
                    vPreCollectAmt = vPreCollectAmt + vItemAmt
                End If

                ' Positive rows get a remark only with msPrintCheckItemRemark. Under sort "Y" a
                ' merged row stands for several ORDERI rows, so their remarks are fetched again
                ' and joined with "/".
                If msPrintCheckItemRemark = "Y" Then
                    If msPrintCheckSort = "Y" Then
                        vRemark = ""
                        vSQL = "Select Qty, DelMark , Remark "
                        vSQL = vSQL & " From ORDERI"
                        vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo)
                        vSQL = vSQL & "   AND OrderPID = " & QuotStr(vOrderPID)
                        vSQL = vSQL & "   AND ItemName = " & QuotStr(vItemName)
                        vSQL = vSQL & "   AND TypeNo = " & ValFS(vTypeNo)
                        vSQL = vSQL & "   AND Price = " & ValFS(vPrice)
                        vSQL = vSQL & "   AND Qty > 0 "
                        rsH = goFC.Execute(vSQL)
                        Do While rsH.EOF = False
                            vLineQty = ValFS(rsH.Item("Qty") & "")
                            vLineDelQty = Val(rsH.Item("DelMark") & "")
                            ' A row whose DelMark equals its Qty is fully deleted and adds no
                            ' remark.
                            If vLineQty = vLineDelQty Then
                            Else
                                If vRemark = "" Then
                                    vRemark = rsH.Item("Remark") & ""
                                Else
                                    vRemark = vRemark & "/" & rsH.Item("Remark")
                                End If
                            End If

                            rsH.MoveNext()
                        Loop
                    Else
                        vRemark = rsI.Item("Remark") & ""
                    End If
                End If
            End If


            ' A market-price cap shows the price, as "Fish(320)". Any other cap follows a "-", as
            ' "Tea-Large". No cap prints the name alone. Quantity and amount fill the other two
            ' columns.
            vStr = ""
            If vPriceCap = "" Then
                vStr = vStr & vItemText & "#"
            Else
                If vPriceCap = _T("時價", "") Then
                    vStr = vStr & vItemText & "(" & vPrice & ")#"
                Else
                    vStr = vStr & vItemText & "-" & vPriceCap & "#"
                End If
            End If

            vStr = vStr & vQty & "#"
            vStr = vStr & vItemAmt & ";"
            vsp.AddTable(vColFmt, "", vStr)
            If vRemark <> "" Then
                ' The remark goes on its own 3000-twip row in brackets under the item.
                vsp.AddTable("3000", "", "  [" & vRemark & "]")
            End If

NextRec:
            rsI.MoveNext()
        Loop

        vsp.DrawLine(mvXLT, vsp.CurrentY, 2800, vsp.CurrentY)

        ' The portion-total line is switched by the AP7/WS registry value read with GetSetting,
        ' not by a form option.
        If GetSetting("AP7", "WS", "chkCountItem", "") = "Y" Then
            vStr = "<" & _T("合計", "") & ":" & vTotQty & _T("份", "") & ">"
            vsp.Paragraph = vStr
        End If

        vShowCheckNo = ""
        ' With CheckFreeRemark on, complimentary rows are also grouped by Remark, and a non-empty
        ' remark replaces the complimentary label in the third column.
        If GetSetting("AP7", "KP", "CheckFreeRemark", "") = "Y" Then
            vShowCheckNo = "Y"
        End If

        ' Complimentary rows are the ones sort "Y" left out of the main list (non-zero Price, zero
        ' Amt). They are listed here unless skip mode is "F", in which case they do not appear at
        ' all. Under any other sort they were already printed in the main list.
        If msPrintCheckSort = "Y" And msPrintCheckSkip <> "F" Then
            If vShowCheckNo = "Y" Then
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
                vItemName = rsI.Item("ItemName") & ""
                vPriceCap = rsI.Item("PriceCap") & ""
                vQty = Val(rsI.Item("Qty") & "")
                vPrice = Val(rsI.Item("Price") & "")
                ' B1 is the value the items would have had: Qty 2 at Price 80 gives 160, printed
                ' after the name as "(160)". mvPrintCheckNoFreeAmt zeroes it, and then only the
                ' name prints, as it does for any B1 of 0 or below.
                B1 = vQty * vPrice
                If vShowCheckNo = "Y" Then
                    C1A = rsI.Item("Remark") & ""
                Else
                    C1A = ""
                End If
                If C1A = "" Then
                    vCardType = _T("招待", "")
                Else
                    vCardType = C1A
                End If
                ' Groups that sum to Qty 0 are skipped.
                If vQty = 0 Then GoTo NextFreeRec
                If mvPrintCheckNoFreeAmt = "Y" Then B1 = 0
                vStr = ""
                If vPriceCap = "" Then
                    vStr = vStr & vItemName
                Else
                    vStr = vStr & vItemName & "-" & vPriceCap
                End If
                If B1 > 0 Then
                    vStr = vStr & "(" & B1 & ")#"
                Else
                    vStr = vStr & "#"
                End If
                vStr = vStr & vQty & "#"
                vStr = vStr & vCardType & ";"
                vsp.AddTable(vColFmt, "", vStr)
NextFreeRec:
                rsI.MoveNext()
            Loop
        End If

        vsp.CurrentY = vsp.CurrentY + 100
        vsp.FontSize = 12
        vsp.FontBold = True
        vsp.TableBorder = TableBorderSettings.tbNone
        vsp.TextAlign = TextAlignSettings.taCenterBottom
        ' Totals use a two-column right-aligned table for label and amount, 1450 plus 1350 twips
        ' for the full 2800 width.
        vColFmt = ">1450#>1350;"

        ' Pre-collected amounts print on their own line and are taken out of mOrderAmt. OrderAmt
        ' 900 with 100 pre-collected prints 100 here and 800 as consumption when there are no
        ' deductions.
        If vPreCollectAmt <> 0 Then
            vStr = _T("預代收", "") & ":#" & Format(vPreCollectAmt, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(vColFmt, "", vStr, "", "", True)
            mOrderAmt = mOrderAmt - vPreCollectAmt
        End If


        If vDeductSum + vDepositDeduct <> 0 Then
            ' vDeductSum and vDepositDeduct are sums of negative-price lines, so subtracting them adds the deductions
            ' back. OrderAmt 900 with vDeductSum of -100 prints 1000, and the deduction line below then
            ' shows -100.
            vStr = _T("消費額", "") & ":#" & Format(mOrderAmt - vDeductSum - vDepositDeduct, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(vColFmt, "", vStr, "", "", True)
        Else
            vStr = _T("消費額", "") & ":#" & Format(mOrderAmt, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(vColFmt, "", vStr, "", "", True)
        End If

        ' The service charge uses the mvPrintCheckServiceCap label and prints only when positive.
        If Val(vService) > 0 Then
            vStr = mvPrintCheckServiceCap & ":" & "#" & Format(vService, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(vColFmt, "", vStr, "", "", True)
        End If

        ' With chkNoDiscountNote on, the discount line uses the plain label. Otherwise a check
        ' remark longer than three characters replaces the label, an empty remark gives the plain
        ' label, and a remark of one to three characters goes in parentheses after the label. The
        ' amount always shows behind a "-".
        If Val(DiscAmt) > 0 Then
            If GetSetting("AP7", "KP", "chkNoDiscountNote", "") = "Y" Then
                vStr = _T("折扣", "") & ":#-" & Format(DiscAmt, gAmtFmt) & _T("元", "") & ";"
            ElseIf Len(vCheckRemark) > 3 Then
                vStr = "(" & vCheckRemark & ")#-" & Format(DiscAmt, gAmtFmt) & _T("元", "") & ";"
            ElseIf vCheckRemark = "" Then
                vStr = _T("折扣", "") & ":#-" & Format(DiscAmt, gAmtFmt) & _T("元", "") & ";"
            Else
                vStr = _T("折扣", "") & ":(" & vCheckRemark & ")#-" & Format(DiscAmt, gAmtFmt) & _T("元", "") & ";"
            End If
            vsp.AddTable(vColFmt, "", vStr, "", "", True)
        End If

        If GetSetting("AP7", "KP", "chkPrintSalesTotal", "") = "Y" Then
            ' Adding vPreCollectAmt undoes its earlier subtraction from mOrderAmt. OrderAmt 900, vPreCollectAmt 100,
            ' discount 50, vDeductSum -100, vDepositDeduct 0 and service 90 give 800 + 100 - 50 + 100 + 90 = 1040.
            vStr = "  " & _T("合計", "") & ":#" & Format(mOrderAmt + vPreCollectAmt - DiscAmt - vDeductSum - vDepositDeduct + vService, gAmtFmt) & _T("元", "") & ";"
            ' The sum line gets a top border for this row only, and the border is switched off
            ' again after it.
            vsp.TableBorder = TableBorderSettings.tbTop
            vsp.AddTable(vColFmt, "", vStr, "", "", True)
            vsp.TableBorder = TableBorderSettings.tbNone
        End If

        If vDeductSum <> 0 Then
            ' vDeductSum is already negative, so no minus sign is added here. The discount line differs:
            ' it prints only positive values behind a "-".
            vStr = _T("抵扣額", "") & ":#" & Format(vDeductSum, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(vColFmt, "", vStr, "", "", True)
        End If


        ' Deposit deductions are sums of negative amounts, so this line prints a negative value
        ' without an added sign.
        If vDepositDeduct <> 0 Then
            vStr = _T("訂金抵扣", "") & ":#" & Format(vDepositDeduct, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(vColFmt, "", vStr, "", "", True)
        End If

        ' Tax prints only when positive. The header's DeductAmt prints whenever it is non-zero,
        ' behind a "-".
        If Val(vTax) > 0 Then
            vStr = mvTaxCap & "#" & Format(vTax, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(vColFmt, "", vStr, "", "", True)
        End If


        If Val(vDeductAmt) <> 0 Then
            vStr = gvDeductAmtCap & "#-" & Format(vDeductAmt, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(vColFmt, "", vStr, "", "", True)
        End If

        ' The check amount is the header's CheckAmt, not a sum of the lines above. Its top border
        ' draws the grand-total rule.
        vsp.TableBorder = TableBorderSettings.tbTop
        vStr = _T("結帳額", "") & ":#" & Format(mCheckAmt, gAmtFmt) & _T("元", "") & ";"
        vsp.AddTable(vColFmt, "", vStr, "", "", True)
        vsp.TableBorder = TableBorderSettings.tbNone
        ' The tax-free split subtracts the NT-row total from the check amount: CheckAmt 1000 with
        ' 200 in NT rows prints 200 and 800.
        If mvPrintCheckNTAmt = "Y" Then
            vStr = _T("免稅金額", "") & ": " & vTaxFreeAmt & ", " & _T("應稅", "") & ": " & mCheckAmt - vTaxFreeAmt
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
        ' Pay type "X", or any pay type with a non-zero cash part, prints a breakdown in
        ' parentheses. It shows cash when non-zero, then each positive PayAmt1 to PayAmt4 under
        ' the names getMainPayType fills. Cash 300 and PayAmt1 700 give "(<cash label>:300
        ' <name1>:700 )". Both branches build the same text.
        If sPayTypeID = "X" Then
            getMainPayType(vPayTypeDscpx, vPayTypeDscp2x, vPayTypeDscp3x, vPayTypeDscp4x)
            vStr = "("
            If mCashAmt <> 0 Then
                vStr = vStr & _T("現金", "") & ":" & Format(mCashAmt, "#,##0") & " "
            End If
            If vPayAmt1 > 0 Then
                vStr = vStr & vPayTypeDscpx & ":" & Format(vPayAmt1, "#,##0") & " "
            End If
            If vPayAmt2 > 0 Then
                vStr = vStr & vPayTypeDscp2x & ":" & Format(vPayAmt2, "#,##0") & " "
            End If
            If vPayAmt3 > 0 Then
                vStr = vStr & vPayTypeDscp3x & ":" & Format(vPayAmt3, "#,##0") & " "
            End If
            If vPayAmt4 > 0 Then
                vStr = vStr & vPayTypeDscp4x & ":" & Format(vPayAmt4, "#,##0")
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
            If vPayAmt1 > 0 Then
                vStr = vStr & vPayTypeDscpx & ":" & Format(vPayAmt1, "#,##0") & " "
            End If
            If vPayAmt2 > 0 Then
                vStr = vStr & vPayTypeDscp2x & ":" & Format(vPayAmt2, "#,##0") & " "
            End If
            If vPayAmt3 > 0 Then
                vStr = vStr & vPayTypeDscp3x & ":" & Format(vPayAmt3, "#,##0") & " "
            End If
            If vPayAmt4 > 0 Then
                vStr = vStr & vPayTypeDscp4x & ":" & Format(vPayAmt4, "#,##0")
            End If
            vStr = vStr & ")"
            vsp.FontSize = 11
            vsp.CurrentX = mvXLT + 50
            vsp.CurrentY = vsp.CurrentY + 50
            vsp.Paragraph = vStr
        End If

        ' The change message prints only on a settled check with msPrintCheckChange on and a
        ' non-empty pvChangeMsg.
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
        ' Slip remarks 1 to 4 print only when set. The extra 100-twip gap comes only before remark
        ' 1, and only if it is set.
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

        ' vColFmt is reused as plain text here: it is either empty or the seating time from the
        ' earliest ORDERH FileDate, and it prints ahead of mvSlipRemark on one line.
        vColFmt = ""
        If mvPrintCheckEnterTime = "Y" Then
            vSQL = "SELECT *"
            vSQL = vSQL & " FROM ORDERH h "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & " order by FileDate "
            rsH = goFC.Execute(vSQL)
            If rsH.EOF = False Then
                vColFmt = "<" & _T("入座時間", "") & ":" & FormatFS(rsH.Item("FileDate"), "HH:mm") & ">"
            End If
        End If

        vsp.CurrentX = mvXLT + 50
        vsp.FontBold = False
        vsp.FontSize = 10
        vsp.Paragraph = vColFmt & " " & mvSlipRemark

        If gsBatchKey <> "" Then
            sPayTypeIDA = 1
        End If
        ' With a VIP and the PrintCheckCustAddr parameter "Y", a block with name, phone, address
        ' (BillAddr1 then BillAddr2) and both remarks follows a "." line. The labels print even
        ' when the Cust row is missing. vInvHead1, vInvHead2, vCardType, vStr and VStr3 are reused
        ' to hold these values.
        If mvVIPNo <> "" Then
            vInvHead1 = goFC.Param("PrintCheckCustAddr", "")
            If vInvHead1 = "Y" Then
                vCardType = ""
                vStr = ""
                vInvHead2 = ""
                VStr3 = ""
                vCustRemark = ""
                vCustRemark1 = ""
                vSQL = "Select CUSTNO, CUSTNAME, Tel1 , BillAddr1 , BillAddr2, Remark, Remark1 From Cust "
                vSQL = vSQL & " Where CustNo = " & QuotStr(mvVIPNo)

                rsC = goFC.Execute(vSQL)
                If rsC.EOF = False Then
                    VStr3 = rsC.Item("CustName") & ""
                    vCardType = rsC.Item("Tel1") & ""
                    vStr = rsC.Item("BillAddr1") & ""
                    vInvHead2 = rsC.Item("BillAddr2") & ""
                    vCustRemark1 = rsC.Item("Remark1") & ""
                    vCustRemark = rsC.Item("Remark") & ""
                End If
                vsp.Paragraph = "."
                vsp.Paragraph = _T("客戶", "") & ":" & VStr3
                vsp.Paragraph = _T("電話", "") & ":" & vCardType
                vsp.Paragraph = _T("地址", "") & ":" & vStr & "" & vInvHead2
                vsp.Paragraph = _T("備註", "") & ":" & vCustRemark & "" & vCustRemark1
            End If
        End If

        ' gvCustCheckType "R" adds a member block with the name, the accumulated TPoint and
        ' GoodThru, plus a note that the current check is not included.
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

        ' After EndDoc, TableBorder is set to tbBox, since the slip itself used tbNone apart from
        ' the single bordered rows.
        vsp.EndDoc()
        vsp.TableBorder = TableBorderSettings.tbBox
        ' In preview, the form itself is shown modally with a completion message, and the call
        ' waits until it closes.
        If vsp.Preview = True Then
            vMsg = _T("結帳單印表完成", "") & ".."
            lblMsg.Text = vMsg
            DoEvents()
            Me.ShowDialog()
        End If

        DoEvents()
        PrintCheck58S1 = True

' The normal and error paths both reach this cleanup. EscP_Close runs under Resume Next, so any
' error from closing is ignored.
ExitHere:
        On Error Resume Next
        EscP_Close(mhPrinter)
        Exit Function
' Errors are reported through ErrorProc with this method's name and then leave through ExitHere,
' so the function returns False.
ErrHand:
        ErrorProc("frmTM88_PrintCheck58S1")
        GoTo ExitHere
        Resume Next
    End Function

End Class
