' Backs up setup tables to text files and runs the invoice checks a point-of-sale station needs.
' It adds a code row, watches how many numbers are left in the current roll, and probes the
' invoice printer over a serial port. It also switches the electronic invoice term, fetches the
' next batch or term ahead of time, and counts files left in upload folders. Every function uses
' On Error GoTo ErrorProc, which passes the routine name to ErrorSave or ErrorProc and resumes at
' ExitProc, so each one returns its ResultOK flag instead of raising. The invoice functions share
' registry settings under BK3/IP, the operating date gOPDate mapped through getInvYearTerm, and
' the files invNOBE.txt, InvNoBENext.txt and invNextTerm.txt; CheckInvE_Next starts InvPost.exe to
' fetch the next files ahead of time, and CheckINVTerm consumes them when the term changes.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Text
Imports VB = Microsoft.VisualBasic
Imports System.IO

Partial Module bmBK3

    '----------------------------------------------------------------------------------
    ' 將選項設定資料,轉成文字檔,供備份
    ' ■ 傳入參數
    ' Dir = 檔案目錄
    '----------------------------------------------------------------------------------
    Public Function SaveLocalData(ByVal pvDir As String, ByRef pvErrMsg As String) As Boolean
        ' Any runtime error, including a failing MkDir, query or file copy, jumps to ErrorProc, so
        ' the function returns False and pvErrMsg is left as the caller passed it.
        On Error GoTo ErrorProc

        Dim loRs As FitsRS
        Dim lsTableNm As String, lsFileNm As String
        Dim ResultOK As Boolean
        Dim lsDir As String
        Dim lsErrMsg As String

        ResultOK = False
        lsDir = pvDir
        lsErrMsg = ""
        If DirExists(lsDir) = False Then
            MkDir(lsDir)
        End If

        ' If the folder is still missing after the attempt to create it, no table is exported and
        ' the function returns False.
        If DirExists(lsDir) = False Then
            lsErrMsg = _T("下載目錄不存在.." & lsDir)
        Else

            lsTableNm = "TBLAREA"
            lsFileNm = lsDir & "\" & lsTableNm & ".TXT"
            ' vSQL is not declared in this function, so each query overwrites a variable declared
            ' outside it; every block below repeats the same steps of query, then export to the
            ' table name plus .TXT in the target folder.
            vSQL = "SELECT AreaNo, AreaName, Remark"
            vSQL = vSQL & " FROM TBLAREA ORDER BY AreaNo"
            loRs = goFC.Execute(vSQL)
            ' An empty table writes no file and is not treated as an error; a failed write appends
            ' the table name to lsErrMsg and the export goes on with the next table, so one bad
            ' table does not stop the rest.
            If Not loRs.EOF Then
                If loRs.WriteToCSV(lsFileNm) = False Then
                    lsErrMsg = lsErrMsg & vbCrLf & lsTableNm & _T("-轉出錯誤")
                End If
            End If

            '區域(桌號)
            lsTableNm = "TBLINFO"
            lsFileNm = lsDir & "\" & lsTableNm & ".TXT"
            vSQL = "SELECT AreaNo, TblNo, TblName, TblType"
            ' SeqCount is written as the constant 0 for every row instead of being read from the
            ' table.
            vSQL = vSQL & " , TblSeat, 0 as SeqCount, DispTop, DispLeft"
            vSQL = vSQL & " , DispWidth, DispHeight, Remark"
            vSQL = vSQL & " From TBLINFO "
            vSQL = vSQL & " ORDER BY AreaNo, TblNo"
            loRs = goFC.Execute(vSQL)
            If Not loRs.EOF Then
                If loRs.WriteToCSV(lsFileNm) = False Then
                    lsErrMsg = lsErrMsg & vbCrLf & lsTableNm & _T("-轉出錯誤")
                End If
            End If

            '菜單類別
            lsTableNm = "MENUTYPE"
            lsFileNm = lsDir & "\" & lsTableNm & ".TXT"
            vSQL = "SELECT TypeNo, TypeName, Price1Cap, "
            vSQL = vSQL & " Price2Cap , Price3Cap, Discount, Remark"
            vSQL = vSQL & " FROM MENUTYPE ORDER BY TypeNo"
            loRs = goFC.Execute(vSQL)
            If Not loRs.EOF Then
                If loRs.WriteToCSV(lsFileNm) = False Then
                    lsErrMsg = lsErrMsg & vbCrLf & lsTableNm & _T("-轉出錯誤")
                End If
            End If

            '菜單項目
            lsTableNm = "MENUITEM"
            lsFileNm = lsDir & "\" & lsTableNm & ".TXT"
            vSQL = "SELECT TypeNo, ItemNo, ItemName, ItemCode, "
            vSQL = vSQL & " ItemType, Price1, Price2, Price3,"
            vSQL = vSQL & " KPtype , OpenCode, ImgFile, Remark, CtrlFlag, AvailTime "
            vSQL = vSQL & " FROM MENUITEM "
            vSQL = vSQL & " ORDER BY TypeNo, ItemNo "
            loRs = goFC.Execute(vSQL)
            If Not loRs.EOF Then
                If loRs.WriteToCSV(lsFileNm) = False Then
                    lsErrMsg = lsErrMsg & vbCrLf & lsTableNm & _T("-轉出錯誤")
                End If
            End If

            '菜單說明
            lsTableNm = "MENUNOTE"
            lsFileNm = lsDir & "\" & lsTableNm & ".TXT"
            vSQL = "SELECT TypeNo, ListNo, ItemNote, Remark"
            vSQL = vSQL & " FROM MENUNOTE ORDER BY TypeNo, ListNo"
            loRs = goFC.Execute(vSQL)
            If Not loRs.EOF Then
                If loRs.WriteToCSV(lsFileNm) = False Then
                    lsErrMsg = lsErrMsg & vbCrLf & lsTableNm & _T("-轉出錯誤")
                End If
            End If

            '出單機列印設定檔
            lsTableNm = "KPORT"
            lsFileNm = lsDir & "\" & lsTableNm & ".TXT"
            vSQL = "SELECT KPort, KPortType, KPortName, PrintList, PrintItem, Remark"
            vSQL = vSQL & " FROM KPORT "
            vSQL = vSQL & " ORDER BY KPort"
            loRs = goFC.Execute(vSQL)
            If Not loRs.EOF Then
                If loRs.WriteToCSV(lsFileNm) = False Then
                    lsErrMsg = lsErrMsg & vbCrLf & lsTableNm & _T("-轉出錯誤")
                End If
            End If

            '物料清單
            lsTableNm = "MATLIST"
            lsFileNm = lsDir & "\" & lsTableNm & ".TXT"
            vSQL = "SELECT MatNo, MatType, MatName, "
            vSQL = vSQL & " MatUnit, MatPrice, Remark"
            ' Rows are sorted by MatNo and then MatName, so entries sharing a number come out in
            ' name order.
            vSQL = vSQL & " FROM MATLIST ORDER BY MatNo, MatName"
            loRs = goFC.Execute(vSQL)
            If Not loRs.EOF Then
                If loRs.WriteToCSV(lsFileNm) = False Then
                    lsErrMsg = lsErrMsg & vbCrLf & lsTableNm & _T("-轉出錯誤")
                End If
            End If

            '物料組成
            lsTableNm = "MATUSAGE"
            lsFileNm = lsDir & "\" & lsTableNm & ".TXT"
            vSQL = "SELECT MatName, ItemName, UQty1, "
            vSQL = vSQL & " UQty2, UQty3, Remark, StkNo, UUnit"
            ' This table is sorted by the two name columns, MatName and ItemName, rather than by
            ' any number column.
            vSQL = vSQL & " FROM MATUSAGE ORDER BY MatName, ItemName"
            loRs = goFC.Execute(vSQL)
            If Not loRs.EOF Then
                If loRs.WriteToCSV(lsFileNm) = False Then
                    lsErrMsg = lsErrMsg & vbCrLf & lsTableNm & _T("-轉出錯誤")
                End If
            End If

            '值班排班時段設定
            lsTableNm = "SHIFT"
            lsFileNm = lsDir & "\" & lsTableNm & ".TXT"
            vSQL = "SELECT ShiftID, ShiftName, TimeB, TimeE, Remark"
            vSQL = vSQL & " FROM SHIFT "
            vSQL = vSQL & " ORDER BY ShiftID "
            loRs = goFC.Execute(vSQL)
            If Not loRs.EOF Then
                If loRs.WriteToCSV(lsFileNm) = False Then
                    lsErrMsg = lsErrMsg & vbCrLf & lsTableNm & _T("-轉出錯誤")
                End If
            End If


            '報表時段
            lsTableNm = "RPTTIMESET"
            lsFileNm = lsDir & "\" & lsTableNm & ".TXT"
            vSQL = "SELECT ListNo, RptTimeName, TimeB, TimeE, Remark"
            vSQL = vSQL & "  From RPTTIMESET"
            vSQL = vSQL & " ORDER BY ListNo"
            loRs = goFC.Execute(vSQL)
            If Not loRs.EOF Then
                If loRs.WriteToCSV(lsFileNm) = False Then
                    lsErrMsg = lsErrMsg & vbCrLf & lsTableNm & _T("-轉出錯誤")
                End If
            End If

            'XX-代碼類別檔
            lsTableNm = "xxCODETYPE"
            lsFileNm = lsDir & "\" & lsTableNm & ".TXT"
            vSQL = "SELECT CodeType, CodeDscp, SysFlag, CodeLen"
            vSQL = vSQL & " FROM xxCODETYPE ORDER BY CodeType"
            loRs = goFC.Execute(vSQL)
            If Not loRs.EOF Then
                If loRs.WriteToCSV(lsFileNm) = False Then
                    lsErrMsg = lsErrMsg & vbCrLf & lsTableNm & _T("-轉出錯誤")
                End If
            End If

            'XX-代碼檔
            lsTableNm = "xxCODE"
            lsFileNm = lsDir & "\" & lsTableNm & ".TXT"
            vSQL = "SELECT CodeType, Code, Dscp, Remark, ProgCode"
            vSQL = vSQL & " FROM xxCODE "
            vSQL = vSQL & " ORDER BY CodeType, Code"
            loRs = goFC.Execute(vSQL)
            If Not loRs.EOF Then
                If loRs.WriteToCSV(lsFileNm) = False Then
                    lsErrMsg = lsErrMsg & vbCrLf & lsTableNm & _T("-轉出錯誤")
                End If
            End If

            'XX-系統設定檔
            lsTableNm = "xxPARAM"
            lsFileNm = lsDir & "\" & lsTableNm & ".TXT"
            vSQL = "SELECT ParamID, ParamName, ParamValue, Remark"
            vSQL = vSQL & " FROM xxPARAM "
            ' Rows are sorted by RNo, which is not itself exported, so the line order of the file
            ' is the only trace of it.
            vSQL = vSQL & " ORDER BY RNo"
            loRs = goFC.Execute(vSQL)
            If Not loRs.EOF Then
                If loRs.WriteToCSV(lsFileNm) = False Then
                    lsErrMsg = lsErrMsg & vbCrLf & lsTableNm & _T("-轉出錯誤")
                End If
            End If

            ' BKINI is not a database table: IDPARAM.INI in the DAT folder beside the program
            ' folder is copied under the name BKINI.TXT, and if it is absent the step is skipped
            ' without adding to lsErrMsg.
            lsTableNm = "BKINI"
            lsFileNm = lsDir & "\" & lsTableNm & ".TXT"
            '餐飲資料
            If FileExists(App.Path & "\..\DAT\IDPARAM.INI") Then
                FileCopy(App.Path & "\..\DAT\IDPARAM.INI", lsFileNm)
            End If


            ' Success requires that no table write failed; otherwise pvErrMsg gets the list of
            ' failing tables, one per line and starting with a line break, because each entry is
            ' prefixed with vbCrLf.
            If lsErrMsg <> "" Then
                pvErrMsg = lsErrMsg
            Else
                ResultOK = True
            End If


        End If
ExitProc:
        On Error Resume Next
        SaveLocalData = ResultOK
        Exit Function
ErrorProc:
        ' This handler reports through ErrorSave, as CheckINVPrint does, while the other routines
        ' here call ErrorProc.
        ErrorSave("SaveLocalData")
        Resume ExitProc
    End Function


    '------------------------------------------------------------------------------------
    ' 新增一筆 xxcode
    ' int& 為傳回值，故需是傳參考(ByRef)才有效
    '------------------------------------------------------------------------------------
    Public Function xxCodeAddNew(ByVal psCodeType As String, ByVal psCode As String,
                                 ByVal psDscp As String, ByVal psRemark As String,
                                 Optional ByRef piRNo As Integer = 0) As Boolean

        On Error GoTo ErrorProc
        Dim ResultNo As Integer
        Dim loRs As FitsRS
        Dim vSQL, lsErrMsg As String
        Dim ResultOK As Boolean

        lsErrMsg = ""
        ' ProgCode is not in the column list, so new rows get the table's default for it; the
        ' FileDate value from goFC.GetDateString is concatenated unquoted, so it has to be text
        ' that is already a valid SQL literal.
        vSQL = "INSERT INTO xxCODE (CodeType, Code, Dscp, Remark, FileDate) "
        vSQL = vSQL & " VALUES ( " & QuotStr(psCodeType)
        vSQL = vSQL & " , " & QuotStr(psCode)
        vSQL = vSQL & " , " & QuotStr(psDscp)
        vSQL = vSQL & " , " & QuotStr(psRemark)
        vSQL = vSQL & " , " & goFC.GetDateString & ")"

        ' ResultNo receives the affected-row count from Execute; an insert that raises an error
        ' goes to ErrorProc and returns False.
        goFC.Execute(vSQL, ResultNo)
        ' piRNo is filled from goFC.GetNewRNo right after the insert and before the row count is
        ' checked, so its value is meaningful only when the function returns True.
        piRNo = goFC.GetNewRNo
        If ResultNo >= 1 Then
            ResultOK = True
        End If


ExitProc:
        On Error Resume Next
        xxCodeAddNew = ResultOK
        Exit Function
ErrorProc:
        ErrorProc("xxCodeAddNew")
        Resume ExitProc
    End Function
    '----------------------------------------------------------------------------------
    ' 檢查是否接近結尾,需要再下載新批號
    ' ■傳出參數
    '  piCountLeft   = 剩下的張數
    '  傳回   True=下一張發票號碼末三碼為250的倍數,已到本批結尾
    '----------------------------------------------------------------------------------
    Public Function CheckINVRollEnd(ByRef piCountLeft As Integer) As Boolean
        On Error GoTo ErrorProc
        Dim ResultOK As Boolean

        Dim lsINVNo As String
        Dim liLastNo As Integer
        '下一個號取末三碼
        Dim liRollPos As Integer

        ResultOK = False
        ' The next invoice number comes from the registry value BK3/IP/NextInvNo; only its last
        ' three characters matter, and ValFS turns them into a number.
        lsINVNo = GetSetting("BK3", "IP", "NextInvNo", "")
        liLastNo = ValFS(RightFS(lsINVNo, 3))
        ' Rolls are 250 numbers long: a suffix of 620 gives 620 Mod 250 = 120, so 250 - 120 = 130
        ' remain; suffixes 000, 250, 500 and 750 give 0, which means the roll has reached its end.
        liRollPos = liLastNo Mod 250
        If liRollPos = 0 Then
            piCountLeft = 0
            ResultOK = True
        Else
            piCountLeft = 250 - liRollPos
            ResultOK = False
        End If
ExitProc:
        On Error Resume Next
        CheckINVRollEnd = ResultOK
        Exit Function
ErrorProc:
        ErrorProc("CheckINVRollEnd")
        Resume ExitProc
    End Function

    '----------------------------------------------------------------------------------
    ' 檢查發票印表機是否可以使用
    ' ■傳入參數
    ' PortStr = 連接埠, 例如 "COM1", "LPT1",...
    '傳回   True=可以使用
    '----------------------------------------------------------------------------------
    Public Function CheckINVPrint(ByVal pvInvPrintType As String, ByVal pvInvPrintPort As String) As Boolean
        On Error GoTo ErrorProc
        Dim ResultOK As Boolean

        Dim lhPort As IntPtr
        Dim lsCmdOut As String
        Dim lsErrMsg As String

        Dim ByteOut() As Byte
        Dim ByteIn() As Byte

        Dim lsOut As String
        Dim lsIn As String
        Dim liReadLen As Integer
        Dim lbOK As Boolean
        Dim liOut As Integer
        Dim llStatusVal As Integer 'BIT3=S/N, BIT5=END

        ResultOK = False
        ' Only ports whose name starts with COM, in any letter case, go on to be probed; any other
        ' port returns False without a log entry.
        If UCase(Mid(pvInvPrintPort, 1, 3)) <> "COM" Then
            GoTo ExitProc
        End If

        lsErrMsg = ""
        If UCase(Mid(pvInvPrintPort, 1, 3)) <> "COM" Then
            If UCase(Mid(pvInvPrintPort, 1, 3)) <> "LPT" Then
                lsErrMsg = _T("只支援 COM/LPT 連接埠:") & pvInvPrintPort
                WriteLog("CheckInvPrint:" & lsErrMsg)
                GoTo ExitProc
            End If
        End If


        WriteLog("CheckInvPrint: " & pvInvPrintPort)
        ' A port that cannot be opened is logged and the check returns False.
        lbOK = PortOpen(pvInvPrintPort, lhPort, 9600, 0, 1000, 8)
        If lbOK = False Then
            lsErrMsg = _T("無法開啟連接埠:") & pvInvPrintPort
            WriteLog("CheckInvPrint:" & lsErrMsg)
            GoTo ExitProc
        End If

        ' DoEvents lets pending window messages run before the blocking exchange with the printer.
        DoEvents()
        ' Only the listed printer types are probed; any other type string is logged as unsupported
        ' and returns False, so a new model has to be added to this Case before it can pass.
        Select Case pvInvPrintType
            Case "RP420", "DAYEH", "FE", "CF", "T70E2"
                lsOut = ""
                ' lsOut is sent to the port, and the 0.1 second pause gives the printer time to
                ' answer before the read.
                PortPut(lhPort, lsOut)
                Pause(0.1)

                ' ReDim ByteIn(3) allocates four bytes; PortRead is asked for up to 3 of them, and
                ' liReadLen reports how many actually arrived.
                ReDim ByteIn(3)
                liReadLen = 0
                lbOK = PortRead(lhPort, ByteIn, 3, liReadLen)
                If lbOK = False Then
                    lsErrMsg = _T("連接埠無法讀取:") & pvInvPrintPort
                    WriteLog("CheckInvPrint:" & lsErrMsg)
                    GoTo ExitProc
                End If

                ' Zero bytes read means the printer did not answer, which fails the check.
                If liReadLen < 1 Then
                    lsErrMsg = _T("連接埠無回應")
                    WriteLog("CheckInvPrint:" & lsErrMsg)
                    GoTo ExitProc
                End If

                ' Only the first status byte is examined: GetBit extracts bit 3 into llStatusVal,
                ' and the declaration comment above names that bit S/N.
                liOut = CInt(ByteIn(0))
                lbOK = GetBit(liOut, 3, llStatusVal)
                If lbOK = False Then
                    lsErrMsg = _T("狀態有問題")
                    WriteLog("CheckInvPrint:" & lsErrMsg)
                    GoTo ExitProc
                End If

                ' A set bit 3 fails the check, and the logged message carries a hex dump of the
                ' received bytes; a clear bit falls through to success.
                If llStatusVal = 1 Then
                    lsErrMsg = _T("設備有問題:" & HexDumpA(ByteIn, 10, " "))
                    WriteLog("CheckInvPrint:" & lsErrMsg)
                    GoTo ExitProc
                End If

            Case Else
                lsErrMsg = _T("不支援此型別" & pvInvPrintType)
                WriteLog("CheckInvPrint:" & lsErrMsg)
                GoTo ExitProc
        End Select

        ResultOK = True
ExitProc:
        On Error Resume Next
        ' PortClose runs on every exit, including the early ones before PortOpen, when lhPort
        ' still holds its default; On Error Resume Next keeps a failing close from changing the
        ' result.
        PortClose(lhPort)
        CheckINVPrint = ResultOK
        Exit Function
ErrorProc:
        ErrorSave("CheckINVPrint")
        Resume ExitProc
    End Function

    '----------------------------------------------------------------------------------
    ' 檢查下期發票批號是否完成 TermTitle + "NextTerm.txt" file
    '
    ' 傳回   True=可以使用
    '----------------------------------------------------------------------------------
    Private Function CheckNextTermFile() As Boolean
        On Error GoTo ErrorProc
        Dim ResultOK As Boolean


        ResultOK = False
        ResultOK = True
ExitProc:
        On Error Resume Next
        CheckNextTermFile = ResultOK
        Exit Function
ErrorProc:
        ErrorProc("CheckNextTermFile")
        Resume ExitProc
    End Function

    '------------------------------------------------------------------------------------
    ' 檢測是否需要換期
    '----------------------------------------------------------------------------------
    Public Function CheckChangeTerm() As Boolean
        On Error GoTo ErrorProc
        Dim ResultOK As Boolean

        Dim loRs As FitsRS
        Dim lsErrMsg As String
        Dim lsMsg As String
        Dim lsInvNo As String
        Dim lsCurrDate As String
        Dim lsNextDate As String
        Dim i As Integer
        Dim lsYear As String
        Dim lsNewYear As String
        Dim lsNewTerm As String

        ResultOK = False
        lsMsg = ""
        lsErrMsg = ""
        lsNewYear = ""
        lsNewTerm = ""
        ' The result is True exactly when getInvYearTerm can map gOPDate to an invoice year and
        ' term; a failure is logged together with the date.
        If getInvYearTerm(gOPDate, lsNewYear, lsNewTerm) = False Then
            lsErrMsg = "CheckChangeTerm/getinvYearTerm Error:" & gOPDate
            WriteLog(lsErrMsg)
            GoTo ExitProc
        End If
        ResultOK = True
ExitProc:
        On Error Resume Next
        CheckChangeTerm = ResultOK
        Exit Function
ErrorProc:
        ErrorProc("CheckChangeTerm")
        Resume ExitProc
    End Function

    '------------------------------------------------------------------------------------
    ' 檢測是否需要換期
    '----------------------------------------------------------------------------------
    Public Function CheckINVTerm(ByVal pvPath) As Boolean
        On Error GoTo ErrorProc
        Dim ResultOK As Boolean

        Dim loRs As FitsRS
        Dim lsErrMsg As String
        Dim lsMsg As String
        Dim lsInvNo As String, lsNextInvNo As String
        Dim lsNextTermFile As String
        Dim lsNextInvFile As String
        Dim lsCurrDate As String '下期的下期結束日,用來判斷目前的期
        Dim lsNowDate As String
        Dim i As Integer
        Dim lsYear As String
        Dim lsNewYear As String
        Dim lsNewTerm As String
        Dim lsFile As String
        Dim loStream As StreamReader
        Dim lsLine As String
        Dim laFld() As String
        Dim lsInvYearTerm As String
        Dim lsMaxInvNo As String

        ResultOK = False
        lsMsg = ""
        lsErrMsg = ""
        lsNewYear = ""
        lsNewTerm = ""
        ' lsNewTerm, the term that gOPDate falls in, is the value the stored batch term is
        ' compared against below.
        If getInvYearTerm(gOPDate, lsNewYear, lsNewTerm) = False Then
            lsErrMsg = "期別判斷錯誤:" & gOPDate
            WriteLog(lsErrMsg)
            frmMsg.ShowMsg(lsErrMsg)
            GoTo ExitProc
        End If

        ' AddBackslash makes the folder end with a separator, so file names can be appended
        ' directly.
        pvPath = AddBackslash(pvPath)
        lsFile = pvPath & "invNOBE.txt"
        lsInvYearTerm = ""
        ' Without invNOBE.txt there is no current batch to compare, so the user is told and the
        ' check fails.
        If FileExists(lsFile) = False Then
            lsErrMsg = _T("在備份路徑找不到本批發票設定資料,請重新取號") & lsFile
            WriteLog("CheckInvTerm:" & lsErrMsg)
            frmMsg.ShowMsg(lsErrMsg)
            GoTo ExitProc
        End If

        ' Only the first line is read, using the system default code page; an empty file gives an
        ' empty term and fails the test below.
        loStream = New StreamReader(lsFile, System.Text.Encoding.Default)
        lsLine = loStream.ReadLine
        loStream.Close()

        lsLine = Trim(lsLine)
        If lsLine <> "" Then
            laFld = Split(lsLine, ",")
            ' The fifth comma-separated field holds the batch term; a line with fewer than five
            ' fields raises an index error, which ErrorProc turns into a False result.
            lsInvYearTerm = laFld(4)
        End If
        If lsInvYearTerm = "" Then
            lsErrMsg = _T("沒電子發票設定檔資料錯誤(invNOBE.txt),無法開立發票")
            WriteLog("CheckInvTerm:" & lsErrMsg)
            frmMsg.ShowMsg(lsErrMsg)
            GoTo ExitProc
        End If

        ' A matching term means the batch already belongs to the current term, so no switch is
        ' made.
        If lsInvYearTerm = lsNewTerm Then
            ResultOK = True
            GoTo ExitProc
        End If

        '--- 換期處理 ---
        '檢查是否還有買單沒結帳,有的話失敗離開, invoice.opdate=null
        goFC.SQL = "select * from invoice where opdate is null and posid = " & QuotStr(gPOSID)
        ' The term may not change while this station (gPOSID) still has invoice rows whose opdate
        ' is null, that is, sales not yet settled.
        loRs = goFC.Execute
        If Not loRs.EOF Then
            lsErrMsg = _T("尚有未結帳交易，不可以換期別")
            WriteLog("CheckInvTerm:" & lsErrMsg)
            frmMsg.ShowMsg(lsErrMsg)
            GoTo ExitProc
        End If
        '先找下期資料,找到才換期,要不然就離開讓使用者再繼續開立發票
        lsNextTermFile = pvPath & "\invNextTerm.txt"
        lsNextInvFile = pvPath & "\" & "InvNoBENext.txt"
        ' Any old InvNoBENext.txt is deleted first, so that its presence afterwards shows a fresh
        ' fetch or move; File.Delete does not raise when the file is missing.
        File.Delete(lsNextInvFile)
        DoEvents()
        ' If the next term was not fetched ahead as invNextTerm.txt, InvPost is run with GetNext
        ' and the current year and term, and ShellAndWait blocks until it ends; the switch then
        ' goes on only if it wrote InvNoBENext.txt.
        If FileExists(lsNextTermFile) = False Then
            File.Delete(lsNextInvFile)
            DoEvents()
            lsMsg = "InvPost GetNext " & lsNewYear & "," & lsNewTerm
            ShellAndWait(lsMsg)
            If FileExists(lsNextInvFile) = False Then
                lsErrMsg = _T("取下一批號碼錯誤, 檔案找不到:" & lsNextInvFile)
                WriteLog("CheckInvTerm:" & lsErrMsg)
                frmMsg.ShowMsg(lsErrMsg)
                GoTo ExitProc
            End If
        Else
            ' A next-term file fetched ahead is renamed to InvNoBENext.txt, which uses it up, so a
            ' later switch has to fetch again.
            File.Move(lsNextTermFile, lsNextInvFile)
        End If

        '--- 換期 ---
        lsMaxInvNo = GetSetting("BK3", "IP", "LastInvNo", "")
        SetInvNoBE(pvPath, lsMaxInvNo)

        lsMsg = _T("發票換期成功:" & lsNewTerm)

        WriteAPLog(App.EXEName, "CheckInvTerm", lsMsg)
        WriteLog("CheckInvTerm:" & lsMsg)
        ResultOK = True
ExitProc:
        On Error Resume Next
        CheckINVTerm = ResultOK
        Exit Function
ErrorProc:
        ErrorProc("CheckINVTerm")
        Resume ExitProc
    End Function

    '---------------------------------------------------------------------------------
    ' 檢測電子發票是否需要在下載下期
    '---------------------------------------------------------------------------------
    Public Function CheckInvE_Next()
        On Error GoTo ErrorProc
        Dim ResultOK

        Dim lsPath As String
        Dim lsErrMsg As String
        Dim lsInvNo As String, lsNextInvNo As String
        Dim lsNextTermFile As String
        Dim lsNextInvFile As String
        Dim lsMsg As String
        Dim lsCmd As String
        Dim lsInvTerm As String
        Dim lsInvYear As String
        Dim ldDateB As Date
        Dim ldDateE
        Dim lsBeDate As String
        Dim lsEnDate As String
        Dim liYear As Integer, liMonth As Integer, liDay As Integer
        Dim llDateDiff As Integer
        Dim i As Integer

        ResultOK = False
        lsErrMsg = ""
        ' When the InvE_Dir setting is empty or names a missing folder, nothing is done and False
        ' is returned.
        lsPath = GetSetting("BK3", "IP", "InvE_Dir", "")
        lsInvNo = GetSetting("BK3", "IP", "MaxInvNo", "")
        If lsPath = "" Then
            GoTo ExitProc
        End If

        If DirExists(lsPath) = False Then
            GoTo ExitProc
        End If

        '該下期發票號碼
        lsInvYear = ""
        lsInvTerm = ""
        If getInvYearTerm(gOPDate, lsInvYear, lsInvTerm) = False Then
            lsErrMsg = _T("getInvYearTerm錯誤:") & gOPDate
            WriteLog(lsErrMsg)
            GoTo ExitProc
        End If


        '先判斷有沒有下期的號碼 
        lsNextInvFile = lsPath & "\InvNoBENext.txt"
        ' When no next batch file is waiting, InvPost.exe is started with GetNext for the current
        ' term; unlike the term fetch further down, nothing here waits for the file to appear.
        If FileExists(lsNextInvFile) = False Then
            lsCmd = "GetNext " & lsInvYear & "," & lsInvTerm
            StartProg("InvPost.exe", lsCmd)
            lsErrMsg = _T("下載下一批發票:") & lsCmd
            WriteLog(lsErrMsg)
            WriteAPLog(App.EXEName, "CheckinvE_Next", lsErrMsg)
        End If
        '只有2.4.6.8.10.12月才要檢查下期下載
        ldDateB = CVDate(gOPDate)
        liMonth = Month(ldDateB)
        If liMonth Mod 2 = 1 Then
            GoTo SkipNext
        End If

        '判斷目前日期在丟一個月,看是否和本期是同一期,不是才下載下一期
        ldDateE = DateAdd(DateInterval.Month, 1, ldDateB)
        ldDateE = DateSerial(Year(ldDateE), Month(ldDateE), 1)

        '相差幾天
        llDateDiff = DateDiff(DateInterval.Day, ldDateB, ldDateE)
        If llDateDiff > 3 Then
            GoTo SkipNext
        End If

        ' Year and term are computed again for that first day, which is the term being fetched
        ' ahead.
        If getInvYearTerm(ldDateE, lsInvYear, lsInvTerm) = False Then
            lsErrMsg = _T("getInvYearTerm錯誤,") & " Date:" & Format(ldDateE, gCalendar)
            WriteLog(lsErrMsg)
            GoTo ExitProc
        End If

        lsNextTermFile = lsPath & "\InvNextTerm.txt"
        ' If invNextTerm.txt is missing, InvPost.exe is started with GetTerm, and the file is
        ' polled every 0.5 seconds after a first 0.5 second pause, for at most about 5.5 seconds
        ' in total.
        If FileExists(lsNextTermFile) = False Then
            lsErrMsg = _T("下載下期發票:") & lsInvYear & "," & lsInvTerm
            WriteLog(lsErrMsg)
            lsCmd = "GetTerm " & lsInvYear & "," & lsInvTerm
            StartProg("InvPost.exe", lsCmd)
            lsErrMsg = _T("invPost ") & lsCmd
            WriteLog(lsErrMsg)
            Pause(0.5)
            For i = 1 To 10
                If FileExists(lsNextTermFile) = False Then
                    Pause(0.5)
                Else
                    Exit For
                End If
            Next i
            ' A file still missing after polling only shows a message; the function still returns
            ' True, so callers cannot detect this case from the result.
            If FileExists(lsNextTermFile) = False Then
                lsErrMsg = _T("沒有下載下個月的發票:") & lsInvYear & "," & lsInvTerm
                lsErrMsg = lsErrMsg & vbCrLf & _T("請重新登入系統確認後, ")
                lsErrMsg = lsErrMsg & vbCrLf & _T("聯絡會計檢查發票設定")
                frmMsg.ShowMsg(lsErrMsg)
            End If
        End If
SkipNext:
        ResultOK = True
ExitProc:
        On Error Resume Next
        CheckInvE_Next = ResultOK
        Exit Function
ErrorProc:
        ErrorProc("bmBK3_CheckInvE_Next")
        Resume ExitProc
    End Function


    '-----------------------------------------------------------------------------
    '檢查 dir 中是否有超過1日未上傳的檔案
    '-----------------------------------------------------------------------------
    Public Function CheckUnSendInv(ByVal pvDir As String)
        On Error GoTo ErrorProc
        Dim ResultOK

        Dim lsFile As String
        Dim lsDate As Date
        Dim liDay As Integer
        Dim liCount As Integer
        Dim lsErrMsg As String

        ResultOK = False
        lsErrMsg = ""
        ' An empty or missing folder returns False without any message.
        If pvDir = "" Then
            GoTo ExitProc
        End If

        If DirExists(pvDir) = False Then
            GoTo ExitProc
        End If

        ' Dir with a pattern starts the listing, and each Dir() call without arguments returns the
        ' next match until an empty string ends it; because this listing state is shared, no other
        ' Dir call may run inside the loop.
        lsFile = Dir(pvDir & "\*.txt", vbNormal)
        liCount = 0
        Do While lsFile <> ""
            lsDate = File.GetLastWriteTime(pvDir & "\" & lsFile)
            ' DateDiff with "d" counts calendar-day boundaries, not 24-hour spans: a file written
            ' at 23:59 counts as one day old a few minutes after midnight, while a file written
            ' earlier today counts as 0 and is ignored.
            liDay = DateDiff("d", lsDate, Date.Now)
            If liDay > 0 Then liCount = liCount + 1
            lsFile = Dir()
        Loop


        lsErrMsg = ""
        If liCount > 0 Then
            lsErrMsg = _T("有") & liCount & _T("張發票超過1日未上傳")
            lsErrMsg = lsErrMsg & vbCrLf & _T("請檢查!")
            frmMsg.ShowMsg(lsErrMsg)
        End If

        ' True means the folder was checked, not that no file was pending.
        ResultOK = True
ExitProc:
        On Error Resume Next
        CheckUnSendInv = ResultOK
        Exit Function
ErrorProc:
        ErrorProc("fdInvE_CheckUnSendInv")
        Resume ExitProc
    End Function
    '---------------------------------------------------------------------------------------------
    ' 檢查是否有傳送錯誤的發票在上傳資料夾中
    '---------------------------------------------------------------------------------------------
    Public Function CheckSendInvERR(ByVal pvDir As String)
        On Error GoTo ErrorProc
        Dim ResultOK

        Dim lsFile As String
        Dim loRS As FitsRS
        Dim llCount As Integer
        Dim lsErrMsg As String
        Dim lsFileErr As String

        ResultOK = False
        lsFileErr = ""
        If pvDir = "" Then
            GoTo ExitProc
        End If
        If DirExists(pvDir) = False Then
            GoTo ExitProc
        End If
        ' Every .txt file in the folder counts, whatever its age, because any invoice file left
        ' here is reported as a failed upload.
        lsFile = Dir(pvDir & "\*.txt", vbNormal) '發票檔是 .TXT

        llCount = 0
        Do While lsFile <> ""
            llCount = llCount + 1
            lsFile = Dir()
        Loop
        lsErrMsg = ""
        If llCount > 0 Then
            lsErrMsg = _T("有") & llCount & _T("張發票上傳錯誤")
            lsErrMsg = lsErrMsg & vbCrLf & _T("請檢查") & pvDir & _T("資料夾!")
            frmMsg.ShowMsg(lsErrMsg)
        End If

        ' As in CheckUnSendInv, True only means the folder was checked; files found are reported
        ' only through the message.
        ResultOK = True
ExitProc:
        On Error Resume Next
        CheckSendInvERR = ResultOK
        Exit Function
ErrorProc:
        ErrorProc("fdInvE_CheckSendInvERR")
        Resume ExitProc
    End Function


End Module
