' Deletes every transaction row for one business date from a fixed series of tables, each filtered
' by its own date column. ClearTxnData builds and runs one DELETE per table and returns True once
' the series finishes. It returns False for a non-date argument, or when a step before the TK
' tables raises an error. From the TK_H step onward, errors are ignored so the remaining deletes
' still run. The TK tables are limited to rows for the current store (gStoreID).
Partial Module bmBK3
    Function ClearTxnData(pvTxnDate)
        'V5.5.0
        On Error GoTo Err_
        ' Starts as False so both the non-date exit and the error path return False without
        ' setting it again.
        ClearTxnData = False

        ' A value that isn't a date leaves the database untouched.
        If IsDate(pvTxnDate) = False Then Exit Function

        Dim vActionID As String
        Dim vTxnDate
        Dim vTableName
        vTxnDate = pvTxnDate

        'M_CHECK
        vTableName = "M_CHECK" : vSQL = "DELETE FROM " & vTableName
        ' Until the TK_H step, a failing DELETE jumps to Err_ and skips every later table.
        vSQL = vSQL & " WHERE OPDate = " & FitsDB.goFC.QuotDate(vTxnDate)
        FitsDB.goFC.Execute(vSQL, vRecAffected)

        'ORDERI
        vTableName = "ORDERI" : vSQL = "DELETE FROM " & vTableName
        vSQL = vSQL & " WHERE OPDate = " & FitsDB.goFC.QuotDate(vTxnDate)
        FitsDB.goFC.Execute(vSQL, vRecAffected)

        'ORDERH
        vTableName = "ORDERH" : vSQL = "DELETE FROM " & vTableName
        vSQL = vSQL & " WHERE OPDate = " & FitsDB.goFC.QuotDate(vTxnDate)
        FitsDB.goFC.Execute(vSQL, vRecAffected)

        'INVOICE
        vTableName = "INVOICE" : vSQL = "DELETE FROM " & vTableName
        vSQL = vSQL & " WHERE OPDate = " & FitsDB.goFC.QuotDate(vTxnDate)
        FitsDB.goFC.Execute(vSQL, vRecAffected)

        'OCHECK
        vTableName = "OCHECK" : vSQL = "DELETE FROM " & vTableName
        vSQL = vSQL & " WHERE OPDate = " & FitsDB.goFC.QuotDate(vTxnDate)
        FitsDB.goFC.Execute(vSQL, vRecAffected)

        'M_SLIP
        vTableName = "M_SLIP" : vSQL = "DELETE FROM " & vTableName
        ' Tables differ in which column holds the date, such as SlipDate here and SCDate,
        ' OrderDate, TxnDate and TransDate below.
        vSQL = vSQL & " WHERE SlipDate = " & FitsDB.goFC.QuotDate(vTxnDate)
        FitsDB.goFC.Execute(vSQL, vRecAffected)

        'MATRPT
        vTableName = "MATRPT" : vSQL = "DELETE FROM " & vTableName
        vSQL = vSQL & " WHERE SCDate = " & FitsDB.goFC.QuotDate(vTxnDate)
        FitsDB.goFC.Execute(vSQL, vRecAffected)

        vTableName = "MATORDER" : vSQL = "DELETE FROM " & vTableName
        vSQL = vSQL & " WHERE OrderDate = " & FitsDB.goFC.QuotDate(vTxnDate)
        FitsDB.goFC.Execute(vSQL, vRecAffected)

        vTableName = "MATIO" : vSQL = "DELETE FROM " & vTableName
        vSQL = vSQL & " WHERE OPDate = " & FitsDB.goFC.QuotDate(vTxnDate)
        FitsDB.goFC.Execute(vSQL, vRecAffected)

        vTableName = "VCardLog" : vSQL = "DELETE FROM " & vTableName
        vSQL = vSQL & " WHERE TxnDate = " & FitsDB.goFC.QuotDate(vTxnDate)
        FitsDB.goFC.Execute(vSQL, vRecAffected)

        vTableName = "VIPPointI" : vSQL = "DELETE FROM " & vTableName
        vSQL = vSQL & " WHERE TransDate = " & FitsDB.goFC.QuotDate(vTxnDate)
        FitsDB.goFC.Execute(vSQL, vRecAffected)

        ' From here on, a failing statement is skipped and execution goes on, so the function can
        ' still return True.
        On Error Resume Next
        vTableName = "TK_H" : vSQL = "DELETE FROM " & vTableName
        vSQL = vSQL & " WHERE TKDateS = " & FitsDB.goFC.QuotDate(vTxnDate)
        ' Only this store's TK_H rows for the date are removed.
        vSQL = vSQL & "   and StoreID = " & QuotStr(gStoreID, False)
        FitsDB.goFC.Execute(vSQL, vRecAffected)
        ' Logs the full SQL when nothing was deleted, and only the row count otherwise.
        If vRecAffected <= 0 Then
            WriteLog("TK_H SQL:" & vSQL)
        Else
            WriteLog("TK_H del:" & vRecAffected)
        End If

        vTableName = "TK_I" : vSQL = "DELETE FROM " & vTableName
        vSQL = vSQL & " WHERE ( TKDateS = " & FitsDB.goFC.QuotDate(vTxnDate)
        vSQL = vSQL & "   and StoreID = " & QuotStr(gStoreID, False) & ")"
        ' A TK_I row also matches when its TKDateU and UStoreID fit the date and store, even if
        ' its TKDateS does not.
        vSQL = vSQL & "  or ( TKDateU = " & FitsDB.goFC.QuotDate(vTxnDate)
        vSQL = vSQL & "   and UStoreID = " & QuotStr(gStoreID, False) & ")"
        FitsDB.goFC.Execute(vSQL, vRecAffected)
        If vRecAffected <= 0 Then
            WriteLog("TK_I SQL:" & vSQL)
            WriteLog("TK_I del:" & vRecAffected)
        End If

        'ucardLog
        vTableName = "UCardLog" : vSQL = "DELETE FROM " & vTableName
        vSQL = vSQL & " WHERE OPDate = " & FitsDB.goFC.QuotDate(vTxnDate)
        FitsDB.goFC.Execute(vSQL, vRecAffected)

        'UCardLog2
        If DBTableExists(goFC, "UCardLog2") Then
            vTableName = "UCardLog2" : vSQL = "DELETE FROM " & vTableName
            vSQL = vSQL & " WHERE OPDate = " & FitsDB.goFC.QuotDate(vTxnDate)
            FitsDB.goFC.Execute(vSQL, vRecAffected)
        End If

        '--xxAPLog
        vTableName = "xxAPLog"
        ' xxAPLog rows are matched by an ActionID string built from the date, not by a date
        ' column.
        vActionID = FormatFS(vTxnDate, "yyyyMMDD")

        vSQL = "DELETE FROM " & vTableName
        vSQL = vSQL & " WHERE ActionID = " & QuotStr(vActionID, False)
        FitsDB.goFC.Execute(vSQL, vRecAffected)

        ClearTxnData = True
Exit_:
        On Error Resume Next
        Exit Function
Err_:
        ' Runs only for errors raised before On Error Resume Next; the return value stays False.
        ErrorProc("fdBK3_ClearTxnData")
        GoTo Exit_
        Resume Next
    End Function

End Module
