' Prints the customer's checkout slip for one check number on the vsp printer control, or hands
' the job to a 58 mm or ESC routine chosen by registry settings. PrintCheckS1 reads the OCHECK
' header row and, where needed, INVOICE, INVE, ORDERH and Cust rows. It then reads the ORDERI item
' rows, in an order set by msPrintCheckSort, and builds one vsp document: a header, the item
' table, optional grouped and free-item sections, a totals block and footers. Form settings fields
' (ms*, mv*, mi*) and globals such as gvCustApp decide which lines appear. Form fields such as
' mvOrderPID, mvVIPNo and mvUserID are overwritten from the check as it runs. The result is True
' only once EndDoc and the optional preview are done; any runtime error goes to ErrorProc and
' returns False.
Imports ADODB
Imports AxVSPrinter8Lib
Imports C1.Win.C1FlexGrid
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns False, the Boolean default, when the printer is not installed, the check row is
    ''' missing, the barcode connection fails or an error occurs. When a 58 mm or ESC routine is
    ''' chosen, its result is returned unchanged. pvChangeMsg is printed only on billed checks with
    ''' msPrintCheckChange on. pvRePrintFlag is passed on to the other routines and is added to the
    ''' check-number line of billed checks.
    ''' </summary>
    Function PrintCheckS1(ByVal pvCPrinter As String, ByVal pvCheckNo As String, ByVal pvPreview As Boolean, Optional ByVal pvChangeMsg As String = "", Optional ByVal pvRePrintFlag As String = "") As Boolean
        Dim vPrintCheckBatchKey As Integer
        Dim hPrinter As IntPtr
        Dim vCTotalBalance As Decimal
        Dim vTxnData As String
        Dim vCLastBalance As Decimal
        Dim vTxnRemark As String
        Dim vTxnMode As String
        Dim rsH As FitsRS
        Dim rs As FitsRS
        Dim rsOrderH As FitsRS
        Dim xSavedDevice As String
        Dim xCheckAmt As Decimal
        Dim i, k As Integer
        Dim vVIPDiscPrice As Object
        Dim vVIPTotalAmt As Object
        Dim vTemp1 As Decimal
        Dim vErrMsg As String
        Dim vRemark, vPayTypeDscp As String
        Dim vPrintCheckFreeTotal As Decimal
        Dim vSlipRemark As String
        Dim vOrderCustName As String
        Dim vChangeMsg As Object
        Dim vBonusPrice As Object
        Dim vCashAmt As Decimal
        Dim vPrintCheckDscp1 As String
        Dim vData, vData1, vData2 As String
        Dim vPrintCheck58mm As String
        Dim vChkNoPrintCheck As Object
        Dim vPrintQty, vPrintQty1 As Decimal
        Dim vPayAmt1 As Decimal
        Dim vPayAmt2 As Decimal
        Dim vPayAmt3 As Decimal
        Dim vPayAmt4 As Decimal
        Dim vPrintCheckESC As String
        Dim vRePrintFlag As String
        Dim xQty As Decimal
        Dim xTypeNo As String
        Dim xService As Integer
        Dim xAmt As Decimal
        Dim xTotal As Decimal
        Dim xItemName As String
        Dim xItemType As String
        Dim xServType As String
        Dim xPriceCap As String
        Dim xOrderPID As String
        Dim xDelMark As String
        Dim jjj As Integer
        Dim iCount, iCount1 As Integer
        Dim xQty1 As Decimal
        Dim xAmt1 As Decimal
        Dim xPrice1 As Decimal
        Dim xRefKPType As String
        Dim xMarkND, xMarkNI As Boolean
        Dim xDelMarkQty As Decimal
        Dim vShipTerm As String
        Dim vShipAddr As String
        Dim vCheckDate As Object
        Dim vBillTime As String
        Dim vCustNo As Object
        Dim vDscp, vDscp2 As String
        Dim vPayType As String
        Dim vInvNo, vCardType, vCNNo As String
        Dim vCarrierNo As String
        Dim vCount As Integer
        Dim vNTAmt As Decimal
        Dim vCaption As String
        Dim vTempS As String
        Dim vPrintCheckCustAddr As String

        ' From here on, any runtime error jumps to L15, where ErrorProc logs it and the function
        ' returns False; nothing after the failing statement runs, including EndDoc.
        On Error GoTo L15

        ' Both branches give vRePrintFlag the passed value; an empty flag adds nothing to the
        ' check-number line.
        If pvRePrintFlag = "" Then
            vRePrintFlag = ""
        Else
            vRePrintFlag = pvRePrintFlag
        End If

        '' for 58 mm
        vPrintCheck58mm = GetSetting("AP7", "KP", "PrintCheck58mm", "")
        ' PrintCheckESC is read before the 58 mm test because it also picks the ESC path for
        ' normal-width slips further down.
        vPrintCheckESC = GetSetting("AP7", "KP", "PrintCheckESC", "")
        ' With PrintCheck58mm "Y" a 58 mm routine does the whole job and vsp is never touched.
        ' Only the non-ESC 58 mm routine receives pvPreview.
        If vPrintCheck58mm = "Y" Then
            '' for 58 mm
            If vPrintCheckESC = "Y" Then
                PrintCheckS1 = PrintCheck58mm(pvCPrinter, pvCheckNo, pvChangeMsg, vRePrintFlag)
                Exit Function
            Else
                PrintCheckS1 = PrintCheck58S1(pvCPrinter, pvCheckNo, pvPreview, pvChangeMsg, vRePrintFlag)
                Exit Function
            End If
        End If

        '' 一般結帳印單.
        If vPrintCheckESC = "Y" Then
            ' ESC printing at normal width: app "RPSC" has its own routine and every other app
            ' uses PrintCheckESC. Neither receives pvPreview, so the preview flag only affects the
            ' vsp path below.
            Select Case gvCustApp
                Case "RPSC"
                    PrintCheckS1 = PrintCheck_RPSC(pvCPrinter, pvCheckNo, pvChangeMsg, vRePrintFlag)
                    Exit Function
                Case Else
                    PrintCheckS1 = PrintCheckESC(pvCPrinter, pvCheckNo, pvChangeMsg, vRePrintFlag)
                    Exit Function
            End Select
        End If

        ' The printer is checked before vsp.Device is switched, so a missing printer shows a
        ' message and returns False with the device unchanged.
        xSavedDevice = vsp.Device
        If IsPrinterInstalled(pvCPrinter) = False Then
            vMsg = _T("沒有安裝印表機") & ":" & pvCPrinter
            frmMsg.ShowMsg(vMsg)
            Exit Function
        End If
        vsp.Device = pvCPrinter

        If pvPreview Then
            vsp.Preview = True
        Else
            vsp.Preview = False
        End If

        ' Loads the check's header row. When there is none, the function returns False before the
        ' barcode or any vsp document is started.
        vSQL = "SELECT *"
        vSQL = vSQL & " From " & "OCHECK"
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)
        vSQL = vSQL & " ORDER BY CheckNo"

        rsH = goFC.Execute(vSQL, 0)
        If rsH.EOF Then
            Exit Function
        End If

        ' Fields are read with & "" so Null becomes "" and Val gives 0. From here on, xCheckAmt is
        ' the check amount, xTotal the order amount, xService the service charge, i the tax and k
        ' the discount. The totals section relies on these names.
        vCheckDate = rsH("CheckDate") & ""
        mvCheckNo = rsH("CheckNo") & ""
        xCheckAmt = Val(rsH("CheckAmt") & "")
        vBillTime = rsH("BillTime") & ""
        vCustNo = rsH("CustNO") & ""
        xService = Val(rsH("Service") & "")
        xTotal = Val(rsH("OrderAmt") & "")
        i = Val(rsH("Tax") & "")
        k = Val(rsH("Discount") & "")
        ' DeductAmt is printed near the end as a negative line under gvDeductAmtCap. mvUserID
        ' feeds the staff line and mvVIPNo the member sections below.
        vVIPTotalAmt = Val(rsH("DeductAmt") & "")
        mvCustTotal = Val(rsH("CustTotal") & "")
        mvServID = rsH("ServID") & ""
        mvUserID = rsH("UserID") & ""
        ' The check Remark, held in vDscp2, later becomes the caption of the discount line in the
        ' totals block.
        vDscp2 = rsH("Remark") & ""
        mvVIPNo = rsH("VIPNo") & ""

        ' When a barcode setting exists, it is split into LeftFS of three characters and
        ' everything from position 5 on, so the fourth character is dropped. EscBarCode sends it
        ' to the printer with the check amount and number, through its own ESC handle that is
        ' opened and closed here. This happens before the vsp document starts, so the barcode
        ' comes out first.
        If mvPrintCheckBarCode <> "" Then
            vData = LeftFS(mvPrintCheckBarCode, 3)
            vData1 = Mid(mvPrintCheckBarCode, 5)
            ' If the ESC connection fails, the whole slip is abandoned with a message and False is
            ' returned.
            If Not EscP_Open(pvCPrinter, hPrinter) Then
                vErrMsg = _T("出單機連線錯誤") & ":" & pvCPrinter
                frmMsg.ShowMsg(vErrMsg)
                Exit Function
            End If
            EscBarCode(hPrinter, vData, vData1, xCheckAmt, pvCheckNo)
            EscP_Close(hPrinter)

        End If


        ' The cash and the four PayAmt parts are used only by the payment breakdown line near the
        ' end.
        vCashAmt = Val(rsH("CashAmt") & "")
        vPayAmt1 = Val(rsH("PayAmt1") & "")
        vPayAmt2 = Val(rsH("PayAmt2") & "")
        vPayAmt3 = Val(rsH("PayAmt3") & "")
        vPayAmt4 = Val(rsH("PayAmt4") & "")
        vPayType = rsH("PayType") & ""

        vPayTypeDscp = ""

        ' An empty PayType counts as cash: vPayTypeDscp gets the cash caption, and mvPayTypeDscp
        ' gets one of two captions depending on whether CheckAmt is above zero. With a PayType, a
        ' code that GetCodeDscp cannot resolve gets a fixed caption; otherwise its description is
        ' used, with a cash suffix when CashAmt is positive. mvPayTypeDscp is what the billed
        ' check-number line shows.
        If vPayType = "" Then
            vPayTypeDscp = _T("現收")
            If xCheckAmt > 0 Then
                mvPayTypeDscp = "(" & _T("現收") & ")"
            Else
                mvPayTypeDscp = "(" & _T("結帳") & ")"
            End If
        Else
            If Not GetCodeDscp("PayType", vPayType, vPayTypeDscp) Then
                mvPayTypeDscp = "(" & _T("複式") & ")"
            Else
                If vCashAmt > 0 Then
                    mvPayTypeDscp = "(" & vPayTypeDscp & "+" & _T("現金") & ")"
                Else
                    mvPayTypeDscp = "(" & vPayTypeDscp & ")"
                End If
            End If
        End If


        ' These stay empty when the invoice query is skipped, so the invoice and C/N parts print
        ' nothing.
        vInvNo = ""
        vCardType = ""
        vCNNo = ""
        vRemark2 = ""

        ' Invoices are read only for billed checks (BillTime set), and only when the invoice
        ' setting is "Y" or the app is "XCLA". Rows with a DelMark are excluded.
        If vBillTime <> "" And (msPrintCheckInvNo = "Y" Or gvCustApp = "XCLA") Then
            vSQL = "Select * From " & "INVOICE "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & "   AND DelMark = '' "
            vSQL = vSQL & " ORDER BY InvNo"

            rs = goFC.Execute(vSQL, 0)
            While Not rs.EOF
                ' When BNo is non-empty it replaces Remark as the source of the C/N value. Only
                ' text starting with "C/N:" keeps its last four characters: "C/N:00123456" gives
                ' "3456". Any other text adds an empty part.
                vRemark = rs("Remark") & ""

                If rs("BNo") & "" <> "" Then
                    vRemark = rs("BNo") & ""
                End If
                If Mid(vRemark, 1, 4) = "C/N:" Then
                    vRemark = Mid(vRemark, Len(vRemark) - 3, 4)
                Else
                    vRemark = ""
                End If

                ' Several invoices are joined with "/" in InvNo order, and each row adds one part
                ' to vInvNo, vCardType and vCNNo. The three strings therefore line up part by
                ' part; two rows give, for example, "AB1/AB2".
                If vInvNo = "" Then
                    vInvNo = rs("InvNo") & ""
                    vCardType = rs("CardType") & ""
                    vCNNo = vRemark
                Else
                    vInvNo = vInvNo & "/" & rs("InvNo") & ""
                    vCardType = vCardType & "/" & rs("CardType") & ""
                    vCNNo = vCNNo & "/" & vRemark
                End If

                rs.MoveNext()
            End While

        End If

        vCarrierNo = ""

        ' For "XCLA" with gvInvE "Y", the carrier code is taken from the first INVE row whose
        ' InvNo equals the whole collected vInvNo text and whose LineType is CarrierCode.
        If gvCustApp = "XCLA" And gvInvE = "Y" Then
            vSQL = "Select invno , LineText ,LineType from inve "
            vSQL = vSQL & " WHERE InvNo = " & QuotStr(vInvNo)
            vSQL = vSQL & " AND LineType = 'CarrierCode' "
            rs = goFC.Execute(vSQL, 0)
            If Not rs.EOF Then
                vCarrierNo = rs("LineText") & ""
            End If
        End If
        ' When the pay-type description equals the caption checked here and gvInputCardType is
        ' "Y", the collected card types, joined with "/", are appended to the header pay-type
        ' text.
        If vPayTypeDscp = _T("信用卡") Then
            If gvInputCardType = "Y" Then
                mvPayTypeDscp = mvPayTypeDscp & "" & vCardType
            End If
        End If

        ' For "XCLA", the first ORDERH row of the check, by OrderPID, decides. A table name
        ' starting with "UB" keeps the item query chosen by msPrintCheckSort; any other name
        ' replaces it with the override further down.
        Dim isUB As Boolean = False   '判斷是否流水單
        If gvCustApp = "XCLA" Then
            vSQL = "SELECT *"
            vSQL = vSQL & " FROM ORDERH "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & " order by OrderPID"

            rsOrderH = goFC.Execute(vSQL, 0)
            If Not rsOrderH.EOF Then
                If LeftFS(rsOrderH("TblName"), 2) = "UB" Then
                    isUB = True
                End If
            End If
        End If

        ' msPrintCheckSort picks the item query. "Y" groups rows that share OrderPID, item and
        ' price fields, sums Qty and Amt, and leaves out rows with a nonzero price but zero
        ' amount; those free rows get their own section after the list. "NR" reads raw rows with
        ' positive Qty. Any other value reads all raw rows. Both raw queries keep entry order.
        If msPrintCheckSort = "Y" Then '' 為順序列印
            vSQL = "SELECT i.OrderPID " '' 併單時一樣的品項要分顯示。
            vSQL = vSQL & "   , i.TypeNo, i.ItemName, i.ItemType "
            vSQL = vSQL & "   , i.PriceType, i.PriceCap, i.ServType, i.RefKPType "
            vSQL = vSQL & "   , i.Price , Sum(i.Qty) as Qty, Sum(i.Amt) as Amt "
            vSQL = vSQL & " FROM ORDERI i "
            vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & "   AND Not (i.Price <> 0 AND i.Amt = 0 ) " '' 同一品項，部分數量屬招待時，需顯示為招待
            vSQL = vSQL & " GROUP BY i.OrderPID " '' 不可依order by項目group by，會導致小計及合計重複加總。
            vSQL = vSQL & "   , i.TypeNo, i.ItemName"
            vSQL = vSQL & "   , i.ItemType, i.PriceType, i.PriceCap, i.ServType, i.Price, i.RefKPType "
            vSQL = vSQL & " ORDER BY i.OrderPID, i.TypeNo, i.ItemType, i.ItemName "
        ElseIf msPrintCheckSort = "NR" Then
            vSQL = "SELECT * "
            vSQL = vSQL & " From " & "ORDERI"
            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & "   AND Qty > 0 "
            vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"

        Else '' 一般排序
            vSQL = "SELECT * "
            vSQL = vSQL & " From " & "ORDERI"
            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"

        End If
        ' This runs after the sort choice, so for non-UB "XCLA" checks the sort setting has no
        ' effect on which item rows are read. The later per-row lookups still follow
        ' msPrintCheckSort.
        If gvCustApp = "XCLA" And Not isUB Then
            vSQL = "SELECT * "
            vSQL = vSQL & " From " & "ORDERI"
            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & " order by OrderPID, itemname"
        End If

        ' The first item row sets mvOrderPID, the table shown in the title. With no items, the
        ' first ORDERH row is used instead; if that is missing too, mvOrderPID keeps its earlier
        ' value.
        rs = goFC.Execute(vSQL, 0)
        If Not rs.EOF Then
            mvOrderPID = rs("OrderPID") & ""
        Else
            vSQL = "SELECT *"
            vSQL = vSQL & " FROM " & "ORDERH h "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & " order by OrderPID"

            rsOrderH = goFC.Execute(vSQL, 0)
            If Not rsOrderH.EOF Then
                mvOrderPID = rsOrderH("OrderPID") & ""
            End If
        End If

        ' Everything from here to EndDoc goes into a single vsp document.
        vsp.StartDoc()
        Dim vTempOrders As String
        ' vOrders is mvOrderPID up to its first "-". "A12-03" gives position 4, so length 3 and
        ' "A12". With no dash, InStr gives 0 and so -1, which is replaced by the full length; a
        ' leading dash also gives the full text.
        vTempOrders = InStr(1, mvOrderPID, "-") - 1
        If vTempOrders < 1 Then vTempOrders = Len(mvOrderPID)

        Dim vOrders As String = Mid(mvOrderPID, 1, vTempOrders)
        With vsp
            ' Sets "#" as the column separator and ";" as the row separator for every AddTable
            ' string below, which is why rows are built as "name#qty#amount;".
            .TableSep = "#;"
            .MarginLeft = mvXLT
            Dim vLogoHeight As String = ""
            Dim vTotLogoLine As String = 0
            If mvPrintCheckLogo = "Y" Then
                .X1 = 100
                .Y1 = 100
                .X2 = .X1 + 950
                .Y2 = .Y1 + 950
                .Picture = picLogo.Image
                vLogoHeight = "     "
            ElseIf mvPrintCheckLogo = "L" Then
                .X1 = 100
                .Y1 = 100
                .X2 = .X1 + 3500
                .Y2 = .Y1 + 850
                .Picture = picLogo.Image
                vLogoHeight = ""
                vTotLogoLine = 850
            End If
            .FontName = "微軟正黑體"
            .LineSpacing = 110
            .SpaceBefore = 50
            .TextAlign = taCenterBaseline
            .CurrentY = mvYLT + 100 + vTotLogoLine
            .CurrentX = mvXLT + 200
            ' With mvPrintCheckNoTblName "Y", only the shop name is printed, and only when it is
            ' enabled. Otherwise the title is the shop name plus the table, or the table alone, in
            ' one of three forms: vOrders only (msPrintNoSeqNo), vOrders plus the last two
            ' characters of mvOrderPID (mvHideTimeMark "Y"), or the full mvOrderPID. For example,
            ' "A12-0305" with the shop name and mark "Y" gives "name:A12-C05".
            If mvPrintCheckNoTblName = "Y" Then
                If mvPrintCheckCustName = "Y" Then
                    .FontSize = 17
                    .FontBold = True

                    .CtlText = vLogoHeight & gCustName & vbCrLf
                End If
            Else
                If mvPrintCheckCustName = "Y" Then
                    .FontSize = 17
                    .FontBold = True
                    If msPrintNoSeqNo = "Y" Then
                        .CtlText = vLogoHeight & gCustName & ":" & vOrders & vbCrLf
                    ElseIf mvHideTimeMark = "Y" Then
                        .CtlText = vLogoHeight & gCustName & ":" & vOrders & "-C" & Mid(mvOrderPID, Len(mvOrderPID) - 1, 2) & vbCrLf
                    Else
                        .CtlText = vLogoHeight & gCustName & ":" & mvOrderPID & vbCrLf
                    End If
                Else
                    .FontSize = miPrintCheckFontSizeH
                    .FontBold = True
                    If msPrintNoSeqNo = "Y" Then
                        .CtlText = vLogoHeight & _T("桌名") & ":" & vOrders & vbCrLf
                    ElseIf mvHideTimeMark = "Y" Then
                        .CtlText = vLogoHeight & vOrders & " - " & Mid(mvOrderPID, Len(mvOrderPID) - 1, 2) & vbCrLf
                    Else
                        .CtlText = vLogoHeight & mvOrderPID & vbCrLf
                    End If
                End If
            End If
            .CurrentY = .CurrentY + 200

            ' With a small logo, the cursor drops another 300 so later lines clear the picture,
            ' and the padding grows for the first invoice-head line.
            If vLogoHeight <> "" Then
                .CurrentY = .CurrentY + 300
                vLogoHeight = vLogoHeight & "   "
            End If


            .FontSize = miPrintCheckFontSize - 1
            Dim vHead0 As String = ""
            Dim vHead1 As String = ""
            Dim vHead2 As String = ""
            Dim vHead3 As String = ""
            ' Up to four head lines come from the parameters InvHead0 to InvHead3 and are
            ' upper-cased when found. The InvHead0 line is always written, even when empty; the
            ' other three print only when non-empty.
            If msPrintCheckInvHead = "Y" Then ''為是否列印發票註頭
                If goFC.GetParamValue("InvHead0", vHead0) = True Then vHead0 = UCase(vHead0)
                If goFC.GetParamValue("InvHead1", vHead1) = True Then vHead1 = UCase(vHead1)
                If goFC.GetParamValue("InvHead2", vHead2) = True Then vHead2 = UCase(vHead2)
                If goFC.GetParamValue("InvHead3", vHead3) = True Then vHead3 = UCase(vHead3)
                vData = vLogoHeight & vHead0
                .CtlText = vData & vbCrLf
                If vHead1 <> "" Then
                    vData = vHead1
                    .CtlText = vData & vbCrLf
                End If
                If vHead2 <> "" Then
                    vData = vHead2
                    .CtlText = vData & vbCrLf
                End If
                If vHead3 <> "" Then
                    vData = vHead3
                    .CtlText = vData & vbCrLf
                End If
            End If

            If (gvCustApp = "CYT") Then
                vData2 = _T("日期") & ": " & gOPDate
                .Paragraph = vData2
                vData2 = _T("店別") & ": " & gStoreID
                .Paragraph = vData2

            End If

            vChkNoPrintCheck = pvCheckNo
            ' When the seventh character is "-", the eighth becomes "C", so "ABCDEF-123" becomes
            ' "ABCDEF-C23". Otherwise the first eight characters, "-C" and the last two are used,
            ' so "ABCDEFGH0305" becomes "ABCDEFGH-C05".
            If mvPrintCheckNoTime = "Y" Or (mvHideTimeMark = "P") Then '讓OL顯示單內銷售小時
                If Mid(pvCheckNo, 7, 1) = "-" Then
                    vChkNoPrintCheck = Mid(pvCheckNo, 1, 7) & "C" & Mid(pvCheckNo, 9)
                Else
                    vChkNoPrintCheck = Mid(pvCheckNo, 1, 8) & "-C" & Mid(pvCheckNo, Len(pvCheckNo) - 1, 2)
                End If
            End If
            ' mvPrintCheckNoCheckNo replaces whatever number was built above with a time in hhmm
            ' form plus the last character of the check number. An unbilled check printed at 14:05
            ' whose number ends in "7" shows "14057"; a billed one uses BillTime instead of the
            ' current time.
            If mvPrintCheckNoCheckNo = "Y" Then
                If vBillTime = "" Then
                    vChkNoPrintCheck = Format(Now(), "HHmm") & Mid(pvCheckNo, Len(pvCheckNo), 1)
                Else
                    vChkNoPrintCheck = Format(vBillTime, "hhmm") & Mid(pvCheckNo, Len(pvCheckNo), 1)
                End If
            End If

            ' Mark "Y" or "C" prints only the cashier line. Otherwise unbilled checks show the
            ' number, the print time and the staff member; billed checks also add the pay-type
            ' caption and the reprint flag to the number line. The time text ends in spaces with
            ' no line break, so the staff field follows on the same line.
            If mvHideTimeMark = "Y" Or mvHideTimeMark = "C" Then
                .CtlText = "收款人員: " & FixLenLeft(mvUserID, 6) & vbCrLf
            ElseIf vBillTime = "" Then
                If msPrintCheckNoNo <> "Y" Then
                    .CtlText = _T("單號") & ":" & vChkNoPrintCheck & vbCrLf
                End If

                If mvPrintCheckNoTime <> "Y" Then
                    .CtlText = _T("印單時間") & ":" & Format(Now(), "HH:mm") & "   "
                End If
                .CtlText = _T("人員") & ":" & FixLenLeft(mvUserID, 6) & vbCrLf
            Else
                If msPrintCheckNoNo <> "Y" Then
                    .CtlText = _T("單號") & ":" & vChkNoPrintCheck & " " & mvPayTypeDscp & "" & vRePrintFlag & vbCrLf
                End If

                If mvPrintCheckNoTime <> "Y" Then
                    .CtlText = _T("印單") & ":" & Format(Now(), "HH:mm") & "   "
                End If
                .CtlText = _T("收款") & ":" & FixLenLeft(mvUserID, 6) & vbCrLf
            End If


            ' The first ORDERH row's remark is printed one size larger, and the font is then set
            ' back to the header size.
            If msPrintCheckHRemark = "Y" Then
                .FontSize = miPrintCheckFontSize + 1

                vSQL = "SELECT *"
                vSQL = vSQL & " FROM " & "ORDERH h "
                vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)
                vSQL = vSQL & " order by OrderPID"

                rsOrderH = goFC.Execute(vSQL, 0)
                If Not rsOrderH.EOF Then
                    vDscp = rsOrderH("Remark") & ""
                    .CtlText = vDscp & vbCrLf
                End If
                .FontSize = miPrintCheckFontSize - 1


            End If

            ' A customer number of 13 or more characters on a check with a pay type is masked down
            ' to its last four: "1234567890123456" prints as "[XXXX-XXXX-XXXX-3456]". Shorter
            ' numbers, or checks without a pay type, print in full.
            If vCustNo <> "" Then
                If Len(vCustNo) >= 13 And (vPayType <> "") Then
                    .CtlText = "[XXXX-XXXX-XXXX-" & Mid(CStr(vCustNo), Len(vCustNo) - 3, 4) & "]" & vbCrLf

                Else
                    .CtlText = "[" & vCustNo & "]" & vbCrLf
                End If
            End If
            .FontBold = False

            Dim vBonusAmt As Decimal = 0
            vOrderCustName = ""
            vPrintCheckDscp1 = ""


            ' Without a VIP number, only the guest count is printed, and only when it is positive.
            ' With a VIP number, the guest count and the VIP number share one line, and the Cust
            ' name is added when msPrintCheckVipName is "Y". Points print when gdVIPPointRate is
            ' positive or mvInvPrintPoint is "Y", but only if the Cust row was found, because the
            ' same recordset is read again.
            If mvVIPNo = "" Then
                If Val(mvCustTotal) > 0 Then
                    vData2 = _T("客數") & ":" & mvCustTotal
                    .Paragraph = vData2
                End If
            Else
                vSQL = "Select CustNo, CustName, TBonusAmt, Tel1, BillAddr1, BillAddr2, TPoint "
                vSQL = vSQL & " From " & "Cust"
                vSQL = vSQL & " Where CustNo = " & QuotStr(mvVIPNo)
                rsOrderH = goFC.Execute(vSQL, 0)
                If Not rsOrderH.EOF Then
                    vOrderCustName = rsOrderH("CustName") & ""
                    vBonusAmt = Val(rsOrderH("TBonusAmt") & "")
                    vPrintCheckDscp1 = rsOrderH("Tel1") & "." & rsOrderH("BillAddr1") & rsOrderH("BillAddr2")
                End If

                If msPrintCheckVipName = "Y" Then
                    If Val(mvCustTotal) > 0 Then
                        vData2 = _T("客數") & ":" & mvCustTotal & " (VIP: " & mvVIPNo & " " & vOrderCustName & ")"
                    Else
                        vData2 = "(VIP: " & mvVIPNo & " " & vOrderCustName & ")"
                    End If
                Else
                    If Val(mvCustTotal) > 0 Then
                        vData2 = _T("客數") & ":" & mvCustTotal & " (VIP:" & mvVIPNo & ")"
                    Else
                        vData2 = "(VIP:" & mvVIPNo & ")"
                    End If
                End If
                .Paragraph = vData2
                If Val(gdVIPPointRate) > 0 Or mvInvPrintPoint = "Y" Then
                    If Not rsOrderH.EOF Then
                        vData2 = _T("累積點數") & ": " & rsOrderH("TPoint") & ""
                        .Paragraph = vData2
                    End If
                End If
            End If

            ' The invoice numbers print for billed checks with the invoice setting on, followed by
            ' the C/N parts when any are non-empty.
            If vBillTime <> "" And msPrintCheckInvNo = "Y" Then
                vData2 = _T("發票號碼") & ": " & vInvNo
                If vCNNo <> "" Then vData2 = vData2 & " C/N:" & vCNNo
                vsp.Paragraph = vData2
            End If
            If gvCustApp = "XCLA" Then
                If vBillTime <> "" And vCarrierNo <> "" Then
                    vData2 = _T("載具號碼") & ": " & vCarrierNo
                    vsp.Paragraph = vData2
                End If
            End If

            ' The column header uses a left-aligned name, a centered quantity and a right-aligned
            ' amount. It is drawn between two full-width rules with no table border.
            vTempS = "<2150#^650#>880"
            .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, .CurrentY)
            .TableBorder = tbNone
            vData2 = "      " & _T("品名") & "#" & _T("數量") & "#" & _T("金額") & ";"
            .AddTable(vTempS, "", vData2)

            .FontBold = False
            .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, .CurrentY)
            .CurrentY = .CurrentY + 100

        End With

        ' Running totals for the item loop. vTemp1 collects deductions moved to the payment area,
        ' vDiscTotal other deductions, vPreCollectAmt "NI" rows and vVIPDiscPrice deposit
        ' deductions. vCount counts items for the optional count line.
        vTemp1 = 0
        Dim vDiscTotal As Decimal = 0
        Dim vPreCollectAmt As Decimal = 0


        vsp.FontSize = miPrintCheckFontSize

        vsp.TableBorder = tbNone

        ' Item rows use slightly different widths from the header, and the first column has no
        ' alignment prefix.
        vTempS = "2120#^650#>910"


        vVIPDiscPrice = 0
        vCount = 0
        vNTAmt = 0
        vPrintCheckFreeTotal = 0

        ' When msPrintCheckGroupND is "Y", flagged rows are held back: iArr1 takes ND rows, with
        ' their amounts in vPrintQty1, and iArr2 takes negative rows that have no RefKPType. Both
        ' lists print after the main list, and vPrintQty sums the rows printed directly. iCount1
        ' and iCount track the list sizes.
        Dim iArr1 As New List(Of String)
        Dim iArr2 As New List(Of String)
        iCount1 = 0
        iCount = 0

        xMarkND = False
        xMarkNI = False
        vPrintQty = 0
        vPrintQty1 = 0

        Dim vboolND As Boolean = False
        Dim vND_Remark As String = ""
        vShipTerm = ""
        vShipAddr = ""
        Dim vDrinkAmt As Decimal = 0
        ' Each item row is filtered, relabelled and possibly re-priced, added to the running
        ' totals, then printed or held back. A GoTo Loop1 drops the row without printing it.
        While Not rs.EOF


            xMarkND = False
            xMarkNI = False
            xItemName = rs("ItemName") & ""
            xItemType = rs("ItemType") & ""
            xPriceCap = rs("PriceCap") & ""
            xPrice1 = Val(rs("Price") & "")
            xTypeNo = Val(rs("TypeNo") & "")
            xQty = Val(rs("Qty") & "")
            xAmt1 = Val(rs("Amt") & "")
            xOrderPID = rs("OrderPID") & ""
            xServType = rs("ServType") & ""
            xRefKPType = rs("RefKPType") & ""
            vRemark = rs("ItemName") & ""
            ' With "NR", DelMark holds a deleted quantity. It is subtracted and the amount is
            ' rebuilt from the price: Qty 3, DelMark 1 and Price 80 give Qty 2 and Amt 160.
            If msPrintCheckSort = "NR" Then
                xDelMark = rs("DelMark") & ""
                If ValFS(xDelMark) > 0 Then
                    xQty = xQty - ValFS(xDelMark)
                    xAmt1 = xQty * xPrice1
                End If
            End If

            ' For names ending in ")", a PriceCap equal to either of the two captions is cleared,
            ' so those names get no "-cap" suffix below.
            If xItemName.EndsWith(")") Then
                Select Case xPriceCap
                    Case _T("例"), _T("小")
                        xPriceCap = ""
                End Select
            End If
            vData = xItemName
            ' The service type is shown in brackets unless mvChkNoServType is "Y" or the first two
            ' characters of vOrders match one of the three captions. Those three cases are left
            ' empty on purpose.
            If xServType <> "" Then
                If mvChkNoServType <> "Y" Then
                    Select Case Mid(vOrders, 1, 2)  ''是否顯示 服务人員
                        Case _T("外賣")
                        Case _T("外帶")
                        Case _T("外送")
                        Case Else
                            vData = vData & "[" & xServType & "]"
                    End Select
                End If
            End If

            ' A trailing "*" marks rows with TypeNo 100 or more or item type "ND". For "XCLA",
            ' "**" also marks rows with quantity 2 or more.
            If ValFS(xTypeNo) >= 100 Or xItemType = "ND" Then
                vData = vData & "*"
            End If

            If gvCustApp = "XCLA" And xQty >= 2 Then
                vData = vData & "**"
            End If

            ' A row from a different OrderPID, which happens with merged tables, first prints a
            ' separator row naming that table, and mvOrderPID then follows it. Because rows come
            ' ordered by OrderPID, each merged table gets one separator.
            If xOrderPID <> mvOrderPID Then
                vData2 = " ." & _T("併單桌") & ":" & xOrderPID & ".##;"
                vsp.AddTable(vTempS, "", vData2)
                mvOrderPID = xOrderPID
            End If
            ' Zero-quantity rows print nothing and add to no total, but they have already moved
            ' the merged-table marker above.
            If xQty = 0 Then

            Else
                If xAmt1 = 0 And RightFS(xItemName, 2) = ".." Then
                    ' Every GoTo Loop1 drops the row completely: no line is printed and it adds
                    ' nothing to vCount, vDrinkAmt, vPreCollectAmt, vDiscTotal or the free total.
                    GoTo Loop1
                End If
                ' Other fixed skips: zero-amount TypeNo 999 rows for apps starting "LY9", TypeNo
                ' 999 rows with RefKPType "T" when msPrintSlipNoT is "Y", and one fixed item name
                ' for "T2".
                If LeftFS(gvCustApp, 3) = "LY9" Then
                    If xAmt1 = 0 And ValFS(xTypeNo) = 999 Then
                        GoTo Loop1
                    End If
                End If
                If msPrintSlipNoT = "Y" Then
                    If xRefKPType = "T" And ValFS(xTypeNo) = 999 Then
                        GoTo Loop1
                    End If
                End If
                If gvCustApp = "T2" Then
                    If xItemName = "訂單提貨" Then
                        GoTo Loop1
                    End If
                End If

                ' msPrintCheckSkip shapes each item type. "Y" hides zero-amount rows and
                ' positive-priced "^" rows. "S" reads a price placed after "*" in the name. "F"
                ' hides zero-amount rows. Types S2, S3 and SX are indented with " -", and A1, T1,
                ' AN and TN are wrapped in parentheses.
                Select Case xItemType
                    Case "S1", "SN"
                        Select Case msPrintCheckSkip
                            Case "Y"
                                ' With "Y", an S1 or SN row with zero price takes its price from
                                ' the MenuItem Remark read as a number, when that number is
                                ' positive. Remark "50" with Qty 2 gives Price 50 and Amt 100.
                                ' Rows are printed even when no price is found.
                                If xPrice1 = 0 Then
                                    vBonusPrice = 0

                                    vSQL = "Select Remark From MenuItem"
                                    vSQL = vSQL & " Where ItemName = " & QuotStr(xItemName)
                                    vSQL = vSQL & "   And TypeNo = " & ValFS(xTypeNo)
                                    rsOrderH = goFC.Execute(vSQL, 0)
                                    If Not rsOrderH.EOF Then
                                        vBonusPrice = Val(rsOrderH("Remark") & "")
                                        If vBonusPrice > 0 Then
                                            xPrice1 = CDec(vBonusPrice)
                                            xAmt1 = xPrice1 * xQty
                                        End If
                                    End If

                                End If
                            Case "S"
                                ' The text after the first "*" becomes the price and the text
                                ' before it the printed name. "Rice*30" with Qty 2 prints "Rice"
                                ' at 60. A "*" in first position, or no "*", leaves S1 and SN rows
                                ' unchanged.
                                vBonusPrice = InStr(1, xItemName, "*")
                                If (vBonusPrice > 1) Then
                                    vData = Mid(xItemName, 1, vBonusPrice - 1)
                                    xPrice1 = Val(Mid(xItemName, vBonusPrice + 1))
                                    xAmt1 = xPrice1 * xQty
                                End If
                            Case "F"
                                If xAmt1 = 0 Then
                                    GoTo Loop1
                                End If
                        End Select
                    Case "S2", "S3", "SX" '' 菜色多+1  ''當作單點處理不併總數
                        Select Case msPrintCheckSkip
                            Case "Y"
                                ' Under "Y", zero-amount add-ons and positive-priced "^" add-ons
                                ' are hidden, and the rest are indented. Under "S", add-ons
                                ' without a usable "*" price are dropped entirely.
                                If xAmt1 = 0 Then
                                    GoTo Loop1
                                End If
                                If xPrice1 > 0 And Mid(xItemName, 1, 1) = "^" Then
                                    GoTo Loop1
                                End If
                                vData = " -" & vData
                            Case "S"
                                vBonusPrice = InStr(1, xItemName, "*")
                                If (vBonusPrice > 1) Then
                                    vData = Mid(xItemName, 1, vBonusPrice - 1)
                                    xPrice1 = Val(Mid(xItemName, vBonusPrice + 1))
                                    xAmt1 = xPrice1 * xQty
                                Else
                                    GoTo Loop1
                                End If
                            Case "F"
                                If xAmt1 = 0 Then
                                    GoTo Loop1
                                End If
                            Case Else
                                vData = " -" & vData
                        End Select

                        ' Rows with a non-negative price add their quantity to vCount. The
                        ' exceptions are TypeNo 0 or 999 for apps starting "LY", and TypeNo 999
                        ' with RefKPType "T" for other apps. The same rule is repeated for the
                        ' default item types below.
                        If xPrice1 >= 0 Then
                            If LeftFS(gvCustApp, 2) = "LY" Then
                                If ValFS(xTypeNo) = 0 Or ValFS(xTypeNo) = 999 Then

                                Else
                                    vCount = vCount + xQty     ''  單點數量
                                End If
                            Else
                                If xRefKPType = "T" And ValFS(xTypeNo) = 999 Then

                                Else
                                    vCount = vCount + xQty     ''  單點數量
                                End If

                            End If
                        End If
                    ' Under "S", a name without a usable "*" is dropped when its amount is zero or
                    ' it starts with "^", whatever its price. These types never add to vCount.
                    Case "A1", "T1", "AN", "TN"
                        Select Case msPrintCheckSkip
                            Case "S"
                                vBonusPrice = InStr(1, xItemName, "*")
                                If (vBonusPrice > 1) Then
                                    vData = Mid(xItemName, 1, vBonusPrice - 1)
                                    xPrice1 = Val(Mid(xItemName, vBonusPrice + 1))
                                    xAmt1 = xPrice1 * xQty
                                Else
                                    If xAmt1 = 0 Then
                                        GoTo Loop1
                                    End If
                                    If Mid(xItemName, 1, 1) = "^" Then
                                        GoTo Loop1
                                    End If
                                End If
                            Case "Y"
                                If xAmt1 = 0 Then
                                    GoTo Loop1
                                End If
                                If xPrice1 > 0 And Mid(xItemName, 1, 1) = "^" Then
                                    GoTo Loop1
                                End If
                            Case "F"
                                If xAmt1 = 0 Then
                                    GoTo Loop1
                                End If
                            Case Else
                        End Select

                        vData = "(" & vData & ")"
                    ' "NT" amounts go into vNTAmt whatever their sign. The quantity counts only
                    ' when the price is not negative.
                    Case "NT"
                        vNTAmt = vNTAmt + xAmt1
                        If xPrice1 >= 0 Then
                            vCount = vCount + xQty
                        End If

                    Case Else
                        Select Case msPrintCheckSkip
                            Case "F"
                                If xAmt1 = 0 Then
                                    GoTo Loop1
                                End If
                        End Select
                        If xPrice1 >= 0 Then
                            If LeftFS(gvCustApp, 2) = "LY" Then
                                If ValFS(xTypeNo) = 0 Or ValFS(xTypeNo) = 999 Then

                                Else
                                    vCount = vCount + xQty
                                End If

                            Else
                                If xRefKPType = "T" And ValFS(xTypeNo) = 999 Then

                                Else
                                    vCount = vCount + xQty
                                End If

                            End If

                        End If
                End Select

                ' vDrinkAmt collects every row whose RefKPType starts with "B", negative ones
                ' included, and feeds the "SMY" split after the totals.
                If LeftFS(xRefKPType, 1) = "B" Then
                    vDrinkAmt = vDrinkAmt + xAmt1
                End If

                vDscp = ""
                ' Negative-price rows are deductions. The deposit item goes only into
                ' vVIPDiscPrice and is never listed. With msPrintCheckDeductPay "Y", deductions
                ' without RefKPType move to vTemp1 and subtract their quantity from vCount. With
                ' mvChkNoDeductDetail "Y", they are summed but not listed. Otherwise they are
                ' summed and printed with their remark. The one excluded name never counts toward
                ' vDiscTotal.
                If xPrice1 < 0 Then
                    If xItemName = _T("訂金抵扣") Then
                        vVIPDiscPrice = vVIPDiscPrice + Val(xAmt1)
                        GoTo Loop1
                    End If

                    If msPrintCheckDeductPay = "Y" Then
                        If xItemName <> _T("支出") Then
                            If xRefKPType = "" Then

                                vTemp1 = vTemp1 + Val(xAmt1)   ''抵產品點數後先印在付款內
                                vCount = vCount - xQty
                                GoTo Loop1

                            End If
                        End If
                    End If

                    If mvChkNoDeductDetail = "Y" Then
                        If xItemName <> _T("支出") Then
                            vDiscTotal = vDiscTotal + Val(xAmt1)
                            GoTo Loop1
                        End If
                    End If

                    ' Grouped rows have no single remark, so the remarks of all matching rows for
                    ' this table, name and price are joined in entry order, with no separator.
                    If msPrintCheckSort = "Y" Then
                        If xItemName <> _T("支出") Then
                            vDiscTotal = vDiscTotal + Val(xAmt1)   ''  依項目排序列印時，折扣額需加總
                        End If
                        vSQL = "Select Remark, Amt "
                        vSQL = vSQL & " From " & "ORDERI"
                        vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo)
                        vSQL = vSQL & "   AND OrderPID = " & QuotStr(xOrderPID)
                        vSQL = vSQL & "   AND ItemName = " & QuotStr(xItemName)
                        vSQL = vSQL & "   AND Price = " & Val(xPrice1)
                        vSQL = vSQL & " order by OrderTime"

                        rsOrderH = goFC.Execute(vSQL, 0)
                        While Not rsOrderH.EOF
                            vDscp = vDscp & rsOrderH("Remark")
                            rsOrderH.MoveNext()
                        End While
                    Else
                        If xItemName <> _T("支出") Then
                            vDiscTotal = vDiscTotal + xAmt1
                        End If

                        vDscp = rs("Remark") & ""
                    End If

                Else
                    If xRefKPType = "NI" Then
                        vPreCollectAmt = vPreCollectAmt + xAmt1
                    End If

                    ' Under grouping, the remarks of the underlying positive-quantity rows are
                    ' joined with "/". Rows whose DelMark equals their Qty are skipped: remarks
                    ' "A" and "B" give "A/B". Raw rows use their own Remark.
                    If msPrintCheckItemRemark = "Y" Then
                        If msPrintCheckSort = "Y" Then
                            vDscp = ""
                            vSQL = "Select Qty, DelMark , Remark "
                            vSQL = vSQL & " From " & "ORDERI"
                            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo)
                            vSQL = vSQL & "   AND OrderPID = " & QuotStr(xOrderPID)
                            vSQL = vSQL & "   AND ItemName = " & QuotStr(xItemName)
                            vSQL = vSQL & "   AND TypeNo = " & ValFS(xTypeNo)
                            vSQL = vSQL & "   AND Price = " & ValFS(xPrice1)
                            vSQL = vSQL & "   AND Qty > 0 "
                            rsOrderH = goFC.Execute(vSQL, 0)
                            While Not rsOrderH.EOF
                                xQty1 = ValFS(rsOrderH("Qty") & "")
                                xDelMarkQty = Val(rsOrderH("DelMark") & "")
                                If xQty1 = xDelMarkQty Then
                                Else
                                    If vDscp = "" Then
                                        vDscp = rsOrderH("Remark") & ""
                                    Else
                                        vDscp = vDscp & "/" & rsOrderH("Remark")
                                    End If
                                End If
                                rsOrderH.MoveNext()
                            End While
                        Else
                            vDscp = rs("Remark") & ""
                        End If


                    End If
                End If

                ' The fixed ND item's remark, from its fourth character on, is later used as the
                ' PO_H order number for the delivery address: "ND:PO123" gives "PO123".
                If xItemName = "ND點單" Then   ''點配
                    vboolND = True
                    vND_Remark = Mid(vDscp, 4)
                End If

                ' A row with a positive price but zero amount is worth quantity times price in the
                ' free total: 2 at 60 adds 120.
                If mvPrintCheckFreeTotal = "Y" Then
                    If xPrice1 > 0 And xAmt1 = 0 Then
                        vPrintCheckFreeTotal = vPrintCheckFreeTotal + xQty * xPrice1

                    End If
                End If

                ' The row text is "name#qty#amount;". A PriceCap equal to the caption checked here
                ' shows the unit price in parentheses; any other PriceCap is joined to the name
                ' with "-".
                vData2 = ""
                If xPriceCap = "" Then
                    vData2 = vData2 & vData & "#"
                Else
                    If xPriceCap = _T("時價") Then
                        vData2 = vData2 & vData & "(" & xPrice1 & ")" & "#"
                    Else
                        vData2 = vData2 & vData & "-" & xPriceCap & "#"
                    End If
                End If
                vData2 = vData2 & xQty & "#"
                vData2 = vData2 & xAmt1 & ";"

                ' When grouping is on, ND-type rows, by TypeNo, item type or a "*ND" name ending,
                ' are held in iArr1, and their amounts go to vPrintQty1 instead of vPrintQty.
                If msPrintCheckGroupND = "Y" Then
                    If ValFS(xTypeNo) >= 100 Or xItemType = "ND" Then
                        xMarkND = True
                    End If
                    If RightFS(xItemName, 3) = "*ND" Then
                        xMarkND = True
                    End If

                    ' A negative row without RefKPType goes to iArr2 even if it also matched the
                    ' ND tests, and it adds nothing to either subtotal.
                    If xPrice1 < 0 And xRefKPType = "" Then
                        xMarkND = False
                        xMarkNI = True
                    End If

                    If xMarkND = True Then
                        iCount1 = iCount1 + 1
                        iArr1.Add(vData2)
                        vPrintQty1 = vPrintQty1 + xAmt1  '' 將小計拉出
                        GoTo Loop1
                    End If
                    If xMarkNI = True Then
                        iCount = iCount + 1
                        iArr2.Add(vData2)
                        GoTo Loop1
                    End If

                    vPrintQty = vPrintQty + xAmt1   '' 將項目累計
                End If
                ' The remark, when there is one, goes on its own full-width row in brackets under
                ' the item.
                vsp.AddTable(vTempS, "", vData2)
                If vDscp <> "" Then
                    vsp.AddTable("3600", "", "  [" & vDscp & "]")
                End If
            End If
Loop1:
            rs.MoveNext()
        End While


        ' When anything was held back, the main list closes with a subtotal of the directly
        ' printed rows. The ND rows follow with their own subtotal, then the deductions with no
        ' subtotal. Main rows of 300 and 200 plus an ND row of 150 give subtotals of 500 and 150.
        If iCount1 + iCount > 0 Then

            vsp.DrawLine(mvXLT + 1000, vsp.CurrentY, mvXLT + mvWidth - 200, vsp.CurrentY) '' 為了對齊金額與上方之點數
            vData2 = _T("小計: ") & vPrintQty & "  ;"
            vsp.AddTable(">3600;", "", vData2)
        End If

        If iCount1 > 0 Then
            For jjj = 0 To iCount1 - 1
                vData2 = iArr1(jjj)
                vsp.AddTable(vTempS, "", vData2)
            Next
            vsp.DrawLine(mvXLT + 1000, vsp.CurrentY, mvXLT + mvWidth - 200, vsp.CurrentY) '' 為了對齊金額與上方之點數（合併項目求出小計）
            vData2 = _T("小計: ") & vPrintQty1 & "  ;"
            vsp.AddTable(">3600;", "", vData2)
        End If
        If iCount > 0 Then
            For jjj = 0 To iCount - 1
                vData2 = iArr2(jjj)
                vsp.AddTable(vTempS, "", vData2)
            Next
        End If
        vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + mvWidth, vsp.CurrentY)

        ' The item count line uses vCount, so its rules follow the counting steps in the loop.
        If GetSetting("AP7", "WS", "chkCountItem", "") = "Y" Then
            vData2 = "<" & _T("合計") & ":" & vCount & _T("份") & ">"
            vsp.Paragraph = vData2
        End If

        Dim vZeroFree As String = ""
        If GetSetting("AP7", "KP", "CheckFreeRemark", "") = "Y" Then           ''招待商品名稱/備註
            vZeroFree = "Y"
        End If
        ' Free rows are listed here only for grouped sorting with skip setting other than "F",
        ' because that is the query that left them out. They are grouped, and also grouped by
        ' remark when CheckFreeRemark is "Y". Each line shows the remark, or the default caption
        ' when the remark is empty. The value is quantity times price, added to the free total and
        ' shown in parentheses when positive.
        If msPrintCheckSort = "Y" And msPrintCheckSkip <> "F" Then
            If vZeroFree = "Y" Then       ''招待商品名稱/備註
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
            rs = goFC.Execute(vSQL, 0)
            While Not rs.EOF
                xItemName = rs("ItemName") & ""

                xPriceCap = rs("PriceCap") & ""
                xQty = Val(rs("Qty") & "")
                xPrice1 = Val(rs("Price") & "")
                xAmt = xQty * xPrice1
                If mvPrintCheckFreeTotal = "Y" Then
                    vPrintCheckFreeTotal = vPrintCheckFreeTotal + xAmt
                End If


                If vZeroFree = "Y" Then           ''招待商品名稱/備註
                    vSlipRemark = rs("Remark") & ""
                Else
                    vSlipRemark = ""
                End If
                If vSlipRemark = "" Then
                    vCaption = _T("招待")
                Else
                    vCaption = vSlipRemark
                End If


                If xQty = 0 Then GoTo Loop1b
                ' mvPrintCheckNoFreeAmt only hides the value on this line; the free total has
                ' already counted it.
                If mvPrintCheckNoFreeAmt = "Y" Then
                    xAmt = 0
                End If

                vData2 = ""
                If xPriceCap = "" Then
                    vData2 = vData2 & xItemName
                Else
                    vData2 = vData2 & xItemName & "-" & xPriceCap
                End If

                If xAmt > 0 Then
                    vData2 = vData2 & "(" & xAmt & ")" & "#"
                Else
                    vData2 = vData2 & "#"
                End If

                vData2 = vData2 & xQty & "#"
                vData2 = vData2 & vCaption & ";"
                vsp.AddTable(vTempS, "", vData2)

Loop1b:
                rs.MoveNext()

            End While

        End If

        ' The totals block uses two right-aligned columns: caption and amount.
        vsp.CurrentY = vsp.CurrentY + 100
        vsp.FontSize = 14
        vsp.FontBold = True
        vsp.TableBorder = tbNone
        vsp.TextAlign = taCenterBaseline
        vTempS = ">1800#>1700;"
        ' "NI" amounts are printed and then removed from xTotal, so the order amount excludes
        ' them, while the optional grand total adds them back. OrderAmt 1000 with 200 in "NI"
        ' shows 800.
        If vPreCollectAmt <> 0 Then
            vData2 = _T("預代收") & ":#" & Format(vPreCollectAmt, gAmtFmt) & _T("元") & ";"
            vsp.AddTable(vTempS, "", vData2, "", "", True)
            xTotal = xTotal - vPreCollectAmt     '' 預代收要先減金額
        End If

        If vPrintCheckFreeTotal > 0 Then
            vData2 = _T("招待額") & ":#" & Format(vPrintCheckFreeTotal, gAmtFmt) & _T("元") & ";"
            vsp.AddTable(vTempS, "", vData2, "", "", True)
        End If


        ' With any deduction or deposit, the amount shown is xTotal minus vDiscTotal minus
        ' vVIPDiscPrice. With xTotal 900, vDiscTotal -100 and no deposit it shows 1000.
        If vDiscTotal + vVIPDiscPrice <> 0 Then

            vData2 = _T("消費額") & ":#" & Format(xTotal - vDiscTotal - vVIPDiscPrice, gAmtFmt) & _T("元") & ";"    '消费金额
            vsp.AddTable(vTempS, "", vData2, "", "", True)
        Else
            vData2 = _T("消費額") & ":#" & Format(xTotal, gAmtFmt) & _T("元") & ";"     ''消费金额
            vsp.AddTable(vTempS, "", vData2, "", "", True)

        End If

        If Val(xService) > 0 Then

            vData2 = mvPrintCheckServiceCap & ":" & "#" & Format(xService, gAmtFmt) & _T("元") & ";"    ''服务费
            vsp.AddTable(vTempS, "", vData2, "", "", True)
        End If

        ' A positive discount prints as a negative amount. Its caption is the plain label when
        ' chkNoDiscountNote is "Y" or the check Remark is empty. A Remark longer than three
        ' characters is shown alone in parentheses; a shorter one follows the label.
        If Val(k) > 0 Then
            If GetSetting("AP7", "KP", "chkNoDiscountNote", "") = "Y" Then
                vData2 = _T("折扣") & ":#-" & Format(k, gAmtFmt) & _T("元") & ";"
            Else
                If Len(vDscp2) > 3 Then
                    vData2 = "(" & vDscp2 & ")#-" & Format(k, gAmtFmt) & _T("元") & ";"
                ElseIf vDscp2 = "" Then
                    vData2 = _T("折扣") & ":#-" & Format(k, gAmtFmt) & _T("元") & ";"
                Else

                    vData2 = _T("折扣") & ":(" & vDscp2 & ")#-" & Format(k, gAmtFmt) & _T("元") & ";"
                End If
            End If

            vsp.AddTable(vTempS, "", vData2, "", "", True)
        End If

        ' A negative k prints its absolute value under a separate caption: -50 shows 50.
        If Val(k) < 0 Then
            vData2 = _T("會員調價") & ":#" & Format(k * -1, gAmtFmt) & _T("元") & ";"
            vsp.AddTable(vTempS, "", vData2, "", "", True)
        End If

        ' The grand total is xTotal + vPreCollectAmt - k - vDiscTotal - vVIPDiscPrice + service,
        ' drawn in a box. With 800, 200, 50, -100, 0 and 80 it gives 1130.
        If GetSetting("AP7", "KP", "chkPrintSalesTotal", "") = "Y" Then
            vData2 = "  " & _T("合計") & ":#" & Format(xTotal + vPreCollectAmt - k - vDiscTotal - vVIPDiscPrice + xService, gAmtFmt) & _T("元") & ";"
            vsp.TableBorder = tbBoxOut
            vsp.AddTable(vTempS, "", vData2, "", "", True)
            vsp.TableBorder = tbNone
        End If

        If vDiscTotal <> 0 Then
            vData2 = _T("抵扣額") & ":#" & Format(vDiscTotal, gAmtFmt) & _T("元") & ";"
            vsp.AddTable(vTempS, "", vData2, "", "", True)
        End If

        If vVIPDiscPrice <> 0 Then
            vData2 = _T("訂金抵扣") & ":#" & Format(vVIPDiscPrice, gAmtFmt) & _T("元") & ";"
            vsp.AddTable(vTempS, "", vData2, "", "", True)
        End If
        ' The tax line uses mvTaxCap as its whole caption and prints only when the tax is
        ' positive.
        If Val(i) > 0 Then
            vData2 = mvTaxCap & "#" & Format(i, gAmtFmt) & _T("元") & ";"    ''稅
            vsp.AddTable(vTempS, "", vData2, "", "", True)
        End If

        If Val(vVIPTotalAmt) <> 0 Then
            vData2 = gvDeductAmtCap & "#-" & Format(vVIPTotalAmt, gAmtFmt) & _T("元") & ";"
            vsp.AddTable(vTempS, "", vData2, "", "", True)
            If gvCustCheckType = "4" Then

            End If
        End If

        If vOrders = _T("會員加值") Then

            If gvCustCheckType = "4" Then
            End If


        End If

        ' The boxed check amount always prints, and it comes straight from CheckAmt, not from the
        ' lines above it.
        vsp.TableBorder = tbBoxOut
        vData2 = _T("結帳額") & ":#" & Format(xCheckAmt, gAmtFmt) & _T("元") & ";"    ''結帳額
        vsp.AddTable(vTempS, "", vData2, "", "", True)
        vsp.TableBorder = tbNone
        If gvCustApp = "SMY" Then
            vsp.FontSize = 12
            vsp.CurrentY = vsp.CurrentY + 50
            ' Meal amount is check amount minus the vDrinkAmt rows minus service. For example, 1100 - 300
            ' - 100 gives 700.
            vData2 = _T("餐費") & ": " & Format(xCheckAmt - vDrinkAmt - xService, gAmtFmt) & _T("元")
            vsp.Paragraph = vData2
            vData2 = _T("酒水") & ": " & Format(vDrinkAmt, gAmtFmt) & _T("元")
            vsp.Paragraph = vData2
            vData2 = _T("服務費") & ": " & Format(xService, gAmtFmt) & _T("元")
            vsp.Paragraph = vData2
        End If

        ' The taxable part is the check amount minus vNTAmt, so 1000 and 150 show 850. Both values
        ' print unformatted.
        If mvPrintCheckNTAmt = "Y" Then
            vData2 = _T("免稅金額") & ": " & vNTAmt & ", " & _T("應稅") & ": " & (xCheckAmt - vNTAmt)
            vsp.FontSize = 11
            vsp.CurrentX = mvXLT + 50
            vsp.CurrentY = vsp.CurrentY + 50
            vsp.Paragraph = vData2
        End If

        ' When any deduction was moved to vTemp1, the deductions are read again from ORDERI and
        ' summed per item name, so each name prints once in parentheses.
        If vTemp1 <> 0 Then
            vSQL = "SELECT  i.ItemName"
            vSQL = vSQL & "  , Sum(Amt) as Amt "
            vSQL = vSQL & " FROM ORDERI i "
            vSQL = vSQL & " WHERE i.RefCheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & "   AND (i.Price < 0 ) "
            vSQL = vSQL & "   AND (i.refkptype = ''  ) "  '' 金額母數為 0 或空白時才顯示，因點值卷可能沒有儲值基數
            vSQL = vSQL & "   AND i.itemname <>  " & QuotStr(_T("支出"))
            vSQL = vSQL & " GROUP BY i.ItemName"
            vSQL = vSQL & " ORDER BY i.ItemName"
            rs = goFC.Execute(vSQL, 0)
            vsp.FontSize = 11
            vsp.CurrentX = mvXLT + 50
            vsp.CurrentY = vsp.CurrentY + 50
            While Not rs.EOF
                vData2 = "("
                vData2 = vData2 & rs("itemname") & ":" & FormatFS(rs("Amt"), "#,##0")
                vData2 = vData2 & ")"
                vsp.Paragraph = vData2
                rs.MoveNext()
            End While

        End If

        Dim vPay1Cap As String = ""
        Dim vPay2Cap As String = ""
        Dim vPay3Cap As String = ""
        Dim vPay4Cap As String = ""
        '點值卡付法顯示方式pos金額含點卡金額，故在此直接拆成前台所設定付法列印
        vsp.FontSize = 11
        vsp.CurrentX = mvXLT + 50
        vsp.CurrentY = vsp.CurrentY + 50
        ' Column PayAmt1 is shown with vPay1Cap, PayAmt2 with vPay2Cap, and so on. Cash shows
        ' when it is non-zero, even if negative, while the other parts show only when above 0.
        If vPayType = "X" Then 'X為含點卡金額
            ' getMainPayType supplies the captions for the four parts. PayType "X" always gets the
            ' breakdown, and any other non-empty PayType gets it only with non-zero cash. Cash 200
            ' and PayAmt1 800 print "(cash:200 cap1:800 )". Cash-only and single pay types print
            ' nothing here, except the one-line form for "CYT".
            getMainPayType(vPay1Cap, vPay2Cap, vPay3Cap, vPay4Cap)
            vData2 = "("
            If vCashAmt <> 0 Then
                vData2 = vData2 & _T("現金") & ":" & Format(vCashAmt, "#,##0") & " "
            End If
            If vPayAmt1 > 0 Then
                vData2 = vData2 & vPay1Cap & ":" & Format(vPayAmt1, "#,##0") & " "
            End If
            If vPayAmt2 > 0 Then
                vData2 = vData2 & vPay2Cap & ":" & Format(vPayAmt2, "#,##0") & " "
            End If
            If vPayAmt3 > 0 Then
                vData2 = vData2 & vPay3Cap & ":" & Format(vPayAmt3, "#,##0") & " "
            End If
            If vPayAmt4 > 0 Then
                vData2 = vData2 & vPay4Cap & ":" & Format(vPayAmt4, "#,##0")
            End If
            vData2 = vData2 & ")"
            vsp.Paragraph = vData2
        ElseIf vPayType <> "" And vCashAmt <> 0 Then
            getMainPayType(vPay1Cap, vPay2Cap, vPay3Cap, vPay4Cap)
            vData2 = "("
            If vCashAmt <> 0 Then
                vData2 = vData2 & _T("現金") & ":" & Format(vCashAmt, "#,##0") & " "
            End If
            If vPayAmt1 > 0 Then
                vData2 = vData2 & vPay1Cap & ":" & Format(vPayAmt1, "#,##0") & " "
            End If
            If vPayAmt2 > 0 Then
                vData2 = vData2 & vPay2Cap & ":" & Format(vPayAmt2, "#,##0") & " "
            End If
            If vPayAmt3 > 0 Then
                vData2 = vData2 & vPay3Cap & ":" & Format(vPayAmt3, "#,##0") & " "
            End If
            If vPayAmt4 > 0 Then
                vData2 = vData2 & vPay4Cap & ":" & Format(vPayAmt4, "#,##0")
            End If
            vData2 = vData2 & ")"
            vsp.Paragraph = vData2
        Else
            Select Case gvCustApp
                Case "CYT"
                    vData2 = "(" & vPayTypeDscp & ":" & Format(xCheckAmt, "#,##0") & ")"
                    vsp.Paragraph = vData2
            End Select
        End If

        ' The change message prints only for billed checks when msPrintCheckChange is "Y" and a
        ' message was passed.
        If msPrintCheckChange = "Y" And vBillTime <> "" Then
            If pvChangeMsg = "" Then
                vChangeMsg = ""
            Else
                vChangeMsg = pvChangeMsg
            End If
            If vChangeMsg <> "" Then
                vsp.Paragraph = vChangeMsg
            End If
        End If

        vsp.FontBold = True
        vsp.TextAlign = taCenterBaseline

        vsp.FontSize = 10

        vsp.CurrentY = vsp.CurrentY + 250
        vsp.FontSize = 10

        ' The first footer remark gets an extra gap above it; each of the four prints only when
        ' non-empty.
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

        ' ORDERH rows are sorted by FileDate, so the earliest one gives the seated time. The line
        ' always prints, with only mvSlipRemark when the option is off.
        Dim vPrintCheckEntry As Object = ""

        If mvPrintCheckEnterTime = "Y" Then
            vSQL = "SELECT *"
            vSQL = vSQL & " FROM " & "ORDERH h "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo)
            vSQL = vSQL & " order by FileDate "
            '時間顯示到時分即可，但排序必須含秒數
            rsOrderH = goFC.Execute(vSQL, 0)
            If Not rsOrderH.EOF Then
                vPrintCheckEntry = "<" & _T("入座時間") & ":" & FormatFS(rsOrderH("FileDate"), "HH:mm") & ">"
            End If

        End If
        vsp.CurrentX = mvXLT + 50
        vsp.FontBold = False
        vsp.FontSize = 10
        vsp.Paragraph = vPrintCheckEntry & " " & mvSlipRemark

        ' "LYSG" prints the current time and the time 90 minutes later: 18:40 gives 20:10.
        If gvCustApp = "LYSG" Then
            vsp.Paragraph = "出單時間: " & Format(Date.Now, "HH:mm")
            vsp.Paragraph = "用餐時間: " & Format(DateAdd(DateInterval.Minute, 90, Date.Now), "HH:mm")
        End If

        ' vPrintCheckBatchKey starts at 0 and is set only here, so the card section runs exactly
        ' when gsBatchKey is non-empty.
        If gsBatchKey <> "" Then
            vPrintCheckBatchKey = 1
        End If
        If vPrintCheckBatchKey > 0 Then

            vsp.CurrentY = vsp.CurrentY + 100
            vsp.FontBold = False
            vsp.FontSize = 11

            'EDC刷卡VIP
            If GetTxnLog_VCard(mvVIPNo, pvCheckNo, vTxnMode, vCLastBalance, vCTotalBalance, vTxnData, vTxnRemark) = False Then
                ' When GetTxnLog_VCard returns False, only the VIP number and table print.
                ' Otherwise the layout depends on vTxnMode. Stored-value modes print the current
                ' and previous balance, then the remark. Point modes print the remark first, then
                ' the points. Any other mode prints vTxnData.
                vsp.Paragraph = "VIP: " & mvVIPNo & "/" & mvOrderPID
            Else
                'EMONEY 加入加點與扣點
                Select Case vTxnMode

                    Case _T("抵扣"), _T("加值"), _T("抵扣沖正"), _T("加值沖正")

                        vsp.Paragraph = _T(" 會員卡號: ") & mvVIPNo

                        vsp.Paragraph = _T(" 本期餘額: ") & vCTotalBalance
                        vsp.Paragraph = _T(" 上期餘額: ") & vCLastBalance

                        If Trim(vTxnRemark) <> "" Then
                            vsp.Paragraph = vTxnRemark
                        End If

                    Case _T("加點"), _T("扣點"), _T("加點沖正"), _T("扣點沖正")
                        vsp.Paragraph = _T(" 會員卡號: ") & mvVIPNo
                        If Trim(vTxnRemark) <> "" Then
                            vsp.Paragraph = vTxnRemark
                        End If
                        vsp.Paragraph = _T(" 本期點數: ") & vCTotalBalance
                        vsp.Paragraph = _T(" 上期點數: ") & vCLastBalance

                    Case Else
                        vsp.Paragraph = _T(" 會員卡號: ") & mvVIPNo

                        vsp.Paragraph = _T(" 交易備註: ") & vTxnData

                End Select

            End If

        End If
        ' The PrintCheckCustAddr parameter reads Cust again. When the row is missing, the four
        ' lines still print, with empty values after the captions.
        If mvVIPNo <> "" Then  ''修正不顯示會員資料
            vPrintCheckCustAddr = goFC.Param("PrintCheckCustAddr", "")

            If vPrintCheckCustAddr = "Y" Then
                Dim vCustName, vTel1, vBillAddr1, vBillAddr2, vCustRemark, vCustRemark1 As String
                vTel1 = ""
                vBillAddr1 = ""
                vBillAddr2 = ""
                vCustName = ""
                vCustRemark = ""
                vCustRemark1 = ""

                vSQL = "Select CUSTNO, CUSTNAME, Tel1 , BillAddr1 , BillAddr2, Remark, Remark1 From " & "Cust "
                vSQL = vSQL & " Where CustNo = " & QuotStr(mvVIPNo)

                rsH = goFC.Execute(vSQL, 0)
                If Not rsH.EOF Then
                    vCustName = rsH("CustName") & ""
                    vTel1 = rsH("Tel1") & ""
                    vBillAddr1 = rsH("BillAddr1") & ""
                    vBillAddr2 = rsH("BillAddr2") & ""
                    vCustRemark1 = rsH("Remark1") & ""
                    vCustRemark = rsH("Remark") & ""
                End If
                vsp.Paragraph = "."
                vsp.Paragraph = _T("客戶") & ":" & vCustName
                vsp.Paragraph = _T("電話") & ":" & vTel1
                vsp.Paragraph = _T("地址") & ":" & vBillAddr1 & "" & vBillAddr2
                vsp.Paragraph = _T("備註") & ":" & vCustRemark & "" & vCustRemark1
            End If
        End If

        ' The delivery address prints only when the PO_H ShipTerm equals the literal checked and
        ' ShipAddr is non-empty. It is split after ten characters, so a 14-character address
        ' prints as 10 and then 4.
        If vboolND Then ''ND點配
            If vND_Remark <> "" Then
                vSQL = "Select shipTerm, shipaddr From " & "PO_H "
                vSQL = vSQL & " Where orderno = " & QuotStr(vND_Remark)
                rsH = goFC.Execute(vSQL, 0)
                If Not rsH.EOF Then
                    vShipTerm = rsH("ShipTerm") & ""
                    vShipAddr = rsH("ShipAddr") & ""
                End If
            End If

            If vShipTerm = "外送" And vShipAddr <> "" Then

                vsp.CurrentY = vsp.CurrentY + 100
                vsp.FontBold = True
                vsp.FontSize = 11
                vsp.Paragraph = _T("外送地址") & ":" & Mid(vShipAddr, 1, 10)
                If Len(vShipAddr) > 10 Then
                    vsp.Paragraph = Mid(vShipAddr, 11)
                End If
            End If
        End If

        '將會員資料及消費總額一併列印
        If gvCustCheckType = "R" And (mvVIPNo <> "") Then
            ' Type "R" prints the Cust name, TPoint, a fixed note line and GoodThru, but only when
            ' the Cust row exists.
            vSQL = "Select * "
            vSQL = vSQL & " From " & "Cust"
            vSQL = vSQL & " Where CustNo = " & QuotStr(mvVIPNo)
            rsOrderH = goFC.Execute(vSQL, 0)
            If Not rsOrderH.EOF Then
                vsp.CurrentY = vsp.CurrentY + 100
                vsp.FontBold = False
                vsp.FontSize = 11
                vsp.Paragraph = " " & _T("會員名稱") & ": " & rsOrderH("CustName") & ""
                vsp.Paragraph = " " & _T("累積消費") & ": " & rsOrderH("TPoint") & ""
                vsp.Paragraph = " (" & _T("未含本次結帳金額") & ")"
                vsp.Paragraph = " " & _T("有效期限") & ": " & rsOrderH("GoodThru") & ""
            End If
        End If

        ' The eight values are reset before GetVIPDwnPayAmt is called. They are printed in two
        ' groups, followed by a signature line.
        If gvCustCheckType = "FM" And (mvVIPNo <> "") Then
            Dim vDP_MemName As String
            Dim vDP_Disc As Decimal
            Dim vDP_Usaged As Decimal
            Dim vDP_Available As Decimal
            Dim vDP_ADV_Avbl As Decimal
            Dim vDP_ADV_Unavbl As Decimal
            Dim vDP_Dedicate As Decimal
            vDP_Disc = 0
            vDP_Usaged = 0
            vDP_Available = 0
            vDP_ADV_Unavbl = 0
            vDP_ADV_Avbl = 0
            vDP_Dedicate = 0
            vDP_MemName = ""
            GetVIPDwnPayAmt(mvVIPNo, vDP_MemName, vDP_Disc, vDP_Usaged, vDP_Available, vDP_ADV_Unavbl, vDP_ADV_Avbl, vDP_Dedicate)

            vsp.CurrentY = vsp.CurrentY + 100
            vsp.FontBold = True
            vsp.FontSize = 11

            vsp.Paragraph = " " & _T("會員名稱") & ": " & vDP_MemName
            vsp.Paragraph = " " & _T("會員編號") & ": " & mvVIPNo
            vsp.Paragraph = " " & _T("儲值額度") & ": " & FormatFS(vDP_Disc, gAmtFmt)
            vsp.Paragraph = " " & _T("已用額度") & ": " & FormatFS(vDP_Usaged, gAmtFmt)
            vsp.Paragraph = " " & _T("剩餘額度") & ": " & FormatFS(vDP_Available, gAmtFmt)

            vsp.CurrentY = vsp.CurrentY + 100
            vsp.Paragraph = " " & _T("發票可開餘額") & ": " & FormatFS(vDP_ADV_Avbl, gAmtFmt)
            vsp.Paragraph = " " & _T("發票不可開餘額") & ": " & FormatFS(vDP_ADV_Unavbl, gAmtFmt)
            vsp.Paragraph = " " & _T("指定餘額") & ": " & FormatFS(vDP_Dedicate, gAmtFmt)

            vsp.CurrentY = vsp.CurrentY + 300
            vsp.Paragraph = _T("貴賓簽名") & ": _________________________"

        End If

        If (gvCustApp = "MILK") Then
            vsp.CurrentY = vsp.CurrentY + 100
            vsp.FontBold = True
            vsp.FontSize = 10
            vsp.Paragraph = "日期:" & Format(Date.Now, "yyyy/MM/dd") & " 店別:" & gStoreID
        End If

        ' EndDoc closes the document built since StartDoc. The table border is then set back to
        ' all borders because this method switched it to none.
        vsp.EndDoc()

        vsp.TableBorder = tbAllBorders
        ' In preview, a status message is shown and the form itself opens modally, so the method
        ' continues only after it closes.
        If vsp.Preview Then
            vMsg = _T("結帳單印表完成") & ".."
            lblMsg.Text = vMsg
            DoEvents()
            ShowDialog()
        End If

        DoEvents()

        ' True is set only here, after the document is complete.
        PrintCheckS1 = True
L14:
        On Error Resume Next
        Exit Function

' ErrorProc receives this method's name and the function returns False, since the result is
' assigned only after EndDoc or from a delegated routine that returned normally.
L15:
        ErrorProc("frmTM88_PrintCheckS1")
        Exit Function
        Resume Next
    End Function
End Class
