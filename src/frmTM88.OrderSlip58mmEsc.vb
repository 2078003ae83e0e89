' Prints one kitchen order slip on a 58 mm ESC/POS receipt printer and returns True only when the
' whole slip, including the paper cut, has been sent. PrintOrder58mm opens the printer and loads
' the order header from ORDERH, appending linked table names when the remark asks for them. It
' then reads the order's ORDERI rows, either raw or grouped with MenuItem, and streams the title,
' item lines, code-table remarks and footer through EP_Put. Form-level flags such as
' mvChkOrderSort, msPrintOrderListAll, gvHideTimeMark and msPrintOrderNoAmt steer the layout, and
' the slip number is kept in the field mvPrintSNo. Every exit path, the error handler included,
' leaves through sExit, which closes the printer handle.
Partial Public Class frmTM88
    Inherits Form


    ''' <summary>
    ''' pvOrderTime picks one ordering round; an empty value means a reprint and, like
    ''' msPrintOrderListAll = "Y", prints every round. pvCopy = "Y" marks a copy and keeps the slip
    ''' number unchanged. An empty pvOrderDate targets rows whose OPDate is null; otherwise rows are
    ''' matched on OrderDate.
    ''' </summary>
    Function PrintOrder58mm(ByVal pvOrderPID As String, ByVal pvOrderTime As String, ByVal pvPrinter As String _
                    , Optional ByVal pvCopy As String = "" _
                    , Optional ByVal pvOrderDate As String = "" _
                    , Optional ByVal poFC As FitsConnection = Nothing _
                    ) As Boolean

        ' Any runtime error, including CInt on a null header column, jumps to EH, which logs it
        ' and leaves through sExit with the result still False.
        On Error GoTo EH


        Dim lvhPrinter As IntPtr, lvErrMsg As String = "", lvPrtLine As String, lvSQL As String, lvRs As FitsRS, lvStr As String = ""
        ' The result stays False on every early exit; only the step after the cut command sets it
        ' True.
        PrintOrder58mm = False

        ' When EP_Open fails, the message is written to the log and the function returns False;
        ' sExit still runs EP_Close with errors ignored.
        If Not EP_Open(pvPrinter, lvhPrinter) Then
            lvErrMsg = _T("無法連接出單機") & ":" & pvPrinter
            WriteLog(lvErrMsg)
            GoTo sExit
        End If

        Dim lvAmt, lvAmt_S, lvRemark
        Dim vOPDate As Object = ""

        ' vOPDate sets the date filter for every order query below: empty selects rows whose
        ' OPDate is null, otherwise rows with that OrderDate.
        If pvOrderDate <> "" Then vOPDate = pvOrderDate

        Dim oOrderH As New ORDERH
        '讀取單頭資料

        Dim lvOrderPID = pvOrderPID

        vSQL = " SELECT *"
        vSQL += " From ORDERH"
        vSQL += " Where OrderPID = " & QuotStr(lvOrderPID)
        If vOPDate = "" Then
            vSQL += "   AND OPDate Is Null"
        Else
            vSQL = vSQL & "   AND OrderDate = " & QuotDate(vOPDate)
        End If
        lvRs = goFC.Execute(vSQL)
        ' A missing header shows a message box rather than only logging it, and the function
        ' returns False with the printer closed.
        If lvRs.EOF Then
            lvErrMsg = _T("無法讀取點單資料")
            frmMsg.ShowMsg(lvErrMsg, "")
            GoTo sExit
        End If
        With lvRs
            oOrderH.AreaNo = CInt(!AreaNo)
            oOrderH.CheckNo = !CheckNo
            oOrderH.CustTotal = CInt(!CustTotal)
            oOrderH.OPDate = !OPDate
            oOrderH.OrderDate = !OrderDate
            oOrderH.OrderPID = !OrderPID
            oOrderH.TblName = !TblName
            oOrderH.TblNo = CInt(!TblNo)
            oOrderH.TblSeq = CInt(!TblSeq)
            oOrderH.UserID = !UserID
            ' Concatenating "" turns a null Remark into an empty string, so the prefix test and
            ' the later remark line never see null.
            lvRemark = !Remark & ""
        End With

        '抓桌數
        If Mid(lvRemark, 1, 3) = _T("桌數") & ":" Then
            ' When the remark begins with the table-count prefix, each order for the same date
            ' whose Remark is the main-table marker plus this order's table name is looked up in
            ' area and table order, and its name is appended. With linked tables B2 and B5, the
            ' remark gains " /B2 /B5".
            vSQL = "SELECT TblName, OrderPID, OrderAmt "
            vSQL += " From OrderH "
            If vOPDate = "" Then
                vSQL += " WHERE OPDate is NULL "
            Else
                vSQL = vSQL & " WHERE OrderDate = " & QuotDate(vOPDate)
            End If
            vSQL += "   AND Remark = " & QuotStr(_T("主:") & oOrderH.TblName)
            vSQL += " order by areano , tblno "

            lvRs = goFC.Execute(vSQL)
            While Not lvRs.EOF
                lvRemark = lvRemark & " /" & lvRs("TblName")
                lvRs.MoveNext()
            End While
        End If

        '從暫存檔依項次排序
        If mvChkOrderSort = "Y" Then
            ' This resets the grid to its header row only; the split-quantity printing inside the
            ' item loop runs only when fgTmp holds more than that one row.
            fgTmp.Rows = 1
            ' 讀取 OrderI
            vSQL = "Select i.OrderTime, i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType "
            ' Summing Qty and Amt over the grouped columns merges identical lines into a single
            ' row. The left join to MenuItem supplies ItemNo for the sort order, and items with no
            ' menu match get a null ItemNo.
            vSQL += " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
            vSQL += " From ORDERI i Left Join MenuItem mi "
            vSQL += "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
            vSQL += " WHERE i.OrderPID = " & QuotStr(pvOrderPID)
            If vOPDate = "" Then
                vSQL &= "   AND i.OPDate Is Null"
            Else
                vSQL = vSQL & "   AND i.OrderDate = " & goFC.QuotDate(vOPDate)
            End If
            '[新增]
            vSQL &= "   AND not ( i.itemname like '%..' ) "
            ' Both queries drop items whose name ends in "..". An empty pvOrderTime or the
            ' print-all flag leaves the time filter off, so every round of the order is read.
            If msPrintOrderListAll = "Y" Or pvOrderTime = "" Then
            Else
                vSQL &= "   AND i.OrderTime = " & QuotStr(pvOrderTime)
            End If

            vSQL &= " Group by i.OrderTime, i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
            vSQL &= " Order By i.OrderTime, i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
        Else
            vSQL = " SELECT *"
            vSQL += " From ORDERI"
            vSQL += " Where OrderPID = " & QuotStr(pvOrderPID)
            If vOPDate = "" Then
                vSQL += "   AND OPDate Is Null"
            Else
                vSQL = vSQL & "   AND OrderDate = " & goFC.QuotDate(vOPDate)
            End If
            '[新增]
            vSQL += "   AND not ( itemname like '%..' )  "
            If msPrintOrderListAll = "Y" Or pvOrderTime = "" Then
                ' In print-all mode rows are ordered by FileDate and then ListNo; for a single
                ' round, ListNo alone sets the order.
                vSQL += "   ORDER BY FileDate, ListNo "
            Else
                vSQL += "   AND OrderTime = " & QuotStr(pvOrderTime)
                vSQL += "   ORDER BY ListNO"
            End If
        End If

        lvRs = goFC.Execute(vSQL)
        ' With no item rows, the function returns False before any byte reaches the printer.
        If lvRs.EOF Then
            GoTo sExit
        End If

        ' ESC @ resets the printer to its default modes; the half-second Pause and DoEvents follow
        ' it before the next command is sent.
        lvPrtLine = Chr(27) & "@"
        EP_Put(pvPrinter, lvhPrinter, lvPrtLine)
        Pause(0.5)
        DoEvents()

        lvPrtLine = Chr(27) & "a" & Chr(0)

        EP_Put(pvPrinter, lvhPrinter, lvPrtLine)

        ' The operator ID comes from the first item row only, read before the loop advances the
        ' record set; in grouped mode it is one of the grouped columns.
        Dim lvUserID = lvRs("OrderUserID") & ""
        ' A copy skips the numbering block, so mvPrintSNo keeps whatever value the field already
        ' held.
        If pvCopy <> "" Then
            '若代入Y,則為補印
            If pvCopy = "Y" Then GoTo MAIN
        End If

        ''ON0001 補印不跳單號
        '若代入pvOrderTime = ""
        '  則為補印
        '如果是原來tm88的補印，會帶一組點單時間給列印，此時pvOrderTime = 點單時間 不會是空字串，代表是自己人的點單要列印
        If pvOrderTime = "" Then
            ' No round time, or a closed business date, means a reprint: a label takes the place
            ' of a number, so no new sequence value is consumed.
            mvPrintSNo = _T("補印明細")
        Else
            If vOPDate <> "" Then
                mvPrintSNo = _T("補印明細")
            Else
                ' Only a live order with a round time draws a new number. On failure the error is
                ' logged and the number falls back to "0", so printing continues.
                If Not GetNextXXNo("O", gvNoByDate, mvPrintSNo, lvStr) Then
                    lvErrMsg = _T("點單編號錯誤") & ":" & gvNoByDate
                    WriteAPLog(App.EXEName, "GetNextXXNo", lvErrMsg)
                    mvPrintSNo = "0"
                End If
                ' The number is formatted with the 0000 pattern; with gvHideTimeMark = "Y", only
                ' characters 3 and 4 are kept after "ON". A sequence of 1234 therefore prints as
                ' 1234 normally and as ON34 when hidden.
                Select Case gvHideTimeMark
                    Case "Y"
                        mvPrintSNo = "ON" & Mid(Format(mvPrintSNo, "0000"), 3, 2)
                    Case Else
                        mvPrintSNo = Format(mvPrintSNo, "0000")
                End Select
            End If
        End If
MAIN:
        Dim lvLineCnt = 0
        ' ESC ! "0" sends byte 48, which sets double height and double width, and FS ! 12 does the
        ' same for Chinese characters, so the title line prints large.
        lvPrtLine = Chr(27) & "!0"
        EP_Put(pvPrinter, lvhPrinter, lvPrtLine)
        lvPrtLine = Chr(28) & "!" & Chr(12)
        EP_Put(pvPrinter, lvhPrinter, lvPrtLine)

        lvPrtLine = Chr(27) & "a" & Chr(0)
        EP_Put(pvPrinter, lvhPrinter, lvPrtLine)


        Dim lvTblName = ""
        ' Areas numbered 90 and above, or table 0, count as take-out, as do table names starting
        ' with one of the listed labels; the same area and table rule decides take-out amounts
        ' inside the item loop.
        If Val(oOrderH.AreaNo) >= 90 Or oOrderH.TblNo = 0 Then
            lvTblName = _T("外帶")
        Else
            Select Case Mid(oOrderH.TblName, 1, 2)
                Case _T("外帶"), _T("外賣"), _T("外送")
                    lvTblName = _T("外帶")
                Case Else
            End Select
        End If
        ' With mvPrintTakeOutNo = "Y", tables whose name starts with one of the two listed labels
        ' get an indented call number taken from TblSeq.
        If mvPrintTakeOutNo = "Y" Then
            Select Case Mid(oOrderH.TblName, 1, 2)
                Case _T("外帶"), _T("外賣")
                    lvPrtLine = "      " & _T("號碼") & ": " & CStr(oOrderH.TblSeq) & "" '【帶出外帶序號】
                    EP_Put(pvPrinter, lvhPrinter, lvPrtLine & vbCrLf)
                Case Else
            End Select
        End If
        ' With msPrintNoSeqNo set, the title shows the table name only. Otherwise it shows name
        ' and sequence, so table A1 with sequence 2 gives A1-2. When gvHideTimeMark is "Y",
        ' mvPrintSNo replaces the sequence.
        If msPrintNoSeqNo = "Y" Then
            lvPrtLine = _T("點單") & "> " & oOrderH.TblName
        Else
            lvPrtLine = _T("點單") & ">" & oOrderH.TblName & "-" & CStr(oOrderH.TblSeq) & ""
            If gvHideTimeMark = "Y" Then
                lvPrtLine = _T("點單") & "> " & oOrderH.TblName & " " & mvPrintSNo
            End If
        End If
        ' An empty round time prefixes the title with a bracketed reprint mark, whichever
        ' numbering branch ran.
        If pvOrderTime = "" Then
            lvPrtLine = "[" & _T("補印") & "]" & lvPrtLine
        End If

        EP_Put(pvPrinter, lvhPrinter, lvPrtLine & vbCrLf) '[列印客單序號 (補印時不跳號)]

        ' ESC ! 0 and FS ! 0 return both character sets to normal size before the body.
        lvPrtLine = Chr(27) & "!" & Chr(0)
        EP_Put(pvPrinter, lvhPrinter, lvPrtLine)
        lvPrtLine = Chr(28) & "!" & Chr(0)
        EP_Put(pvPrinter, lvhPrinter, lvPrtLine)

        EP_Put(pvPrinter, lvhPrinter, vbCrLf)

        lvPrtLine = Chr(27) & "a" & Chr(0) '靠左對齊
        EP_Put(pvPrinter, lvhPrinter, lvPrtLine)

        '20140203 新增KP印單顯示桌名 [備註]
        If lvRemark <> "" Then
            ' The remark, including any appended linked table names, prints indented under the
            ' title.
            lvPrtLine = "    " & lvRemark
            EP_Put(pvPrinter, lvhPrinter, lvPrtLine & vbCrLf) '【單身】
        End If

        ' If the first row has no operator, the slip shows the POS ID and the business date with
        ' the current clock time. Otherwise it shows the operator fitted to 8 and the guest count
        ' fitted to 2, plus, unless mvPrintOrderNoTime is "Y", the first five characters of
        ' pvOrderTime, so 12:34:56 prints as 12:34.
        If lvUserID = "" Then
            lvPrtLine = _T("機台") & ": " & gPOSID
            EP_Put(pvPrinter, lvhPrinter, lvPrtLine & vbCrLf) '【單身】

            lvPrtLine = _T("印單") & ": " & gOPDate & "  " & Format(Now, "HH:mm")
            EP_Put(pvPrinter, lvhPrinter, lvPrtLine & vbCrLf) '【單身】
        Else
            lvPrtLine = _T("人員") & ": " & FixLenLeft(lvUserID, 8)
            lvPrtLine &= "  " & _T("客數") & ": " & FixLenLeft(CStr(oOrderH.CustTotal), 2)
            If mvPrintOrderNoTime = "Y" Then
            Else
                lvPrtLine &= vbCrLf & _T("時間") & ": " & Mid(pvOrderTime, 1, 5)
            End If
            EP_Put(pvPrinter, lvhPrinter, lvPrtLine & vbCrLf) '【單身】
        End If

        ' The 30-dash rule matches the width that item lines are laid out to.
        lvPrtLine = "------------------------------"
        EP_Put(pvPrinter, lvhPrinter, lvPrtLine & vbCrLf) '【單身】

        ' The EscP_DH value is read from the registry through GetSetting. When it is "Y", the item
        ' body prints double height (ESC ! 16, FS ! 8) with ESC 3 line spacing, and this stays on
        ' until the reset after the loop.
        lvStr = GetSetting("AP7", "KP", "EscP_DH", "")
        If lvStr = "Y" Then
            lvPrtLine = Chr(27) & "!" & Chr(16)
            EP_Put(pvPrinter, lvhPrinter, lvPrtLine) 'EscP_DH
            lvPrtLine = Chr(28) & "!" & Chr(8)
            EP_Put(pvPrinter, lvhPrinter, lvPrtLine) 'EscP_DH
            lvPrtLine = Chr(27) & "3F"
            EP_Put(pvPrinter, lvhPrinter, lvPrtLine) 'EscP_DH
        End If

        Dim lvSum = 0, lvCount = 0, lvSumQty = 0, lvOrderTime = ""
        Dim lvItemName, lvItemType, lvItemLine, lvQty, lvQty_S, lvPriceCap, lvR, lvServType, lvTakeOutMark, lvItemText
        Dim lvRow, lvSubAmt, lvRemark_S


        Dim lvOIPrint = msPrintOrderListAll
        Dim lvSumCancel = 0, lvSortNo = 0
        '抓列印明細

        While Not lvRs.EOF
            ' Grouped rows carry no ListNo column, so the sort number counts rows instead.
            If mvChkOrderSort = "Y" Then
                lvSortNo += 1
            Else
                lvSortNo = Val(lvRs("ListNo") & "")
            End If
            lvItemName = lvRs("ItemName") & ""
            lvItemType = lvRs("ItemType") & ""
            lvQty = Val(lvRs("Qty") & "")
            lvAmt = Val(lvRs("Amt") & "")
            lvPriceCap = lvRs("PriceCap") & ""
            lvR = lvRs("Remark") & ""
            lvOrderTime = lvRs("OrderTime") & ""
            lvServType = lvRs("ServType") & ""
            lvTakeOutMark = Mid(lvRs("Remark") & "", 1, 2)

            ' For names ending in ")", the two listed price caps are cleared, so no "-cap" suffix
            ' follows those names.
            If lvItemName.EndsWith(")") Then
                Select Case lvPriceCap
                    Case _T("例"), _T("小")
                        lvPriceCap = ""
                End Select
            End If

            ' A row remark starting with the take-out label makes this item count as take-out,
            ' even at a dine-in table.
            If lvTakeOutMark = _T("外帶") Then
                lvServType = _T("外帶")
            End If

            ' In print-all mode, one ~~~ separator goes before the first row of the current round,
            ' so earlier rounds sit above it. Clearing lvOIPrint makes sure it prints at most
            ' once. It is skipped when no counted item came before.
            If lvOIPrint = "Y" Then
                If lvOrderTime = pvOrderTime Then
                    If lvCount = 0 Then
                        lvOIPrint = ""
                    Else
                        lvPrtLine = " ~~~~~~~~~~~~~~~~~~~~~~~~~~~~ "
                        EP_Put(pvPrinter, lvhPrinter, lvPrtLine & vbCrLf)
                        lvOIPrint = ""
                    End If
                End If
            End If

            ' Names ending in "-." are skipped entirely: they are not printed, counted or summed.
            ' A name of exactly six dashes prints as a full 30-dash divider instead of an item.
            If Strings.Right(lvItemName, 2) = "-." Then
            Else
                If lvItemName = "------" Then '虛體單位
                    lvPrtLine = "------------------------------"
                    EP_Put(pvPrinter, lvhPrinter, lvPrtLine & vbCrLf)  '【ON0079 單身起始橫線】
                Else
                    ' Main and side items (S1/SN, S2/SX) and any unlisted type add to the item
                    ' count and the quantity total. A1/AN and T1/TN are wrapped in parentheses and
                    ' left out of both. A side item named Fries becomes " -Fries".
                    Select Case lvItemType
                        Case "S1", "SN"  '主餐
                            lvCount += 1
                            lvSumQty += lvQty

                        Case "S2", "SX"  '側餐
                            lvCount += 1
                            lvItemName = " -" & lvItemName
                            lvSumQty += lvQty

                        Case "A1", "AN"
                            lvItemName = " (" & lvItemName & ")"

                        Case "T1", "TN"
                            lvItemName = " (" & lvItemName & ")"

                        Case Else
                            lvSumQty += lvQty
                            lvCount += 1
                    End Select

                    '紀錄數量及合計小計
                    Select Case lvItemType
                        ' These types also add their amount to lvSumCancel. When mvTakeOutNS is
                        ' "Y", so do all items of a take-out order and take-out lines at other
                        ' tables.
                        Case "NS", "NI", "SN", "SX", "AN", "TN", "IA" '不印單價金額
                            lvSumCancel = lvSumCancel + lvAmt
                        Case Else
                            If mvTakeOutNS = "Y" Then
                                If Val(oOrderH.AreaNo) >= 90 Or oOrderH.TblNo = 0 Then
                                    lvSumCancel = lvSumCancel + lvAmt
                                Else
                                    If lvServType = _T("外帶") Then
                                        lvSumCancel = lvSumCancel + lvAmt
                                    End If
                                End If
                            End If
                    End Select

                    '組品名
                    lvItemLine = " "
                    ' Each item line starts with one space, then the name and, if present, "-" and
                    ' the price cap.
                    If lvPriceCap = "" Then
                        lvItemLine = lvItemLine & lvItemName
                    Else
                        lvItemLine = lvItemLine & lvItemName & "-" & lvPriceCap
                    End If

                    If mvChkOrderSort = "Y" Then
                        ' Each grid row found for this item name prints with its own quantity,
                        ' amount and remark. That quantity and amount are taken off the item's
                        ' totals, and the row's first cell is blanked before the next search.
                        If fgTmp.Rows <> 1 Then
                            lvRow = fgTmp.FindRow(lvItemName, 1, 0)
                            While lvRow >= 1
                                lvItemText = fgTmp.Item(lvRow, 0)
                                lvQty_S = fgTmp.Item(lvRow, 1)
                                lvSubAmt = fgTmp.Item(lvRow, 2)
                                lvRemark_S = fgTmp.Item(lvRow, 3)
                                lvAmt_S = fgTmp.Item(lvRow, 4)
                                lvQty = lvQty - lvQty_S
                                lvAmt = lvAmt - lvSubAmt
                                lvItemText = lvItemLine & "  x " & lvQty_S

                                ' Split lines use 30 columns for the text plus an optional
                                ' 7-column amount.
                                If LenB(lvItemText) > 30 Then
                                    lvPrtLine = FixLenLeft(lvItemText, 30)
                                    If msPrintOrderNoAmt <> "Y" Then
                                        lvPrtLine = lvPrtLine & " " & FixLenRight(lvAmt_S, 7)
                                    End If
                                    EP_Put(pvPrinter, lvhPrinter, lvPrtLine & vbCrLf)
                                Else
                                    lvPrtLine = FixLenLeft(lvItemText, 30)
                                    If msPrintOrderNoAmt <> "Y" Then
                                        lvPrtLine = lvPrtLine & " " & FixLenRight(lvAmt_S, 7)
                                    End If
                                    EP_Put(pvPrinter, lvhPrinter, lvPrtLine & vbCrLf)
                                End If
                                lvPrtLine = "  -> " & lvRemark_S
                                EP_Put(pvPrinter, lvhPrinter, lvPrtLine & vbCrLf)
                                fgTmp.Item(lvRow, 0) = ""
                                lvRow = fgTmp.FindRow(lvItemName, 1, 0)
                            End While
                        End If
                    End If

                    ' The item text is fitted to 24 columns. Unless msPrintOrderNoAmt is "Y", a
                    ' space and a 5-column amount follow, filling the 30-column width: " Tea-L x
                    ' 2" fills the first 24 columns, then the amount 60 follows.
                    lvItemLine = lvItemLine & " x " & lvQty
                    If LenB(lvItemLine) > 24 Then
                        lvPrtLine = FixLenLeft(lvItemLine, 24)
                        If msPrintOrderNoAmt <> "Y" Then
                            lvPrtLine = lvPrtLine & " " & FixLenRight(CStr(lvAmt), 5)
                        End If
                        EP_Put(pvPrinter, lvhPrinter, lvPrtLine & vbCrLf)
                    Else
                        lvPrtLine = FixLenLeft(lvItemLine, 24)
                        If msPrintOrderNoAmt <> "Y" Then
                            lvPrtLine = lvPrtLine & " " & FixLenRight(lvAmt, 5)
                        End If
                        EP_Put(pvPrinter, lvhPrinter, lvPrtLine & vbCrLf)
                    End If

                    If lvR <> "" Then
                        lvPrtLine = "  -> " & lvR
                        EP_Put(pvPrinter, lvhPrinter, lvPrtLine & vbCrLf)
                    End If
                    ' lvSum totals the amounts of every printed item line, uncounted add-ons
                    ' included.
                    lvSum = lvSum + lvAmt
                End If  '虛體單位
            End If
            lvRs.MoveNext()
        End While

        ' This clears the EscP_DH double height before the closing rule.
        lvPrtLine = Chr(27) & "!" & Chr(0)
        EP_Put(pvPrinter, lvhPrinter, lvPrtLine)
        lvPrtLine = Chr(28) & "!" & Chr(0)
        EP_Put(pvPrinter, lvhPrinter, lvPrtLine)

        '[ON0079 單身結束橫線]
        lvPrtLine = "------------------------------"
        EP_Put(pvPrinter, lvhPrinter, lvPrtLine & vbCrLf) '【單身】

        lvPrtLine = "  [" & _T("共計") & lvCount & _T("項") & "] "
        lvPrtLine = FixLenLeft(lvPrtLine, 22)

        lvSum = TrimAmtFS(lvSum)

        '--20140123 KP列印印表備註
        ' 文字型備註及自定備註
        vSQL = "Select * From xxCode Where CodeType = 'OrderRemark' Order By Code"
        ' Each OrderRemark row of xxCode prints as an indented line, ordered by Code.
        lvRs = goFC.Execute(vSQL)
        If Not lvRs.EOF Then
            While Not lvRs.EOF
                lvPrtLine = "    " & lvRs("Dscp") & ""
                EP_Put(pvPrinter, lvhPrinter, lvPrtLine & vbCrLf) '【單身】
                lvRs.MoveNext()
            End While
        End If

        '決定kp印表時間的顯示與否
        If mvChkLPTRemarkDW = "Y" Then
            ' With mvChkLPTRemarkDW = "Y", the slip remark prints double width (ESC ! 32, FS ! 4),
            ' followed by the business date. Otherwise a blank line comes first, then the order
            ' date and the remark in normal size.
            lvPrtLine = Chr(27) & "!" & Chr(32)
            EP_Put(pvPrinter, lvhPrinter, lvPrtLine) '【Size】
            lvPrtLine = Chr(28) & "!" & Chr(4)
            EP_Put(pvPrinter, lvhPrinter, lvPrtLine) '【Size】
            EP_Put(pvPrinter, lvhPrinter, vbCrLf)
            lvPrtLine = "" & mvSlipRemark
            EP_Put(pvPrinter, lvhPrinter, lvPrtLine & vbCrLf) '【單身】

            lvPrtLine = "[" & gOPDate & "]"  '印單時間
            EP_Put(pvPrinter, lvhPrinter, lvPrtLine & vbCrLf)
        Else
            EP_Put(pvPrinter, lvhPrinter, vbCrLf)
            lvPrtLine = "[" & oOrderH.OrderDate & "]"
            lvPrtLine = lvPrtLine & vbCrLf & mvSlipRemark
            EP_Put(pvPrinter, lvhPrinter, lvPrtLine & vbCrLf) '【單身】
        End If

        ' Sizes go back to normal, so the printer is left in plain mode for the next job.
        lvPrtLine = Chr(27) & "!" & Chr(0)
        EP_Put(pvPrinter, lvhPrinter, lvPrtLine) '【Size】
        lvPrtLine = Chr(28) & "!" & Chr(0)
        EP_Put(pvPrinter, lvhPrinter, lvPrtLine) '【Size】

        ' GS V 1 performs a partial paper cut; only after it is sent is the slip marked as
        ' printed.
        lvPrtLine = Chr(29) & "V" & Chr(1)
        EP_Put(pvPrinter, lvhPrinter, lvPrtLine)
        DoEvents()

        PrintOrder58mm = True


sExit:
        ' On Error Resume Next keeps a failing EP_Close from re-entering EH, so the function
        ' always returns after closing.
        On Error Resume Next
        EP_Close(pvPrinter, lvhPrinter)
        Exit Function
EH:
        ' ErrorProc receives the function name; the result stays False, and control goes to sExit
        ' to close the printer.
        ErrorProc("PrintOrder58mm")
        GoTo sExit
        Resume Next

    End Function

End Class
