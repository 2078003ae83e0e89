' Applies a comma-separated price-change file to the MENUITEM table and returns True once every
' line has been read. The header line fixes the expected column count, and each later line either
' deletes items or is matched against MENUITEM and inserted or updated through MENUITEM.AddNew.
' Bad lines are logged and skipped, but a conversion or database error jumps to ErrProc and ends
' the whole run with False. The StreamReader opened here is closed in EndProc on every exit path.
Imports System.IO
Imports C1.Win.C1FlexGrid
Imports C1.Win.C1Sizer
Partial Public Class fmAP209
    Inherits System.Windows.Forms.Form

#Region "處理變價檔"
    Public Function ProcPCfile(ByVal psFile As String, Optional ByRef pvProcMsg As String = "") As Boolean
        ' Any runtime error, such as a failed CInt or CDec on a data field, goes to ErrProc, which
        ' resumes at EndProc so that the reader is still closed.
        On Error GoTo ErrProc
        Dim lsFile, lsMsg, lsSQL As String
        Dim lrRead As StreamReader
        Dim lrItem As MENUITEM
        Dim lrData As FitsRS
        Dim lsLine, lsField, liFields, liItem, licNt As Object
        Dim lsProcMsg As String
        Dim liIdx, lsTable As Object
        ProcPCfile = False
        lsFile = psFile
        lsMsg = bmBase._T("處理變價檔:") & lsFile
        bmADODB.WriteAPLog(App.EXEName, bmBase._T("變價作業"), lsMsg)
        lrRead = New StreamReader(lsFile, System.Text.Encoding.Default)
        lsTable = "MENUITEM" : lsMsg = ""
        lsLine = lrRead.ReadLine()
        lsField = Split(lsLine, ",")
        ' liFields is the header's column count, and every data line must match it; field 12 is
        ' read unconditionally, so a header with fewer than 13 columns makes the first full-width
        ' line raise an error.
        liFields = UBound(lsField) + 1

        ' Or evaluates every operand, so a header with fewer than three fields raises an error
        ' rather than failing the test.
        If lsField(0) <> "TypeNo" Or lsField(1) <> "ItemNo" Or lsField(2) <> "ItemName" Then
            lsMsg = "變價檔第一行欄位名稱錯誤"
            bmADODB.WriteAPLog(App.EXEName, "變價作業", lsMsg)
            GoTo EndProc
        End If

        ' One MENUITEM is reused for every line, so fields this line does not set, such as ImgFile,
        ' keep the previous line's values. RNo is cleared before each insert.
        lrItem = New MENUITEM
        liIdx = 0 : licNt = 0 : lsProcMsg = ""
        Do Until lrRead.EndOfStream
            liIdx += 1
            lsLine = lrRead.ReadLine()
            lsField = Split(lsLine, ",")
            ' liIdx counts data lines only, so liIdx + 1 is the physical file line; the first data
            ' line is reported as Line:2.
            If UBound(lsField) + 1 <> liFields Then
                lsMsg = bmBase._T("變價檔資料格式錯誤") & ", Line:" & liIdx + 1
                bmADODB.WriteAPLog(App.EXEName, bmBase._T("變價作業"), lsMsg)
                lsProcMsg &= lsMsg & vbCrLf
                Continue Do
            End If
            '開始處理資料
            lrItem.TypeNo = CInt(lsField(0))            '項目類別 3
            ' Only TypeNo values below 10000 must exist in MENUTYPE; larger values skip this
            ' check.
            If ValFS(lrItem.TypeNo) < 10000 Then
                lsSQL = "Select RNo FROM MENUTYPE "
                lsSQL &= " WHERE TypeNo = " & lrItem.TypeNo
                lrData = GoFC.Execute(lsSQL)
                If lrData.EOF Then
                    lsMsg = bmBase._T("變價檔項目類別無法對應") & ", Line:" & liIdx + 1
                    bmADODB.WriteAPLog(App.EXEName, bmBase._T("變價作業"), lsMsg)
                    lsProcMsg &= lsMsg & vbCrLf
                    Continue Do
                End If
            End If
            lrItem.ItemNo = CLng(lsField(1))            '項目序號 03
            lrItem.ItemName = UnQuot(lsField(2))        '品名 門簾
            lrItem.ItemType = UnQuot(lsField(3))        '單位 位
            lrItem.Price1 = CDec(lsField(4))            '銷售單價
            lrItem.Price2 = CDec(lsField(5))            '加價單價
            lrItem.Price3 = CDec(lsField(6))            '調整單價
            lrItem.KPtype = UnQuot(lsField(7))          '列印機別  A
            lrItem.OpenCode = UnQuot(lsField(8))        '指定開單
            lrItem.ItemCode = UnQuot(lsField(9))        '查詢代號  (變價特用)
            lrItem.Remark = UnQuot(lsField(10))         '操作備註  (變價特用)
            lrItem.CtrlFlag = UnQuot(lsField(11))       '操作碼
            lrItem.AvailTime = UnQuot(lsField(12))      '適用時間 YYMMDD-yymmdd
            ' For S1 and SN rows, every MENUITEM with TypeNo above 10000 whose Remark equals this
            ' row's ItemName is removed before the row itself is processed.
            If lrItem.ItemType = "S1" Or     '加購品
               lrItem.ItemType = "SN" Then   '選配品
                lsSQL = "delete from menuitem "
                lsSQL &= " where typeno > 10000 "
                lsSQL &= "   and remark = " & QuotStr(lrItem.ItemName)
                GoFC.Execute(lsSQL)
            End If
            ' An ItemNo of 0 with TypeNo below 10000 marks a deletion by TypeNo and ItemName, and
            ' the row is not counted in licNt.
            If ValFS(lrItem.ItemNo) = 0 And
                ValFS(lrItem.TypeNo) < 10000 Then
                lsSQL = "Delete FROM MENUITEM "
                lsSQL &= " WHERE TypeNo = " & lrItem.TypeNo
                lsSQL &= "   AND ItemName = " & QuotStr(lrItem.ItemName)
                GoFC.Execute(lsSQL)
                If gvCustApp = "TALNONOR" Then
                    lsMsg = bmBase._T("刪除項目:") & lrItem.ItemCode & ", " &
                        bmBase._T("品名:") & lrItem.ItemName & ", TypeNo:" & lrItem.TypeNo & ""
                    bmADODB.WriteAPLog(App.EXEName, bmBase._T("變價作業"), lsMsg)
                End If
                lsProcMsg &= lsMsg & vbCrLf
                Continue Do
            End If
            ' Column 13 is optional and is read only when the header has more than 13 columns.
            If liFields > 13 Then
                lrItem.ImgFile = UnQuot(lsField(13))    '圖檔檔名  (變價特用)
            End If
            ' For TALNONOR with an ItemCode, rows are matched by ItemCode alone; a match updates
            ' only the name, the three prices and UpdDate.
            If gvCustApp = "TALNONOR" And lrItem.ItemCode <> "" Then
                lsSQL = "Select RNo, ItemNo FROM MENUITEM "
                lsSQL &= " WHERE ItemCode = " & QuotStr(lrItem.ItemCode)
                lrData = GoFC.Execute(lsSQL)
                If lrData.EOF Then
                    lrItem.RNo = 0
                    If lrItem.AddNew(GoFC) = False Then
                        lsMsg = bmBase._T("變價檔資料無法新增") & ", Line:" & liIdx + 1
                        bmADODB.WriteAPLog(App.EXEName, bmBase._T("變價作業"), lsMsg)
                        lsProcMsg &= lsMsg & vbCrLf
                        Continue Do
                    End If
                Else
                    lsSQL = "Update MenuItem Set ItemName = " & QuotStr(lrItem.ItemName)
                    lsSQL &= " , Price1 = " & ValFS(CStr(lrItem.Price1))
                    lsSQL &= " , Price2 = " & ValFS(CStr(lrItem.Price2))
                    lsSQL &= " , Price3 = " & ValFS(CStr(lrItem.Price3))
                    lsSQL &= " , UpdDate =  " & gGetDate
                    lsSQL &= " WHERE ItemCode = " & QuotStr(lrItem.ItemCode)
                    GoFC.Execute(lsSQL)
                End If
            Else
                ' All other rows are matched by TypeNo and ItemName.
                lsSQL = "Select RNo, ItemNo FROM MENUITEM "
                lsSQL &= " WHERE TypeNo = " & lrItem.TypeNo
                lsSQL &= "   AND ItemName = " & QuotStr(lrItem.ItemName)
                lrData = GoFC.Execute(lsSQL)
                If lrData.EOF Then
                    '資料不存在重新編序號
                    lsSQL = "Select RNo, ItemNo FROM MENUITEM "
                    lsSQL &= " WHERE TypeNo = " & lrItem.TypeNo
                    lsSQL &= "   AND ItemNo = " & QuotStr(CStr(lrItem.ItemNo))
                    lrData = GoFC.Execute(lsSQL)
                    ' If the file's ItemNo is free within this TypeNo, it is kept as given.
                    If lrData.EOF Then
                    Else
                        ' Example: TypeNo 3 holds ItemNo 1, 2, 5 and 950, and the file gives
                        ' ItemNo 2 for a new name; the highest number below 900 is 5, so the new
                        ' item gets ItemNo 6.
                        lsSQL = "Select Max(ItemNo) as MaxNo FROM MENUITEM"
                        lsSQL &= " WHERE TypeNo = " & lrItem.TypeNo
                        lsSQL &= "   And ItemNo < 900 "
                        lrData = GoFC.Execute(lsSQL)
                        ' The & "" turns a null MaxNo, which occurs when no ItemNo below 900
                        ' exists, into an empty string before ValFS.
                        liItem = ValFS(lrData("MaxNo") & "") + 1
                        lrItem.ItemNo = liItem
                    End If
                    ' RNo 0 is passed to AddNew for a new record; RNo is cleared because lrItem is
                    ' reused from the previous line.
                    lrItem.RNo = 0
                    If lrItem.AddNew(GoFC) = False Then
                        lsMsg = bmBase._T("變價檔資料無法新增") & ", Line:" & liIdx + 1
                        bmADODB.WriteAPLog(App.EXEName, bmBase._T("變價作業"), lsMsg)
                        lsProcMsg &= lsMsg & vbCrLf
                        Continue Do
                    End If
                Else
                    ' AddNew is called here with the existing record's RNo, and a failure is
                    ' reported as an update failure.
                    lrItem.RNo = lrData("RNo") & ""
                    ' A file ItemNo below 900 is replaced by the stored ItemNo, so renumbering
                    ' from the file is ignored; an ItemNo of 900 or more is written as given.
                    If ValFS(lrItem.ItemNo) < 900 Then
                        lrItem.ItemNo = ValFS(lrData("ItemNo") & "")
                    End If
                    If lrItem.AddNew(GoFC) = False Then
                        lsMsg = bmBase._T("變價檔資料無法更新") & ", Line:" & liIdx + 1
                        bmADODB.WriteAPLog(App.EXEName, bmBase._T("變價作業"), lsMsg)
                        lsProcMsg &= lsMsg & vbCrLf
                        Continue Do
                    End If
                End If
            End If
            ' licNt counts only inserted or updated rows; rows that were skipped or deleted are
            ' not counted.
            licNt += 1
            lsMsg = bmBase._T("變價項目:") & lrItem.ItemCode & ", " &
                bmBase._T("品名:") & lrItem.ItemName & ", TypeNo:" & lrItem.TypeNo & ""
            bmADODB.WriteAPLog(App.EXEName, bmBase._T("變價作業"), lsMsg)
            lsProcMsg &= lsMsg & vbCrLf
        Loop
        ' pvProcMsg receives only the change count, and only when every line was read without a
        ' runtime error.
        lsMsg = bmBase._T("異動品項數:") & " " & licNt
        pvProcMsg = lsMsg
        ProcPCfile = True
' On Error Resume Next keeps the Close call from raising again, including the case where the
' reader was never opened.
EndProc:
        On Error Resume Next
        lrRead.Close()
        Exit Function
' ErrorProc handles the error, and then control resumes at EndProc with the return value still
' False.
ErrProc:
        ErrorProc("ProcPCfile")
        Resume EndProc
    End Function
#End Region
End Class
