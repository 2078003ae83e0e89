' Prints a packing slip for one order on a receipt printer by sending ESC/POS control sequences
' and text over a connection opened with EP_Open. PrintPack58mm reads the order header from ORDERH
' and then the open item lines from ORDERI, which can be grouped and joined to MenuItem. It prints
' a header, one line per item with its remark, then a portion count or per-department counts, an
' optional subtotal, a customer block for delivery orders, footer remarks and the date, and
' finally cuts the paper. All output goes through EP_Put on the same socket, and every exit passes
' EXIT_FUNC, which closes the connection. Form and global fields such as mvSortByType,
' mvPackSumKPTYPE, msKPAlertQty and msPrintOrderTotal choose the variants.
Option Strict Off
Option Explicit On
Imports C1.Win.C1FlexGrid


Imports System.Math
Imports System.Drawing.Printing
Imports VB = Microsoft.VisualBasic
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    'Escape Printer command


    Public Function PrintPack58mm(ByVal psOrderPID As String, ByVal psOrderTime As String, ByVal psPackPrinter As String) As Boolean
        ' A runtime error jumps to EDP_ERR, which logs it and goes on to EXIT_FUNC, so the printer
        ' connection is still closed and the current result is returned.
        On Error GoTo EDP_ERR
        Dim mvRTVal As Boolean
        Dim mvEPSock As IntPtr
        Dim rsOrder As FitsRS
        Dim vSendStr, mvEscP_DH As String
        Dim mvMsg As String

        ' The result stays False unless the code reaches the paper cut. Early exits (no
        ' connection, no header row, no item rows) all return False.
        mvRTVal = False
        ' EP_Open fills mvEPSock by reference. If it fails, only a message is shown, nothing is
        ' printed and control falls through to EXIT_FUNC.
        If EP_Open(psPackPrinter, mvEPSock, 9600, 0) = False Then
            mvMsg = _T("無法連接出單機", "") & ":" & psPackPrinter
            frmMsg.ShowMsg(mvMsg, "", False)
        Else
            ' GetSetting reads the NoBell value under AP7\KP from the registry. Either "Y" there
            ' or the printer name CPrinter sets mvBELL_FLAG; this method does not read that flag
            ' again.
            If GetSetting("AP7", "KP", "NoBell", "") = "Y" Then
                mvBELL_FLAG = True
            Else
                If psPackPrinter = "CPrinter" Then
                    mvBELL_FLAG = True
                Else
                    mvBELL_FLAG = False
                End If
            End If

            DoEvents()
            'Job Header
            Dim rH As New ORDERH
            ' vOrderPID holds the same value as psOrderPID as an Object. The header and department
            ' queries quote vOrderPID, and the item queries quote psOrderPID.
            Dim vOrderPID As Object = psOrderPID
            With rH
                vSQL = " SELECT *"
                vSQL = vSQL & " From ORDERH"
                vSQL = vSQL & " Where OrderPID = " & QuotStr(vOrderPID, False)
                ' Only rows with a null OPDate are read. Every ORDERI query below repeats this
                ' filter.
                vSQL = vSQL & "   AND OPDate Is Null"
                rsOrder = goFC.Execute(vSQL, 0)
                ' If there is no header row, a message is shown and nothing is sent to the
                ' printer.
                If rsOrder.EOF Then
                    mvMsg = _T("無法讀取點單資料", "") & vOrderPID
                    frmMsg.ShowMsg(mvMsg, "", False)
                Else

                    .AreaNo = rsOrder("AreaNo")
                    .CheckNo = rsOrder("CheckNo")
                    .CustTotal = rsOrder("CustTotal")
                    .OPDate = rsOrder("OPDate")
                    .OrderDate = rsOrder("OrderDate")
                    .OrderPID = rsOrder("OrderPID")
                    .TblName = rsOrder("TblName")
                    .TblNo = rsOrder("TblNo")
                    .TblSeq = rsOrder("TblSeq")
                    .UserID = rsOrder("UserID")
                    .AreaNo = rsOrder("AreaNo")
                    ' Appending "" turns a database null into an empty string, so the later <> ""
                    ' tests on Remark and BillTime also work for null columns.
                    .Remark = rsOrder("Remark") & ""
                    .BillTime = rsOrder("BillTime") & ""


                    ''Job Item
                    vSQL = " SELECT *"
                    vSQL = vSQL & " From ORDERI"
                    vSQL = vSQL & " Where OrderPID = " & QuotStr(psOrderPID, False)
                    vSQL = vSQL & "   AND OPDate Is Null"
                    ' An empty psOrderTime selects all open items of the order. A value limits the
                    ' slip to items with that OrderTime.
                    If psOrderTime <> "" Then
                        vSQL = vSQL & "   AND OrderTime = " & QuotStr(psOrderTime, False)
                    End If
                    '2013/10/23 
                    If ValFS(.AreaNo) >= 90 Or ValFS(.TblNo) = 0 Then
                    Else
                        ' This is reached only when AreaNo is below 90 and TblNo is not 0. Then
                        ' only items whose ServType is one of the three takeaway or delivery
                        ' labels print. For example, AreaNo 3 with TblNo 12 is filtered, but
                        ' AreaNo 95 prints every item.
                        vSQL = vSQL & "   AND ServType in ( " & QuotStr(_T("外帶", ""), False) & ", " & QuotStr(_T("外賣", ""), False) & ", " & QuotStr(_T("外送", ""), False) & ") "
                    End If
                    vSQL = vSQL & "   ORDER BY ListNO"

                    ' When mvSortByType is "Y", the query built above is replaced. Rows that match
                    ' on every grouped column merge into one line with summed Qty and Amt. They
                    ' are ordered by store, type and menu item number instead of ListNo. The same
                    ' OPDate, ServType and OrderTime filters are applied again.
                    If mvSortByType = "Y" Then
                        vSQL = "Select i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType "
                        vSQL = vSQL & " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt , Min(i.ListNo) as ListNo "
                        vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
                        ' The left join keeps order items that have no MenuItem row with the same
                        ' TypeNo and ItemName. Their ItemNo is null, but they still print.
                        vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
                        vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(psOrderPID, False)
                        vSQL = vSQL & "   AND i.OPDate Is Null"
                        If ValFS(.AreaNo) >= 90 Or ValFS(.TblNo) = 0 Then
                        Else
                            vSQL = vSQL & "   AND ServType in ( " & QuotStr(_T("外帶", ""), False) & ", " & QuotStr(_T("外賣", ""), False) & ", " & QuotStr(_T("外送", ""), False) & ") "
                        End If
                        If psOrderTime <> "" Then
                            vSQL = vSQL & "   AND OrderTime = " & QuotStr(psOrderTime, False)
                        End If
                        vSQL = vSQL & " Group by i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
                        vSQL = vSQL & " Order By i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
                    End If
                    rsOrder = goFC.Execute(vSQL, 0)
                    ' If no item matches, the method ends without printing, even though the header
                    ' was found, and the result stays False.
                    If rsOrder.EOF Then
                        GoTo EXIT_FUNC
                    End If


                    ' ESC @ resets the printer. The half-second pause and DoEvents come before the
                    ' next command is sent.
                    vSendStr = Chr(27) & "@"
                    EP_Put(psPackPrinter, mvEPSock, vSendStr)
                    Call Pause(0.5)
                    DoEvents()
                    ' ESC a 0 selects left alignment.
                    vSendStr = Chr(27) & "a" & Chr(0)
                    EP_Put(psPackPrinter, mvEPSock, vSendStr)

                    ' ESC ! "0" (byte 48) sets double height and double width for single-byte
                    ' text, and FS ! 12 does the same for double-byte characters. The title and
                    ' table lines therefore print large.
                    vSendStr = Chr(27) & "!0"
                    EP_Put(psPackPrinter, mvEPSock, vSendStr) 'CAPTION SIZE
                    vSendStr = Chr(28) & "!" & Chr(12)
                    EP_Put(psPackPrinter, mvEPSock, vSendStr) 'CAPTION SIZE

                    vSendStr = _T("  <打包單>   ", "")
                    EP_Put(psPackPrinter, mvEPSock, vSendStr & vbNewLine & vbNewLine)
                    ' Print Table Info
                    If msPrintNoSeqNo = "Y" Or gvHideTimeMark = "P" Then
                        ' The table sequence number is left out when msPrintNoSeqNo is "Y" or
                        ' gvHideTimeMark is "P".
                        vSendStr = "  " & .TblName
                    Else
                        vSendStr = "  " & .TblName & " - " & .TblSeq
                    End If
                    EP_Put(psPackPrinter, mvEPSock, vSendStr & vbNewLine & vbNewLine)
                    ' BillTime takes priority. Remark is printed in brackets only when BillTime is
                    ' empty, so at most one of the two appears.
                    If .BillTime <> "" Then
                        vSendStr = "  [" & .BillTime & "]"
                        EP_Put(psPackPrinter, mvEPSock, vSendStr & vbNewLine)
                    Else
                        If .Remark <> "" Then
                            vSendStr = "  [" & .Remark & "]"
                            EP_Put(psPackPrinter, mvEPSock, vSendStr & vbNewLine)
                        End If
                    End If
                    'Back to normal
                    vSendStr = Chr(27) & "!" & Chr(0)
                    ' ESC ! 0 and FS ! 0 return both character sets to normal size. Without this
                    ' reset, the large size would carry into the body lines.
                    EP_Put(psPackPrinter, mvEPSock, vSendStr)
                    vSendStr = Chr(28) & "!" & Chr(0)
                    EP_Put(psPackPrinter, mvEPSock, vSendStr)

                    vSendStr = vbNewLine
                    EP_Put(psPackPrinter, mvEPSock, vSendStr)

                    EP_SetSpace(psPackPrinter, mvEPSock)


                    ' The order time is passed through LeftFS with a length of 5 before printing.
                    vSendStr = _T("點單時間:", "") & LeftFS(psOrderTime, 5)
                    EP_Put(psPackPrinter, mvEPSock, vSendStr & vbNewLine)

                    ' In both item layouts below, the widths passed add up to 26 columns: 22 + 4,
                    ' or 3 + 1 + 22.
                    vSendStr = "----------------------------"
                    EP_Put(psPackPrinter, mvEPSock, vSendStr & vbNewLine)

                    ' When the EscP_DH registry value is "Y", item lines print double height: ESC
                    ' ! 16 for single-byte text and FS ! 8 for double-byte. Normal size is
                    ' restored after the loop.
                    mvEscP_DH = GetSetting("AP7", "KP", "EscP_DH", "")
                    If mvEscP_DH = "Y" Then
                        vSendStr = Chr(27) & "!" & Chr(16)
                        EP_Put(psPackPrinter, mvEPSock, vSendStr)
                        vSendStr = Chr(28) & "!" & Chr(8)
                        EP_Put(psPackPrinter, mvEPSock, vSendStr)
                    End If

                    Dim vListNo, vRemark
                    Dim vItemName, vItemType
                    Dim vQty, vAmt, vTotQty, vSumAmt
                    Dim vPriceCap
                    Dim LineCount
                    vSumAmt = 0
                    LineCount = 0
                    vTotQty = 0
                    Dim vStr
                    Dim vRefKPType, vDscp As String

                    While Not rsOrder.EOF

                        ' Each field has "" appended before ValFS, so null columns reach ValFS as
                        ' empty strings.
                        vListNo = ValFS(rsOrder("ListNo") & "")
                        vItemName = rsOrder("ItemName") & ""
                        vItemType = rsOrder("ItemType") & ""
                        vQty = ValFS(rsOrder("Qty") & "")
                        vAmt = ValFS(rsOrder("Amt") & "")
                        vPriceCap = rsOrder("PriceCap") & ""
                        vRemark = rsOrder("Remark") & ""
                        LineCount = LineCount + 1
                        ' vTotQty counts portions. Set items (S1/SN, S2/SX) and plain
                        ' items add their Qty. Add-ons (A1/AN) and T1/TN lines are shown in
                        ' brackets but not counted. For example, 2 noodles, 1 set component and 1
                        ' add-on give 3.
                        Select Case vItemType
                            Case "S1", "SN"
                                vTotQty = vTotQty + vQty
                            Case "S2", "SX"
                                ' Set components (S2/SX) get a " -" prefix so they print under
                                ' their set line.
                                vItemName = " -" & vItemName
                                vTotQty = vTotQty + vQty
                            Case "A1", "AN"
                                vItemName = " (" & vItemName & ")"
                            Case "T1", "TN"
                                vItemName = " (" & vItemName & ")"
                            Case Else
                                vTotQty = vTotQty + vQty
                        End Select

                        vStr = ""
                        ' A non-empty PriceCap is joined after a dash. For example, item "Noodle"
                        ' with cap "L" prints as "Noodle-L".
                        If vPriceCap = "" Then
                            vStr = vItemName
                        Else
                            vStr = vItemName & "-" & vPriceCap & ""
                        End If
                        ' With msKPAlertQty "Y", the quantity comes first (width 3), then a space
                        ' and the name (width 22). Otherwise the name (width 22) is followed by
                        ' the quantity (width 4).
                        If msKPAlertQty = "Y" Then
                            vSendStr = FixLenRight(vQty, 3)
                            vSendStr = vSendStr & " " & FixLenLeft(vStr, 22)
                        Else
                            vSendStr = vStr
                            vSendStr = FixLenLeft(vSendStr, 22)
                            vSendStr = vSendStr & FixLenRight(vQty, 4)
                        End If
                        EP_Put(psPackPrinter, mvEPSock, vSendStr & vbNewLine)

                        ' The takeaway label is removed from the remark, so a remark that held
                        ' only that label becomes empty and prints no line.
                        vRemark = Replace(vRemark, _T("外帶", ""), "")


                        If vRemark <> "" Then
                            vSendStr = "    *" & vRemark
                            EP_Put(psPackPrinter, mvEPSock, vSendStr & vbNewLine)
                        End If
                        ' vSumAmt adds Amt for every row, including add-on and T1/TN rows that
                        ' vTotQty does not count.
                        vSumAmt = vSumAmt + vAmt
                        rsOrder.MoveNext()
                    End While

                    'Back to normal
                    vSendStr = Chr(27) & "!" & Chr(0)
                    EP_Put(psPackPrinter, mvEPSock, vSendStr)
                    vSendStr = Chr(28) & "!" & Chr(0)
                    EP_Put(psPackPrinter, mvEPSock, vSendStr)
                    vSendStr = "----------------------------"
                    EP_Put(psPackPrinter, mvEPSock, vSendStr & vbNewLine)

                    ' Rounding applies only with the "#,##0" amount format. gvCalAmtMode "2"
                    ' rounds half up (123.5 gives 124). Any other mode truncates (123.9 gives
                    ' 123).
                    If gAmtFmt = "#,##0" Then
                        If gvCalAmtMode = "2" Then
                            vSumAmt = Int(vSumAmt + 0.5)
                        Else
                            vSumAmt = Int(vSumAmt)
                        End If
                    End If
                    ' ESC ! 32 and FS ! 4 set double width for the count lines.
                    vSendStr = Chr(27) & "!" & Chr(32)
                    EP_Put(psPackPrinter, mvEPSock, vSendStr)
                    vSendStr = Chr(28) & "!" & Chr(4)
                    EP_Put(psPackPrinter, mvEPSock, vSendStr)
                    ' The per-department totals use their own query. It excludes A1/AN/T1/TN and
                    ' applies the same ServType rule, so its sums match the loop's count.
                    If mvPackSumKPTYPE = "Y" Then
                        vSQL = " SELECT RefKPTYPE, sum(Qty) as SumQty "
                        vSQL = vSQL & " From ORDERI"
                        vSQL = vSQL & " Where OrderPID = " & QuotStr(vOrderPID, False)
                        vSQL = vSQL & "   AND OPDate Is Null"
                        If psOrderTime <> "" Then
                            vSQL = vSQL & "   AND OrderTime = " & QuotStr(psOrderTime, False)
                        End If
                        vSQL = vSQL & "   AND ItemType <> 'A1' "
                        vSQL = vSQL & "   AND ItemType <> 'AN' "
                        vSQL = vSQL & "   AND ItemType <> 'T1' "
                        vSQL = vSQL & "   AND ItemType <> 'TN' "
                        If ValFS(.AreaNo) >= 90 Or ValFS(.TblNo) = 0 Then
                        Else
                            vSQL = vSQL & "   AND ServType in ( " & QuotStr(_T("外帶", ""), False) & " , " & QuotStr(_T("外賣", ""), False) & " , " & QuotStr(_T("外送", ""), False) & " )"
                        End If
                        vSQL = vSQL & "  Group By RefKPTYPE "
                        rsOrder = goFC.Execute(vSQL, 0)
                        vRefKPType = ""
                        vDscp = ""
                        While Not rsOrder.EOF
                            vRefKPType = rsOrder("RefKPType") & ""


                            ' vTotQty is overwritten with each department's sum. The overall
                            ' count from the loop is not used on this path.
                            vTotQty = ValFS(rsOrder("SumQTy") & "")
                            ' If GetCodeDscp returns False, the label falls back to the department
                            ' code followed by the department suffix text.
                            If GetCodeDscp("KPTYPE", vRefKPType, vDscp, "", Nothing) = False Then
                                vDscp = vRefKPType & _T("部門", "")
                            End If

                            ' One line is printed per department, such as "  <description> : 3"
                            ' followed by the portion suffix.
                            vSendStr = "  " & vDscp & " : " & vTotQty & _T("份", "")

                            EP_Put(psPackPrinter, mvEPSock, vSendStr & vbNewLine)
                            rsOrder.MoveNext()
                        End While
                    Else
                        ' Without per-department totals, a single line shows the loop's vTotQty.
                        ' With 2 noodles, 1 set component and 1 add-on, it shows 3.
                        vSendStr = _T("  <共", "") & " " & vTotQty & _T("份>", "")
                        EP_Put(psPackPrinter, mvEPSock, vSendStr & vbNewLine)
                    End If

                    vSendStr = Chr(27) & "!" & Chr(0)
                    EP_Put(psPackPrinter, mvEPSock, vSendStr)
                    vSendStr = Chr(28) & "!" & Chr(0)
                    EP_Put(psPackPrinter, mvEPSock, vSendStr)

                    ' ESC 3 70 sets the line spacing to 70 dots. Later, ESC 3 "d" sets it to 100
                    ' dots for the rest of the slip.
                    vSendStr = Chr(27) & "3" & Chr(70)
                    EP_Put(psPackPrinter, mvEPSock, vSendStr)
                    ' The subtotal is printed large only when msPrintOrderTotal is "Y". It shows
                    ' vSumAmt after the rounding above, formatted with gAmtFmt.
                    If msPrintOrderTotal = "Y" Then
                        vSendStr = Chr(27) & "!0"
                        EP_Put(psPackPrinter, mvEPSock, vSendStr)
                        vSendStr = Chr(28) & "!" & Chr(12)
                        EP_Put(psPackPrinter, mvEPSock, vSendStr)
                        Dim mvSubTotalCap As String
                        mvSubTotalCap = _T("小計:", "")
                        vSendStr = FixLenRight(mvSubTotalCap & FormatFS(vSumAmt, gAmtFmt) & _T("元", ""), PASSTHROUGH)
                        EP_Put(psPackPrinter, mvEPSock, vSendStr & vbNewLine)

                        vSendStr = Chr(27) & "!" & Chr(0)
                        EP_Put(psPackPrinter, mvEPSock, vSendStr)
                        vSendStr = Chr(28) & "!" & Chr(0)
                        EP_Put(psPackPrinter, mvEPSock, vSendStr)
                    End If

                    vSendStr = ""
                    EP_Put(psPackPrinter, mvEPSock, vSendStr & vbNewLine)
                    vSendStr = Chr(27) & "3d"
                    EP_Put(psPackPrinter, mvEPSock, vSendStr)

                    'Address
                    Dim mvPrintAddress As String
                    Dim mvCustName, mvAddr1, mvAddr2, mvTel
                    Dim vRemark1 As Object = ""

                    ' mvPrintAddress is set to "Y" here, so the customer block depends only on the
                    ' AreaNo and TblName test below.
                    mvPrintAddress = "Y"
                    If mvPrintAddress = "Y" Then
                        ' A delivery order is one with AreaNo 91 or more, or a TblName that starts
                        ' with the delivery label. The defaults are a blank street/number/floor
                        ' template and an empty name and phone. These print when no Cust row is
                        ' found.
                        If ValFS(.AreaNo) >= 91 Or LeftFS(.TblName, 2) = _T("外送", "") Then
                            mvTel = ""
                            mvAddr1 = _T(" _______ 路/街", "") & vbNewLine
                            mvAddr2 = _T("              號", "") & vbNewLine & _T("               樓", "")
                            mvCustName = ""
                            ' For AreaNo 91 or more, TblName is matched against Cust.CustName, and
                            ' Tel1 falls back to Mobile when empty. Otherwise the order Remark is
                            ' matched against Cust.CustNo.
                            If ValFS(.AreaNo) >= 91 Then

                                vSQL = "Select Tel1 , Mobile , BillAddr1 , BillAddr2, Remark1 From Cust "
                                vSQL = vSQL & " Where CustName = " & QuotStr(.TblName, False)
                                rsOrder = goFC.Execute(vSQL, 0)
                                If Not rsOrder.EOF Then
                                    mvCustName = .TblName
                                    mvTel = rsOrder("Tel1") & ""
                                    If mvTel = "" Then
                                        mvTel = rsOrder("Mobile") & ""
                                    End If
                                    mvAddr1 = rsOrder("BillAddr1") & ""
                                    mvAddr2 = rsOrder("BillAddr2") & ""
                                    vRemark1 = rsOrder("Remark1") & ""
                                End If
                            Else

                                vSQL = "Select CUSTNO, CUSTNAME, Tel1 , BillAddr1 , BillAddr2, Remark1 From Cust "
                                vSQL = vSQL & " Where CustNo = " & QuotStr(.Remark, False)
                                rsOrder = goFC.Execute(vSQL, 0)
                                If Not rsOrder.EOF Then
                                    mvCustName = rsOrder("CustName") & ""
                                    ' In this branch, the phone line prints the CustNO value read
                                    ' from Cust.
                                    mvTel = rsOrder("CustNO") & ""
                                    mvAddr1 = rsOrder("BillAddr1") & ""
                                    mvAddr2 = rsOrder("BillAddr2") & ""
                                    vRemark1 = rsOrder("Remark1") & ""
                                End If
                            End If
                            ' The customer block prints double width and is reset to normal
                            ' afterwards.
                            vSendStr = Chr(27) & "!" & Chr(32)
                            EP_Put(psPackPrinter, mvEPSock, vSendStr)
                            vSendStr = Chr(28) & "!" & Chr(4)
                            EP_Put(psPackPrinter, mvEPSock, vSendStr)
                            EP_Put(psPackPrinter, mvEPSock, _T("客戶：", "") & mvCustName & vbNewLine)
                            EP_Put(psPackPrinter, mvEPSock, _T("電話：", "") & mvTel & vbNewLine)
                            EP_Put(psPackPrinter, mvEPSock, _T("地址：", "") & mvAddr1 & " " & mvAddr2 & vbNewLine)
                            EP_Put(psPackPrinter, mvEPSock, _T("備註：", "") & vRemark1 & vbNewLine)
                            vSendStr = Chr(27) & "!" & Chr(0)
                            EP_Put(psPackPrinter, mvEPSock, vSendStr)
                            vSendStr = Chr(28) & "!" & Chr(0)
                            EP_Put(psPackPrinter, mvEPSock, vSendStr)


                        End If
                    End If

                    ' Each of the two footer remarks is printed only when it is not empty.
                    If mvPrintPackRemark1 <> "" Then
                        vSendStr = " " & mvPrintPackRemark1
                        EP_Put(psPackPrinter, mvEPSock, vSendStr & vbNewLine)
                    End If
                    If mvPrintPackRemark2 <> "" Then
                        vSendStr = " " & mvPrintPackRemark2
                        EP_Put(psPackPrinter, mvEPSock, vSendStr & vbNewLine)
                    End If

                    ' Today's date is printed, formatted with gCalendar.
                    vSendStr = FormatFS(Today, gCalendar)
                    EP_Put(psPackPrinter, mvEPSock, vSendStr & vbNewLine)

                    ' GS V 1 performs a partial paper cut. Only after this is the result set to
                    ' True.
                    vSendStr = Chr(29) & "V" & Chr(1)
                    EP_Put(psPackPrinter, mvEPSock, vSendStr)
                    DoEvents()
                    mvRTVal = True
                End If

            End With


        End If

EXIT_FUNC:
        ' EXIT_FUNC is reached by the normal end, the early GoTo and the error handler. Resume
        ' Next here stops a failing EP_Close from re-entering the error handler.
        On Error Resume Next
        EP_Close(psPackPrinter, mvEPSock)
        PrintPack58mm = mvRTVal
        Exit Function
EDP_ERR:
        ' The error is logged under the method's name. The jump back to EXIT_FUNC then closes the
        ' connection and returns mvRTVal, which is False for any error raised before the cut.
        ErrorSave("frmTM88_PrintPack58mm", "")
        GoTo EXIT_FUNC
        Resume Next
    End Function

End Class
