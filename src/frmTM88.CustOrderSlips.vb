' Prints three kinds of order slip for a form that drives a VSPrinter control (vsp): a pre-order
' slip from the order header and its items (Print_PH), a deposit receipt from the header alone
' (Print_PP), and a full customer order or shipping slip (Print_PO). Each function reads the PO_H
' row for the order number through goFC.Execute, then, where it needs them, the PO_I rows in
' ListNo order. It builds the document between StartDoc and EndDoc on the shared vsp control, so
' calls must not overlap. Errors jump to ErrPROC, which calls ErrorProc and leaves the function
' returning False.
Imports ADODB
Imports VSPrinter8Lib

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

#Region "列印"
    '列印預點單 2019/11/06
    Public Function Print_PH(ByVal psPrinter As String, ByVal psOrderNo As String) As Boolean
        'psPrinter:出單機,psOrderNo:訂單單號
        On Error GoTo ErrPROC
        Dim lnPaperWidth As Integer, lsPaperKind As String        '紙張寬度,紙張格式
        Dim loRS As FitsRS
        Dim lsCustName As String                             '客戶
        Dim lsShipTel1 As String, lsShipTel2 As String       '收貨人電話, 客戶電話
        Dim lsShipAddr As String, lsShipDate As String             '送貨地址, 送貨日
        Dim lsItemName As String, lnQty As Integer, lsRemark As String
        Dim lsRowText As String, lsItemRemark As String
        Dim lsShipTime As String
        Dim lsPriceCap As String         '價格標註
        Dim lcAmt As Decimal, lcPrice As Decimal
        Dim lsMsg As String
        Dim lsItemType As String                   '20130121 加
        Dim lsPageWidth As String                   'Table的版面設定
        Dim i As Integer

        ' Running totals across item rows: lnQty2 counts rows whose name contains the bag
        ' character, and lcAmt2 sums the Amt of every non-separator row.
        Dim lnQty2 As Integer, lcAmt2 As Decimal
        Dim lsName2 As String

        ' The result is set to True only after the item list is printed and EndDoc runs, so the
        ' error path and the empty-item path both return False.
        Print_PH = False

        lsPaperKind = GetSetting("AP7", "KP", "PrintCheck58mm", "")    'Y:表示58mm機器
        If lsPaperKind = "Y" Then
            lnPaperWidth = 2800
            ' Column layout for AddTable: a left-aligned name, a centered quantity and a
            ' right-aligned amount, with widths in twips. Here 1610+490+660 = 2760, close to the
            ' 2800 line width; the 80mm layout gives 2250+700+700 = 3650.
            lsPageWidth = "<1610#^490#>660"
        Else
            lnPaperWidth = 3600      '80mm機器
            lsPageWidth = "<2250#^700#>700"
        End If

        ' When the printer is not installed, only a log entry is written and printing continues on
        ' whatever device vsp already holds.
        If IsPrinterInstalled(psPrinter) = True Then
            vsp.Device = psPrinter     '選擇印表機,預設為為1號機種印單
        Else
            lsMsg = "Print_PH" + _T("出單機未安裝", "") + ":" + psPrinter
            Call WriteLog(lsMsg)
            '-- just pass through
        End If

        vSQL = "Select * From PO_H "
        vSQL &= " Where orderno = " & QuotStr(psOrderNo, False)
        loRS = goFC.Execute(vSQL, 0)
        ' With no header row, nothing is started or printed and the function returns False.
        If loRS.EOF Then

        Else
            lsCustName = loRS("CustName") + ""
            lsShipTel2 = loRS("ShipTel2") + ""
            lsShipTel1 = loRS("ShipTel1") + ""
            lsShipAddr = loRS("ShipAddr") + ""
            lsRemark = loRS("Remark") + ""          'Remark 備註
            lsShipDate = loRS("ShipDate") + ""      '送貨日
            lsShipTime = loRS("ShipTime") + ""      '交貨時間
            lsName2 = loRS("ShipCustName") + ""      '單號,若為預點則為預點名稱
            ' If ShipCustName does not begin with the pre-order prefix, the invoice customer name
            ' is printed beside the ship date instead.
            If Mid(lsName2, 1, 2) <> _T("預點", "") Then
                lsName2 = loRS("InvCustName") + ""
            End If

            With vsp
                .DocName = _T("預點單", "")
                .StartDoc()

                .TextAlign = TextAlignSettings.taLeftBottom
                .FontName = _T("新細明體", "")
                .FontSize = 14
                .FontBold = False
                .Paragraph = " << " & _T("預點單", "") & " >>"

                '消除空白
                .LineSpacing = 110          '行距 20120113
                .SpaceBefore = 50
                ' '#' separates columns and ';' ends a row, which is how every row string below is
                ' built.
                .TableSep = "#;"

                '印點單編號
                .FontSize = 12
                .CurrentY = .CurrentY + 100
                .Paragraph = " "
                .Paragraph = " 日期單號: " + lsShipDate + " " + lsName2
                .Paragraph = " 交貨時間: " + lsShipTime
                .Paragraph = " 印單時間: " + FormatFS(Now(), "yyyy/MM/dd  HH:mm:ss")

                'Line 取代dotline 20150724
                .CurrentY = .CurrentY + 100
                .DrawLine(.MarginLeft, .CurrentY, .MarginLeft + lnPaperWidth, .CurrentY)
                .CurrentY = .CurrentY + 100

                '===================================================================
                '20160714 修改列印格式
                '訂單層資料
                .TextAlign = TextAlignSettings.taLeftBottom
                ' The header row uses the same column layout as the item rows so that the titles
                ' line up over the name, quantity and amount columns.
                lsRowText = _T("  品 名#數量#金額;", "")
                .TableBorder = TableBorderSettings.tbNone
                .FontBold = True
                .AddTable(lsPageWidth, "", lsRowText)
                .FontBold = False

                'Line 取代
                .DrawLine(.MarginLeft, .CurrentY, .MarginLeft + lnPaperWidth, .CurrentY)
                .CurrentY = .CurrentY + 100

                .TextAlign = TextAlignSettings.taCenterBaseline
                .FontSize = 13
                .FontBold = False
                ' lnQtyY counts large straws, lnQtyN the quantity of drink-like items, and lnAmtY
                ' the number of item rows with a non-negative price.
                Dim lnQtyY As Integer, lnAmtY As Integer, lnQtyN As Integer

                lnQtyY = 0 : lnQty2 = 0 : lcAmt2 = 0 : lnAmtY = 0 : lnQtyN = 0

                vSQL = "Select * From PO_I "
                vSQL &= " Where orderno = " & QuotStr(psOrderNo, False)
                vSQL &= " Order by listno "
                loRS = goFC.Execute(vSQL, 0)
                ' If the order has no item rows, KillDoc discards the document already started
                ' with its title, and nothing is printed.
                If loRS.EOF Then
                    .KillDoc()

                Else
                    Do Until loRS.EOF
                        i = i + 1
                        lsItemName = loRS("ItemName") + ""
                        lsPriceCap = loRS("PriceCap") + ""
                        lnQty = ValFS(loRS("Qty") + "")
                        lcAmt = ValFS(loRS("Amt") + "")
                        lcPrice = ValFS(loRS("Price") + "")
                        lsItemRemark = loRS("Remark") + ""
                        lsItemType = loRS("ItemType") + ""
                        ' A name of six dashes marks a divider row. It draws a line and skips all
                        ' counting and the amount total.
                        If lsItemName = "------" Then
                            .CurrentY = .CurrentY + 100
                            .DrawLine(.MarginLeft, .CurrentY, lnPaperWidth - 400, .CurrentY)
                            .CurrentY = .CurrentY + 200
                            GoTo NEXT_RS
                        End If
                        ' Rows with a negative price are left out of the item count but still add
                        ' their Amt to lcAmt2.
                        If lcPrice >= 0 Then lnAmtY = (lnAmtY + 1)
                        ' S1/SN always add their quantity. S2/SX are indented with " -" and add
                        ' only when the price is non-negative. A1/AN and T1/TN are wrapped in
                        ' parentheses and never add. Any other type adds when the price is
                        ' non-negative.
                        Select Case lsItemType
                            Case "S1", "SN"
                                lnQtyN = lnQtyN + lnQty
                            Case "S2", "SX"
                                lsItemName = " -" + lsItemName
                                If lcPrice >= 0 Then lnQtyN = lnQtyN + lnQty
                            Case "A1", "AN"
                                lsItemName = " (" + lsItemName + ")"
                            Case "T1", "TN"
                                lsItemName = " (" + lsItemName + ")"
                            Case Else
                                If lcPrice >= 0 Then lnQtyN = lnQtyN + lnQty
                        End Select
                        ' A row counts toward large straws when its type is DS or its remark
                        ' contains '@'. The quantity is added once even if both hold.
                        If lsItemType = "DS" Then
                            lnQtyY = lnQtyY + lnQty
                        ElseIf InStr(1, lsItemRemark, "@") > 0 Then
                            lnQtyY = lnQtyY + lnQty
                        End If
                        ' Each bag row adds 1, not its quantity. That number is later subtracted
                        ' from the small-straw figure.
                        If InStr(1, lsItemName, "袋") > 0 Then lnQty2 = lnQty2 + 1
                        lsRowText = ""
                        ' The price caption, when present, is joined to the name with '-', for
                        ' example "Tea-L".
                        If lsPriceCap = "" Then
                            lsRowText = lsRowText & lsItemName + "#"
                        Else
                            lsRowText = lsRowText & lsItemName & "-" & lsPriceCap + "#"
                        End If
                        lsRowText = lsRowText & lnQty & "#"
                        lsRowText = lsRowText & lcAmt & ";"
                        .AddTable(lsPageWidth, "", lsRowText)
                        '異動備註
                        If Trim(lsItemRemark) <> "" Then
                            ' A non-blank item remark prints as its own single-column row of 2800
                            ' twips under the item.
                            .AddTable("<2800;", "", " -> " + lsItemRemark + ";")
                        End If
                        lcAmt2 = lcAmt2 + lcAmt
NEXT_RS:
                        loRS.MoveNext()             ' 到下一筆
                    Loop
                    .CurrentY = .CurrentY + 50
                    .DrawLine(.MarginLeft, .CurrentY, .MarginLeft + lnPaperWidth, .CurrentY)
                    .CurrentY = .CurrentY + 50

                    .TableBorder = TableBorderSettings.tbNone
                    .TextAlign = TextAlignSettings.taLeftBottom
                    .FontSize = 12
                    .FontBold = False
                    ' Small straws = lnQtyN − lnQtyY − lnQty2. For example, a qty-2 row with '@'
                    ' in its remark, a plain qty-3 row and a bag row of qty 1 give 6 − 2 − 1 = 3.
                    ' When gvCustApp is T2 the line always prints; otherwise it prints only when
                    ' some large straws were counted.
                    If gvCustApp = "T2" Then
                        .Paragraph = _T(" <大吸管:", "") & lnQtyY & " , " & _T("小吸管:", "") & (lnQtyN - lnQtyY - lnQty2) & ">"
                    Else
                        If lnQtyY > 0 Then
                            .Paragraph = _T(" <大吸管:", "") & lnQtyY & " , " & _T("小吸管:", "") & (lnQtyN - lnQtyY - lnQty2) & ">"
                        End If
                    End If
                    ' Summary line: the number of counted rows, the amount total formatted with
                    ' gAmtFmt, and the counted quantity.
                    .Paragraph = _T(" <共", "") & lnAmtY & _T("項,合計", "") & _
                                FormatFS(lcAmt2, gAmtFmt) & _
                                _T("元", "") & _T("> 數量：", "") & lnQtyN

                    .CurrentY = .CurrentY + 150
                    .FontSize = 12
                    .Paragraph = "客戶：" + lsCustName
                    ' Phone and address lines are skipped when empty; the customer and remark
                    ' lines always print, even when blank.
                    If lsShipTel2 <> "" Then .Paragraph = "手機：" + lsShipTel2
                    If lsShipTel1 <> "" Then .Paragraph = "電話：" + lsShipTel1
                    .Paragraph = "備註：" + lsRemark
                    If lsShipAddr <> "" Then .Paragraph = "地址：" + lsShipAddr

                    .EndDoc()
                    Print_PH = True
                End If
            End With
        End If
' Both the normal and the error exit pass through here; On Error Resume Next stops any error
' during exit from re-entering ErrPROC.
ExitPROC:
        On Error Resume Next
        Exit Function
ErrPROC:
        ErrorProc("Print_PH")
        GoTo ExitPROC
        Resume Next
    End Function

    '2019/11/5 列印訂金單
    Public Function Print_PP(ByVal psPrinter As String, ByVal psOrderNo As String,
        Optional ByVal psPrintType As String = "") As Boolean

        '參數說明
        ' psOrderNo:訂單號
        '20151008 增加printType, 補印時用 
        On Error GoTo ErrPROC

        Dim lnPaperWidth As Integer, lsPaperKind As String
        Dim lcPayAmt As Decimal
        Dim loRS As FitsRS
        Dim lsItem As String
        Dim lsPageWidth As String
        Dim lsInvHead2 As String, lsInvHead3 As String
        Dim lsCustName As String
        Dim lsTel2 As String, lsTel1 As String, lsRemark As String
        Dim lsShipDate As String, lsShipTime As String
        Dim lsMsg As String, lsOrderDate As String

        ' Returns False on every early exit: missing printer, missing order, or a runtime error.
        Print_PP = False

        lsPaperKind = GetSetting("AP7", "KP", "PrintCheck58mm", "")    'Y:表示58mm機器
        If lsPaperKind = "Y" Then
            lnPaperWidth = 2800
            ' Two columns: a right-aligned label of 1300 twips and a left-aligned value that fills
            ' the rest of the 58mm or 80mm width.
            lsPageWidth = ">1300#<1500;"
        Else
            lnPaperWidth = 3600      '80mm機器
            lsPageWidth = ">1300#<2300;"
        End If

        ' Unlike Print_PH, a missing printer stops the receipt and the message is shown on screen
        ' as well as logged.
        If IsPrinterInstalled(psPrinter) = True Then
            vsp.Device = psPrinter     '選擇印表機,預設為為1號機種印單
        Else
            lsMsg = "Print_PP" + _T("出單機未安裝", "") + ":" + psPrinter
            frmMsg.ShowMsg(lsMsg, "", False) '顯示最後一筆訊息
            Call WriteLog(lsMsg)
            GoTo ExitPROC
        End If

        '印點單之資料 
        vSQL = "Select * From PO_H "
        vSQL &= " Where orderno = " & QuotStr(psOrderNo, False)
        loRS = goFC.Execute(vSQL, 0)

        ' Only the header is needed here; item rows are never read for the deposit receipt.
        If loRS.EOF Then
            '沒有訂單號之資料
            lsMsg = "沒有訂金單資料:" + psOrderNo
            frmMsg.ShowMsg(lsMsg, "", False) '顯示最後一筆訊息
            Call WriteLog(lsMsg)
            GoTo ExitPROC
        End If

        lsCustName = loRS("CustName") + ""   '客戶
        ' lsTel2 holds Tel2 and is printed as 客戶手機; lsTel1 holds Tel1 and is printed as 客戶電話. This
        ' matches Print_PO, where Tel1 is shown as 電話 and Tel2 as 手機.
        lsTel1 = loRS("Tel1") + ""
        lsTel2 = loRS("Tel2") + ""
        lsRemark = loRS("Remark") + ""  '備註
        lsShipDate = loRS("ShipDate") + ""   '送貨日
        lsShipTime = loRS("ShipTime") + ""   '送貨時間
        lsOrderDate = loRS("Orderdate") + ""   '訂單日期
        ' PayedAmt goes through ValFS after appending "", so a null field still becomes a string
        ' before conversion.
        lcPayAmt = ValFS(loRS("PayedAmt") + "")

        ' Store address and phone come from the InvHead2/InvHead3 parameters; gStoreID is printed
        ' as the store name.
        lsInvHead2 = goFC.Param("InvHead2", "") '載入參數設定檔
        lsInvHead3 = goFC.Param("InvHead3", "")

        With vsp
            .DocName = _T("訂金單", "")
            .StartDoc()
            .FontName = _T("新細明體", "")
            .TableSep = "#;"
            .FontBold = True
            .LineSpacing = 110
            .SpaceBefore = 50
            .TextAlign = TextAlignSettings.taRightBottom

            '印出列印型態
            If psPrintType <> "" Then
                .FontSize = 12
                .Paragraph = " << " & psPrintType & " >>"
                .CurrentY = .CurrentY + 200
            End If
            .FontSize = 15
            .Paragraph = "[訂金單]"
            .FontSize = 12
            .TextAlign = TextAlignSettings.taLeftBottom
            .TableBorder = TableBorderSettings.tbNone

            ' Each AddTable call prints one label/value row. The final True argument lets long
            ' values such as addresses wrap inside their column.
            lsItem = "店名：#" & gStoreID & ";"
            .AddTable(lsPageWidth, "", lsItem, "", "", True) '可以換行

            lsItem = "地址：#" & lsInvHead2 & ";"
            .AddTable(lsPageWidth, "", lsItem, "", "", True) '可以換行

            lsItem = "電話：#" & lsInvHead3 & ";"
            .AddTable(lsPageWidth, "", lsItem, "", "", True) '可以換行

            lsItem = "訂單編號：#" & psOrderNo & ";"
            .AddTable(lsPageWidth, "", lsItem, "", "", True) '可以換行

            lsItem = "客戶姓名：#" & lsCustName & ";"
            .AddTable(lsPageWidth, "", lsItem, "", "", True) '可以換行

            lsItem = "客戶手機：#" & lsTel2 & ";"
            .AddTable(lsPageWidth, "", lsItem, "", "", True) '可以換行

            lsItem = "客戶電話：#" & lsTel1 & ";"
            .AddTable(lsPageWidth, "", lsItem, "", "", True) '可以換行

            lsItem = "付訂日期：#" & lsOrderDate & ";"
            .AddTable(lsPageWidth, "", lsItem, "", "", True) '可以換行

            lsItem = "付訂金額：#" & lcPayAmt & ";"
            .AddTable(lsPageWidth, "", lsItem, "", "", True) '可以換行

            lsItem = "用餐日期：#" & lsShipDate & ";"
            .AddTable(lsPageWidth, "", lsItem, "", "", True) '可以換行

            ' Blank space is left after the label "接洽人簽名：" and again after "客戶簽名：" so both can be
            ' signed by hand.
            .CurrentY = .CurrentY + 200

            .Paragraph = "接洽人簽名："
            .CurrentY = .CurrentY + 300
            .Paragraph = "客戶簽名："

            .CurrentY = .CurrentY + 400

            .FontSize = 12
            .Paragraph = " 印單時間: " + FormatFS(Now(), "yyyy/MM/dd  HH:mm:ss")
            .EndDoc()
        End With

        Print_PP = True
ExitPROC:
        On Error Resume Next
        Exit Function
ErrPROC:
        ErrorProc("Print_PP")
        GoTo ExitPROC
        Resume Next
    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns an Object holding False or True. psType picks
    ''' the title and psPrinter overrides the configured printer.
    ''' </summary>
    Public Function Print_PO(ByVal psOrderNo As String, Optional ByVal psType As String = "", Optional ByVal psPrinter As String = "")

        On Error GoTo ErrPROC
        Dim loRsH As FitsRS, loRsI As FitsRS
        Dim lsItemName As String
        Dim lsPriceCap As String                          '價格標註
        Dim lsRemark As String, lsRemark2 As String
        Dim lsPrinter As String, lsVSP As String, lsVSP1 As String, lsMsg As String

        Dim lsInvHead2 As String, lsInvHead3 As String

        Dim lsTmp As String, lsTmp2 As String
        Dim lsVar As Object, i As Integer, lsFirst As String, lsRemark1 As String
        Dim lsTmp3 As String, lsName As String, lsTitle As String

        Print_PO = False

        '2019/10/13 列印店名,店電話
        lsInvHead2 = ""
        lsInvHead3 = ""
        ' If either parameter lookup fails, the value is cleared. An empty InvHead2 then falls
        ' back to gStoreID so the slip always shows a store line.
        If GetParamValue("InvHead2", lsInvHead2, Nothing) = False Then lsInvHead2 = ""
        If GetParamValue("InvHead3", lsInvHead3, Nothing) = False Then lsInvHead3 = ""

        If lsInvHead2 = "" Then lsInvHead2 = gStoreID
        '抬頭的備註
        lsRemark1 = ""
        ' The BHQ0601Remark parameter is kept in lsRemark1 and printed in brackets after the item
        ' table; lsRemark is then reused for item remarks.
        If GetParamValue("BHQ0601Remark", lsRemark, Nothing) = False Then lsRemark = ""
        If lsRemark <> "" Then
            lsRemark1 = lsRemark '增加抬頭備註資訊
        End If
        '抬頭
        lsTitle = ""
        lsName = ""
        ' An empty psPrinter means the printer comes from the CPrinter registry setting under
        ' AP7/KP.
        If psPrinter = "" Then
            lsPrinter = GetSetting("AP7", "KP", "CPrinter", "")
        Else
            lsPrinter = psPrinter
        End If

        ' If the chosen printer is missing, vsp keeps its current device. Nothing is logged and
        ' printing still goes ahead.
        If IsPrinterInstalled(lsPrinter) Then
            vsp.Device = lsPrinter     '選擇印表機,預設為為1號機種印單
        End If


        lsMsg = ""

        vSQL = "Select * From PO_H "
        vSQL &= " Where orderno = " & QuotStr(psOrderNo, False)
        loRsH = goFC.Execute(vSQL, 0)
        ' A missing order is written to the application log and nothing is printed, so the result
        ' stays False.
        If loRsH.EOF Then
            lsMsg = _T("查不到訂單資料:" & psOrderNo, "")
            WriteAPLog(App.EXEName, "Print_PO", lsMsg, Nothing)
        Else
            With vsp
                ' This slip uses '|' between columns because item names and remarks may contain
                ' '#'.
                .TableSep = "|;"
                .Orientation = OrientationSettings.orPortrait
                .StartDoc()
                .TextAlign = TextAlignSettings.taRightBottom
                .FontSize = 16
                .FontBold = True
                '20170131 改列印公司名稱
                .Paragraph = gCustName
                '20151021增加印標題是出貨單
                If psType = _T("出貨單", "") Then
                    lsTitle = _T("出貨單", "")
                    .Paragraph = lsTitle
                    .FontBold = False
                    .TextAlign = TextAlignSettings.taLeftBottom
                    .FontSize = 12
                Else
                    lsTitle = _T("客戶訂單", "")
                    .Paragraph = lsTitle
                    .FontBold = False
                    .TextAlign = TextAlignSettings.taLeftBottom
                    .FontSize = 12
                    .Paragraph = psType  '預訂單
                End If
                .FontBold = True
                ' The left margin is moved in for the header block and moved to 300 just before
                ' the item table.
                .MarginLeft = 350
                .LineSpacing = 110          '行距 20120113
                .SpaceBefore = 60

                .FontSize = 11
                .FontBold = False
                .TextAlign = TextAlignSettings.taLeftBottom

                '表頭
                '20191101 改印店名
                If lsInvHead2 <> "" Then .Paragraph = lsInvHead2
                If lsInvHead3 <> "" Then
                    lsTmp = _T("電話:", "") + lsInvHead3
                    .Paragraph = lsTmp
                End If
                .CurrentY = .CurrentY + 200

                ' Appending "" turns null fields into empty strings, so the label still prints
                ' with no value.
                lsTmp = _T("訂單編號:", "") & loRsH("OrderNo") & ""
                .Paragraph = lsTmp
                lsTmp = _T("訂貨日期:", "") & loRsH("OrderDate") & ""
                .Paragraph = lsTmp
                lsTmp = _T("交貨日期:", "") & loRsH("ShipDate") & ""
                .Paragraph = lsTmp
                lsTmp = "交貨時間:" & loRsH("ShipTime") & ""
                .Paragraph = lsTmp
                lsTmp = _T("取貨方式:", "") & loRsH("ShipTerm") & ""
                .Paragraph = lsTmp
                .CurrentY = .CurrentY + 150
                lsTmp = _T("客戶姓名:", "") & loRsH("CustName") & ""
                .Paragraph = lsTmp
                ' Each optional contact, delivery, payment and invoice field prints only when it
                ' is non-empty.
                lsTmp = loRsH("Tel1") + ""
                If lsTmp <> "" Then
                    lsTmp = _T("電話: ", "") & lsTmp
                    .Paragraph = lsTmp
                End If
                lsTmp = loRsH("Tel2") + ""
                If lsTmp <> "" Then
                    lsTmp = _T("手機: ", "") & lsTmp
                    .Paragraph = lsTmp
                End If

                .CurrentY = .CurrentY + 150
                lsTmp = loRsH("ShipCustName") + ""
                If lsTmp <> "" Then
                    lsTmp = _T("收貨人:", "") & lsTmp
                    .Paragraph = lsTmp
                End If
                lsTmp = loRsH("ShipAddr") + ""
                If lsTmp <> "" Then
                    lsTmp = _T("收貨地址:", "") & lsTmp
                    .Paragraph = lsTmp
                End If

                lsTmp = loRsH("ShipTel1") + ""
                If lsTmp <> "" Then
                    lsTmp = _T("收貨人電話: ", "") & lsTmp
                    .Paragraph = lsTmp
                End If
                lsTmp = loRsH("ShipTel2") + ""
                If lsTmp <> "" Then
                    lsTmp = _T("收貨人手機: ", "") & lsTmp
                    .Paragraph = lsTmp
                End If
                '付款別
                lsTmp = loRsH("PayType") & ""
                If lsTmp <> "" Then
                    lsTmp = _T("付款別: ", "") & lsTmp
                    .Paragraph = lsTmp
                End If

                lsTmp = loRsH("InvType") & ""
                If lsTmp <> "" Then
                    lsTmp = _T("發票別:", "") & lsTmp
                    .Paragraph = lsTmp
                End If

                .CurrentY = .CurrentY + 150
                ' Deposit and total amounts are both formatted with the shared gAmtFmt pattern.
                lsTmp = _T("訂金:", "") & FormatFS(loRsH("PayedAmt") & "", gAmtFmt)
                .Paragraph = lsTmp
                lsTmp = _T("金額:", "") & FormatFS(loRsH("Amt") & "", gAmtFmt)
                .Paragraph = lsTmp
                lsTmp = _T("備註:", "") & loRsH("Remark") & ""
                .Paragraph = lsTmp
                .MarginLeft = 300
                '品項表頭
                .FontSize = 10
                .TableBorder = TableBorderSettings.tbAll
                ' Four bordered columns: left-aligned name, right-aligned unit price, centered
                ' quantity and left-aligned remark, 3650 twips in total.
                lsVSP = "<1500|>700|^650|<800;"
                lsVSP1 = _T("品名|單價|數量|備註;", "")
                .CurrentY = .CurrentY + 200

                '品項清單
                lsTmp = ""
                .TextAlign = TextAlignSettings.taRightBottom
                .TableSep = "|;"
                ' The column titles go out first as their own row with a yellow shade. Each item
                ' row below also passes the same titles as its header.
                .AddTable(lsVSP, "", lsVSP1, "", Color.Yellow, False)
                vSQL = "Select * From PO_I Where orderno = " & QuotStr(psOrderNo, False)
                vSQL &= " Order By ListNo "
                loRsI = goFC.Execute(vSQL, 0)
                ' Items print in ListNo order, and a name with a price caption is printed as
                ' name-caption.
                Do Until loRsI.EOF
                    lsTmp3 = ""
                    lsItemName = loRsI("ItemName") + ""
                    lsRemark = loRsI("Remark") + ""
                    lsPriceCap = loRsI("PriceCap") + ""
                    If lsPriceCap <> "" Then
                        lsTmp2 = lsItemName & "-" & lsPriceCap
                    Else
                        lsTmp2 = lsItemName
                    End If

                    lsRemark2 = lsRemark
                    If lsRemark <> "" Then
                        lsVar = Split(lsRemark, "/")
                        lsRemark = ""
                        For i = LBound(lsVar) To UBound(lsVar)
                            lsFirst = lsVar(i)
                            If lsFirst = "" Then GoTo NEXT_BC
                            lsFirst = UCase(Mid(lsFirst, 1, 1))
                            If lsFirst >= "A" And lsFirst <= "Z" Then '第一碼是英文
                                lsTmp3 = lsTmp3 & "/" & lsVar(i)
                            Else
                                lsRemark = lsRemark & "/" & lsVar(i)
                            End If

NEXT_BC:
                        Next
                        If lsRemark <> "" Then lsRemark = Mid(lsRemark, 2)
                        If lsTmp3 <> "" Then lsTmp3 = Mid(lsTmp3, 2)
                    End If

                    ' The remark column prints the item's remark text unchanged, as saved in
                    ' lsRemark2 before the split.
                    lsTmp = ""
                    lsTmp = lsTmp & lsTmp2 & "|"
                    lsTmp = lsTmp & loRsI("Price") & "|"
                    lsTmp = lsTmp & loRsI("Qty") & "|"
                    lsTmp = lsTmp & lsRemark2 & ";"
                    ' The final True lets long names and remarks wrap within their cells instead
                    ' of being cut off.
                    .AddTable(lsVSP, lsVSP1, lsTmp, "", "", True)
                    loRsI.MoveNext()
                Loop
                '20101214新增備註
                If lsRemark1 <> "" Then
                    .FontSize = 12
                    .Paragraph = "[" + lsRemark1 + "]"
                End If

                ' Unlike the other two slips, this one calls PrintDoc after EndDoc to send the
                ' finished document to the device.
                .EndDoc()
                .PrintDoc()
            End With
            Print_PO = True
        End If
ExitPROC:
        On Error Resume Next
        Exit Function
ErrPROC:
        ErrorProc("Print_PO")
        GoTo ExitPROC
        Resume Next
    End Function
#End Region
End Class
