' Prints a kitchen or drink ticket for one order on a receipt printer by writing ESC/POS control
' bytes and text to a port. Print_KListESC opens the port, reads the order header from ORDERH,
' then reads matching ORDERI lines with one of three queries chosen by the form-level
' mvSortByType. It writes a title, the order code and time, one line per row with an optional
' remark, a row count and an optional subtotal, and then cuts the paper. The date condition built
' at the start is shared by every query. Every exit, including the error path, passes through
' ExitProc, which closes the port.
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Passed as the length argument to FixLenRight when the subtotal line is padded in the
    ''' enlarged font.
    ''' </summary>
    Private Const PASSTHROUGH As Integer = 19


    ''' <summary>
    ''' Returns True only when every step up to the paper cut has run. It returns False when the
    ''' port will not open, the header row is missing, no item rows match, or an earlier error is
    ''' raised. pbKPTypeB picks drink lines instead of kitchen lines, and an empty pvOrderTime takes
    ''' lines from every order time of the order.
    ''' </summary>
    Public Function Print_KListESC(ByVal pvOrderPID As String, pvOrderTime As String, ByVal pvKPortPrinter As String, Optional ByVal pbKPTypeB As Boolean = False, Optional ByVal poFC As FitsConnection = Nothing, Optional ByVal psOrderDate As String = "") As Boolean
        Dim mvHandle As IntPtr
        ' A runtime error jumps to the ErrorProc label, which passes the function name to
        ' ErrorProc and then resumes at ExitProc, so the port is still closed.
        On Error GoTo ErrorProc
        Dim mvErr As String, mvOK As Boolean

        Dim mvRS As FitsRS
        Dim mvCmd As String = ""
        Dim mvItemType As Object
        Dim mvItemName1 As Object
        Dim mvItemName2 As Object
        Dim mvListNo As Object
        Dim mvQty As Decimal
        Dim mvAmt As Decimal
        Dim mvPriceCap As String
        Dim mvRemark As String
        Dim gvEscP_DH As String = ""
        ' Without an order date, the rows must belong to the current business date or have none
        ' yet; with one, they are the order of that order date, as Print_KList reads them. {0} is
        ' the table alias. poFC, when given, is the connection every query uses.
        Dim lsDateCond As String = "( {0}OPDate Is Null or {0}OPDate = " & goFC.QuotDate(gOPDate) & ")"
        If psOrderDate <> "" Then lsDateCond = "{0}OrderDate = " & goFC.QuotDate(psOrderDate)
        If poFC Is Nothing Then poFC = goFC

        mvErr = ""
        mvOK = False

        ' The port is opened before any query, with 9600 and 0 passed through to EP_Open. On
        ' failure the message names the port and no database work is done.
        If EP_Open(pvKPortPrinter, mvHandle, 9600, 0) = False Then
            mvErr = _T("無法連接出單機", "") & ":" & pvKPortPrinter
            frmMsg.ShowMsg(mvErr, "", False)
            GoTo ExitProc
        End If
        ' Sets the form-level mvBELL_FLAG to True when the NoBell setting under AP7/KP is "Y" or
        ' the port name is exactly "CPrinter", and to False otherwise.
        If GetSetting("AP7", "KP", "NoBell", "") = "Y" Then
            mvBELL_FLAG = True
        Else
            If pvKPortPrinter = "CPrinter" Then
                mvBELL_FLAG = True
            Else
                mvBELL_FLAG = False
            End If
        End If
        DoEvents()
        Dim mvOrderH As New ORDERH
        With mvOrderH

            vSQL = " SELECT *"
            vSQL = vSQL & " From ORDERH"
            vSQL = vSQL & " Where OrderPID = " & (QuotStr(pvOrderPID, False))
            vSQL = vSQL & "   And " & String.Format(lsDateCond, "")
            mvRS = poFC.ExecuteSet(vSQL)
            ' The order must have a header row that meets the date condition. Only its fields are
            ' copied into mvOrderH, and BillTime has "" appended so that the later test against ""
            ' compares strings.
            If mvRS.EOF Then
                mvErr = _T("無法讀取點單資料", "")
                frmMsg.ShowMsg(mvErr, "", False)
                GoTo ExitProc
            End If
            .AreaNo = mvRS("AreaNo")
            .CheckNo = mvRS("CheckNo")
            .CustTotal = mvRS("CustTotal")
            .OPDate = mvRS("OPDate")
            .OrderDate = mvRS("OrderDate")
            .OrderPID = mvRS("OrderPID")
            .TblName = mvRS("TblName")
            .TblNo = mvRS("TblNo")
            .TblSeq = mvRS("TblSeq")
            .UserID = mvRS("UserID")

            .AreaNo = mvRS("AreaNo")
            .BillTime = mvRS("BillTime") & ""


            vSQL = " SELECT *"
            vSQL = vSQL & " From ORDERI"
            vSQL = vSQL & " Where " & String.Format(lsDateCond, "")
            vSQL = vSQL & "   AND OrderPID = " & (QuotStr(pvOrderPID, False))
            ' Kitchen tickets take rows whose RefKPType starts with K or equals AK, and drink
            ' tickets take rows starting with B. Every query here also drops rows whose KPort is
            ' the 補單 text and names that start with ^.
            If pbKPTypeB = False Then
                vSQL = vSQL & "   AND ( RefKPType like 'K%' "
                vSQL = vSQL & "     OR RefKPType = 'AK' ) "
            Else
                vSQL = vSQL & "   AND RefKPType like 'B%'  "
            End If
            vSQL = vSQL & "   AND KPort <>  " & (QuotStr(_T("補單", ""), False))
            vSQL = vSQL & "   AND not ( ItemName like '^%' ) "
            ' With no order time, all batches of the order print, ordered by FileDate and then
            ' ListNo. With an order time, only that batch prints, ordered by ListNo.
            If pvOrderTime = "" Then
                vSQL = vSQL & "   ORDER BY FileDate, ListNo "
            Else
                vSQL = vSQL & "   AND OrderTime = " & (QuotStr(pvOrderTime, False))
                vSQL = vSQL & "   ORDER BY ListNO"
            End If
            ' "Y" replaces the query above with one that merges identical lines, summing Qty and
            ' Amt. "T" prints lines grouped by TypeNo.
            If mvSortByType = "Y" Then
                ' Rows merge only when every grouped column matches, including remark and price.
                ' The merged row carries the smallest ListNo, and the MenuItem join supplies
                ' ItemNo for ordering. Example: two rows of the same dish with Qty 1 and 2 print
                ' once with Qty 3.
                vSQL = "Select i.TypeNo, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType ,  i.Price , i.PriceCap, i.ServType, i.RefKPType "
                vSQL = vSQL & " , i.OrderUserID , i.Remark , Sum(Qty) as Qty , sum(Amt) as Amt , Min(i.ListNo) as ListNo "
                vSQL = vSQL & " From ORDERI i Left Join MenuItem mi "
                vSQL = vSQL & "   On i.TypeNo = mi.TypeNo and i.Itemname = mi.ItemName "
                vSQL = vSQL & " WHERE i.OrderPID = " & (QuotStr(pvOrderPID, False))
                vSQL = vSQL & "   And " & String.Format(lsDateCond, "i.")
                vSQL = vSQL & "   AND i.KPort <>  " & (QuotStr(_T("補單", ""), False))
                vSQL = vSQL & "   AND NOT ( i.ItemName like '^%' ) "
                If pbKPTypeB = False Then
                    vSQL = vSQL & "   AND ( i.RefKPType like 'K%' "
                    vSQL = vSQL & "     OR i.RefKPType = 'AK' ) "
                Else
                    vSQL = vSQL & "   AND i.RefKPType like 'B%'  "
                End If
                If pvOrderTime = "" Then
                Else
                    vSQL = vSQL & "   AND i.OrderTime = " & (QuotStr(pvOrderTime, False))
                End If
                vSQL = vSQL & " Group by i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"
                vSQL = vSQL & " Order By i.TypeNO, i.StoreID, mi.ItemNo, i.ItemName , i.ItemType , i.Price , i.PriceCap, i.ServType, i.RefKPType, i.OrderUserID  , i.Remark"

            ElseIf mvSortByType = "T" Then
                ' Uses the same filters as the grouped query but keeps each row separate, sorted
                ' by TypeNo and then ListNo. Any other mvSortByType value keeps the first query.
                vSQL = "Select i.* "
                vSQL = vSQL & " From ORDERI i  "
                vSQL = vSQL & " WHERE i.OrderPID = " & (QuotStr(pvOrderPID, False))
                vSQL = vSQL & "   And " & String.Format(lsDateCond, "i.")
                vSQL = vSQL & "   AND i.KPort <>  " & (QuotStr(_T("補單", ""), False))
                vSQL = vSQL & "   AND NOT ( i.ItemName like '^%' ) "
                If pbKPTypeB = False Then
                    vSQL = vSQL & "   AND ( i.RefKPType like 'K%' "
                    vSQL = vSQL & "     OR i.RefKPType = 'AK' ) "
                Else
                    vSQL = vSQL & "   AND i.RefKPType like 'B%'  "
                End If
                If pvOrderTime = "" Then
                Else
                    vSQL = vSQL & "   AND i.OrderTime = " & (QuotStr(pvOrderTime, False))
                End If
                vSQL = vSQL & " Order By i.TypeNo, i.ListNo"
            End If

            mvRS = poFC.ExecuteSet(vSQL)
            ' With no matching rows the function returns False before any byte is written. The
            ' port is still closed at ExitProc.
            If mvRS.EOF Then
                GoTo ExitProc
            End If

            'Init
            mvCmd = Chr(27) & "@"
            ' The reset is sent first and is followed by a half-second pause and DoEvents before
            ' any formatting command.
            EP_Put(pvKPortPrinter, mvHandle, mvCmd)
            Pause(0.5)
            DoEvents()

            '橫印
            '24 字
            '取消 1byte
            '列印左邊
            mvCmd = Chr(27) & "a" & Chr(0)
            EP_Put(pvKPortPrinter, mvHandle, mvCmd)
            Dim mvChkPIDRight As Object
            ' When gvHideCheckNo is "Y", the printed code is the time formatted as "hhmm" joined
            ' with RightFS of the order ID. That time comes from BillTime, or from pvOrderTime
            ' when BillTime is empty. Otherwise the full order ID is printed.
            If gvHideCheckNo = "Y" Then
                If mvOrderH.BillTime = "" Then
                    mvChkPIDRight = FormatFS(pvOrderTime, "hhmm") & RightFS(pvOrderPID, 1)
                Else
                    mvChkPIDRight = FormatFS(mvOrderH.BillTime, "hhmm") & RightFS(pvOrderPID, 1)
                End If
            Else
                mvChkPIDRight = pvOrderPID
            End If

            '第一行 點單編號
            mvCmd = Chr(27) & "!0"
            EP_Put(pvKPortPrinter, mvHandle, mvCmd)

            mvCmd = Chr(28) & "!" & Chr(12)  '4(1)+8(2) 長寬大一倍
            EP_Put(pvKPortPrinter, mvHandle, mvCmd)
            ' A blank line in the enlarged font comes before the ticket title.
            mvCmd = " "
            EP_Put(pvKPortPrinter, mvHandle, mvCmd & vbCrLf & vbCrLf)

            '第二行 餐廳單 or 飲料單
            If pbKPTypeB = False Then
                mvCmd = _T("  <菜口單>   ", "")
                EP_Put(pvKPortPrinter, mvHandle, mvCmd & vbCrLf & vbCrLf)
            Else
                mvCmd = _T("  <飲料單>   ", "")
                EP_Put(pvKPortPrinter, mvHandle, mvCmd & vbCrLf & vbCrLf)
            End If

            ' The order code is printed with alignment 1, and alignment then goes back to 0, the
            ' left alignment set earlier, for the rest of the ticket.
            mvCmd = Chr(27) & "a" & Chr(1)
            EP_Put(pvKPortPrinter, mvHandle, mvCmd)
            mvCmd = mvChkPIDRight
            EP_Put(pvKPortPrinter, mvHandle, mvCmd & vbCrLf)
            mvCmd = Chr(27) & "a" & Chr(0)
            EP_Put(pvKPortPrinter, mvHandle, mvCmd)

            '14 size
            mvCmd = Chr(27) & "!" & Chr(0)
            EP_Put(pvKPortPrinter, mvHandle, mvCmd)
            mvCmd = Chr(28) & "!" & Chr(0)
            EP_Put(pvKPortPrinter, mvHandle, mvCmd)
            EP_Put(pvKPortPrinter, mvHandle, vbCrLf)

            EP_SetSpace(pvKPortPrinter, mvHandle)

            '第三行 點單時間
            mvCmd = _T("點單時間:", "") & LeftFS(pvOrderTime, 5)
            EP_Put(pvKPortPrinter, mvHandle, mvCmd & vbCrLf)

            mvCmd = "---------------------------------------"
            EP_Put(pvKPortPrinter, mvHandle, mvCmd & vbCrLf)
            ' EscP_DH is read again on every call. When it is "Y", the item rows print in the
            ' enlarged mode set here until the reset after the loop.
            gvEscP_DH = GetSetting("AP7", "KP", "EscP_DH", "") 'Y/N...
            If gvEscP_DH = "Y" Then
                '20110112 倍高倍寬
                mvCmd = Chr(27) & "!" & Chr(16)
                EP_Put(pvKPortPrinter, mvHandle, mvCmd)

                '二倍高
                mvCmd = Chr(28) & "!" & Chr(8)
                EP_Put(pvKPortPrinter, mvHandle, mvCmd)
            End If

            'Detail
            Dim mvSubTotal As Object = 0
            Dim mvItemCount As Object = 0
            Dim mvTotalQty As Object = 0
            ' Each row adds one to mvItemCount whatever its type, and adds its Amt to mvSubTotal.
            ' mvTotalQty adds Qty for S2/SX, A1/AN and unlisted types, but not for S1/SN or T1/TN.
            Do Until mvRS.EOF
                mvListNo = Val(mvRS("ListNo") & "")
                mvItemName1 = mvRS("ItemName") & ""
                mvItemType = mvRS("ItemType") & ""

                ' Val on the text form turns an empty or non-numeric value into 0.
                mvQty = Val(mvRS("Qty") & "")
                mvAmt = Val(mvRS("Amt") & "")
                mvPriceCap = mvRS("PriceCap") & ""
                mvRemark = mvRS("Remark") & ""

                mvItemCount = mvItemCount + 1

                ' The item type decides the prefix: S2/SX rows get " -", A1/AN and T1/TN rows are
                ' wrapped in parentheses, and other rows print as stored. Example: an A1 row named
                ' Sauce prints as " (Sauce)".
                Select Case mvItemType
                    Case "S1", "SN"
                        'itemname1
                    Case "S2", "SX"
                        mvItemName1 = " -" & mvItemName1
                        mvTotalQty = mvTotalQty + mvQty
                    Case "A1", "AN"
                        mvItemName1 = " " & "(" & mvItemName1 & ")"
                        mvTotalQty = mvTotalQty + mvQty
                    Case "T1", "TN"
                        mvItemName1 = " " & "(" & mvItemName1 & ")"
                    Case Else
                        'PLU
                        mvTotalQty = mvTotalQty + mvQty

                End Select

                mvItemName2 = ""


                ' A non-empty PriceCap is joined with a dash, so Noodle with Large becomes
                ' "Noodle-Large".
                If mvPriceCap = "" Then
                    mvItemName2 = mvItemName2 & mvItemName1 & ""
                Else
                    mvItemName2 = mvItemName2 & mvItemName1 & "-" & mvPriceCap & ""
                End If

                ' With msKPAlertQty "Y", the quantity comes first, padded to 3 by FixLenRight.
                ' Otherwise it follows " X ", as in "Noodle-Large X 2".
                If msKPAlertQty = "Y" Then
                    mvItemName2 = FixLenRight(CStr(mvQty), 3) & " " & mvItemName2
                    mvCmd = mvItemName2
                Else
                    mvItemName2 = mvItemName2 & " X " & mvQty
                    mvCmd = mvItemName2
                End If
                EP_Put(pvKPortPrinter, mvHandle, mvCmd & vbCrLf)
                ' A remark goes on its own line after the item, prefixed with " >".
                If mvRemark <> "" Then
                    mvCmd = " >" & mvRemark
                    EP_Put(pvKPortPrinter, mvHandle, mvCmd & vbCrLf)
                End If

                mvSubTotal = mvSubTotal + mvAmt

                mvRS.MoveNext()
            Loop

            '14 size
            mvCmd = Chr(27) & "!" & Chr(0)
            EP_Put(pvKPortPrinter, mvHandle, mvCmd)
            mvCmd = Chr(28) & "!" & Chr(0)
            EP_Put(pvKPortPrinter, mvHandle, mvCmd)

            mvCmd = "---------------------------------------"
            EP_Put(pvKPortPrinter, mvHandle, mvCmd & vbCrLf)
            ' The count is of printed rows, so under grouping a merged row counts once.
            mvCmd = _T("  <共計", "") & CStr(mvItemCount) & _T("項> ", "")
            EP_Put(pvKPortPrinter, mvHandle, mvCmd & vbCrLf)
            ' When msPrintOrderTotal is "Y", the Amt sum prints in the enlarged font and then both
            ' sizes are reset. Int drops the fraction, so 125.6 prints as 125 in gAmtFmt.
            If msPrintOrderTotal = "Y" Then
                mvCmd = Chr(27) & "!0"
                EP_Put(pvKPortPrinter, mvHandle, mvCmd)

                mvCmd = Chr(28) & "!" & Chr(12)
                EP_Put(pvKPortPrinter, mvHandle, mvCmd)

                mvSubTotal = Int(mvSubTotal)
                mvCmd = FixLenRight(_T("小計:", "") & Format(mvSubTotal, gAmtFmt) & _T("元", ""), PASSTHROUGH)
                EP_Put(pvKPortPrinter, mvHandle, mvCmd & vbCrLf)
                mvCmd = Chr(27) & "!" & Chr(0)
                EP_Put(pvKPortPrinter, mvHandle, mvCmd)
                mvCmd = Chr(28) & "!" & Chr(0)
                EP_Put(pvKPortPrinter, mvHandle, mvCmd)
            End If

            ' A blank line comes before the cut command, which is the last output. mvOK is set to
            ' True only after the cut.
            mvCmd = ""
            EP_Put(pvKPortPrinter, mvHandle, mvCmd & vbCrLf)
            'cut Paper
            mvCmd = Chr(29) & "V" & Chr(1)
            EP_Put(pvKPortPrinter, mvHandle, mvCmd)
            DoEvents()


            mvOK = True
        End With

ExitProc:

        ' Errors are ignored from here on, so a failure while closing does not jump back to
        ' ErrorProc.
        On Error Resume Next
        EP_Close(pvKPortPrinter, mvHandle)

        Return mvOK

ErrorProc:

        ' Calls ErrorProc with the function name. Resume ExitProc then clears the error and runs
        ' the close, so the function returns False unless mvOK was already set.
        ErrorProc("Print_KListESC")
        Resume ExitProc
        Resume Next

    End Function

End Class
