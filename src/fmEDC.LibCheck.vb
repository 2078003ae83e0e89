' Checks that the interface program and connection files an EDC terminal type needs are present
' under msECR_PATH, and reads STX/ETX-framed replies from a port handle. Check_EDC_LIB maps each
' terminal type string to the files it requires and shows the first missing one through frmMsg.
' EDC_Read and ECR_Comm both read through PortRead into a 1025-byte buffer, take the text between
' byte 2 (STX) and byte 3 (ETX), and acknowledge with two byte-6 (ACK) writes to miPtr. EDC_Read
' may build a frame from up to three reads and returns the text to its caller. ECR_Comm takes one
' frame, with its wait bounded by miTimeCount and miTimeOut, and stores the text in msOutData and
' msOutFile.
Partial Public Class fmEDC
    Inherits System.Windows.Forms.Form

    '----1. EDC controll----


    Function Check_EDC_LIB(ByVal pvEDC_TYPE) As Boolean

        ' Returns True when every file the terminal type needs is present. The checks stop at the
        ' first missing item, show one message with its full path, and return False. pvEDC_TYPE
        ' has no declared type, so it is compared against the Case strings as an Object.
        ' msECR_PATH is joined to file names with no separator added, so it must already end with
        ' one. For a folder C:\ECR\, the program check for the first group looks for
        ' C:\ECR\ECRTool.exe.
        On Error GoTo ErrorHandler
        Dim lsMsg As String = ""
        ' False is set first, so every Exit Function inside the Select returns failure.
        Check_EDC_LIB = False
        '-----1. 檢查ECR/EDC Program存在---
        Select Case pvEDC_TYPE
            ' An empty type selects no terminal, so nothing is checked and the function returns
            ' True.
            Case ""
            ' Each Case checks the folder first, then the program the terminal uses (an .exe or
            ' ECRCOMM.dll), and for some groups one or more .dat connection files. The order
            ' decides which message the user sees when several items are missing.
            Case "合庫UK", "聯信400", "第一S920", "合庫600"
                If Not DirExists(msECR_PATH) Then
                    lsMsg = _T("EDC資料夾找不到:", "") & msECR_PATH
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                If Not FileExists(msECR_PATH & "ECRTool.exe") Then
                    lsMsg = _T("EDC介面程式找不到:", "") & msECR_PATH & "ECRTool.EXE"
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
            Case "玉山600", "國泰世華600", "第一400", "雷門600"
                If Not DirExists(msECR_PATH) Then
                    lsMsg = _T("EDC資料夾找不到:", "") & msECR_PATH
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                If Not FileExists(msECR_PATH & "ECR.EXE") Then
                    lsMsg = _T("EDC介面程式找不到:", "") & msECR_PATH & "ECR.EXE"
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
            Case "玉山_SE"
                If Not DirExists(msECR_PATH) Then
                    lsMsg = _T("EDC資料夾找不到:", "") & msECR_PATH
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                If Not FileExists(msECR_PATH & "ECRCOMM.dll") Then
                    lsMsg = _T("EDC介面程式找不到:", "") & msECR_PATH & "ECRCOMM.dll"
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
            Case "遠百AS"
                If Not DirExists(msECR_PATH) Then
                    lsMsg = _T("EDC資料夾找不到:", "") & msECR_PATH
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                If Not FileExists(msECR_PATH & "ECR32.EXE") Then
                    lsMsg = _T("EDC介面程式找不到:", "") & msECR_PATH & "ECR32.EXE"
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                ' The connection file is looked for only after ECR32.EXE is found.
                If Not FileExists(msECR_PATH & "ECR.DAT") Then
                    lsMsg = "EDC連接設定檔找不到:" & msECR_PATH & "ECR.DAT"
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
            Case "NEXSYS"
                If Not DirExists(msECR_PATH) Then
                    lsMsg = _T("EDC資料夾找不到:", "") & msECR_PATH
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                If Not FileExists(msECR_PATH & "ECRTool.EXE") Then
                    lsMsg = _T("EDC介面程式找不到:", "") & msECR_PATH & "ECRTool.EXE"
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
            Case "經貿GP", "經貿2016", "上海GP"
                If Not DirExists(msECR_PATH) Then
                    lsMsg = _T("EDC資料夾找不到:", "") & msECR_PATH
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                If Not FileExists(msECR_PATH & "ECR.EXE") Then
                    lsMsg = _T("EDC介面程式找不到:", "") & msECR_PATH & "ECR.EXE"
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
            Case "聯信AL", "聯信V1.8", "聯信V2.2"
                If Not DirExists(msECR_PATH) Then
                    lsMsg = _T("EDC資料夾找不到:", "") & msECR_PATH
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                If Not FileExists(msECR_PATH & "ECR.EXE") Then
                    lsMsg = _T("EDC介面程式找不到:", "") & msECR_PATH & "ECR.EXE"
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                ' This group's connection settings file is POS.dat.
                If Not FileExists(msECR_PATH & "POS.dat") Then
                    lsMsg = _T("EDC連接設定檔找不到:", "") & msECR_PATH & "POS.dat"
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
            Case "台新400", "永豐400", "聯邦400", "中信400"
                If Not DirExists(msECR_PATH) Then
                    lsMsg = _T("EDC資料夾找不到:", "") & msECR_PATH
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                If Not FileExists(msECR_PATH & "ECR.EXE") Then
                    lsMsg = _T("EDC介面程式找不到:", "") & msECR_PATH & "ECR.EXE"
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
            Case "國泰世華", "台新", "永旺AEON", "永豐AS", "永豐VF"
                If Not DirExists(msECR_PATH) Then
                    lsMsg = _T("EDC資料夾找不到:", "") & msECR_PATH
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                If Not FileExists(msECR_PATH & "ECR.EXE") Then
                    lsMsg = _T("EDC介面程式找不到:", "") & msECR_PATH & "ECR.EXE"
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                If Not FileExists(msECR_PATH & "ECR.DAT") Then
                    lsMsg = _T("EDC連接設定檔找不到:", "") & msECR_PATH & "ECR.dat"
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
            Case "聯信VF18"
                If Not DirExists(msECR_PATH) Then
                    lsMsg = _T("EDC資料夾找不到:", "") & msECR_PATH
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                If Not FileExists(msECR_PATH & "ECRCOMM.dll") Then
                    lsMsg = _T("EDC介面程式找不到:", "") & msECR_PATH & "ECRCOMM.dll"
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                ' ECR400.dat is this type's connection file, checked after ECRCOMM.dll.
                If Not FileExists(msECR_PATH & "ECR400.dat") Then
                    lsMsg = _T("EDC連接設定檔找不到:", "") & msECR_PATH & "ECR400.dat"
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
            Case "中信200"
                If Not DirExists(msECR_PATH) Then
                    lsMsg = _T("EDC資料夾找不到:", "") & msECR_PATH
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                If Not FileExists(msECR_PATH & "ECR200.EXE") Then
                    lsMsg = _T("EDC介面程式找不到:", "") & msECR_PATH & "ECR200.EXE"
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                If Not FileExists(msECR_PATH & "ECR200.dat") Then
                    lsMsg = _T("EDC連接設定檔找不到:", "") & msECR_PATH & "ECR200.dat"
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
            Case "中信S200", "精誠80"
                If Not DirExists(msECR_PATH) Then
                    lsMsg = _T("EDC資料夾找不到:", "") & msECR_PATH
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                If Not FileExists(msECR_PATH & "SystexECR.EXE") Then
                    lsMsg = _T("EDC介面程式找不到:", "") & msECR_PATH & "SystexECR.EXE"
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If

            ' These six types share the ECRCOMM.dll and ECR.dat checks. Two of them also need two
            ' extra named .dat files each, checked below only after the shared files are found.
            Case "合庫VF", "玉山VF", "玉山聯信", "中信聯信", "中信AS", "中信VF"
                If Not DirExists(msECR_PATH) Then
                    lsMsg = _T("EDC資料夾找不到:", "") & msECR_PATH
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                If Not FileExists(msECR_PATH & "ECRCOMM.dll") Then
                    lsMsg = _T("EDC介面程式找不到:", "") & msECR_PATH & "ECRCOMM.dll"
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                If Not FileExists(msECR_PATH & "ECR.dat") Then
                    lsMsg = _T("EDC連接設定檔找不到:", "") & msECR_PATH & "ECR.dat"
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If

                ' Extra .dat files for this type, looked for only once ECRCOMM.dll and ECR.dat
                ' exist.
                If pvEDC_TYPE = "玉山聯信" Then
                    If Not FileExists(msECR_PATH & "ECR玉山.dat") Then
                        lsMsg = _T("EDC連接設定檔找不到:", "") & msECR_PATH & "ECR玉山.dat"
                        frmMsg.ShowMsg(lsMsg, "", False)
                        Exit Function
                    End If
                    If Not FileExists(msECR_PATH & "ECR聯信.dat") Then
                        lsMsg = _T("EDC連接設定檔找不到:", "") & msECR_PATH & "ECR聯信.dat"
                        frmMsg.ShowMsg(lsMsg, "", False)
                        Exit Function
                    End If
                End If

                ' Same pattern with a different first .dat file; the second file is the same one
                ' the previous type needs.
                If pvEDC_TYPE = "中信聯信" Then
                    If Not FileExists(msECR_PATH & "ECR中信.dat") Then
                        lsMsg = _T("EDC連接設定檔找不到:", "") & msECR_PATH & "ECR中信.dat"
                        frmMsg.ShowMsg(lsMsg, "", False)
                        Exit Function
                    End If
                    If Not FileExists(msECR_PATH & "ECR聯信.dat") Then
                        lsMsg = _T("EDC連接設定檔找不到:", "") & msECR_PATH & "ECR聯信.dat"
                        frmMsg.ShowMsg(lsMsg, "", False)
                        Exit Function
                    End If
                End If
            ' Hypercom has no file checks here, so it reaches the True result like the empty type.
            Case "Hypercom"

        End Select

        ' Reached when the selected Case found everything, or when the type matched no Case at
        ' all.
        Check_EDC_LIB = True
        Exit Function
' ErrorProc reports the failure under this method's name, then Resume Next continues with the
' statement after the one that raised.
ErrorHandler:
        ErrorProc("fmEDC_Check_EDC_LIB")
        Resume Next

    End Function

    ''' <summary>
    ''' Collects one STX...ETX frame over at most three reads and returns the text between the
    ''' markers in psReadData. Returns False if a read fails, if the first chunk has no STX, if no
    ''' ETX arrives by the third read, or if an error is raised; psReadData is then left unchanged.
    ''' </summary>
    Private Function EDC_Read(ByVal piPtr As IntPtr, ByRef psReadData As String) As Boolean

        On Error GoTo ErrorHandler
        Dim lbData As Byte()
        Dim lbWork As Byte()

        Dim lbEtx As Byte()
        Dim lbStx As Byte()

        Dim myACK As Byte()
        Dim MaxBufferLen As Integer
        Dim ReadDataLen As Integer

        Dim sReadData As String = ""
        Dim iPosETX As Integer
        Dim iPosSTX As Integer
        Dim bDone As Boolean
        Dim XStr As String
        Dim CountRetry As Integer
        Dim lsMsg As String = ""

        EDC_Read = False

        ReDim lbWork(0)
        ReDim lbStx(0)
        ReDim lbEtx(0)

        ' Frame markers: 2 opens a frame, 3 closes it, and 6 is the acknowledgement sent once a
        ' frame is complete.
        lbStx(0) = 2
        lbEtx(0) = 3
        ReDim myACK(0)
        myACK(0) = 6

        ' ReDim takes an upper bound, so lbData holds 1025 bytes, and PortRead is offered that
        ' full length.
        MaxBufferLen = 1024 '緩衝區放1024 byte資料
        ReDim lbData(MaxBufferLen)

        ReadDataLen = 0
        sReadData = ""
        bDone = False
        XStr = ""
        CountRetry = 0

        '3 retry
        While bDone = False
            ' The counter is raised before each read, so reads happen on passes 1 to 3, and the
            ' fourth pass logs the timeout and returns False.
            CountRetry = CountRetry + 1
            If CountRetry > 3 Then
                writeFGLog(fgLog, "EDC_Read", "TimeOut 3 time")
                Exit Function
            End If

            ' A failed PortRead ends the method at once. Only reads that succeed without
            ' completing the frame use up retries.
            If PortRead(piPtr, lbData, lbData.Length, ReadDataLen) = False Then
                Exit Function
            Else
                writeFGLog(fgLog, "EDC_Read", _T("讀取資料長度:", "") & ReadDataLen)
                ' Both searches scan the whole buffer, not just the ReadDataLen bytes just read,
                ' and return the first occurrence of each marker.
                iPosSTX = Array.IndexOf(lbData, lbStx(0))
                iPosETX = Array.IndexOf(lbData, lbEtx(0))

                ' An empty XStr means no frame text has been taken yet, so this chunk must contain
                ' STX. Later chunks are continuation data.
                If XStr = "" Then

                    If iPosSTX >= 0 Then

                        ' ETX at index 0 is treated as not found here. Example: STX at 0 and ETX
                        ' at 8 take the 7 bytes at 1..7 and end the loop.
                        If iPosETX > 0 Then
                            XStr = System.Text.Encoding.Default.GetString(lbData, (iPosSTX + 1), (iPosETX - iPosSTX) - 1)
                            bDone = True
                        Else
                            ' Without ETX, everything after STX up to the read length is kept and
                            ' the loop reads again. With ReadDataLen 20 and STX at 0, that is 19
                            ' bytes.
                            XStr = System.Text.Encoding.Default.GetString(lbData, (iPosSTX + 1), (ReadDataLen - iPosSTX) - 1)
                        End If
                    Else
                        ' A first chunk without STX is logged as a hex dump, and the method
                        ' returns False without another read.
                        Call writeFGLog(fgLog, "EDC_ERR", HexDumpA(lbData, 10, " "))
                        Exit Function
                    End If

                Else

                    ' In a continuation chunk the frame text starts at index 0. The bytes before
                    ' ETX are appended and the frame is complete; ETX at 0 appends nothing but
                    ' still ends it.
                    If iPosETX >= 0 Then
                        XStr = XStr & System.Text.Encoding.Default.GetString(lbData, 0, iPosETX)
                        bDone = True
                    Else

                        ' No ETX yet, so the whole chunk is appended and the next pass reads more,
                        ' counting toward the three-read limit.
                        XStr = XStr & System.Text.Encoding.Default.GetString(lbData, 0, ReadDataLen)

                    End If
                End If
                Call writeFGLog(fgLog, "EDC_Read", XStr)
            End If
        End While

        ' Two ACK bytes go out through miPtr only after a complete frame. The early exits above
        ' send none.
        PortPut(miPtr, myACK(0))
        PortPut(miPtr, myACK(0))
        psReadData = XStr
        Call writeFGLog(fgLog, "EDC_ReadOK", psReadData)
        EDC_Read = True
        Exit Function
' ErrorSave records the error, and the function leaves with the False set at the start.
ErrorHandler:
        ErrorSave("EDC_Read", "")
        Exit Function
    End Function
    Private Function ECR_Comm(ByVal piPtr As IntPtr) As Boolean

        ' Waits for one STX/ETX frame on piPtr, acknowledges it, and saves the text between the
        ' markers to msOutData and msOutFile. Unlike EDC_Read, it does not join chunks. A
        ' successful read that lacks either marker ends the wait.
        On Error GoTo ErrorHandler
        Dim lbData As Byte()
        Dim lbWork As Byte()

        Dim lbEtx As Byte()
        Dim lbStx As Byte()

        Dim myACK As Byte()
        Dim MaxBufferLen As Integer
        Dim ReadDataLen As Integer

        Dim XStr As String = ""
        Dim lsLog As String = ""

        ECR_Comm = False

        ReDim lbWork(0)
        ReDim lbStx(0)
        ReDim lbEtx(0)

        lbStx(0) = 2
        lbEtx(0) = 3
        ReDim myACK(0)
        myACK(0) = 6

        MaxBufferLen = 1024 '緩衝區放1024 byte資料
        ReDim lbData(MaxBufferLen)

        ReadDataLen = 0
        XStr = ""

        While True
            ' The wait stops three units before miTimeOut; for example, with miTimeOut 30 it ends
            ' once miTimeCount reaches 27. Neither value changes in this method, so the count must
            ' advance elsewhere for a run of failed reads to end.
            If miTimeCount >= miTimeOut - 3 Then
                Exit While
            End If
            ' A failed read is only logged, and the loop tries again at once.
            If PortRead(piPtr, lbData, lbData.Length, ReadDataLen) = False Then
                WriteLog("ECR_Comm=>PortRead TimeOut. ReTry..")
            Else
                writeFGLog(fgLog, "ECR_Comm", _T("讀取資料長度:", "") & ReadDataLen)
                lsLog = HexDumpA(lbData, 10, " ")
                WriteLog(lsLog)

                ' Both ACK bytes are sent through miPtr as soon as any data arrives, before the
                ' frame is checked.
                PortPut(miPtr, myACK(0))
                PortPut(miPtr, myACK(0))
                Dim iStx As Integer = Array.IndexOf(lbData, lbStx(0))
                Dim iEtx As Integer = Array.IndexOf(lbData, lbEtx(0))
                ' The chunk is rejected when STX is missing or when ETX is missing or sits at
                ' index 0. Either way the loop ends with XStr still empty.
                If iStx < 0 Or iEtx < 1 Then
                    writeFGLog(fgLog, "ECR_Comm", _T("資料讀取錯誤, STX/ETX.", ""))
                    Exit While
                Else
                    ' The bytes between STX and ETX, as EDC_Read takes them. For example, STX at 0
                    ' and ETX at 10 give the 9 bytes at 1..9.
                    XStr = System.Text.Encoding.Default.GetString(lbData, (iStx + 1), (iEtx - iStx) - 1)
                    Exit While
                End If

            End If
        End While
        '=========存檔=========
        msOutData = XStr
        ' The file is written on every way out of the loop, so a timeout or a rejected frame
        ' writes the empty XStr.
        WriteText(msOutData, msOutFile, Nothing)
        writeFGLog(fgLog, "ECR_Comm", msOutData)

        ' True is returned on all of those paths, so an empty msOutData is what marks a timeout or
        ' a rejected frame.
        ECR_Comm = True
        Exit Function
' ErrorProc reports the error, and Resume Next continues with the statement after the one that
' failed.
ErrorHandler:
        ErrorProc("ECR_Comm")
        Resume Next
    End Function
End Class
