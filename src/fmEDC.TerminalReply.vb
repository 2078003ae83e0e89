' Reads the reply file a card terminal writes after a sale and extracts the card number, approval
' code and response code into the caller's ByRef variables. ReadOutData picks the file path by
' terminal type, then slices fixed character positions whose layout also depends on the type.
' ReadOutData_VTI reads the file line by line and takes each field by a one-letter prefix. Both
' return True only when the response code is "0000" and a non-blank, not all-zero card number was
' read. Both log each outcome through WriteLog, and a runtime error goes to ErrorProc and yields
' False.
Option Strict Off
Option Explicit On

Partial Public Class fmEDC
    Inherits System.Windows.Forms.Form

#Region "EDC機共用 Function"

    ''' <summary>
    ''' pvEDCType selects both the reply file and its field layout. Callers should trust the three
    ''' outputs only when the result is True; on a rejected response code the approval and response
    ''' codes keep their parsed values.
    ''' </summary>
    Private Function ReadOutData(ByRef pvCardNo As String, ByRef pvApprovalCode As String, ByRef pvResponseCode As String, ByVal pvEDCType As String) As Boolean
        On Error GoTo ErrHandle
        Dim isOK As Boolean = False
        Dim inData As String, sFILE As String, sTEMP As String

        ' Clearing first means any early exit, such as a missing file or short data, leaves empty
        ' outputs instead of the caller's old values.
        pvCardNo = ""
        pvApprovalCode = ""
        pvResponseCode = ""

        ' Only 聯信VF18 uses a fixed path; the other types are relative to msECR_PATH. Types with no
        ' branch here, such as 台新 or 聯邦400, fall through to Out.dat.
        If pvEDCType = "聯信VF18" Then
            sFILE = "C:\ECR400\Out400.dat"
        ElseIf pvEDCType = "中信S200" Then
            sFILE = msECR_PATH & "ECR_OUT.dat"  '新版
        ElseIf pvEDCType = "精誠80" Then
            sFILE = msECR_PATH & "ECR_OUT.dat"  '新版
        ElseIf pvEDCType = "聯信400" Then
            sFILE = msECR_PATH & "OutData.dat"  '新版
        ElseIf pvEDCType = "聯邦VTI" Then
            sFILE = msECR_PATH & "Out.dat"  '新版
        ElseIf pvEDCType = "第一S920" Then
            sFILE = msECR_PATH & "OutData.dat"    '新版
        ElseIf pvEDCType = "合庫UK" Then
            sFILE = msECR_PATH & "OutData.dat"    '新版
        ElseIf pvEDCType = "合庫600" Then
            sFILE = msECR_PATH & "OutData.dat"
        ElseIf pvEDCType = "NEXSYS" Then
            sFILE = msECR_PATH & "OutData.dat"    '新版
        Else
            sFILE = msECR_PATH & "Out.dat"  '標準
        End If

        If bmBase.FileExists(sFILE) = False Then
            WriteLog(_T("EDC刷卡: ReadOutData找不到檔案:", "") & sFILE)
            Exit Function
        End If

        '在消費時 , ECR會將授權碼,回應碼( 0000 是正常, 其他為異常),交易序號放在 Out.dat 內.
        inData = bmBase.GetFileText(sFILE)
        ' Both empty and short files return False with the outputs still blank.
        If inData = "" Then
            WriteLog("EDC刷卡: Out檔沒有資料:" & sFILE)
            Exit Function
        ElseIf Len(inData) < 11 Then
            WriteLog("EDC刷卡: Out檔資料長度錯誤:" & sFILE)
            Exit Function
        End If

        ' Offsets are 1-based Mid positions into the whole file text. For example, for 合庫UK the
        ' card number is characters 11–29, the approval code 58–66 and the response code 79–82.
        Select Case pvEDCType
            Case "合庫UK", "合庫600"
                pvCardNo = Trim(Mid(inData, 11, 19))
                pvApprovalCode = Mid(inData, 58, 9)
                pvResponseCode = Mid(inData, 79, 4)
            Case "聯邦VTI"
                pvCardNo = Trim(Mid(inData, 30, 19))
                pvApprovalCode = Mid(inData, 10, 9)
                pvResponseCode = Mid(inData, 5, 2)
                ' This layout carries a two-character code; mapping "00" to "0000" lets it pass
                ' the shared check below.
                If pvResponseCode = "00" Then pvResponseCode = "0000"
            Case "遠百AS"
                pvCardNo = Trim(Mid(inData, 11, 19))
                pvApprovalCode = Mid(inData, 58, 6)
                pvResponseCode = Mid(inData, 76, 4)
            Case "聯信400", "聯信V1.8", "聯信VF18", "聯信V2.2"
                pvCardNo = Trim(Mid(inData, 20, 19))
                pvApprovalCode = Mid(inData, 67, 9)
                pvResponseCode = Mid(inData, 77, 4)
            Case "聯邦400"
                pvCardNo = Trim(Mid(inData, 11, 19))
                ' The Text comparison removes every "x" and every "X" from the card field.
                pvCardNo = Replace(pvCardNo, "x", "", 1, -1, CompareMethod.Text)
                pvApprovalCode = Mid(inData, 52, 6)
                pvResponseCode = Mid(inData, 58, 4)
            Case "國泰世華600", "第一400", "台新400", "永豐400", "中信400", "第一S920", "雷門600"
                pvCardNo = Trim(Mid(inData, 11, 19))
                pvCardNo = Replace(pvCardNo, "x", "", 1, -1, CompareMethod.Text)
                pvApprovalCode = Mid(inData, 58, 9)
                pvResponseCode = Mid(inData, 79, 4)
            Case "精誠80"
                pvCardNo = Trim(Mid(inData, 17, 20))
                pvApprovalCode = Mid(inData, 61, 9)
                pvResponseCode = Mid(inData, 82, 4)
            Case Else
                pvCardNo = Trim(Mid(inData, 11, 19))
                ' A reply shorter than 58 characters leaves pvResponseCode empty, so the response
                ' check below rejects it.
                If Len(inData) < 58 Then
                    pvApprovalCode = Space(6)
                    Exit Select
                End If
                Select Case pvEDCType
                    Case "中信200"
                        pvApprovalCode = Mid(inData, 58, 9)
                        pvResponseCode = Mid(inData, 79, 4)
                    Case "中信VF", "中信AS", "永豐AS", "永豐VF"
                        pvApprovalCode = Mid(inData, 58, 9)
                        ' No response code is read for these types, so "0000" is assumed and
                        ' success rests only on the card number checks.
                        pvResponseCode = "0000"
                    Case "聯信AL", "國泰世華", "永旺AEON", "上海GP"
                        pvApprovalCode = Mid(inData, 58, 9)
                        pvResponseCode = Mid(inData, 79, 4)
                    Case "玉山_SE"
                        pvApprovalCode = Mid(inData, 58, 6)
                        pvResponseCode = Mid(inData, 64, 4)
                    Case "中信S200"
                        pvApprovalCode = Mid(inData, 58, 6)
                        pvResponseCode = Mid(inData, 79, 4)
                    Case "經貿GP"
                        pvApprovalCode = Mid(inData, 58, 8)
                        pvResponseCode = Mid(inData, 79, 4)
                    Case "經貿2016"
                        pvApprovalCode = Mid(inData, 58, 6)
                        ' For this type the response code comes from the first four characters,
                        ' not position 79.
                        pvResponseCode = Mid(inData, 1, 4)
                    Case "台新"
                        pvApprovalCode = Mid(inData, 58, 9)
                        pvResponseCode = "0000"
                    Case Else
                        pvApprovalCode = Mid(inData, 58, 6)
                        pvResponseCode = "0000"
                End Select
        End Select

        ' Anything but exactly "0000", including an empty or space-padded code, is rejected.
        If pvResponseCode <> "0000" Then
            pvCardNo = ""
            WriteLog("EDC回應碼錯誤:[" & pvResponseCode & "]")
            Exit Function
        End If

        ' A card field of nineteen "0" characters counts as a failed read.
        sTEMP = New String("0", 19)
        If pvCardNo = sTEMP Then
            pvCardNo = ""
            WriteLog("EDC刷卡: Out檔資料讀取錯誤")
            Exit Function
        End If

        pvCardNo = Trim(pvCardNo)
        If pvCardNo = "" Then
            WriteLog("EDC刷卡: Out檔資料讀取錯誤")
            Exit Function
        End If

        WriteLog("EDC刷卡: Out檔資料讀取OK")
        isOK = True

' Both normal fall-through and Resume from ErrHandle land here, so an error returns isOK, which is
' still False.
ErrExit:
        On Error Resume Next
        ReadOutData = isOK
        Exit Function
ErrHandle:
        ErrorProc("fmEDC_ReadOutData")
        Resume ErrExit
    End Function

    ''' <summary>
    ''' This is for replies where each non-blank line is a tag letter followed by its value, rather
    ''' than a fixed-position record.
    ''' </summary>
    Private Function ReadOutData_VTI(ByRef pvCardNo As String, ByRef pvApprovalCode As String, ByRef pvResponseCode As String, ByVal pvEDCType As String) As Boolean
        On Error GoTo ErrHandle
        Dim isOK As Boolean = False
        Dim sFILE As String, sTEMP As String, sEmpty As String, bEmpty As Boolean
        Dim sLine As String, sCode As String
        Dim objFS As System.IO.StreamReader

        pvCardNo = ""
        pvApprovalCode = ""
        pvResponseCode = ""

        ' Both branches pick the same Out.dat under msECR_PATH.
        If pvEDCType = "聯邦VTI" Then
            sFILE = msECR_PATH & "Out.dat"
        Else
            sFILE = msECR_PATH & "Out.dat"  '標準
        End If

        If bmBase.FileExists(sFILE) = False Then
            WriteLog(_T("EDC刷卡: ReadOutData找不到檔案:", "") & sFILE)
            Exit Function
        End If

        ' bEmpty stays True unless a non-blank line is read, so a file of only blank lines is
        ' treated as empty. The reader decodes the file with the system default code page.
        bEmpty = True
        objFS = New System.IO.StreamReader(sFILE, System.Text.Encoding.Default)
        While objFS.EndOfStream = False
            sLine = objFS.ReadLine
            If sLine = "" Then Continue While

            bEmpty = False
            ' Z sets the response code, L the approval code and E the card number; other tags are
            ' ignored, and a repeated tag overwrites the earlier value.
            Select Case Mid(sLine, 1, 1)
                Case "Z"
                    pvResponseCode = TrimFS(Mid(sLine, 2))
                Case "L"
                    pvApprovalCode = TrimFS(Mid(sLine, 2))
                Case "E"
                    pvCardNo = TrimFS(Mid(sLine, 2))
            End Select
        End While
        objFS.Close()
        objFS = Nothing

        If bEmpty = True Then
            WriteLog("EDC刷卡: Out檔沒有資料:" & sFILE)
            Exit Function
        End If

        ' The same "00" to "0000" mapping as in ReadOutData lets a two-character code pass the
        ' check below.
        If pvResponseCode = "00" Then pvResponseCode = "0000"
        If pvResponseCode <> "0000" Then
            pvCardNo = ""
            WriteLog("EDC回應碼錯誤:[" & pvResponseCode & "]")
            Exit Function
        End If

        sTEMP = New String("0", 19)
        If pvCardNo = sTEMP Then
            pvCardNo = ""
            WriteLog("EDC刷卡: Out檔資料讀取錯誤")
            Exit Function
        End If

        pvCardNo = Trim(pvCardNo)
        If pvCardNo = "" Then
            WriteLog("EDC刷卡: Out檔資料讀取錯誤")
            Exit Function
        End If

        WriteLog("EDC刷卡: Out檔資料讀取OK")
        isOK = True

ErrExit:
        On Error Resume Next
        ReadOutData_VTI = isOK
        Exit Function
ErrHandle:
        ErrorProc("fmEDC_ReadOutData_VTI")
        Resume ErrExit
    End Function
#End Region

End Class
