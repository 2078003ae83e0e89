' Prints a kitchen or order slip for one order by sending ESC/POS commands and text over a port
' that is opened first and closed on every exit path. It reads the ORDERH header (open orders when
' no order date is given, otherwise by order date), then the ORDERI lines, either grouped and
' summed when mvChkOrderSort is "Y" or as raw rows. It then prints a large header with the table
' and slip number, a staff, guest and time line, one line per item with quantity and amount, and
' optional subtotal, service charge and grand total lines. It ends with footer remarks from
' xxCode, a date line, a feed and a cut. Many form-level flags (ms*, mv*, gv*) choose the layout,
' and the fgTmp grid is read while items print.
Option Strict Off
Option Explicit On

Imports System.Drawing.Printing
Imports C1.Win.C1FlexGrid
Imports System.IO.Ports

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only after the whole slip has been sent. An empty pvOrderTime prints the whole
    ''' order marked as a reprint, pvCopy "Y" skips allocating a new slip number, and a non-empty
    ''' pvOrderDate reads historical rows by OrderDate instead of open rows.
    ''' </summary>
    Function TM_LPTorder(ByVal pvOrderPID As Object, ByVal pvOrderTime As Object, ByVal pvLPTport As Object, Optional ByVal pvCopy As Object = "", Optional ByVal pvOrderDate As Object = "") As Object
        ' Any runtime error jumps to SubError, which reports it and leaves through SubExit, so the
        ' port is still closed and the result stays False.
        On Error GoTo SubError
        Dim rs As FitsRS
        Dim mvMsg As String
        Dim mvPortHandle As IntPtr
        Dim mvLine As Object
        Dim mvAreaPrnt As String
        Dim mvUserID As String
        Dim mvTmp As Object
        Dim mvTmp1 As Object
        Dim mvOrderItemName As Object
        Dim i As Object
        Dim mvItemType As Object
        Dim mvAmt As Object
        Dim mvAmt1 As Object
        Dim mvTblTotal As Object
        Dim mvOrderQty As Object
        Dim mvPriceCap As Object
        Dim mvRemark As Object
        Dim mvOrderTime As Object
        Dim mvServType As Object
        Dim mvQty As Object
        Dim mvPrt As String
        Dim mvTblTotalAmt As Object
        Dim mvService As Object
        Dim mvTakeOutMark As Object
        Dim mvItemType1 As Object
        Dim mvOrderRS As ORDERH
        Dim mvOrderPID As Object
        Dim mvNo As String
        Dim mvOrderDate As Object
        Dim mvSortOk As Object
        Dim mvTmp2 As Object
        Dim mvPriceCap1 As Object
        Dim mvTxt As Object

        '總消費不含免服務費金額
        Dim mvNoSVCTotalAmt As Integer
        'VIP折扣
        Dim mvVipDiscAmt As Integer

        ' Set to False first so that every early GoTo SubExit returns failure.
        TM_LPTorder = False
        ' The port is opened before any query; if it fails, the message is shown and logged and
        ' nothing is read or printed.
        If Not bmBase.PortOpen(pvLPTport, mvPortHandle, 9600, 0, 1000, 8) Then
            mvMsg = bmBase._T("無法開啟通訊埠", "") & ":" & pvLPTport
            frmMsg.ShowMsg(mvMsg, "", False)
            bmBase.WriteLog(mvMsg)
            GoTo SubExit
        End If
        Call bmBase.DoEvents()

        ' An empty order date means the order is still open, matched by OPDate Is Null. The same
        ' rule is repeated in every query below.
        mvOrderDate = ""
        If Not pvOrderDate = "" Then
            mvOrderDate = pvOrderDate
        End If
        mvOrderRS = New ORDERH
        mvOrderPID = CStr(pvOrderPID)

        vSQL = " SELECT *"
        vSQL = vSQL & " From ORDERH"
        vSQL = vSQL & " Where OrderPID = " & bmBase.QuotStr(CStr(mvOrderPID), False)
        If mvOrderDate = "" Then
            vSQL = vSQL & "   AND OPDate Is Null"
        Else
            vSQL = vSQL & "   AND OrderDate = " & goFC.QuotDate(mvOrderDate)
        End If
        rs = goFC.Execute(vSQL, 0)
        ' Without a header row no slip can be built, so the function exits with False before
        ' anything is printed.
        If rs.EOF Then
            mvMsg = bmBase._T("無法讀取點單資料", "")
            frmMsg.ShowMsg(mvMsg, "", False)
            GoTo SubExit
        End If

        ' CInt on a null column raises an error, which sends control to SubError.
        mvOrderRS.AreaNo = CInt(rs("AreaNo"))
        mvOrderRS.CheckNo = rs("CheckNo")
        mvOrderRS.CustTotal = CInt(rs("CustTotal"))
        mvOrderRS.OPDate = rs("OPDate")
        mvOrderRS.OrderDate = rs("OrderDate")
        mvOrderRS.OrderPID = rs("OrderPID")
        mvOrderRS.TblName = rs("TblName")
        mvOrderRS.TblNo = CInt(rs("TblNo"))
        mvOrderRS.TblSeq = CInt(rs("TblSeq"))
        mvOrderRS.UserID = rs("UserID")
        ' Appending "" turns a null Remark into an empty string so the string tests below work.
        mvRemark = rs("Remark") & ""
        ' For a merged-table order, the remark begins with the localized table-count label and a
        ' colon. Each other order whose Remark equals "主:" plus this table name is then appended
        ' as " /TblName", sorted by area and table. Example: remark "桌數:3" with linked tables B2
        ' and B3 becomes "桌數:3 /B2 /B3". The rs variable is reused here, and the header fields
        ' were copied before this point.
        If Mid(mvRemark, 1, 3) = bmBase._T("桌數", "") & ":" Then
            vSQL = "SELECT TblName, OrderPID, OrderAmt "
            vSQL = vSQL & " From OrderH "
            If mvOrderDate = "" Then
                vSQL = vSQL & " WHERE OPDate is NULL "
            Else
                vSQL = vSQL & " WHERE OrderDate = " & bmBase.QuotDate(mvOrderDate)
            End If
            vSQL = vSQL & "   AND Remark = " & bmBase.QuotStr("主:" & mvOrderRS.TblName, False)
            vSQL = vSQL & " order by areano , tblno "
            rs = goFC.Execute(vSQL, 0)
            Do While Not rs.EOF
                mvRemark = mvRemark & " /" & rs("TblName")
                rs.MoveNext()
            Loop
        End If


        ' Sort mode sums Qty and Amt over identical grouping columns, so repeated items print
        ' once, and it leaves out types A1 and T1. GetA1T1Remark is called before this query, and
        ' the item loop later reads the fgTmp grid.
        If mvChkOrderSort = "Y" Then
            Call GetA1T1Remark(mvOrderPID, mvOrderDate, pvOrderTime)
            ' For the TEA application, ItemCode is added to the select, group and order lists so
            ' items sort by code within each order time.
            If gvCustApp = "TEA" Then
                vSQL = "SELECT i.OrderUserID, i.OrderTime, i.TypeNo , i.ItemCode "
            Else
                vSQL = "SELECT i.OrderUserID, i.OrderTime, i.TypeNo "
            End If
            vSQL = vSQL & "   , i.ItemType, i.ItemName, i.UserID "
            vSQL = vSQL & "   , i.PriceCap, i.ServType, i.Price, i.Remark "
            vSQL = vSQL & "   , Sum(i.Qty) as Qty, Sum(i.Amt) as Amt "
            vSQL = vSQL & " FROM ORDERI i "
            vSQL = vSQL & " Where OrderPID = " & bmBase.QuotStr(CStr(mvOrderPID), False)
            If mvOrderDate = "" Then
                vSQL = vSQL & "   AND OPDate Is Null"
            Else
                vSQL = vSQL & "   AND OrderDate = " & goFC.QuotDate(mvOrderDate)
            End If
            ' Items whose names end in ".." are left out in both query modes.
            vSQL = vSQL & "   AND not ( itemname like '%..' ) "
            vSQL = vSQL & "   AND i.ItemType <> 'A1' "
            vSQL = vSQL & "   AND i.ItemType <> 'T1' "
            ' When list-all is on or no order time is given, the whole order is read; otherwise
            ' only the rows of that one order time are read.
            If msPrintOrderListAll = "Y" Or pvOrderTime = "" Then
            Else
                vSQL = vSQL & "   AND OrderTime = " & bmBase.QuotStr(CStr(pvOrderTime), False)
            End If
            If gvCustApp = "TEA" Then
                vSQL = vSQL & " GROUP BY i.OrderUserID, i.OrderTime, i.TypeNo , i.ItemCode "
            Else
                vSQL = vSQL & " GROUP BY i.OrderUserID, i.OrderTime, i.TypeNo "
            End If
            vSQL = vSQL & "   , i.ItemType, i.ItemName, i.UserID"
            vSQL = vSQL & "   , i.PriceCap, i.ServType, i.Price, i.Remark "
            If gvCustApp = "TEA" Then
                vSQL = vSQL & " ORDER BY i.OrderUserID, i.OrderTime, i.ItemCode , i.TypeNo , i.ItemName, i.PriceCap, i.Remark "
            Else
                vSQL = vSQL & " ORDER BY i.OrderUserID, i.OrderTime, i.TypeNo , i.ItemName, i.PriceCap, i.Remark "
            End If
        Else

            ' Non-sorted mode reads raw rows, ordered by FileDate then ListNo for the whole order,
            ' or by ListNo alone for a single order time.
            vSQL = " SELECT *"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " Where OrderPID = " & bmBase.QuotStr(CStr(mvOrderPID), False)
            If mvOrderDate = "" Then
                vSQL = vSQL & "   AND OPDate Is Null"
            Else
                vSQL = vSQL & "   AND OrderDate = " & goFC.QuotDate(mvOrderDate)
            End If
            vSQL = vSQL & "   AND not ( itemname like '%..' ) "
            If msPrintOrderListAll = "Y" Or pvOrderTime = "" Then
                vSQL = vSQL & "   ORDER BY FileDate, ListNo "
            Else
                vSQL = vSQL & "   AND OrderTime = " & bmBase.QuotStr(CStr(pvOrderTime), False)
                vSQL = vSQL & "   ORDER BY ListNO"
            End If
        End If
        rs = goFC.Execute(vSQL, 0)

        ' No item rows means no slip: the function returns False and nothing has been sent to the
        ' printer.
        If rs.EOF Then
            GoTo SubExit
        End If

        ' ESC @ resets the printer, and the half-second pause gives it time before the next
        ' command, ESC a 0 (left justification).
        mvLine = Chr(&H1B) & "@"
        Call bmBase.PortPut(mvPortHandle, mvLine)
        Call bmBase.Pause(0.5)
        Call bmBase.DoEvents()
        mvLine = Chr(&H1B) & "a" & Chr(0)
        Call bmBase.PortPut(mvPortHandle, mvLine)

        ' The staff name printed in the header comes from the first item row, not from the header
        ' record.
        mvUserID = rs("UserID") & ""
        ' A copy jumps straight to the header and reuses whatever value the mvPrintSNo field
        ' already holds.
        If Not pvCopy = "" Then
            If pvCopy = "Y" Then GoTo BuildHeader
        End If
        ' Reprints, meaning no order time or a historical date, print a reprint label and consume
        ' no number.
        If pvOrderTime = "" Then
            mvPrintSNo = bmBase._T("補印明細", "")
        ElseIf Not mvOrderDate = "" Then
            mvPrintSNo = bmBase._T("補印明細", "")
        Else
            mvNo = ""
            ' A new slip number comes from the "O" sequence for gvNoByDate; on failure it is
            ' logged and "0" is used so printing can go on.
            If Not bmADODB.GetNextXXNo("O", gvNoByDate, mvPrintSNo, mvNo, Nothing) Then
                mvMsg = bmBase._T("點單編號錯誤", "") & ":" & gvNoByDate
                Call bmADODB.WriteAPLog(App.EXEName, "GetNextXXNo", mvMsg, Nothing)
                mvPrintSNo = "0"
            End If
            ' With gvHideTimeMark "Y", "ON" is added before the last two digits of the four-digit
            ' number, so 37 becomes "0037" and then "ON37", and 1234 becomes "ON34". Otherwise the
            ' padded "0037" is used.
            Select Case gvHideTimeMark
                Case "Y"
                    mvPrintSNo = "ON" & Mid(Format(mvPrintSNo, "0000"), 3, 2)
                Case Else
                    mvPrintSNo = Format(mvPrintSNo, "0000")
            End Select
        End If
        '****BuildHeader
BuildHeader:
        mvService = 0
        ' ESC ! 0x30 sets double height and width for single-byte text, and FS ! 0x0C does the
        ' same for double-byte text, so the header line prints large.
        mvLine = Chr(&H1B) & "!" & Chr(&H30)
        Call bmBase.PortPut(mvPortHandle, mvLine)
        mvLine = Chr(&H1C) & "!" & Chr(&HC)
        Call bmBase.PortPut(mvPortHandle, mvLine)

        mvAreaPrnt = ""
        ' The order counts as take-out when its area is 90 or above, its table number is 0, or its
        ' table name starts with one of the three take-out or delivery labels. This changes the
        ' header marker from ">" to "*".
        If Val(mvOrderRS.AreaNo) >= 90 Or mvOrderRS.TblNo = 0 Then
            mvAreaPrnt = bmBase._T("外帶", "")
        Else
            Select Case Mid(mvOrderRS.TblName, 1, 2)
                Case bmBase._T("外帶", ""), bmBase._T("外賣", ""), bmBase._T("外送", "")
                    mvAreaPrnt = bmBase._T("外帶", "")
            End Select
        End If

        ' The take-out number line is printed only for the first two labels, not for the third
        ' (delivery) label checked above.
        If mvPrintTakeOutNo = "Y" Then
            Select Case Mid(mvOrderRS.TblName, 1, 2)
                Case bmBase._T("外帶", ""), bmBase._T("外賣", "")
                    mvLine = "      " & bmBase._T("號碼", "") & ": " & mvOrderRS.TblSeq & ""
                    Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
            End Select
        End If
        ' With msPrintNoSeqNo "Y", only the table name is shown. Otherwise the name and sequence
        ' are shown, and gvHideTimeMark "Y" replaces that with the name and slip number. Example:
        ' table A5, sequence 2, not take-out, gives "點單> A5 - 2".
        If msPrintNoSeqNo = "Y" Then
            mvLine = bmBase._T("點單", "") & "> " & mvOrderRS.TblName
        Else
            If mvAreaPrnt = "" Then
                mvLine = bmBase._T("點單", "") & "> " & mvOrderRS.TblName & " - " & mvOrderRS.TblSeq
            Else
                mvLine = bmBase._T("點單", "") & "* " & mvOrderRS.TblName & " - " & mvOrderRS.TblSeq & ""
            End If
            If gvHideTimeMark = "Y" Then
                mvLine = bmBase._T("點單", "") & "> " & mvOrderRS.TblName & " " & mvPrintSNo
            End If
        End If
        ' A missing order time adds a bracketed reprint prefix in front of whichever header
        ' variant was chosen.
        If pvOrderTime = "" Then
            mvLine = "[" & bmBase._T("補印", "") & "]" & mvLine
        End If
        Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
        ' Both character size modes return to normal before the body is printed.
        mvLine = Chr(&H1B) & "!" & Chr(&H0)
        Call bmBase.PortPut(mvPortHandle, mvLine)
        mvLine = Chr(&H1C) & "!" & Chr(&H0)
        Call bmBase.PortPut(mvPortHandle, mvLine)
        Call bmBase.PortPut(mvPortHandle, vbCrLf)
        mvLine = ""
        Call bmBase.PortPut(mvPortHandle, mvLine)
        ' ESC SP 1 adds one unit of right-side character spacing, and ESC 3 85 sets wider line
        ' spacing for the remark and staff lines.
        mvLine = Chr(&H1B) & Chr(32) & Chr(1)
        Call bmBase.PortPut(mvPortHandle, mvLine)
        mvLine = Chr(&H1B) & "3" & Chr(85)
        Call bmBase.PortPut(mvPortHandle, mvLine)
        ' The header remark, including any merged-table list built above, is printed only when it
        ' is non-empty.
        If Not mvRemark = "" Then
            mvLine = "    " & mvRemark
            Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
        End If
        mvLine = ""

        ' The staff name is fitted to 10 columns and the guest count to 2. The time, the first
        ' five characters of pvOrderTime, is left out when mvPrintOrderNoTime is "Y".
        mvLine = mvLine & bmBase._T("員", "") & ": " & bmBase.FixLenLeft(mvUserID, 10)
        mvLine = mvLine & "  " & bmBase._T("客數", "") & ": " & bmBase.FixLenLeft(CStr(mvOrderRS.CustTotal), 2)
        If mvPrintOrderNoTime = "Y" Then
        Else
            mvLine = mvLine & "   " & bmBase._T("時間", "") & ": " & Mid(pvOrderTime, 1, 5)
        End If

        Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
        '*****字行距2
        mvLine = Chr(&H1B) & "3" & Chr(20)
        Call bmBase.PortPut(mvPortHandle, mvLine)
        ' The separator is drawn with tight line spacing, and spacing 70 is then set for the item
        ' lines.
        mvLine = "---------------------------------------"
        Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
        mvLine = Chr(&H1B) & "3" & Chr(70)
        Call bmBase.PortPut(mvPortHandle, mvLine)

        '****BuildItemDtl
        mvTmp = 0
        ' mvTmp sums the printed amounts, mvTblTotal sums quantities, mvItemType1 counts counted
        ' items, and mvTblTotalAmt sums amounts exempt from the 10% service charge.
        mvTblTotal = 0
        mvItemType1 = 0

        mvTblTotalAmt = 0
        mvRemark = ""
        ' mvPrt holds the list-all flag. It is cleared the first time a row of the requested order
        ' time is reached, so the divider below prints at most once.
        mvPrt = msPrintOrderListAll
        mvSortOk = 0
        Do While Not rs.EOF
            If mvChkOrderSort = "Y" Then
                mvSortOk = mvSortOk + 1
            Else
                mvSortOk = Val(rs("ListNo") & "")
            End If

            mvOrderItemName = rs("ItemName") & ""
            mvItemType = rs("ItemType") & ""
            mvOrderQty = Val(rs("Qty") & "")
            mvAmt = Val(rs("Amt") & "")
            mvPriceCap = rs("PriceCap") & ""
            mvRemark = rs("Remark") & ""
            mvOrderTime = rs("OrderTime") & ""
            mvServType = rs("ServType") & ""
            mvTakeOutMark = Mid(rs("Remark") & "", 1, 2)

            ' Names ending in ")" drop the price-cap labels 例 and 小, so those caps are not
            ' appended to the name.
            If mvOrderItemName.EndsWith(")") Then
                Select Case mvPriceCap
                    Case bmBase._T("例", ""), bmBase._T("小", "")
                        mvPriceCap = ""
                End Select
            End If

            ' An item remark starting with the take-out label marks that line as take-out, which
            ' matters for the exemption test below.
            If mvTakeOutMark = bmBase._T("外帶", "") Then
                mvServType = bmBase._T("外帶", "")
            End If
            ''以時間出別
            If mvPrt = "Y" Then
                ' In list-all mode, the first row of the requested order time prints a tilde
                ' divider if counted items came before it, separating earlier batches from the
                ' current one. If the very first row already matches, no divider is printed.
                If mvOrderTime = pvOrderTime Then
                    If mvItemType1 = 0 Then
                        mvPrt = ""
                    Else
                        mvLine = " ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~ "
                        Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
                        mvPrt = ""
                    End If
                End If
            End If
            ' Names ending in "-." are skipped completely, with no print and no totals, and a name
            ' of exactly "------" prints only a divider.
            If mvOrderItemName.EndsWith("-.") Then
            ElseIf mvOrderItemName = "------" Then
                mvLine = " ------------------------------"
                Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
            Else
                ' The S-types and unlisted types add to the item count and quantity; S2 and SX
                ' names also get a " -" prefix. A1/AN and T1/TN lines are wrapped in parentheses
                ' and are counted in neither.
                Select Case mvItemType
                    Case "S1", "SN" '金額不小計,如人工服務費
                        mvItemType1 = mvItemType1 + 1
                        mvTblTotal = mvTblTotal + mvOrderQty
                    Case "S2", "SX" '金額不小計,人工服務費功能式
                        mvItemType1 = mvItemType1 + 1
                        mvOrderItemName = " -" & mvOrderItemName
                        mvTblTotal = mvTblTotal + mvOrderQty
                    Case "A1", "AN"
                        mvOrderItemName = " (" & mvOrderItemName & ")"
                    Case "T1", "TN"
                        mvOrderItemName = " (" & mvOrderItemName & ")"
                    Case Else '金額非加總
                        mvTblTotal = mvTblTotal + mvOrderQty
                        mvItemType1 = mvItemType1 + 1
                End Select

                ' The listed types always join the exempt total. Other types join it only when
                ' mvTakeOutNS is "Y" and either the order is take-out or the line is marked
                ' take-out.
                Select Case mvItemType
                    Case "NS", "NI", "SN", "SX", "AN", "TN", "IA" '不小計
                        mvTblTotalAmt = mvTblTotalAmt + mvAmt
                    Case Else
                        If mvTakeOutNS = "Y" Then
                            '外帶賣場金額不小計
                            If Val(mvOrderRS.AreaNo) >= 90 Or mvOrderRS.TblNo = 0 Then
                                mvTblTotalAmt = mvTblTotalAmt + mvAmt
                            ElseIf mvServType = bmBase._T("外帶", "") Then
                                mvTblTotalAmt = mvTblTotalAmt + mvAmt
                            End If
                        End If
                End Select

                mvTxt = " "
                If mvPriceCap = "" Then
                    mvTxt = mvTxt & mvOrderItemName
                Else
                    mvTxt = mvTxt & mvOrderItemName & "-" & mvPriceCap
                End If

                ' In sort mode, each fgTmp row whose column 0 matches the item name prints first,
                ' with its column 1 quantity, column 4 amount and column 3 note. Column 0 is then
                ' cleared so the next FindRow moves past that row, and the loop ends when no row
                ' matches. Column 1 is subtracted from the line quantity and column 2 from its
                ' amount. Example: quantity 3 with a grid row holding 1 prints "x 1", then the
                ' main line "x 2".
                If mvChkOrderSort = "Y" Then
                    If fgTmp.Rows <> 1 Then
                        i = fgTmp.FindRow(CStr(mvOrderItemName), 1, 0)
                        Do While i >= 1

                            mvTmp1 = fgTmp(i, 0)
                            mvTmp2 = fgTmp(i, 1)
                            mvPriceCap1 = fgTmp(i, 2)
                            mvQty = fgTmp(i, 3)
                            mvAmt1 = fgTmp(i, 4)

                            mvOrderQty = mvOrderQty - mvTmp2
                            mvAmt = mvAmt - mvPriceCap1
                            mvTmp1 = mvTxt & "  x " & mvTmp2
                            ' Both branches format the same way: the text is fitted to 30 columns
                            ' by FixLenLeft, then a 7-column right-aligned amount is added unless
                            ' msPrintOrderNoAmt is "Y".
                            If bmBase.LenB(mvTmp1) > 30 Then
                                mvLine = bmBase.FixLenLeft(mvTmp1, 30)
                                If msPrintOrderNoAmt <> "Y" Then
                                    mvLine = mvLine & " " & bmBase.FixLenRight(mvAmt1, 7)
                                End If
                                Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
                            Else
                                mvLine = bmBase.FixLenLeft(mvTmp1, 30)
                                If msPrintOrderNoAmt <> "Y" Then
                                    mvLine = mvLine & " " & bmBase.FixLenRight(mvAmt1, 7)
                                End If
                                Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
                            End If
                            mvLine = "  -> " & mvQty
                            Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
                            fgTmp(i, 0) = ""
                            i = fgTmp.FindRow(CStr(mvOrderItemName), 1, 0)
                        Loop
                    End If
                End If

                ' The quantity printed here is what remains after any grid-row deductions above.
                mvTxt = mvTxt & "  x " & mvOrderQty
                If bmBase.LenB(mvTxt) > 30 Then
                    mvLine = bmBase.FixLenLeft(mvTxt, 30)
                    If msPrintOrderNoAmt <> "Y" Then
                        mvLine = mvLine & " " & bmBase.FixLenRight(mvAmt, 7)
                    End If
                    Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
                Else
                    mvLine = bmBase.FixLenLeft(mvTxt, 30)
                    If msPrintOrderNoAmt <> "Y" Then
                        mvLine = mvLine & " " & bmBase.FixLenRight(mvAmt, 7)
                    End If
                    Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
                End If

                ' The item remark prints under its item with an arrow prefix.
                If Not mvRemark = "" Then
                    mvLine = "  -> " & mvRemark
                    Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
                End If
                ' The subtotal adds the line amount after the grid deductions, so grid amounts are
                ' not counted twice.
                mvTmp = mvTmp + mvAmt
            End If

            rs.MoveNext()
        Loop

        ' The closing separator uses the same tight-then-normal line spacing as the opening one.
        mvLine = Chr(&H1B) & "3" & Chr(20)
        Call bmBase.PortPut(mvPortHandle, mvLine)
        mvLine = "---------------------------------------"
        Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
        mvLine = Chr(&H1B) & "3" & Chr(70)
        Call bmBase.PortPut(mvPortHandle, mvLine)

        mvLine = "  [" & bmBase._T("共計", "") & mvItemType1 & bmBase._T("項", "") & "] "
        mvLine = bmBase.FixLenLeft(mvLine, 22)

        ' The subtotal goes through TrimAmtFS before any total line uses it.
        mvTmp = bmBK3.TrimAmtFS(mvTmp)
        ' Totals print only when msPrintOrderTotal is "Y"; msPrintOrderSVC and msPrintOrderListAll
        ' then choose one of three layouts.
        If msPrintOrderTotal = "Y" Then
            If msPrintOrderSVC = "Y" Then
                mvLine = "    " & bmBase._T("小計", "") & ": " & Format(mvTmp, gAmtFmt) & bmBase._T("元", "")
                Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
                If msPrintOrderListAll = "Y" Then
                    ' The service charge is 10% of the non-exempt part, rounded half up. Example:
                    ' subtotal 1250 with 250 exempt gives Int(100 + 0.5) = 100, and a grand total
                    ' of 1350.
                    mvService = Int((mvTmp - mvTblTotalAmt) * 10 / 100 + 0.5)
                    mvLine = "  " & mvPrintCheckServiceCap & ": " & Format(mvService, gAmtFmt) & bmBase._T("元", "")
                    Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
                    mvLine = Chr(&H1B) & "!" & Chr(&H30)
                    Call bmBase.PortPut(mvPortHandle, mvLine)
                    mvLine = Chr(&H1C) & "!" & Chr(&HC)
                    Call bmBase.PortPut(mvPortHandle, mvLine)
                    mvLine = "    " & bmBase._T("合計", "") & ": " & Format(mvTmp + mvService, gAmtFmt) & bmBase._T("元", "")
                    Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
                    mvLine = Chr(&H1B) & "!" & Chr(&H0)
                    Call bmBase.PortPut(mvPortHandle, mvLine)
                    mvLine = Chr(&H1C) & "!" & Chr(&H0)
                    Call bmBase.PortPut(mvPortHandle, mvLine)
                Else
                    ' The three amounts are zeroed and passed to CalcOrderService, and their
                    ' values after the call are printed. The grand total is their plain sum, and
                    ' the discount line appears only when it is nonzero.
                    mvNoSVCTotalAmt = 0
                    mvVipDiscAmt = 0
                    Call Me.CalcOrderService(mvOrderDate, mvOrderRS.OrderPID, _
                        mvOrderRS.AreaNo, mvOrderRS.TblNo, mvOrderRS.TblName, _
                        mvService, mvNoSVCTotalAmt, mvVipDiscAmt)
                    mvLine = "  " & bmBase._T("總消費", "") & ": " & Format(mvNoSVCTotalAmt, gAmtFmt) & bmBase._T("元", "")
                    Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
                    mvLine = "  " & mvPrintCheckServiceCap & ": " & Format(mvService, gAmtFmt) & bmBase._T("元 ", "")
                    Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
                    If mvVipDiscAmt <> 0 Then
                        mvLine = "  " & bmBase._T("抵扣額", "") & ": " & Format(mvVipDiscAmt, gAmtFmt) & bmBase._T("元 ", "")
                        Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
                    End If
                    mvLine = Chr(&H1B) & "!" & Chr(&H30)
                    Call bmBase.PortPut(mvPortHandle, mvLine)
                    mvLine = Chr(&H1C) & "!" & Chr(&HC)
                    Call bmBase.PortPut(mvPortHandle, mvLine)
                    mvTxt = mvNoSVCTotalAmt + mvService + mvVipDiscAmt
                    mvLine = "    " & bmBase._T("合計", "") & ": " & Format(mvTxt, gAmtFmt) & bmBase._T("元", "")
                    Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
                    mvLine = Chr(&H1B) & "!" & Chr(&H0)
                    Call bmBase.PortPut(mvPortHandle, mvLine)
                    mvLine = Chr(&H1C) & "!" & Chr(&H0)
                    Call bmBase.PortPut(mvPortHandle, mvLine)
                End If
            Else
                ' Without service-charge printing, only the subtotal prints, in large type. Int
                ' drops its fractional part, and the text is right-fitted to 25 columns.
                mvLine = Chr(&H1B) & "!" & Chr(&H30)
                Call bmBase.PortPut(mvPortHandle, mvLine)
                mvLine = Chr(&H1C) & "!" & Chr(&HC)
                Call bmBase.PortPut(mvPortHandle, mvLine)
                mvTmp = Int(mvTmp)
                mvLine = bmBase.FixLenRight(bmBase._T("小計", "") & ":" & Format(mvTmp, gAmtFmt) & bmBase._T("元", ""), 25)
                Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
                mvLine = Chr(&H1B) & "!" & Chr(&H0)
                Call bmBase.PortPut(mvPortHandle, mvLine)
                mvLine = Chr(&H1C) & "!" & Chr(&H0)
                Call bmBase.PortPut(mvPortHandle, mvLine)
            End If
        End If

        ' Every xxCode row of type OrderRemark is printed as a footer line, in Code order.
        vSQL = "Select * From xxCode Where CodeType = 'OrderRemark' Order By Code"
        rs = goFC.Execute(vSQL, 0)
        If Not rs.EOF Then
            Do While Not rs.EOF
                mvLine = "    " & rs("Dscp") & ""
                Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
                rs.MoveNext()
            Loop
        End If
        ' With mvChkLPTRemarkDW "Y", the slip remark and then gOPDate print in double-width type
        ' (ESC ! 0x20, FS ! 0x04). Otherwise the header's OrderDate and the slip remark print on
        ' one normal-size line.
        If mvChkLPTRemarkDW = "Y" Then
            mvLine = Chr(&H1B) & "!" & Chr(&H20)
            Call bmBase.PortPut(mvPortHandle, mvLine)
            mvLine = Chr(&H1C) & "!" & Chr(&H4)
            Call bmBase.PortPut(mvPortHandle, mvLine)
            Call bmBase.PortPut(mvPortHandle, vbCrLf)

            mvLine = "" & mvSlipRemark
            Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
            mvLine = "[" & gOPDate & "]"
            Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
        Else
            Call bmBase.PortPut(mvPortHandle, vbCrLf)
            mvLine = "[" & mvOrderRS.OrderDate & "]" & mvSlipRemark
            Call bmBase.PortPut(mvPortHandle, mvLine & vbCrLf)
        End If
        ' Size modes are reset, ESC d 4 feeds four lines so the text clears the cutter, and GS V 1
        ' makes a partial cut.
        mvLine = Chr(&H1B) & "!" & Chr(&H0)
        Call bmBase.PortPut(mvPortHandle, mvLine)
        mvLine = Chr(&H1C) & "!" & Chr(&H0)
        Call bmBase.PortPut(mvPortHandle, mvLine)
        mvLine = Chr(&H1B) & "d" & Chr(&H4)
        Call bmBase.PortPut(mvPortHandle, mvLine)
        mvLine = Chr(&H1D) & "V" & Chr(&H1)
        Call bmBase.PortPut(mvPortHandle, mvLine)
        ' This is reached only after every step above has run, which makes it the single success
        ' path.
        TM_LPTorder = True
' Resume Next keeps an error during PortClose from re-entering the handler, so every path that
' reaches SubExit runs PortClose.
SubExit:
        On Error Resume Next
        Call bmBase.PortClose(mvPortHandle)
        Exit Function
SubError:
        ' The error is reported under this routine's name, then control goes to SubExit so the
        ' port is closed and False is returned.
        Call bmBase.ErrorProc("frmTM88II_TM_LPTorder")
        GoTo SubExit
        Resume Next
    End Function
End Class
