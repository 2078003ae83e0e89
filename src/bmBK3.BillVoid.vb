' Voids a check by saving its amounts as pipe-separated text in remark columns and then zeroing
' them in OCHECK, ORDERH, ORDERI and VCARDLOG, with every table keyed by the check number.
' CheckVoid reads the OCHECK row to build the backup text and stops early if that row's Remark
' already starts with the void prefix. It then marks the check deleted, rewrites each ORDERH row
' of the check, and updates ORDERI and VCARDLOG with SQL that depends on the database type. It
' shares the module-level vSQL, vMsg, goFC, gUserID and gvCustApp.
Partial Module bmBK3

    ''' <summary>
    ''' psCheckNo goes through QuotStr into every WHERE clause. If no OCHECK row matches, vStr stays
    ''' as the bare prefix and vChkRemark stays empty. The OCHECK update then affects no rows, which
    ''' is only logged, and the later steps still run.
    ''' </summary>
    Public Function CheckVoid(ByVal psCheckNo As String) As Boolean
        On Error GoTo ErrPro
        CheckVoid = False
        Dim rsChk As FitsRS
        Dim vOldCheckNo, vStr As String
        Dim vChkRemark As String = ""
        Dim vAmt, vOrderPID As Object
        Dim vRNo As Object
        Dim vRecords As Integer
        vOldCheckNo = psCheckNo
        vStr = _T("作廢")
        vSQL = "Select * From OCHECK "
        vSQL &= " WHERE CheckNo = " & QuotStr(vOldCheckNo)
        rsChk = goFC.Execute(vSQL, 0)
        If Not rsChk.EOF Then
            ' There is no separator after the prefix, and zero amounts leave empty slots. For
            ' example, OrderAmt 100, Tax 5, CheckAmt 105 and every other amount zero gives the
            ' prefix, then 100|||5|105|||||||, then MiscAmt.
            vStr &= rsChk.Fields("OrderAmt") & "|"
            ' Appending "" turns a null field into an empty string, which Val reads as 0, so a
            ' null amount leaves an empty slot.
            If Val(rsChk.Fields("Service") & "") = 0 Then
                vStr &= "|"
            Else
                vStr = vStr & rsChk.Fields("Service") & "|"
            End If
            If Val(rsChk.Fields("Discount") & "") = 0 Then
                vStr &= "|"
            Else
                vStr = vStr & rsChk.Fields("Discount") & "|"
            End If
            If Val(rsChk.Fields("Tax") & "") = 0 Then
                vStr &= "|"
            Else
                vStr = vStr & rsChk.Fields("Tax") & "|"
            End If
            vStr = vStr & rsChk.Fields("CheckAmt") & "|"
            If Val(rsChk.Fields("CustTotal") & "") = 0 Then
                vStr &= "|"
            Else
                vStr = vStr & rsChk.Fields("CustTotal") & "|"
            End If
            If Val(rsChk.Fields("CashAmt") & "") = 0 Then
                vStr &= "|"
            Else
                vStr = vStr & rsChk.Fields("CashAmt") & "|"
            End If
            If Val(rsChk.Fields("PayAmt1") & "") = 0 Then
                vStr &= "|"
            Else
                vStr = vStr & rsChk.Fields("PayAmt1") & "|"
            End If
            If Val(rsChk.Fields("PayAmt2") & "") = 0 Then
                vStr &= "|"
            Else
                vStr = vStr & rsChk.Fields("PayAmt2") & "|"
            End If
            If Val(rsChk.Fields("PayAmt3") & "") = 0 Then
                vStr &= "|"
            Else
                vStr = vStr & rsChk.Fields("PayAmt3") & "|"
            End If
            If Val(rsChk.Fields("PayAmt4") & "") = 0 Then
                vStr &= "|"
            Else
                vStr = vStr & rsChk.Fields("PayAmt4") & "|"
            End If
            If Val(rsChk.Fields("DeductAmt") & "") = 0 Then
                vStr &= "|"
            Else
                vStr = vStr & rsChk.Fields("DeductAmt") & "|"
            End If
            vStr &= rsChk.Fields("MiscAmt")
            vChkRemark = rsChk.Fields("Remark") & ""
            ' A Remark that already starts with the void prefix shows the check was voided before.
            ' The function then returns False before anything is written.
            If Left(vChkRemark, Len(_T("作廢"))) = _T("作廢") Then
                vMsg = _T("本筆帳單已作廢, 不需重覆作業")
                WriteAPLog(App.EXEName, _T("帳單作廢"), vOldCheckNo & vMsg)
                GoTo ExitSub
            End If
        End If
        ' The backup is cut to 40 characters, and only the shortened text reaches the log, so the
        ' dropped tail is lost.
        If Len(vStr) > 40 Then
            vMsg = _T("備份欄位過長!!")
            vStr = Left(vStr, 40)
            WriteAPLog(App.EXEName, _T("帳單作廢"), _T("備份欄位過長") & "(" & vStr & "), " & _T("已縮小為40碼") & vOldCheckNo)
        End If
        ' The old remark is moved into StoreID below, and it is cut to 12 characters first.
        If Len(vChkRemark) > 12 Then
            WriteAPLog(App.EXEName, _T("帳單作廢"), _T("備份欄位過長") & "(" & vChkRemark & "), " & _T("已縮小為12碼") & vOldCheckNo)
            vChkRemark = Left(vChkRemark, 12)
        End If
        '-- 帳單缺失. 帳單已作廢
        vSQL = "UPDATE OCHECK SET DelMark = 'X' "
        vSQL &= " , OrderAmt = 0, Service = 0, Discount = 0, Tax = 0  "
        vSQL &= " , CheckAmt = 0, CustTotal = 0 , CashAmt = 0"
        vSQL &= " , PayAmt1 = 0, PayAmt2 = 0, PayAmt3 = 0, PayAmt4 = 0 "
        vSQL &= " , DeductAmt = 0 , MiscAmt = 0 "
        ' StoreID keeps the old remark while Remark takes the backup. This prefixed Remark is what
        ' the early check above detects on a repeat call.
        vSQL &= " , StoreID = " & QuotStr(vChkRemark)
        vSQL &= " , Remark = " & QuotStr(vStr)
        vSQL &= " , UserID = " & QuotStr(gUserID)
        vSQL &= " , UpdDate = " & goFC.GetDateString
        vSQL &= " WHERE CheckNo = " & QuotStr(vOldCheckNo)
        goFC.Execute(vSQL, vRecords)
        ' When no row is affected, the function only logs and still goes on to void the orders and
        ' items.
        If vRecords < 1 Then
            vMsg = _T("修改帳單記錄錯誤") & ":" & vOldCheckNo
            WriteAPLog(App.EXEName, _T("帳單作廢"), vMsg)
        Else
            WriteAPLog(App.EXEName, _T("帳單作廢"), vOldCheckNo)
        End If
        '-- 點單缺失. 點單已作廢
        vStr = _T("作廢") & ":"
        vSQL = "Select * From ORDERH "
        vSQL &= " WHERE CheckNo = " & QuotStr(vOldCheckNo)
        rsChk = goFC.Execute(vSQL, 0)
        ' Each order row keeps prefix:OrderAmt|CustTotal|Remark in its own Remark. For example,
        ' 250, 3 and A1 give the prefix, then :250|3|A1, cut to 40 characters.
        Do While Not rsChk.EOF
            ' RNo passes through Val, so it goes into the WHERE clause unquoted as a number.
            vRNo = Val(rsChk.Fields("RNo") & "")
            vOrderPID = rsChk.Fields("OrderPID") & ""
            vAmt = rsChk.Fields("OrderAmt") & ""
            vStr = _T("作廢") & ":" & rsChk.Fields("OrderAmt") & "|" & rsChk.Fields("CustTotal") & "|" & rsChk.Fields("Remark")
            If Len(vStr) > 40 Then
                vMsg = _T("備份欄位過長") & "!!"
                vStr = Left(vStr, 40)
                WriteAPLog(App.EXEName, _T("點單作廢"), _T("備份欄位過長") & "(" & vStr & "), " & _T("已縮小為40碼") & vOldCheckNo)
            End If

            vSQL = "UPDATE ORDERH SET OrderAmt = 0, CustTotal = 0"
            vSQL &= " , CustCount01 = 0, CustCount02 = 0, CustCount03 = 0, CustCount04 = 0 "
            vSQL &= " , Remark = " & QuotStr(vStr)
            vSQL = vSQL & " , UserID = " & QuotStr(gUserID)
            vSQL = vSQL & " , UpdDate = " & gGetDate
            vSQL = vSQL & " WHERE RNo = " & vRNo
            goFC.Execute(vSQL, 0)
            WriteAPLog(App.EXEName, _T("點單作廢"), _T("點單桌次") & ":" & vOrderPID)
            rsChk.MoveNext()
        Loop
        ' From here on, errors are skipped. A failed ORDERI or VCARDLOG remark backup leaves
        ' those amounts as they are and ends with False.
        On Error Resume Next
        ' For every other customer app, item remarks longer than 24 characters are emptied before
        ' the backup text is prepended.
        Select Case gvCustApp
            Case "DRADAVEX"
                'DO NOTHING
            Case Else
                ' Except for DRADAVEX, item remarks longer than 24 characters are cleared, so the
                ' prefix below is added to an empty remark.
                vSQL = "UPDATE ORDERI SET Remark = '' "
                vSQL &= " , UpdDate = " & gGetDate
                vSQL &= " WHERE RefCheckNo = " & QuotStr(vOldCheckNo)
                vSQL &= "   And Len(remark) > 24 "
                WriteLog(vSQL) 'DEBUG
                goFC.Execute(vSQL, 0)
        End Select
        ' Access builds the text with CStr. Other databases use CAST and COALESCE, so a null
        ' Remark does not turn the whole concatenation into null.
        If goFC.Dscp = DBType.Access Then
            vSQL = "UPDATE ORDERI SET Remark = " & QuotStr(_T("作廢") & ":") & " + CStr(Qty) + '|' + CStr(amt) + '|' + Remark "
            vSQL &= " , UpdDate = " & gGetDate
            vSQL &= " WHERE RefCheckNo = " & QuotStr(vOldCheckNo)
        Else
            vSQL = "UPDATE ORDERI SET Remark = " & QuotStr(_T("作廢") & ":") & " + CAST(Qty as Varchar) + '|' + CAST(amt as varchar) + '|' + COALESCE(Remark, '') "
            vSQL &= " , UpdDate = " & gGetDate
            vSQL &= " WHERE RefCheckNo = " & QuotStr(vOldCheckNo)
        End If
        ' Clearing Err first means the test below sees only this statement's failure.
        Err.Clear()
        goFC.Execute(vSQL, 0)
        ' The backup has to succeed before Qty and amt are zeroed, because it is built from them.
        ' On failure the items keep their amounts and the function returns False.
        If Err.Number <> 0 Then GoTo ExitSub
        ' Failures from this point on are not tested. This zeroing can fail and the function still
        ' returns True.
        vSQL = "UPDATE ORDERI SET  Amt = 0 , Qty = 0 "
        vSQL &= " WHERE RefCheckNo = " & QuotStr(vOldCheckNo)
        goFC.Execute(vSQL, 0)
        If goFC.Dscp = DBType.Access Then
            ' These follow the same backup-then-zero order as ORDERI, using TxnAmt and TxnPoint.
            ' Here the prefix is quoted inline rather than through QuotStr.
            vSQL = "UPDATE VCARDLOG SET Remark = '" & _T("作廢") & ":' + CStr(TxnAmt) + '|' + CStr(TxnPoint) + '|' + Remark "
        Else
            vSQL = "UPDATE VCARDLOG SET Remark = '" & _T("作廢") & ":' + CAST(TxnAmt as Varchar) + '|' + CAST(TxnPoint as varchar) + '|' + COALESCE(Remark, '') "
        End If
        vSQL &= " WHERE RefCheckNo = " & QuotStr(vOldCheckNo)
        Err.Clear()
        goFC.Execute(vSQL, 0)
        If Err.Number <> 0 Then GoTo ExitSub
        vSQL = "UPDATE VCARDLOG SET  TxnAmt = 0 , TxnPoint = 0 "
        vSQL &= " WHERE RefCheckNo = " & QuotStr(vOldCheckNo)
        goFC.Execute(vSQL, 0)
        WriteAPLog(App.EXEName, "VCardLog" & _T("作廢"), _T("帳單號碼") & ":" & vOldCheckNo)
        CheckVoid = True
' Every early exit reaches this label with CheckVoid still False.
ExitSub:
        On Error Resume Next
        Exit Function
' Errors raised before the switch to Resume Next land here. They are passed to ErrorProc with this
' function's tag and end with False.
ErrPro:
        ErrorProc("fdBK3_CheckVoid")
        GoTo ExitSub
        Resume Next
    End Function

End Module
