' Prints a ticket for one order to a named printer, or hands the whole job to PrintOrderMPO_58mm
' when the local PrintOrder58mm setting is "Y". The header row comes from po_h. An optional
' order-number barcode is then sent as its own raw print job. After that, the PO_I item rows drive
' a document built on the shared vsp control: a header block, column headings, one table row per
' item, a count summary, an optional remark and totals, and an order-date footer. Parameters from
' FitsDB.goFC and form-level settings choose the layout, and errors go through EH, which logs the
' error and cancels any open document.
Imports C1.Win.C1FlexGrid

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    '----------------------------

    Function PrintOrderMPO(ByVal psOrderNo As String, ByVal psPrinter As String)
        Dim lrs As FitsRS, lrs1 As FitsRS, ls, lsOrderDate, lsShipDate, lsFileDate, lsStep, lsPayType, lsRemark As String
        Dim lsErr As String = ""
        Dim lsCustName, lsTmp, lsLine3, lsBType, lsMPOType, lsMPOInfoType, lsShipCustName, ls58 As String
        Dim ldAmt, ldQty, ldAmtT, ldQtyT, ldAmtS As Decimal, lsTel1, lsItemType, lsAmt, lsPayedAmt As String
        Dim liInd, liQtyT, liItemAmt As Integer, lsName, lsType, lsItem As String
        Dim lsTime, lsPriceCap, lsTitle As String
        Dim lsPORemark As String = vbNullString, lvUser As Object, ldPrice, ldAmtI, ldAmtS1 As Decimal
        Dim lsBarcode, lsCode, lsCmd As String, lhPrinter As IntPtr
        Dim lbDocStarted As Boolean = False

        '---------------------------
        On Error GoTo EH
        ' Stays False on every early exit, so the result is True only when EndDoc is reached,
        ' apart from the 58mm hand-off, which returns that function's own result.
        PrintOrderMPO = False

        ldAmtS = 0
        ldAmtS1 = 0
        ldAmtI = 0
        lsBType = ""
        lsLine3 = ""

        ls58 = ""
        ' GetSetting reads a per-machine setting, so the 58mm choice can differ between stations
        ' that print the same order.
        ls58 = GetSetting("AP7", "KP", "PrintOrder58mm", "")
        If ls58 = "Y" Then
            PrintOrderMPO = PrintOrderMPO_58mm(psOrderNo, psPrinter)
            Exit Function
        End If

        vsp.Device = psPrinter

        WriteLog("PrintOrderMPO:" & psOrderNo & "/" & vsp.Device)

        ' Chooses the header layout below: "A", "B", or any other value for the compact layout.
        lsMPOInfoType = FitsDB.goFC.Param("MPOInfoType", "")
        '-----------------------------------------------
        vSQL = "Select * From po_h "
        vSQL = vSQL & " Where orderno = " & QuotStr(psOrderNo, False)
        lrs = FitsDB.goFC.Execute(vSQL, 0)
        ' The order-level fields must all be read before lrs is reassigned to the PO_I query,
        ' which is why OrderDate and FileDate are also taken from this row further down.
        If lrs.EOF = True Then
            lsErr = _T("無法讀取PO_H資料", "")
            WriteLog(lsErr)
            Exit Function
        End If

        lsShipDate = "" & lrs.Item("shipdate")
        lsTime = "" & lrs.Item("shiptime")
        lsCustName = "" & lrs.Item("custname")
        lsTel1 = "" & lrs.Item("tel1")
        lsShipCustName = "" & lrs.Item("ShipCustName")
        lsPayType = "" & lrs.Item("PayType")
        lsRemark = "" & lrs.Item("remark")
        '--------------------------------------
        lsAmt = "" & lrs.Item("Amt")
        lsPayedAmt = "" & lrs.Item("PayedAmt")
        ' A zero payment is blanked so that the compact layout skips the deposit line altogether,
        ' while layouts A and B print the label with no amount.
        If lsPayedAmt = "0" Then
            lsPayedAmt = ""
        End If

        lsBarcode = ""
        ' A missing PrintOrderMPOBarcode parameter means no barcode, and a value that is present
        ' is upper-cased so that "y" also enables it.
        If Not FitsDB.goFC.GetParamValue("PrintOrderMPOBarcode", lsBarcode) Then
            lsBarcode = "N"
        Else
            lsBarcode = UCase(lsBarcode)
        End If

        If lsBarcode = "Y" Then
            lsCode = psOrderNo
            lsCmd = ""
            ' The barcode goes through a separate raw printer handle, so it prints as its own job
            ' before the ticket; if the port cannot be opened, a message is shown and no ticket is
            ' printed.
            If Not EscP_Open(psPrinter, lhPrinter) Then
                lsErr = _T("出單機連線錯誤", "") & ":" & psPrinter
                My.Forms.frmMsg.ShowMsg(lsErr, "", False)
                Exit Function
            End If

            ' The command sequence starts and ends with an ESC @ reset, so the barcode settings
            ' made in between do not carry over into the ticket that follows.
            lsCmd = Chr(27) & "@"
            EscP_Text(lhPrinter, lsCmd)
            Pause(0.1)

            lsCmd = Chr(27) & "a" & Chr(1)
            EscP_Text(lhPrinter, lsCmd)

            lsCmd = Chr(29) & "hX"
            EscP_Text(lhPrinter, lsCmd)

            lsCmd = Chr(29) & "w" & Chr(1)
            EscP_Text(lhPrinter, lsCmd)

            lsCmd = Chr(29) & "H" & Chr(2)
            EscP_Text(lhPrinter, lsCmd)

            lsCmd = Chr(29) & "f1"
            EscP_Text(lhPrinter, lsCmd)

            ' The order number is the barcode data, and the trailing Chr(0) ends it.
            lsCmd = Chr(29) & "k" & Chr(4) & lsCode & Chr(0)
            EscP_Text(lhPrinter, lsCmd)

            lsCmd = vbCrLf
            EscP_Text(lhPrinter, lsCmd)

            lsCmd = Chr(27) & "d" & Chr(1)
            EscP_Text(lhPrinter, lsCmd)

            lsCmd = Chr(27) & "@"
            EscP_Text(lhPrinter, lsCmd)

            EscP_Close(lhPrinter)
        End If

        lsOrderDate = "" & lrs.Item("OrderDate")
        lsErr = lsCustName & "/" & lsShipDate & "/" & lsTel1 & "/" & lsTime & "/" & lsRemark
        WriteLog(lsErr)

        lsFileDate = "" & lrs.Item("FileDate")

        '--------------------------------------------
        With vsp
            .PhysicalPage = True
            .Orientation = VSPrinter8Lib.OrientationSettings.orPortrait
            .TableBorder = VSPrinter8Lib.TableBorderSettings.tbBoxColumns

            .Preview = False
            .AbortWindow = False
        End With

        lsStep = ""
        lsStep = "00."

        ' Ordering by ListNo makes the printed rows follow the order's list sequence, and an order
        ' with no rows prints nothing and returns False.
        vSQL = "Select * From PO_I Where " & "" _
             & "orderno = " & QuotStr(psOrderNo, False)
        vSQL = vSQL & " Order By ListNo "
        lrs = FitsDB.goFC.Execute(vSQL, 0)

        If lrs.EOF = True Then
            lsErr = _T("無法讀取PO_I資料", "")
            WriteLog(lsErr)
            Exit Function
        End If

        lsStep = "10."

        lsTitle = ""
        lvUser = "MPO"
        lsTitle = _T("預點單", "") & " - " & psOrderNo

        lsStep = "11."

        ' The flag records that a document is open, so the error path calls KillDoc only in that
        ' case.
        vsp.StartDoc()
        lbDocStarted = True
        With vsp
            .MarginLeft = 350
            .MarginRight = 350

            ' Table rows passed to AddTable use "#" between columns and ";" at the end of each
            ' row.
            .TableSep = "#;"
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftTop

            .CurrentY = 200
            .CurrentX = 500

            .FontName = _T("細明體", "")
            .FontSize = miPrintOrderFontSizeH
            .FontBold = True
            .CtlText = _T("MPO預點單", "") & vbCrLf
            .LineSpacing = 110
            .SpaceBefore = 50

            lsStep = "21."
            ' Layout A prints every field with a label, layout B adds the ship-to name and the
            ' remark, and the compact layout prints only the non-empty values.
            Select Case lsMPOInfoType
                Case "A"
                    ls = "取餐日期: " & lsShipDate
                    .Paragraph = ls

                    ls = "取餐時間: " & lsTime
                    .Paragraph = ls

                    ls = "客戶名稱: " & lsCustName
                    .Paragraph = ls

                    ls = "聯絡電話: " & lsTel1
                    .Paragraph = ls

                    ls = "金額: " & lsAmt
                    .Paragraph = ls

                    ls = "已付: " & lsPayedAmt
                    .Paragraph = ls

                    ls = "付款別: " & lsPayType
                    .Paragraph = ls

                Case "B"
                    ls = "取餐日期: " & lsShipDate
                    .Paragraph = ls

                    ls = "取餐時間: " & lsTime
                    .Paragraph = ls

                    ls = "客戶名稱: " & lsCustName
                    .Paragraph = ls

                    ' The ship-to name is shown only when it is present and differs from the
                    ' customer name, so the same name is not printed twice.
                    If lsCustName <> lsShipCustName And lsShipCustName <> "" Then
                        ls = "[" & lsShipCustName & "]"
                        .Paragraph = ls
                    End If

                    ls = "聯絡電話: " & lsTel1
                    .Paragraph = ls

                    ls = "訂金: " & lsPayedAmt
                    .Paragraph = ls
                    If lsRemark <> "" Then
                        ' The larger remark font stays in effect until the size is reset to 12
                        ' after the Select.
                        .FontSize = 13
                        .CurrentY = .CurrentY + 30
                        ls = "  " & lsRemark
                        .Paragraph = ls
                    End If

                Case Else
                    If lsCustName <> "" Then
                        ls = "[" & lsCustName & "]"
                        .Paragraph = ls
                    End If
                    If lsCustName <> lsShipCustName And lsShipCustName <> "" Then
                        ls = "[" & lsShipCustName & "]"
                        .Paragraph = ls
                    End If
                    If lsTime <> "" Then
                        ls = "時間: " & lsTime
                        .CtlText = ls & vbCrLf
                    End If
                    If lsPayedAmt <> "" Then
                        ls = "訂金: " & lsPayedAmt
                        .Paragraph = ls
                    End If
                    If lsRemark <> "" Then
                        .FontSize = 13
                        .CurrentY = .CurrentY + 30
                        ls = "  " & lsRemark
                        .CtlText = ls & vbCrLf
                    End If
            End Select

            .FontSize = 12
            .CurrentY = .CurrentY + 90
            .Paragraph = lsTitle

            ' The time printed is the current print time, not a time stored with the order.
            lsTmp = Format(Now, "HH:mm")
            ' For OSEAT the staff field is left out; otherwise the fixed user "MPO" is padded by
            ' FixLenLeft to 6 characters.
            If gvCustApp = "OSEAT" Then
                .Paragraph = _T("點單:", "") & " " & lsTmp
            Else
                .Paragraph = _T("點單:", "") & " " & lsTmp & "   " & _T("人員:", "") & " " & FixLenLeft(lvUser, 6)
            End If

            .CurrentY = .CurrentY + 50
            .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, .CurrentY)

            .FontBold = False
            .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone

            lsStep = "22."
            ' When amounts are hidden, the table has two columns (name and quantity) instead of
            ' three, and the body row formats below use the same column count.
            If msPrintOrderNoAmt = "Y" Then
                lsTmp = "<2650#>900"
                ls = "      " & _T("品名", "") & "#" & _T("數量", "") & ";"
            Else
                lsTmp = "<2250#^700#>700"
                ls = "      " & _T("品名", "") & "#" & _T("數量", "") & "#" & _T("金額", "") & ";"
            End If
            .AddTable(lsTmp, "", ls)

            .FontBold = False
            .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, .CurrentY)
            .CurrentY = .CurrentY + 100

        End With


        lsStep = "23."

        ldAmtT = 0
        liInd = 0
        ldQtyT = 0

        With vsp
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftTop

            .FontSize = miPrintOrderFontSize
            .FontBold = False

            If msPrintOrderNoAmt = "Y" Then
                lsTmp = "2650#>900"
            Else
                lsTmp = "2400#>450#>800"
            End If

            lsItemType = ""
            lsItemType = ""
            liItemAmt = 0
            liQtyT = 0

            ' When this parameter is "Y", item names are replaced by their Menuitem Remark, except
            ' for types S2, SX and A1.
            lsMPOType = FitsDB.goFC.Param("PrintMPOItemRemark", "")
            Do While lrs.EOF = False
                lsStep = "31."
                lsName = "" & lrs.Item("ItemName")
                lsType = "" & lrs.Item("ItemType")
                ldQty = ValFS("" & lrs.Item("Qty"))
                ldPrice = ValFS("" & lrs.Item("Price"))
                ldAmt = ValFS("" & lrs.Item("Amt"))
                lsPriceCap = "" & lrs.Item("PriceCap")
                lsRemark = "" & lrs.Item("Remark")

                lsBType = ""
                ' A name ending in ")" drops two specific price captions, and any other name drops
                ' only the single caption tested on the else branch, so those captions are not
                ' appended to the printed name.
                If lsName.EndsWith(")") Then
                    Select Case lsPriceCap
                        Case _T("例", ""), _T("小", "")
                            lsPriceCap = ""
                    End Select
                Else
                    If lsPriceCap = _T("時價", "") Then lsPriceCap = ""
                End If

                lsStep = "32."
                ' Names ending in ".." are skipped entirely: they are not printed, not counted and
                ' not added to the totals.
                If lsName.Length > 1 Then
                    If RightFS(lsName, 2) = ".." Then
                        GoTo NextLrs2
                    End If
                End If

                If lsMPOType = "Y" Then
                    lsItem = ""
                    Select Case lsType
                        Case "S2", "SX", "A1"

                        Case Else
                            ' The lookup uses the name as stored on the order row, and a missing
                            ' or empty Remark keeps that name.
                            vSQL = "Select Remark From Menuitem Where ItemName = " & QuotStr(lsName, False)
                            lrs1 = FitsDB.goFC.Execute(vSQL, 0)
                            If lrs1.EOF = False Then lsItem = "" & lrs1.Item("Remark")

                            If lsItem <> "" Then lsName = lsItem
                    End Select
                End If

                ' A name of "------", which can also come from a Menuitem remark, draws a short
                ' rule instead of a row and is not counted.
                If lsName = "------" Then
                    .CurrentY = .CurrentY + 100
                    .DrawLine(.MarginLeft, .CurrentY, 3500, .CurrentY)
                    .CurrentY = .CurrentY + 200
                Else
                    ' The item count includes only rows whose price is not negative, while
                    ' quantities and amounts are still added for negative-price rows.
                    If ldPrice >= 0 Then
                        liInd = liInd + 1
                    End If

                    lsStep = "33."
                    ' Types S1 and SN add only to the printed quantity total. S2 and SX are
                    ' prefixed and add to both totals. A1 and AN are wrapped in parentheses and
                    ' add only to ldQtyT. T1 and TN are wrapped and add to neither.
                    Select Case lsType
                        Case "S1", "SN"
                            liQtyT = liQtyT + ldQty
                        Case "S2", "SX"
                            lsName = "〜" & lsName
                            ' A remark is moved inline only when the prefixed name is under 7
                            ' characters; clearing it then stops the separate arrow row from being
                            ' printed as well.
                            If lsRemark <> "" And Len(lsName) < 7 Then
                                lsName = lsName & "[" & lsRemark & "]"
                                lsRemark = ""
                            End If

                            ldQtyT = ldQtyT + ldQty

                            liQtyT = liQtyT + ldQty
                        Case "A1", "AN"
                            lsName = " (" & lsName & ")"
                            ldQtyT = ldQtyT + ldQty
                        Case "T1", "TN"
                            lsName = " (" & lsName & ")"
                        Case Else
                            ldQtyT = ldQtyT + ldQty
                            liQtyT = liQtyT + ldQty
                    End Select

                    ' These types build liItemAmt, the part of the subtotal that is left out of
                    ' the service-charge base.
                    Select Case lsType
                        Case "NS", "NI", "SN", "SX", "AN", "TN"
                            liItemAmt = liItemAmt + ldAmt
                    End Select


                    If msPrintOrderNoAmt = "Y" Then
                        ls = lsName
                        If lsPriceCap <> "" Then ls = ls & "-" & lsPriceCap

                        If ldAmt = 0 And UCase(lsBType) = "F" Then ls = ls & "[" & _T("招待", "") & "]"

                        ls = ls & "#" & ldQty & ";"
                    Else
                        ls = ""
                        If lsPriceCap = "" Then
                            ls = ls & lsName & "#"
                        Else
                            ls = ls & lsName & "-" & lsPriceCap & "#"
                        End If

                        ls = ls & ldQty & "#"

                        If ldAmt = 0 And UCase(lsBType) = "F" Then
                            ls = ls & _T("招待", "") & ";"
                        Else
                            ls = ls & ldAmt & ";"
                        End If
                    End If

                    lsStep = "34."
                    .AddTable(lsTmp, "", ls)

                    If lsRemark <> "" Then
                        ' The remark row is a single left-aligned column spanning about the width
                        ' of the item table.
                        .AddTable("<3680;", "", " -> " & lsRemark & ";")
                    End If

                    ldAmtT = ldAmtT + ldAmt
                End If

NextLrs2:
                lrs.MoveNext()
            Loop


            lsStep = "40."

            .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, .CurrentY)

            .FontSize = 12
            .FontBold = False

            .CurrentY = .CurrentY + 50
            ' The summary shows liInd, the count of non-negative-price rows, and liQtyT, the
            ' quantity total that leaves out A1/AN and T1/TN rows.
            .Paragraph = " <" & _T("共", "") & liInd & _T("項", "") & "  數量:" & liQtyT & ">"


            lsPORemark = ""
            ' PrintPORemark is trimmed, and it prints only when it is present and not empty after
            ' trimming.
            If FitsDB.goFC.GetParamValue("PrintPORemark", lsPORemark) Then lsPORemark = TrimFS(lsPORemark)
            If lsPORemark <> "" Then
                .CurrentY = .CurrentY + 100
                .FontSize = miPrintOrderFontSizeH
                .FontBold = True
                .TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftTop
                .Paragraph = lsPORemark
            End If

            .CurrentY = .CurrentY + 100
            .FontSize = 14
            .FontBold = True

            .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone
            .TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftTop

            ' Totals print only when msPrintOrderTotal is "Y", and the service charge and grand
            ' total lines also need mvCalcService to be "Y".
            If msPrintOrderTotal = "Y" Then
                lsTmp = ">1800#<1600;"

                ls = _T("小計", "") & ":" & "#" & FormatFS(ldAmtT, gAmtFmt) & _T("元", "") & ";"
                .AddTable(lsTmp, "", ls)

                If mvCalcService = "Y" Then
                    ' The charge is (subtotal minus excluded amounts) times the rate, rounded half
                    ' up by adding 0.5 before Int. For example, a subtotal of 1000 with 200
                    ' excluded at rate "10" gives Int(80 + 0.5) = 80, and a grand total of 1080.
                    ldAmtS1 = Int(((ldAmtT - liItemAmt) * Val(mvServiceRate) / 100) + 0.5)
                    ldAmtT = Int(ldAmtT + ldAmtS1)
                    ls = _T(mvPrintCheckServiceCap, "") & ":" & "#" & _
                    FormatFS(ldAmtS1, gAmtFmt) & _T("元", "") & ";"
                    .AddTable(lsTmp, "", ls)

                    ls = _T("總金額", "") & ":" & "#" & FormatFS(ldAmtT, gAmtFmt) & _T("元", "") & ";"
                    .AddTable(lsTmp, "", ls)
                End If
            End If

            .FontBold = True

            .TextAlign = VSPrinter8Lib.TextAlignSettings.taLeftTop
            .FontSize = 10

            .CurrentY = .CurrentY + 100
            .CurrentX = mvXLT + 50

            .FontBold = False
            ' The footer prints the stored order date, unlike the header's print time.
            .CtlText = "[" & lsOrderDate & "] " & vbCrLf

            If gvCustApp = "MVP" Then
                ' For MVP, a single "C" is written in the "control" font as the last item before
                ' the document ends.
                .FontName = "control"
                .CtlText = "C"
            End If

            .EndDoc()
            ' The flag is cleared right after EndDoc, because the normal path also runs through
            ' EH2 and must not kill the finished document.
            lbDocStarted = False

            PrintOrderMPO = True
        End With

EH2:
        On Error Resume Next
        ' EH2 is the common exit for both the success path and the error path. Resume Next keeps
        ' any failure in KillDoc from looping back into the handler.
        If lbDocStarted Then vsp.KillDoc()
        Exit Function
EH:
        ' The error is logged, the started document is cancelled, and the function returns False.
        ErrorSave("PrintOrderMPO", "")
        GoTo EH2

        Resume Next
    End Function

End Class
