' Appends a fixed sequence of configuration and menu tables to one transaction file, each written
' as a title line followed by that table's CSV rows. For each table a SELECT runs through
' goFC.Execute, and only a non-empty result gets its title written by WriteText and its rows
' appended by WriteToCSV. The area table must come first and must succeed, while later tables are
' skipped when empty. MENUITEM is queried under Resume Next with a fallback query that drops two
' columns. The function returns True only after every step finishes, and any trapped error goes to
' ErrorProc and leaves it False.
Partial Module bmBK3

    Public Function DailyMenuBackup(pvStoreID As String, pvTxnFile As String)
        On Error GoTo ErrHand
        ' The result stays False unless execution reaches the assignment of True after the last
        ' table, so every early exit and every trapped error reports failure.
        DailyMenuBackup = False

        Dim r As FitsRS
        Dim vTableTitle

        vTableTitle = "TABLECSV_TBLAREA"
        vSQL = "SELECT AreaNo, AreaName, Remark"
        vSQL = vSQL & " FROM TBLAREA ORDER BY AreaNo"
        r = goFC.Execute(vSQL, 0)
        ' TBLAREA is the only table that can stop the backup. If it has no rows, or its CSV write
        ' returns False, the function exits with False and nothing further is written.
        If r.EOF = False Then
            ' The title is written before the rows, so each CSV block in the file is preceded by
            ' its table title.
            WriteText(vTableTitle, pvTxnFile, Nothing)

            If r.WriteToCSV(pvTxnFile, "", True) = False Then
                Exit Function
            End If
        Else
            Exit Function
        End If

        vTableTitle = "TABLECSV_TBLINFO"
        vSQL = "SELECT AreaNo, TblNo, TblName, TblType"
        ' SeqCount is a constant 0 in every row rather than a stored value.
        vSQL = vSQL & " , TblSeat, 0 as SeqCount, DispTop, DispLeft"
        vSQL = vSQL & " , DispWidth, DispHeight, Remark"
        vSQL = vSQL & " From TBLINFO " & " ORDER BY AreaNo, TblNo"
        r = goFC.Execute(vSQL, 0)
        If r.EOF = False Then
            WriteText(vTableTitle, pvTxnFile, Nothing)
            ' From here on, the WriteToCSV return values are ignored, so a failed write does not
            ' stop the backup or change the result.
            r.WriteToCSV(pvTxnFile, "", True)
        End If

        vTableTitle = "TABLECSV_MENUTYPE"
        vSQL = "SELECT TypeNo, TypeName, Price1Cap, "
        vSQL = vSQL & " Price2Cap , Price3Cap, Discount, Remark"
        vSQL = vSQL & " FROM MENUTYPE ORDER BY TypeNo"
        r = goFC.Execute(vSQL, 0)
        If r.EOF = False Then
            WriteText(vTableTitle, pvTxnFile, Nothing)
            r.WriteToCSV(pvTxnFile, "", True)
        End If

        On Error Resume Next
        ' Clearing the error first means the check below sees only an error raised by this
        ' MENUITEM query.
        Err.Clear()
        vTableTitle = "TABLECSV_MENUITEM"
        vSQL = "SELECT TypeNo, ItemNo, ItemName, ItemCode, "
        vSQL = vSQL & " ItemType, Price1, Price2, Price3,"
        vSQL = vSQL & " KPtype , OpenCode, ImgFile, Remark "
        vSQL = vSQL & " , CtrlFlag, AvailTime "
        vSQL = vSQL & " FROM MENUITEM " & " ORDER BY TypeNo, ItemNo "
        r = goFC.Execute(vSQL, 0)
        ' If the query with CtrlFlag and AvailTime raised an error, the same query is retried
        ' without those two columns. Both selects keep the same order, TypeNo then ItemNo.
        If Err.Number <> 0 Then
            vSQL = "SELECT TypeNo, ItemNo, ItemName, ItemCode, "
            vSQL = vSQL & " ItemType, Price1, Price2, Price3,"
            vSQL = vSQL & " KPtype , OpenCode, ImgFile, Remark"
            vSQL = vSQL & " FROM MENUITEM " & " ORDER BY TypeNo, ItemNo "
            r = goFC.Execute(vSQL, 0)
        End If

        ' This block still runs under Resume Next, so a failure while writing MENUITEM rows is
        ' skipped rather than sent to ErrHand.
        If r.EOF = False Then
            WriteText(vTableTitle, pvTxnFile, Nothing)
            r.WriteToCSV(pvTxnFile, "", True)
        End If
        ' Restoring the handler makes errors in the remaining tables jump to ErrHand, which ends
        ' the backup with False.
        On Error GoTo ErrHand

        vTableTitle = "TABLECSV_MENUNOTE"
        vSQL = "SELECT TypeNo, ListNo, ItemNote, Remark"
        vSQL = vSQL & " FROM MENUNOTE ORDER BY TypeNo, ListNo"
        r = goFC.Execute(vSQL, 0)
        If r.EOF = False Then
            WriteText(vTableTitle, pvTxnFile, Nothing)
            r.WriteToCSV(pvTxnFile, "", True)
        End If

        vTableTitle = "TABLECSV_MATLIST"
        vSQL = "SELECT MatNo, MatType, MatName, "
        vSQL = vSQL & " MatUnit, MatPrice, Remark"
        vSQL = vSQL & " FROM MATLIST ORDER BY MatNo, MatName"
        r = goFC.Execute(vSQL, 0)
        If r.EOF = False Then
            WriteText(vTableTitle, pvTxnFile, Nothing)
            r.WriteToCSV(pvTxnFile, "", True)
        End If

        vTableTitle = "TABLECSV_MATUSAGE"
        vSQL = "SELECT MatName, ItemName, UQty1, "
        vSQL = vSQL & " UQty2, UQty3, Remark, StkNo, UUnit "
        vSQL = vSQL & " FROM MATUSAGE ORDER BY MatName, ItemName"
        r = goFC.Execute(vSQL, 0)
        If r.EOF = False Then
            WriteText(vTableTitle, pvTxnFile, Nothing)
            r.WriteToCSV(pvTxnFile, "", True)
        End If

        vTableTitle = "TABLECSV_KPORT"
        vSQL = "SELECT KPort, KPortType, KPortName, PrintList, PrintItem, Remark"
        vSQL = vSQL & " FROM KPORT " & " ORDER BY KPort"
        r = goFC.Execute(vSQL, 0)
        If r.EOF = False Then
            WriteText(vTableTitle, pvTxnFile, Nothing)
            r.WriteToCSV(pvTxnFile, "", True)
        End If

        vTableTitle = "TABLECSV_SHIFT"
        vSQL = "SELECT ShiftID, ShiftName, TimeB, TimeE, Remark"
        vSQL = vSQL & " FROM SHIFT " & " ORDER BY ShiftID "
        r = goFC.Execute(vSQL, 0)
        If r.EOF = False Then
            WriteText(vTableTitle, pvTxnFile, Nothing)
            r.WriteToCSV(pvTxnFile, "", True)
        End If

        vTableTitle = "TABLECSV_RPTTIMESET"
        vSQL = "SELECT ListNo, RptTimeName, TimeB, TimeE, Remark"
        vSQL = vSQL & "  From RPTTIMESET"
        vSQL = vSQL & " ORDER BY ListNo"
        r = goFC.Execute(vSQL, 0)
        If r.EOF = False Then
            WriteText(vTableTitle, pvTxnFile, Nothing)
            r.WriteToCSV(pvTxnFile, "", True)
        End If

        vTableTitle = "TABLECSV_xxCODETYPE"
        vSQL = "SELECT CodeType, CodeDscp, SysFlag, CodeLen"
        vSQL = vSQL & " FROM xxCODETYPE ORDER BY CodeType"
        r = goFC.Execute(vSQL, 0)
        If r.EOF = False Then
            WriteText(vTableTitle, pvTxnFile, Nothing)
            r.WriteToCSV(pvTxnFile, "", True)
        End If

        vTableTitle = "TABLECSV_xxCODE"
        vSQL = "SELECT CodeType, Code, Dscp, Remark, ProgCode "
        vSQL = vSQL & " FROM xxCODE " & " ORDER BY CodeType, Code"
        r = goFC.Execute(vSQL, 0)
        If r.EOF = False Then
            WriteText(vTableTitle, pvTxnFile, Nothing)
            r.WriteToCSV(pvTxnFile, "", True)
        End If

        vTableTitle = "TABLECSV_xxPARAM"
        vSQL = "SELECT ParamID, ParamName, ParamValue, Remark"
        ' Rows are ordered by RNo even though RNo is not among the exported columns, so the file
        ' keeps that order without carrying the key.
        vSQL = vSQL & " FROM xxPARAM " & " ORDER BY RNo"
        r = goFC.Execute(vSQL, 0)
        If r.EOF = False Then
            WriteText(vTableTitle, pvTxnFile, Nothing)
            r.WriteToCSV(pvTxnFile, "", True)
        End If

        DailyMenuBackup = True
Finished:
        ' Resume Next here keeps the exit path from re-entering the handler.
        On Error Resume Next
        Exit Function
ErrHand:
        ' ErrorProc receives this routine's name. Resume Finished then clears the error and exits,
        ' and because True is assigned only at the end, the result is False.
        ErrorProc("bmBK3_DailyMenuBackup")
        Resume Finished
    End Function

End Module
