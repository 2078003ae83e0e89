' Prints a pre-order ticket for one order number on a 58 mm receipt printer. It first reads the
' order header from po_h and, when the PrintOrderMPOBarcode setting is Y, sends a barcode of the
' order number straight to the printer as raw ESC/POS bytes. It then builds the ticket as a
' VSPrinter document: a title, customer lines laid out by the MPOInfoType setting, one table row
' per PO_I line in ListNo order, an item count, optional subtotal and service charge, and the
' order date. The function returns True only after EndDoc; any error or missing data returns
' False, and a document already started is discarded.
Imports C1.Win.C1FlexGrid
Imports System.Drawing.Printing
Imports VSPrinter8Lib

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    '----- 102/02/17 -----

    Function PrintOrderMPO_58mm(ByVal psOrderNo As String, ByVal psPrinter As String) As Object
        ' MPO 資料來源 External Kiosk 或 WebOrder
        On Error GoTo EExit0

        ' Stays False unless the whole document reaches EndDoc, so callers see False for a missing
        ' header, missing lines, a barcode connection failure or any runtime error.
        PrintOrderMPO_58mm = False
        Dim rsH As FitsRS
        Dim rsD As FitsRS

        Dim lsInfo As String = ""
        Dim lsCustName As String
        Dim lsOrderDate As String
        Dim lsFileDate As String
        Dim lsShipDate As String
        Dim lsShipTime As String
        Dim lsShipCustName As String
        Dim lsTel As String
        Dim lsPayType As String
        Dim lsRemark As String
        Dim lsPayedAmt As String
        Dim lsAmt As String
        Dim lsPrintTime As String

        Dim lsHeader As String
        Dim lsFooter As String
        Dim lvAmt As Decimal
        Dim lsMPOInfoType As String
        Dim lsText As String
        Dim lsStep As String
        Dim liAmt As Integer
        Dim lsItemName As String
        Dim lsItemType As String
        Dim lcTotalPrice As Decimal
        Dim lcUnitPrice As Decimal
        Dim lcQty As Decimal
        Dim lsPriceCap As String
        Dim lsColFmt As String
        Dim lcTotalQty As Decimal
        Dim lsRemark1 As String
        Dim lsOrderType As String
        Dim lvQty As Decimal
        Dim lcTotalAmt As Decimal
        Dim lcServiceCharge As Decimal
        Dim liServiceRate As Decimal
        Dim liTotalAmt As Decimal
        Dim liAmt1 As Integer
        Dim liItemCount As Integer
        Dim lsFlag As String
        Dim lc As Decimal

        Dim hPrinter As IntPtr
        ' Set True right after StartDoc and back to False after EndDoc, so the exit path knows
        ' whether there is an unfinished document to kill.
        Dim lbDocStarted As Boolean = False

        lsItemName = ""
        liAmt = 0
        lsItemType = ""
        lvQty = 0
        lsShipCustName = ""

        lcTotalQty = 0
        liTotalAmt = 0
        liAmt1 = 0
        liItemCount = 0

        lc = 0

        ' The device has to be chosen before any document property or StartDoc call, so the job
        ' goes to the printer the caller named.
        vsp.Device = psPrinter

        WriteLog("PrintOrderMPO_58mm:" & psOrderNo & "/" & vsp.Device)

        ' Selects the customer block layout: "A" and "B" have their own layouts, and any other
        ' value, including an empty one, uses the Case Else layout.
        lsMPOInfoType = goFC.get_Param("MPOInfoType", "")

        ' HEADER ---------------------------------------------------------------------------------
        vSQL = "Select * From po_h "
        ' QuotStr quotes the order number before it goes into the SQL text.
        vSQL = vSQL & " Where orderno = " & QuotStr(psOrderNo, False)
        rsH = goFC.Execute(vSQL, 0)
        ' With no header row, the function only logs and returns False, and nothing is printed.
        If rsH.EOF Then
            lsInfo = _T("無法讀取PO_H資料", "")
            WriteLog(lsInfo)
        Else
            lsShipDate = "" & rsH("shipdate")
            lsShipTime = "" & rsH("shiptime")
            lsCustName = "" & rsH("custname")
            lsTel = "" & rsH("tel1")
            lsShipCustName = "" & rsH("ShipCustName")
            lsPayType = "" & rsH("PayType")
            lsRemark = "" & rsH("remark")
            lsAmt = "" & rsH("Amt")
            lsPayedAmt = "" & rsH("PayedAmt")
            ' A paid amount of exactly "0" is blanked, so the default layout skips the deposit
            ' line and layouts A and B print the label with no value.
            If lsPayedAmt = "0" Then lsPayedAmt = ""
            lsFlag = ""
            ' A setting that is missing counts as "N". The value is upper-cased, so "y" also turns
            ' the barcode on.
            If Not goFC.GetParamValue("PrintOrderMPOBarcode", lsFlag) Then
                lsFlag = "N"
            Else
                lsFlag = UCase(lsFlag)
            End If
            If lsFlag = "Y" Then
                Dim lsStr As String
                Dim lsCmd As String
                lsStr = psOrderNo
                lsCmd = ""
                ' The barcode uses its own raw connection, opened and closed here before the
                ' VSPrinter job starts, so it comes out above the ticket. If the connection fails,
                ' the user sees a message and the function exits with False before any document is
                ' started.
                If Not EscP_Open(psPrinter, hPrinter) Then
                    lsInfo = _T("出單機連線錯誤", "") & ":" & psPrinter
                    frmMsg.ShowMsg(lsInfo, "", False)
                    GoTo EExit
                End If
                ' ESC @ resets the printer so that settings left by an earlier job do not change
                ' the barcode.
                lsCmd = Chr(27) & "@"
                EscP_Text(hPrinter, lsCmd)
                Pause(0.1)
                lsCmd = Chr(27) & "a" & Chr(1)
                EscP_Text(hPrinter, lsCmd)                  '置中
                lsCmd = Chr(29) & "h" & Chr(88)
                EscP_Text(hPrinter, lsCmd)                  '條碼高度是88
                lsCmd = Chr(29) & "w" & Chr(1)
                EscP_Text(hPrinter, lsCmd)                  '條碼寬度
                lsCmd = Chr(29) & "H" & Chr(2)
                EscP_Text(hPrinter, lsCmd)                  '顯示條碼下文字
                lsCmd = Chr(29) & "f" & Chr(49)
                EscP_Text(hPrinter, lsCmd)                  'font
                ' GS k with m = 4 selects CODE39 in the ESC/POS format that ends the data with a
                ' NUL byte, so the order number must hold only characters CODE39 can encode.
                lsCmd = Chr(29) & "k" & Chr(4) & lsStr & Chr(0)
                EscP_Text(hPrinter, lsCmd)                  '輸出條碼k
                lsCmd = Chr(13) & Chr(10)
                EscP_Text(hPrinter, lsCmd)                  '輸出CRLF
                ' ESC d is the ESC/POS print-and-feed command, here with n = 1.
                lsCmd = Chr(27) & "d" & Chr(1)              '退一行
                EscP_Text(hPrinter, lsCmd)

                ' A second reset before closing returns the printer to its defaults for the
                ' VSPrinter document that follows.
                lsCmd = Chr(27) & "@"
                EscP_Text(hPrinter, lsCmd)
                EscP_Close(hPrinter)
            End If
            lsOrderDate = "" & rsH("OrderDate")
            ' Used only for the log line that follows.
            lsHeader = lsCustName & "/" & lsShipDate & "/" & lsTel & "/" & lsShipTime & "/" & lsRemark
            WriteLog(lsHeader)
            lsFileDate = "" & rsH("FileDate")
            With vsp
                .PhysicalPage = True
                .Orientation = OrientationSettings.orPortrait
                ' Table border is set here from a raw value. The item tables later switch it to
                ' tbNone.
                .TableBorder = CType(10, TableBorderSettings)
                .Preview = False
                .AbortWindow = False
            End With
            lsStep = ""
            lsStep = "00."
            vSQL = "Select * From PO_I Where orderno = " & QuotStr(psOrderNo, False)
            vSQL = vSQL & " Order By ListNo "
            rsD = goFC.Execute(vSQL, 0)
            ' An order with a header but no PO_I lines logs and returns False without starting a
            ' document.
            If rsD.EOF Then
                lsInfo = _T("無法讀取PO_I資料", "")
                WriteLog(lsInfo)
            Else

                lsStep = "10."
                lsFooter = ""
                Dim lsUser As Object
                lsUser = "MPO"

                lsFooter = _T("預點單", "") & " - " & psOrderNo
                lsStep = "11."

                vsp.StartDoc()
                lbDocStarted = True
                With vsp
                    .MarginLeft = 0
                    .MarginRight = 300
                    ' '#' separates columns and ';' ends a row, so every AddTable string below,
                    ' and any item name or remark placed in one, is split on these two characters.
                    .TableSep = "#;"        '102/04/12
                    .TextAlign = TextAlignSettings.taCenterMiddle
                    .CurrentY = 200
                    .CurrentX = 500
                    .FontName = _T("細明體", "")
                    .FontSize = miPrintOrderFontSizeH
                    .FontBold = True
                    .CtlText = _T("MPO預點單", "") & Chr(13) & Chr(10)
                    .LineSpacing = 110
                    .SpaceBefore = 50

                    lsStep = "21."

                    ' Each case writes one label line per field. Layouts B and Else also add the
                    ' ship-to name in brackets, but only when it is not empty and differs from the
                    ' customer name. Both also print the header remark at size 13, which changes
                    ' the font for the rest of the block.
                    Select Case lsMPOInfoType
                        Case "A"
                            lsText = "取餐日期: " & lsShipDate
                            .Paragraph = lsText
                            lsText = "取餐時間: " & lsShipTime
                            .Paragraph = lsText
                            lsText = "客戶名稱: " & lsCustName
                            .Paragraph = lsText
                            lsText = "聯絡電話: " & lsTel
                            .Paragraph = lsText
                            lsText = "金額: " & lsAmt
                            .Paragraph = lsText
                            lsText = "已付: " & lsPayedAmt
                            .Paragraph = lsText
                            lsText = "付款別: " & lsPayType     '103/11/25
                            .Paragraph = lsText
                        Case "B"
                            lsText = "取餐日期: " & lsShipDate
                            .Paragraph = lsText
                            lsText = "取餐時間: " & lsShipTime
                            .Paragraph = lsText
                            lsText = "客戶名稱: " & lsCustName
                            .Paragraph = lsText
                            ' Example: customer "Lee", ship-to "Wang" prints "[Wang]". A ship-to
                            ' equal to "Lee", or empty, prints nothing extra.
                            If lsCustName <> lsShipCustName And lsShipCustName <> "" Then
                                lsText = "[" & lsShipCustName & "]"
                                .Paragraph = lsText
                            End If
                            lsText = "聯絡電話: " & lsTel
                            .Paragraph = lsText

                            lsText = "訂金: " & lsPayedAmt
                            .Paragraph = lsText

                            If lsRemark <> "" Then
                                .FontSize = 13
                                .CurrentY = .CurrentY + 30
                                lsText = "  " & lsRemark
                                .Paragraph = lsText        '103/05/02
                            End If


                        Case Else
                            ' The default layout prints only fields that have a value, so an order
                            ' with no name, time, deposit or remark gets just the footer lines.
                            If lsCustName <> "" Then
                                lsText = "[" & lsCustName & "]"
                                .Paragraph = lsText
                            End If
                            If lsCustName <> lsShipCustName And lsShipCustName <> "" Then
                                lsText = "[" & lsShipCustName & "]"
                                .Paragraph = lsText
                            End If
                            If lsShipTime <> "" Then
                                lsText = "時間: " & lsShipTime
                                .CtlText = lsText & Chr(13) & Chr(10)
                            End If
                            If lsPayedAmt <> "" Then
                                lsText = "訂金: " & lsPayedAmt
                                .Paragraph = lsText
                            End If
                            If lsRemark <> "" Then
                                .FontSize = 13
                                .CurrentY = .CurrentY + 30
                                lsText = "  " & lsRemark
                                .CtlText = lsText & Chr(13) & Chr(10)      '103/05/02
                            End If
                    End Select
                    ' Font size returns to 12 here, which undoes the size 13 any remark line set
                    ' above.
                    .FontSize = 12
                    .CurrentY = .CurrentY + 90
                    .Paragraph = lsFooter
                    ' The time printed is when the ticket is printed, not when the order was
                    ' placed.
                    lsPrintTime = Format(Date.Now, "HH:mm")

                    ' For OSEAT the staff part is left out. For other apps it always shows the
                    ' fixed user "MPO", padded by FixLenLeft to 6.
                    If bmBK3.gvCustApp = "OSEAT" Then
                        .Paragraph = _T("點單:", "") & " " & lsPrintTime
                    Else
                        .Paragraph = _T("點單:", "") & " " & lsPrintTime & "   " & _T("人員:", "") & FixLenLeft(lsUser, 6)
                    End If

                    '102/04/10
                    .CurrentY = .CurrentY + 50
                    .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, .CurrentY)
                    .FontBold = False
                    .TableBorder = TableBorderSettings.tbNone

                    lsStep = "22."
                    ' When the setting is Y, the amount column is dropped and each row shows only
                    ' name and quantity.
                    If msPrintOrderNoAmt = "Y" Then
                        lsColFmt = "<1920#>650"
                        lsText = "      " & _T("品名", "") & "#" & _T("數量", "") & ";"
                    Else
                        '102/04/17 因nosing colwidth
                        lsColFmt = "<1650#^500#>500"
                        lsText = "      " & _T("品名", "") & "#" & _T("數量", "") & "#" & _T("金額", "") & ";"
                    End If

                    .AddTable(lsColFmt, "", lsText)

                    .FontBold = False
                    '102/04/17 一定要
                    .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, .CurrentY)
                    '102/04/10
                    .CurrentY = .CurrentY + 100
                End With


                lsStep = "23."
                ' These totals start from zero, so each call counts only this order's lines.
                lcTotalAmt = 0
                liItemCount = 0
                lcTotalQty = 0

                vsp.TextAlign = TextAlignSettings.taCenterMiddle
                vsp.FontSize = miPrintOrderFontSize
                vsp.FontBold = False
                If msPrintOrderNoAmt = "Y" Then
                    lsColFmt = "<1920#>650"
                Else
                    '102/04/17 因nosing colwidth
                    lsColFmt = "1750#>330#>560"
                End If
                lsPriceCap = ""
                ' Sums the amounts of selected item types. The service charge is later worked out
                ' on the subtotal minus this sum.
                Dim iPayAmt As Integer = 0
                Do Until rsD.EOF
                    lsStep = "31."
                    lsItemName = "" & rsD("ItemName")
                    lsItemType = "" & rsD("ItemType")
                    lcQty = ValFS("" & rsD("Qty"))
                    lcUnitPrice = ValFS("" & rsD("Price"))
                    lvAmt = ValFS("" & rsD("Amt"))
                    lsPriceCap = "" & rsD("PriceCap")
                    lsRemark1 = "" & rsD("Remark")
                    lsOrderType = ""
                    ' Some price captions are cleared so they do not print: for names ending in
                    ' ")" two values are removed, and for other names a different single value is
                    ' removed.
                    If lsItemName.EndsWith(")") Then
                        Select Case lsPriceCap
                            Case _T("例", ""), _T("小", "")
                                lsPriceCap = ""
                        End Select
                    Else
                        If lsPriceCap = _T("時價", "") Then lsPriceCap = ""    '102/03/29
                    End If
                    lsStep = "32."
                    ' The length guard lets RightFS take the last two characters. Rows whose name
                    ' ends in ".." are skipped entirely, so they add nothing to the count, the
                    ' totals or the pay sum.
                    If lsItemName.Length > 1 Then
                        If RightFS(lsItemName, 2) = ".." Then GoTo ContinueDo
                    End If

                    '105/08/19
                    If lsItemName = "------" Then
                        vsp.CurrentY = vsp.CurrentY + 100
                        vsp.DrawLine(vsp.MarginLeft, vsp.CurrentY, 3500, vsp.CurrentY)
                        vsp.CurrentY = vsp.CurrentY + 200
                        GoTo ContinueDo
                    End If

                    '102/03/13
                    If lcUnitPrice >= 0 Then
                        liItemCount = liItemCount + 1
                    End If

                    '103/12/14 增加WAPPS ItemType
                    lsStep = "33."
                    ' S1/SN and T1/TN rows do not add to the quantity total, while S2/SX, A1/AN
                    ' and all other types do. S2/SX rows get a leading mark, and A1/AN and T1/TN
                    ' rows are shown in brackets.
                    Select Case lsItemType
                        Case "S1", "SN"
                        Case "S2", "SX"
                            lsItemName = "〜" & lsItemName
                            ' Example: "Rice" becomes "〜Rice" (5 characters, fewer than 7), so a
                            ' remark "less" is folded in as "〜Rice[less]" and cleared, and no
                            ' separate remark row is printed.
                            If lsRemark1 <> "" And Len(lsItemName) < 7 Then
                                lsItemName = lsItemName & "[" & lsRemark1 & "]"
                                lsRemark1 = ""
                            End If
                            lcTotalQty = lcTotalQty + lcQty
                        Case "A1", "AN"
                            lsItemName = " (" & lsItemName & ")"
                            lcTotalQty = lcTotalQty + lcQty
                        Case "T1", "TN"
                            lsItemName = " (" & lsItemName & ")"
                        Case Else
                            lcTotalQty = lcTotalQty + lcQty

                    End Select

                    Select Case lsItemType
                        ' Amounts of these types go into iPayAmt, so they are left out of the
                        ' service-charge base.
                        Case "NS", "NI", "SN", "SX", "AN", "TN"
                            iPayAmt = iPayAmt + lvAmt
                    End Select

                    If msPrintOrderNoAmt = "Y" Then
                        lsText = lsItemName
                        If lsPriceCap <> "" Then
                            lsText = lsText & "-" & lsPriceCap
                        End If
                        If lvAmt = 0 And UCase(lsOrderType) = "F" Then
                            lsText = lsText & "[" & _T("招待", "") & "]"
                        End If
                        ' The quantity is joined through the current culture's default
                        ' Decimal-to-String conversion, so 2 prints as "2" and 1.5 as "1.5".
                        lsText = lsText & "#" & lcQty & ";"      '102/04/12
                    Else
                        lsText = ""       '103/11/18
                        If lsPriceCap = "" Then
                            lsText = lsText & lsItemName & "#"
                        Else
                            lsText = lsText & lsItemName & "-" & lsPriceCap & "#"
                        End If
                        lsText = lsText & lcQty & "#"    '103/11/18

                        If lvAmt = 0 And UCase(lsOrderType) = "F" Then
                            lsText = lsText & _T("招待", "") & ";"
                        Else
                            lsText = lsText & lvAmt & ";"
                        End If
                    End If
                    lsStep = "34."
                    vsp.AddTable(lsColFmt, "", lsText)

                    If lsRemark1 <> "" Then
                        ' A line remark gets its own full-width row of 2650, indented with an
                        ' arrow under its item.
                        vsp.AddTable("<2650;", "", " -> " & lsRemark1 & ";")
                    End If

                    ' Every row that reaches this point, including rows with a negative price,
                    ' adds to the subtotal whether or not the amount column is printed.
                    lcTotalAmt = lcTotalAmt + lvAmt


ContinueDo:

                    rsD.MoveNext()
                Loop

                lsStep = "40."
                vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + mvWidth, vsp.CurrentY)
                vsp.FontSize = 11 '--- 解決小數點第一筆的screenShow為10
                vsp.FontBold = False
                vsp.CurrentY = vsp.CurrentY + 50

                ' The count here is liItemCount, that is rows with a non-negative unit price, not
                ' the quantity total.
                vsp.Paragraph = " <" & _T("共", "") & liItemCount & _T("項", "") & ">"
                lsRemark1 = ""
                ' The PrintPORemark setting, trimmed, is printed large and bold under the count. A
                ' missing or blank setting prints nothing.
                If goFC.GetParamValue("PrintPORemark", lsRemark1) Then lsRemark1 = TrimFS(lsRemark1)
                If lsRemark1 <> "" Then
                    vsp.CurrentY = vsp.CurrentY + 100
                    vsp.FontSize = miPrintOrderFontSizeH
                    vsp.FontBold = True
                    vsp.TextAlign = TextAlignSettings.taCenterMiddle
                    vsp.Paragraph = lsRemark1
                End If

                vsp.CurrentY = vsp.CurrentY + 100
                vsp.FontSize = 12
                vsp.FontBold = True
                vsp.TableBorder = TableBorderSettings.tbNone
                vsp.TextAlign = TextAlignSettings.taCenterMiddle
                ' The subtotal and service lines appear only when msPrintOrderTotal is Y, and the
                ' service lines also need mvCalcService = Y.
                If msPrintOrderTotal = "Y" Then
                    lsColFmt = ">1300#<1250;"
                    lsText = _T("小計", "") & ":#" & FormatFS(lcTotalAmt, gAmtFmt) & _T("元", "") & ";"
                    vsp.AddTable(lsColFmt, "", lsText)

                    '----- 102/02/17 -----
                    If mvCalcService = "Y" Then

                        ' The charge is rounded half up to a whole amount. Example: subtotal 500,
                        ' iPayAmt 100, rate 10 gives 400 × 10 / 100 + 0.5 = 40.5, so Int gives 40
                        ' and the total is 540.
                        lcServiceCharge = Int(((lcTotalAmt - iPayAmt) * Val(mvServiceRate) / 100) + 0.5)
                        ' The total adds the charge to the full subtotal, including the amounts
                        ' left out of the charge base.
                        liTotalAmt = Int(lcTotalAmt + lcServiceCharge)
                        lsText = _T(mvPrintCheckServiceCap, "") & ":#" & FormatFS(lcServiceCharge, gAmtFmt) & _T("元", "") & ";"
                        vsp.AddTable(lsColFmt, "", lsText)
                        lsText = _T("總金額", "") & ":#" & FormatFS(liTotalAmt, gAmtFmt) & _T("元", "") & ";"
                        vsp.AddTable(lsColFmt, "", lsText)
                    End If
                End If
                vsp.FontBold = True
                vsp.TextAlign = TextAlignSettings.taCenterMiddle
                vsp.FontSize = 10
                vsp.CurrentY = vsp.CurrentY + 100
                vsp.CurrentX = mvXLT + 50

                vsp.FontBold = False
                ' The order date from po_h prints in brackets as the last text line.
                vsp.CtlText = "[" & lsOrderDate & "] " & Chr(13) & Chr(10)
                '--- 103/01/08 因為Barcode字型會反白
                If bmBK3.gvCustApp = "MVP" Then
                    vsp.FontName = "control"
                    vsp.CtlText = "C"
                End If

                ' The flag is cleared right after EndDoc, so the exit path does not kill a
                ' finished job.
                vsp.EndDoc()
                lbDocStarted = False

                PrintOrderMPO_58mm = True
            End If
        End If
EExit:
        ' From here errors are ignored, so a failed KillDoc cannot loop back into the error
        ' handler.
        On Error Resume Next
        ' Discards a half-built document after an error, so nothing partial is sent to the
        ' printer.
        If lbDocStarted Then vsp.KillDoc()
        Exit Function
EExit0:
        ' Errors are logged under the function name and then go to the common exit, so the return
        ' value stays False.
        ErrorSave("PrintOrderMPO_58mm", "")
        GoTo EExit
    End Function

End Class
