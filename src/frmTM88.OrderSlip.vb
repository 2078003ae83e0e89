' Prints an order slip for one order through the vsp print component, or hands the job to a 58 mm
' or ESC routine chosen from registry settings. PrintOrderS1 reads the ORDERH header, any linked
' tables, the table type and the ORDERI detail rows. Every query goes through poFC when the caller
' passes one and through goFC otherwise. It then builds the slip from top to bottom: caption and
' header lines, a column table of items, an item count, optional totals with service charge, fixed
' remark lines, payment and table marks, and a logo. Before each step it updates the stage tag
' vOrderPrtDate, so the error handler can log how far printing got.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB

Partial Public Class frmTM88
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns False on an early exit (printer not installed, no header row, no detail rows) and
    ''' True after EndDoc. On the 58 mm and ESC paths it returns whatever that routine returns. An
    ''' empty pvOrderTime means a full reprint: no order-time filter, no slip number and a reprint
    ''' caption. pvPaid is read only on this path; it is not passed to the other formats.
    ''' </summary>
    Function PrintOrderS1(ByVal pvOrderPID As String, ByVal pvOrderTime As String, ByVal pvPrinter As String, _
    Optional ByVal pvCopy As String = "", Optional ByVal pvOrderDate As String = "", Optional ByVal poFC As FitsConnection = Nothing, Optional ByVal pvPaid As String = "")
        'pvCopy = "", "Y"
        'pvPaid-Y/N/" "
        On Error GoTo ErrHand
        ' Set to False first, so every Exit Function before the end reports failure to the caller.
        PrintOrderS1 = False
        Dim lvOrderRS As FitsRS, lvTblRS As FitsRS
        Dim lvMsg As String = ""
        Dim vPrinter As String, vSkipPrint58mm As String, vSkipPrintESC As String
        Dim vTitle As String, vAmt As Decimal
        Dim vOrderDate As String
        Dim vServType As String
        Dim vOrderUserID As String = ""
        Dim vAutoDBX As Boolean, vIsBXTbl As Boolean, vRunPrinter As Boolean
        Dim pODSeq As Integer, pODNO As String = ""
        Dim vItemCnt As Integer, vTotQty As Integer
        Dim vItemName As String, vItemType As String, vOrderTime As String, vDelMark As String = "", vMkCopy As String
        Dim vPrice As Decimal, vQty As Decimal
        Dim vTypeNo As Integer, vTmpLine As String
        Dim vDetailFormat As String
        Dim vOrderSumAmt As Decimal, vOrderSumTotal As Decimal = 0D, vTmpMsg As String
        Dim vItemSpec As String, vRemark As String, vRefKPType As String
        Dim vCaption As String, vOrderListAll As String, vFSSEQCount As Decimal
        Dim vOrderAmtTotal As Decimal, vServAmtTotal As Decimal = 0D, vTotalAmtTotal As Decimal
        Dim vFileDate As String
        Dim vCustNo As String, vCustName As String, vTel As String
        Dim vOrderPrtDate As String
        Dim lvOrderH As ORDERH

        vPrinter = ""
        vOrderDate = ""
        If pvOrderDate <> "" Then
            vOrderDate = pvOrderDate
        End If

        ' Stage tag appended to the ErrorSave label. For example, a failure while reading a detail
        ' row is logged as frmTM88_PrintOrderS1.20, because .20 is set at the top of the item
        ' loop.
        vOrderPrtDate = ".00"
        vMkCopy = ""
        ' Copy mode for these two apps. The unsorted ORDERI query then keeps only rows with Qty >
        ' 0, and the item loop subtracts the DelMark quantity and drops lines that fall to zero.
        If gvCustApp = "STL" Or gvCustApp = "DORRALIO" Then vMkCopy = "Y"

        vPrinter = pvPrinter
        ' An empty printer argument falls back to the OrderPrinter value stored under AP7\KP in
        ' the application's registry settings.
        If vPrinter = "" Then
            vPrinter = GetSetting("AP7", "KP", "OrderPrinter", "")
        End If
        ' A missing printer is only written to the log. No message is shown and the function
        ' returns False.
        If IsPrinterInstalled(vPrinter) = False Then
            lvMsg = _T("PrintOrder印表機錯誤") & ":" & vPrinter
            WriteLog(lvMsg)
            Exit Function
        End If

        vSkipPrint58mm = ""
        vSkipPrintESC = ""
        vSkipPrint58mm = GetSetting("AP7", "KP", "PrintOrder58mm", "")
        vSkipPrintESC = GetSetting("AP7", "KP", "PrintOrderESC", "")

        ' Routing by the two flags: both Y goes to PrintOrder58mm, only 58mm goes to
        ' PrintOrder58S1, only ESC goes to PrintOrderESC. When neither flag is Y, the rest of this
        ' function draws the slip on vsp.
        If vSkipPrint58mm = "Y" Then
            vOrderPrtDate = ".00a"
            If vSkipPrintESC = "Y" Then
                vOrderPrtDate = ".00b"
                Return PrintOrder58mm(pvOrderPID, pvOrderTime, vPrinter, pvCopy, pvOrderDate, poFC)
            Else
                vOrderPrtDate = ".00c"
                Return PrintOrder58S1(pvOrderPID, pvOrderTime, vPrinter, pvCopy, pvOrderDate, poFC)
            End If
        ElseIf vSkipPrintESC = "Y" Then
            vOrderPrtDate = ".00d"
            Return PrintOrderESC(pvOrderPID, pvOrderTime, vPrinter, pvCopy, pvOrderDate, poFC)
        End If

        vOrderPrtDate = ".01"
        ' The device is set before any query or drawing, so the whole document below targets the
        ' printer that was just checked.
        vsp.Device = vPrinter

        vOrderPrtDate = ".02"
        lvOrderH = New ORDERH
        With lvOrderH
            ' Without a date the header is looked up among open orders (OPDate Is Null). With a
            ' date it is looked up by OrderDate. The same date rule is repeated in every ORDERH
            ' and ORDERI query below.
            vSQL = " SELECT *"
            vSQL = vSQL & " From ORDERH"
            If vOrderDate = "" Then
                vSQL = vSQL & " Where OPDate Is Null"
            Else
                vSQL = vSQL & " Where OrderDate = " & goFC.QuotDate(vOrderDate)
            End If
            vSQL = vSQL & "   AND OrderPID = " & QuotStr(pvOrderPID)
            If poFC Is Nothing Then
                lvOrderRS = goFC.Execute(vSQL)
            Else
                lvOrderRS = poFC.Execute(vSQL)
            End If
            ' A missing header shows a message box and returns False before anything is printed.
            If lvOrderRS.EOF Then
                lvMsg = _T("無法讀取點單資料")
                frmMsg.ShowMsg(lvMsg)
                Exit Function
            Else

                vOrderPrtDate = ".03"
                ' Header fields are copied into lvOrderH, which the header lines, the delivery
                ' check, the take-out test and CalcOrderService read later. OPDate, ServID and
                ' Remark get & "" so that a null value becomes an empty string.
                .AreaNo = CInt(lvOrderRS!AreaNo)
                .CheckNo = lvOrderRS!CheckNo
                .CustTotal = CInt(lvOrderRS!CustTotal)
                .OPDate = lvOrderRS!OPDate & ""
                .OrderDate = lvOrderRS!OrderDate
                .OrderPID = lvOrderRS!OrderPID
                .TblName = lvOrderRS!TblName
                .TblNo = CInt(lvOrderRS!TblNo)
                .TblSeq = CInt(lvOrderRS!TblSeq)
                .UserID = lvOrderRS!UserID
                .ServID = lvOrderRS!ServID & ""
                vFileDate = lvOrderRS!FileDate
                vRemark = lvOrderRS!Remark & ""
                .Remark = vRemark

                Dim lvOrderIRS As FitsRS

                ' A remark starting with the _T table-count label and a colon marks a multi-table
                ' order. Every order whose Remark is the main-table label plus this table's name
                ' is appended in area and table order. For example, remark "X:3" with linked
                ' tables A2 and A3 becomes "X:3 /A2 /A3".
                If Mid(vRemark, 1, 3) = _T("桌數") & ":" Then
                    vSQL = "SELECT TblName, OrderPID, OrderAmt "
                    vSQL = vSQL & " From OrderH "
                    If vOrderDate = "" Then
                        vSQL = vSQL & " Where OPDate Is Null"
                    Else
                        vSQL = vSQL & " Where OrderDate = " & goFC.QuotDate(vOrderDate)
                    End If
                    vSQL = vSQL & "   AND Remark = " & QuotStr(_T("主") & ":" & .TblName)
                    vSQL = vSQL & " order by areano , tblno "
                    If poFC Is Nothing Then
                        lvOrderIRS = goFC.Execute(vSQL)
                    Else
                        lvOrderIRS = poFC.Execute(vSQL)
                    End If
                    vOrderPrtDate = ".04"
                    Do While Not lvOrderIRS.EOF

                        vOrderPrtDate = ".05"
                        vRemark = vRemark & " /" & lvOrderIRS!TblName
                        lvOrderIRS.MoveNext()
                    Loop
                End If
                ' vIsBXTbl feeds only the service charge in list-all mode, where a BX table uses a
                ' fixed 15% instead of mvServiceRate.
                vIsBXTbl = False
                vSQL = "SELECT TblType From TBLINFO "
                vSQL = vSQL & " Where TblName = " & QuotStr(.TblName)
                If poFC Is Nothing Then
                    lvTblRS = goFC.Execute(vSQL)
                Else
                    lvTblRS = poFC.Execute(vSQL)
                End If
                If Not lvTblRS.EOF Then
                    If lvTblRS!TblType = "BX" Then vIsBXTbl = True
                End If

                vOrderPrtDate = ".06"

                ' In sorted mode identical lines are merged by GROUP BY with Qty and Amt summed.
                ' For example, two rows of the same item at the same OrderTime, each with Qty 1,
                ' print as one line with Qty 2. These queries return no DelMark column, which is
                ' why the item loop clears vDelMark in this mode.
                If mvChkOrderSort = "Y" Then

                    If mvSortByType = "NAME" Then
                        vSQL = "Select i.OrderTime, i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType "
                        vSQL = vSQL & " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "

                        vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
                        vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "

                        vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID)
                        If vOrderDate = "" Then
                            vSQL = vSQL & "   AND i.OPDate Is Null"
                        Else
                            vSQL = vSQL & "   AND i.OrderDate = " & QuotDate(vOrderDate)
                        End If
                        ' Items whose name ends in ".." are never printed. The third variant
                        ' writes the same rule as NOT LIKE '%..'.
                        vSQL = vSQL & "   AND Right(i.itemname, 2) <> '..' "
                        ' The empty Then branch means no time filter when listing all or
                        ' reprinting. Otherwise only the batch entered at pvOrderTime is selected.
                        If msPrintOrderListAll = "Y" Or pvOrderTime = "" Then
                        Else
                            vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime)
                        End If
                        vSQL = vSQL & " Group by i.OrderTime, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark, i.TypeNO, i.StoreID, mi.ItemNo, i.OrderUserID "
                        vSQL = vSQL & " Order By i.OrderTime, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark, i.TypeNO, i.StoreID, mi.ItemNo, i.OrderUserID "

                    ElseIf mvSortByType = "II" Then
                        ' The II variant groups by item code and returns constant Price 0 and
                        ' empty PriceCap, ItemType and StoreID. As a result, no spec is shown and
                        ' every line falls into the default item-type case.
                        vSQL = "Select i.OrderTime, i.itemcode, i.ItemName ,  i.ServType, i.RefKPType , i.Remark , 0 as Price, '' as PriceCap , '' as itemtype "
                        vSQL = vSQL & " , i.OrderUserID, '' as StoreID , Sum(Qty) as Qty , sum(Amt) as Amt "
                        vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
                        vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "

                        vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID)
                        If vOrderDate = "" Then
                            vSQL = vSQL & "   AND i.OPDate Is Null"
                        Else
                            vSQL = vSQL & "   AND i.OrderDate = " & QuotDate(vOrderDate)
                        End If
                        vSQL = vSQL & "   AND Right(i.itemname, 2) <> '..' "
                        If msPrintOrderListAll = "Y" Or pvOrderTime = "" Then
                        Else
                            vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime)
                        End If
                        vSQL = vSQL & " Group by i.OrderTime, i.itemcode, i.ItemName ,  i.ServType, i.RefKPType , i.Remark, i.OrderUserID"
                        vSQL = vSQL & " Order By i.OrderTime, i.itemcode, i.ItemName ,  i.ServType, i.RefKPType , i.Remark, i.OrderUserID"

                    Else
                        vSQL = "Select i.OrderTime, i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType "
                        vSQL = vSQL & " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
                        vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
                        vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "

                        vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID)
                        If vOrderDate = "" Then
                            vSQL = vSQL & "   AND i.OPDate Is Null"
                        Else
                            vSQL = vSQL & "   AND i.OrderDate = " & goFC.QuotDate(vOrderDate)
                        End If
                        vSQL = vSQL & "   AND not ( i.itemname like '%..' ) "
                        If msPrintOrderListAll = "Y" Or pvOrderTime = "" Then
                        Else
                            vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime)
                        End If
                        vSQL = vSQL & " Group by i.OrderTime, i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
                        vSQL = vSQL & " Order By i.OrderTime, i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
                    End If

                Else

                    ' The unsorted path reads raw ORDERI rows. A full listing is ordered by
                    ' FileDate then ListNo, so earlier batches come first; a single batch is
                    ' ordered by ListNO.
                    vSQL = " SELECT *"
                    vSQL = vSQL & " From ORDERI"
                    vSQL = vSQL & " Where OrderPID = " & QuotStr(pvOrderPID)
                    If vOrderDate = "" Then
                        vSQL = vSQL & "   AND OPDate Is Null"
                    Else
                        vSQL = vSQL & "   AND OrderDate = " & goFC.QuotDate(vOrderDate)
                    End If
                    vSQL = vSQL & "   AND not ( itemname like '%..' )  "
                    ' Copy mode drops rows with no positive quantity at the query, before the loop
                    ' subtracts deleted quantities.
                    If vMkCopy = "Y" Then
                        vSQL = vSQL & "   AND Qty > 0  "
                    End If
                    If msPrintOrderListAll = "Y" Or pvOrderTime = "" Then
                        vSQL = vSQL & "   ORDER BY FileDate, ListNo "

                    Else
                        vSQL = vSQL & "   AND OrderTime = " & QuotStr(pvOrderTime)
                        vSQL = vSQL & "   ORDER BY ListNO"
                    End If
                End If
                If poFC Is Nothing Then
                    lvOrderIRS = goFC.Execute(vSQL)
                Else
                    lvOrderIRS = poFC.Execute(vSQL)
                End If
                vOrderPrtDate = ".07"
                ' No detail rows means nothing to print. The function returns False before
                ' StartDoc, so no blank slip is produced.
                If lvOrderIRS.EOF Then Exit Function

                '列印續點作業櫃台點號時，往後加一號
                vCaption = ""
                ' The user shown in the header is taken from the first detail row only.
                vOrderUserID = lvOrderIRS!OrderUserID & ""
                ' A reprint gets the order number plus a reprint caption and never draws a new
                ' slip number.
                If pvOrderTime = "" Then
                    vCaption = pvOrderPID & " " & _T("補印明細")
                Else
                    vOrderPrtDate = ".08"
                    ' Only the exact value "Y" skips number allocation. Any other non-empty pvCopy
                    ' still takes a number like a normal print.
                    If pvCopy = "" Then
                    Else
                        ' A copy skips number allocation, so reprinting does not use up a sequence
                        ' number. vCaption stays empty, and the header line prints without a slip
                        ' number.
                        If pvCopy = "Y" Then GoTo L40
                    End If

                    ' GetNextXXNo is expected to fill pODSeq with the next "O" number. On failure
                    ' the error is logged and pODSeq is set to 0, so the caption prints 0000 and
                    ' printing continues.
                    If poFC Is Nothing Then
                        If goFC.GetNextXXNo("O", gvNoByDate, pODSeq, pODNO) = False Then
                            lvMsg = _T("點單自動跳號錯誤") & ":" & gvNoByDate
                            WriteAPLog(App.EXEName, "GetNextXXNo", lvMsg)
                            pODSeq = 0
                        End If
                    Else
                        If poFC.GetNextXXNo("O", gvNoByDate, pODSeq, pODNO) = False Then
                            lvMsg = _T("點單自動跳號錯誤") & ":" & gvNoByDate
                            WriteAPLog(App.EXEName, "GetNextXXNo", lvMsg)
                            pODSeq = 0
                        End If
                    End If

                    vOrderPrtDate = ".09"
                    ' With gvHideTimeMark Y only the third and fourth digits of the zero-padded
                    ' number are kept after an "O". For example, 123 becomes "0123", which prints
                    ' as "O23". Otherwise the full "0123" is printed.
                    Select Case gvHideTimeMark
                        Case "Y"
                            vCaption = _T("點單號") & " - O" & Mid(Format(pODSeq, "0000"), 3, 2)
                        Case Else
                            vCaption = _T("點單號") & " - " & Format(pODSeq, "0000")
                    End Select
                End If
' Copies jump here with vCaption still empty, skipping the sequence number.
L40:
                vOrderPrtDate = ".10"
                vAutoDBX = False
                vRunPrinter = False
                ' vRunPrinter marks orders that must not get the table QR code: tables whose name
                ' starts with the _T prefix tested here and, when mvMPOQRCodeSkipTO is Y, areas
                ' numbered 90 or above.
                If LeftFS(.TblName, 2) = "單_" Then vRunPrinter = True
                If mvMPOQRCodeSkipTO = "Y" Then
                    If ValFS(.AreaNo) >= 90 Then vRunPrinter = True
                End If
                ' When CheckPrintQRCode is true the QR code is printed. Otherwise it is printed
                ' only on a full reprint (empty pvOrderTime). In both cases vAutoDBX adds a dashed
                ' rule at the top of the slip.
                If msPrintOrderOpenCode = "Y" And vRunPrinter = False Then       '排除外帶客戶
                    WriteLog("CheckPrintQRCode")
                    If CheckPrintQRCode(vOrderDate, pvOrderPID, pvOrderTime) Then
                        Call EscMPO_QRCode(vPrinter, .TblName, .ServID, .Remark)
                        vAutoDBX = True
                    Else
                        If pvOrderTime = "" Then
                            Call EscMPO_QRCode(vPrinter, .TblName, .ServID, .Remark)
                            vAutoDBX = True
                        End If
                    End If
                End If
                vOrderPrtDate = ".11"
                ' StartDoc comes after the EscMPO_QRCode call, so the QR output is issued before
                ' this document is opened.
                vsp.StartDoc()
                With vsp
                    ' Table rows below are written as cells separated by # and rows ended by ;.
                    ' Each format string must have the same number of columns as the cell text
                    ' passed with it.
                    .TableSep = "#;"
                    '自動顯示QRCode的整行
                    If vAutoDBX Then
                        .Paragraph = "------------------------------------------" & vbCrLf
                        .Paragraph = ""
                    End If
                    .TextAlign = 6
                    ' A configured top margin is used when it is positive; otherwise the header
                    ' starts 100 below mvYLT.
                    If mvTopMarginOrder > 0 Then
                        '讀系統設定的上邊界(預設150)
                        .CurrentY = mvTopMarginOrder
                    Else
                        .CurrentY = mvYLT + 100
                    End If

                    vOrderPrtDate = ".12"
                    .CurrentX = mvXLT + 500
                    .FontName = _T("細明體")
                    .FontSize = miPrintOrderFontSizeH
                    .FontBold = True
                    ' The large bold first line shows the table name when msPrintNoSeqNo is Y, and
                    ' the order ID otherwise.
                    If msPrintNoSeqNo = "Y" Then
                        .CtlText = _T("桌名") & ": " & lvOrderH.TblName & vbCrLf
                    Else
                        .CtlText = pvOrderPID & vbCrLf
                    End If

                    vOrderPrtDate = ".13"
                    .LineSpacing = 110
                    .SpaceBefore = 50

                    '允許列印單頭入座時間
                    If mvPrintOrderEnterTime = "Y" Then
                        ' The seat time is taken from the header FileDate, shown as hours and
                        ' minutes.
                        .FontSize = miPrintOrderFontSizeH
                        .CurrentY = .CurrentY + 30
                        .CtlText = "[" & _T("入座時間") & ":" & Format(vFileDate, "HH:mm") & "]" & vbCrLf
                    End If

                    vOrderPrtDate = ".14"
                    vCustNo = ""
                    ' A remark starting with "CN:" carries the customer number after the prefix.
                    ' Only that number is used for the customer lookups below; with no prefix the
                    ' lookups run with an empty number.
                    If Mid(vRemark, 1, 3) = "CN:" Then vCustNo = Mid(vRemark, 4)
                    ' Only the delivery table (the _T delivery label plus "+") prints the customer
                    ' name. The name stays empty when no Cust row matches.
                    If lvOrderH.TblName = _T("外送") & "+" Then
                        vCustName = ""
                        vSQL = "Select CUSTNO, CUSTNAME, Tel1 , BillAddr1 , BillAddr2, Remark1 From Cust "
                        vSQL = vSQL & " Where CustNo = " & QuotStr(vCustNo)
                        If poFC Is Nothing Then
                            lvOrderRS = goFC.Execute(vSQL)
                        Else
                            lvOrderRS = poFC.Execute(vSQL)
                        End If
                        If Not lvOrderRS.EOF Then
                            vCustName = lvOrderRS!CustName & ""
                        End If
                        .FontSize = 13
                        .CurrentY = .CurrentY + 30
                        vsp.Paragraph = _T("客戶") & ": " & vCustName
                    End If
                    vTel = ""
                    ' With check type B the phone label is always appended to the remark, even
                    ' when no Cust row is found and the number is empty.
                    If gvCustCheckType = "B" Then
                        vSQL = "Select CUSTNO, CUSTNAME, Tel1 From Cust "
                        vSQL = vSQL & " Where CustNo = " & QuotStr(vCustNo)
                        If poFC Is Nothing Then
                            lvOrderRS = goFC.Execute(vSQL)
                        Else
                            lvOrderRS = poFC.Execute(vSQL)
                        End If
                        If Not lvOrderRS.EOF Then
                            vTel = lvOrderRS!Tel1 & ""
                        End If
                        vRemark = vRemark & " 電話:" & vTel
                    End If

                    vOrderPrtDate = ".15"
                    ' vRemark here can include the linked-table list and the phone added above, so
                    ' those print on this line.
                    If vRemark <> "" Then
                        .FontSize = 13
                        .CurrentY = .CurrentY + 30
                        vTmpLine = "" & vRemark
                        .Paragraph = vTmpLine
                    End If

                    '讓列印內容隔開點單第二行
                    vsp.FontSize = 12
                    ' Extra gap below the header block before the second header line.
                    vsp.CurrentY = vsp.CurrentY + 90

                    ' The time shown is the first five characters of the order time, for example
                    ' "12:34:56" prints as "12:34". A reprint shows "  -  " instead.
                    If pvOrderTime = "" Then
                        vTmpMsg = "  -  "
                    Else
                        vTmpMsg = Mid(pvOrderTime, 1, 5)
                    End If

                    vOrderPrtDate = ".16"
                    ' There are three layouts for the second header line. The msPrintNoSeqNo
                    ' layout shows guest count, time and user. The mvPrintOrderNoCustID layout
                    ' shows the caption and time. The default layout shows caption, guest count,
                    ' then time and user. mvPrintOrderNoTime removes the time in the first and
                    ' last layouts.
                    If msPrintNoSeqNo = "Y" Then
                        If mvPrintOrderNoTime = "Y" Then
                            vsp.CtlText = " " & _T("客數") & ": " & lvOrderH.CustTotal & "   " & _T("人員") & ":" & FixLenLeft(vOrderUserID, 6) & vbCrLf
                        Else
                            If ValFS(lvOrderH.CustTotal) > 0 Then
                                vsp.CtlText = "  " & _T("客數") & ": " & lvOrderH.CustTotal & vbCrLf
                            End If
                            vsp.CtlText = _T("點單時間") & ":" & vTmpMsg & "   " & _T("人員") & ":" & FixLenLeft(vOrderUserID, 6) & vbCrLf
                        End If
                    ElseIf mvPrintOrderNoCustID = "Y" Then
                        vsp.CtlText = vCaption & "      " & _T("時間") & ":" & vTmpMsg & vbCrLf
                    Else
                        ' The caption is written without a line break, so the guest count or the
                        ' bare vbCrLf that follows ends the same line.
                        vsp.CtlText = vCaption & ""
                        If ValFS(lvOrderH.CustTotal) > 0 Then
                            vsp.CtlText = "     " & _T("客數") & ":" & lvOrderH.CustTotal & vbCrLf
                        Else
                            vsp.CtlText = vbCrLf
                        End If
                        '列印人員代號
                        If mvPrintOrderNoTime = "Y" Then
                            vsp.CtlText = _T("人員:") & " " & FixLenLeft(vOrderUserID, 6) & vbCrLf
                        Else
                            vsp.CtlText = _T("點單:") & " " & vTmpMsg & "   " & _T("人員:") & FixLenLeft(vOrderUserID, 6) & vbCrLf
                        End If
                    End If


                    vOrderPrtDate = ".17"
                    vsp.CurrentY = vsp.CurrentY + 50
                    vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + mvWidth, vsp.CurrentY)
                    vsp.FontBold = False
                    vsp.TableBorder = 0   '避免開機碼出錯

                    ' The column header matches one of three layouts: name and quantity; name,
                    ' quantity and a check box; or name, quantity and amount.
                    If msPrintOrderNoAmt = "Y" Then
                        vDetailFormat = "<2650#>900"
                        vTitle = "      " & _T("品名") & "#" & _T("數量") & ";"
                    ElseIf mvPrintOrderAddBox = "Y" Then
                        vsp.LineSpacing = 120
                        vDetailFormat = "<2350#^700#^600"
                        vTitle = "      " & _T("品名") & "#" & _T("數量") & "#" & _T("確認") & ";"
                    Else
                        vDetailFormat = "<2250#^700#>700"
                        vTitle = "      " & _T("品名") & "#" & _T("數量") & "#" & _T("金額") & ";"
                    End If
                    vsp.AddTable(vDetailFormat, "", vTitle)
                    vsp.FontBold = False
                    vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + mvWidth, vsp.CurrentY)
                    vsp.CurrentY = vsp.CurrentY + 100
                End With


                ' Counters for this slip. vOrderSumAmt sums every printed item amount, vItemCnt
                ' and vTotQty feed the footer count, and vOrderAmtTotal holds the amounts kept out
                ' of the service charge.
                vOrderPrtDate = ".18"
                vOrderSumAmt = 0D
                vItemCnt = 0
                vTotQty = 0
                vFSSEQCount = 0D

                '擺在這不會印一筆點單紀錄為空白問題
                vsp.TextAlign = 6
                vsp.FontSize = miPrintOrderFontSize
                If mvPrintOrderFontBold = "Y" Then
                    vsp.FontBold = True
                Else
                    vsp.FontBold = False
                End If

                ' The detail format has two columns when amounts are hidden and three otherwise.
                ' In check-box mode the third column holds "[ ]" instead of an amount.
                If msPrintOrderNoAmt = "Y" Then
                    vDetailFormat = "2650#>900"
                Else
                    vDetailFormat = "2400#>450#>800"
                End If
                vOrderTime = ""
                vOrderListAll = ""
                ' A working copy of the list-all flag, cleared after the first batch separator so
                ' it is drawn at most once.
                vOrderListAll = msPrintOrderListAll
                vOrderAmtTotal = 0D

                vOrderPrtDate = ".19"
                ' Rows that are skipped jump to L80, which advances the recordset. The rows are
                ' then left out of every count and sum.
                Do While Not lvOrderIRS.EOF
                    vOrderPrtDate = ".20"
                    vItemName = lvOrderIRS!ItemName & ""
                    vItemType = lvOrderIRS!ItemType & ""
                    ' A null quantity, price or amount becomes 0 through & "" and Val.
                    vQty = Val(lvOrderIRS!Qty & "")
                    vPrice = Val(lvOrderIRS!Price & "")
                    vAmt = Val(lvOrderIRS!Amt & "")

                    vItemSpec = lvOrderIRS!PriceCap & ""
                    vTypeNo = CInt(ValFS(lvOrderIRS!TypeNo & ""))
                    vRefKPType = lvOrderIRS!RefKPType & ""
                    vRemark = lvOrderIRS!Remark & ""

                    ' DelMark exists only in the unsorted query, so sorted mode treats every line
                    ' as having no deleted quantity and no complimentary flag.
                    If mvChkOrderSort = "Y" Then
                        vDelMark = ""
                    Else
                        vDelMark = lvOrderIRS!DelMark & ""
                    End If
                    ' In copy mode a numeric DelMark is the deleted quantity. For example, Qty 3,
                    ' DelMark "1" and price 50 give Qty 2 and amount 100. A line reduced to 0 is
                    ' skipped.
                    If vMkCopy = "Y" Then
                        If ValFS(vDelMark) > 0 Then
                            vQty = vQty - ValFS(vDelMark)
                            vAmt = (vQty * vPrice)

                        End If
                        If vQty = 0 Then GoTo L80
                    End If
                    ' Read after the copy-mode skip, so a skipped row leaves the previous row's
                    ' time in place.
                    vOrderTime = lvOrderIRS!OrderTime & ""

                    '與點單明細表格式相同
                    vServType = lvOrderIRS!ServType & ""
                    ' Names ending in ")" drop the regular and small size specs; other names drop
                    ' the market-price spec. Any other spec is printed after the name with a dash.
                    If vItemName.EndsWith(")") Then
                        Select Case vItemSpec
                            Case _T("例"), _T("小")
                                vItemSpec = ""
                        End Select
                    Else
                        If vItemSpec = _T("時價") Then vItemSpec = ""
                    End If

                    vOrderPrtDate = ".21"
                    ' The length guard keeps the Mid start position at least 1. A name ending in
                    ' "-." is never printed.
                    If Len(vItemName) > 1 Then
                        If Mid(vItemName, Len(vItemName) - 1, 2) = "-." Then GoTo L80
                    End If

                    '不顯示出菜單
                    If msPrintSlipNoT = "Y" Then
                        ' With msPrintSlipNoT Y, lines whose RefKPType is T are not printed.
                        If vRefKPType = "T" Then GoTo L80
                    End If

                    ' An item named "------" prints a horizontal rule instead of a row. It adds
                    ' nothing to the counts or sums.
                    If vItemName = "------" Then
                        vsp.CurrentY = vsp.CurrentY + 100
                        vsp.DrawLine(vsp.MarginLeft, vsp.CurrentY, 2050 + 1450, vsp.CurrentY)
                        vsp.CurrentY = vsp.CurrentY + 200
                    Else
                        vOrderPrtDate = ".22"
                        ' Item type sets the display form. S2 and SX get a leading dash, A1, AN,
                        ' T1 and TN are wrapped in parentheses, and S1 and SN print as they are.
                        ' With msPrintOrderNoS2A1 Y, S2, SX, A1 and AN lines with zero amount are
                        ' skipped.
                        Select Case vItemType
                            Case "S1"
                                'S1以上類形Qty此例不要再算
                            Case "SN"
                            Case "S2", "SX"
                                If msPrintOrderNoS2A1 = "Y" And vAmt = 0 Then
                                    GoTo L80 'no_print S2
                                End If
                                vItemName = "-" & vItemName

                                ' A remark on a short S2 or SX name is shown inline and then
                                ' cleared, so no separate remark row follows. For example, "Rice"
                                ' with remark "less" prints "-Rice[less]" because "-Rice" has 5
                                ' characters.
                                If vRemark <> "" And Len(vItemName) < 7 Then
                                    vItemName = vItemName & "[" & vRemark & "]"
                                    vRemark = ""
                                End If

                                vFSSEQCount = vFSSEQCount + vQty
                            Case "A1", "AN"
                                If msPrintOrderNoS2A1 = "Y" And vAmt = 0 Then
                                    GoTo L80 'no_print S2
                                End If
                                vItemName = "(" & vItemName & ")"
                                vFSSEQCount = vFSSEQCount + vQty
                            Case "T1", "TN"
                                vItemName = "(" & vItemName & ")"
                            Case Else
                                vFSSEQCount = vFSSEQCount + vQty
                        End Select

                        vOrderPrtDate = ".23"
                        ' vItemCnt counts printed lines and vTotQty sums their quantities. Lines with a
                        ' negative price are not counted. For LY apps, type 0, type 999 and A1
                        ' lines are also left out.
                        If vPrice >= 0 Then
                            If LeftFS(gvCustApp, 2) = "LY" Then
                                If vTypeNo = 0 Or vTypeNo = 999 Then GoTo L61
                                If vItemType = "A1" Then GoTo L61
                                vItemCnt = vItemCnt + 1
                                vTotQty = vTotQty + vQty
                            Else
                                vItemCnt = vItemCnt + 1
                                vTotQty = vTotQty + vQty
                            End If
                        End If
L61:
                        ' The separator is tested after the count is updated. It is drawn above
                        ' the second and later counted lines, and also above uncounted lines once
                        ' the count is above 1.
                        If vItemCnt > 1 Then
                            If mvPrintOrderAddLine = "Y" Then
                                vsp.CurrentY = vsp.CurrentY + 100
                                vsp.DrawLine(vsp.MarginLeft, vsp.CurrentY, 2050 + 1450, vsp.CurrentY)
                                vsp.CurrentY = vsp.CurrentY + 200
                            End If
                        End If

                        vOrderPrtDate = ".24"
                        ' vOrderAmtTotal collects amounts exempt from service charge. Types NS,
                        ' NI, SN, SX, AN and TN are always exempt. Other types are exempt only
                        ' when mvTakeOutNS is Y and the order is take-out: area 90 or above, table
                        ' 0, or a take-out service type.
                        Select Case vItemType
                            Case "NS", "NI", "SN", "SX", "AN", "TN"
                                vOrderAmtTotal = vOrderAmtTotal + vAmt
                            Case Else
                                If mvTakeOutNS = "Y" Then
                                    If Val(lvOrderH.AreaNo) >= 90 Or lvOrderH.TblNo = 0 Then
                                        vOrderAmtTotal = vOrderAmtTotal + vAmt
                                    Else
                                        If vServType = _T("外帶") Then
                                            vOrderAmtTotal = vOrderAmtTotal + vAmt
                                        End If
                                    End If
                                End If
                        End Select

                        vOrderPrtDate = ".25"
                        ' The row text is built to match the detail format chosen above. The name
                        ' and any spec fill the first cell, then the quantity, then the amount or
                        ' check box.
                        If msPrintOrderNoAmt = "Y" Then
                            vTmpLine = vItemName
                            If vItemSpec <> "" Then
                                vTmpLine = vTmpLine & "-" & vItemSpec
                            End If
                            ' A zero amount with DelMark "F" is shown as complimentary. In the
                            ' no-amount layout it is appended to the name; in the amount layout it
                            ' replaces the amount.
                            If vAmt = 0 And UCase(vDelMark) = "F" Then
                                vTmpLine = vTmpLine & "[" & _T("招待") & "]"
                            End If
                            vTmpLine = vTmpLine & "#" & vQty & ";"
                        ElseIf mvPrintOrderAddBox = "Y" Then
                            ' Check-box layout: the third cell is an empty box to tick, and no
                            ' amount or complimentary mark is shown.
                            vTmpLine = ""
                            '新增轉置品項
                            If vItemSpec = "" Then
                                vTmpLine = vTmpLine & vItemName & "#"
                            Else
                                vTmpLine = vTmpLine & vItemName & "-" & vItemSpec & "#"
                            End If
                            vTmpLine = vTmpLine & vQty & "#" & "[ ];"
                        Else
                            vTmpLine = ""
                            '新增轉置品項
                            If vItemSpec = "" Then
                                vTmpLine = vTmpLine & vItemName & "#"
                            Else
                                vTmpLine = vTmpLine & vItemName & "-" & vItemSpec & "#"
                            End If
                            vTmpLine = vTmpLine & vQty & "#"
                            If vAmt = 0 And UCase(vDelMark) = "F" Then
                                vTmpLine = vTmpLine & _T("招待") & ";"
                            Else
                                vTmpLine = vTmpLine & vAmt & ";"
                            End If
                        End If

                        vOrderPrtDate = ".26"
                        '加入Order by時間則可分隔開來
                        If vOrderListAll = "Y" Then
                            ' In list-all mode a double rule is drawn before the first row of the
                            ' current batch, separating it from earlier batches. If that row is
                            ' the first counted line, no rule is drawn. For example, after two
                            ' items at 11:00, the first row at pvOrderTime 12:00 has vItemCnt 3
                            ' and gets the rule.
                            If vOrderTime = pvOrderTime Then
                                If vItemCnt = 1 Then
                                    '當時間相同且僅一筆品項時，則不加線
                                    vOrderListAll = ""
                                Else
                                    vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + mvWidth, vsp.CurrentY)
                                    vsp.CurrentY = vsp.CurrentY + 30
                                    vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + mvWidth, vsp.CurrentY)
                                    vsp.CurrentY = vsp.CurrentY + 100
                                    vOrderListAll = ""
                                End If
                            End If
                        End If
                        ' One table row per printed item, using the detail format chosen before
                        ' the loop.
                        vsp.AddTable(vDetailFormat, "", vTmpLine)


                        vOrderPrtDate = ".27"
                        ' A line remark gets its own full-width row unless msPrintOrderNoRemark is
                        ' Y. Remarks longer than 12 characters, or any remark when item lines are
                        ' separated, print without the arrow prefix.
                        If vRemark <> "" And msPrintOrderNoRemark <> "Y" Then
                            If mvPrintOrderAddLine = "Y" Or Len(vRemark) > 12 Then
                                vsp.AddTable("<3680;", "", "" & vRemark & ";")
                            Else
                                vsp.AddTable("<3680;", "", " -> " & vRemark & ";")
                            End If
                        End If
                        ' Every printed line is added here, including negative-price lines that
                        ' the item count leaves out.
                        vOrderSumAmt = vOrderSumAmt + vAmt

                        vOrderPrtDate = ".28"
                    End If
L80:
                    lvOrderIRS.MoveNext()
                Loop

                vOrderPrtDate = ".29"
                vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + mvWidth, vsp.CurrentY)
                vsp.FontSize = 12
                vsp.CurrentY = vsp.CurrentY + 50
                ' LY apps also print the total quantity. Both footers count only the lines that
                ' passed the count rules in the loop.
                If LeftFS(gvCustApp, 2) = "LY" Then
                    vsp.Paragraph = " <" & _T("共") & vItemCnt & _T("項") & "，數量" & vTotQty & ">"
                Else
                    vsp.Paragraph = " <" & _T("共") & vItemCnt & _T("項") & ">"
                End If

                vOrderPrtDate = ".30"
                vsp.CurrentY = vsp.CurrentY + 100
                vsp.FontSize = 14
                vsp.FontBold = True

                vsp.TableBorder = 0 '避免開機碼出錯

                vsp.TextAlign = 6

                ' Totals print only when msPrintOrderTotal is Y. The subtotal always uses
                ' vOrderSumAmt, the sum of the lines on this slip.
                If msPrintOrderTotal = "Y" Then
                    vDetailFormat = ">1800#<1600;"
                    vTmpLine = _T("小計") & ":#" & FormatFS(vOrderSumAmt, gAmtFmt) & _T("元") & ";"
                    vsp.AddTable(vDetailFormat, "", vTmpLine)
                    If msPrintOrderSVC = "Y" Then
                        ' In list-all mode the service charge is worked out from the printed
                        ' lines. Otherwise it comes from CalcOrderService for the whole order.
                        If msPrintOrderListAll = "Y" Then
                            ' Service is charged on the subtotal minus exempt amounts and rounded
                            ' half up. For example, subtotal 1000, exempt 200 and rate 10 give
                            ' Int(80 + 0.5) = 80.
                            vServAmtTotal = Int(CDbl(vOrderSumAmt - vOrderAmtTotal) * Val(mvServiceRate) / 100 + 0.5)
                            ' A BX table replaces the configured rate with 15%. With the same
                            ' numbers this gives Int(120 + 0.5) = 120.
                            If vIsBXTbl Then
                                '包席桌 15%小費
                                vServAmtTotal = Int((vOrderSumAmt - vOrderAmtTotal) * 15 / 100 + 0.5)
                            End If
                            vTmpLine = mvPrintCheckServiceCap & ":" & "#" & FormatFS(vServAmtTotal, gAmtFmt) & _T("元") & ";"
                            vsp.AddTable(vDetailFormat, "", vTmpLine)
                            vTotalAmtTotal = vOrderSumAmt + vServAmtTotal
                            vTmpLine = _T("合計") & ":#" & FormatFS(vTotalAmtTotal, gAmtFmt) & _T("元") & ";"
                            vsp.AddTable(vDetailFormat, "", vTmpLine)
                        Else
                            Dim vDiscAmtTotal As Decimal = 0D
                            ' CalcOrderService fills the service amount, order total and discount
                            ' variables passed to it. The figures printed below come from it, not
                            ' from the lines on this slip.
                            CalcOrderService(vOrderDate, lvOrderH.OrderPID, lvOrderH.AreaNo, lvOrderH.TblNo, lvOrderH.TblName, vServAmtTotal, vOrderSumTotal, vDiscAmtTotal)
                            vTmpLine = _T("總消費") & ":#" & FormatFS(vOrderSumTotal, gAmtFmt) & _T("元") & ";"
                            vsp.AddTable(vDetailFormat, "", vTmpLine)
                            If mvCalcService = "Y" Then
                                vTmpLine = mvPrintCheckServiceCap & ":" & "#" & FormatFS(vServAmtTotal, gAmtFmt) & _T("元") & ";"
                                vsp.AddTable(vDetailFormat, "", vTmpLine)
                            End If
                            If vDiscAmtTotal <> 0 Then
                                vTmpLine = _T("抵扣額") & ":#" & FormatFS(vDiscAmtTotal, gAmtFmt) & _T("元") & ";"
                                vsp.AddTable(vDetailFormat, "", vTmpLine)
                            End If

                            ' vOrderSumTotal leaves out the NI and NM lines that vDiscAmtTotal
                            ' carries, so the total is the whole order plus service.
                            vTotalAmtTotal = vOrderSumTotal + vServAmtTotal + vDiscAmtTotal
                            ' The service line prints only when mvCalcService is Y, and the
                            ' discount line only when it is non-zero. The grand total here always
                            ' includes both.
                            vTmpLine = _T("總金額") & ":#" & FormatFS(vTotalAmtTotal, gAmtFmt) & _T("元") & ";"
                            vsp.AddTable(vDetailFormat, "", vTmpLine)
                        End If

                    End If
                End If

                vOrderPrtDate = ".31"
                ' Fixed footer text lines come from xxCode rows of type OrderRemark, printed in
                ' Code order. Nothing prints when there are none.
                bmADODB.vSQL = "Select * From xxCode Where CodeType = 'OrderRemark' Order By Code"
                If poFC Is Nothing Then
                    lvOrderRS = goFC.Execute(bmADODB.vSQL)
                Else
                    lvOrderRS = poFC.Execute(bmADODB.vSQL)
                End If
                If Not lvOrderRS.EOF Then
                    vsp.FontSize = 12
                    vsp.FontBold = False
                    vsp.CurrentY = vsp.CurrentY + 50
                    Do While Not lvOrderRS.EOF
                        vsp.Paragraph = "   " & lvOrderRS!Dscp & ""
                        lvOrderRS.MoveNext()
                    Loop
                End If

                vOrderPrtDate = ".32"
                'Webordering 列印單據註明付款標記
                If pvPaid = "Y" Then
                    ' Online-order payment mark: "Y" prints paid, "N" prints unpaid, and any other
                    ' value prints nothing.
                    vsp.CurrentY = vsp.CurrentY + 50
                    vsp.Paragraph = "[線上訂單已付款]"
                ElseIf pvPaid = "N" Then
                    vsp.CurrentY = vsp.CurrentY + 50
                    vsp.Paragraph = "[線上訂單未付款]"
                End If

                ' Repeats the order ID near the bottom of the slip when enabled.
                If msPrintOrderTableAgain = "Y" Then
                    vsp.CurrentY = vsp.CurrentY + 50
                    vsp.Paragraph = " [" & _T("桌次") & ":" & pvOrderPID & "]"
                End If

                vOrderPrtDate = ".33"
                vsp.FontBold = True
                vsp.TextAlign = 6
                vsp.FontSize = 10
                vsp.CurrentY = vsp.CurrentY + 100
                vsp.CurrentX = mvXLT + 50
                ' The configured slip remark is printed first, then the business date from gOPDate
                ' in brackets.
                vsp.Paragraph = mvSlipRemark
                vsp.FontBold = False
                vsp.Paragraph = "[" & gOPDate & "] "
                ' Logo mode Y places a 950 by 950 picture and mode L a 3500 by 2400 picture, both
                ' 100 below the current position. The bounds are set before Picture is assigned.
                If mvPrintOrderLogo = "Y" Then
                    vsp.X1 = 100
                    vsp.Y1 = vsp.CurrentY + 100
                    vsp.X2 = vsp.X1 + 950
                    vsp.Y2 = vsp.Y1 + 950
                    vsp.Picture = picLogo.Image
                ElseIf mvPrintOrderLogo = "L" Then
                    vsp.X1 = 100
                    vsp.Y1 = vsp.CurrentY + 100
                    vsp.X2 = vsp.X1 + 3500
                    vsp.Y2 = vsp.Y1 + 2400
                    vsp.Picture = picLogo.Image
                End If

                ' EndDoc completes the vsp document. Only after it is the result set to True.
                vsp.EndDoc()
                vOrderPrtDate = ".End"
                PrintOrderS1 = True

            End If
        End With

        ' Errors after this point are ignored on the way out.
        On Error Resume Next

        Exit Function

' Logs the error with the stage tag. Resume Next then continues with the statement after the one
' that failed, so the rest of the slip is still drawn and the function can still return True.
ErrHand:
        ErrorSave("frmTM88_PrintOrderS1" & vOrderPrtDate)
        Resume Next
    End Function

End Class
