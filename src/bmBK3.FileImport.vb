Imports System.IO

Partial Module bmBK3
    Public Function SetTblGroup(psTblName As String, psAreaNo As String) As String

        On Error GoTo Err_Renamed
        Select Case LeftFS(psTblName, 2)
            Case _T("外賣")
                SetTblGroup = _T("外帶")
            Case _T("外帶")
                SetTblGroup = _T("外帶")
            Case _T("外送")
                SetTblGroup = _T("外送")
            Case _T("補帳")
                SetTblGroup = _T("補帳")
            Case _T("收訂"), _T("收支"), _T("支出")
                SetTblGroup = _T("收支")
            Case Else
                If Val(psAreaNo) >= 150 Then
                    SetTblGroup = _T("平台")
                ElseIf Val(psAreaNo) = 90 Then
                    SetTblGroup = _T("外帶")
                ElseIf Val(psAreaNo) >= 91 Then
                    SetTblGroup = _T("外送")
                Else
                    SetTblGroup = _T("內用")
                End If
        End Select

Err_Resume:
        On Error Resume Next
        Exit Function

Err_Renamed:
        ErrorProc("SetTblGroup")
        GoTo Err_Resume
        Resume Next

    End Function

    Public Function LoadPOFile(pvDir As String, pvFileName As String, ByRef pvStoreID As String, ByRef pvOrderNo As String, Optional pbOverWrite As Boolean = False) As Boolean

        Dim pvFile As String = ""
        Dim lvRS As FitsRS

        On Error GoTo Err_Renamed

        LoadPOFile = False
        Dim lvTBExists As Boolean

        Dim lvBaseName As String = ""
        Dim lvMsg As String = ""

        If pvDir = "" Then Exit Function
        If Not DirExists(pvDir) Then Exit Function
        If pvFileName = "" Then Exit Function
        pvFile = AddBackslash(pvDir) & pvFileName
        If Not FileExists(pvFile) Then Exit Function

        lvBaseName = GetFileNameNoExt(pvFileName)
        Dim lvPSName = Mid(lvBaseName, 1, 2)
        lvBaseName = Mid(lvBaseName, 3)
        Dim lvPosi = InStr(1, lvBaseName, "_", vbTextCompare)
        Dim lvOrderNO, lvStoreID
        If lvPosi > 1 Then
            lvStoreID = Mid(lvBaseName, lvPosi + 1)
            lvOrderNO = Mid(lvBaseName, 1, lvPosi - 1)
        Else
            lvOrderNO = lvBaseName
            lvStoreID = ""
        End If
        pvOrderNo = lvOrderNO
        pvStoreID = lvStoreID

        If UCase(Mid(pvFileName, 1, 2)) <> "PO" Then Exit Function

        '先把現有的資料刪除
        vSQL = "Select * from PO_H "
        vSQL = vSQL & " Where OrderNO = " & QuotStr(lvOrderNO)
        lvRS = goFC.Execute(vSQL)
        If Not lvRS.EOF Then
            If pbOverWrite Then
                vSQL = "Delete from PO_I "
                vSQL = vSQL & " Where OrderNO = " & QuotStr(lvOrderNO)
                goFC.Execute(vSQL)
                vSQL = "Delete from PO_H "
                vSQL = vSQL & " Where OrderNO = " & QuotStr(lvOrderNO)
                goFC.Execute(vSQL)
            Else
                GoTo Err_Resume
            End If
        End If

        Dim objReader As New StreamReader(pvFile, System.Text.Encoding.Default)
        Dim lvCols As String = ""
        Dim sValueLine As String = ""
        Dim sLine As String = ""
        Dim lvRecCount As Integer = 0
        Dim lvIsOk As Boolean = False
        Dim lvTableName As Object = ""
        Dim lvAction As Object = ""
        Dim lvRowno As Object = 0
        Dim field As Object
        Dim v As Object
        Dim lvOrderNoIdx As Object = -1

        While Not objReader.EndOfStream
            sLine = objReader.ReadLine()
            lvRowno += 1
            If LeftFS(sLine, 8) = "TABLECSV" Then
                lvTableName = Mid(sLine, 10)
                If UCase(lvTableName) = "DELETE" Then
                    LoadPOFile = True
                    GoTo Err_Resume
                End If
                lvTBExists = goFC.TableExists(lvTableName)

                If Not lvTBExists Then
                    lvMsg = "Table" & _T("不存在") & ",TableName = " & lvTableName
                    GoTo Err_Resume
                End If

                lvRecCount = 0

                sLine = objReader.ReadLine()
                lvRowno += 1
                If Len(sLine) < 1 Then
                    lvMsg = _T("欄位定義行的格式錯誤") & ",TableName = " & lvTableName
                    GoTo Err_Resume
                End If
                lvOrderNoIdx = -1
                lvCols = ""
                v = Split(sLine, ",")
                For field = 0 To UBound(v)
                    If UCase(v(field)) = "RNO" Then
                        lvOrderNoIdx = field
                    ElseIf lvCols = "" Then
                        lvCols = v(field)
                    Else
                        lvCols = lvCols & "," & v(field)
                    End If
                Next

                Continue While

            End If
            If lvTableName = "" Then Continue While

            v = Split(sLine, ",")
            sValueLine = ""
            For field = 0 To UBound(v)
                If field = lvOrderNoIdx Then Continue For
                If Len(v(field)) < 1 Then v(field) = "NULL"
                If LeftFS(v(field), 1) = "#" Then
                    v(field) = Replace(v(field), "#", "'")
                End If

                Select Case Len(v(field))
                    Case 12
                        If IsDate(UnQuot(v(field))) Then
                        End If
                    Case 21
                        If IsDate(UnQuot(v(field))) Then
                            If InStr(v(field), " 00:00:00") > 1 Then
                                v(field) = Replace(v(field), " 00:00:00", "")
                            End If
                        End If
                End Select

                If sValueLine = "" Then
                    sValueLine = v(field)
                Else
                    sValueLine = sValueLine & "," & v(field)
                End If

            Next

            lvRecCount += 1

            vSQL = "INSERT INTO " & lvTableName
            vSQL = vSQL & " ( " & lvCols & " ) "
            vSQL = vSQL & " Values ( " & sValueLine & " ) "
            goFC.Execute(vSQL)

            DoEvents()

        End While

        lvIsOk = True
        LoadPOFile = True

Err_Resume:
        On Error Resume Next
        objReader.Close()
        lvRS.Close()
        Exit Function

Err_Renamed:
        ErrorProc("LoadPOFile:" & vSQL)
        GoTo Err_Resume
        Resume Next

    End Function

    Public Function LoadBK3DDfile(psFileName As String, ByRef piRecCount As Integer) As Boolean
        Dim lvMsg As String

        On Error GoTo Err_Renamed

        LoadBK3DDfile = False

        Dim lvFileName = GetFileName(psFileName)
        Dim lvFileDate = Mid(lvFileName, 3, 8)
        lvFileDate = DateAddSep(lvFileDate)
        Dim lvRunNo = Mid(lvFileName, 12)
        Dim lvPosi = InStr(1, lvRunNo, ".txt", vbTextCompare)
        If lvPosi > 1 Then
            lvRunNo = Mid(lvRunNo, 1, (lvPosi - 1))
        End If
        Dim objReader As New StreamReader(psFileName, System.Text.Encoding.Default)
        Dim sLine As Object
        Dim v As Object
        Dim field As Integer
        Dim lvTable As String = ""
        Dim lvHead As String = ""
        Dim lvData As String = ""
        Dim lvRowno As Integer = 0
        Dim lvRecCount As Integer
        Dim lvHeadIndex As Integer
        Dim lvFileDateIndex As Integer
        Dim lvUpddateIndex As Integer
        While Not objReader.EndOfStream
            sLine = objReader.ReadLine()
            lvRowno += 1

            If LeftFS(sLine, 8) = "TABLECSV" Then
                lvTable = Mid(sLine, 10)

                lvRecCount = 0
                lvHeadIndex = 0
                lvFileDateIndex = -1
                lvUpddateIndex = -1
                Select Case lvTable
                    Case "M_SLIP", "MATORDER"
                        lvHeadIndex = 1
                End Select

                sLine = objReader.ReadLine()
                lvRowno += 1

                If Len(sLine) < 1 Then Exit While
                v = Split(sLine, ",")
                For field = lvHeadIndex To UBound(v)
                    If field = lvHeadIndex Then
                        lvHead = v(lvHeadIndex)
                    Else
                        lvHead = lvHead & "," & v(field)
                    End If


                    Select Case UCase(v(field))
                        Case "FILEDATE"
                            lvFileDateIndex = field
                        Case "UPDDATE"
                            lvUpddateIndex = field
                    End Select

                Next
                Continue While
            End If

            v = Split(sLine, ",")
            For field = lvHeadIndex To UBound(v)
                If Len(v(field)) < 1 Then v(field) = "NULL"
                If LeftFS(v(field), 1) = "#" Then
                    v(field) = Replace(v(field), "#", "'")
                End If

                Select Case Len(v(field))
                    Case 12
                        If IsDate(UnQuot(v(field))) Then
                        End If
                    Case 21
                        If IsDate(UnQuot(v(field))) Then
                            Select Case field
                                Case lvFileDateIndex, lvUpddateIndex
                                Case Else
                                    v(field) = Replace(v(field), " 00:00:00", "")
                                    v(field) = Replace(v(field), " 12:00:00", "")
                            End Select
                        End If
                End Select

                If field = lvHeadIndex Then
                    lvData = v(lvHeadIndex)
                Else
                    lvData = lvData & "," & v(field)
                End If

            Next

            lvRecCount += 1

            vSQL = "INSERT INTO " & lvTable
            vSQL = vSQL & " ( " & lvHead & " ) "
            vSQL = vSQL & " Values ( " & lvData & " ) "
            goFC.Execute(vSQL)

        End While

        piRecCount = lvRecCount
        LoadBK3DDfile = True

Err_Resume:
        On Error Resume Next
        objReader.Close()
        Exit Function

Err_Renamed:
        lvMsg = "LoadDDfile_" & lvFileName & "_ERR> Line: " & lvRowno & ", Rec: " & lvRecCount
        ErrorProc(lvMsg)
        GoTo Err_Resume
        Resume Next

    End Function


    Public Function getShiftName(pvShiftID As String, ByRef pvShiftName As String) As Boolean
        On Error GoTo err_he
        getShiftName = False

        vSQL = "Select * "
        vSQL = vSQL + " from SHIFT "
        vSQL = vSQL + " WHERE ShiftID = " & QuotStr(pvShiftID)
        Dim lvRS As FitsRS = goFC.Execute(vSQL)
        If lvRS.EOF Then
            GoTo exit_he
        End If
        pvShiftName = lvRS("ShiftName") & ""
        getShiftName = True

exit_he:
        On Error Resume Next
        lvRS.Close()
        Exit Function

err_he:
        ErrorProc("getShiftName")
        GoTo exit_he
        Resume Next

    End Function

End Module
