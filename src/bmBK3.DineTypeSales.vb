' Computes sales totals for one business date and one table type from the check, order-header and
' order-item tables, and looks up menu type names. CalcTblSales builds one WHERE fragment and
' appends it to five queries, so every figure comes from the same set of checks. Results go back
' through ByRef arguments and a Boolean return. Both functions run SQL through
' FitsDB.goFC.Execute, report errors through ErrorProc and then carry on with the next statement.
Partial Module bmBK3

    ''' <summary>
    ''' Seven outputs, from CheckAmt through SalesAmt, are reset to 0 first. pvCustTotal, pvSeqCount
    ''' and pvService are written only after the check query finds rows, so when there is no data
    ''' they keep the caller's values and the function returns False.
    ''' </summary>
    Function CalcTblSales(
    ByVal pvOPDate As Object,
    ByVal pvShiftID As Object,
    ByVal pvTblType As Object,
    ByRef pvCheckAmt As Object,
    ByRef pvTaxAmt As Object,
    ByRef pvNIamt As Object,
    ByRef pvCashOut As Object,
    ByRef pvPrePayAmt As Object,
    ByRef pvDeductAmt As Object,
    ByRef pvSalesAmt As Object,
    ByRef pvCustTotal As Object,
    ByRef pvSeqCount As Object,
    ByRef pvService As Object,
    ByVal pvPOSID As Object) As Boolean

        'pvTblType = DineIn/TakeOut ，以外為外賣一類

        On Error GoTo ErrorHandler

        Dim vPrePay As Object
        Dim vCashOut As Object
        Dim vSQL As String
        Dim vNI As Object
        Dim vTempRs As FitsRS
        Dim vTempStr As String
        Dim vTaxAmt As Object
        Dim vCheckAmt As Object
        Dim vCustTotal As Object
        Dim vDeductAmt As Object
        Dim vCountH As Object
        Dim vService As Object
        Dim vOPDate As Object
        Dim vTblType As Object
        Dim lbErr As Boolean = False

        CalcTblSales = False
        vOPDate = pvOPDate
        vTblType = pvTblType
        pvCheckAmt = 0
        pvTaxAmt = 0
        pvCashOut = 0  '支出
        pvPrePayAmt = 0 '預收款 vPrePay
        pvNIamt = 0  '內用
        pvDeductAmt = 0
        pvSalesAmt = 0


        '先取得當日交易資料
        vSQL = ""

        ' For the current operating date, checks with a NULL OPDate are also included. Any other
        ' date must match exactly.
        If vOPDate = gOPDate Then
            vSQL = vSQL & " Where (c.OPDate = " & FitsDB.goFC.QuotDate(vOPDate)
            vSQL = vSQL & "        OR c.OPDate is NULL ) "
        Else
            vSQL = vSQL & " Where c.OPDate = " & FitsDB.goFC.QuotDate(vOPDate)
        End If

        'BillTIme是identity值
        vSQL = vSQL & " AND c.BillTIme <> ''  "
        vSQL = vSQL & " AND c.delmark <> 'X'  "

        ' An empty shift ID or POS ID applies no filter on that column.
        If pvShiftID <> "" Then
            vSQL = vSQL & " AND c.ShiftID = " & QuotStr(pvShiftID, False)
        End If
        ' TblType is always filtered on ti, so rows with no matching TblInfo drop out even though
        ' the joins are left joins.
        vSQL = vSQL & " AND ti.TblType =  " & QuotStr(vTblType, False)

        If pvPOSID <> "" Then
            vSQL = vSQL & " AND c.POSID = " & QuotStr(pvPOSID, False)
        End If

        ' vSQL begins with " Where" and uses the aliases c and ti. Each query that appends it must
        ' end its FROM clause just before it and use those same aliases.
        bmADODB.vSQL = ""

        '換資料來源
        bmADODB.vSQL = bmADODB.vSQL & "SELECT distinct c.* "
        ' DISTINCT over c.* keeps one row per check even when several Orderh rows join to it, so
        ' check amounts are not counted more than once.
        bmADODB.vSQL = bmADODB.vSQL & " From ( Orderh h inner Join Ocheck c on h.CheckNo = c.CheckNo )"
        bmADODB.vSQL = bmADODB.vSQL & "       Left Join TblInfo ti "
        bmADODB.vSQL = bmADODB.vSQL & "   ON h.TblName = ti.TblName "
        bmADODB.vSQL = bmADODB.vSQL & vSQL

        vTempRs = FitsDB.goFC.Execute(bmADODB.vSQL, 0)

        If vTempRs.EOF Then
            vTempStr = "沒有當日交易資料"
            Exit Function
        End If

        vCheckAmt = 0
        vCustTotal = 0
        vDeductAmt = 0
        vTaxAmt = 0
        vService = 0

        While vTempRs.EOF = False
            vCheckAmt = vCheckAmt + bmBase.ValFS(vTempRs.rowdata("CheckAmt") & "")
            vCustTotal = vCustTotal + bmBase.ValFS(vTempRs.rowdata("CustTotal") & "")
            vDeductAmt = vDeductAmt + bmBase.ValFS(vTempRs.rowdata("DeductAmt") & "")
            vTaxAmt = vTaxAmt + bmBase.ValFS(vTempRs.rowdata("Tax") & "")
            vService = vService + bmBase.ValFS(vTempRs.rowdata("Service") & "")

            vTempRs.MoveNext()
        End While

        pvCheckAmt = vCheckAmt
        pvDeductAmt = vDeductAmt
        pvTaxAmt = vTaxAmt
        pvCustTotal = vCustTotal

        bmADODB.vSQL = "SELECT Sum(i.Amt) as SumAmt "
        bmADODB.vSQL = bmADODB.vSQL & "  FROM (ORDERI i inner JOIN OCHECK c ON i.RefCheckNo = c.CheckNo ) "
        bmADODB.vSQL = bmADODB.vSQL & "       Left Join TblInfo ti "
        bmADODB.vSQL = bmADODB.vSQL & "   ON i.TblName = ti.TblName "
        bmADODB.vSQL = bmADODB.vSQL & vSQL
        bmADODB.vSQL = bmADODB.vSQL & "  AND i.ItemName like '支出%' "

        vTempRs = FitsDB.goFC.Execute(bmADODB.vSQL, 0)
        vCashOut = 0
        If vTempRs.EOF = False Then
            ' The sum is negated, so 支出 lines totalling -30 give a cash-out of 30.
            vCashOut = bmBase.ValFS(vTempRs.rowdata("SumAmt") & "") * -1
        End If
        pvCashOut = vCashOut

        'OrderI中冠餐，常會出現負的折扣，為了排除這些負數
        vPrePay = 0
        bmADODB.vSQL = "SELECT Sum(i.Amt) as SumAmt"
        bmADODB.vSQL = bmADODB.vSQL & "  FROM (ORDERI i inner JOIN OCHECK c ON i.RefCheckNo = c.CheckNo ) "
        bmADODB.vSQL = bmADODB.vSQL & "       Left Join TblInfo ti "
        bmADODB.vSQL = bmADODB.vSQL & "   ON i.TblName = ti.TblName "
        bmADODB.vSQL = bmADODB.vSQL & vSQL
        ' Sums negative-price lines that have no RefKPType, leaving out 支出 lines already counted
        ' as cash-out, then negates the total. For example, -20 becomes a prepay of 20.
        bmADODB.vSQL = bmADODB.vSQL & "   AND i.Price < 0 "
        bmADODB.vSQL = bmADODB.vSQL & "   AND (i.RefKPType is NULL or i.RefKPType = '' ) "
        bmADODB.vSQL = bmADODB.vSQL & "   AND not ( i.ItemName like '支出%' ) "

        vTempRs = FitsDB.goFC.Execute(bmADODB.vSQL, 0)
        If vTempRs.EOF = False Then
            vPrePay = bmBase.ValFS(vTempRs.rowdata("SumAmt") & "") * -1
        End If

        pvPrePayAmt = vPrePay

        vNI = 0
        bmADODB.vSQL = "SELECT Sum(i.Amt) as SumAmt"
        bmADODB.vSQL = bmADODB.vSQL & "  FROM (ORDERI i inner JOIN OCHECK c ON i.RefCheckNo = c.CheckNo ) "
        bmADODB.vSQL = bmADODB.vSQL & "       Left Join TblInfo ti "
        bmADODB.vSQL = bmADODB.vSQL & "   ON i.TblName = ti.TblName "
        bmADODB.vSQL = bmADODB.vSQL & vSQL
        bmADODB.vSQL = bmADODB.vSQL & "   AND i.Price > 0 "
        bmADODB.vSQL = bmADODB.vSQL & "   AND i.RefKPType = 'NI' "

        vTempRs = FitsDB.goFC.Execute(bmADODB.vSQL, 0)
        If vTempRs.EOF = False Then
            vNI = bmBase.ValFS(vTempRs.rowdata("SumAmt") & "")
        End If
        ' The sales total is CheckAmt - Tax - NI + CashOut + PrePay + Deduct. With 1000, 50, 100,
        ' 30, 20 and 10 that gives 910.
        pvNIamt = vNI

        '小計帳(臨時)
        pvSalesAmt = vCheckAmt - vTaxAmt - vNI + vCashOut + vPrePay + vDeductAmt

        vCountH = 0
        bmADODB.vSQL = ""

        ' There is no DISTINCT here, so every Orderh row joined to a matching check is counted
        ' once toward pvSeqCount.
        bmADODB.vSQL = bmADODB.vSQL & "SELECT count(h.orderpid) as CountH "
        bmADODB.vSQL = bmADODB.vSQL & " From ( Orderh h inner Join Ocheck c on h.CheckNo = c.CheckNo )"
        bmADODB.vSQL = bmADODB.vSQL & "       Left Join TblInfo ti "
        bmADODB.vSQL = bmADODB.vSQL & "   ON h.TblName = ti.TblName "
        bmADODB.vSQL = bmADODB.vSQL & vSQL

        vTempRs = FitsDB.goFC.Execute(bmADODB.vSQL, 0)
        If vTempRs.EOF = False Then
            vCountH = bmBase.ValFS(vTempRs.rowdata("CountH") & "")
        End If
        pvSeqCount = vCountH
        pvService = vService


        ' Only the handler sets lbErr, so a single failed step makes the result False even though
        ' the remaining steps still ran.
        CalcTblSales = Not lbErr
        Exit Function

ErrorHandler:
        Call bmBase.ErrorProc("CalcTblSales")
        ' Execution resumes at the next statement, and the function returns False.
        lbErr = True
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the MenuType name for a type number. It returns an empty string when no row matches
    ''' or the lookup fails.
    ''' </summary>
    Function getTypeName(ByVal pvTypeNo) As String
        On Error GoTo ErrorHandler
        getTypeName = ""
        Dim vSQL
        Dim vTempRs As FitsRS
        vSQL = " Select TypeName From MenuType "
        ' The key passes through ValFS and is inserted without quotes, so TypeNo is compared as a
        ' number.
        vSQL = vSQL & " Where  TypeNo = " & ValFS(pvTypeNo & "")
        vTempRs = FitsDB.goFC.Execute(vSQL, 0)
        If vTempRs.EOF = False Then
            getTypeName = vTempRs.rowdata("TypeName") & ""
        End If
        Exit Function
ErrorHandler:
        Call ErrorProc("bmBK3_getTypeName")
        Resume Next
    End Function

End Module
