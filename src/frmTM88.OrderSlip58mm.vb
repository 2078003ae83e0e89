' Prints one order slip for a narrow receipt printer through the vsp print control, returning True
' only when the whole slip reaches EndDoc. The order header comes from ORDERH first. Two lookups
' can then enrich it: linked tables named in other orders' remarks, and whether the table's
' TblType is BX. Next the item lines are read from ORDERI, either summed per item or row by row.
' These feed a header block, an item table, optional subtotal, service and total lines, and footer
' remarks. Every query goes through poFC when it is passed and through goFC otherwise, and each
' reuses the shared vSQL string and the single rs result set.
Option Strict Off
Option Explicit On

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' pvOrderTime selects one ordering round, and when empty the slip is printed as a reprint of
    ''' all rounds without a new slip number. pvCopy "Y" also skips drawing a number. An empty
    ''' pvOrderDate limits every query to open orders (OPDate Is Null) instead of filtering by
    ''' OrderDate. The Object result holds a Boolean.
    ''' </summary>
    Public Function PrintOrder58S1(pvOrderPID As String, pvOrderTime As String, pvPrinter As String, Optional pvCopy As String = "", Optional pvOrderDate As String = "", Optional ByVal poFC As FitsConnection = Nothing) As Object
        ' Any runtime error jumps to ErrorHandler, which logs it and leaves the result at False.
        On Error GoTo ErrorHandler
        Dim mvIsCALL As Boolean
        Dim lvOrderListAll As String
        Dim rsTemp As FitsRS
        Dim rs As FitsRS
        Dim lvStrMsg As String = ""
        Dim lvNoDate As String = ""
        Dim lvOrderH As ORDERH
        Dim lvPrinter As String
        Dim lvOrderRemark As Object
        Dim lvCaption As String
        Dim lvTime As String
        Dim lvDispSeq As Integer
        Dim lvServType As Object
        Dim lvItemName, lvPriceCap As String
        Dim lvItemType As Object
        Dim lvQty, lvAmt As Decimal
        Dim lvSum, lvSumNS As Object
        Dim lvSCamt As Integer
        Dim lvSUMSVC As Decimal
        Dim lvPrice As Object
        Dim lvOrderUserID As Object
        Dim lvColFmt As Object
        Dim lvRemark As String
        Dim lvPrintTime As Object
        Dim lvDelMark As String
        Dim lvNoSeqNo As String
        Dim lvFileDate As String
        Dim lvFormatStr As Object
        Dim lvOrderAmt As Decimal

        Dim lvServiceRate As Decimal
        Dim lvOrderDate As String

        Dim lvBQTotal As Object
        Dim lvDeductAmt As Decimal
        Dim lvTotalOrderAmt As Decimal
        Dim lvCheckServiceCap As Decimal

        ' The result starts False and is only set True after EndDoc, so every early Exit Function
        ' reports failure.
        PrintOrder58S1 = False

        lvOrderAmt = 0
        lvServiceRate = 0
        lvCheckServiceCap = 0
        lvSUMSVC = 0

        lvDelMark = ""
        lvOrderDate = ""
        ' The same date rule is repeated in every ORDERH and ORDERI query below, so header and
        ' items always come from the same open or dated set.
        If pvOrderDate <> "" Then lvOrderDate = pvOrderDate

        lvPrinter = pvPrinter

        vsp.Device = lvPrinter

        lvOrderH = New ORDERH
        vSQL = " SELECT *"
        vSQL = vSQL & " From ORDERH"
        If lvOrderDate = "" Then
            vSQL = vSQL & " Where OPDate Is Null"
        Else
            vSQL = vSQL & " Where OrderDate = " & goFC.QuotDate(lvOrderDate)
        End If
        vSQL = vSQL & "   AND OrderPID = " & QuotStr(pvOrderPID, False)
        If poFC Is Nothing Then
            rs = goFC.Execute(vSQL, 0)
        Else
            rs = poFC.Execute(vSQL, 0)
        End If
        If rs.EOF Then
            lvStrMsg = _T("PrintOrder58S1無法讀取點單資料", "")
            WriteLog(lvStrMsg)
            Exit Function
        End If

        lvOrderH.AreaNo = rs("AreaNo")
        lvOrderH.CheckNo = rs("CheckNo")
        lvOrderH.CustTotal = rs("CustTotal")
        ' Concatenating "" turns a null OPDate, as on an open order, into an empty string.
        lvOrderH("OPDate") = rs("OPDate") & ""
        lvOrderH.OrderDate = rs("OrderDate")
        lvOrderH.OrderPID = rs("OrderPID")
        lvOrderH.TblName = rs("TblName")
        lvOrderH.TblNo = rs("TblNo")
        lvOrderH.TblSeq = rs("TblSeq")
        lvOrderH.UserID = rs("UserID")
        lvOrderH.ServID = rs("ServID") & ""
        ' FileDate is kept for the optional seating-time line, printed as HH:mm.
        lvFileDate = rs("FileDate")
        lvOrderRemark = rs("Remark") & ""
        lvOrderH.Remark = lvOrderRemark

        ' When the remark starts with this prefix, other orders whose Remark equals the second
        ' prefix plus this table name are found. Their table names are appended to the printed
        ' remark in area and table order, e.g. remark R with linked tables A12 and A13 prints as
        ' "R /A12 /A13". lvOrderH.Remark keeps the unextended text.
        If Mid(lvOrderRemark, 1, 3) = _T("桌數", "") & ":" Then
            vSQL = "SELECT TblName, OrderPID, OrderAmt "
            vSQL = vSQL & " From OrderH "
            If lvOrderDate = "" Then
                vSQL = vSQL & " Where OPDate Is Null"
            Else
                vSQL = vSQL & " Where OrderDate = " & goFC.QuotDate(lvOrderDate)
            End If
            vSQL = vSQL & "   AND Remark = " & QuotStr(_T("主", "") & ":" & lvOrderH.TblName, False)
            vSQL = vSQL & " order by areano , tblno "
            If poFC Is Nothing Then
                rs = goFC.Execute(vSQL, 0)
            Else
                rs = poFC.Execute(vSQL, 0)
            End If
            While Not rs.EOF
                lvOrderRemark = lvOrderRemark & " /" & rs("TblName")
                rs.MoveNext()
            End While
        End If

        ' mvIsCALL is True only for a BX table, and it later fixes the service rate at 15 percent
        ' in the list-all total.
        mvIsCALL = False
        vSQL = "SELECT TblType From TBLINFO "
        vSQL = vSQL & " Where TblName = " & QuotStr(lvOrderH.TblName, False)
        If poFC Is Nothing Then
            rs = goFC.Execute(vSQL, 0)
        Else
            rs = poFC.Execute(vSQL, 0)
        End If
        If Not rs.EOF Then
            If rs("TblType") = "BX" Then
                mvIsCALL = True
            End If
        End If

        lvNoSeqNo = ""
        ' For these two apps, the raw item query drops rows with Qty not above zero. The loop also
        ' subtracts DelMark from the quantity and skips lines that reach zero.
        If gvCustApp = "STL" Or gvCustApp = "DORRALIO" Then lvNoSeqNo = "Y"

        ' The sorted mode sums Qty and Amt per item and joins MenuItem only to order by ItemNo.
        ' This query has no DelMark column, so the loop treats DelMark as blank. Both branches
        ' exclude item names ending in "..".
        If mvChkOrderSort = "Y" Then
            vSQL = "Select i.OrderTime, i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType "
            vSQL = vSQL & " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
            vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
            vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
            vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID, False)
            If lvOrderDate = "" Then
                vSQL = vSQL & "   AND i.OPDate Is Null"
            Else
                vSQL = vSQL & "   AND i.OrderDate = " & goFC.QuotDate(lvOrderDate)
            End If
            vSQL = vSQL & "   AND not ( i.itemname like '%..' ) "

            ' With list-all on or no order time, every round of the order is read, otherwise only
            ' rows whose OrderTime equals pvOrderTime.
            If msPrintOrderListAll = "Y" Or pvOrderTime = "" Then
            Else
                vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime, False)
            End If

            vSQL = vSQL & " Group by i.OrderTime, i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
            vSQL = vSQL & " Order By i.OrderTime, i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
        Else
            vSQL = " SELECT *"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " Where OrderPID = " & QuotStr(pvOrderPID, False)
            If lvOrderDate = "" Then
                vSQL = vSQL & "   AND OPDate Is Null"
            Else
                vSQL = vSQL & "   AND OrderDate = " & goFC.QuotDate(lvOrderDate)
            End If
            vSQL = vSQL & "   AND not ( itemname like '%..' )  "
            If lvNoSeqNo = "Y" Then
                vSQL = vSQL & "   AND Qty > 0  "
            End If
            If (msPrintOrderListAll = "Y" Or pvOrderTime = "") Then
                vSQL = vSQL & "   ORDER BY FileDate, ListNo "
            Else
                vSQL = vSQL & "   AND OrderTime = " & QuotStr(pvOrderTime, False)
                vSQL = vSQL & "   ORDER BY ListNO"
            End If
        End If

        If poFC Is Nothing Then
            rs = goFC.Execute(vSQL, 0)
        Else
            rs = poFC.Execute(vSQL, 0)
        End If
        ' An order with no printable lines returns False before anything is sent to the printer.
        If rs.EOF Then Exit Function

        lvCaption = ""
        ' The staff ID shown in the header comes from the first item row only.
        lvOrderUserID = rs("OrderUserID") & ""


        ' A copy keeps lvCaption empty and consumes no slip number.
        If pvOrderTime = "" Then
            lvCaption = pvOrderPID & " " & _T("補印明細", "")
        Else
            If pvCopy <> "" Then
                If pvCopy = "Y" Then
                    GoTo SkipGetNextNo
                End If
            End If

            ' A failed number draw is logged and the slip still prints, numbered 0.
            If poFC Is Nothing Then
                If Not goFC.GetNextXXNo("O", gvNoByDate, lvDispSeq, lvNoDate) Then
                    lvStrMsg = _T("點單自動跳號錯誤", "") & ":" & gvNoByDate
                    WriteAPLog(App.EXEName, "GetNextXXNo", lvStrMsg, Nothing)
                    lvDispSeq = 0
                End If
            Else
                If Not poFC.GetNextXXNo("O", gvNoByDate, lvDispSeq, lvNoDate) Then
                    lvStrMsg = _T("點單自動跳號錯誤", "") & ":" & gvNoByDate
                    WriteAPLog(App.EXEName, "GetNextXXNo", lvStrMsg, Nothing)
                    lvDispSeq = 0
                End If
            End If

            ' With the time mark hidden only the last two digits are shown: sequence 1234 formats
            ' to "1234" and prints "O34", and sequence 5 gives "0005" and prints "O05".
            Select Case gvHideTimeMark
                Case "Y"
                    lvCaption = _T("點單號", "") & " - O" & Mid(Format(lvDispSeq, "0000"), 3, 2)
                Case Else
                    lvCaption = _T("點單號", "") & " - " & Format(lvDispSeq, "0000")
            End Select
        End If
SkipGetNextNo:

        Dim lvNoTime As Boolean
        Dim lvIsTO As Boolean
        lvNoTime = False
        lvIsTO = False
        ' A table name starting with this prefix marks a take-out order, as does area 90 or above
        ' when mvMPOQRCodeSkipTO is on. Take-out orders never get a QR code.
        If LeftFS(lvOrderH.TblName, 2) = "單_" Then lvIsTO = True

        If mvMPOQRCodeSkipTO = "Y" Then
            If ValFS(lvOrderH.AreaNo) >= 90 Then
                lvIsTO = True
            End If
        End If
        ' The QR code is printed by EscMPO_QRCode before this slip's document starts. Whenever it
        ' prints, lvNoTime adds a dashed separator at the top of the slip. A reprint gets the QR
        ' code even when CheckPrintQRCode returns False.
        If msPrintOrderOpenCode = "Y" And Not lvIsTO Then
            WriteLog("CheckPrintQRCode")
            If CheckPrintQRCode(lvOrderDate, pvOrderPID, pvOrderTime) Then
                '單筆列印,印QR Code
                EscMPO_QRCode(lvPrinter, lvOrderH.TblName, lvOrderH.ServID, lvOrderH.Remark)
                lvNoTime = True
            Else
                If pvOrderTime = "" Then
                    EscMPO_QRCode(lvPrinter, lvOrderH.TblName, lvOrderH.ServID, lvOrderH.Remark)
                    lvNoTime = True
                End If
            End If
        End If

        vsp.StartDoc()
        With vsp
            ' Every AddTable string below depends on this: '#' separates columns and ';' ends a
            ' row.
            .TableSep = "#;"

            If lvNoTime Then
                .Paragraph = "----------------------------" & vbCrLf
                .Paragraph = ""
            End If

            .TextAlign = CType(6, VSPrinter8Lib.TextAlignSettings)
            ' A positive mvTopMarginOrder replaces the default start height of mvYLT + 100.
            If mvTopMarginOrder > 0 Then
                '若是飯店2樓以上的差異
                .CurrentY = mvTopMarginOrder
            Else
                .CurrentY = mvYLT + 100
            End If
            .CurrentX = mvXLT + 150
            .FontName = "Tahoma"
            .FontSize = 14
            .FontBold = True
            ' The heading names the table when msPrintNoSeqNo is on and shows the order PID
            ' otherwise.
            If msPrintNoSeqNo = "Y" Then
                .CtlText = _T("桌名", "") & ": " & lvOrderH.TblName & vbCrLf
            Else
                .CtlText = _T("桌次", "") & ": " & pvOrderPID & vbCrLf
            End If
            .LineSpacing = 110
            .SpaceBefore = 50

            If mvPrintOrderEnterTime = "Y" Then
                .FontSize = 10
                .CurrentY = .CurrentY + 30
                .CtlText = "[" & _T("入座時間", "") & ":" & Format(lvFileDate, "HH:mm") & "]" & vbCrLf
            End If

            ' For this table name the remark holds the customer number, which is looked up in
            ' Cust. The name prints blank when no row matches, and the remark itself still prints
            ' below.
            If lvOrderH.TblName = _T("外送", "") & "+" Then
                '顯示客戶名稱
                Dim lvCustName As String
                lvCustName = ""
                vSQL = "Select CUSTNO, CUSTNAME, Tel1 , BillAddr1 , BillAddr2, Remark1 From Cust "
                vSQL = vSQL & " Where CustNo = " & QuotStr(lvOrderRemark, False)
                If poFC Is Nothing Then
                    rsTemp = goFC.Execute(vSQL, 0)
                Else
                    rsTemp = poFC.Execute(vSQL, 0)
                End If
                If Not rsTemp.EOF Then
                    lvCustName = rsTemp("CustName") & ""
                End If
                .FontSize = 10
                .CurrentY = .CurrentY + 30
                vsp.Paragraph = _T("客戶", "") & ": " & lvCustName
            End If

            ' This prints the remark including any linked table names appended earlier.
            If lvOrderRemark <> "" Then
                .FontSize = 10
                .CurrentY = .CurrentY + 30
                lvFormatStr = "  " & lvOrderRemark
                .Paragraph = lvFormatStr
            End If

            .FontSize = 10
            .CurrentY = .CurrentY + 90

            ' Only the first five characters of the order time are printed, e.g. "12:34:56"
            ' becomes "12:34".
            If pvOrderTime = "" Then
                lvPrintTime = "  -  "
            Else
                lvPrintTime = Mid(pvOrderTime, 1, 5)
            End If

            ' CtlText continues the current line until a vbCrLf is written. In the last branch the
            ' caption and the customer count therefore share one line.
            If msPrintNoSeqNo = "Y" Then
                If mvPrintOrderNoTime = "Y" Then
                    .CtlText = " " & _T("客數", "") & ": " & lvOrderH.CustTotal & "   " & _T("人員", "") & ":" & FixLenLeft(lvOrderUserID, 6) & vbCrLf
                Else
                    If ValFS(lvOrderH.CustTotal) > 0 Then
                        .CtlText = "  " & _T("客數", "") & ": " & lvOrderH.CustTotal & vbCrLf
                    End If
                    .CtlText = _T("點單時間", "") & ":" & lvPrintTime & "   " & _T("人員", "") & ":" & FixLenLeft(lvOrderUserID, 6) & vbCrLf
                End If
            Else
                If mvPrintOrderNoCustID = "Y" Then
                    '不印客戶代號
                    .CtlText = lvCaption & "      " & _T("時間", "") & ":" & lvPrintTime & vbCrLf
                Else
                    .CtlText = lvCaption & ""
                    If ValFS(lvOrderH.CustTotal) > 0 Then
                        '2014-07-22 add 客數
                        .CtlText = "     " & _T("客數", "") & ":" & lvOrderH.CustTotal & vbCrLf
                    Else
                        .CtlText = vbCrLf
                    End If

                    If mvPrintOrderNoTime = "Y" Then
                        .CtlText = _T("人員:", "") & " " & FixLenLeft(lvOrderUserID, 6) & vbCrLf
                    Else
                        .CtlText = _T("點單:", "") & " " & lvPrintTime & "   " & _T("人員:", "") & FixLenLeft(lvOrderUserID, 6) & vbCrLf
                    End If
                End If
            End If

            .CurrentY = .CurrentY + 50
            ' Rules run from mvXLT to x = 2800, just past the 2760 table width.
            .DrawLine(mvXLT, .CurrentY, 2800, .CurrentY)
            .FontBold = False
            .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone

            ' Header and row formats must have the same column count. Default 1580+490+690 = 2760
            ' and DORRALIO 1520+490+750 = 2760 keep the same total width. The lines are drawn to x
            ' = 2800.
            If msPrintOrderNoAmt = "Y" Then
                ' The no-amount layout has two columns of 1990 + 675 = 2665. The check-box layout
                ' uses 1760 + 525 + 450 = 2735, with an empty "[ ]" third column on each row.
                lvColFmt = "<1990#>675"
                lvFormatStr = "      " & _T("品名", "") & "#" & _T("數量", "") & ";"
            ElseIf mvPrintOrderAddBox = "Y" Then
                .LineSpacing = 120
                lvColFmt = "<1760#^525#^450"
                lvFormatStr = "      " & _T("品名", "") & "#" & _T("數量", "") & "#" & _T("確認", "") & ";"
            Else
                lvColFmt = "<1580#^490#>690"
                If gvCustApp = "DORRALIO" Then lvColFmt = "<1520#^490#>750"
                lvFormatStr = "      " & _T("品名", "") & "#" & _T("數量", "") & "#" & _T("金額", "") & ";"
            End If

            .AddTable(lvColFmt, "", lvFormatStr)
            .FontBold = False
            .DrawLine(mvXLT, .CurrentY, 2800, .CurrentY)
            .CurrentY = .CurrentY + 20
        End With

        lvSum = 0
        lvBQTotal = 0
        lvSumNS = 0
        vsp.TextAlign = CType(6, VSPrinter8Lib.TextAlignSettings)
        vsp.FontSize = 10
        ' Only the item rows follow mvPrintOrderFontBold, because the header was already drawn.
        If mvPrintOrderFontBold = "Y" Then
            vsp.FontBold = True
        Else
            vsp.FontBold = False
        End If

        If msPrintOrderNoAmt = "Y" Then
            ' Rows use the same column widths as the header of their mode.
            lvColFmt = "1990#>675"
        ElseIf mvPrintOrderAddBox = "Y" Then
            lvColFmt = "<1760#^525#^450"
        Else
            lvColFmt = "<1580#^490#>690"
            If gvCustApp = "DORRALIO" Then lvColFmt = "<1520#^490#>750"
        End If

        lvTime = ""
        lvOrderListAll = ""
        ' A local copy is used so the round separator below is drawn at most once and the module
        ' setting is left untouched.
        lvOrderListAll = msPrintOrderListAll
        ' lvSCamt collects the amount that is exempt from service charge.
        lvSCamt = 0
        Do Until rs.EOF
            lvItemName = rs("ItemName") & ""
            lvItemType = rs("ItemType") & ""

            lvQty = Val(rs("Qty") & "")
            lvPrice = Val(rs("Price") & "")
            lvAmt = Val(rs("Amt") & "")

            lvPriceCap = rs("PriceCap") & ""

            lvRemark = rs("Remark") & ""

            If mvChkOrderSort = "Y" Then
                lvDelMark = ""
            Else
                lvDelMark = rs("DelMark") & ""
            End If
            ' Example: Qty 3, DelMark "1", Price 50 gives quantity 2 and amount 100. A line that
            ' reaches 0 is skipped before it is counted or summed.
            If lvNoSeqNo = "Y" Then
                If ValFS(lvDelMark) > 0 Then
                    lvQty = lvQty - ValFS(lvDelMark)
                    lvAmt = lvQty * lvPrice
                End If

                If lvQty = 0 Then
                    GoTo ContinueNextCRec
                End If
            End If

            lvTime = rs("OrderTime") & ""
            lvServType = rs("ServType") & ""

            ' For names ending in ")", a price caption matching either of these labels is dropped.
            ' Otherwise only the caption equal to this label is dropped.
            If lvItemName.EndsWith(")") Then
                Select Case lvPriceCap
                    Case _T("例", ""), _T("小", "")
                        '例:XXXX 小:XXXX 時間點的
                        lvPriceCap = ""
                End Select
            Else
                If lvPriceCap = _T("時價", "") Then
                    '時價的不印
                    lvPriceCap = ""
                End If
            End If

            'BQ品時間的品名
            If lvItemName.Length > 1 Then
                ' Names ending in "-." are skipped without being printed, counted or summed.
                If Mid(lvItemName, Len(lvItemName) - 1, 2) = "-." Then GoTo ContinueNextCRec
            End If

            ' A "------" line only draws a divider and adds nothing to the count or the subtotal.
            If lvItemName = "------" Then
                vsp.CurrentY = vsp.CurrentY + 100
                vsp.DrawLine(vsp.MarginLeft, vsp.CurrentY, 2800, vsp.CurrentY)
                vsp.CurrentY = vsp.CurrentY + 200
            Else
                ' Only lines with a non-negative price are counted, and this count is the item
                ' total printed after the table. From the second counted line on,
                ' mvPrintOrderAddLine draws a divider before each line.
                If lvPrice >= 0 Then lvBQTotal = lvBQTotal + 1
                If lvBQTotal > 1 Then
                    If mvPrintOrderAddLine = "Y" Then
                        vsp.CurrentY = vsp.CurrentY + 100
                        vsp.DrawLine(vsp.MarginLeft, vsp.CurrentY, 2800, vsp.CurrentY)
                        vsp.CurrentY = vsp.CurrentY + 200
                    End If
                End If
                ' S2 and SX lines get a "〜" prefix and take a remark inline when the prefixed name
                ' is under 7 characters. A1, AN, T1 and TN are wrapped in parentheses. lvSumNS
                ' adds the quantity of every type except S1, SN, T1 and TN.
                Select Case lvItemType
                    Case "S1", "SN"
                    Case "S2", "SX"
                        lvItemName = "〜" & lvItemName
                        If lvRemark <> "" And Len(lvItemName) < 7 Then
                            lvItemName = lvItemName & "[" & lvRemark & "]"
                            lvRemark = ""
                        End If
                        lvSumNS = lvSumNS + lvQty
                    Case "A1", "AN"
                        lvItemName = " (" & lvItemName & ")"
                        lvSumNS = lvSumNS + lvQty
                    Case "T1", "TN"
                        lvItemName = " (" & lvItemName & ")"
                    Case Else
                        lvSumNS = lvSumNS + lvQty
                End Select

                ' Types NS, NI, SN, SX, AN and TN are always service-exempt. Other types are
                ' exempt only when mvTakeOutNS is on and the order is in area 90 or above, has
                ' table number 0, or has this take-out ServType. CInt rounds the running total to
                ' a whole number.
                Select Case lvItemType
                    Case "NS", "NI", "SN", "SX", "AN", "TN"
                        lvSCamt = CInt(lvSCamt + lvAmt)
                    Case Else
                        If mvTakeOutNS = "Y" Then
                            If Val(lvOrderH.AreaNo) >= 90 Or lvOrderH.TblNo = 0 Then
                                lvSCamt = CInt(lvSCamt + lvAmt)
                            Else
                                If lvServType = _T("外帶", "") Then
                                    lvSCamt = CInt(lvSCamt + lvAmt)
                                End If
                            End If
                        End If
                End Select

                If msPrintOrderNoAmt = "Y" Then
                    lvFormatStr = lvItemName
                    If lvPriceCap <> "" Then
                        lvFormatStr = lvFormatStr & "-" & lvPriceCap
                    End If
                    ' The complimentary label needs a zero amount and DelMark "F" in either case,
                    ' so it can appear only with the raw item query.
                    If lvAmt = 0 And UCase(lvDelMark) = "F" Then
                        lvFormatStr = lvFormatStr & "[" & _T("招待", "") & "]"
                    End If
                    lvFormatStr = lvFormatStr & "#" & lvQty & ";"
                ElseIf mvPrintOrderAddBox = "Y" Then
                    lvFormatStr = ""
                    If lvPriceCap = "" Then
                        lvFormatStr = lvFormatStr & lvItemName & "#"
                    Else
                        lvFormatStr = lvFormatStr & lvItemName & "-" & lvPriceCap & "#"
                    End If
                    lvFormatStr = lvFormatStr & lvQty & "#[ ];"
                Else
                    lvFormatStr = ""
                    If lvPriceCap = "" Then
                        lvFormatStr = lvFormatStr & lvItemName & "#"
                    Else
                        lvFormatStr = lvFormatStr & lvItemName & "-" & lvPriceCap & "#"
                    End If
                    lvFormatStr = lvFormatStr & lvQty & "#"
                    If lvAmt = 0 And UCase(lvDelMark) = "F" Then
                        lvFormatStr = lvFormatStr & _T("招待", "") & ";"
                    Else
                        lvFormatStr = lvFormatStr & lvAmt & ";"
                    End If
                End If

                ' When all rounds are printed, a double rule marks where the requested round
                ' begins. The rule is skipped when that round's first row is also the first
                ' counted item. Clearing the flag keeps it to one occurrence.
                If lvOrderListAll = "Y" Then
                    If lvTime = pvOrderTime Then
                        If lvBQTotal = 1 Then
                            lvOrderListAll = ""
                        Else
                            vsp.DrawLine(mvXLT, vsp.CurrentY, 2800, vsp.CurrentY)
                            vsp.CurrentY = vsp.CurrentY + 30
                            vsp.DrawLine(mvXLT, vsp.CurrentY, 2800, vsp.CurrentY)
                            vsp.CurrentY = vsp.CurrentY + 100
                            lvOrderListAll = ""
                        End If
                    End If
                End If

                vsp.AddTable(lvColFmt, "", lvFormatStr)
                If lvRemark <> "" Then
                    ' A remark prints on its own 3680-wide row. The " -> " prefix is added only
                    ' when it is 12 characters or shorter and divider lines are off.
                    If mvPrintOrderAddLine = "Y" Or Len(lvRemark) > 12 Then
                        vsp.AddTable("<3680;", "", lvRemark & ";")
                    Else
                        vsp.AddTable("<3680;", "", " -> " & lvRemark & ";")
                    End If
                End If
                ' The subtotal includes every printed row, negative prices included.
                lvSum = lvSum + lvAmt
            End If
ContinueNextCRec:
            rs.MoveNext()
        Loop
        vsp.DrawLine(mvXLT, vsp.CurrentY, 2800, vsp.CurrentY)
        vsp.FontSize = 10
        vsp.CurrentY = vsp.CurrentY + 50
        vsp.Paragraph = " <" & _T("共", "") & lvBQTotal & _T("項", "") & ">"
        vsp.CurrentY = vsp.CurrentY + 100
        vsp.FontSize = 12
        vsp.FontBold = True
        vsp.TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone
        vsp.TextAlign = CType(6, VSPrinter8Lib.TextAlignSettings)
        If msPrintOrderTotal = "Y" Then
            ' Totals use a right-aligned label column of 1350 and a left-aligned value column of
            ' 1200.
            lvColFmt = ">1350#<1200;"
            lvFormatStr = _T("小計", "") & ":" & "#" & FormatFS(lvSum, gAmtFmt) & _T("元", "") & ";"
            vsp.AddTable(lvColFmt, "", lvFormatStr)
            If msPrintOrderSVC = "Y" Then
                If msPrintOrderListAll = "Y" Then
                    'FITS-330-列印餐點服務費的計算
                    lvSUMSVC = Int(((lvSum - lvSCamt) * Val(mvServiceRate) / 100) + 0.5)
                    '2019-10-11 内用
                    If mvIsCALL Then lvSUMSVC = Int(((lvSum - lvSCamt) * 15 / 100) + 0.5)

                    lvFormatStr = mvPrintCheckServiceCap & ":" & "#" & FormatFS(lvSUMSVC, gAmtFmt) & _T("元", "") & ";"
                    vsp.AddTable(lvColFmt, "", lvFormatStr)
                    ' In this path the grand total is the printed subtotal plus the locally
                    ' computed service.
                    lvTotalOrderAmt = lvSum + lvSUMSVC
                    lvFormatStr = _T("合計", "") & ":#" & FormatFS(lvTotalOrderAmt, gAmtFmt) & _T("元", "") & ";"
                    vsp.AddTable(lvColFmt, "", lvFormatStr)
                Else
                    ' lvDeductAmt is zeroed before the call. The service, total and deduction printed
                    ' below are whatever CalcOrderService leaves in lvSUMSVC, lvOrderAmt and
                    ' lvDeductAmt.
                    lvDeductAmt = 0
                    Me.CalcOrderService(lvOrderDate, lvOrderH.OrderPID, lvOrderH.AreaNo, lvOrderH.TblNo, lvOrderH.TblName, lvSUMSVC, lvOrderAmt, lvDeductAmt)
                    lvFormatStr = _T("總消費", "") & ":#" & FormatFS(lvOrderAmt, gAmtFmt) & _T("元", "") & ";"
                    vsp.AddTable(lvColFmt, "", lvFormatStr)
                    ' The service line appears only when mvCalcService is on, and the deduction
                    ' line only when CalcOrderService left a non-zero amount.
                    If mvCalcService = "Y" Then
                        lvFormatStr = mvPrintCheckServiceCap & ":" & "#" & FormatFS(lvSUMSVC, gAmtFmt) & _T("元", "") & ";"
                        vsp.AddTable(lvColFmt, "", lvFormatStr)
                    End If
                    If lvDeductAmt <> 0 Then
                        lvFormatStr = _T("抵扣額", "") & ":#" & FormatFS(lvDeductAmt, gAmtFmt) & _T("元", "") & ";"
                        vsp.AddTable(lvColFmt, "", lvFormatStr)
                    End If

                    ' lvOrderAmt leaves out the NI and NM lines that lvDeductAmt carries, so the total is
                    ' the whole order plus service.
                    lvTotalOrderAmt = lvOrderAmt + lvSUMSVC + lvDeductAmt
                    lvFormatStr = _T("總金額", "") & ":#" & FormatFS(lvTotalOrderAmt, gAmtFmt) & _T("元", "") & ";"
                    vsp.AddTable(lvColFmt, "", lvFormatStr)
                End If
            End If
        End If

        ' Footer remarks are every OrderRemark code in Code order, one paragraph each. rs can be
        ' reused here because the item loop has finished with it.
        vSQL = "Select * From xxCode Where CodeType = 'OrderRemark' Order By Code"
        If poFC Is Nothing Then
            rs = goFC.Execute(vSQL, 0)
        Else
            rs = poFC.Execute(vSQL, 0)
        End If
        If Not rs.EOF Then
            vsp.FontSize = 12
            vsp.FontBold = False
            vsp.CurrentY = vsp.CurrentY + 50

            While Not rs.EOF
                vsp.Paragraph = "   " & rs("Dscp") & ""
                rs.MoveNext()
            End While
        End If

        ' The order PID is repeated at the bottom when msPrintOrderTableAgain is on.
        If msPrintOrderTableAgain = "Y" Then
            vsp.CurrentY = vsp.CurrentY + 50
            vsp.Paragraph = " [" & _T("桌次", "") & ":" & pvOrderPID & "]"
        End If
        vsp.FontBold = True
        vsp.TextAlign = CType(6, VSPrinter8Lib.TextAlignSettings)
        vsp.FontSize = 10
        vsp.CurrentY = vsp.CurrentY + 100
        vsp.CurrentX = mvXLT + 50
        ' The slip remark and the bracketed operating date always close the slip.
        vsp.CtlText = mvSlipRemark & vbCrLf
        vsp.FontBold = False
        vsp.CtlText = "[" & gOPDate & "] " & vbCrLf
        vsp.EndDoc()

        PrintOrder58S1 = True
ExitFunction:
        ' Resume Next here keeps an error during exit from re-entering the handler.
        On Error Resume Next
        Exit Function
ErrorHandler:
        ' After logging, control returns through ExitFunction with the result still False.
        ErrorSave("frmTM88_PrintOrder58S1", "")
        GoTo ExitFunction
        Resume Next
    End Function

End Class
