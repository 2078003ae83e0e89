' Prints a kitchen order slip for one order straight to an ESC/POS receipt printer and returns
' True only once the paper cut has been sent. PrintOrderESC opens the printer, reads the order
' header from ORDERH, adds the table names of any merged orders, then reads the item rows from
' ORDERI. It writes a centred header, staff, guest count and time, one line per item with its
' note, optional subtotal, service charge and grand total, the shared remark lines from xxCode,
' and a dated footer. Several form-level flags change which rows are read and which lines are
' printed. Every exit path, including errors, goes through Err_Exit so the printer handle is
' closed.
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    Public Function PrintOrderESC(ByVal pvOrderPID As String, ByVal pvOrderTime As String, ByVal pvPrinter As String, Optional ByVal pvCopy As String = "", Optional ByVal pvOrderDate As String = "", Optional ByVal poFC As FitsConnection = Nothing) As Boolean
        On Error GoTo ErrorHandler


        Dim vPHdl As IntPtr
        Dim rs As FitsRS
        Dim vMsg As String = ""
        Dim vCmd As String
        Dim vMemo As String = ""

        PrintOrderESC = False

        ' Failing to open the printer logs the reason and leaves the result False; no query is
        ' run.
        If bmBase.EP_Open(pvPrinter, vPHdl, 9600, 0) = False Then
            vMsg = bmBase._T("PrintOrderESC無法連接出單機", "") & ":" & pvPrinter
            bmBase.WriteLog(vMsg)
            GoTo Err_Exit
        End If
        ' An empty order date means the order still belongs to the open business day, so each
        ' query matches OPDate Is Null; a given date selects a closed order by OrderDate and also
        ' makes the slip a reprint further down.
        Dim vOrderDate As Object = ""
        If pvOrderDate <> "" Then vOrderDate = pvOrderDate
        '讀取訂單檔
        Dim vOrderH As New ORDERH
        Dim vRemark As Object
        With vOrderH
            Dim vOrderPID = pvOrderPID
            vSQL = " SELECT *"
            vSQL = vSQL & " From ORDERH"
            vSQL = vSQL & " Where OrderPID = " & bmBase.QuotStr(vOrderPID, False)
            If vOrderDate = "" Then
                vSQL = vSQL & "   AND OPDate Is Null"
            Else
                vSQL = vSQL & "   AND OrderDate = " & goFC.QuotDate(vOrderDate)
            End If
            rs = goFC.Execute(vSQL, 0)
            If rs.EOF Then
                vMsg = bmBase._T("無法讀取點單資料", "")
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo Err_Exit
            End If

            .AreaNo = rs("AreaNo")
            .CheckNo = rs("CheckNo")
            .CustTotal = rs("CustTotal")
            .OPDate = rs("OPDate")
            .OrderDate = rs("OrderDate")
            .OrderPID = rs("OrderPID")
            .TblName = rs("TblName")
            .TblNo = rs("TblNo")
            .TblSeq = rs("TblSeq")
            .UserID = rs("UserID")
            vRemark = "" & rs("Remark")

            ' A remark that starts with the table-count prefix marks a main table of a merged
            ' group; every order whose Remark is the main-table prefix followed by this table's
            ' name is one of its joined tables.
            If Mid(vRemark, 1, 3) = bmBase._T("桌數", "") & ":" Then
                '併桌
                vSQL = "SELECT TblName, OrderPID, OrderAmt "
                vSQL = vSQL & " From OrderH "
                If vOrderDate = "" Then
                    vSQL = vSQL & " WHERE OPDate is NULL "
                Else
                    vSQL = vSQL & " WHERE OrderDate = " & QuotDate(vOrderDate)
                End If
                vSQL = vSQL & "   AND Remark = " & bmBase.QuotStr(bmBase._T("主:", "") & .TblName, False)
                vSQL = vSQL & " order by areano , tblno "
                rs = goFC.Execute(vSQL, 0)
                While Not rs.EOF
                    ' Each joined table name is appended in area and table order, so a remark such
                    ' as "X:3" with joined tables A2 and A3 becomes "X:3 /A2 /A3".
                    vRemark = vRemark & " /" & rs("TblName")
                    rs.MoveNext()
                End While
            End If
        End With

        ' The sorted mode groups identical items and sums Qty and Amt, ordering by order time,
        ' type, store and menu item number; the other mode reads raw rows in entry order. Names
        ' ending in two dots are left out in both modes.
        If mvChkOrderSort = "Y" Then
            fgTmp.Rows = 1
            vSQL = "Select i.OrderTime, i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType "
            vSQL = vSQL & " , i.OrderUserID , i.UserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
            vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
            vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
            vSQL = vSQL & " WHERE i.OrderPID = " & bmBase.QuotStr(pvOrderPID, False)
            If vOrderDate = "" Then
                vSQL = vSQL & "   AND i.OPDate Is Null"
            Else
                vSQL = vSQL & "   AND i.OrderDate = " & goFC.QuotDate(vOrderDate)
            End If
            vSQL = vSQL & "   AND not ( i.itemname like '%..' ) "
            ' Every order round is read when the print-all flag is set or no order time is given;
            ' otherwise only the round with this OrderTime.
            If msPrintOrderListAll = "Y" Or pvOrderTime = "" Then
                '全部項目
            Else
                vSQL = vSQL & "   AND i.OrderTime = " & bmBase.QuotStr(pvOrderTime, False)
            End If
            vSQL = vSQL & " Group by i.OrderTime, i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark, i.UserID"
            vSQL = vSQL & " Order By i.OrderTime, i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
        Else
            vSQL = " SELECT *"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " Where OrderPID = " & bmBase.QuotStr(pvOrderPID, False)
            If vOrderDate = "" Then
                vSQL = vSQL & "   AND OPDate Is Null"
            Else
                vSQL = vSQL & "   AND OrderDate = " & goFC.QuotDate(vOrderDate)
            End If
            vSQL = vSQL & "   AND not ( itemname like '%..' )  "
            ' All rounds are ordered by FileDate, then ListNo, so earlier rounds come first; one
            ' round needs only ListNO.
            If msPrintOrderListAll = "Y" Or pvOrderTime = "" Then
                '全部項目
                vSQL = vSQL & "   ORDER BY FileDate, ListNo "
            Else
                vSQL = vSQL & "   AND OrderTime = " & bmBase.QuotStr(pvOrderTime, False)
                vSQL = vSQL & "   ORDER BY ListNO"
            End If
        End If
        rs = goFC.Execute(vSQL, 0)

        ' An order with no matching item rows prints nothing and returns False.
        If rs.EOF Then GoTo Err_Exit

        ' ESC @ resets the printer; the half-second pause and DoEvents give it time to finish the
        ' reset before the next commands arrive.
        vCmd = Chr(27) & "@"
        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)
        bmBase.Pause(0.5)
        bmBase.DoEvents()

        ' ESC a 0 sets left alignment.
        vCmd = Chr(27) & Chr(97) & Chr(0)
        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)

        Dim vUserID As String
        ' The staff ID comes from the first item row, read before the loop moves the recordset.
        vUserID = "" & rs("UserID")

        ' A copy request jumps past the number logic, so mvPrintSNo keeps whatever value it
        ' already holds.
        If pvCopy <> "" Then
            If pvCopy = "Y" Then
                GoTo PrintNo
            End If
        End If
        ' With no order time, or with a closed order's date, the slip is a reprint and gets the
        ' reprint caption instead of a new number.
        If pvOrderTime = "" Then
            mvPrintSNo = bmBase._T("補印明細", "")
        Else
            If vOrderDate <> "" Then
                mvPrintSNo = bmBase._T("補印明細", "")
            Else
                ' A failed number lookup is logged and falls back to "0", which prints as "0000".
                If bmADODB.GetNextXXNo("O", gvNoByDate, mvPrintSNo, vMemo, Nothing) = False Then
                    vMsg = bmBase._T("點單編號錯誤", "") & ":" & gvNoByDate
                    WriteAPLog(App.EXEName, "GetNextXXNo", vMsg, Nothing)
                    mvPrintSNo = "0"
                End If
                Select Case gvHideTimeMark
                    Case "Y"
                        ' With the time mark hidden, only the last two digits are kept: 37 formats
                        ' as "0037", Mid(3, 2) gives "37", and the result is "ON37".
                        mvPrintSNo = "ON" & Mid(Format(mvPrintSNo, "0000"), 3, 2)
                    Case Else
                        mvPrintSNo = Format(mvPrintSNo, "0000")
                End Select
            End If
        End If
PrintNo:
        Dim vAmt, vServiceAmt, vGrandTotal, vTotal, vQty, vSumQty, vDelItem As Object
        vServiceAmt = 0

        ' ESC ! with "0" (0x30) turns on double height and double width; FS ! 12 does the same for
        ' Chinese characters.
        vCmd = Chr(27) & "!0"  '字型
        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)
        vCmd = Chr(28) & "!" & Chr(12)  '字型
        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)

        ' ESC a 1 centres the header.
        vCmd = Chr(27) & Chr(97) & Chr(1)
        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)

        '桌號
        Dim vTakeOut As String
        vTakeOut = ""
        ' An order counts as take-out when its area number is 90 or above, its table number is 0,
        ' or the table name starts with one of the three take-out words.
        If Val(vOrderH.AreaNo) >= 90 Or vOrderH.TblNo = 0 Then
            vTakeOut = bmBase._T("外帶", "")
        Else
            Select Case Mid$(vOrderH.TblName, 1, 2)
                Case bmBase._T("外帶", ""), bmBase._T("外賣", ""), bmBase._T("外送", "")
                    vTakeOut = bmBase._T("外帶", "")
            End Select
        End If
        ' The queue number line is printed only for table names that start with the first two of
        ' those words, not the delivery word.
        If mvPrintTakeOutNo = "Y" Then
            Select Case Mid$(vOrderH.TblName, 1, 2)
                Case bmBase._T("外帶", ""), bmBase._T("外賣", "")
                    vCmd = "      " & bmBase._T("號碼", "") & ": " & vOrderH.TblSeq & ""
                    bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)
            End Select
        End If
        If msPrintNoSeqNo = "Y" Then
            vCmd = bmBase._T("點單", "") & "> " & vOrderH.TblName
        Else
            If vTakeOut = "" Then
                vCmd = bmBase._T("點單", "") & "> " & vOrderH.TblName & " - " & vOrderH.TblSeq
            Else
                vCmd = bmBase._T("點單", "") & "* " & vOrderH.TblName & " - " & vOrderH.TblSeq & ""
            End If

            ' With the time mark hidden, the header shows the slip number in place of the table
            ' sequence and drops the take-out marker.
            If gvHideTimeMark = "Y" Then
                vCmd = bmBase._T("點單", "") & "> " & vOrderH.TblName & " " & mvPrintSNo
            End If
        End If
        ' An empty order time always adds the reprint tag in front, whichever header form was
        ' chosen.
        If pvOrderTime = "" Then
            vCmd = "[" & bmBase._T("補印", "") & "]" & vCmd
        End If

        bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)

        ' Both print modes go back to normal size before the body, followed by a blank line.
        vCmd = Chr(27) & "!" & Chr(0)  '字型
        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)
        vCmd = Chr(28) & "!" & Chr(0)  '字型
        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)
        bmBase.EP_Put(pvPrinter, vPHdl, vbCrLf)

        '靠左
        vCmd = Chr(27) & Chr(97) & Chr(0)
        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)

        vCmd = ""
        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)

        ' ESC SP 1 adds one dot of right-side character spacing before EP_SetSpace is called.
        vCmd = Chr(27) & " " & Chr(1)
        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)
        Call EP_SetSpace(pvPrinter, vPHdl)
        If vRemark <> "" Then
            vCmd = "    " & vRemark
            bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)
        End If

        vCmd = ""
        ' Staff ID and guest count go through FixLenLeft with widths 8 and 2; the time keeps the
        ' first five characters, so "12:34:56" prints as "12:34".
        vCmd = vCmd & bmBase._T("人員", "") & ": " & bmBase.FixLenLeft(vUserID, 8) & "  " & bmBase._T("客數", "") & ": " & bmBase.FixLenLeft(vOrderH.CustTotal, 2)
        If mvPrintOrderNoTime = "Y" Then
        Else
            vCmd = vCmd & "   " & bmBase._T("時間", "") & ": " & Mid$(pvOrderTime, 1, 5)
        End If
        bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)

        vCmd = "---------------------------------------"
        bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)
        '明細
        vMemo = GetSetting("AP7", "KP", "EscP_DH", "")
        If vMemo = "Y" Then
            vCmd = Chr(27) & "!" & Chr(16)  '字型
            bmBase.EP_Put(pvPrinter, vPHdl, vCmd)
            vCmd = Chr(28) & "!" & Chr(8)  '字型
            bmBase.EP_Put(pvPrinter, vPHdl, vCmd)
            vCmd = Chr(27) & "3F"  '縮小行高
            bmBase.EP_Put(pvPrinter, vPHdl, vCmd)
        End If

        vTotal = 0
        vSumQty = 0
        vDelItem = 0

        ' vOnlyOrderTime starts as the print-all flag and is cleared the first time this order's
        ' round is reached, so the round separator is printed at most once.
        Dim vOrderTime As String
        vOrderTime = ""
        Dim vOnlyOrderTime As Object
        vOnlyOrderTime = msPrintOrderListAll
        Dim vServiceAmtTot As Object
        vServiceAmtTot = 0
        Dim vListNo As Object
        vListNo = 0

        ' In sorted mode the grouped rows have no ListNo, so the line number is counted up from 1.
        Do While Not rs.EOF
            If mvChkOrderSort = "Y" Then
                vListNo += 1
            Else
                vListNo = Val("" & rs("ListNo"))
            End If

            Dim vStr As String
            Dim vItemName, vItemType As String
            vItemName = "" & rs("ItemName")
            vItemType = "" & rs("ItemType")
            vQty = Val("" & rs("Qty"))
            vAmt = Val("" & rs("Amt"))
            Dim oPriceCap As String
            oPriceCap = "" & rs("PriceCap")   '調味&小計大小, Y=Y商品
            Dim vItemNote As String
            vItemNote = "" & rs("Remark")    '本品項註記
            vOrderTime = "" & rs("OrderTime")
            Dim vServType As String
            vServType = "" & rs("ServType")
            Dim vItemTakeOut As String
            vItemTakeOut = Mid("" & rs("Remark"), 1, 2)
            ' Item names ending in ")" drop a price cap that is one of the two size words.
            If Mid$(vItemName, Len(vItemName), 1) = ")" Then
                Select Case oPriceCap
                    Case bmBase._T("例", ""), bmBase._T("小", "")
                        oPriceCap = ""
                End Select
            End If
            ' A row whose own remark starts with the take-out word is treated as take-out when the
            ' service base is worked out.
            If vItemTakeOut = bmBase._T("外帶", "") Then vServType = bmBase._T("外帶", "")
            If vOnlyOrderTime = "Y" Then
                ' vSumQty is still 0 only when no earlier-round row has been printed, so the tilde
                ' separator appears only between older rounds and the current one.
                If vOrderTime = pvOrderTime Then
                    If vSumQty = 0 Then
                        vOnlyOrderTime = ""
                    Else
                        vCmd = " ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~ "
                        bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)
                        vOnlyOrderTime = ""
                    End If
                End If
            End If

            ' Names ending in "-." are skipped silently, and a name of six dashes prints only a
            ' divider line; neither adds to the totals.
            If vItemName.EndsWith("-.", StringComparison.Ordinal) Then
            Else
                If vItemName = "------" Then
                    vCmd = " ------------------------------"
                    bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)
                Else

                    ' Main items (S1, SN and any other type) add to the printed item count;
                    ' sub-items (S2, SX) also count and are indented with " -"; add-on and taste
                    ' rows (A1, AN, T1, TN) are wrapped in parentheses and not counted.
                    Select Case vItemType
                        Case "S1", "SN"
                            vSumQty += 1
                            vDelItem += vQty
                        Case "S2", "SX"
                            vSumQty += 1
                            vItemName = " -" & vItemName
                            vDelItem += vQty
                        Case "A1", "AN"
                            vItemName = " (" & vItemName & ")"
                        Case "T1", "TN"
                            vItemName = " (" & vItemName & ")"
                        Case Else
                            vDelItem += vQty
                            vSumQty += 1
                    End Select

                    ' Amounts of these types go into vServiceAmtTot, which is later subtracted
                    ' from the subtotal before the service charge is taken.
                    Select Case vItemType
                        Case "NS", "NI", "SN", "SX", "AN", "TN", "IA"
                            vServiceAmtTot += vAmt
                        Case Else
                            ' With mvTakeOutNS set, every row of a take-out order, and any
                            ' take-out row of a dine-in order, is also kept out of the service
                            ' base.
                            If mvTakeOutNS = "Y" Then
                                If Val(vOrderH.AreaNo) >= 90 Or vOrderH.TblNo = 0 Then
                                    vServiceAmtTot += vAmt
                                Else
                                    If vServType = bmBase._T("外帶", "") Then
                                        vServiceAmtTot += vAmt
                                    End If
                                End If
                            End If
                    End Select

                    vStr = " "
                    If oPriceCap = "" Then
                        vStr = vStr & vItemName
                    Else
                        vStr = vStr & vItemName & "-" & oPriceCap
                    End If

                    ' This block runs only when fgTmp has rows beyond the first. Each matching
                    ' grid row is printed as its own line with its quantity, price and note, and
                    ' its quantity and amount are subtracted from this row's.
                    If mvChkOrderSort = "Y" Then
                        If fgTmp.Rows <> 1 Then
                            '有資料則打印
                            Dim vRow, vLine, vOldQty, vOldAmt, vOldRemark, vOldPrice As Object
                            vRow = fgTmp.FindRow(vItemName, 1, 0)
                            Do While vRow >= 1
                                vLine = fgTmp(vRow, 0)
                                vOldQty = fgTmp(vRow, 1)
                                vOldAmt = fgTmp(vRow, 2)
                                vOldRemark = fgTmp(vRow, 3)
                                vOldPrice = fgTmp(vRow, 4)
                                vQty = vQty - vOldQty
                                vAmt = vAmt - vOldAmt

                                vLine = vStr & "  x " & vOldQty
                                If bmBase.LenB(vLine) > 30 Then
                                    vCmd = bmBase.FixLenLeft(vLine, 30)
                                    If msPrintOrderNoAmt <> "Y" Then
                                        vCmd = vCmd & " " & bmBase.FixLenRight(vOldPrice, 7)
                                    End If
                                    bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)
                                Else
                                    vCmd = bmBase.FixLenLeft(vLine, 30)
                                    If msPrintOrderNoAmt <> "Y" Then
                                        vCmd = vCmd & " " & bmBase.FixLenRight(vOldPrice, 7)
                                    End If
                                    bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)
                                End If
                                '備註
                                vCmd = "  -> " & vOldRemark
                                bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)

                                ' Blanking column 0 of the printed row comes before the next
                                ' FindRow, which decides whether the loop goes on.
                                fgTmp(vRow, 0) = ""
                                vRow = fgTmp.FindRow(vItemName, 1, 0)
                            Loop
                        End If
                    End If

                    ' The name and quantity go through FixLenLeft with width 30, and the amount
                    ' through FixLenRight with width 7; the amount is left off when
                    ' msPrintOrderNoAmt is Y. Both branches build the same line.
                    vStr = vStr & " x " & vQty
                    If bmBase.LenB(vStr) > 30 Then
                        vCmd = bmBase.FixLenLeft(vStr, 30)
                        If msPrintOrderNoAmt <> "Y" Then
                            vCmd = vCmd & " " & bmBase.FixLenRight(vAmt, 7)
                        End If
                        bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)
                    Else
                        vCmd = bmBase.FixLenLeft(vStr, 30)
                        If msPrintOrderNoAmt <> "Y" Then
                            vCmd = vCmd & " " & bmBase.FixLenRight(vAmt, 7)
                        End If
                        bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)
                    End If
                    '備註
                    If vItemNote <> "" Then
                        vCmd = "  -> " & vItemNote
                        bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)
                    End If
                    ' The subtotal adds the amounts of printed item lines only, after any grid
                    ' quantities have been subtracted.
                    vTotal = vTotal + vAmt
                End If
            End If
            rs.MoveNext()
        Loop

        ' Normal print size is restored after the item lines, which may have used double height.
        vCmd = Chr(27) & "!" & Chr(0)  '字型
        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)
        vCmd = Chr(28) & "!" & Chr(0)  '字型
        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)

            vCmd = "---------------------------------------"
            bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)

            vCmd = "  [" & bmBase._T("共計", "") & vSumQty & bmBase._T("項", "") & "] "
        vCmd = bmBase.FixLenLeft(vCmd, 22)
        vTotal = bmBK3.TrimAmtFS(vTotal)
        ' The money lines print only when msPrintOrderTotal is Y; msPrintOrderSVC then picks the
        ' form with the service charge over the plain subtotal line.
        If msPrintOrderTotal = "Y" Then
                If msPrintOrderSVC = "Y" Then
                vCmd = "    " & bmBase._T("小計", "") & ": " & Format(vTotal, gAmtFmt) & bmBase._T("元", "")
                bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)

                    If msPrintOrderListAll = "Y" Then
                        ' The service charge is 10% of the subtotal minus the excluded amounts,
                        ' rounded half up: 355 with nothing excluded gives 35.5 + 0.5, so 36; 350
                        ' with 50 excluded gives 30.
                        vServiceAmt = Int(((vTotal - vServiceAmtTot) * 10 / 100) + 0.5)
                        vCmd = "  " & mvPrintCheckServiceCap & ": " & Format(vServiceAmt, gAmtFmt) & bmBase._T("元", "")
                        bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)

                        vCmd = Chr(27) & "!0"  '字型
                        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)
                        vCmd = Chr(28) & "!" & Chr(12)  '字型
                        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)

                        vCmd = "    " & bmBase._T("合計", "") & ": " & Format(vTotal + vServiceAmt, gAmtFmt) & bmBase._T("元", "")
                        bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)

                        vCmd = Chr(27) & "!" & Chr(0)  '字型
                        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)
                        vCmd = Chr(28) & "!" & Chr(0)  '字型
                        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)
                    Else
                        Dim vOrderAmt, vDeductAmt As Integer
                        vOrderAmt = 0
                        vDeductAmt = 0
                        ' CalcOrderService fills in the service charge, the order amount and the
                        ' deduction, which are printed here and summed into the grand total.
                        Call CalcOrderService(vOrderDate, vOrderH.OrderPID, vOrderH.AreaNo, vOrderH.TblNo, vOrderH.TblName, vServiceAmt, vOrderAmt, vDeductAmt)

                        vCmd = "  " & bmBase._T("總消費", "") & ": " & Format(vOrderAmt, gAmtFmt) & bmBase._T("元", "")
                        bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)

                        vCmd = "  " & mvPrintCheckServiceCap & ": " & Format(vServiceAmt, gAmtFmt) & bmBase._T("元 ", "")
                        bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)
                        If vDeductAmt <> 0 Then
                            vCmd = "  " & bmBase._T("抵扣額", "") & ": " & Format(vDeductAmt, gAmtFmt) & bmBase._T("元 ", "")
                            bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)
                        End If
                        vCmd = Chr(27) & "!0"  '字型
                        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)
                        vCmd = Chr(28) & "!" & Chr(12)  '字型
                        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)

                        vGrandTotal = vOrderAmt + vServiceAmt + vDeductAmt
                        vCmd = "    " & bmBase._T("合計", "") & ": " & Format(vGrandTotal, gAmtFmt) & bmBase._T("元", "")
                        bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)

                        vCmd = Chr(27) & "!" & Chr(0)  '字型
                        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)
                        vCmd = Chr(28) & "!" & Chr(0)  '字型
                        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)
                    End If
                Else
                    vCmd = Chr(27) & "!0"  '字型
                    bmBase.EP_Put(pvPrinter, vPHdl, vCmd)
                    vCmd = Chr(28) & "!" & Chr(12)  '字型
                    bmBase.EP_Put(pvPrinter, vPHdl, vCmd)

                    ' Without a service charge the subtotal is cut to a whole number and
                    ' right-aligned in width 46 at double size.
                    vTotal = Int(vTotal)
                vCmd = bmBase.FixLenRight(bmBase._T("小計", "") & ":" & Format(vTotal, gAmtFmt) & bmBase._T("元", ""), 46)
                    bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)

                    vCmd = Chr(27) & "!" & Chr(0)  '字型
                    bmBase.EP_Put(pvPrinter, vPHdl, vCmd)
                    vCmd = Chr(28) & "!" & Chr(0)  '字型
                    bmBase.EP_Put(pvPrinter, vPHdl, vCmd)
                End If
            End If


        '備註
        vSQL = "Select * From xxCode Where CodeType = 'OrderRemark' Order By Code"
        rs = goFC.Execute(vSQL, 0)
        If rs.EOF = False Then
            Do While rs.EOF = False
                vCmd = "    " & rs("Dscp") & ""
                bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)
                rs.MoveNext()
            Loop
        End If

        ' With the double-width flag set (ESC ! 32, FS ! 4), the slip remark and the global
        ' business date gOPDate print on separate lines; otherwise the order's own date and the
        ' remark share one normal-size line.
        If mvChkLPTRemarkDW = "Y" Then
            vCmd = Chr(27) & "!" & Chr(32)  '字型
            bmBase.EP_Put(pvPrinter, vPHdl, vCmd)
            vCmd = Chr(28) & "!" & Chr(4)  '字型
            bmBase.EP_Put(pvPrinter, vPHdl, vCmd)

            bmBase.EP_Put(pvPrinter, vPHdl, vbCrLf)
            vCmd = "" & mvSlipRemark
            bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)

            vCmd = "[" & gOPDate & "]"
            bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)

        Else
            bmBase.EP_Put(pvPrinter, vPHdl, vbCrLf)

            vCmd = "[" & vOrderH.OrderDate & "]" & mvSlipRemark
            bmBase.EP_Put(pvPrinter, vPHdl, vCmd & vbCrLf)
        End If

        'cut paper
        vCmd = Chr(29) & "V" & Chr(1)  '半歽
        bmBase.EP_Put(pvPrinter, vPHdl, vCmd)
        bmBase.DoEvents()
        PrintOrderESC = True
Err_Exit:
        ' Resume Next here lets EP_Close run on every exit path, including one before the printer
        ' was opened, without raising a new error.
        On Error Resume Next

        bmBase.EP_Close(pvPrinter, vPHdl)

        Exit Function

ErrorHandler:
        ' ErrorProc receives the method name, then control returns through Err_Exit, so the result
        ' stays False and the handle is still closed.
        bmBase.ErrorProc("PrintOrderESC")
        GoTo Err_Exit
        Resume Next
    End Function


End Class
