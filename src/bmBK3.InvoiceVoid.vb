' Voids and un-voids invoice rows in the database, restores e-invoice registry settings from a
' backup folder, and exports each day's e-invoice lines to a text backup. The void and un-void
' routines work together through per-invoice text files under the directory held in the
' BK3/IP/InvE_Dir setting: a void writes Void\<InvNo>.TXT, and an un-void either deletes that file
' or writes Unvoid\<InvNo>.TXT. SQL runs through goFC, with the shared vSQL, vMsg and
' vRecAffected. Each function starts with a False result and sets True only after its last step
' succeeds; errors are routed to a handler label that exits with the result unchanged.
Imports System.IO

Partial Module bmBK3

    ''' <summary>
    ''' Returns True only when the invoice row's DelMark was set to 'X' with exactly one row
    ''' affected and, if pbVoidCheck is set, CheckVoid on the linked check number also succeeded.
    ''' </summary>
    Public Function InvoiceVoid(ByVal psInvNo As String, Optional ByVal pbVoidCheck As Boolean = True) As Boolean  '發票作廢
        ' Any runtime error goes to L2, which reports through ErrorProc and leaves by L1, so the
        ' result stays False.
        On Error GoTo L2
        Dim loRs As FitsRS

        ' Every early GoTo L1 from here on returns this False.
        InvoiceVoid = False

        Dim lsInvEPath As String = GetSetting("BK3", "IP", "InvE_Dir")

        ' The backup directory is validated only when gvInvE is "Y", and this happens before the
        ' empty-number check and before any database access.
        If gvInvE = "Y" Then
            If lsInvEPath = "" Then
                vMsg = "備份路徑錯誤(InvE_Dir)"
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo L1
            End If

            If Not DirExists(lsInvEPath) Then
                vMsg = "備份路徑錯誤:" & lsInvEPath
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo L1
            End If
        End If

        If psInvNo = "" Then
            vMsg = "參數錯誤"
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If


        ' If no invoice has this number, the function leaves silently with False.
        goFC.SQL = " select * from invoice where invno = " & QuotStr(psInvNo, False)
        loRs = goFC.Execute
        If loRs.EOF Then
            GoTo L1
        End If
        ' Concatenating onto "" turns database Null fields into empty strings, so the comparisons
        ' below do not fail on Null.
        Dim sRno As Object = "" & loRs("rno")
        Dim dOPDate As String = "" & loRs("opdate")
        Dim lvInvDate As String = "" & loRs("invdate")
        Dim sChkDel As Object = "" & loRs("delmark")
        Dim sCheckNo As Object = "" & loRs("checkno")
        Dim vPOSID As Object = "" & loRs("POSID")
        Dim vBno As Object = "" & loRs("BNo")

        ' Any non-empty DelMark counts as already voided, and the existing mark is appended to the
        ' message.
        If sChkDel <> "" Then
            vMsg = "本發票已作廢, 無法執行" & sChkDel
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo L1
        End If

        Dim sDelMark As Object
        ' With pbVoidCheck set, the linked OCHECK row is inspected, and a DelMark of "X" on it
        ' stops the void. If no OCHECK row is found, the void carries on.
        If pbVoidCheck Then
            vSQL = "Select * From OCHECK "
            vSQL &= " WHERE CheckNo = " & QuotStr(sCheckNo, False)
            goFC.SQL = vSQL
            loRs = goFC.Execute
            If Not loRs.EOF Then
                sDelMark = "" & loRs("DelMark")
                If sDelMark = "X" Then
                    vMsg = "對應帳單已作廢, 請用[設定做廢記號]處理, 帳單號:" & sCheckNo
                    frmMsg.ShowMsg(vMsg, "", False)
                    GoTo L1
                End If
            End If
        End If

        ' When set, the text-file step is skipped after the database update, and control jumps
        ' straight to the check handling at L3.
        Dim bdonotwrite As Boolean = False
        ' For gvCustApp "SOLMETIA" and POSID S02 or S03, the jump to L0 also bypasses the same-POS
        ' rule below.
        If gvCustApp = "SOLMETIA" Then '客戶要求不能產生註銷檔
            If vPOSID = "S02" Or vPOSID = "S03" Then
                bdonotwrite = True
                GoTo L0
            End If
        End If
        ' With gvUseInvE "Y", only the POS whose gPOSID matches the invoice's POSID may void it.
        If gvUseInvE = "Y" Then
            '電子發票,必需在同一台POS機上作異動處理
            If vPOSID <> gPOSID Then
                vMsg = "電子發票必需在同一台POS機上作異動處理"
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo L1
            End If
        End If
L0:
        ' vRecAffected must equal 1. A result of 0 or more than 1 leaves with False before any
        ' file is written, but rows already updated stay updated.
        vSQL = "UPDATE INVOICE SET DelMark = 'X' "
        vSQL &= " , UpdDate = " & gGetDate
        vSQL &= " WHERE InvNo = " & QuotStr(psInvNo, False)
        goFC.Execute(vSQL, vRecAffected)
        If vRecAffected = 1 Then
            bmADODB.WriteAPLog(App.EXEName, "發票作廢", "發票號碼:" & psInvNo, Nothing)
        Else
            GoTo L1
        End If

        If bdonotwrite Then
            GoTo L3
        End If


        ' From here, file errors do not reach ErrorProc. Err.Number is cleared so the check after
        ' WriteText reports an error from either the delete or the write.
        On Error Resume Next
        Err.Number = 0

        Dim slin As Object
        If dOPDate = "" Then
            dOPDate = lvInvDate
        End If
        ' The void record is one comma-separated line: the invoice date, the current date as
        ' yyyy/MM/dd, the current time as HH:mm:ss, and BNo.
        slin = lvInvDate & ","
        slin &= FormatFS(Now, "yyyy/MM/dd") & ","
        slin &= FormatFS(Now, "HH:mm:ss") & ","
        slin &= vBno

        WriteLog("InvoiceVoid:" & slin)
        ' The target is <InvE_Dir>\Void\<InvNo>.TXT. Any existing copy is deleted first, even when
        ' gvInvE is not "Y".
        Dim msPath = AddBackslash(lsInvEPath, "\") & "Void\" & psInvNo & ".TXT"
        If FileExists(msPath) Then
            System.IO.File.Delete(msPath)
            DoEvents()
        End If

        If gvInvE = "Y" Then
            WriteText(slin, msPath, Nothing)
            ' A write failure is logged and shown, but the invoice stays voided and the function
            ' can still return True.
            If Err.Number <> 0 Then
                vMsg = "寫入電子發票上傳檔案有問題" & psInvNo
                bmADODB.WriteAPLog(App.EXEName, "發票作廢", vMsg, Nothing)
                frmMsg.ShowMsg(vMsg, "", False)
            End If
        End If

        ' Restores the error trap before CheckVoid, so failures there go to ErrorProc again.
        On Error GoTo L2
        DoEvents()
' Reached directly when bdonotwrite is set. If CheckVoid returns False, the result is False even
' though the invoice row is already marked 'X'.
L3:
        If pbVoidCheck Then
            If Not CheckVoid(sCheckNo) Then
                GoTo L1
            End If
        End If
        InvoiceVoid = True
L1:
        On Error Resume Next
        Exit Function
L2:
        ErrorProc("InvoiceVoid")
        GoTo L1
        Resume Next
    End Function

    ''' <summary>
    ''' Clears DelMark on the invoice row, looked up by its RNo. Path problems, a missing invoice or
    ''' an empty number return False without a message.
    ''' </summary>
    Public Function InvoiceUnVoid(ByVal psInvNo As String, Optional ByVal pbUnVoidCheck As Boolean = True) As Boolean  '發票取消做廢
        On Error GoTo L1
        InvoiceUnVoid = False

        If psInvNo = "" Then '不執行
            Exit Function
        End If

        Dim loRs As FitsRS
        Dim lvInvDate As String

        Dim lsInvEPath As String = GetSetting("BK3", "IP", "InvE_Dir")

        If gvInvE = "Y" Then
            If lsInvEPath = "" Then
                GoTo L0
            End If

            If Not DirExists(lsInvEPath) Then
                GoTo L0
            End If
        End If

        goFC.SQL = " select * from invoice where invno = " & QuotStr(psInvNo, False)
        loRs = goFC.Execute
        If loRs.EOF Then
            GoTo L0
        End If

        ' Fields are read through "" & to turn Nulls into empty strings, as in InvoiceVoid.
        lvInvDate = "" & loRs("InvDate")
        Dim sRNo As Object = "" & loRs("rno")
        Dim dOPDate As Object = "" & loRs("opdate")
        Dim sChkDel As Object = "" & loRs("delmark")
        Dim sCheckNo As Object = "" & loRs("checkno")
        Dim vPOSID As Object = "" & loRs("POSID")
        Dim vBno As String = "" & loRs("BNo")

        ' Applies the same rule as voiding: with gvUseInvE "Y", only the issuing POS may reverse
        ' the void.
        If gvUseInvE = "Y" Then
            '電子發票,必需在同一台POS機上作異動處理
            If vPOSID <> gPOSID Then
                vMsg = "電子發票必需在同一台POS機上作異動處理"
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo L0
            End If
        End If

        ' If Void\<InvNo>.TXT still exists, it is deleted and DelMark is cleared at once.
        ' Otherwise an Unvoid\<InvNo>.TXT record is written instead.
        If gvInvE = "Y" Then

            Dim msPath = AddBackslash(lsInvEPath, "\") & "Void\" & psInvNo & ".TXT"
            If FileExists(msPath) Then
                System.IO.File.Delete(msPath)

                vSQL = "UPDATE INVOICE SET DelMark = '' "
                vSQL &= " , UpdDate = " & goFC.GetDateString
                ' RNo is concatenated without quoting, so it is placed into the SQL as a bare
                ' value.
                vSQL &= " WHERE RNo = " & sRNo
                goFC.Execute(vSQL, vRecAffected)
                bmADODB.WriteAPLog(App.EXEName, "發票作廢取消", "電子發票號碼:" & psInvNo, Nothing)
            Else
                Dim lsUnVoidPath As String = AddBackslash(lsInvEPath, "\") & "Unvoid\" & psInvNo & ".TXT"
                Dim slin As String = ""
                slin = psInvNo
                ' CVDate raises an error on an empty or unparseable InvDate, which jumps to L1,
                ' and the function returns False. The line is: invoice number, invoice date, BNo,
                ' current date, current time, then a fixed reason text.
                slin &= "," & Format(CVDate(lvInvDate), "yyyy/MM/dd")
                slin &= "," & vBno
                slin &= "," & Format(Now, "yyyy/MM/dd")
                slin &= "," & Format(Now, "HH:mm:ss")
                slin &= ",操作錯誤"
                ' An existing Unvoid file is only logged; WriteText still runs on the same path.
                If FileExists(lsUnVoidPath) Then
                    vMsg = "已做過回復發票作業!" & psInvNo
                    bmADODB.WriteAPLog(App.EXEName, "發票作廢", vMsg, Nothing)
                End If
                WriteText(slin, lsUnVoidPath, Nothing)
                If Err.Number <> 0 Then
                    vMsg = "寫入電子發票上傳檔案有問題,無法回復作廢發票:" & psInvNo
                    bmADODB.WriteAPLog(App.EXEName, "發票作廢", vMsg, Nothing)
                    frmMsg.ShowMsg(vMsg, "", False)
                    GoTo L0
                End If

            End If
        End If

        ' Runs on every path that gets here, so in the delete branch DelMark is cleared a second
        ' time and a second log entry is written. vRecAffected is not checked here.
        vSQL = "UPDATE INVOICE SET DelMark = '' "
        vSQL &= " , UpdDate = " & goFC.GetDateString
        vSQL &= " WHERE RNo = " & sRNo
        goFC.Execute(vSQL, vRecAffected)
        bmADODB.WriteAPLog(App.EXEName, "發票作廢取消", "發票號碼:" & psInvNo, Nothing)

        ' The result is False if CheckUnVoid fails, but the invoice row has already been restored
        ' by this point.
        If pbUnVoidCheck Then
            If CheckUnVoid(sCheckNo) = False Then
                GoTo L0
            End If
        End If

        InvoiceUnVoid = True

L0:
        On Error Resume Next
        Exit Function
L1:
        ErrorProc("InvoiceUnVoid")
        GoTo L0
        Resume Next
    End Function



    ''' <summary>
    ''' Copies a backup folder into InvE_Dir when the two differ, then validates three text files
    ''' and writes their values to the registry. psBNoDB is ByRef: a value of "XX" is replaced with
    ''' the backup's BNo.
    ''' </summary>
    Public Function RestoreInvE_Reg(ByRef psBNoDB As String, ByVal psComPort As String, Optional ByVal psRecoverDir As String = "") As Boolean  '還原電子發票設定(登錄檔)
        On Error GoTo L2
        RestoreInvE_Reg = False '傳回狀態

        Dim vMsg As String
        Dim spath As String
        Dim lsPara() As String
        Dim lsBNo As String
        Dim lsPOSID As String
        Dim lsQRCode As String
        Dim lsDataMinInvNo As String
        Dim lsDataMaxInvNo As String
        Dim lsDataNextInvNo As String
        Dim lsNextBE As String
        Dim lsAPIPassword As String
        Dim lsNext As String
        Dim lsMinInvNo As String
        Dim lsMaxInvNo As String
        Dim lsInvStr As String
        Dim lsInvMonth As String
        Dim lsInvYearTerm As String
        Dim sr As StreamReader
        ' Prefers D:\ when it exists, otherwise C:\. This drive is used only when InvE_Dir is
        ' unset, and the default path is saved to the registry at once.
        Dim drv As String = "D:\"
        If Not System.IO.Directory.Exists(drv) Then
            drv = "C:\"
        End If

        Dim lsFromPath As String = ""
        Dim SrcPath As String
        Dim lsDestPath As String
        Dim lsLine As String = ""
        Dim lsInvEPath As String = GetSetting("BK3", "IP", "InvE_Dir")
        If lsInvEPath = "" Then
            lsInvEPath = drv & "InvE"
            SaveSetting("BK3", "IP", "InvE_Dir", lsInvEPath)
        End If

        Dim bSamepath = False
        ' With no psRecoverDir, the user picks a folder. Cancelling returns False with nothing
        ' changed.
        If psRecoverDir = "" Then
            Dim fdlg As New FolderBrowserDialog
            fdlg.ShowNewFolderButton = False
            If DirExists(lsInvEPath) Then
                fdlg.SelectedPath = lsInvEPath
            End If
            If fdlg.ShowDialog() <> DialogResult.OK Then '沒選目錄
                GoTo L1
            End If
            lsFromPath = fdlg.SelectedPath
        Else
            If Not DirExists(psRecoverDir) Then
                vMsg = _T("沒找到電子發票備份資料夾:", "") & psRecoverDir
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo L1
            End If
            lsFromPath = psRecoverDir
        End If
        ' Uses a plain string comparison. When the paths differ, the existing target is renamed
        ' aside and rebuilt before the copy.
        If lsFromPath <> lsInvEPath Then '來源路徑不等於目的路徑,才作檔案搬移
            bSamepath = False
            ' A missing target is created and control jumps to L0 to copy. An existing one is
            ' renamed to InvE_<yyyyMMddHHmm>, so two restores within the same minute raise a
            ' rename error.
            If Not Directory.Exists(lsInvEPath) Then '沒目錄就建一個
                If Not MakeDirPath(lsInvEPath) Then
                    vMsg = _T("無法建立資料夾:", "") & lsInvEPath
                    frmMsg.ShowMsg(vMsg, "", False)
                    GoTo L1
                Else
                    GoTo L0
                End If
            Else
                '有同名目錄就先改名
                My.Computer.FileSystem.RenameDirectory(lsInvEPath, "InvE_" & Format(DateTime.Now, "yyyyMMddHHmm"))
                If Not MakeDirPath(lsInvEPath) Then
                    vMsg = _T("無法建立資料夾:", "") & lsInvEPath
                    frmMsg.ShowMsg(vMsg, "", False)
                    GoTo L1
                End If
            End If
L0:
            '開始複製檔案
            If Not MakeDirPath(lsInvEPath & "\ADD") Then
                vMsg = _T("無法建立資料夾:", "") & lsInvEPath & "\ADD"
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo L1
            End If
            If DirExists(lsFromPath & "\ADD") Then
                My.Computer.FileSystem.CopyDirectory(lsFromPath & "\ADD", lsInvEPath & "\ADD", True)
            End If

            spath = lsInvEPath & "\VOID"
            If Not MakeDirPath(spath) Then
                vMsg = _T("無法建立資料夾:", "") & spath
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo L1
            End If
            If DirExists(lsFromPath & "\VOID") Then
                My.Computer.FileSystem.CopyDirectory(lsFromPath & "\VOID", lsInvEPath & "\VOID", True)
            End If

            spath = lsInvEPath & "\UNVOID"
            If Not MakeDirPath(spath) Then
                vMsg = _T("無法建立資料夾:", "") & spath
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo L1
            End If
            If DirExists(lsFromPath & "\UNVOID") Then
                My.Computer.FileSystem.CopyDirectory(lsFromPath & "\UNVOID", lsInvEPath & "\UNVOID", True)
            End If

            spath = lsInvEPath & "\ERR"
            If Not MakeDirPath(spath) Then
                vMsg = _T("無法建立資料夾:", "") & spath
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo L1
            End If
            If DirExists(lsFromPath & "\ERR") Then
                My.Computer.FileSystem.CopyDirectory(lsFromPath & "\ERR", lsInvEPath & "\ERR", True)
            End If

        Else
            bSamepath = True
        End If
        ' InvData.txt, InvLast.txt and InvNoBE.txt are required. File.Copy is called without
        ' overwrite, which suits the freshly created target. Each path is then repointed at the
        ' target copy, so later reads come from InvE_Dir.
        SrcPath = lsFromPath & "\InvData.txt"
        If Not FileExists(SrcPath) Then
            vMsg = _T("無法還原設定:InvData.txt找不到", "")
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo L1
        End If
        If Not bSamepath Then
            System.IO.File.Copy(SrcPath, lsInvEPath & "\InvData.txt")
        End If

        SrcPath = lsInvEPath & "\InvData.txt"
        Dim lvInvLastPath = lsFromPath & "\InvLast.txt"

        If Not FileExists(lvInvLastPath) Then
            vMsg = _T("無法還原設定:InvLast.txt找不到", "")
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo L1
        End If

        If Not bSamepath Then
            System.IO.File.Copy(lvInvLastPath, lsInvEPath & "\InvLast.txt")
        End If

        lvInvLastPath = lsInvEPath & "\InvLast.txt"
        lsDestPath = lsFromPath & "\InvNoBE.txt"
        If Not FileExists(lsDestPath) Then
            vMsg = _T("無法還原設定:InvNoBE.txt找不到", "")
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo L1
        End If
        If Not bSamepath Then
            System.IO.File.Copy(lsDestPath, lsInvEPath & "\InvNoBE.txt")
        End If
        lsDestPath = lsInvEPath & "\InvNoBE.txt"

        ' This file is optional. If it is missing, lsNextBEPath keeps the source path, which does
        ' not exist, and sNextBE becomes "".
        Dim lsNextBEPath As String = lsFromPath & "\InvNoBENext.txt" '這個檔可以沒有
        If Not FileExists(lsNextBEPath) Then
        Else
            If Not bSamepath Then
                System.IO.File.Copy(lsNextBEPath, lsInvEPath & "\InvNoBENext.txt")
            End If
            lsNextBEPath = lsInvEPath & "\InvNoBENext.txt" '這個檔可以沒有
        End If

        ' Copied when present but not read by this function.
        Dim lvNextTermPath As String = lsFromPath & "\InvNextTerm.txt"
        If Not FileExists(lvNextTermPath) Then
        Else
            If Not bSamepath Then
                System.IO.File.Copy(lvNextTermPath, lsInvEPath & "\InvNextTerm.txt")
            End If
        End If

        ' Only the first line is read. It needs at least 7 comma fields: BNo, POSID, QRCode, three
        ' invoice numbers and a next-batch field, plus an optional 8th field for the API password.
        sr = New StreamReader(SrcPath, System.Text.Encoding.Default)
        If sr.EndOfStream Then
            vMsg = _T("無法還原設定:InvData.txt檔案無資料", "")
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo L1
        End If
        lsLine = sr.ReadLine
        sr.Close()

        lsPara = Split(lsLine, ",")
        If lsPara.Length < 7 Then '會有第7欄
            vMsg = _T("檔案格式錯誤:InvData.txt", "")
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo L1
        End If

        lsBNo = lsPara(0)
        lsPOSID = lsPara(1)
        lsQRCode = lsPara(2)
        lsDataMinInvNo = lsPara(3)
        lsDataMaxInvNo = lsPara(4)
        lsDataNextInvNo = lsPara(5)
        lsNextBE = lsPara(6)
        If lsPara.Length > 7 Then
            lsAPIPassword = lsPara(7)
        Else
            lsAPIPassword = ""
        End If

        ' The first field of InvLast.txt's first line is taken as the next invoice number.
        sr = New StreamReader(lvInvLastPath, System.Text.Encoding.Default)
        If sr.EndOfStream Then
            vMsg = _T("無法還原設定,檔案無資料:" & lvInvLastPath, "")
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo L1
        End If

        lsLine = sr.ReadLine
        sr.Close()
        lsPara = Split(lsLine, ",")
        If lsPara.Length < 1 Then
            vMsg = _T("檔案格式錯誤:" & lvInvLastPath, "")
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo L1
        End If
        lsNext = lsPara(0)

        sr = New StreamReader(lsDestPath, System.Text.Encoding.Default)
        If sr.EndOfStream Then
            vMsg = _T("無法還原設定,檔案無資料:" & lsDestPath, "")
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo L1
        End If
        lsLine = sr.ReadLine
        sr.Close()
        lsPara = Split(lsLine, ",")
        ' InvNoBE.txt needs 5 fields: minimum number, maximum number, apply number, year-month,
        ' and year-term.
        If lsPara.Length < 5 Then
            vMsg = _T("檔案格式錯誤:" & lsDestPath, "")
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo L1
        End If
        lsMinInvNo = lsPara(0) '最小發票號
        lsMaxInvNo = lsPara(1) '最大發票號
        lsInvStr = lsPara(2)
        lsInvMonth = lsPara(3) '年月份(有帶年份)
        lsInvYearTerm = lsPara(4)
        ' The first two characters must match. For example, minimum "AB00000050" with next
        ' "AB00000123" passes, while next "AC00000123" is rejected.
        If LeftFS(lsMinInvNo, 2) <> LeftFS(lsNext, 2) Then
            vMsg = "本批號碼字軌與下一張號碼字軌不符, 無法作業"
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo L1
        End If

        Dim Syear As String, sLast As String
        ' Sets the global gOPDate to today in gCalendar format when it is empty, then requires the
        ' term from getInvYearTerm to equal the backup's year-term.
        If gOPDate = "" Then
            gOPDate = Format(Date.Today, gCalendar)
        End If
        If getInvYearTerm(gOPDate, Syear, sLast) = False Then
            GoTo L1
        End If
        If lsInvYearTerm <> sLast Then
            vMsg = _T("復原資料期別為:", "") & lsInvYearTerm
            vMsg = vMsg & vbCrLf & _T("系統營業日為:", "") & gOPDate
            vMsg = vMsg & vbCrLf & _T("對應不符,請檢查營業日設定", "")
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo L1
        End If
        ' The whole first line of InvNoBENext.txt is stored as-is.
        Dim sNextBE As String
        If FileExists(lsNextBEPath) Then
            sr = New StreamReader(lsNextBEPath, System.Text.Encoding.Default)
            If sr.EndOfStream Then
                vMsg = _T("無法還原設定,檔案無資料:" & lsNextBEPath, "")
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo L1
            End If
            sNextBE = sr.ReadLine
            sr.Close()
        Else
            sNextBE = ""
        End If
        Dim sPort = psComPort
        ' Registry writes happen only after all checks pass. InvYear receives the year-month field
        ' and InvMonth receives the year-term field.
        SaveSetting("AP7", "SYS", "POSID", lsPOSID)
        SaveSetting("BK3", "SYS", "POSID", lsPOSID)
        SaveSetting("BK3", "IP", "QRCode", lsQRCode)
        SaveSetting("BK3", "IP", "MinInvNo", lsMinInvNo)
        SaveSetting("BK3", "IP", "MaxInvNo", lsMaxInvNo)
        SaveSetting("BK3", "IP", "NextInvNo", lsNext)
        SaveSetting("BK3", "IP", "InvYear", lsInvMonth)
        SaveSetting("BK3", "IP", "InvMonth", lsInvYearTerm)
        SaveSetting("BK3", "IP", "BNO", lsBNo)
        SaveSetting("BK3", "IP", "APIPassword", lsAPIPassword)
        SaveSetting("BK3", "IP", "ApplyNumber", lsInvStr)
        SaveSetting("BK3", "IP", "InvNoBE_Next", sNextBE)
        SaveSetting("BK3", "IP", "InvPrintPort", sPort)
        SaveSetting("BK3", "SYS", "InvE", "Y")
        ' A differing BNo is only reported: the registry is already written and the function still
        ' returns True.
        If psBNoDB = "XX" Then
            psBNoDB = lsBNo
        Else
            If lsBNo <> psBNoDB Then
                vMsg = "要還原的資料統編為:" & lsBNo
                vMsg = vMsg & vbCrLf & "與參數檔設定不符合:" & psBNoDB
                vMsg = vMsg & vbCrLf & ", 請檢查."
                frmMsg.ShowMsg(vMsg, "", False)
            End If
        End If
        RestoreInvE_Reg = True
L1:
        On Error Resume Next
        ' Runs under Resume Next, so an error from a reader that was never opened is ignored. Only
        ' the last reader assigned is closed here.
        sr.Close()
        Exit Function
L2:
        ErrorProc("RestoreInvE_Reg")
        GoTo L1
        Resume Next
    End Function
    ''' <summary>
    ''' Exports that day's InvE rows, in RNo order, to InvD&lt;yyyyMMdd&gt;_&lt;StoreID&gt;.txt,
    ''' then deletes the file from 120 days earlier.
    ''' </summary>
    Public Function DailyInvEBakup(ByVal pvOPDate As String, ByVal pvBakPath As String) As Boolean
        On Error GoTo L1
        Dim lPath As String

        DailyInvEBakup = False

        ' The incoming date is normalised with gCalendar before it is used in the query and the
        ' file names.
        pvOPDate = FormatFS(pvOPDate, gCalendar)

        vSQL = "SELECT "
        vSQL &= " OPDate, InvNo, ListNo,"
        vSQL &= "   LineType, LineText, Remark,"
        vSQL &= "   POSID , StoreID, FileDate"
        vSQL &= " From InvE"
        vSQL &= " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        vSQL &= "   ORDER BY RNo"
        goFC.SQL = vSQL
        Dim loRs As FitsRS = goFC.Execute

        Dim lvPath As String = pvBakPath
        ' Falls back from pvBakPath to App.Path\..\DAT, and then to App.Path itself.
        If Not DirExists(lvPath) Then '路徑不對,有DAT再轉
            lvPath = App.Path & "\..\DAT"
            If Not DirExists(lvPath) Then
                lvPath = App.Path
            End If
        End If

        lPath = AddBackslash(lvPath, "\") & "InvD" & FormatFS(pvOPDate, "yyyyMMdd") & "_" & gStoreID & ".txt"
        ' With no rows, no file is written, but logging and the old-file deletion still run, and
        ' the function returns True.
        If Not loRs.EOF Then
            loRs.WriteToCSV(lPath, "", False)
        End If
        WriteLog("InvE備份:" & lPath)

        '刪除120天以前的
        Dim ldDate As Date
        ' Only the single file dated exactly 120 days earlier is deleted. A run on day N removes
        ' day N-120, so files from days with no run are left.
        ldDate = DateAdd("d", -120, CVDate(pvOPDate))
        lPath = AddBackslash(lvPath, "\") & "InvD" & Format(ldDate, "yyyyMMdd") & "_" & gStoreID & ".txt"
        ' Kill raises an error when the file is absent; Resume Next ignores it.
        On Error Resume Next
        Kill(lPath)

        DailyInvEBakup = True
L0:
        On Error Resume Next
        Exit Function
L1:
        ' Errors are recorded through ErrorSave under the bmBK3_DailyInvEBakup tag, and the
        ' function returns False.
        ErrorSave("bmBK3_DailyInvEBakup", "")   '出現例常時的處理方式
        GoTo L0
        Resume Next
    End Function

End Module
