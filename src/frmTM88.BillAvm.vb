' Prints a customer bill for one check number on a receipt printer attached to a serial port. It
' opens the port and sends control sequences, then reads the check header from OCHECK, joined
' invoice numbers from INVOICE, and item rows from ORDERI. When ORDERI has no rows, it takes table
' details from ORDERH instead. The header, item lines, quantity total, discount, grand total,
' change message and an optional error block are printed in that order, then the paper is cut. As
' side effects it sets the form fields mvServID, mvUserID, mvPayTypeDscp and mvOrderPID, and it
' calls PortClose on every exit path.
Imports C1.Win.C1FlexGrid
Imports bmModule
Imports bmUtility
Imports bmDef
Imports bmADODB

Partial Public Class frmTM88
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True in an Object only when printing reaches the cut command, and False otherwise.
    ''' pvChangeMsg is printed in brackets after the grand total, and a non-empty psAVMErrorMsg is
    ''' printed between two rows of stars near the bottom. psComPort defaults to COM2.
    ''' </summary>
    Function AVM_PrintCheck(ByVal pvCheckNo As String, ByVal pvChangeMsg As String, Optional ByVal psComPort As String = "COM2", Optional ByVal psAVMErrorMsg As String = "") As Object
        On Error GoTo EH
        Dim rc As Object
        Dim vAmt As Integer
        Dim vItemID As String
        Dim vItemName As String
        Dim vRefNo As String, vStr As String, vStr1 As String
        Dim vPayAmt As String, vPayAmt1 As Integer, vPayAmt2 As Integer, vPayAmt3 As Integer, vPayAmt4 As Integer
        Dim vPortName As String
        Dim vHandle As IntPtr
        Dim vItemType As String
        Dim vPCount, vOPCount As Integer
        Dim vTtlAmt As Integer, vBillTime As String
        Dim vDisc As Decimal
        Dim vOAmt As Integer
        Dim vService As String
        Dim vDeduct As Integer
        Dim vRemark As String
        Dim vItemRemark As String
        Dim vCashAmt As Integer
        Dim vTax As String
        Dim vCustTot As String
        Dim vLen As Integer
        Dim vCustNo As String
        Dim vItemLine As String
        Dim vCheckDate As String     '20090418 fix
        Dim vRowID As String
        Dim vTotQty, vTotAmt As Integer
        Dim vQty As Integer
        Dim vKPPrinterType, vKPPrinter As String
        Dim vPrintLeftMsg As Boolean
        Dim vMsg As String
        Dim vVIPNo As String
        Dim vBillDiscAmt As Integer
        Dim vPrice, vItemCapStr As String
        Dim vTblName, vOrderPID, vTblSeq, vRefKPType As String
        Dim ADDR1, ADDR2, ADDR3, ADDR4 As String
        Dim rs, rs2, rs3, rs4 As FitsRS
        Dim vPayType, vType, vPayTypeDscp, vPayCorp As String
        Dim vServType As String
        Dim vInvNo As String, vCardType As String
        Dim vHead3 As String, vHead0, vHead1, vHead2 As String
        Dim vPColumn As Integer
        Dim vPName As String
        Dim vTypeNo As String

        rc = False
        vMsg = ""
        vStr = ""

        vHandle = IntPtr.Zero
        vPortName = psComPort

        ' If the port cannot be opened, a message naming the port is shown and nothing is printed.
        ' The function then returns False through EH_EXIT.
        If PortOpen(vPortName, vHandle, 9600, 0, 1000, 8) = False Then
            vMsg = _T("無法開啟出單機連接埠", "") & ":" & vPortName
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo EH_EXIT
        End If

        '開啟出單機
        vStr = Chr(27) & Chr(64)        '初始化出單機
        PortPut(vHandle, vStr)
        DoEvents()

        vStr = Chr(27) & Chr(64)        '初始化出單機
        PortPut(vHandle, vStr)
        DoEvents()

        ' 20131011 加
        vStr = Chr(27) & Chr(97) & Chr(0) '切換為靠左對齊
        PortPut(vHandle, vStr)

        vSQL = "SELECT *"
        ' 20090926
        vSQL = vSQL & " From OCHECK"
        '----- 20080829 -------
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
        '-----END-----
        vSQL = vSQL & " ORDER BY CheckNo"

        ' Only the first row of the result is used. When the check number is not found, the
        ' printer has been initialized but nothing else is printed, and the function returns
        ' False.
        rs = goFC.Execute(vSQL, 0)
        If rs.EOF Then GoTo EH_EXIT

        '帳號/帳單時間/服務費/(加收)/人數/服務人員/座號
        vCheckDate = "" & rs("CheckDate")          '20090418 fix
        vTtlAmt = Val("" & rs("CheckAmt"))
        vBillTime = "" & rs("BillTime")
        vService = Val("" & rs("Service"))  '改行列印時不format
        vOAmt = Val("" & rs("OrderAmt"))
        vTax = Val("" & rs("Tax"))  '改行列印時不format
        vDisc = Val("" & rs("Discount"))
        vDeduct = Val("" & rs("DeductAmt"))
        mvServID = "" & rs("ServID")
        mvUserID = "" & rs("UserID")
        vRemark = "" & rs("Remark")
        vCustTot = "" & rs("CustTotal")
        vCustNo = "" & rs("CustNO")
        vCashAmt = Val("" & rs("CashAmt"))
        vPayAmt1 = Val("" & rs("PayAmt1"))
        vPayAmt2 = Val("" & rs("PayAmt2"))
        vPayAmt3 = Val("" & rs("PayAmt3"))
        vPayAmt4 = Val("" & rs("PayAmt4"))
        vVIPNo = "" & rs("VIPNo")
        vBillDiscAmt = 0
        vPayType = "" & rs("PayType")
        '----------------------------------------
        '取付款名稱
        vPayTypeDscp = ""
        ' Picks the payment label kept in mvPayTypeDscp. An empty PayType counts as cash, shown as
        ' (現收) when CheckAmt is above 0 and as (結帳) when it is 0 or negative. A code that
        ' GetCodeDscp cannot resolve becomes (複式). A resolved code with cash, for example 信用卡 with
        ' CashAmt 100, becomes (信用卡+現金).
        If vPayType = "" Then
            vPayTypeDscp = _T("現收", "")
            If vTtlAmt > 0 Then
                mvPayTypeDscp = "(" & _T("現收", "") & ")"
            Else
                mvPayTypeDscp = "(" & _T("結帳", "") & ")"
            End If
        Else
            If GetCodeDscp("PayType", vPayType, vPayTypeDscp, "", Nothing) = False Then
                mvPayTypeDscp = "(" & _T("複式", "") & ")"
            Else
                If vCashAmt > 0 Then
                    mvPayTypeDscp = "(" & vPayTypeDscp & "+" & _T("現金", "") & ")"
                Else
                    mvPayTypeDscp = "(" & vPayTypeDscp & ")"
                End If
            End If
        End If
        '--------------------------------------
        vInvNo = ""
        vCardType = ""
        '----------------------------------------
        If vBillTime <> "" And msPrintCheckInvNo = "Y" Then      '2010/05/03
            vSQL = "Select * From INVOICE "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & "   AND DelMark = '' "
            vSQL = vSQL & " ORDER BY InvNo"
            rs2 = FitsDB.goFC.Execute(vSQL, 0)
            Do While rs2.EOF = False
                If vInvNo = "" Then
                    vInvNo = "" & rs2("InvNo")
                    vCardType = "" & rs2("CardType")
                Else
                    vInvNo = vInvNo & "/" & rs2("InvNo") & ""
                    vCardType = vCardType & "/" & rs2("CardType") & ""
                End If
                rs2.MoveNext()
            Loop
        End If
        '-----------------------------------------
        If vPayTypeDscp = _T("信用卡", "") Then
            If gvInputCardType = "Y" Then
                mvPayTypeDscp = mvPayTypeDscp & "" & vCardType
            End If
        End If
        vTblName = ""
        vRefKPType = ""
        vTblSeq = ""
        ' 20131011
        vSQL = "SELECT *"
        vSQL = vSQL & " From ORDERI"
        vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(pvCheckNo, False)
        vSQL = vSQL & " order by OrderPID, OrderTime, ListNo"
        ' rs2 stays on its first row, which supplies the table name and sequence here and is also
        ' the first item printed by the loop below. In the ORDERH fallback, rs2 is already at EOF,
        ' so no item lines are printed at all.
        rs2 = FitsDB.goFC.Execute(vSQL, 0)
        If rs2.EOF = False Then
            vOrderPID = "" & rs2("OrderPID")
            vTblName = "" & rs2("TblName")
            vTblSeq = "" & rs2("TblSeq")
            mvOrderPID = vOrderPID
        Else
            vSQL = "SELECT *"
            vSQL = vSQL & " FROM ORDERH h "
            vSQL = vSQL & " WHERE CheckNo = " & QuotStr(pvCheckNo, False)
            vSQL = vSQL & " order by OrderPID "
            rs3 = FitsDB.goFC.Execute(vSQL, 0)
            If rs3.EOF = False Then
                vOrderPID = "" & rs3("OrderPID")
                vTblName = "" & rs3("TblName")
                vTblSeq = "" & rs3("TblSeq")
            End If
        End If

        vRefNo = pvCheckNo

        ' 20131012
        vStr = Chr(27) & Chr(33) & Chr(48)             '設定文字寬高, 正常大小, 可橫向擴大一倍
        PortPut(vHandle, vStr)
        vStr = Chr(28) & Chr(33) & Chr(12)             '設定文字寬高, 正常大小, 可橫向擴大一倍
        PortPut(vHandle, vStr)
        vStr = Chr(27) & Chr(97) & Chr(0) '切換為靠左對齊
        PortPut(vHandle, vStr)
        ' msPrintNoSeqNo set to Y drops the -TblSeq suffix from the title line.
        If msPrintNoSeqNo = "Y" Then
            vStr = "[" & _T("帳單", "") & "]" & vTblName & vbCrLf
        Else
            vStr = "[" & _T("帳單", "") & "]" & vTblName & "-" & vTblSeq & vbCrLf
        End If
        PortPut(vHandle, vStr)
        vStr = Chr(27) & Chr(100) & Chr(1)
        PortPut(vHandle, vStr)
        vStr = Chr(27) & Chr(33) & Chr(0)             '設定文字寬高, 正常大小, 不可橫向擴大一倍
        PortPut(vHandle, vStr)
        vStr = Chr(28) & Chr(33) & Chr(0)             '設定文字寬高, 正常大小, 不可橫向擴大一倍
        PortPut(vHandle, vStr)
        vStr = Chr(27) & Chr(97) & Chr(0) '切換為靠左對齊
        PortPut(vHandle, vStr)
        vStr = Chr(27) & Chr(51) & "F" '35x(1/400x16)=1.4040
        PortPut(vHandle, vStr)

        vStr = Chr(28) & Chr(83) & Chr(0) & Chr(2) '設定漢字字元間距
        PortPut(vHandle, vStr)

        vStr = Chr(27) & Chr(32) & Chr(1)   '設定ASCII字元間距
        PortPut(vHandle, vStr)

        vHead0 = "" : vHead1 = "" : vHead2 = "" : vHead3 = ""
        ' Each header line is upper-cased only when its parameter was found. Head0 is printed even
        ' when empty, which leaves a blank line.
        If msPrintCheckInvHead = "Y" Then
            If goFC.GetParamValue("InvHead0", vHead0) Then vHead0 = UCase(vHead0)
            If goFC.GetParamValue("InvHead1", vHead1) Then vHead1 = UCase(vHead1)
            If goFC.GetParamValue("InvHead2", vHead2) Then vHead2 = UCase(vHead2)
            If goFC.GetParamValue("InvHead3", vHead3) Then vHead3 = UCase(vHead3)

            ' 20120209 
            vStr = Chr(27) & Chr(97) & Chr(1) '切換為置中對齊
            PortPut(vHandle, vStr)
            vStr = vHead0 & vbCrLf            '第一行
            PortPut(vHandle, vStr)

            If vHead1 <> "" Then              '20120419
                vStr = vHead1 & vbCrLf            '第二行
                PortPut(vHandle, vStr)
            End If

            If vHead2 <> "" Then              '20120419
                vStr = vHead2 & vbCrLf            '第三行
                PortPut(vHandle, vStr)
            End If

            ' The & operator binds tighter than =, so this tests whether both Head1 and Head2 are
            ' empty. In that case Head3 is suppressed.
            If vHead1 & vHead2 = "" Then
                vHead3 = ""
            End If

            If vHead3 <> "" Then             '20120803
                vStr = vHead3 & vbCrLf       '第四行
                PortPut(vHandle, vStr)
            End If

            vStr = Chr(27) & Chr(97) & Chr(0) '切換為靠左對齊
            PortPut(vHandle, vStr)
        End If

        vStr = _T("單號", "") & ": " & vRefNo & " "           '20080521
        PortPut(vHandle, vStr & vbCrLf)

        vStr = _T("機台", "") & ": " & gPOSID & vbCrLf    '20080521
        PortPut(vHandle, vStr)
        ' The date is the POS operation date gOPDate and the time is the current clock time, not
        ' the check's BillTime or CheckDate.
        vStr = _T("時間", "") & ": " & gOPDate & "  " & Format(Now, "HH:mm")
        vStr = vStr & vbCrLf
        PortPut(vHandle, vStr)
        '---------------------------------------------
        ' 2009/06/03 改為顯示發票號碼
        ' 20151118
        If msPrintCheckInvNo = "Y" Then
            vStr = _T("發票號碼", "") & ": " & vInvNo
            PortPut(vHandle, vStr & vbCrLf)
        End If
        '-------------------------------------------------

        vStr = Chr(27) & Chr(51) & "F" '35x(1/400x16)=1.4040
        PortPut(vHandle, vStr)
        vStr = Chr(28) & Chr(83) & Chr(0) & Chr(2) '設定漢字字元間距
        PortPut(vHandle, vStr)
        vStr = Chr(27) & Chr(32) & Chr(1)   '設定ASCII字元間距
        PortPut(vHandle, vStr)

        ' The separator is 28 characters wide, matching an item line: a 22-character name field,
        ' one space and a 5-character amount.
        vStr = "----------------------------"
        PortPut(vHandle, vStr & vbCrLf)

        vStr = " " & _T("品名", "") & " x " & _T("數量", "") & "          " & _T("金額", "")

        PortPut(vHandle, vStr & vbCrLf)

        vStr = "----------------------------"
        PortPut(vHandle, vStr & vbCrLf)

        ' 20061222
        '---------------------------------------
        ' 2007/12/27 原'優佑NP-216RF型號(A,將單頭調小一號)'
        vKPPrinter = GetSetting("AP7", "KP", "EscP_DH", "")
        '20090317 EscP fix
        If vKPPrinter = "Y" Then
            '----------------------------------------
            vStr = Chr(27) & Chr(33) & Chr(16)
            PortPut(vHandle, vStr)
            vStr = Chr(28) & Chr(33) & Chr(8)
            PortPut(vHandle, vStr)
        End If
        ' 20121209
        vTotQty = 0 : vPCount = 0
        vTotAmt = 0
        Do Until rs2.EOF
            vItemName = "" & rs2("ItemName")
            vItemType = "" & rs2("ItemType")
            vItemCapStr = "" & rs2("PriceCap")
            vPrice = Val("" & rs2("Price"))
            vTypeNo = Val("" & rs2("TypeNo")) '2013/06/14
            vQty = Val("" & rs2("Qty"))
            vAmt = Val("" & rs2("Amt"))
            vOrderPID = "" & rs2("OrderPID")
            vRefKPType = "" & rs2("RefKPType")
            vServType = "" & rs2("ServType")
            vItemRemark = "" & rs2("Remark")
            '-------------------------------------------------
            '2011/09/14
            ' 料理溫度中的備註項, 品名末碼是 .. 且 Price = 0 的 Item 不列印
            If RightFS(vItemName, 2) = ".." And vPrice = 0 Then
                GoTo Line_Next
            End If
            '-------------------------------------------------
            '品名(數量)()

            vStr = vItemName
            ' The service type is shown in brackets unless mvChkNoServType is Y or the table name
            ' begins with one of the takeaway or delivery prefixes. The match compares the first
            ' two characters of the table name.
            If vServType <> "" Then
                If mvChkNoServType <> "Y" Then
                    Select Case LeftFS(vTblName, 2)   '2013/10/22
                        Case _T("外賣", ""), _T("外帶", ""), _T("外送", "")
                        Case Else
                            vStr = vStr & "[" & vServType & "]"
                    End Select
                End If
            End If

            ' Main items (S1, SN) are counted as they stand. Sub-items (S2, S3, SX) are indented
            ' with " -" and counted. Add-ons (A1, T1, AN, TN) are wrapped in parentheses and not
            ' counted, and any other type is counted. For example, 2 of S1, 1 of S2 and 1 of A1
            ' give a total of 3.
            Select Case vItemType
                Case "S1", "SN"
                    vTotQty = vTotQty + vQty
                Case "S2", "S3", "SX"
                    vStr = " " & "-" & vStr
                    vTotQty = vTotQty + vQty
                Case "A1", "T1", "AN", "TN"
                    vStr = " " & "(" & vStr & ")"
                Case "NT"
                    vTotAmt = vTotAmt + vAmt
                    vTotQty = vTotQty + vQty
                Case Else
                    vTotQty = vTotQty + vQty
            End Select
            vItemLine = ""
            If vItemCapStr = "" Then
                vItemLine = vItemLine & vStr
            Else
                ' A PriceCap text, when present, is attached after a dash and before the quantity,
                ' for example Tea-L x2.
                vItemLine = vItemLine & vStr & "-" & vItemCapStr
            End If
            vItemLine = vItemLine & " " & "x" & vQty

            ' A line measured by LenB at up to 22 is padded to 22, followed by the amount
            ' right-aligned in 5, giving one 28-character line. A longer line gets its own row,
            ' and the amount goes on the next row under the same amount column.
            If LenB(vItemLine) <= 22 Then
                vStr = FixLenLeft(vItemLine, 22)
                vStr = vStr & " " & FixLenRight(vAmt, 5)
                PortPut(vHandle, vStr & vbCrLf)
            Else
                vStr = vItemLine
                PortPut(vHandle, vStr & vbCrLf)
                vStr = Space(22) & " " & FixLenRight(vAmt, 5)
                PortPut(vHandle, vStr & vbCrLf)
            End If

            ' An item remark goes on its own line, indented and prefixed with **.
            If vItemRemark <> "" Then
                vItemLine = "  **" & vItemRemark
                vStr = vItemLine
                PortPut(vHandle, vStr & vbCrLf)
            End If
Line_Next:
            rs2.MoveNext()
        Loop

        '-------------------------------------------------
        ' 20061222
        vStr = Chr(27) & Chr(33) & Chr(0)
        PortPut(vHandle, vStr)
        vStr = Chr(28) & Chr(33) & Chr(0)
        PortPut(vHandle, vStr)

        '----- 20080814
        vStr = "----------------------------"
        PortPut(vHandle, vStr & vbCrLf)
        ' Shows vTotQty, which counts only the item types counted in the loop, excluding skipped
        ' rows and add-ons.
        vStr = "          " & "<" & _T("計", "") & ": " & vTotQty & _T("份", "") & ">"
        PortPut(vHandle, vStr & vbCrLf)
        ' 2013/03/25 增加，若有折扣則列印
        If vDisc <> 0 Then
            If vRemark = "" Then
                '20151127 漏加備註
                vStr = FixLenRight("-" & Format(vDisc, gAmtFmt), 8) & _T("元", "") & " "
            Else
                '20201110 
                vStr = FixLenRight("-" & Format(vDisc, gAmtFmt), 8) & _T("元", "") & "  <" & vRemark & ">"
            End If
            vStr = "折扣額: " & vStr
            PortPut(vHandle, vStr & vbCrLf)
        End If

        '----- 2009/09/23 補印總金額----
        vStr = ""
        PortPut(vHandle, vStr & vbCrLf)
        ' The grand total is printed in enlarged text using FormatFS, and the size is reset
        ' straight afterwards so that later lines print at normal size.
        vStr = Chr(27) & Chr(33) & Chr(48)
        PortPut(vHandle, vStr)
        vStr = Chr(28) & Chr(33) & Chr(12)
        PortPut(vHandle, vStr)
        vStr = _T("總計", "") & ":" & FormatFS(vTtlAmt, gAmtFmt) & _T("元", "")
        PortPut(vHandle, vStr & vbCrLf)
        '20140915
        vStr = Chr(27) & Chr(33) & Chr(0)
        PortPut(vHandle, vStr)
        vStr = Chr(28) & Chr(33) & Chr(0)
        PortPut(vHandle, vStr)
        '2013/02/27 轉到左邊印
        If pvChangeMsg <> "" Then
            ' No line break is sent here. The empty string plus CRLF that follows ends this line.
            vStr = "  [" & pvChangeMsg & "]"
            PortPut(vHandle, vStr)
        End If

        vStr = ""
        PortPut(vHandle, vStr & vbCrLf)

        ' The error text is framed by star rows and blank lines so that it stands apart from the
        ' bill.
        If psAVMErrorMsg <> "" Then
            vStr = ""
            PortPut(vHandle, vStr & vbCrLf)
            vStr = "****************************"
            PortPut(vHandle, vStr & vbCrLf)
            vStr = psAVMErrorMsg
            PortPut(vHandle, vStr & vbCrLf)
            vStr = "****************************"
            PortPut(vHandle, vStr & vbCrLf)
            vStr = ""
            PortPut(vHandle, vStr & vbCrLf)
        End If
        vStr = ""
        PortPut(vHandle, vStr & vbCrLf)

        '20140915 
        vStr = Chr(27) & Chr(100) & Chr(1) '列印並進入C頁
        PortPut(vHandle, vStr)

        ' Sent after the final feed, so the bill is cut at the end of the printed text.
        vStr = Chr(29) & Chr(86) & Chr(0) '設定刀具切割
        PortPut(vHandle, vStr)

        rc = True
EH_EXIT:
        ' Resume Next keeps a failure in PortClose from re-entering the handler. rc is still False
        ' unless every step before the cut completed.
        On Error Resume Next
        PortClose(vHandle)
        AVM_PrintCheck = rc
        Exit Function
EH:
        ' After the error is reported, control jumps back to EH_EXIT so that the port is closed
        ' and False is returned.
        ErrorProc("AVM_PrintCheck")
        GoTo EH_EXIT
        Resume Next
    End Function

End Class
