' Prints one kitchen ticket, or a drink ticket when pbKPTypeB is set, for a single order through
' the vsp print control. It can instead hand the whole job to Print_KListESC when a setting says
' so. Otherwise it reads the ORDERH header, adds linked tables to the header remark and runs the
' area lookup. It then builds an ORDERI query whose shape depends on mvSortByType and gvCustApp.
' It lays out a title, a column table of item rows with their child rows merged into one line, an
' item count and optional total, and a footer. Form-level settings (msKPAlertQty,
' msPrintKListWithAmt, mvBELL_FLAG and others) and the shared vSQL string drive the layout and
' queries.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports VSPrinter8Lib
Imports bmBase
Imports bmBK3
Imports bmADODB
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' An empty pvOrderTime selects every order time, while a value limits rows to that time. An
    ''' empty psOrderDate targets open orders (OPDate null), while a value matches OrderDate. A
    ''' Nothing poFC means every query runs on goFC. The result is True when a ticket was printed or
    ''' there was nothing to print, and False when the header is missing or an error occurs.
    ''' </summary>
    Function Print_KList(ByVal pvOrderPID As String _
        , ByVal pvOrderTime As String, ByVal pvKPortPrinter As String _
        , Optional ByVal pbKPTypeB As Boolean = False, Optional ByVal psOrderDate As String = "" _
        , Optional ByVal poFC As FitsConnection = Nothing) As Boolean
        '列印KP單
        On Error GoTo ErrorHandler
        ' Lets the form process pending window messages before the print job starts.
        bmBase.DoEvents()
        Dim rsOH1 As FitsRS
        Dim rsKP As FitsRS
        Dim lsItemAmt As String
        Dim lsI As String
        Dim lo_Orderh As ORDERH
        Dim ldItemAmt As Decimal
        Dim lvAreaName As Object
        Dim lvColWidth As Object
        Dim lvCntItem As Object
        Dim lvRemark As Object
        Dim lvItemName As String
        Dim lvItemType As Object
        Dim lvQty As Decimal
        Dim lvAmt As Object
        Dim lvUserID As Object
        Dim lvTotAmt As Object
        Dim pvKPort As String
        Dim lvCntItemTot As Object
        Dim lvPrice As Object
        Dim lvPriceCap As String
        Dim lvOrderDate As Object
        Dim lvStoreID As Object
        Dim lvNoSeqNo As Object
        Dim lbPrintRemark As Boolean
        Dim lvMLQty As String
        Dim sCurDirItemName As String
        Dim lsRemark As String
        Dim lvServType As String
        Dim lvRefKPRmk As String  '單身的ORDERI.REMark

        pvKPort = pvKPortPrinter

        ' Drink and kitchen tickets read separate registry keys.
        If pbKPTypeB Then
            lsI = GetSetting("AP7", "KP", "PrintOBESC")
        Else
            lsI = GetSetting("AP7", "KP", "PrintOKESC")
        End If
        ' A value of "Y" hands the whole job to the ESC variant and returns its result, so none of
        ' the layout below runs. Note that poFC is passed before psOrderDate in that call.
        Select Case lsI
            Case "Y"
                Print_KList = Print_KListESC(pvOrderPID, pvOrderTime, pvKPort, pbKPTypeB, poFC, psOrderDate)
                Exit Function
        End Select

        ' lsItemAmt is a step marker rather than an amount. ErrorHandler appends it to the routine
        ' name, so an error report shows the last stage reached, e.g. "Print_KList.31".
        lsItemAmt = ".00"

        ' Every later vsp call draws on this device.
        vsp.Device = pvKPort
        ' When mvBELL_FLAG is True, the control-font text sent just before EndDoc is skipped. It
        ' stays False only when the NoBell setting is not "Y" and the port is not "CPrinter".
        If GetSetting("AP7", "KP", "NoBell") = "Y" Then
            ' 指定 ^G不會自動響柴, 不須停止輸出單印出的 字.
            mvBELL_FLAG = True
        ElseIf pvKPort = "CPrinter" Then
            mvBELL_FLAG = True
        Else
            '發現出單機不是使用 ESC/P CODE 而使用 POS 的控制文字,所以會有一個錯誤的
            '字列出現. 如果遇到字列中有^也顯示的可能是要自行用程式將這個怪字截斷.
            mvBELL_FLAG = False
        End If

        lo_Orderh = New ORDERH
        ' Header query: open orders when no date is given, otherwise the given OrderDate. The date
        ' is always quoted through goFC, even when poFC is supplied.
        vSQL = " SELECT *"
        vSQL = vSQL & " From ORDERH "
        If psOrderDate = "" Then
            vSQL = vSQL & " Where OPDate Is Null "
        Else
            vSQL = vSQL & " Where OrderDate = " _
                & goFC.QuotDate(psOrderDate) & ""
        End If
        vSQL = vSQL & "   AND OrderPID = " & QuotStr(pvOrderPID, False)
        ' This pattern repeats for every query: use the caller's connection if one was given, else
        ' the global one.
        If poFC Is Nothing Then
            rsOH1 = goFC.Execute(vSQL, 0)
        Else
            rsOH1 = poFC.Execute(vSQL, 0)
        End If
        With rsOH1
            ' Without a header row the user is told and the function returns without setting its
            ' result, so the caller sees False.
            If .EOF Then
                lsI = _T("無法讀取點單資料", "")
                frmMsg.ShowMsg(lsI, "", False)
                Exit Function
            End If
            lsItemAmt = ".01"

            ' AreaNo goes through CInt of a string. A null field gives an empty string, which
            ' raises an error and lands in ErrorHandler with marker ".01".
            lo_Orderh.AreaNo = CInt(.Fields("AreaNo") & "")
            lo_Orderh.CheckNo = .Fields("CheckNo") & ""
            lo_Orderh.BillTime = .Fields("BillTime") & ""
            lo_Orderh.CustTotal = .Fields("CustTotal")
            lo_Orderh.OPDate = .Fields("OPDate")
            lo_Orderh.OrderDate = .Fields("OrderDate")
            lo_Orderh.OrderPID = .Fields("OrderPID")
            lo_Orderh.TblName = .Fields("TblName")
            lo_Orderh.TblNo = .Fields("TblNo")
            lo_Orderh.TblSeq = .Fields("TblSeq")
            lo_Orderh.UserID = .Fields("UserID")
            lo_Orderh.ServID = .Fields("ServID") & ""
            lo_Orderh.FileDate = .Fields("FileDate") & ""
            lo_Orderh.UpdDate = .Fields("UpdDate") & ""

            lsItemAmt = ".02"
            ' A header remark that starts with the table-count prefix marks the main table of a
            ' group. Each linked table stores the prefix plus the main TblName in its own Remark.
            lvRemark = .Fields("Remark") & ""
            '順便印出同一人點單的附桌
            If LeftFS(lvRemark, 3) = _T("桌數:", "") Then
                ' The linked-table lookup always looks at open orders and ignores psOrderDate.
                vSQL = "SELECT TblName, OrderPID, OrderAmt "
                vSQL = vSQL & " From OrderH "
                vSQL = vSQL & " WHERE OPDate is NULL "
                vSQL = vSQL & "   AND Remark = " & QuotStr(_T("主:", "") & lo_Orderh.TblName, False)
                vSQL = vSQL & " order by areano , tblno "

                If poFC Is Nothing Then
                    rsOH1 = goFC.Execute(vSQL, 0)
                Else
                    rsOH1 = poFC.Execute(vSQL, 0)
                End If
                With rsOH1
                    ' Each linked table name is appended with a slash. For example, remark "桌數:2"
                    ' with linked tables B3 and B4 becomes "桌數:2/B3/B4", sorted by area and table
                    ' number.
                    Do Until .EOF
                        '這裡不用算客數的, 外桌算 0 客, 主桌已算.
                        lvRemark = lvRemark & "/" & .Fields("TblName")
                        .MoveNext()
                    Loop
                End With
            End If

            lsItemAmt = ".03"
            ' rsOH1 is reused for this third query. The area Remark goes into lvAreaName, which
            ' the item loop later reuses as scratch for each line's text.
            vSQL = "Select * From TBLAREA"
            vSQL = vSQL & " WHERE AreaNo = " & lo_Orderh.AreaNo
            If poFC Is Nothing Then
                rsOH1 = goFC.Execute(vSQL, 0)
            Else
                rsOH1 = poFC.Execute(vSQL, 0)
            End If
            With rsOH1
                If Not .EOF Then
                    lvAreaName = .Fields("Remark") & ""
                End If
            End With

            lsItemAmt = ".10"
            ' Default item query. Kitchen tickets take RefKPType starting with K or equal to AK,
            ' and drink tickets take any RefKPType starting with B.
            vSQL = " SELECT *"
            vSQL = vSQL & " From ORDERI"
            If psOrderDate = "" Then
                vSQL = vSQL & " Where OPDate Is Null "
            Else
                vSQL = vSQL & " Where OrderDate = " _
                    & goFC.QuotDate(psOrderDate) & ""
            End If
            vSQL = vSQL & "   AND OrderPID = " & QuotStr(pvOrderPID, False)
            If pbKPTypeB = False Then
                vSQL = vSQL & "   AND ( RefKPType like 'K%' "
                vSQL = vSQL & "     OR RefKPType = 'AK' ) "
            Else
                vSQL = vSQL & "   AND RefKPType like 'B%'  "
            End If
            ' All three filters apply here: rows whose KPort is 補單, names starting with ^ and
            ' names ending with .. are never printed.
            vSQL = vSQL & "   AND KPort <>  " & QuotStr(_T("補單", ""), False)

            vSQL = vSQL & "   AND not ( ItemName like '^%' ) "
            vSQL = vSQL & "   AND not ( itemname like '%..' ) "
            '加 orderTime 條件.
            If pvOrderTime = "" Then
                vSQL = vSQL & "   ORDER BY FileDate, ListNo "
            Else
                vSQL = vSQL & "   AND OrderTime = " & QuotStr(pvOrderTime, False)
                vSQL = vSQL & "   ORDER BY ListNO"
            End If

            ' Mode "Y" replaces the default query with a grouped one. Identical lines are merged
            ' with Qty and Amt summed, and ItemNo comes from MenuItem. Drink tickets here match
            ' only RefKPType exactly 'B'.
            If mvSortByType = "Y" Then
                vSQL = "Select i.TypeNo, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType "
                vSQL = vSQL & " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
                vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
                vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
                vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID, False)
                If psOrderDate = "" Then
                    vSQL = vSQL & "   AND i.OPDate Is Null"
                Else
                    vSQL = vSQL & "   And i.OrderDate = " _
                        & goFC.QuotDate(psOrderDate) & ""
                End If

                vSQL = vSQL & "   AND i.KPort <>  " & QuotStr(_T("補單", ""), False)

                vSQL = vSQL & "   AND NOT ( i.ItemName like '^%' ) "
                vSQL = vSQL & "   AND not ( i.itemname like '%..' ) "

                If pbKPTypeB = False Then

                    vSQL = vSQL & "   AND ( i.RefKPType like 'K%' "
                    vSQL = vSQL & "     OR i.RefKPType = 'AK' ) "
                Else
                    vSQL = vSQL & "   AND i.RefKPType = 'B'  "
                End If
                '依目前的點單明細印Kp單
                If pvOrderTime = "" Then
                Else
                    vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime, False)
                End If

                vSQL = vSQL & " Group by i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"

                ' Ordering by TypeNo and StoreID first keeps rows of the same StoreID adjacent,
                ' which the separator logic in the loop relies on.
                vSQL = vSQL & " Order By i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"

            ElseIf mvSortByType = "II" Then
                ' Mode "II" groups by item code and returns constant placeholders for price,
                ' PriceCap, StoreID, TypeNo and ItemType, so the loop can read those fields. It
                ' always reads open orders with K/AK types, whatever psOrderDate or pbKPTypeB say.
                vSQL = "  Select i.itemcode, i.ItemName , i.ServType, i.RefKPType, 0 as price, '' as PriceCap, '' as StoreID , '' as TypeNo, '' as ItemType "
                vSQL = vSQL & " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
                vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
                vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
                vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID, False)
                vSQL = vSQL & "   AND i.OPDate Is Null"
                If pvOrderTime = "" Then
                    vSQL = vSQL & "   AND ( Left(i.RefKPType, 1) = 'K' "
                    vSQL = vSQL & "     OR i.RefKPType = 'AK' ) "
                    vSQL = vSQL & "   AND Left(i.ItemName, 1) <> '^' "
                Else
                    vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime, False)
                    vSQL = vSQL & "   AND ( Left(i.RefKPType, 1) = 'K' "
                    vSQL = vSQL & "     OR i.RefKPType = 'AK' ) "

                    vSQL = vSQL & "   AND Left(i.ItemName, 1) <> '^' "

                End If

                vSQL = vSQL & " Group by i.itemcode, i.ItemName  , i.ServType, i.RefKPType, i.OrderUserID  , i.Remark "
                vSQL = vSQL & " Order by i.itemcode, i.ItemName  , i.ServType, i.RefKPType, i.OrderUserID  , i.Remark "
            ElseIf mvSortByType = "T" Then
                ' Mode "T" lists rows ungrouped by TypeNo then ListNo. Unlike the default query,
                ' it does not drop names ending with "..".
                vSQL = "Select i.* "
                vSQL = vSQL & " From ORDERI i  "
                vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID, False)
                If psOrderDate = "" Then
                    vSQL = vSQL & "   AND i.OPDate Is Null"
                Else
                    '離線 order 有些會是上一天的Data
                    vSQL = vSQL & "   AND i.OrderDate = " _
                        & goFC.QuotDate(psOrderDate)
                End If
                vSQL = vSQL & "   AND i.KPort <>  " & QuotStr(_T("補單", ""), False)

                vSQL = vSQL & "   AND NOT ( i.ItemName like '^%' ) "

                If pbKPTypeB = False Then
                    vSQL = vSQL & "   AND ( i.RefKPType like 'K%' "
                    vSQL = vSQL & "     OR i.RefKPType = 'AK' ) "
                Else
                    vSQL = vSQL & "   AND i.RefKPType = 'B'  "
                End If

                '依目前的點單明細印Kp單
                If pvOrderTime = "" Then
                Else
                    vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime, False)
                End If
                vSQL = vSQL & " Order By i.TypeNo, i.ListNo"
            End If

            ' For the LYSL customer this query overrides any mode chosen above. It accepts
            ' K-prefixed types or a RefKPType equal to the printer name, and ignores pbKPTypeB.
            If gvCustApp = "LYSL" Then
                vSQL = "Select i.* "
                vSQL = vSQL & " From ORDERI i  "
                vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(pvOrderPID, False)
                If psOrderDate = "" Then
                    vSQL = vSQL & "   AND i.OPDate Is Null"
                Else
                    '離線 order 有些會是上一天的Data
                    vSQL = vSQL & "   AND i.OrderDate = " _
                        & goFC.QuotDate(psOrderDate)
                End If
                vSQL = vSQL & "   AND i.KPort <>  " & QuotStr(_T("補單", ""), False)
                vSQL = vSQL & "   AND NOT ( i.ItemName like '^%' ) "
                vSQL = vSQL & "   AND ( i.RefKPType like 'K%' "
                vSQL = vSQL & "     OR i.RefKPType = " & QuotStr(pvKPortPrinter, False) & ") "
                '依目前的點單明細印Kp單
                If pvOrderTime = "" Then
                Else
                    vSQL = vSQL & "   AND i.OrderTime = " & QuotStr(pvOrderTime, False)
                End If
                vSQL = vSQL & " Order By i.TypeNo, i.ListNo"
                lsItemAmt = ".10_LYSL"
            End If

            ' The item set is opened with ExecuteSet. The look-ahead loop below moves it backward
            ' with MovePrevious and MoveLast.
            If poFC Is Nothing Then
                rsKP = goFC.ExecuteSet(vSQL)
            Else
                rsKP = poFC.ExecuteSet(vSQL)
            End If
            With rsKP
                ' No matching items means no ticket: the document is never started and the result
                ' is still True.
                If .EOF Then
                    '無料理時,不印出此料理單
                    lsItemAmt = ".11"
                    Print_KList = True
                    Exit Function
                End If
                '在出Kp單時印出此點單的操作人員
                lvUserID = .Fields("OrderUserID") & ""

                lsItemAmt = ".12"
                If Not pbKPTypeB Then
                    lsI = _T("[菜口單]", "")
                Else
                    lsI = _T("[飲料單]", "")
                End If
                ' The spool job name combines ticket type, printer, order id and order time.
                vsp.DocName = lsI & "_" & _T("出單機", "") & ":" & pvKPort & "_" & _T("桌次", "") & "_" & lo_Orderh.OrderPID & "] @" & pvOrderTime

                vsp.StartDoc()
                vsp.FontName = "Arial"
                ' msPrintNoSeqNo "Y" puts the table name in the title, otherwise the order id.
                If msPrintNoSeqNo = "Y" Then
                    lvNoSeqNo = lo_Orderh.TblName
                Else
                    lvNoSeqNo = pvOrderPID
                End If


                lsItemAmt = ".15"
                With vsp
                    ' In table strings, "#" separates columns and ";" ends a row, so every row
                    ' string below is built as "col#col;".
                    .TableSep = "#;"
                    .TextAlign = TextAlignSettings.vsTextAlignLeftTop

                    ' A top margin of 0 means use the form's default offset plus 100.
                    If miKPListTopMargin = 0 Then
                        .CurrentY = mvYLT + 100
                    Else
                        .CurrentY = miKPListTopMargin
                    End If
                    .CurrentX = mvXLT
                    .FontSize = 17
                    .FontBold = False
                    .Paragraph = lsI & " " & lvNoSeqNo
                    ' The header remark, which may include linked table names, prints smaller and
                    ' is wrapped as "   .text.".
                    If lvRemark <> "" Then
                        .LineSpacing = 110
                        .FontSize = 11
                        .CurrentY = _
                            .CurrentY + 30
                        lvRemark = "   ." & lvRemark & "."
                        .Paragraph = lvRemark
                    End If
                    lsItemAmt = ".21"
                    .FontSize = 12
                    .LineSpacing = 110
                    ' Only the first 5 characters of the order time and 10 of the user id are
                    ' printed.
                    .Paragraph = _T("點單:", "") & " " & LeftFS(pvOrderTime, 5) _
                     & "    " & _T("人員:", "") & " " & LeftFS(lvUserID, 10)
                    .Paragraph = _T("客數:", "") & " " & lo_Orderh.CustTotal

                    ' -------------------------------------------------------------------
                    ' Drawing Table
                    ' -------------------------------------------------------------------
                    .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, _
                     .CurrentY)
                    .FontBold = False
                    .TableBorder = TableBorderSettings.vsTableBorderNone
                    ' Four layouts exist: name and quantity, with quantity first when msKPAlertQty
                    ' is "Y", plus an amount column when amounts are printed. In the format, < > ^
                    ' set left, right or centered alignment before each width. For example,
                    ' "^650#<2050#>880" gives quantity, name, amount.
                    If msPrintKListWithAmt <> "Y" Then
                        If msKPAlertQty = "Y" Then
                            lvColWidth = "^800#<2750;"
                            lvItemType = _T("數量#      品名;", "")
                        Else
                            lvColWidth = "<2650#>900"
                            lvItemType = _T("      品名#數量;", "")
                        End If
                    Else
                        If msKPAlertQty = "Y" Then
                            lvColWidth = "^650#<2050#>880"
                            lvItemType = _T("數量#      品名#金額;", "")
                        Else
                            lvColWidth = "<2050#^650#>880"
                            lvItemType = _T("      品名#數量#金額;", "")
                        End If
                    End If

                    ' The header row must have the same number of columns as lvColWidth, because
                    ' every item row reuses that format.
                    .AddTable(lvColWidth, "", lvItemType)

                    .FontBold = False

                    .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, _
                     .CurrentY)

                    .CurrentY = _
                        .CurrentY + 100
                    .LineSpacing = 110

                End With

                lsItemAmt = ".22"
                ' lvCntItem counts printed lines for the "<共N項>" footer. lvCntItemTot sums
                ' quantity for some item types. lvOrderDate is reused to hold the previous row's
                ' StoreID.
                lvTotAmt = 0
                lvCntItem = 0
                lvCntItemTot = 0
                vsp.TextAlign = TextAlignSettings.vsTextAlignLeftTop
                vsp.FontBold = False
                '字放大一些
                vsp.FontSize = miKPListFontSize
                lvAmt = False
                lvStoreID = ""
                lvOrderDate = ""
                '顯示格式會有 數量:菜名-口味-備註
                vsp.FontSize = miKPListFontSize
                lbPrintRemark = False
                ' For CYT the item remark prints on its own indented row instead of in brackets
                ' after the name.
                If gvCustApp = "CYT" Then
                    lbPrintRemark = True
                End If

                lsItemAmt = ".25"
                Do Until .EOF
                    ' In modes S and Y a change of StoreID between consecutive rows draws a short
                    ' separator line. The first row is skipped because the previous value starts
                    ' empty.
                    lvStoreID = .Fields("StoreID") & ""
                    Select Case mvSortByType
                        Case "S", "Y"
                            If (lvStoreID <> lvOrderDate) And (lvOrderDate <> "") Then
                                vsp.CurrentY = vsp.CurrentY + 100
                                vsp.DrawLine(vsp.MarginLeft, vsp.CurrentY, 3000, _
                                    vsp.CurrentY)
                                vsp.CurrentY = vsp.CurrentY + 200
                            End If
                            lvOrderDate = lvStoreID
                    End Select


                    lsItemAmt = ".30"
                    lvItemName = .Fields("ItemName") & ""
                    lvItemType = .Fields("ItemType") & ""
                    lvQty = ValFS(.Fields("Qty") & "")
                    ldItemAmt = ValFS(.Fields("Amt") & "")
                    lvPrice = ValFS(.Fields("Price") & "")
                    lvPriceCap = .Fields("PriceCap") & ""
                    lvRemark = .Fields("Remark") & ""

                    ' For names ending with ")", the size captions 例 and 小 are dropped so they are
                    ' not appended after the name.
                    If RightFS(lvItemName, 1) = ")" Then
                        Select Case lvPriceCap
                            Case _T("例", ""), _T("小", "")
                                lvPriceCap = ""
                        End Select

                    End If
                    ' Names ending with "-." are neither printed nor counted.
                    If RightFS(lvItemName, 2) = "-." Then
                    Else
                        lsItemAmt = ".31"
                        ' A row named "------" prints a divider and is not counted as an item.
                        If lvItemName = "------" Then
                            vsp.CurrentY = vsp.CurrentY + 100
                            vsp.DrawLine(vsp.MarginLeft + 100, vsp.CurrentY, 3000, _
                                vsp.CurrentY)
                            vsp.CurrentY = vsp.CurrentY + 200
                        Else
                            ' The count rises before the type check, so S3 rows count toward the
                            ' item total even though they jump to NextRow unprinted and add no
                            ' amount.
                            lvCntItem = lvCntItem + 1
                            ' S2/SX rows get a leading "-", and A and T types are wrapped as "
                            ' (name)". Only S2/SX, A1/AN and the Case Else types add to
                            ' lvCntItemTot.
                            Select Case lvItemType
                                Case "S1", "SN"

                                Case "S2", "SX"
                                    lvItemName = "-" & lvItemName
                                    lvCntItemTot = lvCntItemTot + lvQty
                                Case "S3"
                                    '不印量及售價
                                    GoTo NextRow
                                Case "A1", "AN"
                                    lvItemName = " (" & lvItemName & ")"
                                    lvCntItemTot = lvCntItemTot + lvQty
                                Case "T1", "TN"
                                    lvItemName = " (" & lvItemName & ")"
                                Case Else
                                    lvCntItemTot = lvCntItemTot + lvQty
                            End Select


                            lsItemAmt = ".32"
                            lvAreaName = lvItemName
                            ' Layout without amounts. The text is name, then "-PriceCap", then "
                            ' [remark]". A negative quantity adds a "[退] " prefix, and a price
                            ' above 0 with amount 0 adds "[招待]". Example: Soup, cap L, remark "no
                            ' salt", qty 2 gives "Soup-L [no salt]#2;" or "2#Soup-L [no salt];".
                            If msPrintKListWithAmt <> "Y" Then
                                lsItemAmt = ".33"
                                If lvPriceCap <> "" Then
                                    lvAreaName = lvAreaName & "-" & lvPriceCap
                                End If
                                If Not lbPrintRemark And lvRemark <> "" Then
                                    lvAreaName = lvAreaName & " [" & lvRemark & "]"
                                End If
                                lsRemark = lvAreaName
                                If lvQty < 0 Then
                                    lsRemark = "[退] " & lsRemark
                                Else
                                    If lvPrice > 0 And ldItemAmt = 0 Then
                                        lsRemark = lsRemark & "[招待]"
                                    End If
                                End If

                                If msKPAlertQty = "Y" Then
                                    lsRemark = lvQty & "#" & lsRemark & ";"

                                Else
                                    lsRemark = lsRemark & "#" & lvQty & ";"
                                End If
                                vsp.AddTable(lvColWidth, "", lsRemark)
                            Else
                                ' With amounts, the third column holds [招待] when the price is
                                ' above 0 and the amount is 0, [退單] for a negative quantity, else
                                ' the amount. The free check comes first. A return with qty -1 and
                                ' amount -120 has a nonzero amount, so it shows [退單].
                                lsItemAmt = ".34"
                                If lvPriceCap <> "" Then
                                    lvAreaName = lvAreaName & "-" & lvPriceCap
                                End If
                                If Not lbPrintRemark And lvRemark <> "" Then
                                    lvAreaName = lvAreaName & "[" & lvRemark & "]"
                                End If
                                If msKPAlertQty = "Y" Then
                                    lsRemark = lvQty & "#" & lvAreaName & "#"
                                Else
                                    lsRemark = lvAreaName & "#" & lvQty & "#"
                                End If

                                If lvPrice > 0 And ldItemAmt = 0 Then

                                    lsRemark = lsRemark & _T("[招待]", "") & ";"
                                ElseIf lvQty < 0 Then
                                    lsRemark = lsRemark & _T("[退單]", "") & ";"
                                Else
                                    lsRemark = lsRemark & ldItemAmt & ";"
                                End If

                                vsp.AddTable(lvColWidth, "", lsRemark)
                            End If
                            lsItemAmt = ".35"
                            ' The CYT-style remark row uses a 200-wide empty first column to
                            ' indent the text.
                            If lbPrintRemark And lvRemark <> "" Then

                                lsRemark = lvRemark

                                vsp.AddTable("<200#<3450;", "", "#" & lsRemark & ";")
                            End If

                            ' S1/SN rows get 50 extra units of space below.
                            Select Case lvItemType
                                Case "S1", "SN"
                                    vsp.CurrentY = _
                                        vsp.CurrentY + 50
                            End Select
                            lsItemAmt = ".36"
                            sCurDirItemName = "-"

                            ' Look-ahead: the following rows of type A1, T1, AN or TN are consumed
                            ' into one line that starts with "-". Example: Rice qty 2 and Egg qty
                            ' 1 with remark soft give "-Rice*2 Egg-soft ". The consumed rows are
                            ' never counted or added to lvTotAmt.
                            Do While Not rsKP.EOF

                                rsKP.MoveNext()
                                ' At the end of the set it steps back to the last row, so the
                                ' outer MoveNext reaches EOF instead of moving past it.
                                If rsKP.EOF Then
                                    rsKP.MoveLast()
                                    Exit Do
                                End If
                                lsItemAmt = ".37"
                                lvServType = rsKP.Fields("ItemType") & ""
                                Select Case lvServType
                                    Case "A1", "T1", "AN", "TN"

                                        '只有子羸內才有相同項目. 可多筆. 所以先處理最小單位的字 0.5項 , 合併相同,
                                        lvMLQty = ValFS(rsKP.Fields("Qty") & "")
                                        lvRefKPRmk = rsKP.Fields("Remark") & ""
                                        If lvRefKPRmk <> "" Then
                                            lvRefKPRmk = "-" & lvRefKPRmk
                                        End If
                                        If lvMLQty > 1 Then
                                            sCurDirItemName = sCurDirItemName _
                                            & rsKP.Fields("ItemName") _
                                            & "*" _
                                            & lvMLQty _
                                            & lvRefKPRmk & " "

                                        Else
                                            sCurDirItemName = sCurDirItemName _
                                            & rsKP.Fields("ItemName") _
                                            & lvRefKPRmk & " "
                                        End If
                                    Case Else
                                        ' At the first non-child row it steps back one row, so the
                                        ' outer loop's MoveNext lands on that row and prints it
                                        ' normally.
                                        rsKP.MovePrevious()
                                        Exit Do

                                End Select
                            Loop

                            ' The merged child line prints only if at least one child row was
                            ' found.
                            If sCurDirItemName <> "-" Then
                                vsp.AddTable("<200#<3450;", "", "#" & sCurDirItemName & ";")
                            End If

                            ' Only the main row's amount is totalled. Child rows merged above add
                            ' nothing.
                            lvTotAmt = lvTotAmt + ValFS(ldItemAmt)

                            lsItemAmt = ".39"
                        End If
                    End If

NextRow:
                    ' S3 rows jump here, skipping printing and the total.
                    .MoveNext()
                Loop
                lsItemAmt = ".40"
                vsp.DrawLine(mvXLT, vsp.CurrentY, mvXLT + mvWidth, _
                 vsp.CurrentY)
                vsp.FontSize = 12
                vsp.FontBold = False
                vsp.CurrentY = _
                    vsp.CurrentY + 50
                ' Prints the item count, e.g. " <共5項>".
                vsp.Paragraph = _T(" <共", "") & lvCntItem & _T("項>", "")
                ' The total line prints only when msPrintKListTotal is "Y", formatted with
                ' gAmtFmt.
                If msPrintKListTotal = "Y" Then

                    lvColWidth = ">1800#<1600;"
                    lsRemark = _T("合計", "") & ":#" & FormatFS(lvTotAmt, gAmtFmt) _
                    & _T("元", "") & ";"
                    vsp.AddTable(lvColWidth, "", lsRemark)
                End If
                vsp.CurrentX = mvXLT + 50
                vsp.CurrentY = _
                    vsp.CurrentY + 100


                'Print Table Name
                If mvKPAddTblName = "Y" Then
                    vsp.FontSize = miKPListFontSize
                    vsp.FontBold = True
                    vsp.Paragraph = ""
                    lsRemark = "" & pvOrderPID
                    vsp.Paragraph = lsRemark
                End If
                vsp.FontName = "Arial"
                vsp.FontSize = 12
                vsp.TextAlign = TextAlignSettings.vsTextAlignLeftTop


                ' The date line shows the current business date gOPDate for open orders, or the
                ' requested order date.
                If psOrderDate = "" Then
                    vsp.Paragraph = gOPDate & Chr(13) + Chr(10)
                Else
                    vsp.Paragraph = psOrderDate & Chr(13) + Chr(10)
                End If
                ' An optional fixed footer text follows the date.
                If Me.mvKListRemark <> "" Then

                    vsp.FontName = "Arial"
                    vsp.FontSize = 12
                    vsp.FontBold = False
                    vsp.TextAlign = TextAlignSettings.vsTextAlignLeftTop
                    vsp.Paragraph = mvKListRemark
                End If

                '發功能碼 , 會響 10 sec
                '檢查第一行是否要出聲
                vsp.FontBold = False
                ' Unless mvBELL_FLAG is set, a control-font text is written as the last item. The
                ' flag is then set to True before the document closes.
                If Not mvBELL_FLAG Then
                    vsp.FontName = "control"
                    vsp.CtlText = "C"
                End If
                mvBELL_FLAG = True
                vsp.EndDoc()
                ' Restores the box border that was switched off for the ticket table.
                vsp.TableBorder = TableBorderSettings.vsTableBorderBox
            End With
            Print_KList = True
        End With

ExitHere:
        ' Errors raised while leaving are ignored.
        On Error Resume Next
        Exit Function
ErrorHandler:
        ' The routine name plus the step marker, e.g. "Print_KList.22", tells ErrorProc where the
        ' failure happened. The result stays False.
        ErrorProc("Print_KList" & lsItemAmt)
        GoTo ExitHere
        Resume Next
    End Function
End Class
