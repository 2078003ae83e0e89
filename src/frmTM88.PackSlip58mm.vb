' Prints a pack slip for one open order on the printer named by psPackPrinter through the vsp
' control, and returns True only after the document has been ended. PrintPack58S1 reads the order
' header first and then the order's open item lines, which can be limited to one OrderTime batch.
' It lays those lines out as a two-column table of names and quantities. A footer follows: either
' an item and portion count or per-RefKPType totals, then optional customer details and configured
' remark lines. Every query is built in the shared vSQL string and run through goFC.Execute, and
' the layout depends on form-level flags such as msKPAlertQty, mvSortByType and mvPackSumKPTYPE.
Imports VSPrinter8Lib

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    Public Function PrintPack58S1(psOrderPID As String, psOrderTime As String, psPackPrinter As String) As Object
        Dim rs As FitsRS
        Dim lsLog As String = ""
        Dim lsPrinter As Object
        Dim sTmp As String = ""
        Dim lsPackAddr As String
        ' Any runtime error jumps to ErrorP, which calls ErrorProc and resumes at Leave1, so a
        ' failure part-way through still returns False.
        On Error GoTo ErrorP


        ' The result stays False on every early exit and becomes True only after EndDoc succeeds.
        PrintPack58S1 = False

        Dim shCoverPrinted As Object
        Dim lsTmp As Object

        Dim lvOrderH As ORDERH
        Dim lvItemAmt, lvItemName, lvItemType, lvItemQty, lvPriceCap, lvItemRemark, lvRName, lvSumKPTYPEAMT As Object
        Dim lvItemSeq, lvOrderAmt As Object
        Dim lvRCount, lsKPName As String

        lsPrinter = psPackPrinter
        ' The output device is switched before StartDoc so that the whole slip goes to the pack
        ' printer.
        vsp.Device = lsPrinter

        ' GetSetting reads the AP7/KP/NoBell registry value. "Y" suppresses the trailing
        ' control-font "C" written near the end.
        If GetSetting("AP7", "KP", "NoBell", "") = "Y" Then
            shCoverPrinted = True
        Else
            shCoverPrinted = False
        End If


        lvOrderH = New ORDERH

        ' Only a header with a null OPDate qualifies. If none exists, the slip is not started, and
        ' the problem is logged and shown to the user.
        vSQL = " SELECT *"
        vSQL += " From ORDERH"
        vSQL += " Where OPDate Is Null"
        vSQL += "   AND OrderPID = " & QuotStr(psOrderPID)
        rs = goFC.Execute(vSQL, 0)

        If rs.EOF Then
            lsLog = _T("無法讀取點單資料") & psOrderPID
            WriteLog(lsLog)
            frmMsg.ShowMsg(lsLog)
            GoTo Leave1
        Else

            lvOrderH.AreaNo = rs("AreaNo")
            lvOrderH.CheckNo = rs("CheckNo")
            lvOrderH.CustTotal = rs("CustTotal")
            lvOrderH.OPDate = rs("OPDate")
            lvOrderH.OrderDate = rs("OrderDate")
            lvOrderH.OrderPID = rs("OrderPID")
            lvOrderH.TblName = rs("TblName")
            lvOrderH.TblNo = CInt(rs("TblNo"))
            lvOrderH.TblSeq = CInt(rs("TblSeq"))
            lvOrderH.UserID = rs("UserID")
            lvOrderH.AreaNo = CInt(rs("AreaNo"))
            lvOrderH.Remark = rs("Remark") & ""
            lvOrderH.BillTime = rs("BillTime") & ""
            lvOrderH.UserID = rs("UserID") & ""

            vSQL = " SELECT *"
            vSQL += " From ORDERI"
            vSQL += " Where OrderPID = " & QuotStr(psOrderPID)
            vSQL += "   AND OPDate Is Null"
            ' An empty psOrderTime drops the OrderTime filter, so every open line of the order is
            ' printed.
            If psOrderTime <> "" Then
                vSQL += "   AND OrderTime = " & QuotStr(psOrderTime)
            End If
            ' Area numbers of 90 and above, or table 0, take all lines. For any other table, only
            ' lines whose ServType starts with the _T("外") prefix are kept; for example, AreaNo 5
            ' with TblNo 12 adds the filter.
            If ValFS(lvOrderH.AreaNo) >= 90 Or ValFS(lvOrderH.TblNo) = 0 Then
            Else
                vSQL += "   AND ServType like '" & _T("外") & "%' "
            End If
            vSQL += "   ORDER BY ListNO"

            ' With sort-by-type on, the query is replaced completely. Identical lines are grouped
            ' with Qty and Amt summed, and they are ordered by store, type and menu ItemNo instead
            ' of ListNO.
            If mvSortByType = "Y" Then
                vSQL = "Select i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType "
                vSQL += " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt "
                vSQL += " From ORDERI i Left Join MenuItem mi "
                vSQL += "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
                vSQL += " WHERE i.OrderPID = " & QuotStr(psOrderPID)
                vSQL += "   AND i.OPDate Is Null"
                If ValFS(lvOrderH.AreaNo) >= 90 Or ValFS(lvOrderH.TblNo) = 0 Then
                Else
                    vSQL += "   AND ServType like '" & _T("外") & "%' "
                End If
                If psOrderTime <> "" Then
                    vSQL += "   AND OrderTime = " & QuotStr(psOrderTime)
                End If
                vSQL += " Group by i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
                vSQL += " Order By i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
            End If

            rs = goFC.Execute(vSQL, 0)

            ' If no item lines match, only the SQL is logged and False is returned. StartDoc has
            ' not run yet, so no empty slip is produced.
            If rs.EOF Then
                lsLog = "SQL:" & vSQL
                WriteLog(lsLog)
                GoTo Leave1
            End If

            ' sTmp keeps the part of the order ID before the first "-"; for example, "A12-3" gives
            ' "A12". It is reused as the short heading and later as a customer name.
            sTmp = LeftFS(psOrderPID, InStr(psOrderPID, "-") - 1)

            vsp.StartDoc()
            With vsp
                .TableSep = "#;"
                .SpaceBefore = 50
                .LineSpacing = 110
                .TextAlign = TextAlignSettings.taCenterMiddle
                .FontName = "Arial"
                .CurrentX = 500
                .FontSize = 14
                .Paragraph = "  " & _T("<打包單>")
                .CurrentX = mvXLT + 200
                .CurrentY = .CurrentY + 100
                .FontBold = True
                .FontSize = 10
                ' Either flag prints only that prefix instead of the full order ID.
                If msPrintNoSeqNo = "Y" Or gvHideTimeMark = "P" Then
                    .Paragraph = sTmp
                Else
                    .Paragraph = psOrderPID
                End If

                .CurrentX = mvXLT + 50
                .CurrentY = .CurrentY + 100
                .FontBold = False
                ' With no order time, the line shows the current time as a reprint stamp.
                ' Otherwise it shows the first five characters of the order time, so "14:05:33"
                ' becomes "14:05".
                If psOrderTime = "" Then
                    .CtlText = _T("補印:") & "" & FormatFS(Now(), "HH:mm") & "  " & _T("人員:") & FixLenLeft(lvOrderH.UserID, 6)
                Else
                    .CtlText = _T("點單:") & "" & LeftFS(psOrderTime, 5) & "  " & _T("人員:") & FixLenLeft(lvOrderH.UserID, 6)
                End If

                If ValFS(lvOrderH.CustTotal) > 0 Then
                    .Paragraph = "  " & _T("客數:") & CStr(lvOrderH.CustTotal)
                Else
                    .Paragraph = ""
                End If

                ' Remark takes precedence over BillTime, so at most one bracketed line is printed.
                If lvOrderH.Remark <> "" Then
                    .CurrentY = .CurrentY + 30
                    lvRName = "  [" & lvOrderH.Remark & "]"
                    .Paragraph = lvRName
                ElseIf lvOrderH.BillTime <> "" Then
                    .CurrentY = .CurrentY + 30
                    lvRName = "  [" & lvOrderH.BillTime & "]"
                    .Paragraph = lvRName
                End If

                .CurrentY = .CurrentY + 50

                .DrawLine(mvXLT, .CurrentY, 2800, .CurrentY)
                .LineSpacing = 110
                .SpaceBefore = 70
                .TableBorder = TableBorderSettings.tbNone
                ' The column order follows msKPAlertQty, with the quantity first or last. Each
                ' format gives two columns of 675 and 2025 whose alignment markers match their
                ' widths. Item rows reuse lsTmp, so they line up with this header.
                If msKPAlertQty = "Y" Then
                    lsTmp = "^675#<2025"
                    lvRName = _T("數量#      品名;")
                Else
                    lsTmp = "<2025#>675"
                    lvRName = _T("      品名#數量;")
                End If
                .AddTable(lsTmp, "", lvRName)
                .FontBold = False

                .DrawLine(mvXLT, .CurrentY, 2800, .CurrentY)
                .CurrentY = .CurrentY + 20
            End With

            lvOrderAmt = 0
            lvItemSeq = 0
            lvSumKPTYPEAMT = 0
            ' Every row adds to the item count lvItemSeq and the amount total. Only non-A/T types
            ' add their quantity to lvSumKPTYPEAMT.
            Do While Not rs.EOF
                lvItemName = rs("ItemName") & ""
                lvItemType = rs("ItemType") & ""
                lvItemQty = ValFS(rs("Qty") & "")
                lvItemAmt = ValFS(rs("Amt") & "")
                lvPriceCap = rs("PriceCap") & ""
                lvItemRemark = rs("Remark") & ""
                vsp.TextAlign = TextAlignSettings.taCenterMiddle
                vsp.FontSize = 10
                vsp.FontBold = False


                lvItemSeq = lvItemSeq + 1
                ' S2/SX rows get a " -" indent, and A1/AN/T1/TN rows are wrapped in parentheses
                ' and not counted. For example, S1 with quantity 2, then A1 with 1, then S2 with 1
                ' gives lvItemSeq 3 and lvSumKPTYPEAMT 3.
                Select Case lvItemType
                    Case "S1", "SN"
                        lvSumKPTYPEAMT = lvSumKPTYPEAMT + lvItemQty
                    Case "S2", "SX"
                        lvItemName = " -" & lvItemName
                        lvSumKPTYPEAMT = lvSumKPTYPEAMT + lvItemQty
                    Case "A1", "AN", "T1", "TN"
                        lvItemName = " (" & lvItemName & ")"
                    Case Else
                        lvSumKPTYPEAMT = lvSumKPTYPEAMT + lvItemQty
                End Select

                lvRName = ""

                If lvPriceCap = "" Then
                    lvRName = lvRName & lvItemName
                Else
                    lvRName = lvRName & lvItemName & "-" & lvPriceCap
                End If

                ' That text is stripped from the remark before a non-empty remark is appended in
                ' brackets.
                lvItemRemark = Replace(lvItemRemark, _T("外帶"), "")
                If lvItemRemark <> "" Then
                    lvRName = lvRName & " [" & lvItemRemark & "]"
                End If

                ' Rows follow the "#" column and ";" row separators set in TableSep. A quantity of
                ' 2 for "X" with PriceCap "L" gives "2#X-L;" or "X-L#2;".
                If msKPAlertQty = "Y" Then
                    lvRName = lvItemQty & "#" & lvRName & ";"
                Else
                    lvRName = lvRName & "#" & lvItemQty & ";"
                End If

                vsp.AddTable(lsTmp, "", lvRName)

                lvOrderAmt = lvOrderAmt + lvItemAmt
                rs.MoveNext()
            Loop
            vsp.DrawLine(mvXLT, vsp.CurrentY, 2800, vsp.CurrentY)

            lvOrderAmt = TrimAmtFS(lvOrderAmt)

            ' The order total row prints only when msPrintOrderTotal is "Y". It uses its own
            ' two-column format, with the label right-aligned and the amount left-aligned.
            If msPrintOrderTotal = "Y" Then
                vsp.CurrentY = vsp.CurrentY + 100
                vsp.FontSize = 10
                vsp.FontBold = True
                vsp.TableBorder = TableBorderSettings.tbNone
                vsp.TextAlign = TextAlignSettings.taCenterMiddle
                lsTmp = ">1350#<1200;"
                lvRName = _T("點單金額:") & "#" & FormatFS(lvOrderAmt, gAmtFmt) & "" & ";"
                vsp.AddTable(lsTmp, "", lvRName, , , True)
            End If


            vsp.FontSize = 10
            vsp.FontBold = False
            vsp.CurrentY = vsp.CurrentY + 150

            ' When on, this replaces the single count footer with one line per RefKPType. Each
            ' line takes its quantity from a new grouped query that excludes the same four A/T
            ' item types as the loop.
            If mvPackSumKPTYPE = "Y" Then

                vSQL = " SELECT RefKPTYPE, sum(Qty) as SumQty "
                vSQL += " From ORDERI"
                vSQL += " Where OrderPID = " & QuotStr(psOrderPID)
                vSQL += "   AND OPDate Is Null"
                If psOrderTime <> "" Then
                    vSQL += "   AND OrderTime = " & QuotStr(psOrderTime)
                End If
                vSQL += "   AND ItemType <> 'A1' "
                vSQL += "   AND ItemType <> 'AN' "
                vSQL += "   AND ItemType <> 'T1' "
                vSQL += "   AND ItemType <> 'TN' "
                ' This branch matches ServType against three exact values, not the prefix used by
                ' the item queries.
                If ValFS(lvOrderH.AreaNo) >= 90 Or ValFS(lvOrderH.TblNo) = 0 Then
                Else
                    vSQL += "   AND ServType in ( " & QuotStr(_T("外帶")) & ", " & QuotStr(_T("外賣")) & ", " & QuotStr(_T("外送")) & ") "
                End If
                vSQL += "  Group By RefKPTYPE "
                rs = goFC.Execute(vSQL, 0)

                lvRCount = ""
                lsKPName = ""
                Do While Not rs.EOF
                    lvRCount = rs("RefKPType") & ""
                    lvSumKPTYPEAMT = ValFS(rs("SumQTy") & "")
                    ' If GetCodeDscp finds no description, the label falls back to the code joined
                    ' with the _T("部門") suffix.
                    If GetCodeDscp("KPTYPE", lvRCount, lsKPName) = False Then
                        lsKPName = lvRCount & _T("部門")
                    End If
                    lvRName = "  " & lsKPName & " : " & CStr(lvSumKPTYPEAMT) & _T("份")
                    vsp.Paragraph = lvRName
                    rs.MoveNext()
                Loop
                vsp.Paragraph = FormatFS(Date.Now, "YYYY/MM/DD")
            Else
                With vsp
                    ' The footer shows the current time, the number of rows printed and the
                    ' quantity summed in the loop.
                    .Paragraph = FormatFS(Now(), "MM/DD HH:mm") & " <" & _T("項") & CStr(lvItemSeq) & ", " & _T("份數:") & CStr(lvSumKPTYPEAMT) & "> "
                End With
            End If

            lsPackAddr = ""
            ' A missing PrintPackAddr parameter means "N". A present value is upper-cased, so "y"
            ' also enables the address block.
            If Not goFC.GetParamValue("PrintPackAddr", lsPackAddr) Then
                lsPackAddr = "N"
            Else
                lsPackAddr = UCase(lsPackAddr)
            End If

            ' Area 99 never prints the address block, whatever the parameter says.
            If ValFS(lvOrderH.AreaNo) = 99 Then
                lsPackAddr = "N"
            End If


            If lsPackAddr = "Y" Then
                ' The block prints for areas 91 and above, or when the first two characters of the
                ' order ID prefix equal _T("外送").
                If ValFS(lvOrderH.AreaNo) >= 91 Or LeftFS(sTmp, 2) = _T("外送") Then
                    Dim tTel, tAddr1, tAddr2, tRemark, tCustName
                    tTel = ""
                    tAddr1 = ""
                    tAddr2 = ""
                    tCustName = ""
                    tRemark = ""
                    ' For areas 91 and above, the customer is found by name using the order ID
                    ' prefix, and the phone falls back to Mobile when Tel1 is empty. Otherwise the
                    ' lookup uses CustNo equal to the order remark.
                    If ValFS(lvOrderH.AreaNo) >= 91 Then
                        vSQL = "Select Tel1 , BillAddr1 , BillAddr2, Remark1, Mobile From Cust "
                        vSQL = vSQL & " Where CustName = " & QuotStr(sTmp)

                        rs = goFC.Execute(vSQL, 0)
                        If Not rs.EOF Then
                            tCustName = sTmp
                            tTel = rs("Tel1") & ""
                            If tTel = "" Then
                                tTel = rs("Mobile") & ""
                            End If
                            tAddr1 = rs("BillAddr1") & ""
                            tAddr2 = rs("BillAddr2") & ""
                            tRemark = rs("Remark1") & ""
                        End If
                    Else
                        vSQL = "Select CUSTNO, CUSTNAME, Tel1 , BillAddr1 , BillAddr2, Remark1 From Cust "
                        vSQL = vSQL & " Where CustNo = " & QuotStr(lvOrderH.Remark)

                        rs = goFC.Execute(vSQL, 0)
                        If Not rs.EOF Then
                            tCustName = rs("CustName") & ""
                            tTel = rs("CustNO") & ""
                            tAddr1 = rs("BillAddr1") & ""
                            tAddr2 = rs("BillAddr2") & ""
                            tRemark = rs("Remark1") & ""
                        End If
                    End If
                    ' These lines print even if no customer row was found, with every field left
                    ' empty.
                    vsp.Paragraph = "."
                    vsp.Paragraph = _T("客戶") & ":" & tCustName
                    vsp.Paragraph = _T("電話") & ":" & tTel
                    vsp.Paragraph = _T("地址") & ":" & tAddr1 & "" & tAddr2
                    vsp.Paragraph = _T("備註") & ":" & tRemark
                End If
            End If

            vsp.FontSize = 10
            ' Each configured remark line prints only when non-empty.
            If mvPrintPackRemark1 <> "" Then
                vsp.Paragraph = " " & mvPrintPackRemark1
            End If
            If mvPrintPackRemark2 <> "" Then
                vsp.Paragraph = " " & mvPrintPackRemark2
            End If
            vsp.FontBold = False
            ' Unless NoBell is "Y", a "C" is written in the "control" font just before the
            ' document ends.
            If shCoverPrinted = False Then
                vsp.FontSize = 10
                vsp.FontName = "control"
                vsp.CtlText = "C"
            End If
            shCoverPrinted = True
            vsp.EndDoc()
            PrintPack58S1 = True
        End If
Leave1:
        On Error Resume Next
        Exit Function
ErrorP:
        ErrorProc("PrintPack58S1")
        Resume Leave1
        Resume Next
    End Function
End Class
