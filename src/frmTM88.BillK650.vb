' Sends ESC/POS command bytes and text over a serial port to print two kinds of slips: a customer
' bill for one check and a refund note. Both routines follow the same pattern. Each opens the port
' and sends the initialize command, then streams text mixed with mode commands through PortPut.
' They end with a feed and a cut, and both close the port at the NormalExit label on every exit
' path. The bill takes its header from OCHECK and its lines from ORDERI; if the check has no
' ORDERI rows, it takes the table name from ORDERH instead. The globals gPOSID and gOPDate feed
' both slip headers, and the bill also uses goFC for its queries and gAmtFmt for money formatting.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Prints the bill for pvCheckNo and returns True only when everything up to the cut command
    ''' has been sent. It returns False when the port cannot be opened, when OCHECK has no row for
    ''' the check, or when a runtime error reaches ErrHandler. pvChangeMsg and psAVMErrorMsg are
    ''' optional trailer lines, each printed only when non-empty.
    ''' </summary>
    Function PrintCheck_K650(ByVal pvCheckNo As String, ByVal pvChangeMsg As String, Optional ByVal psComPort As String = "COM2", Optional ByVal psAVMErrorMsg As String = "") As Object
        On Error GoTo ErrHandler
        Dim lnPortHn As IntPtr
        Dim bOK As Object
        Dim rsItem As FitsRS
        Dim rsH As FitsRS
        Dim rsX As FitsRS
        Dim sData As String
        Dim vHead0 As String
        Dim vHead1 As String
        Dim vHead2 As String
        Dim vHead3 As String
        Dim vPID As String
        Dim vSNo As String
        Dim vItemName2 As String
        Dim j As Integer
        Dim sMsg As String
        Dim lsComPort As String
        Dim vQty As Integer
        Dim vAmt As Integer
        Dim vMenuCode As String
        Dim miAmt As Integer
        Dim vTotQty As Integer
        Dim vOrderAmt As Integer
        Dim vTax As String
        Dim vDiscount As Decimal
        Dim vDeductAmt As Integer
        Dim vCashAmt As Integer
        Dim vPayAmt1 As Integer
        Dim vPayAmt2 As Integer
        Dim vPayAmt3 As Integer
        Dim vPayAmt4 As Integer
        Dim sCheckTime As String
        Dim vCheckDate As String
        Dim vPayType As String
        Dim vTblName As String
        Dim vTblSeq As String
        Dim vCheckAmt As Integer
        Dim vService As String
        Dim vServID As String
        Dim vRemark As String
        Dim vCustTotal As String
        Dim vCustNO As String
        Dim vRefKPType As String
        Dim vServType As String
        Dim vOrderPID As String
        Dim siListNo As Integer
        Dim vOrderNo As String
        Dim vUserID As String
        Dim vTypeNo As String
        Dim vItemName As String
        Dim vItemType As String
        Dim vPriceCap As String
        Dim vPrice As String
        Dim vVIPNo As String
        Dim vCheckNo As String
        Dim vMCount As Integer
        Dim sEndPrnTax As String
        Dim sPrnItemBig As String
        Dim vItemRemark As String

        ' The result starts as False so that every early GoTo NormalExit and every error path
        ' reports failure; only the assignment just before NormalExit sets it to True.
        PrintCheck_K650 = False
        sPrnItemBig = ""
        sMsg = ""
        sData = ""
        lnPortHn = 0

        lsComPort = psComPort
        ' On failure the user sees a message naming the port, and nothing is written; PortClose
        ' still runs at NormalExit, and any error it raises is ignored.
        If Not PortOpen(lsComPort, lnPortHn, 9600, 0, 1000, 8) Then
            sMsg = _T("無法開啟出單機連接埠", "") & ":" & lsComPort
            frmMsg.ShowMsg(sMsg, "", False)
            GoTo NormalExit
        End If

        ' Init
        sData = vbEsc & Chr(64)
        ' Under ESC/POS, ESC @ resets the printer to its power-on modes, so alignment and
        ' character size left by an earlier job do not carry into this bill.
        PortPut(lnPortHn, sData)

        vMenuCode = ""
        DoEvents()

        '抬投自動裁刀
        sData = vbEsc & Chr(64)
        PortPut(lnPortHn, sData)
        DoEvents()
        ' ESC a with 0 selects left alignment for the lines that follow.
        sData = vbEsc & Chr(97) & Chr(0)

        ' 靠左
        PortPut(lnPortHn, sData)

        ' 顯示帳單內容
        vSQL = "SELECT *"
        vSQL = vSQL & " From OCHECK"
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
        vSQL = vSQL & " ORDER BY CheckNo"
        ' Only the first matching row is read; when there is none, the bill is abandoned after
        ' only the reset and alignment commands have been sent.
        rsX = goFC.Execute(vSQL, 0)
        If rsX.EOF Then GoTo NormalExit

        vCheckDate = rsX.Item("CheckDate") & ""
        vCheckAmt = Val(rsX.Item("CheckAmt") & "")
        sCheckTime = rsX.Item("BillTime") & ""
        vService = Val(rsX.Item("Service") & "")
        vOrderAmt = Val(rsX.Item("OrderAmt") & "")
        vTax = Val(rsX.Item("Tax") & "")
        vDiscount = ValFS(rsX.Item("Discount") & "")
        vDeductAmt = Val(rsX.Item("DeductAmt") & "")
        vServID = rsX.Item("ServID") & ""
        vUserID = rsX.Item("UserID") & ""
        vRemark = rsX.Item("Remark") & ""
        vCustTotal = rsX.Item("CustTotal") & ""
        vCustNO = rsX.Item("CustNO") & ""
        ' 現金
        vCashAmt = Val(rsX.Item("CashAmt") & "")
        vPayAmt1 = Val(rsX.Item("PayAmt1") & "")
        vPayAmt2 = Val(rsX.Item("PayAmt2") & "")
        vPayAmt3 = Val(rsX.Item("PayAmt3") & "")
        vPayAmt4 = Val(rsX.Item("PayAmt4") & "")
        vVIPNo = rsX.Item("VIPNo") & ""

        vTotQty = 0

        vPayType = rsX.Item("PayType") & ""

        vTblName = ""
        vTblSeq = ""
        sCheckTime = ""
        vOrderNo = ""
        vPID = ""
        vSNo = ""
        ' 顯示訂單內容
        vSQL = "SELECT *"
        vSQL = vSQL & " From ORDERI"
        vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
        vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"
        rsItem = goFC.Execute(vSQL, 0)
        ' The first item row, which sorts lowest by OrderPID, OrderTime and ListNo, supplies the
        ' table name and sequence; the recordset is not advanced, so the item loop below still
        ' starts from this row.
        If Not rsItem.EOF Then
            vOrderPID = rsItem.Item("OrderPID") & ""
            vTblName = rsItem.Item("TblName") & ""
            vTblSeq = rsItem.Item("TblSeq") & ""
        Else
            ' With no item rows, the table name and sequence come from the first ORDERH row for
            ' the check; if that query is also empty they stay blank, and the heading prints with
            ' only the hyphen after the bracketed label.
            vSQL = "SELECT *"
            vSQL = vSQL & " FROM ORDERH h "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & " order by OrderPID "
            rsH = goFC.Execute(vSQL, 0)
            If Not rsH.EOF Then
                vOrderPID = rsH.Item("OrderPID") & ""
                vTblName = rsH.Item("TblName") & ""
                vTblSeq = rsH.Item("TblSeq") & ""
            End If
        End If


        vCheckNo = pvCheckNo
        ' 規格命令
        sData = vbEsc & Chr(33) & Chr(48)
        PortPut(lnPortHn, sData)
        ' 字體大小
        sData = vbFS & Chr(33) & Chr(12)
        PortPut(lnPortHn, sData)

        sData = vbEsc & Chr(97) & Chr(0)
        PortPut(lnPortHn, sData)
        sData = "[" & _T("帳單", "") & "]" & vTblName & "-" & vTblSeq & vbNewLine

        PortPut(lnPortHn, sData)
        ' 設定出單後自動抬紙
        sData = vbEsc & Chr(100) & Chr(1)
        PortPut(lnPortHn, sData)

        ' 規格命令
        sData = vbEsc & Chr(33) & Chr(0)
        PortPut(lnPortHn, sData)
        ' 字體大小
        sData = vbFS & Chr(33) & Chr(0)
        PortPut(lnPortHn, sData)

        sData = vbEsc & Chr(97) & Chr(0)
        PortPut(lnPortHn, sData)

        vHead0 = ""
        vHead1 = ""
        vHead2 = ""
        vHead3 = ""
        '列印於客單上之統編
        sEndPrnTax = ""

        If sEndPrnTax = "Y" Then
            If goFC.GetParamValue("InvHead0", vHead0) Then
                vHead0 = UCase(vHead0)
            End If
            If goFC.GetParamValue("InvHead1", vHead1) Then
                vHead1 = UCase(vHead1)
            End If
            If goFC.GetParamValue("InvHead2", vHead2) Then
                vHead2 = UCase(vHead2)
            End If
            If goFC.GetParamValue("InvHead3", vHead3) Then
                vHead3 = UCase(vHead3)
            End If

            sData = vbEsc & Chr(97) & Chr(1)
            PortPut(lnPortHn, sData)
            sData = "" & vHead0 & vbNewLine
            PortPut(lnPortHn, sData)
            If vHead1 <> "" Then
                sData = vHead1 & vbNewLine
                PortPut(lnPortHn, sData)
            End If
            If vHead2 <> "" Then
                sData = vHead2 & vbNewLine
                PortPut(lnPortHn, sData)
            End If
            If vHead1 & vHead2 = "" Then
                vHead3 = ""
            End If
            If vHead3 <> "" Then
                sData = vHead3 & vbNewLine
                PortPut(lnPortHn, sData)
            End If
            sData = vbEsc & Chr(97) & Chr(0)
            PortPut(lnPortHn, sData)
        End If


        ' ESC 3 35 sets the line spacing to 35 motion units for the rest of the bill.
        sData = vbEsc & Chr(51) & Chr(35)
        PortPut(lnPortHn, sData)

        '編號
        sData = _T("單號", "") & ": " & vCheckNo & " "
        PortPut(lnPortHn, sData & vbNewLine)
        '機台
        sData = _T("機台", "") & ": " & gPOSID & vbNewLine
        PortPut(lnPortHn, sData)
        '時間
        sData = _T("時間", "") & ": " & gOPDate & "  " & Format(Now, "HH:mm")
        sData = sData & vbNewLine
        PortPut(lnPortHn, sData)

        sData = "------------------------------"
        PortPut(lnPortHn, sData & vbNewLine)

        sData = " " & _T("品名", "") & " x " & _T("數量", "") & "            " & _T("金額", "")
        PortPut(lnPortHn, sData & vbNewLine)

        sData = "------------------------------"
        PortPut(lnPortHn, sData & vbNewLine)

        '品名放大字型
        sPrnItemBig = GetSetting("AP7", "KP", "EscP_DH", "")
        If sPrnItemBig = "Y" Then
            '字體大小
            sData = vbEsc & Chr(33) & Chr(16) '雙倍寬
            PortPut(lnPortHn, sData)
            sData = vbFS & Chr(33) & Chr(8) '雙倍高
            PortPut(lnPortHn, sData)
        End If

        vMCount = 0
        vAmt = 0
        miAmt = 0
        ' Each ORDERI row becomes one or two printed lines plus an optional remark line, and
        ' vMCount totals the counted quantities for the line printed after the loop.
        While Not rsItem.EOF
            vItemName = rsItem.Item("ItemName") & ""
            vItemType = rsItem.Item("ItemType") & ""
            vPriceCap = rsItem.Item("PriceCap") & "" '9/10變價品項加註
            vPrice = Val(rsItem.Item("Price") & "") '是0變0免印
            vTypeNo = Val(rsItem.Item("TypeNo") & "")
            vQty = Val(rsItem.Item("Qty") & "")
            vAmt = Val(rsItem.Item("Amt") & "")
            vOrderPID = rsItem.Item("OrderPID") & ""
            vRefKPType = rsItem.Item("RefKPType") & ""
            vServType = rsItem.Item("ServType") & ""
            vItemRemark = rsItem.Item("Remark") & ""

            '套餐主商品0元不印
            If RightFS(vItemName, 2) = ".." And vPrice = 0 Then
                GoTo NextLine
            End If

            vItemName2 = vItemName
            ' The item type decides the name decoration and the count. S2, S3 and SX get a " -"
            ' prefix. A1, T1, AN and TN are wrapped in parentheses and are the only types left out
            ' of vMCount. For example, rows S1 qty 2, A1 qty 1 and S2 qty 2 give a count of 4.
            Select Case vItemType
                Case "S1", "SN"
                    vMCount = vMCount + vQty
                    '飲+
                Case "S2", "S3", "SX"
                    '飲-
                    vItemName2 = " -" & vItemName2
                    '明飲
                    vMCount = vMCount + vQty
                Case "A1", "T1", "AN", "TN"
                    vItemName2 = " (" & vItemName2 & ")"
                    '加料, 炭烤, 酒
                Case "NT"
                    '累加服務費
                    miAmt = miAmt + vAmt
                    vMCount = vMCount + vQty
                Case Else
                    vMCount = vMCount + vQty
            End Select

            sData = ""
            ' A non-empty PriceCap is appended after a hyphen, followed by " x " and the quantity,
            ' for example "Noodles-Large x 2".
            If vPriceCap = "" Then
                sData = sData & vItemName2
            Else
                sData = sData & vItemName2 & "-" & vPriceCap
            End If
            sData = sData & " x " & vQty
            ' When LenB measures the text as at most 22, FixLenLeft fits it to 22 columns,
            ' followed by a space and the amount right-aligned in 5 columns, giving one 28-column
            ' line. Longer text prints alone, and the amount follows on the next line after 23
            ' spaces, so amounts stay in one column either way. For example, "Tea x 2" with amount
            ' 60 becomes the padded text, a space, then "   60".
            If LenB(sData) <= 22 Then
                '品名不超過22個字 / 之後數量折疊起來 / 包含「品名 x 數量」+「金額」共30個字
                sData = FixLenLeft(sData, 22) & " " & FixLenRight(vAmt, 5)
                PortPut(lnPortHn, sData & vbNewLine)
            Else
                '品名超過22個字 / 之後數量折疊起來 / 包含「品名 x 數量」+「金額」共30個字
                sData = sData
                PortPut(lnPortHn, sData & vbNewLine)
                sData = Space(22) & " " & FixLenRight(vAmt, 5)
                PortPut(lnPortHn, sData & vbNewLine)
            End If

            ' The row's Remark prints on an extra line under the item, indented and marked with
            ' "**".
            If vItemRemark <> "" Then
                '品名被水餃類的remark折行
                sData = "  **" & vItemRemark
                sData = sData
                PortPut(lnPortHn, sData & vbNewLine)
            End If

NextLine:
            ' Skipped rows jump to NextLine, so they still reach MoveNext; without it the loop
            ' would never end.
            rsItem.MoveNext()
        End While
        '品名放大字型,還原為原字型
        '字體大小
        sData = vbEsc & Chr(33) & Chr(0)
        PortPut(lnPortHn, sData)
        sData = vbFS & Chr(33) & Chr(0)
        PortPut(lnPortHn, sData)

        sData = "------------------------------"
        PortPut(lnPortHn, sData & vbNewLine)
        ' The count shows vMCount, the sum of the counted quantities; the S1/A1/S2 example above
        ' prints 4.
        sData = "  <" & _T("計", "") & ": " & vMCount & _T("份", "") & ">"
        PortPut(lnPortHn, sData & vbNewLine)

        ' The discount line appears only for a nonzero Discount. It is printed as a negative
        ' amount right-aligned in 8 columns, with the check's Remark in angle brackets when one
        ' exists.
        If vDiscount <> 0 Then
            If vRemark = "" Then
                sData = FixLenRight("-" & FormatFS(vDiscount, gAmtFmt), 8) & _T("元", "") & " "
            Else
                sData = FixLenRight("-" & FormatFS(vDiscount, gAmtFmt), 8) & _T("元", "") & "  <" & vRemark & ">"
            End If
            sData = "折扣額: " & sData
            PortPut(lnPortHn, sData & vbNewLine)
        End If

        sData = ""
        PortPut(lnPortHn, sData & vbNewLine)

        '回復原設定
        sData = vbEsc & Chr(33) & Chr(48)
        PortPut(lnPortHn, sData)

        sData = vbFS & Chr(33) & Chr(12)
        PortPut(lnPortHn, sData)

        sData = _T("總計", "") & ":" & FormatFS(vCheckAmt, gAmtFmt) & _T("元", "")
        PortPut(lnPortHn, sData & vbNewLine)

        '回復原設定
        sData = vbEsc & Chr(33) & Chr(0)
        PortPut(lnPortHn, sData)

        sData = vbFS & Chr(33) & Chr(0)
        PortPut(lnPortHn, sData)
        sData = ""
        PortPut(lnPortHn, sData & vbNewLine)

        ' Caller-supplied text, printed in square brackets on its own line.
        If pvChangeMsg <> "" Then
            sData = "[" & pvChangeMsg & "]"
            PortPut(lnPortHn, sData & vbNewLine)
        End If

        sData = ""
        PortPut(lnPortHn, sData & vbNewLine)

        ' A non-empty psAVMErrorMsg is framed by asterisk rules and blank lines so it stands out
        ' at the foot of the bill.
        If psAVMErrorMsg <> "" Then
            '退款失敗
            sData = ""
            PortPut(lnPortHn, sData & vbNewLine)
            sData = "**************************"
            PortPut(lnPortHn, sData & vbNewLine)
            sData = psAVMErrorMsg
            PortPut(lnPortHn, sData & vbNewLine)
            sData = "**************************"
            PortPut(lnPortHn, sData & vbNewLine)

            sData = ""
            PortPut(lnPortHn, sData & vbNewLine)
        End If

        ' Cut paper
        sData = ""
        PortPut(lnPortHn, sData & vbNewLine)
        ' GS V with 65 and 0 feeds the paper to the cutting position and makes a partial cut,
        ' ending the bill.
        sData = vbGS & Chr(86) & Chr(65) & Chr(0)
        PortPut(lnPortHn, sData)

        ' This line is reached only when every command above was sent without raising an error.
        PrintCheck_K650 = True

NormalExit:
        ' Errors are ignored while closing, so a failed close cannot re-enter ErrHandler.
        On Error Resume Next
        PortClose(lnPortHn)

        Exit Function

ErrHandler:
        ' ErrorProc receives the routine name, then control rejoins NormalExit so the port is
        ' closed and False is returned.
        ErrorProc("PrintCheck_K650")
        GoTo NormalExit
        Resume Next
    End Function

    ''' <summary>
    ''' Prints a refund slip with the machine ID, the time, the caller's message and piRefundAmt,
    ''' followed by a barcode built from the current time and the amount. It returns nothing, so an
    ''' open or print failure shows up only as a message to the user or a call to ErrorProc.
    ''' </summary>
    Sub AVM_RefundNote(ByVal piRefundAmt As Integer, ByVal psMsg As String, Optional ByVal psComPort As String = "COM2")
        On Error GoTo ErrHandler
        Dim sData As String
        Dim sKPFormat As String
        Dim lnPortHn As IntPtr
        Dim lsComPort As String

        sKPFormat = ""
        sData = ""
        lnPortHn = 0

        lsComPort = psComPort
        ' Same open check as the bill: on failure a message names the port and nothing is printed.
        If Not PortOpen(lsComPort, lnPortHn, 9600, 0, 1000, 8) Then
            sKPFormat = _T("無法開啟出單機連接埠", "") & ":" & lsComPort
            frmMsg.ShowMsg(sKPFormat, "", False)
            GoTo NormalExit
        End If

        sData = vbEsc & Chr(64) 'Init
        PortPut(lnPortHn, sData)
        sData = "  ***[" & _T("退款憑單", "") & "]***"
        PortPut(lnPortHn, sData & vbNewLine)
        '機台
        sData = _T("機台", "") & ": " & gPOSID & vbNewLine
        PortPut(lnPortHn, sData)
        '時間
        sData = _T("時間", "") & ": " & gOPDate & "  " & Format(Now, "HH:mm")
        sData = sData & vbNewLine
        PortPut(lnPortHn, sData)
        sData = "----------------------------" & vbNewLine
        PortPut(lnPortHn, sData)
        sData = psMsg & vbNewLine
        PortPut(lnPortHn, sData)
        sData = "----------------------------" & vbNewLine
        PortPut(lnPortHn, sData)
        sData = "退款金額: " & piRefundAmt & vbNewLine
        PortPut(lnPortHn, sData)
        sData = "----------------------------" & vbNewLine
        PortPut(lnPortHn, sData)

        ' Under ESC/POS this prints the buffer and feeds two lines before the barcode.
        sData = vbEsc & Chr(100) & Chr(2) '連續空白行數
        PortPut(lnPortHn, sData)
        'Cados Barcode Setting
        sData = vbGS & Chr(104) & Chr(80) 'Barcode Height Set
        PortPut(lnPortHn, sData)
        sData = vbGS & Chr(119) & Chr(2) 'Set barcode width (0.264mm~0.560mm)
        PortPut(lnPortHn, sData)
        sData = vbGS & Chr(72) & Chr(2) 'Show barcode number
        PortPut(lnPortHn, sData)
        sData = vbGS & Chr(102) & Chr(49) 'Set Barcode Font
        PortPut(lnPortHn, sData)
        '輸出條碼(出單時間 + 退款金額)
        sData = Format(Now, "mmss") & Format(piRefundAmt, "000")
        ' GS k with system 4 selects CODE39 in its NUL-terminated form, so the trailing Chr(0)
        ' marks the end of the data.
        sData = vbGS & Chr(107) & Chr(4) & sData & Chr(0)
        PortPut(lnPortHn, sData)

        sData = vbNewLine
        PortPut(lnPortHn, sData)
        sData = vbNewLine
        PortPut(lnPortHn, sData)
        sData = vbNewLine
        PortPut(lnPortHn, sData)
        sData = "----------------------------" & vbNewLine
        PortPut(lnPortHn, sData)

        ' Five feed lines carry the printed text past the cutter before the partial cut below.
        sData = vbEsc & Chr(100) & Chr(5) '連續空白行數
        PortPut(lnPortHn, sData)
        sData = vbGS & Chr(86) & Chr(65) & Chr(0)
        PortPut(lnPortHn, sData)

NormalExit:
        On Error Resume Next
        ' The close is attempted on every exit, after errors too, and any error it raises is
        ' ignored.
        PortClose(lnPortHn)

        Exit Sub
ErrHandler:
        ErrorProc("AVM_RefundNote")
        GoTo NormalExit
        Resume Next
    End Sub
End Class
