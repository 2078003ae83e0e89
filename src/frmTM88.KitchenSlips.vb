' PrintKPort prints the kitchen output for one batch of order lines, meaning one order, one order
' time and one kitchen port. It reads the open header from ORDERH and the batch lines from ORDERI.
' When pvPrintList is "Y" it can print one summary slip for the whole batch on the vsp document.
' When pvPrintItem is "Y" it prints per-dish slips through PrintKPortRed or PrintKPortShortSize.
' Form-level fields such as mvHead, mvHRemark, mvPrintSNo, KPortSlipNo and mvBELL_FLAG are set
' along the way and keep their values after the call. The header read and the slip-number step
' always run before either print section, and new slip numbers are written back to ORDERI.KSMark
' so that a later run treats those lines as reprints.
Imports ADODB
Imports C1.C1FlexGrid
Imports C1.Win.C1FlexGrid
Imports VSPrinter8Lib
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The result is True when the work finishes, and also when nothing needs printing (a
    ''' suppressed take-out order or an empty batch). It stays False when the printer name is empty,
    ''' the printer is not installed or the open header cannot be read. The parameters are untyped,
    ''' so they arrive as Object and are compared as text ("Y") or as Boolean (pvPreview).
    ''' </summary>
    Public Function PrintKPort(ByVal pvOrderPID, ByVal pvOrderTime, ByVal pvKPort, ByVal pvPrinter, ByVal pvPrintList, ByVal pvPrintItem, ByVal pvPreview) As Object
        'AP220 點單出單
        'pvOrderPID, 主單號
        'pvOrderTime, 點單時間
        'pvKPort, 出單機
        'pvPrinter, 印表機
        'pvPrintList, 是否列印一張出菜單(依桌為單位)
        'pvPrintItem 是否列印分出單機出菜單
        On Error GoTo ErrorHandler

        Dim RsOrders As FitsRS
        Dim Rs As FitsRS
        Dim Rs2 As FitsRS
        Dim lsErr As String
        Dim iLineNo As Object
        Dim iQty, iAmt As Object
        Dim sOrderUserID As String
        Dim sWaitMark As String
        Dim sKPType, sKPDscp As String
        Dim sTypeNo As String
        Dim sDscp As String
        Dim sRet As Object
        Dim sServType As String
        Dim sTKID, sTKDesc As String
        Dim iPrice As Decimal
        Dim iCustTotal As Object
        Dim sItemType, sItemDscp As String
        Dim sItemName As Object
        Dim sColFmt As String
        Dim iI As Object
        Dim iS1 As Object
        Dim iTotalAmt As Decimal
        Dim mvHead As ORDERH
        Dim sNoShort As Object
        Dim sPID As Object
        Dim sRNo As Object
        Dim sKSMarkBR As String
        Dim sKSMark As String
        Dim sMemo As String
        Dim iTotalQty As Object
        Dim sPriceOrg, sPriceDscp As String
        Dim sSubItems As Object
        Dim sChangeOrder As Object
        Dim sPrt As String
        Dim sTmp, sTO As String
        Dim sPriceRateOrg As String
        Dim iL As Object
        Dim bSplit As Object

        ' The result starts as False, so each early Exit Function before the header is loaded
        ' reports failure. mvHRemark is cleared so that a remark from the previous order cannot
        ' reach this slip.
        PrintKPort = False
        sMemo = ""
        mvHRemark = ""

        ' pvPreview only switches vsp between preview and direct printing; the content built below
        ' is the same either way.
        If pvPreview = True Then
            vsp.Preview = True
        Else
            vsp.Preview = False
        End If

        ' With no printer name the error is logged and nothing is printed.
        If pvPrinter = "" Then
            lsErr = _T("廚房印表機設定錯誤(pvPrinter), 無法列印:") & pvPrinter
            WriteLog(lsErr)
            Exit Function
        End If

        ' The printer must be installed before vsp.Device is assigned, otherwise the function logs
        ' and returns False.
        If IsPrinterInstalled(pvPrinter) = False Then
            lsErr = _T("廚房印表機尚未安裝(pvPrinter), 無法列印:") & pvPrinter
            WriteLog(lsErr)
            Exit Function
        End If

        ' The device is chosen before any StartDoc, because every document in this call, including
        ' the item slips printed later, goes to this printer.
        vsp.Device = pvPrinter
        DoEvents()

        ' When mvBELL_FLAG is False, the control-font "C" text is written at the end of the
        ' summary slip. The "chkNoBell" setting set to "Y", or the printer named "CPrinter", makes
        ' the flag True, so that text is not written.
        If GetSetting("BK3", "KP", "chkNoBell", "") = "Y" Then
            mvBELL_FLAG = True
        ElseIf pvPrinter = "CPrinter" Then
            mvBELL_FLAG = True
        Else
            mvBELL_FLAG = False
        End If

        ' A new ORDERH is made for each call, so no field from an earlier order survives.
        mvHead = New ORDERH

        ' Only orders still open (OPDate Is Null) can be printed. If no such header exists, the
        ' error is logged and the function returns False.
        vSQL = " SELECT *"
        vSQL = vSQL & " From ORDERH"
        vSQL = vSQL & " Where OPDate Is Null"
        vSQL = vSQL & "   AND OrderPID = " & QuotStr(pvOrderPID)
        Rs = FitsDB.goFC.Execute(vSQL)

        If Rs.EOF = True Then
            lsErr = _T("無法讀取點單主檔:") & pvOrderPID
            WriteLog(lsErr)
            Exit Function
        End If

        mvHead.AreaNo = Rs.Item("AreaNo")
        mvHead.CheckNo = Rs.Item("CheckNo")
        mvHead.CustTotal = Rs.Item("CustTotal")
        mvHead.OPDate = Rs.Item("OPDate")
        mvHead.OrderDate = Rs.Item("OrderDate")
        mvHead.OrderPID = Rs.Item("OrderPID")
        mvHead.TblName = Rs.Item("TblName")
        mvHead.TblNo = Rs.Item("TblNo")
        mvHead.TblSeq = Rs.Item("TblSeq")
        mvHead.UserID = Rs.Item("UserID") & ""
        mvHead.ServID = Rs.Item("ServID") & ""
        ' AreaNo is assigned a second time through ValFS, and this numeric value is the one kept.
        ' The take-out test (>= 90) and the TBLAREA lookup below both use it.
        mvHead.AreaNo = ValFS(Rs.Item("AreaNo") & "")
        mvHead.FileDate = Rs.Item("FileDate") & ""
        mvHead.UpdDate = Rs.Item("UpdDate") & ""
        mvHRemark = Rs.Item("Remark") & ""

        ' For a grouped booking whose remark starts with "桌數:", the names of the open linked
        ' tables are appended to it. These are orders whose Remark is "主:" plus this table name
        ' and whose CheckNo has at most 6 characters, in area and table order. For example, a
        ' remark of "桌數:3" with linked tables A2 and A3 becomes "桌數:3/A2/A3".
        If LeftFS(mvHRemark, 3) = _T("桌數:") Then
            vSQL = "SELECT TblName, OrderPID, OrderAmt , 'V' "
            vSQL = vSQL & " From OrderH "
            vSQL = vSQL & " WHERE OPDate is NULL "
            vSQL = vSQL & "   AND len(CheckNo) <= 6 "
            vSQL = vSQL & "   AND Remark = " & QuotStr(_T("主:") & mvHead.TblName)
            vSQL = vSQL & " order by areano , tblno "

            Rs = FitsDB.goFC.Execute(vSQL)
            While Not Rs.EOF
                mvHRemark = mvHRemark & "/" & Rs.Item("TblName")
                Rs.MoveNext()
            End While
        End If

        ' An order counts as take-out when its numeric area is 90 or higher, or when the order ID
        ' begins with one of the four two-character take-out prefixes listed below.
        Dim bTakeOut As Object
        bTakeOut = False
        If mvHead.AreaNo >= 90 Then
            bTakeOut = True
        Else
            Select Case LeftFS(pvOrderPID, 2)
                Case _T("外賣")
                    bTakeOut = True
                Case _T("外帶")
                    bTakeOut = True
                Case _T("外送")
                    bTakeOut = True
                Case _T("(外")
                    bTakeOut = True
            End Select
        End If

        ' With mvKPNoTakeOut set to "Y", take-out orders print nothing at all. The function still
        ' returns True, so the batch counts as handled.
        If mvKPNoTakeOut = "Y" Then
            If bTakeOut = True Then
                Return True
            End If
        End If

        ' The area Remark is kept in sTKDesc. The value "RED" later selects red printing for both
        ' the summary header and every item slip.
        vSQL = "Select * From TBLAREA"
        vSQL = vSQL & " WHERE AreaNo = " & mvHead.AreaNo
        Rs = FitsDB.goFC.Execute(vSQL)
        sTKDesc = ""
        If Rs.EOF = False Then
            sTKDesc = Rs.Item("Remark") & ""
        End If
        ' The batch is every open line with this order, time and port whose ItemName does not
        ' start with "^", in ListNo order. The summary section rewinds this recordset with
        ' MoveFirst. The item section reuses it when no sort mode replaced it.
        vSQL = " SELECT *"
        vSQL = vSQL & " From ORDERI"
        vSQL = vSQL & " WHERE OrderPID = " & QuotStr(pvOrderPID)
        vSQL = vSQL & "   AND OPDate Is Null"
        vSQL = vSQL & "   AND OrderTime = " & QuotStr(pvOrderTime)
        vSQL = vSQL & "   AND KPort = " & QuotStr(pvKPort)
        vSQL = vSQL & "   AND Left(ItemName, 1) <> '^' "
        vSQL = vSQL & "   ORDER BY ListNO"
        RsOrders = FitsDB.goFC.ExecuteSet(vSQL)
        ' An empty batch returns True without starting a document.
        If RsOrders.EOF = True Then
            Return True
        End If
        ' The first line of the batch supplies the ordering user and the kitchen type for the
        ' whole slip. If GetCodeDscp finds no KPTYPE entry, the raw type code becomes the
        ' department label. The sDscp value it returns can be "RED", which turns the header red.
        sOrderUserID = RsOrders.Item("OrderUserID") & ""
        sKPType = RsOrders.Item("RefKPType") & ""
        sKPDscp = ""
        sDscp = ""
        If GetCodeDscp("KPTYPE", sKPType, sKPDscp, sDscp) = False Then
            sKPDscp = sKPType
        End If
        sWaitMark = RsOrders.Item("KPMark") & ""
        ' A blank KPMark means this batch has not been printed before, so a new summary number is
        ' drawn. A port name of up to four characters is used as the counter key together with
        ' gvNoByDate. A longer name uses its last four characters, with the last six characters of
        ' gvNoByDate plus "KP". If numbering fails, the error is logged and the slip prints as
        ' number 0.
        If sWaitMark = "" Then
            If Len(pvKPort) <= 4 Then
                sPID = pvKPort
                sNoShort = gvNoByDate
            Else
                sPID = RightFS(pvKPort, 4)
                sNoShort = RightFS(gvNoByDate, 6) & "KP"
            End If
            If FitsDB.goFC.GetNextXXNo(sPID, sNoShort, KPortSlipNo, sMemo) = False Then
                lsErr = _T("編號程序錯誤-") & "KPort:" & pvKPort & "/NoBy:" & gvNoByDate
                WriteLog(lsErr)
                KPortSlipNo = 0
            End If
            ' gvHideTimeMark "Y" or "P" prints the department label with no number. Otherwise the
            ' label shows whether the order was added to (FileDate differs from UpdDate) and pads
            ' the number to four digits, so 7 prints as "0007".
            Select Case gvHideTimeMark
                Case "Y"
                    mvPrintSNo = sKPDscp & _T("出菜單")
                Case "P"
                    mvPrintSNo = sKPDscp & _T("出菜單")
                Case Else
                    If mvHead.FileDate <> mvHead.UpdDate Then
                        mvPrintSNo = sKPDscp & _T("加點單-") & FormatFS(KPortSlipNo, "0000")
                    Else
                        mvPrintSNo = sKPDscp & _T("出菜單-") & FormatFS(KPortSlipNo, "0000")
                    End If
            End Select
        Else
            ' When KPMark is already set, its value is reused as the slip number. Types "AK" and
            ' "KA" keep the normal label, and all other types get the reprint label. The second
            ' Select then overrides both labels: "Y" drops the mark, and "P" shows "-C" plus its
            ' last two characters, so "0123" becomes "-C23".
            KPortSlipNo = ValFS(sWaitMark)
            Select Case sKPType
                Case "AK", "KA"
                    mvPrintSNo = sKPDscp & _T("出菜單-") & sWaitMark
                Case Else
                    mvPrintSNo = sKPDscp & _T("補印單-") & sWaitMark
            End Select
            Select Case gvHideTimeMark
                Case "Y"
                    mvPrintSNo = sKPDscp & _T("出菜單")
                Case "P"
                    mvPrintSNo = sKPDscp & _T("出菜單-C") & RightFS(sWaitMark, 2)
            End Select
        End If

        ' When no summary is wanted, control jumps straight to the item-slip section. RsOrders is
        ' then still the ListNo-ordered batch.
        If pvPrintList <> "Y" Then
            GoTo PrintItem
        End If

        '列印出菜單総表
        With vsp
            ' DocName carries the printer, the department, the order and the slip number. It is
            ' written to the printer's log file after EndDoc when mvLogMode is "Y".
            .DocName = _T("[出單機_") & pvPrinter & "]" & _T("[部門_") & sKPDscp & "]" & _T("[桌次_") & mvHead.OrderPID & "]" & _T(" 總單號:") & FormatFS(KPortSlipNo, "0000")
            .StartDoc()
            ' The "chkPrintKPortRED" setting, or a KPTYPE description of "RED", selects the red
            ' header layout below.
            sRet = GetSetting("BK3", "KP", "chkPrintKPortRED", "")
            '-----------
            If mvChkPrintKPortCust = "Y" Then
                ' The customer count is shown as the number followed by "位" only when
                ' mvChkPrintKPortCust is "Y". It is appended below only if the count is above
                ' zero.
                iCustTotal = mvHead.CustTotal & _T("位")
            Else
                iCustTotal = ""
            End If
            With vsp
                .LineSpacing = 110  '2014/08/06 替換字序後又拉選一行, 改為110
                .SpaceBefore = 50
                ' A top margin is applied only when it is positive; zero keeps the document's own
                ' starting position.
                If miKPortTopMargin > 0 Then .CurrentY = miKPortTopMargin
                .TextAlign = TextAlignSettings.taLeftBaseline
                ' In the red layout, a blank line is written in the "8 cpi (RED)" printer font and
                ' CurrentY is then moved back up 250, so the header line takes the space of that
                ' blank line. The blank line in the "8 cpi" font after the header, followed by a
                ' move up of 300, follows the same pattern.
                If sRet = "Y" Or sDscp = "RED" Then
                    .FontName = "8 cpi (RED)" : .FontSize = 8 : .CtlText = " " & vbCrLf
                    .CurrentY = .CurrentY - 250
                    .FontName = "Arial" : .FontSize = 13 : .CtlText = pvPrinter & "     " & mvPrintSNo & "" & vbCrLf
                    .FontName = "8 cpi" : .FontSize = 8 : .CtlText = " " & vbCrLf
                    .CurrentY = .CurrentY - 300
                Else
                    ' In the plain layout, a "<RED>" paragraph in the red font still comes before
                    ' the header when the area Remark is "RED", or when the order is take-out and
                    ' mvKPTakeOutRED is "Y". A 2800-wide rule then underlines the header.
                    If sTKDesc = "RED" Then
                        vsp.FontBold = False
                        vsp.FontName = "8 cpi (RED)"
                        vsp.FontSize = 8
                        vsp.Paragraph = "<RED>"
                    ElseIf mvKPTakeOutRED = "Y" And bTakeOut = True Then
                        vsp.FontBold = False
                        vsp.FontName = "8 cpi (RED)"
                        vsp.FontSize = 8
                        vsp.Paragraph = "<RED>"
                    End If
                    .FontName = "Arial" : .FontSize = 13 : .FontBold = False : .CtlText = pvPrinter & "     " & mvPrintSNo & "" & vbCrLf
                    .DrawLine(0, .CurrentY, 2800, .CurrentY)
                    .CurrentY = .CurrentY + 90
                End If
                '-----------
                .FontName = "Arial" : .FontSize = 20 : .FontBold = True
                ' msPrintNoSeqNo "Y" prints the table name on the large line; otherwise the order
                ' ID is printed. The customer text is appended only when CustTotal is numerically
                ' above zero.
                If msPrintNoSeqNo = "Y" Then
                    If ValFS(mvHead.CustTotal) > 0 Then
                        sTmp = _T(" 桌: ") & mvHead.TblName & "  " & iCustTotal
                    Else
                        sTmp = _T(" 桌: ") & mvHead.TblName
                    End If
                    .CtlText = sTmp & vbCrLf
                Else
                    '2014/08/12 加大一倍
                    If ValFS(mvHead.CustTotal) > 0 Then
                        sTmp = " " & pvOrderPID & "  " & iCustTotal
                    Else
                        sTmp = "    " & pvOrderPID
                    End If
                    .CtlText = sTmp & vbCrLf
                End If
                DoEvents()
                ' From here on, the configured kitchen line spacing replaces the fixed 110 used
                ' for the header.
                .LineSpacing = miKPortLineSpace
                '------------2015/09/11 加上 Remark
                If mvChkPrintKPremark = "Y" Then
                    ' The header remark, including any linked table names added above, prints in
                    ' brackets at size 14 only when mvChkPrintKPremark is "Y" and the remark is
                    ' not empty.
                    If mvHRemark <> "" Then
                        .FontSize = 14
                        .CurrentY = .CurrentY + 30
                        sTmp = "   [" & mvHRemark & "]"
                        .Paragraph = sTmp
                    End If
                End If
                '-----------
                .FontSize = 10 : .FontBold = False
                .CurrentY = .CurrentY + 30
                ' The ordering user is padded to 16 positions so the time column lines up. The
                ' date shown is the last five characters of gOPDate, followed by the order time as
                ' HH:mm.
                sTmp = FixLenLeft(_T("點單: ") & sOrderUserID, 16)
                sTmp = sTmp & _T("時間: ") & RightFS(gOPDate, 5) & "  " & FormatFS(pvOrderTime, "HH:mm")
                .Paragraph = sTmp
                .DrawLine(.MarginLeft, .CurrentY, mvWidth, .CurrentY)
                .FontName = "Arial"
                .TableBorder = TableBorderSettings.tbNone
                ' KPortFORM picks the columns. "ORDER" prints name, quantity and amount;
                ' "KPAlertQty" puts quantity first; anything else prints name then quantity. For
                ' the last two, the sColFmt set here is also used for every item row, because only
                ' "ORDER" sets a new one below.
                Select Case KPortFORM
                    Case "ORDER"
                        .FontSize = 11
                        sColFmt = "<2150#^650#>850"
                        sTmp = _T("      品名#數量#金額;")
                    Case "KPAlertQty"
                        .FontSize = 8
                        sColFmt = "<650#<3000"
                        sTmp = _T("數量#        品名;")
                    Case Else
                        .FontSize = 8
                        sColFmt = "<3000#<650"
                        sTmp = _T("        品名#數量;")
                End Select

                ' The column header row is written with the format chosen above. Its fields are
                ' separated by "#" and the row ends with ";", the same form the item rows use
                ' below.
                .AddTable(sColFmt, "", sTmp)
                .DrawLine(.MarginLeft, .CurrentY, mvWidth, .CurrentY)
                .CurrentY = .CurrentY + 50
            End With
            ' Only "ORDER" gets a new row format, with widths 2170/570/910 and centred quantity
            ' and amount. "KPAlertQty" rows print in bold at gvKPFontSize. Each form resets the
            ' border and alignment, because the header code changed the fonts.
            Select Case KPortFORM
                Case "ORDER"
                    vsp.TableBorder = TableBorderSettings.tbNone
                    vsp.TextAlign = TextAlignSettings.taLeftBaseline
                    vsp.FontSize = 13
                    vsp.FontBold = False
                    sColFmt = "2170#^570#^910"
                Case "KPAlertQty"
                    vsp.TableBorder = TableBorderSettings.tbNone
                    vsp.TextAlign = TextAlignSettings.taLeftBaseline
                    vsp.FontSize = gvKPFontSize
                    vsp.FontBold = True
                Case Else
                    vsp.TableBorder = TableBorderSettings.tbNone
                    vsp.TextAlign = TextAlignSettings.taLeftBaseline
                    vsp.FontSize = gvKPFontSize
                    vsp.FontBold = False
            End Select

            ' The recordset is rewound because its first row was already read for the header
            ' fields. A sort mode below may replace it entirely.
            RsOrders.MoveFirst()

            ' "Y" groups lines by store, type, menu item number (joined from MenuItem) and the
            ' printed attributes, and sums Qty and Amt. Two identical lines with Qty 1 therefore
            ' print as one row with Qty 2. "G" groups the same way without type or menu number.
            ' "S" keeps single lines but orders them by type and menu number. "T" orders by
            ' TypeNo, StoreID and ListNo. Any other value keeps ListNo order.
            If mvSortByType = "Y" Then

                vSQL = "Select i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
                vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
                vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
                vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID)
                vSQL = vSQL & "   AND i.OPDate Is Null"
                vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime)
                vSQL = vSQL & "   AND i.KPort = " & QuotStr(pvKPort)
                vSQL = vSQL & "   AND Left(i.ItemName, 1) <> '^' "
                vSQL = vSQL & " Group by i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark"
                vSQL = vSQL & " Order By i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark"
                RsOrders = FitsDB.goFC.Execute(vSQL)
            ElseIf mvSortByType = "G" Then

                vSQL = "Select i.StoreID, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
                vSQL = vSQL & " From ORDERI i "
                vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID)
                vSQL = vSQL & "   AND i.OPDate Is Null"
                vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime)
                vSQL = vSQL & "   AND i.KPort = " & QuotStr(pvKPort)
                vSQL = vSQL & "   AND Left(i.ItemName, 1) <> '^' "
                vSQL = vSQL & " Group by i.StoreID, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark"
                vSQL = vSQL & " Order By i.StoreID, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark"
                RsOrders = FitsDB.goFC.Execute(vSQL)
            ElseIf mvSortByType = "S" Then

                vSQL = "Select i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark , Qty , Amt "
                vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
                vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
                vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID)
                vSQL = vSQL & "   AND i.OPDate Is Null"
                vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime)
                vSQL = vSQL & "   AND i.KPort = " & QuotStr(pvKPort)
                vSQL = vSQL & "   AND Left(i.ItemName, 1) <> '^' "
                vSQL = vSQL & " Order By i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark"
                RsOrders = FitsDB.goFC.Execute(vSQL)
            ElseIf mvSortByType = "T" Then

                vSQL = "Select i.* "
                vSQL = vSQL & " From ORDERI i  "
                vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID)
                vSQL = vSQL & "   AND i.OPDate Is Null"
                vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime)
                vSQL = vSQL & "   AND i.KPort = " & QuotStr(pvKPort)
                vSQL = vSQL & "   AND Left(i.ItemName, 1) <> '^' "
                vSQL = vSQL & " Order By i.TypeNo, i.StoreID, i.ListNo"
                RsOrders = FitsDB.goFC.Execute(vSQL)

            End If

            ' iS1 counts printed lines and iTotalQty sums quantities for the footer. Both start at
            ' zero for each summary.
            iLineNo = 0
            iS1 = 0
            iTotalQty = 0

            ' A "---" row forces a page break. The new page repeats the slip label and order ID
            ' with the continuation mark, so a slip split across pages can be matched.
            Do While RsOrders.EOF = False
                sItemName = RsOrders.Item("ItemName") & ""
                If sItemName = "---" Then
                    vsp.DrawLine(.MarginLeft, .CurrentY, mvWidth, .CurrentY)
                    vsp.Paragraph = _T("      (續次頁)")
                    vsp.NewPage()
                    vsp.Paragraph = mvPrintSNo & "  " & pvOrderPID & _T(" (續)")
                    vsp.DrawLine(.MarginLeft, .CurrentY, mvWidth, .CurrentY)
                    vsp.CurrentY = vsp.CurrentY + 50
                Else
                    sPriceDscp = RsOrders.Item("Remark") & ""

                    ' When mvKPFire is set, lines whose Remark starts with "^" are skipped through
                    ' NextKPort, so they never reach the counters or the printout.
                    If Not mvKPFire = "" And LeftFS(sPriceDscp, 1) = "^" Then
                        GoTo NextKPort
                    End If

                    ' A "------" row prints an indented separator with extra space above and
                    ' below. It is not counted.
                    If sItemName = "------" Then
                        vsp.CurrentY = vsp.CurrentY + 100
                        vsp.DrawLine(vsp.MarginLeft + 100, vsp.CurrentY, mvWidth, vsp.CurrentY)
                        vsp.CurrentY = vsp.CurrentY + 200
                    Else

                        ' Row numbers are counted by the loop in "Y" and "ITEM" modes. Otherwise
                        ' they are taken from ListNo.
                        If mvSortByType = "Y" Or mvSortByType = "ITEM" Then
                            iLineNo = iLineNo + 1
                        Else
                            iLineNo = ValFS(RsOrders.Item("ListNo") & "")
                        End If

                        sChangeOrder = False

                        sItemDscp = sItemName : sItemType = RsOrders.Item("ItemType") & ""
                        iQty = ValFS(RsOrders.Item("Qty") & "")
                        iAmt = ValFS(RsOrders.Item("Amt") & "") : sTKID = RsOrders.Item("PriceCap") & ""
                        ' The "G" query has no TypeNo column, so "0" is used for the MenuItem
                        ' lookups below.
                        If mvSortByType = "G" Then
                            sTypeNo = "0"
                        Else
                            sTypeNo = RsOrders.Item("TypeNo") & ""
                        End If
                        iPrice = ValFS(RsOrders.Item("Price") & "")
                        ' When the item name already ends with ")", a PriceCap of "例" or "小" is
                        ' dropped, so the name gets no extra suffix.
                        If RightFS(sItemDscp, 1) = ")" Then
                            Select Case sTKID
                                Case _T("例"), _T("小")
                                    sTKID = ""
                            End Select
                        End If
                        sPriceOrg = ""
                        ' With mvKPPrintMenuRemark set to "Y", the printed name is replaced by
                        ' MenuItem.Remark when that is non-empty and not numeric; a Remark of "12"
                        ' is ignored. Set parts S2, SX and S3 are looked up by name alone among
                        ' TypeNo below 900, and the lowest TypeNo wins. Other items must match
                        ' both TypeNo and name.
                        If mvKPPrintMenuRemark = "Y" Then
                            Select Case sItemType
                                Case "S2", "SX", "S3"
                                    'S3(份數價格不為0) 可指定顯示 Remark
                                    vSQL = "Select * FROM MENUITEM"
                                    vSQL = vSQL & " WHERE ItemName = " & QuotStr(sItemName)
                                    vSQL = vSQL & "  and typeno < 900 "
                                    vSQL = vSQL & "  Order By TypeNo "
                                    Rs2 = FitsDB.goFC.Execute(vSQL)
                                    If Rs2.EOF = False Then
                                        If Not Rs2.Item("Remark") & "" = "" And Not IsNumeric(Rs2.Item("Remark") & "") Then
                                            sItemDscp = Rs2.Item("Remark") & ""
                                        End If
                                    End If
                                Case Else
                                    '一般菜
                                    vSQL = "Select * FROM MENUITEM"
                                    vSQL = vSQL & " WHERE TypeNo = " & sTypeNo
                                    vSQL = vSQL & "   AND ItemName = " & QuotStr(sItemName)
                                    Rs2 = FitsDB.goFC.Execute(vSQL)
                                    If Rs2.EOF = False Then
                                        If Not Rs2.Item("Remark") & "" = "" And Not IsNumeric(Rs2.Item("Remark") & "") Then
                                            sItemDscp = Rs2.Item("Remark") & ""
                                        End If
                                    End If
                            End Select

                        End If
                        ' gvKPPrintItemCode runs after the remark step, so a non-empty ItemCode
                        ' wins over both the name and the menu remark.
                        If gvKPPrintItemCode = "Y" Then
                            vSQL = "Select * FROM MENUITEM"
                            vSQL = vSQL & " WHERE TypeNo = " & sTypeNo
                            vSQL = vSQL & "   AND ItemName = " & QuotStr(sItemName)
                            Rs2 = FitsDB.goFC.Execute(vSQL)
                            Dim sItemCode As String
                            sItemCode = ""
                            If Rs2.EOF = False Then
                                sItemCode = Rs2.Item("ItemCode") & ""
                                If sItemCode <> "" Then
                                    sItemDscp = sItemCode
                                End If
                            End If
                        End If

                        ' Counting rule: S1/SN and unlisted types count as one line each. Set
                        ' parts S2/S3/SX also count and are indented with " -". Add-ons
                        ' A1/T1/AN/TN are wrapped in " -(...)" and are not counted. iTotalQty sums
                        ' quantities, not amounts, and is the N in the [共N項] footer.
                        Select Case sItemType
                            Case "S1", "SN"
                                iS1 = iS1 + 1
                                iTotalQty = iTotalQty + iQty
                            Case "S2", "S3", "SX"
                                iS1 = iS1 + 1
                                sItemDscp = " -" & sItemDscp
                                iTotalQty = iTotalQty + iQty
                            Case "A1", "T1", "AN", "TN"
                                sItemDscp = " -(" & sItemDscp & ")"
                            Case Else
                                iS1 = iS1 + 1
                                iTotalQty = iTotalQty + iQty
                        End Select

                        ' The PriceCap tag goes in front with "*" for "KPAlertQty" and after the
                        ' name with "-" for other forms, so "Soup" with tag "L" prints as "L*Soup"
                        ' or "Soup-L". A "時價" tag also shows the price, as in "Soup-時價(380)". A
                        ' "[換]" tag can print a red change banner. It then sets sChangeOrder so
                        ' the font is restored after the row.
                        If Not sTKID = "" Then
                            If KPortFORM = "KPAlertQty" Then
                                sItemDscp = sTKID & "*" & sItemDscp
                            Else
                                sItemDscp = sItemDscp & "-" & sTKID
                            End If
                            Select Case sTKID
                                Case _T("時價")
                                    sItemDscp = sItemDscp & "(" & iPrice & ")"
                                Case _T("[換]")
                                    If mvKPChangeItemRed = "Y" Then
                                        vsp.FontName = "8 cpi (RED)"
                                        vsp.FontSize = 12
                                        vsp.CtlText = _T("  ..<<換菜>>.. ") & vbCrLf
                                        vsp.FontName = "Arial"
                                        vsp.FontSize = gvKPFontSize
                                        sChangeOrder = True
                                    End If
                            End Select
                        End If

                        sItemDscp = sItemDscp & sPriceOrg

                        ' A line with a non-zero price but a zero amount gets the "[招]" suffix.
                        If iAmt = 0 And Not iPrice = 0 Then
                            sItemDscp = sItemDscp & _T("[招]")
                        End If
                        sTmp = ""
                        ' "!R" at the end of the name, or mvKPItemRed2 with a quantity above 1,
                        ' writes a blank line in the red font and moves CurrentY back up before
                        ' the row. sChangeOrder then restores the font after the row. The row text
                        ' is the name, then " -[" plus the line Remark when there is one, then "#"
                        ' and the quantity.
                        If ValFS(iQty) > 0 Then
                            If RightFS(sItemName, 2) = "!R" Then '2015/07/15
                                vsp.FontName = "8 cpi (RED)"
                                vsp.FontSize = 12
                                vsp.CtlText = "          " & vbCrLf
                                vsp.CurrentY = vsp.CurrentY - 250
                                vsp.FontName = "Arial"
                                vsp.FontSize = gvKPFontSize
                                sChangeOrder = True
                            ElseIf mvKPItemRed2 = "Y" And ValFS(iQty) > 1 Then
                                vsp.FontName = "8 cpi (RED)"
                                vsp.FontSize = 12
                                vsp.CtlText = "        " & vbCrLf
                                vsp.CurrentY = vsp.CurrentY - 300
                                vsp.FontName = "Arial"
                                vsp.FontSize = gvKPFontSize
                                sChangeOrder = True
                            End If
                            If sPriceDscp = "" Then
                                sTmp = sItemDscp
                            Else
                                sTmp = sItemDscp & " -[" & sPriceDscp & "]"
                            End If
                            sTmp = sTmp & "#" & iQty
                        Else
                            ' A zero or negative quantity is a return notice. The line count added
                            ' above is taken back, and the quantity prints as a positive figure,
                            ' e.g. Qty -2 gives " 退2份". iTotalQty has already added the negative
                            ' quantity, so three dishes with one returned give [共2項].
                            iS1 = iS1 - 1
                            vsp.FontName = "8 cpi (RED)"
                            vsp.FontSize = 12
                            vsp.CtlText = _T("  ..<<通知>>.. ") & vbCrLf
                            sChangeOrder = True
                            If sPriceDscp = "" Then
                                If Not sTKID = "" Then
                                    sTmp = sItemDscp & _T(" 退") & (iQty * -1) & sTKID & _T("#退")
                                Else
                                    sTmp = sItemDscp & _T(" 退") & (iQty * -1) & _T("份") & _T("#退")
                                End If
                            Else
                                If Not sTKID = "" Then
                                    sTmp = sItemDscp & "<" & sPriceDscp & ">" & _T(" 退") & (iQty * -1) & sTKID & _T("#退")
                                Else
                                    sTmp = sItemDscp & "<" & sPriceDscp & ">" & _T(" 退") & (iQty * -1) & _T("份") & _T("#退")
                                End If
                            End If
                            vsp.FontName = "Arial"
                            vsp.FontSize = gvKPFontSize
                        End If
                        ' A line with zero quantity and zero amount overrides the return text with
                        ' a "#快" row, for example "Soup 0份#快". This check runs after the return
                        ' branch, so such lines never print as returns.
                        If iQty = 0 And iAmt = 0 Then
                            sTmp = sItemDscp & " " & iQty & _T("份") & _T("#快")
                        End If
                        ' "ORDER" adds the amount as a third column. "KPAlertQty" rebuilds the row
                        ' with the quantity first and adds " *" when the tag is "SET". Its
                        ' non-positive lines become "退!#" rows, or "快!#" rows that use the raw
                        ' ItemName, when the quantity and amount are both zero. Other forms only
                        ' close the row.
                        Select Case KPortFORM
                            Case "ORDER"
                                sTmp = sTmp & "#" & iAmt & ";"
                            Case "KPAlertQty"
                                If ValFS(iQty) > 0 Then
                                    If sTKID = "SET" Then
                                        sTO = " *"
                                    Else
                                        sTO = ""
                                    End If
                                    If sPriceDscp = "" Then
                                        sTmp = iQty & sTO & "#" & sItemDscp & ";"
                                    Else
                                        sTmp = iQty & sTO & "#" & sItemDscp & " <" & sPriceDscp & ">" & ";"
                                    End If
                                Else
                                    If sPriceDscp = "" Then
                                        sTmp = _T("退!#") & sItemDscp & _T(" 退") & (iQty * -1) & _T("份") & ";"
                                    Else
                                        sTmp = _T("退!#") & sItemDscp & "<" & sPriceDscp & ">" & _T(" 退") & (iQty * -1) & _T("份") & ";"
                                    End If
                                    If iQty = 0 And iAmt = 0 Then
                                        sTmp = _T("快!#") & sItemName & " " & iQty & _T("份") & ";"
                                    End If
                                End If

                            Case Else
                                sTmp = sTmp & ";"

                        End Select

                        vsp.AddTable(sColFmt, "", sTmp)
                        ' After any red-marked row, a blank line in the "8 cpi" font, with
                        ' CurrentY moved back 300, and a reset to Arial restore normal printing
                        ' for the next row.
                        If sChangeOrder = True Then
                            vsp.FontName = "8 cpi" : vsp.FontSize = 12 : vsp.CtlText = "          " & vbCrLf
                            vsp.CurrentY = vsp.CurrentY - 300
                            vsp.FontName = "Arial"
                            vsp.FontSize = gvKPFontSize
                            sChangeOrder = False
                        End If

                        iTotalAmt = iTotalAmt + ValFS(RsOrders.Item("Amt") & "")
                        ' The rows after an item are scanned, and each add-on (A1/T1/AN/TN) is
                        ' folded into one indented sub-line. Add-on "Egg" with Qty 1 and add-on
                        ' "Rice" with Qty 2 and remark "big" give "-Egg Rice*2-big ". Because
                        ' add-ons are consumed here, the add-on case above applies only to an
                        ' add-on row that is not directly after a printed item.
                        sSubItems = "-"
                        While RsOrders.EOF = False
                            RsOrders.MoveNext()

                            ' At the end of the data the cursor goes back to the last row, so the
                            ' MoveNext at NextKPort reaches EOF and the outer loop ends.
                            If RsOrders.EOF = True Then
                                RsOrders.MoveLast()
                                Exit While
                            End If

                            sItemType = RsOrders.Item("ItemType") & ""
                            Select Case sItemType
                                Case "A1", "T1", "AN", "TN"
                                    iQty = ValFS(RsOrders.Item("Qty") & "")
                                    sPriceDscp = RsOrders.Item("Remark") & ""

                                    If Not sPriceDscp = "" Then
                                        sPriceDscp = "-" & sPriceDscp
                                    End If
                                    If iQty > 1 Then
                                        sSubItems = sSubItems & RsOrders.Item("ItemName") & "*" & iQty & sPriceDscp & " "
                                    Else
                                        sSubItems = sSubItems & RsOrders.Item("ItemName") & sPriceDscp & " "
                                    End If

                                Case Else
                                    ' A non-add-on row is stepped back over, so the MoveNext at
                                    ' NextKPort lands on it and it is printed as the next item.
                                    ' Without this step, that item would be skipped.
                                    RsOrders.MovePrevious()
                                    Exit While
                            End Select
                        End While

                        If sSubItems <> "-" Then
                            vsp.AddTable("<200#<3100#350", "", "#" & sSubItems & "#;")
                        End If


                    End If
                End If
NextKPort:
                RsOrders.MoveNext()
            Loop

            ' The footer shows "[共N項]" padded to 12 positions on the left and the people count
            ' right-aligned in 12. The count is left blank when CustTotal is not above zero.
            vsp.DrawLine(.MarginLeft, .CurrentY, mvWidth, .CurrentY)
            vsp.CurrentY = vsp.CurrentY + 100
            vsp.LineSpacing = 120
            vsp.SpaceBefore = 100
            vsp.FontName = _T("細明體")
            vsp.FontSize = 12
            vsp.TextAlign = TextAlignSettings.taLeftBaseline
            If ValFS(mvHead.CustTotal) > 0 Then sTmp = _T("人數: ") & mvHead.CustTotal Else sTmp = ""
            'Print Total Count
            sTmp = FixLenLeft(_T("[共") & iTotalQty & _T("項") & "]", 12) & FixLenRight(sTmp, 12)
            .Paragraph = sTmp
            If RightFS(sKPDscp, 1) = "*" Then  '2015/02/27
                vSQL = " SELECT PriceCap, Sum(Qty) as SumQty "
                vSQL = vSQL & " From ORDERI"
                vSQL = vSQL & " WHERE OrderPID = " & QuotStr(pvOrderPID)
                vSQL = vSQL & "   AND OPDate Is Null"
                vSQL = vSQL & "   AND OrderTime = " & QuotStr(pvOrderTime)
                vSQL = vSQL & "   AND KPort = " & QuotStr(pvKPort)
                vSQL = vSQL & "   AND Left(ItemName, 1) <> '^' "
                vSQL = vSQL & "   GROUP By PriceCap "
                Rs2 = FitsDB.goFC.Execute(vSQL)
                While Rs2.EOF = False
                    Rs2.MoveNext()
                End While
            End If

            ' The control-font "C" is written only while mvBELL_FLAG is False. The flag is then
            ' set to True, and in the item section only "CPrinter" and mvBELL_ALL change it again.
            If mvBELL_FLAG = False Then
                .FontName = "control" : .CtlText = "C"
            End If
            mvBELL_FLAG = True

            ' EndDoc ends the summary document. DocName is reset to the program name afterwards,
            ' so later documents do not carry this slip's name.
            .EndDoc()
            If mvLogMode = "Y" Then
                lsErr = vsp.DocName
                WriteLog(lsErr, pvPrinter & ".log")
            End If
            .DocName = App.EXEName
            sPrt = "Y"
            '----------
        End With

' Both the summary path and the skip from above arrive here. Without pvPrintItem "Y", the function
' returns True with only the summary printed.
PrintItem:
        If pvPrintItem <> "Y" Then
            PrintKPort = True
            Exit Function
        End If
        If pvPrinter = "CPrinter" Then
            mvBELL_FLAG = True
        End If
        ' mvTakeOutNoSlip drops per-dish slips for take-out orders. Any summary above has already
        ' been printed at this point.
        If mvTakeOutNoSlip = "Y" Then
            If bTakeOut = True Then
                Return True
            End If
        End If

        iL = 0 : sKSMark = ""
        ' "ITEM" mode prints one slip per distinct dish group: identical lines from the same user
        ' and time are summed, and the smallest RNo and ListNo are taken. The group also includes
        ' KSMark, so lines already numbered and lines not yet numbered never merge.
        If mvSortByType = "ITEM" Then
            vSQL = "Select i.StoreID, i.OrderUserID, i.OrderTime ,i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt , i.OrderPID, i.TblName, i.KSMark, i.DelMark, Min(i.RNo) as RNo, Min(i.ListNo) as ListNo "
            vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
            vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
            vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID)
            vSQL = vSQL & "   AND i.OPDate Is Null"
            vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime)
            vSQL = vSQL & "   AND i.KPort = " & QuotStr(pvKPort)
            vSQL = vSQL & "   AND Left(i.ItemName, 1) <> '^' "
            vSQL = vSQL & " Group by i.StoreID, i.OrderUserID, i.OrderTime , i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark, i.OrderPID, i.TblName, i.KSMark, i.DelMark"
            vSQL = vSQL & " Order By i.StoreID, i.OrderUserID, i.OrderTime , i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType , i.Remark"
            RsOrders = FitsDB.goFC.Execute(vSQL)
            Do While RsOrders.EOF = False
                iL = iL + 1
                sKPType = RsOrders.Item("RefKPType") & ""
                sItemName = RsOrders.Item("ItemName") & ""
                sItemType = RsOrders.Item("ItemType") & ""
                iQty = ValFS(RsOrders.Item("Qty") & "")
                sKSMarkBR = RsOrders.Item("KSMark") & ""
                sServType = RsOrders.Item("ServType") & ""
                If sItemName = "------" Or sItemName = "---" Then
                Else
                    sPriceRateOrg = LeftFS(RsOrders.Item("Remark") & "", 1)
                    If Not mvKPFire = "" And sPriceRateOrg = "^" Then
                        GoTo ReadKPortItem
                    End If

                    iL = iL + 1
                    ' A group with a blank KSMark draws a new dish number. The key is "S" plus the
                    ' port name from its second character on, so "KP01" gives "SP01". A longer
                    ' port uses its last four characters with "KS". If numbering fails, the number
                    ' becomes "0000".
                    If sKSMarkBR = "" Then
                        If Len(pvKPort) <= 4 Then
                            sPID = "S" & Mid(pvKPort, 2)
                            sNoShort = gvNoByDate
                        Else
                            sPID = RightFS(pvKPort, 4)
                            sNoShort = RightFS(gvNoByDate, 6) & "KS"
                        End If
                        If FitsDB.goFC.GetNextXXNo(sPID, sNoShort, sKSMark, sMemo) = False Then
                            sKSMark = 0
                        End If
                        sKSMark = FormatFS(sKSMark, "0000")
                    Else
                        ' An existing KSMark marks a reprint: the slip shows "補" plus the old
                        ' number, and the reprint is logged under "BKKPortSrv".
                        sKSMark = _T("補") & sKSMarkBR
                        lsErr = RsOrders.Item("OrderPID") & ":" & RsOrders.Item("ItemName") & "(" & RsOrders.Item("RNo") & ")"
                        Call WriteAPLog("BKKPortSrv", _T("補印菜條"), lsErr)
                    End If

                    ' A group prints in red for any of these: a take-out order, or a line ServType
                    ' of "外帶", while mvKPTakeOutRED is "Y"; a negative quantity; a name ending in
                    ' "!R"; a Remark starting with "!"; or an area marked "RED".
                    sTO = False
                    If bTakeOut = True Then
                        If mvKPTakeOutRED = "Y" Then
                            sTO = True
                        End If
                    Else
                        Select Case sServType
                            Case _T("外帶")
                                If mvKPTakeOutRED = "Y" Then
                                    sTO = True
                                End If
                        End Select
                    End If
                    If RightFS(sItemName, 2) = "!R" Then
                        sPriceRateOrg = "!"
                    End If
                    If iQty < 0 Then
                        sTO = True
                    ElseIf LeftFS(sPriceRateOrg, 1) = "!" Then
                        sTO = True
                    End If
                    If sTKDesc = "RED" Or sTO = True Then
                        PrintKPortRed(RsOrders, sKSMark, 0, mvHead.CustTotal, sKPDscp)
                    Else
                        PrintKPortShortSize(RsOrders, sKSMark, 0, mvHead.CustTotal, sKPDscp)
                    End If
                    ' A grouped row has no single RNo, so a new number is written to every line of
                    ' this batch that shares the group's name, type, service type, price, kitchen
                    ' type and remark and still has the same blank KSMark. This makes a later run
                    ' print those lines as reprints.
                    If Not LeftFS(sKSMark, 1) = _T("補") Then
                        vSQL = "UPDATE ORDERI SET KSMark = " & QuotStr(sKSMark)
                        vSQL = vSQL & " WHERE OrderPID = " & QuotStr(pvOrderPID)
                        vSQL = vSQL & "   AND OPDate Is Null"
                        vSQL = vSQL & "   AND OrderTime = " & QuotStr(pvOrderTime)
                        vSQL = vSQL & "   AND KPort = " & QuotStr(pvKPort)
                        vSQL = vSQL & "   AND ItemName = " & QuotStr(sItemName)
                        vSQL = vSQL & "   AND KSMark = " & QuotStr(sKSMarkBR)
                        vSQL = vSQL & "   AND ItemType = " & QuotStr(sItemType)
                        vSQL = vSQL & "   AND ServType = " & QuotStr(sServType)
                        vSQL = vSQL & "   AND Price = " & ValFS(RsOrders.Item("Price") & "")
                        vSQL = vSQL & "   AND RefKPType = " & QuotStr(RsOrders.Item("RefKPType") & "")
                        vSQL = vSQL & "   AND Remark = " & QuotStr(RsOrders.Item("Remark") & "")
                        FitsDB.goFC.Execute(vSQL, vRecAffected)
                    End If
ReadKPortItem:
                End If
                RsOrders.MoveNext()
            Loop
        Else
            ' When a sort mode replaced RsOrders in the summary section, the ListNo-ordered batch
            ' is loaded again, so each per-dish slip follows the original entry order.
            If mvSortByType <> "" And pvPrintList = "Y" Then
                vSQL = " SELECT *"
                vSQL = vSQL & " From ORDERI"
                vSQL = vSQL & " WHERE OrderPID = " & QuotStr(pvOrderPID)
                vSQL = vSQL & "   AND OPDate Is Null"
                vSQL = vSQL & "   AND OrderTime = " & QuotStr(pvOrderTime)
                vSQL = vSQL & "   AND KPort = " & QuotStr(pvKPort)
                vSQL = vSQL & "   AND Left(ItemName, 1) <> '^' "
                vSQL = vSQL & "   ORDER BY ListNO"
                RsOrders = FitsDB.goFC.Execute(vSQL)
            End If

            ' The recordset is rewound because the summary loop, if it ran, left it at EOF.
            RsOrders.MoveFirst()
            Do While RsOrders.EOF = False
                sItemName = RsOrders.Item("ItemName") & ""
                sItemType = RsOrders.Item("ItemType") & ""
                iQty = ValFS(RsOrders.Item("Qty") & "")
                sRNo = RsOrders.Item("RNo") & ""
                sKSMarkBR = RsOrders.Item("KSMark") & ""
                sServType = RsOrders.Item("ServType") & ""
                ' With mvBELL_ALL set to "Y", the flag is cleared before each line.
                If mvBELL_ALL = "Y" Then mvBELL_FLAG = False
                If sItemName = "------" Or sItemName = "---" Then
                Else
                    ' Returned lines (negative quantity) get no slip when mvKPReturnNoSlip is "Y".
                    ' Lines marked with "^" are skipped when mvKPFire is set.
                    If iQty < 0 Then
                        If mvKPReturnNoSlip = "Y" Then
                            GoTo NextKPType
                        End If
                    End If
                    sPriceRateOrg = LeftFS(RsOrders.Item("Remark") & "", 1)
                    If Not mvKPFire = "" And sPriceRateOrg = "^" Then
                        GoTo NextKPType
                    End If
                    If RightFS(sItemName, 2) = "!R" Then '2015/07/15
                        sPriceRateOrg = "!"
                    End If
                    iL = iL + 1
                    ' A new dish number is written back right away by RNo, so a second run prints
                    ' this line as a reprint. The full four-digit number is stored before the
                    ' display form is shortened.
                    If sKSMarkBR = "" Then
                        If Len(pvKPort) <= 4 Then
                            sPID = "S" & Mid(pvKPort, 2)
                            sNoShort = gvNoByDate
                        Else
                            sPID = RightFS(pvKPort, 4)
                            sNoShort = RightFS(gvNoByDate, 6) & "KS"
                        End If
                        If FitsDB.goFC.GetNextXXNo(sPID, sNoShort, sKSMark, sMemo) = False Then
                            sKSMark = 0
                        End If
                        sKSMark = FormatFS(sKSMark, "0000")
                        '2014/12/15 回填 KSMARK
                        vSQL = "UPDATE ORDERI SET KSMark = " & QuotStr(sKSMark)
                        vSQL = vSQL & " WHERE RNo = " & ValFS(sRNo)
                        FitsDB.goFC.Execute(vSQL, vRecAffected)
                        ' In "Y" and "P" modes the slip shows only "-C" and the last two digits,
                        ' so "0123" prints as "-C23"; the database keeps "0123".
                        Select Case gvHideTimeMark
                            Case "Y", "P" : sKSMark = "-C" & RightFS(sKSMark, 2)
                        End Select

                    Else
                        sKSMark = _T("補") & sKSMarkBR
                        lsErr = RsOrders.Item("OrderPID") & ":" & RsOrders.Item("ItemName") & "(" & RsOrders.Item("RNo") & ")"
                        Call WriteAPLog("BKKPortSrv", _T("補印菜條"), lsErr)
                    End If

                    ' A quantity above 1 is split into one slip per portion when S1/SN items have
                    ' gvKPSplitS1item "Y", when set parts have gvKPSplitS2item "Y", or always for
                    ' "PS". Take-out orders and "外帶" lines cancel the split unless
                    ' mvKPTakeOutSplit is "Y".
                    bSplit = False
                    Select Case sItemType
                        Case "S1", "SN"

                            If gvKPSplitS1item = "Y" And iQty > 1 Then
                                bSplit = True
                            End If
                        Case "S2", "S3", "SX"
                            If gvKPSplitS2item = "Y" And iQty > 1 Then
                                bSplit = True
                            End If
                        Case "PS"
                            If iQty > 1 Then
                                bSplit = True
                            End If
                    End Select

                    ' In this section, red printing comes from take-out with mvKPTakeOutRED, the
                    ' "!" mark or the area flag. Unlike "ITEM" mode, a negative quantity alone
                    ' does not make the slip red.
                    sTO = False
                    If bTakeOut = True Then
                        If mvKPTakeOutSplit <> "Y" Then
                            bSplit = False
                        End If
                        If mvKPTakeOutRED = "Y" Then
                            sTO = True
                        End If
                    Else
                        Select Case sServType
                            Case _T("外帶")
                                If mvKPTakeOutSplit <> "Y" Then
                                    bSplit = False
                                End If
                                If mvKPTakeOutRED = "Y" Then
                                    sTO = True
                                End If
                        End Select
                    End If

                    If LeftFS(sPriceRateOrg, 1) = "!" Then
                        sTO = True
                    End If
                    ' A split prints iQty slips and passes the portion index, so a quantity of 3
                    ' gives slips 1, 2 and 3. An unsplit line passes index 0.
                    If bSplit = True Then
                        For iI = 1 To iQty
                            If sTKDesc = "RED" Or sTO = True Then
                                PrintKPortRed(RsOrders, sKSMark, iI, mvHead.CustTotal, sKPDscp)
                            Else
                                PrintKPortShortSize(RsOrders, sKSMark, iI, mvHead.CustTotal, sKPDscp)
                            End If
                        Next
                    Else
                        If sTKDesc = "RED" Or sTO = True Then
                            PrintKPortRed(RsOrders, sKSMark, 0, mvHead.CustTotal, sKPDscp)
                        Else
                            PrintKPortShortSize(RsOrders, sKSMark, 0, mvHead.CustTotal, sKPDscp)
                        End If
                    End If
                End If
NextKPType:
                RsOrders.MoveNext()
            Loop
        End If
        ' Returning here keeps normal completion from falling into the error handler below.
        Return True
' Any runtime error jumps here. ErrorSave records it under "PrintKPort", and Resume Next continues
' with the statement after the one that failed, so the rest of the slip still runs.
ErrorHandler:
        ErrorSave("PrintKPort")
        Resume Next
    End Function
End Class
