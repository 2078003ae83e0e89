' Prints a take-out packing slip for one open order on an ESC/POS receipt printer. It opens the
' printer port, then reads the order header and its line items. The items can be limited to one
' ordering batch and can be grouped by type. Text and ESC/FS control sequences go through EP_Put
' on the same handle. After the item list come a per-department quantity summary or a single
' total, an optional subtotal, a customer block for delivery orders, configured remarks, the date
' and a paper cut. Every exit passes through the label that closes the printer, and the result is
' True only after the whole slip is sent.
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    '----ESC-P 打單機----------------------------------------------------

    Public Function PrintPackESC(ByVal psOrderPID As String, _
                ByVal psOrderTime As String, ByVal psPackPrinter As String) As Boolean
        ' Any runtime error jumps to ErrExit, which logs it and falls into ExitFunc, so the
        ' printer is closed and the result stays False.
        On Error GoTo ErrExit
        Dim lrRS As FitsRS
        Dim vLine As String
        Dim lvPrinter As IntPtr
        Dim vItemCnt, vAmt As Object, vQty, vSumQty As Object
        Dim vNAME, vType, vPrName, vPriceCap, vAddr1, vTel, vAddr As Object
        Dim vRemark, vRemark1 As Object, sEscDH As String
        Dim vLNo As Object, vBillAmt As Object
        Dim vRefKPType As String, vRKPTName As String
        Dim sPrtTaxData As String

        ' Early exits leave the result False: no printer, no open header, or no matching items.
        PrintPackESC = False
        ' EP_Open fills lvPrinter with the handle. The same name and handle pair goes to every
        ' EP_Put and to EP_Close at ExitFunc.
        If Not EP_Open(psPackPrinter, lvPrinter, 9600, 0) Then
            Call frmMsg.ShowMsg(_T("無法連接出單機", "") & ":" & psPackPrinter, "", False)
            GoTo ExitFunc
        End If

        ' mvBELL_FLAG is True when the NoBell setting under AP7/KP is "Y" or the printer name is
        ' exactly "CPrinter", and False otherwise.
        If GetSetting("AP7", "KP", "NoBell", "") = "Y" Then
            mvBELL_FLAG = True
        ElseIf psPackPrinter = "CPrinter" Then
            mvBELL_FLAG = True
        Else
            mvBELL_FLAG = False
        End If

        DoEvents()

        Dim lrORDERH As New ORDERH

        ' The header must belong to an order whose OPDate is null; otherwise a message names the
        ' order id and nothing is printed.
        With lrORDERH
            vSQL = " SELECT *"
            vSQL = vSQL & " From ORDERH"
            vSQL = vSQL & " Where OrderPID = " & QuotStr(psOrderPID, False)
            vSQL = vSQL & "   AND OPDate Is Null"
            lrRS = goFC.Execute(vSQL, 0)
            If lrRS.EOF Then
                Call frmMsg.ShowMsg(_T("無法讀取點單資料", "") & psOrderPID, "", False)
                GoTo ExitFunc
            End If

            .AreaNo = lrRS.Item("AreaNo")
            .CheckNo = lrRS.Item("CheckNo")
            .CustTotal = lrRS.Item("CustTotal")

            .OPDate = lrRS.Item("OPDate")
            .OrderDate = lrRS.Item("OrderDate")
            .OrderPID = lrRS.Item("OrderPID")
            .TblName = lrRS.Item("TblName")
            .TblNo = lrRS.Item("TblNo")
            .TblSeq = lrRS.Item("TblSeq")
            .UserID = lrRS.Item("UserID")
            .AreaNo = lrRS.Item("AreaNo")
            ' Concatenating with "" turns a database null into an empty string, so the comparisons
            ' with "" below hold.
            .Remark = "" & lrRS.Item("Remark")
            .BillTime = "" & lrRS.Item("BillTime")

        End With

        With lrORDERH
            vSQL = " SELECT *"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " Where OrderPID = " & QuotStr(psOrderPID, False)
            vSQL = vSQL & "   AND OPDate Is Null"
            ' An empty psOrderTime takes items from every ordering batch of the order, while a
            ' value restricts the slip to that batch.
            If psOrderTime <> "" Then
                vSQL = vSQL & "   AND OrderTime = " & QuotStr(psOrderTime, False)
            End If
            ' For a numbered table in an area below 90, only items whose ServType is one of the
            ' three localized take-out/delivery labels are printed. Example: AreaNo 5 with TblNo
            ' 12 applies the filter, while AreaNo 91 or TblNo 0 prints every open item.
            If ValFS(.AreaNo) < 90 And ValFS(.TblNo) <> 0 Then
                vSQL = vSQL & "   AND ServType in ( "
                vSQL = vSQL & QuotStr(_T("外帶", ""), False) & ", "
                vSQL = vSQL & QuotStr(_T("外賣", ""), False) & ", "
                vSQL = vSQL & QuotStr(_T("外送", ""), False) & ") "
            End If
            vSQL = vSQL & "   ORDER BY ListNO"

            ' When mvSortByType is "Y", the query above is replaced by one that merges identical
            ' lines, summing Qty and Amt and keeping the smallest ListNo. It orders them by store,
            ' type and menu item number instead of entry order.
            If mvSortByType = "Y" Then
                vSQL = "Select i.StoreID, i.TypeNo, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType "
                vSQL = vSQL & " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt , Min(i.ListNo) as ListNo "
                vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
                vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
                vSQL = vSQL & " WHERE i.OrderPID = " & QuotStr(psOrderPID, False)
                vSQL = vSQL & "   AND i.OPDate Is Null"
                If ValFS(.AreaNo) < 90 And ValFS(.TblNo) <> 0 Then
                    vSQL = vSQL & "   AND ServType in ( "
                    vSQL = vSQL & QuotStr(_T("外帶", ""), False) & ", "
                    vSQL = vSQL & QuotStr(_T("外賣", ""), False) & ", "
                    vSQL = vSQL & QuotStr(_T("外送", ""), False) & ") "
                End If
                If psOrderTime <> "" Then
                    vSQL = vSQL & "   AND OrderTime = " & QuotStr(psOrderTime, False)
                End If
                vSQL = vSQL & " Group by i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
                vSQL = vSQL & " Order By i.StoreID, i.TypeNO, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"

            End If

            lrRS = goFC.Execute(vSQL, 0)
            ' With no matching items, nothing at all is sent to the printer.
            If lrRS.EOF Then
                GoTo ExitFunc
            End If

            '印出格式重置
            vLine = Chr(27) & "@"
            ' ESC @ initializes the printer so modes from an earlier job do not carry over; a
            ' half-second pause follows before the next commands.
            Call EP_Put(psPackPrinter, lvPrinter, vLine)

            Call Pause(0.5)

            DoEvents()

            vLine = Chr(27) & "a" & Chr(0)
            Call EP_Put(psPackPrinter, lvPrinter, vLine)

            ' ESC ! and FS ! set character modes for ordinary and Chinese text, here enlarged for
            ' the title and table lines.
            vLine = Chr(27) & "!" & Chr(48)
            Call EP_Put(psPackPrinter, lvPrinter, vLine)


            vLine = Chr(28) & "!" & Chr(12)
            Call EP_Put(psPackPrinter, lvPrinter, vLine)
            vLine = _T("  <打包單>   ", "")
            Call EP_Put(psPackPrinter, lvPrinter, vLine & vbCrLf & vbCrLf)
            ' The table sequence follows the table name unless msPrintNoSeqNo is "Y" or
            ' gvHideTimeMark is "P".
            If msPrintNoSeqNo = "Y" Or gvHideTimeMark = "P" Then
                vLine = "  " & .TblName
            Else
                vLine = "  " & .TblName & " - " & .TblSeq
            End If
            Call EP_Put(psPackPrinter, lvPrinter, vLine & vbCrLf & vbCrLf)

            ' BillTime takes precedence, and the header Remark is printed only when BillTime is
            ' empty.
            If .BillTime <> "" Then
                vLine = "  [" & .BillTime & "]"
                Call EP_Put(psPackPrinter, lvPrinter, vLine & vbCrLf)
            ElseIf .Remark <> "" Then
                vLine = "  [" & .Remark & "]"
                Call EP_Put(psPackPrinter, lvPrinter, vLine & vbCrLf)
            End If

            vLine = Chr(27) & "!" & Chr(0)
            Call EP_Put(psPackPrinter, lvPrinter, vLine)

            vLine = Chr(28) & "!" & Chr(0)
            Call EP_Put(psPackPrinter, lvPrinter, vLine)

            Call EP_Put(psPackPrinter, lvPrinter, vbCrLf)

            Call EP_SetSpace(psPackPrinter, lvPrinter)
            ' Only the first five characters of the order time print, so "12:34:56" becomes
            ' "12:34". An empty psOrderTime leaves just the label.
            vLine = _T("點單時間:", "") & LeftFS(psOrderTime, 5)
            Call EP_Put(psPackPrinter, lvPrinter, vLine & vbCrLf)
            vLine = "---------------------------------------"
            Call EP_Put(psPackPrinter, lvPrinter, vLine & vbCrLf)


            ' When the EscP_DH setting is "Y", the item lines use the enlarged modes, which are
            ' reset after the loop.
            sEscDH = GetSetting("AP7", "KP", "EscP_DH", "")
            If sEscDH = "Y" Then
                vLine = Chr(27) & "!" & Chr(16)
                Call EP_Put(psPackPrinter, lvPrinter, vLine)
                vLine = Chr(28) & "!" & Chr(8)
                Call EP_Put(psPackPrinter, lvPrinter, vLine)
            End If
            vBillAmt = 0
            vItemCnt = 0
            vSumQty = 0


            Do While Not lrRS.EOF

                vLNo = ValFS(lrRS.Item("ListNo") & "")
                vNAME = lrRS.Item("ItemName") & ""
                vType = lrRS.Item("ItemType") & ""
                vQty = ValFS(lrRS.Item("Qty") & "")
                vAmt = ValFS(lrRS.Item("Amt") & "")
                vPriceCap = lrRS.Item("PriceCap") & ""
                vRemark = lrRS.Item("Remark") & ""
                vItemCnt = vItemCnt + 1
                ' S2/SX lines are indented with " -", and A1/AN and T1/TN lines are wrapped in
                ' parentheses and not counted. Example: an S1 line of qty 2 plus an A1 line of qty
                ' 2 gives vSumQty 2.
                Select Case vType
                    Case "S1", "SN"
                        vSumQty = vSumQty + vQty
                    Case "S2", "SX"
                        vNAME = " -" & vNAME
                        vSumQty = vSumQty + vQty
                    Case "A1", "AN"
                        vNAME = " (" & vNAME & ")"
                    Case "T1", "TN"
                        vNAME = " (" & vNAME & ")"
                    Case Else
                        vSumQty = vSumQty + vQty
                End Select
                vPrName = ""
                ' A non-empty PriceCap is appended after a hyphen, so name "Noodles" with cap "L"
                ' prints as "Noodles-L".
                If vPriceCap = "" Then
                    vPrName = vNAME
                Else
                    vPrName = vNAME & "-" & vPriceCap & ""
                End If
                ' With msKPAlertQty "Y", a 3-wide quantity leads a 35-wide name. Otherwise the
                ' 35-wide name comes first and a 4-wide quantity follows.
                If msKPAlertQty = "Y" Then
                    vLine = FixLenRight(vQty, 3)
                    vLine = vLine & " " & FixLenLeft(vPrName, 35)
                Else
                    vLine = vPrName
                    vLine = FixLenLeft(vLine, 35)
                    vLine = vLine & FixLenRight(vQty, 4)
                End If
                Call EP_Put(psPackPrinter, lvPrinter, vLine & vbCrLf)

                ' The localized take-out word is removed, so a remark made only of that word
                ' prints no remark line.
                vRemark = Replace(vRemark, _T("外帶", ""), "")
                If vRemark <> "" Then
                    vLine = "    *" & vRemark
                    Call EP_Put(psPackPrinter, lvPrinter, vLine & vbCrLf)
                End If

                ' Every line's amount is added, including lines left out of vSumQty.
                vBillAmt = vBillAmt + vAmt
                lrRS.MoveNext()
            Loop
            vLine = Chr(27) & "!" & Chr(0)
            Call EP_Put(psPackPrinter, lvPrinter, vLine)

            vLine = Chr(28) & "!" & Chr(0)
            Call EP_Put(psPackPrinter, lvPrinter, vLine)
            vLine = "---------------------------------------"
            Call EP_Put(psPackPrinter, lvPrinter, vLine & vbCrLf)


            ' Rounding applies only with the integer amount format. Mode "2" rounds half up (123.5
            ' gives 124), and any other mode truncates (123.9 gives 123).
            If gAmtFmt = "#,##0" Then
                If gvCalAmtMode = "2" Then
                    vBillAmt = Int(vBillAmt + 0.5)
                Else
                    vBillAmt = Int(vBillAmt)
                End If
            End If

            vLine = Chr(27) & "!" & Chr(32)
            Call EP_Put(psPackPrinter, lvPrinter, vLine)

            vLine = Chr(28) & "!" & Chr(4)
            Call EP_Put(psPackPrinter, lvPrinter, vLine)
            ' With mvPackSumKPTYPE "Y", a second query sums quantities per RefKPType under the
            ' same order, batch and take-out filters, leaving out A1/AN/T1/TN as the loop did.
            ' vSumQty is overwritten by each group's sum, so the loop total is not printed.
            If mvPackSumKPTYPE = "Y" Then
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

                If ValFS(lrORDERH.AreaNo) < 90 And ValFS(lrORDERH.TblNo) <> 0 Then
                    vSQL = vSQL & "   AND ServType in ( "
                    vSQL = vSQL & QuotStr(_T("外帶", ""), False) & " , "
                    vSQL = vSQL & QuotStr(_T("外賣", ""), False) & " , "
                    vSQL = vSQL & QuotStr(_T("外送", ""), False) & " )"
                End If
                vSQL = vSQL & "  Group By RefKPTYPE "
                lrRS = goFC.Execute(vSQL, 0)
                vRefKPType = ""
                vRKPTName = ""


                While Not lrRS.EOF
                    vRefKPType = lrRS.Item("RefKPType") & ""

                    vSumQty = ValFS(lrRS.Item("SumQTy") & "")

                    ' When no KPTYPE description is found, the department code plus a localized
                    ' suffix is printed instead.
                    If GetCodeDscp("KPTYPE", vRefKPType, vRKPTName, "", Nothing) = False Then
                        vRKPTName = vRefKPType & _T("部門", "")
                    End If

                    vLine = "  " & vRKPTName & " : " & vSumQty & _T("份", "")
                    Call EP_Put(psPackPrinter, lvPrinter, vLine & vbCrLf)

                    lrRS.MoveNext()
                End While

            Else
                ' Otherwise one line shows the counted total from the item loop.
                vLine = _T("  <共", "") & " " & vSumQty & _T("份>", "")
                Call EP_Put(psPackPrinter, lvPrinter, vLine & vbCrLf)
            End If


            vLine = Chr(27) & "!" & Chr(0)
            Call EP_Put(psPackPrinter, lvPrinter, vLine)

            vLine = Chr(28) & "!" & Chr(0)
            Call EP_Put(psPackPrinter, lvPrinter, vLine)

            ' ESC 3 sets the line spacing for the subtotal area; the later ESC 3 changes it again
            ' before the customer block.
            vLine = Chr(27) & Chr(51) & Chr(70)
            Call EP_Put(psPackPrinter, lvPrinter, vLine)
            ' The subtotal prints only when msPrintOrderTotal is "Y", enlarged and formatted with
            ' gAmtFmt.
            If msPrintOrderTotal = "Y" Then
                vLine = Chr(27) & "!" & Chr(48)
                Call EP_Put(psPackPrinter, lvPrinter, vLine)

                vLine = Chr(28) & "!" & Chr(12)
                Call EP_Put(psPackPrinter, lvPrinter, vLine)
                vLine = FixLenRight(_T("小計:", "") & FormatFS(vBillAmt, gAmtFmt) & _T("元", ""), PASSTHROUGH)

                Call EP_Put(psPackPrinter, lvPrinter, vLine & vbCrLf)
                vLine = Chr(27) & "!" & Chr(0)
                Call EP_Put(psPackPrinter, lvPrinter, vLine)

                vLine = Chr(28) & "!" & Chr(0)
                Call EP_Put(psPackPrinter, lvPrinter, vLine)
            End If
            vLine = ""
            Call EP_Put(psPackPrinter, lvPrinter, vLine & vbCrLf)
            vLine = Chr(27) & Chr(51) & Chr(100)
            Call EP_Put(psPackPrinter, lvPrinter, vLine)

            vRemark1 = ""
            ' sPrtTaxData is set to "Y" here, so the customer block depends only on the area and
            ' table-name test below.
            sPrtTaxData = "Y"
            If sPrtTaxData = "Y" Then
                ' Customer details print for areas 91 and above, or when the table name starts
                ' with the localized delivery word. Area 90 falls in neither range: it gets no
                ' take-out filter above, and here it needs the name prefix.
                If ValFS(lrORDERH.AreaNo) >= 91 Or LeftFS(lrORDERH.TblName, 2) = _T("外送", "") Then
                    vTel = ""
                    ' These defaults print a blank address form to fill in by hand when no Cust
                    ' row matches. vTel is printed on the phone line, and vAddr1 and vAddr on the
                    ' address line.
                    vAddr1 = _T(" _______ 路/街", "") & vbCrLf
                    vAddr = _T("              號", "") & vbCrLf & _T("               樓", "")
                    vNAME = ""
                    ' From area 91, the customer is looked up by name equal to the table name, and
                    ' the phone is Tel1, or Mobile when Tel1 is empty. Other delivery orders look
                    ' up the customer number kept in the header Remark and print that number on
                    ' the phone line.
                    If ValFS(lrORDERH.AreaNo) >= 91 Then
                        vSQL = "Select Tel1 , Mobile , BillAddr1 , BillAddr2, Remark1 From Cust "
                        vSQL = vSQL & " Where CustName = " & QuotStr(lrORDERH.TblName, False)

                        lrRS = goFC.Execute(vSQL, 0)
                        If Not lrRS.EOF Then
                            vNAME = lrORDERH.TblName
                            vTel = "" & lrRS.Item("Tel1")
                            If vTel = "" Then
                                vTel = "" & lrRS.Item("Mobile")
                            End If
                            vAddr1 = "" & lrRS.Item("BillAddr1")
                            vAddr = "" & lrRS.Item("BillAddr2")
                            vRemark1 = "" & lrRS.Item("Remark1")
                        End If
                    Else
                        vSQL = "Select CUSTNO, CUSTNAME, Tel1 , BillAddr1 , BillAddr2, Remark1 From Cust "
                        vSQL = vSQL & " Where CustNo = " & QuotStr(lrORDERH.Remark, False)
                        lrRS = goFC.Execute(vSQL, 0)
                        If Not lrRS.EOF Then
                            vNAME = "" & lrRS.Item("CustName")
                            vTel = "" & lrRS.Item("CustNO")
                            vAddr1 = "" & lrRS.Item("BillAddr1")
                            vAddr = "" & lrRS.Item("BillAddr2")
                            vRemark1 = "" & lrRS.Item("Remark1")
                        End If
                    End If

                    vLine = Chr(27) & "!" & Chr(32)
                    Call EP_Put(psPackPrinter, lvPrinter, vLine)

                    vLine = Chr(28) & "!" & Chr(4)
                    Call EP_Put(psPackPrinter, lvPrinter, vLine)
                    vLine = _T("客戶：", "") & vNAME
                    Call EP_Put(psPackPrinter, lvPrinter, vLine & vbCrLf)
                    vLine = _T("電話：", "") & vTel
                    Call EP_Put(psPackPrinter, lvPrinter, vLine & vbCrLf)
                    vLine = _T("地址：", "") & vAddr1 & " " & vAddr
                    Call EP_Put(psPackPrinter, lvPrinter, vLine & vbCrLf)
                    vLine = _T("備註：", "") & vRemark1
                    Call EP_Put(psPackPrinter, lvPrinter, vLine & vbCrLf)

                    vLine = Chr(27) & "!" & Chr(0)
                    Call EP_Put(psPackPrinter, lvPrinter, vLine)

                    vLine = Chr(28) & "!" & Chr(0)
                    Call EP_Put(psPackPrinter, lvPrinter, vLine)
                End If

            End If

            If mvPrintPackRemark1 <> "" Then
                vLine = " " & mvPrintPackRemark1 '備註
                Call EP_Put(psPackPrinter, lvPrinter, vLine & vbCrLf)
            End If
            If mvPrintPackRemark2 <> "" Then
                vLine = " " & mvPrintPackRemark2 '備註
                Call EP_Put(psPackPrinter, lvPrinter, vLine & vbCrLf)
            End If

            ' The current date, formatted with gCalendar, ends the slip, and GS V then cuts the
            ' paper.
            vLine = FormatFS(Date.Today, gCalendar)
            Call EP_Put(psPackPrinter, lvPrinter, vLine & vbCrLf)

            vLine = Chr(29) & Chr(86) & Chr(1)
            Call EP_Put(psPackPrinter, lvPrinter, vLine)


            Call DoEvents()


            PrintPackESC = True
        End With
ExitFunc:
        ' Resume Next stops a failing close from re-entering the handler. EP_Close runs on every
        ' exit, including when EP_Open failed.
        On Error Resume Next
        Call EP_Close(psPackPrinter, lvPrinter)
        Exit Function
ErrExit:
        ' The error is logged under this function's name before the printer is closed.
        Call ErrorSave("frmTM88_PrintPackESC", "")
        GoTo ExitFunc
        Resume Next
    End Function

End Class
