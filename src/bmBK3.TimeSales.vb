' Computes sales totals for one business date and time window from the check and order-item
' tables, opens a cash drawer through a serial port or a Windows printer driver, and reads
' payment-type and price captions from code tables. CalcTimeSales builds one WHERE clause and
' reuses it in four aggregate queries, so every figure covers the same set of checks. Every
' routine uses On Error GoTo with an ExitProc label for cleanup, and SQL text is assembled in the
' shared vSQL variable before going to goFC.Execute.
Imports ADODB
Imports System.Drawing.Printing

Partial Module bmBK3

    ''' <summary>
    ''' Results come back through the ByRef arguments, and the return value is True only when every
    ''' query succeeds. pvTaxAmt, pvCustTotal and pvCheckCount are not cleared here, so they keep
    ''' the caller's values until the first query returns a row.
    ''' </summary>
    Function CalcTimeSales(pvOPDate, pvTimeB, pvTimeE, ByRef pvCheckAmt, ByRef pvTaxAmt, ByRef pvNIamt, ByRef pvCashOut, ByRef pvPrePayAmt, ByRef pvDeductAmt, ByRef pvSalesAmt, ByRef pvCustTotal, ByRef pvCheckCount) As Boolean
        On Error GoTo ErrorHandler

        Dim lsWhere As Object
        Dim rs As FitsRS
        Dim lnCheckAmt, lnCustTotal, lnCountCheck, lnCashOut As Object
        Dim lnNI, lnDeduct, lnTaxAmt As Object
        Dim lsMsg As String = ""


        Dim lnPrePayAmt As Object

        lnPrePayAmt = pvOPDate

        CalcTimeSales = False
        pvCheckAmt = 0
        pvDeductAmt = 0
        pvCashOut = 0
        pvPrePayAmt = 0
        pvNIamt = 0
        pvDeductAmt = 0
        pvSalesAmt = 0
        ' A begin time later than the end time is a window that wraps past midnight. For example,
        ' 22:00 to 02:00 uses OR, so bills at or after 22:00 or at or before 02:00 on the same
        ' CheckDate are counted. Both bounds are inclusive.
        If pvTimeB > pvTimeE Then
            lsWhere = " Where c.CheckDate = " & goFC.QuotDate(pvOPDate)
            ' Checks whose DelMark is 'X' are left out of every total.
            lsWhere = lsWhere & " AND  c.DelMark <> 'X'  "
            lsWhere = lsWhere & " AND ( c.BillTIme >= " & QuotStr(pvTimeB, False)
            lsWhere = lsWhere & "  OR c.BillTime <= " & QuotStr(pvTimeE, False) & ")"
        Else
            lsWhere = " Where c.CheckDate = " & goFC.QuotDate(pvOPDate)
            lsWhere = lsWhere & " AND c.DelMark <> 'X' "
            lsWhere = lsWhere & " AND c.BillTIme >= " & QuotStr(pvTimeB, False)
            lsWhere = lsWhere & " AND c.BillTime <= " & QuotStr(pvTimeE, False)
        End If

        vSQL = ""
        vSQL = vSQL & "SELECT Sum(OrderAmt) as OrderAmt"
        vSQL = vSQL & "   , Sum(Service) as ServiceAmt"
        vSQL = vSQL & "   , Sum(Discount) as DiscountAmt"
        vSQL = vSQL & "   , Sum(Tax) as TaxAmt"
        vSQL = vSQL & "   , Sum(DeductAmt) as DeductAmt"
        vSQL = vSQL & "   , Sum(CheckAmt) as CheckAmt"
        vSQL = vSQL & "   , Sum(CustTotal) as CustTotal"
        vSQL = vSQL & "   , Count(CheckNo) as CountCheck "
        vSQL = vSQL & " From OCHECK c"
        vSQL = vSQL & lsWhere
        rs = goFC.Execute(vSQL, 0)
        ' An aggregate query without GROUP BY still returns one row when nothing matches, with
        ' Null sums. Appending "" turns a Null into an empty string before ValFS reads it.
        If rs.EOF Then
            lsMsg = "沒有當日交易資料"
            Exit Function
        End If

        lnCheckAmt = ValFS(rs!CheckAmt & "")
        lnCustTotal = ValFS(rs!CustTotal & "")
        lnDeduct = ValFS(rs!DeductAmt & "")
        lnTaxAmt = ValFS(rs!TaxAmt & "")

        pvDeductAmt = lnDeduct

        lnCountCheck = ValFS(rs!CountCheck & "")

        pvTaxAmt = lnTaxAmt

        pvCheckAmt = lnCheckAmt '20150413 
        ' When no customer counts were recorded, the number of checks stands in for them. For
        ' example, 12 checks with a CustTotal sum of 0 give pvCustTotal = 12.
        If lnCustTotal = 0 Then
            pvCustTotal = lnCountCheck
        Else
            pvCustTotal = lnCustTotal
        End If
        pvCheckCount = lnCountCheck

        ' Cash-out lines are ORDERI items whose name starts with '支出'. Their summed Amt is
        ' negated. Because the shared WHERE filters on columns of c, order items with no matching
        ' check drop out, so this LEFT JOIN acts like an inner join.
        vSQL = "SELECT Sum(i.Amt) as SumAmt "
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & lsWhere
        vSQL = vSQL & "  AND i.ItemName Like '支出%' "
        rs = goFC.Execute(vSQL, 0)
        lnCashOut = 0
        If Not rs.EOF Then
            lnCashOut = ValFS(rs!SumAmt & "") * -1
        End If
        pvCashOut = lnCashOut

        lnPrePayAmt = 0
        ' Prepayment lines have a negative price and an empty or Null RefKPType, and they are not
        ' cash-out items. The sum is negated.
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & lsWhere
        vSQL = vSQL & "   AND i.Price < 0 "
        vSQL = vSQL & "   AND (i.RefKPType is NULL or i.RefKPType = '' ) "
        vSQL = vSQL & "   AND Not ( i.ItemName Like '支出%' ) "
        rs = goFC.Execute(vSQL, 0)
        If Not rs.EOF Then
            lnPrePayAmt = ValFS(rs!SumAmt & "") * -1
        End If
        pvPrePayAmt = lnPrePayAmt

        lnNI = 0
        ' This sum takes positive-price items marked 'NI' on either RefKPType or ItemType.
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & lsWhere
        vSQL = vSQL & "   AND i.Price > 0 "
        vSQL = vSQL & "   AND ( i.RefKPType = 'NI' or i.ItemType = 'NI' ) "
        rs = goFC.Execute(vSQL, 0)
        If Not rs.EOF Then
            lnNI = ValFS(rs!SumAmt & "")
        End If
        ' The sales figure that follows removes the NI and tax amounts and adds back cash-out,
        ' prepay and deductions. For example, with CheckAmt 10000, NI 500, tax 476, cash-out 200,
        ' prepay 300 and deduct 100, the result is 10000-500-476+200+300+100 = 9624.
        pvNIamt = lnNI

        '20150413 營業額內含支出
        pvSalesAmt = lnCheckAmt - lnNI - lnTaxAmt + lnCashOut + lnPrePayAmt + lnDeduct

        CalcTimeSales = True

ExitProc:
        On Error Resume Next

        Exit Function
ErrorHandler:
        ' After ErrorProc records the error, control resumes at ExitProc, so the function returns
        ' False.
        ErrorProc("CalcTimeSales")
        Resume ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' The "WINDRV" type goes to the printer-driver routine. "STAR" sends ChrW(7), "CDPORT" sends
    ''' ChrW(23), and any other type sends an ESC p command string through the opened port.
    ''' </summary>
    Sub OPENCASHDRAWER(pvCashDrawerType, pvCashDrawerPort)
        On Error GoTo ErrorHandler
        Dim lhPrinter As IntPtr
        Dim lvCutCode As Object

        If pvCashDrawerType = "WINDRV" Then
            Call OPENCASHDRAWER_WINDRV(pvCashDrawerPort)
            GoTo ExitProc
        End If

        If Not PortOpen(pvCashDrawerPort, lhPrinter, 9600, 0, 1000, 8) Then
            GoTo ExitProc
        End If

        Select Case pvCashDrawerType
            Case "STAR"
                lvCutCode = ChrW(7)
                PortPut(lhPrinter, lvCutCode)
            Case "CDPORT"
                lvCutCode = ChrW(23)
                bmBase.PortPut(lhPrinter, lvCutCode)
            Case Else
                lvCutCode = Chr(27) & "p" & "02" & Chr(250)
                PortPut(lhPrinter, lvCutCode)
        End Select

' This cleanup runs on every exit, including after the WINDRV branch and after a failed PortOpen.
ExitProc:
        On Error Resume Next


        bmBase.PortClose(lhPrinter)
        Exit Sub
ErrorHandler:
        ErrorProc("OpenCashDrawer")
        ' This handler uses Resume Next, so after logging, execution continues at the statement
        ' after the one that failed instead of jumping to cleanup.
        Resume Next


    End Sub

    Public Sub OPENCASHDRAWER_WINDRV(pvPrinter)
        On Error GoTo ErrorHandler

        Dim lsLog As String
        Dim lvCutCode As String = ""
        Dim lhPrinter As IntPtr
        lsLog = ""
        ' When the printer cannot be opened, the error is logged with the printer name and the
        ' routine returns without reaching ExitProc, so EscP_Close is not called.
        If Not EscP_Open(pvPrinter, lhPrinter) Then
            lsLog = _T("出單機連線錯誤", "") & ":" & pvPrinter
            WriteLog(lsLog)
            Exit Sub
        End If

        lvCutCode = Chr(27) & "p" & "02" & Chr(250)
        bmBase.EscP_Text(lhPrinter, lvCutCode)
ExitProc:
        On Error Resume Next
        bmBase.EscP_Close(lhPrinter)
        Exit Sub
ErrorHandler:
        ErrorProc("bmBK3_OPENCASHDRAWER_WINDRV")
        Resume ExitProc
        Resume Next
    End Sub

    ''' <summary>
    ''' All four captions are cleared first, so any pay code 1 to 4 missing from XXCODE comes back
    ''' as "". The function returns True even when no rows match.
    ''' </summary>
    Function getMainPayType(ByRef psPay1Cap As String, ByRef psPay2Cap As String, ByRef psPay3Cap As String, ByRef psPay4Cap As String) As Boolean
        On Error GoTo ErrorHandler
        Dim rs As FitsRS

        getMainPayType = False
        psPay1Cap = ""
        psPay2Cap = ""
        psPay3Cap = ""
        psPay4Cap = ""


        vSQL = "SELECT Code, Dscp"
        vSQL = vSQL & " From XXCODE"
        ' On Postgres, CodeType is uppercased before comparing, so the match ignores case. Other
        ' databases compare against 'PayType' as written.
        If goFC.Dscp = DBType.Postgres Then
            vSQL = vSQL & " WHERE upper(CodeType) = 'PAYTYPE' "
        Else
            vSQL = vSQL & " WHERE CodeType = 'PayType' "
        End If
        vSQL = vSQL & "   AND Code in ('1', '2', '3', '4')"
        vSQL = vSQL & " ORDER BY Code"

        rs = goFC.Execute(vSQL, 0)
        Dim vPayType As Object
        Do While Not rs.EOF
            vPayType = rs!Code
            Select Case vPayType
                Case "1"
                    psPay1Cap = rs!Dscp & ""
                Case "2"
                    psPay2Cap = rs!Dscp & ""
                Case "3"
                    psPay3Cap = rs!Dscp & ""
                Case "4"
                    psPay4Cap = rs!Dscp & ""
            End Select
            rs.MoveNext()
        Loop
        getMainPayType = True

ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorSave("bmBK3_getMainPayType", "")
        Resume ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' This works like getMainPayType, but it also skips rows whose Remark is 'X'. Under SQL
    ''' comparison rules, rows with a Null Remark are excluded as well.
    ''' </summary>
    Function getMainPayType2(ByRef psPay1Cap As String, ByRef psPay2Cap As String, ByRef psPay3Cap As String, ByRef psPay4Cap As String) As Boolean
        On Error GoTo ErrorHandler
        Dim rs As FitsRS

        getMainPayType2 = False
        psPay1Cap = ""
        psPay2Cap = ""
        psPay3Cap = ""
        psPay4Cap = ""


        vSQL = "SELECT Code, Dscp"
        vSQL = vSQL & " From XXCODE"
        If goFC.Dscp = DBType.Postgres Then
            vSQL = vSQL & " WHERE upper(CodeType) = 'PAYTYPE' "
        Else
            vSQL = vSQL & " WHERE CodeType = 'PayType' "
        End If
        vSQL = vSQL & "   AND Code in ('1', '2', '3', '4')"
        vSQL = vSQL & "   AND Remark <> 'X'"
        vSQL = vSQL & " ORDER BY Code"

        rs = goFC.Execute(vSQL, 0)
        Dim vPayType As Object
        Do While Not rs.EOF
            vPayType = rs!Code
            Select Case vPayType
                Case "1"
                    psPay1Cap = rs!Dscp & ""
                Case "2"
                    psPay2Cap = rs!Dscp & ""
                Case "3"
                    psPay3Cap = rs!Dscp & ""
                Case "4"
                    psPay4Cap = rs!Dscp & ""
            End Select
            rs.MoveNext()
        Loop
        getMainPayType2 = True

ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorSave("bmBK3_getMainPayType2", "")
        Resume ExitProc
        Resume Next
    End Function

    Function getPriceCap(pvTypeNo, pvPriceType) As String
        On Error GoTo ErrorHandler
        Dim rs As FitsRS
        Dim PriceCap As String
        getPriceCap = ""
        vSQL = "Select * FROM MENUTYPE"
        ' Val turns a non-numeric type number into 0 before it goes into the SQL.
        vSQL = vSQL & " WHERE TypeNo = " & Val(pvTypeNo)
        rs = goFC.Execute(vSQL, 0)
        If rs.EOF Then
            GoTo ExitProc
        Else
            PriceCap = ""
            ' Only the first matching MENUTYPE row is read. A price type other than "1", "2" or
            ' "3" gives "", and so does a missing menu type.
            Select Case pvPriceType
                Case "1"
                    PriceCap = rs!Price1Cap & ""
                Case "2"
                    PriceCap = rs!Price2Cap & ""
                Case "3"
                    PriceCap = rs!Price3Cap & ""
            End Select
            getPriceCap = PriceCap
        End If


ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("getPriceCap")
        Resume ExitProc
        Resume Next
    End Function

End Module
