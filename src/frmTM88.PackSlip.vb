' Prints a pack slip for one order. It either hands off to one of three other print routines,
' chosen from the KP registry settings, or builds the slip itself on the vsp print control. The
' built-in path reads the open order header from ORDERH and then the order lines from ORDERI,
' optionally merged and summed per item. It writes a header, one table row per line, and a footer
' with totals, optional per-department sums, customer details and fixed remarks. The form-level
' flags it reads (mvSortByType, msKPAlertQty, mvPackSumKPTYPE, msPrintPackDS and others) must
' already hold their values. A document opened with StartDoc is either closed with EndDoc or
' discarded by the error exit.
Imports ADODB
Imports bmBase.FitsADODB
Imports bmSuperSearch
Imports bmKeyPad
Imports C1.Win.C1FlexGrid
Imports bmBK
Imports bmRept
Imports bmBK2
Imports bmBK3
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only after the built-in slip is sent with EndDoc; it starts False, so each
    ''' early exit reports failure, and the three delegated routes return whatever their routine
    ''' returns. An empty psOrderTime reprints every open line of the order instead of one order
    ''' round.
    ''' </summary>
    Public Function PrintPack(ByVal psOrderPID As String, ByVal psOrderTime As String, ByVal psPackPrinter As String)
        On Error GoTo PrintPack_Err
        Dim lrs As FitsRS
        Dim lsErr As String = ""
        Dim lsType As String
        Dim i As Integer, j As Integer
        Dim lsAreaName As String
        Dim lsTypeDscp As String = ""
        Dim lrOrderH As ORDERH
        Dim lsPrintBell
        Dim lvAmt, lvPrice, lvPackPrice, lvQty, lvItem, lvTagNo, lvItemName
        Dim lsPaperWidth As String
        Dim lsTableSep As String
        Dim lsData As String
        Dim lvServType
        Dim lvItemType As String
        Dim lcTotalAmt As Decimal
        Dim lvDS, lvItemCap, lvRemark, lvSqlVR
        Dim lsRefKPType As String
        Dim lcQty As Decimal = 0
        Dim ls58mm As String
        Dim ls58mmESC As String
        Dim lcSubPackQty As Decimal = 0
        Dim lsPackPrinter As String
        Dim lcTotalQty As Decimal = 0
        Dim lsAddr As String
        Dim lsTelNo, lsAddr1, lsAddr2
        Dim lsCustName As String
        Dim lsPackRemark As String
        ' lbDocOpen is True only between StartDoc and EndDoc, so the error exit knows whether a
        ' half-built document has to be killed.
        Dim lbDocOpen As Boolean = False

        PrintPack = False
        lsPackPrinter = psPackPrinter
        ls58mm = ""
        ls58mmESC = ""
        ls58mmESC = GetSetting("AP7", "KP", "PrintPackESC", "")
        ls58mm = GetSetting("AP7", "KP", "PrintPack58mm", "")
        ' Routing: 58mm and ESC both Y go to PrintPack58mm, 58mm alone to PrintPack58S1, ESC alone
        ' to PrintPackESC, and neither to the vsp layout below.
        If ls58mm = "Y" Then
            If ls58mmESC = "Y" Then
                PrintPack = PrintPack58mm(psOrderPID, psOrderTime, psPackPrinter)
            Else
                PrintPack = PrintPack58S1(psOrderPID, psOrderTime, psPackPrinter)
            End If
        ElseIf ls58mmESC = "Y" Then
            PrintPack = PrintPackESC(psOrderPID, psOrderTime, psPackPrinter)
        Else
            vsp.Device = lsPackPrinter
            ' NoBell = "Y" sets lsPrintBell True, which later suppresses the control-font "C" sent
            ' at the end of the slip; any other value leaves it False, so the code is printed.
            If GetSetting("AP7", "KP", "NoBell", "") = "Y" Then
                lsPrintBell = True
            Else
                lsPrintBell = False
            End If
            lrOrderH = New ORDERH
            vSQL = " SELECT *"
            vSQL = vSQL & " From ORDERH"
            ' Only open orders (OPDate null) qualify; a missing header logs, shows a message and
            ' returns False before any document is opened.
            vSQL = vSQL & " Where OPDate Is Null"
            vSQL = vSQL & "   AND OrderPID = " & QuotStr(psOrderPID, False)
            lrs = goFC.Execute(vSQL, 0)
            If lrs.EOF = True Then
                lsErr = _T("無法讀取點單資料", "") & psOrderPID
                WriteLog(lsErr)
                frmMsg.ShowMsg(lsErr, "", False)
                Exit Function
            End If
            lrOrderH.AreaNo = lrs("AreaNo")
            lrOrderH.CheckNo = lrs("CheckNo")
            lrOrderH.CustTotal = lrs("CustTotal")
            lrOrderH.OPDate = lrs("OPDate")
            lrOrderH.OrderDate = lrs("OrderDate")
            lrOrderH.OrderPID = lrs("OrderPID")
            lrOrderH.TblName = lrs("TblName")
            lrOrderH.TblNo = lrs("TblNo")
            lrOrderH.TblSeq = lrs("TblSeq")
            lrOrderH.UserID = lrs("UserID")
            lrOrderH.AreaNo = lrs("AreaNo")
            lrOrderH.Remark = "" & lrs("Remark")
            lrOrderH.BillTime = "" & lrs("BillTime")
            lrOrderH.UserID = "" & lrs("UserID")
            vSQL = " SELECT *"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " Where OrderPID = " & QuotStr(psOrderPID, False)
            vSQL = vSQL & "   AND OPDate Is Null"
            If psOrderTime <> "" Then
                vSQL = vSQL & "   AND OrderTime = " & QuotStr(psOrderTime, False)
            End If
            ' Areas numbered 90 or above and orders with table number 0 print every line;
            ' otherwise, e.g. AreaNo 5 with TblNo 12, only lines whose ServType starts with the
            ' prefix text are selected.
            If ValFS(lrOrderH.AreaNo) >= 90 Or ValFS(lrOrderH.TblNo) = 0 Then
            Else
                vSQL = vSQL + "   AND ServType like '" + _T("外", "") + "%' "
            End If
            vSQL = vSQL + "   ORDER BY ListNO"
            ' With sorting by type on, the query built above is replaced by one that merges
            ' identical lines into one row with summed Qty and Amt, ordered through the left join
            ' by the MenuItem item number; the ServType and OrderTime filters are repeated here.
            If mvSortByType = "Y" Then
                vSQL = "Select i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType "
                vSQL = vSQL & " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
                vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
                vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
                vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(psOrderPID, False)
                vSQL = vSQL & "   AND i.OPDate Is Null"
                If ValFS(lrOrderH.AreaNo) >= 90 Or ValFS(lrOrderH.TblNo) = 0 Then
                Else
                    vSQL = vSQL + "   AND ServType like '" + _T("外", "") + "%' "
                End If
                If psOrderTime <> "" Then
                    vSQL = vSQL & "   AND OrderTime = " & QuotStr(psOrderTime, False)
                End If
                vSQL = vSQL + " Group by i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
                vSQL = vSQL + " Order By i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
            End If
            lrs = goFC.Execute(vSQL, 0)
            ' No matching lines is logged with the SQL and returns False, again before StartDoc,
            ' so nothing prints.
            If lrs.EOF = True Then
                lsErr = "SQL:" & vSQL
                WriteLog(lsErr)
                Exit Function
            End If
            ' The area name is the part of the order ID before the first hyphen, e.g. "A12-003"
            ' gives "A12"; it feeds the header, the delivery check and the customer-name lookup.
            lsAreaName = LeftFS(psOrderPID, InStr(psOrderPID, "-") - 1)
            vsp.StartDoc()
            lbDocOpen = True
            With vsp
                .TableSep = "#;"
                .SpaceBefore = 50
                .LineSpacing = 110
                .TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle
                .FontName = "Arial"
                .CurrentX = 500
                .FontSize = 14
                .Paragraph = "  " & _T("<打包單>", "")
                .CurrentX = mvXLT + 200
                .CurrentY = .CurrentY + 100
                .FontBold = True
                .FontSize = 18
                ' Either setting prints only the area name instead of the full order ID.
                If msPrintNoSeqNo = "Y" Or gvHideTimeMark = "P" Then
                    .Paragraph = lsAreaName
                Else
                    .Paragraph = psOrderPID
                End If
                .CurrentX = mvXLT + 50
                .CurrentY = .CurrentY + 100
                .FontBold = False
                .FontSize = 12
                ' Empty psOrderTime prints the reprint label with the current time; otherwise the
                ' first five characters of the order time, e.g. "14:35:20" gives "14:35".
                If psOrderTime = "" Then
                    .CtlText = _T("補印:", "") & "" & FormatFS(Now(), "HH:mm") & "  " & _T("人員:", "") & FixLenLeft(lrOrderH.UserID, 6)
                Else
                    .CtlText = _T("點單:", "") & "" & LeftFS(psOrderTime, 5) & "  " & _T("人員:", "") & FixLenLeft(lrOrderH.UserID, 6)
                End If
                If ValFS(lrOrderH.CustTotal) > 0 Then
                    .Paragraph = "  " & _T("客數:", "") & lrOrderH.CustTotal
                Else
                    .Paragraph = ""
                End If
                '20100121 add
                If lrOrderH.Remark <> "" Then
                    .CurrentY = .CurrentY + 30
                    .FontSize = 14
                    lsData = "  [" & lrOrderH.Remark & "]"
                    .Paragraph = lsData
                End If
                ' The bill time is shown only for this one area name.
                If lsAreaName = "外送+" Then
                    If lrOrderH.BillTime <> "" Then
                        .CurrentY = .CurrentY + 30
                        .FontSize = 14
                        lsData = "  [" & lrOrderH.BillTime & "]"
                        .Paragraph = lsData
                    End If
                End If
                .CurrentY = .CurrentY + 50
                .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, .CurrentY)
                .FontSize = 12
                .LineSpacing = 110
                .SpaceBefore = 70
                .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone
                ' The column spec sets the column order: with the alert setting Y, a centred
                ' 900-wide quantity column comes before a 2700-wide name column; otherwise the
                ' name comes first and the quantity is right-aligned. Each data row below is built
                ' in the same order, with "#" between cells and ";" ending a row, matching
                ' TableSep.
                If msKPAlertQty = "Y" Then
                    lsTableSep = "^900#<2700"
                    lsData = _T("數量#      品名;", "")
                Else
                    lsTableSep = "<2700#>900"
                    lsData = _T("      品名#數量;", "")
                End If
                .AddTable(lsTableSep, "", lsData)
                .FontBold = False
                .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, .CurrentY)
                .CurrentY = .CurrentY + 100
            End With
            lcTotalAmt = 0
            i = 0
            lcSubPackQty = 0
            j = 0
            Dim k As Integer = 0
            While lrs.EOF = False
                lvItemName = "" & lrs("ItemName")
                lvItemType = "" & lrs("ItemType")
                lvQty = ValFS("" & lrs("Qty"))
                lvAmt = ValFS("" & lrs("Amt"))
                lvItemCap = "" & lrs("PriceCap")
                lvRemark = "" & lrs("Remark")
                lsRefKPType = "" & lrs("RefKPType")
                vsp.TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle
                vsp.FontSize = mvPrintPackFontSize
                vsp.FontBold = False
                ' For customer app T2 this line is skipped entirely: it is not numbered, not
                ' counted and its amount stays out of the total.
                If gvCustApp = "T2" Then
                    If lvItemName = "訂單提貨" Then
                        GoTo LoopEnd
                    End If
                End If
                ' i counts printed rows and appears in the footer as the item count.
                i = i + 1
                ' Types A1/AN and T1/TN print in parentheses and add nothing to the portion count;
                ' every other type, including S2/SX, which are indented with " -", adds its
                ' quantity. Example: S1 ×2, A1 ×1, S2 ×2 gives lcSubPackQty 4.
                Select Case lvItemType
                    Case "S1", "SN"
                        lcSubPackQty = lcSubPackQty + lvQty
                    Case "S2", "SX"
                        lvItemName = " -" & lvItemName
                        lcSubPackQty = lcSubPackQty + lvQty
                    Case "A1", "AN"
                        lvItemName = " (" & lvItemName & ")"
                    Case "T1", "TN"
                        lvItemName = " (" & lvItemName & ")"
                    Case Else
                        lcSubPackQty = lcSubPackQty + lvQty
                End Select
                ' j counts DS lines and lines whose remark contains "@"; k counts department-B
                ' lines whose name lacks the given character. Only the first matching test
                ' applies, so a DS line in department B adds to j alone. Both counts print only
                ' when msPrintPackDS is Y.
                If lvItemType = "DS" Then
                    j = j + lvQty
                ElseIf InStr(1, lvRemark, "@") > 0 Then
                    j = j + lvQty
                ElseIf lsRefKPType = "B" And InStr(1, lvItemName, "袋") <= 0 Then
                    k = k + lvQty
                End If
                lsData = ""
                If lvItemCap = "" Then
                    lsData = lsData & lvItemName
                Else
                    lsData = lsData & lvItemName & "-" & lvItemCap
                End If
                '20120619 如果點單時把外帶兩字加入自定項 列印打包時不印
                lvRemark = Replace(lvRemark, _T("外帶", ""), "")
                If lvRemark <> "" Then
                    lsData = lsData & " [" & lvRemark & "]"
                End If
                If msKPAlertQty = "Y" Then
                    lsData = lvQty & "#" & lsData & ";"
                Else
                    lsData = lsData & "#" & lvQty & ";"
                End If
                vsp.AddTable(lsTableSep, "", lsData)

                ' The total adds every printed row's amount, add-ons included, in either sort
                ' mode.
                lcTotalAmt = lcTotalAmt + lvAmt
LoopEnd:
                lrs.MoveNext()
            End While

            With vsp
                .DrawLine(mvXLT, .CurrentY, mvXLT + mvWidth, .CurrentY)
                lcTotalAmt = TrimAmtFS(lcTotalAmt)
                ' TrimAmtFS runs on the total either way; the amount line itself prints only when
                ' msPrintOrderTotal is Y.
                If msPrintOrderTotal = "Y" Then
                    .CurrentY = .CurrentY + 100
                    .FontSize = 14
                    .FontBold = True
                    .TableBorder = VSPrinter8Lib.TableBorderSettings.tbNone
                    .TextAlign = VSPrinter8Lib.TextAlignSettings.taCenterMiddle
                    lsTableSep = ">1800#<1600;"
                    lsData = _T("點單金額:", "") & "#" & FormatFS(lcTotalAmt, gAmtFmt) & ";"
                    .AddTable(lsTableSep, "", lsData, "", "", True)
                End If
                .FontSize = 14
                .FontBold = False
                .CurrentY = .CurrentY + 150
                ' lcSubPackQty is overwritten per department, so after this loop it holds only the
                ' last department's sum.
                If mvPackSumKPTYPE = "Y" Then
                    ' Per-department mode re-queries ORDERI, summing Qty per RefKPType and leaving
                    ' out the same A1/AN/T1/TN types the loop leaves out of the portion count. The
                    ' service-type filter here matches three exact values rather than the prefix
                    ' used for the printed lines.
                    vSQL = " SELECT RefKPTYPE, sum(Qty) as SumQty "
                    vSQL = vSQL & " From ORDERI"
                    vSQL = vSQL & " Where OrderPID = " & QuotStr(psOrderPID, False)
                    vSQL = vSQL & "   AND OPDate Is Null"
                    If psOrderTime <> "" Then
                        vSQL = vSQL & "   AND OrderTime = " & QuotStr(psOrderTime, False)
                    End If
                    vSQL = vSQL & "   AND ItemType <> 'A1' "
                    vSQL = vSQL & "   AND ItemType <> 'AN' "
                    vSQL = vSQL & "   AND ItemType <> 'T1' "
                    vSQL = vSQL & "   AND ItemType <> 'TN' "
                    If ValFS(lrOrderH.AreaNo) >= 90 Or ValFS(lrOrderH.TblNo) = 0 Then
                    Else
                        vSQL = vSQL + "   AND ServType in ( " & QuotStr(_T("外帶", ""), False) + ", " + QuotStr(_T("外賣", ""), False) + ", " + QuotStr(_T("外送", ""), False) + ") "
                    End If
                    vSQL = vSQL + "  Group By RefKPTYPE "
                    lrs = goFC.Execute(vSQL, 0)
                    Dim lvRefKPType As String = ""
                    Dim lsKPTYPE As String = ""
                    While lrs.EOF = False
                        lvRefKPType = "" & lrs("RefKPType")
                        lcSubPackQty = ValFS("" & lrs("SumQTy"))
                        ' When no description exists for the department code, the code followed by
                        ' a suffix text is printed instead.
                        If GetCodeDscp("KPTYPE", lvRefKPType, lsKPTYPE, "", Nothing) = False Then
                            lsKPTYPE = lvRefKPType & _T("部門", "")
                        End If
                        lsData = "  " & lsKPTYPE & " : " & lcSubPackQty & _T("份", "")
                        .Paragraph = lsData
                        lrs.MoveNext()
                    End While
                    .Paragraph = FormatFS(Date.Now(), "YYYY/MM/DD")
                Else
                    ' Without per-department sums, the footer shows the time, the row count i and
                    ' the portion count, e.g. 3 rows holding 4 portions.
                    .Paragraph = FormatFS(Now(), "MM/DD HH:mm") & " <" & _T("項", "") & i & ", " & _T("份數:", "") & lcSubPackQty & "> "
                End If
                If msPrintPackDS = "Y" Then
                    .Paragraph = " <大吸管:" & j & " , 小吸管:" & k & ">"
                End If
                '20131128 add 支援打包時顯示客戶資料
                lsAddr = ""
                ' Customer details print only when the PrintPackAddr parameter exists and reads Y
                ' in any letter case; area 99 always turns them off.
                If goFC.GetParamValue("PrintPackAddr", lsAddr) = False Then
                    lsAddr = "N"
                Else
                    lsAddr = UCase(lsAddr)
                End If
                If ValFS(lrOrderH.AreaNo) = 99 Then
                    lsAddr = "N"
                End If
                If lsAddr = "Y" Then
                    If ValFS(lrOrderH.AreaNo) >= 91 Or LeftFS(lsAreaName, 2) = _T("外送", "") Then
                        lsTelNo = ""
                        lsAddr1 = ""
                        lsAddr2 = ""
                        lsCustName = ""
                        lsPackRemark = ""
                        ' Areas 91 and up look the customer up by the area name, falling back to
                        ' Mobile when Tel1 is empty. A delivery-prefixed area below 91 looks the
                        ' customer up by the number held in the order remark and prints that
                        ' number on the phone line. With no customer row found, the labels still
                        ' print with empty values.
                        If ValFS(lrOrderH.AreaNo) >= 91 Then
                            vSQL = "Select Tel1 , BillAddr1 , BillAddr2, Remark1, Mobile From Cust "
                            vSQL = vSQL & " Where CustName = " & QuotStr(lsAreaName, False)
                            lrs = goFC.Execute(vSQL, 0)
                            If lrs.EOF = False Then
                                lsCustName = lsAreaName
                                lsTelNo = "" & lrs("Tel1")
                                If lsTelNo = "" Then
                                    lsTelNo = "" & lrs("Mobile")
                                End If
                                lsAddr1 = "" & lrs("BillAddr1")
                                lsAddr2 = "" & lrs("BillAddr2")
                                lsPackRemark = "" & lrs("Remark1")
                            End If
                        Else
                            vSQL = "Select CUSTNO, CUSTNAME, Tel1 , BillAddr1 , BillAddr2, Remark1 From Cust "
                            vSQL = vSQL & " Where CustNo = " & QuotStr(lrOrderH.Remark, False)
                            lrs = goFC.Execute(vSQL, 0)
                            If lrs.EOF = False Then
                                lsCustName = "" & lrs("CustName")
                                lsTelNo = "" & lrs("CustNO")
                                lsAddr1 = "" & lrs("BillAddr1")
                                lsAddr2 = "" & lrs("BillAddr2")
                                lsPackRemark = "" & lrs("Remark1")
                            End If
                        End If
                        vsp.Paragraph = "."
                        vsp.Paragraph = _T("客戶", "") & ":" & lsCustName
                        vsp.Paragraph = _T("電話", "") & ":" & lsTelNo
                        vsp.Paragraph = _T("地址", "") & ":" & lsAddr1 & "" & lsAddr2
                        vsp.Paragraph = _T("備註", "") & ":" & lsPackRemark
                    End If
                End If
                .FontSize = 11
                ' Two optional fixed lines printed at the foot of every slip.
                If mvPrintPackRemark1 <> "" Then
                    .Paragraph = " " & mvPrintPackRemark1
                End If
                If mvPrintPackRemark2 <> "" Then
                    .Paragraph = " " & mvPrintPackRemark2
                End If
                .FontBold = False
                If lsPrintBell = False Then
                    .FontSize = 10
                    .FontName = "control"
                    .CtlText = "C"
                End If
                ' Setting the flag here means the control code is sent at most once per call.
                lsPrintBell = True
                .EndDoc()
                ' Cleared right after EndDoc so the exit path does not kill a slip that was
                ' already sent.
                lbDocOpen = False
            End With
            PrintPack = True
        End If
PrintPack_End:
        On Error Resume Next
        ' On the error path, a document still open is discarded so no partial slip prints; further
        ' errors here are ignored.
        If lbDocOpen Then vsp.KillDoc()
        Exit Function
PrintPack_Err:
        ' ErrorProc receives the routine name, and execution resumes at the exit block with the
        ' return value as last set.
        Call ErrorProc("PrintPack")
        Resume PrintPack_End
        Resume Next
    End Function

End Class
