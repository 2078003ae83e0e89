' Exports a recordset to a text stream as comma-joined lines, and computes sales totals for a day,
' a shift or a POS by running aggregate SQL over OCHECK and ORDERI through goFC.Execute. The calc
' functions zero their ByRef outputs first, fill them from the query results, and return True only
' after the last query succeeds. An error jumps to ErrorProc and leaves the result False. Sales
' amount is check total minus tax and NI amount, plus cash-out, prepay and deduct amounts.
' Negative item sums are negated to positive before they are added. CalcDailySales and
' CalcPOSSales use a vSQL that is not local to either method, and every query rebuilds it from
' scratch.
Option Strict Off
Option Explicit On

Partial Module bmBK3
    ''' <summary>
    ''' Writes psFileHeader, then a line of column names, then one line per record, all separated by
    ''' commas.
    ''' </summary>
    Public Function SaveDDTable(ByVal psFileHeader As String, pRST As FitsRS, psw As System.IO.StreamWriter) As Boolean
'載入資料字典

        On Error GoTo ErrorHandler

        ' Defaults to False, so an empty recordset or an error reports failure to the caller.
        SaveDDTable = False

        '先寫入檔案HEADER
        psw.WriteLine(psFileHeader)

        Dim vcFieldName As String
        Dim vHeaderS As String
        Dim viRecCount As Integer
        viRecCount = 0
        vHeaderS = ""

        ' On an empty recordset only psFileHeader has been written, and the function returns
        ' False.
        If pRST.EOF Then Exit Function

        Dim viSkip As Integer
        ' A leading RNO column is skipped in both the name line and the data lines, so names and
        ' values stay aligned.
        If UCase(pRST.FieldName(0)) = "RNO" Then
            viSkip = 1
        Else
            viSkip = 0
        End If

        Dim vi As Integer
        vi = 0

        For vi = viSkip To pRST.FieldCount - 1
            ' The first column gets no leading comma; fields A, B and C give "A,B,C".
            If vi = viSkip Then
                vHeaderS = pRST.FieldName(vi) & ""
            Else
                vHeaderS = vHeaderS & "," & pRST.FieldName(vi) & ""
            End If
        Next
        psw.WriteLine(vHeaderS)

        '寫入表頭後，開始寫入資料
        Dim v As FitsDataType
        Dim vS As String

        While Not pRST.EOF
            viRecCount = viRecCount + 1

            For vi = viSkip To pRST.FieldCount - 1
                ' Appending "" turns a Null field into an empty string before formatting.
                vS = pRST(vi) & ""
                v = pRST.DataType(vi)
                vcFieldName = pRST.FieldName(vi)

                Select Case v
                    Case FitsDataType.Text
                        vS = QuotStr(vS, False)
                    Case FitsDataType.Numeric
                        vS = ValFS(vS)
                    Case FitsDataType.DateTime
                        ' An empty date is written as bare NULL without quotes, unlike every other
                        ' value here.
                        If vS = "" Then
                            vS = "NULL"
                        Else
                            Select Case UCase(vcFieldName)
                                ' FILEDATE and UPDDATE keep their time of day through the
                                ' gCalendar pattern plus HH:mm:ss. Other date columns use
                                ' gCalendar alone, which drops the time.
                                Case "FILEDATE", "UPDDATE"
                                    vS = QuotStr(FormatFS(vS, gCalendar & " HH:mm:ss"), False)
                                Case Else
                                    vS = QuotStr(FormatFS(vS, gCalendar), False)
                            End Select 'UCase(vcFieldName)
                        End If
                    Case Else
                        vS = QuotStr(vS, False)
                End Select 'v


                ' vHeaderS is reused as the row buffer and rebuilt from scratch for each record.
                If vi = viSkip Then
                    vHeaderS = vS & ""
                Else
                    vHeaderS = vHeaderS & "," & vS & ""
                End If
            Next
            psw.WriteLine(vHeaderS)
            ' Advancing here is what ends the loop once EOF is reached.
            pRST.MoveNext()
        End While
        SaveDDTable = True
        Exit Function

ErrorHandler:
        ' Lines already written stay in psw; the caller owns and closes the stream.
        ErrorProc("bmBK3_SaveDDTable")
    End Function
    ''' <summary>
    ''' An empty pay type sums CashAmt, and "1" to "4" sum PayAmt1 to PayAmt4. Any other code sums
    ''' CheckAmt minus CashAmt over checks carrying that PayType. The result reaches pdPayTypeAmt
    ''' only on success.
    ''' </summary>
    Public Function CalcPayTypeAmt(psOPDate As String, psShiftID As String, _
            psPayType As String, ByRef pdPayTypeAmt As Decimal) As Boolean
        Dim vRst As FitsRS
        Dim vSQL As String = ""
        On Error GoTo ErrorHandler
        CalcPayTypeAmt = False
        Dim d As Decimal
        Select Case psPayType
            Case "", "1", "2", "3", "4"
                vSQL = "SELECT Sum(CashAmt) as CashAmt "
                vSQL &= " , Sum(PayAmt1) as PayAmt1 "
                vSQL &= " , Sum(PayAmt2) as PayAmt2 "
                vSQL &= " , Sum(PayAmt3) as PayAmt3 "
                vSQL &= " , Sum(PayAmt4) as PayAmt4 "
                vSQL &= " From OCHECK"
                vSQL &= " Where OPDate = " & goFC.QuotDate(psOPDate)
                ' An empty psShiftID means the whole business day.
                If psShiftID <> "" Then
                    vSQL &= " And ShiftID = " & QuotStr(psShiftID, False)
                End If
                vSQL &= "   AND BillTime <> '' "

                ' One query fetches all five sums, and the inner Select reads only the requested
                ' column.
                vRst = goFC.Execute(vSQL, 0)
                Select Case psPayType
                    Case ""
                        d = ValFS(vRst("CashAmt"))
                    Case "1"
                        d = ValFS(vRst("PayAmt1"))
                    Case "2"
                        d = ValFS(vRst("PayAmt2"))
                    Case "3"
                        d = ValFS(vRst("PayAmt3"))
                    Case "4"
                        d = ValFS(vRst("PayAmt4"))
                End Select
            Case Else
                ' For example, a 500 check paid 200 in cash contributes 300 to its pay type.
                vSQL = "SELECT Sum(CheckAmt - CashAmt) as PayAmt "
                vSQL &= " From OCHECK"
                vSQL &= " Where OPDate = " & goFC.QuotDate(psOPDate)
                If psShiftID <> "" Then
                    vSQL &= " And ShiftID = " & QuotStr(psShiftID, False)
                End If
                vSQL &= "   AND BillTime <> '' "
                vSQL &= "   and PayType = " & QuotStr(psPayType, False)
                vRst = goFC.Execute(vSQL, 0)
                d = ValFS(vRst("PayAmt"))
        End Select
        ' Assigned only after the queries succeed, so on error the caller's value is left
        ' unchanged.
        pdPayTypeAmt = d
        CalcPayTypeAmt = True

        Exit Function
ErrorHandler:
        ErrorProc("CalcPayTypeAmt")
    End Function


    '營業統計
    Public Function CalcDailySales( _
            ByVal pvOPDate, _
            ByVal pvShiftID, _
            ByRef pvCheckAmt, _
            ByRef pvCashOut, _
            ByRef pvPrePayAmt, _
            ByRef pvNIamt, _
            ByRef pvDeductAmt, _
            ByRef pvSalesAmt, _
            ByRef pvCustTotal, _
            ByRef pvCustAvgAmt, _
            ByRef pvTaxAmt, _
            Optional ByRef pdDiscount = 0, _
            Optional ByRef pdDOAmt = 0) As Boolean
        '返回 True/False,其他資料放在ByRef的變數中
        '計算當日營業額(排除內用)
        On Error GoTo ErrorHandler
        ' Returns True only when every query ran. With no billed checks it returns False with all
        ' outputs zero.
        CalcDailySales = False
        Dim vRst As FitsRS
        Dim vMsg As String = ""
        Dim vOPDate
        Dim vShiftID As String
        Dim vCheckAmt As Decimal
        Dim viCheckCount As Integer
        Dim vDeductAmt As Decimal
        Dim viCustTotal As Integer = 0
        Dim vDiscount As Decimal
        Dim vOrderAmt As Decimal
        Dim vService As Decimal
        Dim vTaxAmt As Decimal

        vOPDate = pvOPDate
        vShiftID = pvShiftID


        '2001/4/10
        pvCheckAmt = 0
        ' Outputs are zeroed before any query runs. An error midway therefore leaves zeros, or the
        ' values already filled in.
        pvDeductAmt = 0
        pvCashOut = 0
        pvPrePayAmt = 0
        pvNIamt = 0
        pvDeductAmt = 0
        pvSalesAmt = 0
        pvCustTotal = 0
        pvCustAvgAmt = 0
        pvTaxAmt = 0
        pdDiscount = 0
        pdDOAmt = 0

        vSQL = ""
        vSQL = vSQL & "SELECT OPDate"
        vSQL = vSQL & "   , Sum(OrderAmt) as OrderAmt"
        vSQL = vSQL & "   , Sum(Service) as ServiceAmt"
        vSQL = vSQL & "   , Sum(Discount) as DiscountAmt"
        vSQL = vSQL & "   , Sum(DeductAmt) as DeductAmt"
        vSQL = vSQL & "   , Sum(Tax) as TaxAmt"
        vSQL = vSQL & "   , Sum(CheckAmt) as CheckAmt"
        vSQL = vSQL & "   , Sum(CustTotal) as CustTotal "
        vSQL = vSQL & "   , Count(CheckNo) as CountCheck "
        vSQL = vSQL & " From OCHECK"
        ' Only checks with a bill time and without DelMark X are counted. Grouping by OPDate
        ' yields one row or none.
        vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(vOPDate)
        vSQL = vSQL & "   AND BillTime <> '' "
        vSQL = vSQL & "   AND DelMark <> 'X' "
        If vShiftID <> "" Then
            vSQL = vSQL & "   AND ShiftID = " & QuotStr(vShiftID, False)
        End If
        vSQL = vSQL & " GROUP By OPDate"
        vRst = goFC.Execute(vSQL, 0)
        ' vMsg is set but not shown; the function returns False with zeroed outputs.
        If vRst.EOF Then
            vMsg = "沒有當日交易資料"
            GoTo EXITFUNC
        End If

        vOrderAmt = ValFS(vRst("OrderAmt") & "")
        vService = ValFS(vRst("ServiceAmt") & "")
        vDiscount = ValFS(vRst("DiscountAmt") & "")
        vTaxAmt = ValFS(vRst("TaxAmt") & "")
        viCustTotal = ValFS(vRst("CustTotal") & "")
        viCheckCount = ValFS(vRst("CountCheck") & "")

        vCheckAmt = ValFS(vRst("CheckAmt") & "")
        vDeductAmt = ValFS(vRst("DeductAmt") & "")
        pvDeductAmt = vDeductAmt
        pvCheckAmt = vCheckAmt

        ' A zero or negative headcount falls back to the number of checks: 12 checks with no
        ' CustTotal count as 12 customers.
        If viCustTotal <= 0 Then
            viCustTotal = viCheckCount
        End If
        pvCustTotal = viCustTotal
        pvTaxAmt = vTaxAmt
        pdDiscount = vDiscount

        '2001/04/22
        'DO-折讓 = ORDERI.item price < 0 and  refKPTye <> ''
        Dim DOAmt As Decimal
        DOAmt = 0
        ' DO amount covers negative-priced items with a non-empty RefKPType, excluding names
        ' starting with 支出. In SQL, NULL <> '' is not true, so NULL RefKPType rows fall to the
        ' prepay query instead.
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        ' The WHERE conditions on c make this LEFT JOIN behave like an inner join, dropping items
        ' without a matching check.
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(vOPDate)
        vSQL = vSQL & "   AND c.BillTime <> '' "
        If vShiftID <> "" Then vSQL = vSQL & "   AND c.ShiftID = " & QuotStr(vShiftID, False)
        vSQL = vSQL & "   AND i.Price < 0 "
        vSQL = vSQL & "   AND i.RefKPType <> ''  "
        vSQL = vSQL & "   AND c.DelMark <> 'X' "
        vSQL = vSQL & "   AND Not ( i.ItemName like '支出%' ) "
        vRst = goFC.Execute(vSQL, 0)
        ' Appending "" turns a Null sum into an empty string before ValFS. Multiplying by -1
        ' reports the discount as a positive amount.
        If Not vRst.EOF Then
            '給負的值===================================
            DOAmt = ValFS(vRst("SumAmt") & "") * -1
        End If
        pdDOAmt = DOAmt


        '算 現金支出
        '=ABS(SUM(ORDERI. AMT)) WHERE ITEM PRICE<0 AND ITEMNAME LIKE "支出*" (用現金支出付出去的錢)

        Dim CashOutAmt
        ' Cash-out is negative-priced items named 支出 whatever their RefKPType. Item amounts of
        ' -100 and -50 give 150.
        vSQL = "SELECT Sum(i.Amt) as SumAmt "
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(vOPDate)
        vSQL = vSQL & "   AND c.BillTime <> '' "
        vSQL = vSQL & "   AND i.Price < 0 "
        If vShiftID <> "" Then vSQL = vSQL & "   AND c.ShiftID = " & QuotStr(vShiftID, False)
        vSQL = vSQL & "  AND i.ItemName Like '支出%' "
        vSQL = vSQL & "   AND c.DelMark <> 'X' "
        vRst = goFC.Execute(vSQL, 0)
        CashOutAmt = 0
        If Not vRst.EOF Then
            CashOutAmt = ValFS(vRst("SumAmt") & "") * -1
        End If
        pvCashOut = CashOutAmt

        '算 預付款
        Dim PrepayAmt As Decimal
        PrepayAmt = 0
        ' Prepay is negative-priced items with NULL or empty RefKPType and no 支出 name. With the DO
        ' and cash-out queries, each negative-priced item lands in exactly one of the three.
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(vOPDate)
        vSQL = vSQL & "   AND c.BillTime <> '' "
        If vShiftID <> "" Then vSQL = vSQL & "   AND c.ShiftID = " & QuotStr(vShiftID, False)
        vSQL = vSQL & "   AND i.Price < 0 "
        vSQL = vSQL & "   AND (i.RefKPType is NULL or i.RefKPType = '' ) "
        vSQL = vSQL & "   AND Not ( i.ItemName like '支出%' ) "
        vSQL = vSQL & "   AND c.DelMark <> 'X' "

        vRst = goFC.Execute(vSQL, 0)
        If Not vRst.EOF Then
            PrepayAmt = ValFS(vRst("SumAmt") & "") * -1
        End If
        pvPrePayAmt = PrepayAmt

        'NI AMOUnT
        '食品 = 總(orderi.amt) Where orderi.item price > 0 and ORderi.kptype = "NI"

        Dim NIAMT As Decimal
        NIAMT = 0
        ' NI amount sums positive-priced items marked NI in either RefKPType or ItemType; it stays
        ' positive and is subtracted below.
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(vOPDate)
        vSQL = vSQL & "   AND c.BillTime <> '' "
        If vShiftID <> "" Then vSQL = vSQL & "   AND c.ShiftID = " & QuotStr(vShiftID, False)
        vSQL = vSQL & "   AND i.Price > 0 "
        vSQL = vSQL & "   AND (i.RefKPType = 'NI' or i.ItemType = 'NI' )"
        vSQL = vSQL & "   AND c.DelMark <> 'X' "

        vRst = goFC.Execute(vSQL, 0)
        If Not vRst.EOF Then
            NIAMT = ValFS(vRst("SumAmt") & "")
        End If
        pvNIamt = NIAMT

        ' CheckAmt 10000, NI 500, tax 476, cash-out 200, prepay 300 and deduct 100 give
        ' 10000-500-476+200+300+100 = 9624. DO amount and discount are returned but not used here.
        pvSalesAmt = ((vCheckAmt - NIAMT - vTaxAmt) + CashOutAmt + PrepayAmt + vDeductAmt)

        ' Math.Round rounds to the nearest whole number, with halves going to the even neighbour;
        ' 9624 over 12 customers gives 802.
        If pvCustTotal > 0 Then
            pvCustAvgAmt = _
                Math.Round(pvSalesAmt / pvCustTotal)
        Else
            pvCustAvgAmt = 0  '避免 被0除的問題.
        End If

        CalcDailySales = True
EXITFUNC:

        Exit Function
ErrorHandler:
        ErrorProc("CalcDailySales")
    End Function
    ''' <summary>
    ''' Same sales formula as CalcDailySales, but every query is limited to one POSID through the
    ''' shared vWhere filter. Customer count is the raw CustTotal sum with no fallback to the check
    ''' count.
    ''' </summary>
    Public Function CalcPOSSales( _
            ByVal pvOPDate, _
            ByVal pvPOSID, _
            ByRef pvCheckAmt, _
            ByRef pvTaxAmt, _
            ByRef pvNIamt, _
            ByRef pvCashOut, _
            ByRef pvPrePayAmt, _
            ByRef pvDeductAmt, _
            ByRef pvSalesAmt, _
            ByRef pvCustTotal) As Boolean

        '返回 True/False,其他資料放在ByRef的變數中
        On Error GoTo ErrorHandler
        CalcPOSSales = False
        Dim vRst As FitsRS
        Dim vMsg As String
        Dim vCashOut
        Dim vOPDate

        vOPDate = pvOPDate

        '初始化
        pvCheckAmt = 0
        pvDeductAmt = 0
        pvCashOut = 0
        pvPrePayAmt = 0
        pvNIamt = 0
        pvDeductAmt = 0
        pvSalesAmt = 0

        Dim vCheckAmt
        Dim vCustTotal
        Dim vDeductAmt
        Dim vTaxAmt
        Dim vPOSID

        vPOSID = pvPOSID

        Dim vWhere
        ' Built once and appended to all four queries. It refers to alias c, so the first query
        ' aliases OCHECK as c too.
        vWhere = " Where c.OPDate = " & goFC.QuotDate(pvOPDate)
        vWhere = vWhere & " AND c.BillTIme <> ''  "
        vWhere = vWhere & " AND c.POSID =  " & QuotStr(vPOSID, False)

        vSQL = ""
        vSQL = vSQL & "SELECT Sum(OrderAmt) as OrderAmt"
        vSQL = vSQL & "   , Sum(Service) as ServiceAmt"
        vSQL = vSQL & "   , Sum(Discount) as DiscountAmt"
        vSQL = vSQL & "   , Sum(Tax) as TaxAmt"
        vSQL = vSQL & "   , Sum(DeductAmt) as DeductAmt"
        vSQL = vSQL & "   , Sum(CheckAmt) as CheckAmt"
        vSQL = vSQL & "   , Sum(CustTotal) as CustTotal"
        vSQL = vSQL & " From OCHECK c"
        vSQL = vSQL & vWhere
        vRst = goFC.Execute(vSQL, 0)
        ' This sum query has no GROUP BY, so standard SQL returns one row of Null sums even when
        ' nothing matches.
        If vRst.EOF Then
            vMsg = "沒有當日交易資料"
            GoTo EXITFUNC
        End If
        vCheckAmt = ValFS(vRst("CheckAmt") & "")
        vCustTotal = ValFS(vRst("CustTotal") & "")
        vDeductAmt = ValFS(vRst("DeductAmt") & "")
        vTaxAmt = ValFS(vRst("TaxAmt") & "")

        pvCheckAmt = vCheckAmt
        pvDeductAmt = vDeductAmt
        pvTaxAmt = vTaxAmt
        pvCustTotal = vCustTotal

        '算 現金支出
        '=ABS(SUM(ORDERI. AMT)) WHERE ITEM PRICE<0 AND ITEMNAME LIKE "支出*" (用現金支出付出去的錢)
        vSQL = "SELECT Sum(i.Amt) as SumAmt "
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & vWhere
        ' Cash-out here is selected by item name alone, with no condition on price.
        vSQL = vSQL & "  AND i.ItemName like '支出%' "
        vRst = goFC.Execute(vSQL, 0)
        vCashOut = 0
        If Not vRst.EOF Then
            vCashOut = ValFS(vRst("SumAmt") & "") * -1
        End If
        pvCashOut = vCashOut

        '算 預付款
        Dim vPrepayAmt
        vPrepayAmt = 0
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & vWhere
        vSQL = vSQL & "   AND i.Price < 0 "
        vSQL = vSQL & "   AND (i.RefKPType is NULL or i.RefKPType = '' ) "
        vSQL = vSQL & "   AND not ( i.ItemName like  '支出%' ) "

        vRst = goFC.Execute(vSQL, 0)
        If Not vRst.EOF Then
            vPrepayAmt = ValFS(vRst("SumAmt") & "") * -1
        End If
        pvPrePayAmt = vPrepayAmt

        'NI AMOUnT
        '食品 = 總(orderi.amt) Where orderi.item price > 0 and ORderi.kptype = "NI"

        Dim vNIAMT
        vNIAMT = 0
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & vWhere
        vSQL = vSQL & "   AND i.Price > 0 "
        ' NI here checks RefKPType only, not ItemType.
        vSQL = vSQL & "   AND i.RefKPType = 'NI' "
        vRst = goFC.Execute(vSQL, 0)
        If Not vRst.EOF Then
            vNIAMT = ValFS(vRst("SumAmt") & "")
        End If
        pvNIamt = vNIAMT
        ' With CheckAmt 5000, tax 238, NI 0, cash-out 100, prepay 0 and deduct 0, sales is
        ' 5000-238+100 = 4862.
        pvSalesAmt = _
            (vCheckAmt - vTaxAmt) - vNIAMT _
            + vCashOut + vPrepayAmt + vDeductAmt
        CalcPOSSales = True
EXITFUNC:

        Exit Function
ErrorHandler:
        ErrorProc("CalcPOSSales")
    End Function

End Module
