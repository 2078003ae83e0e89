Option Strict Off
Option Explicit On

Partial Public Class fmAP209
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds the day's row of M_CHECK (日結檔) from the bills of psOPDate that are not voided
    ''' (DelMark 'X'). PayAmt1 to PayAmt4 go to CardAmt, SignAmt, PPayAmt and OtherAmt, the columns
    ''' AP220 titles with the same pay names (fmAP220.Calendar.vb fg3). psNo, the weather code, goes to
    ''' Remark; an empty psNo keeps the Remark the day had. Called by the day close and by AP220
    ''' after bills moved to another business date.
    ''' </summary>
    Public Function WriteM_Check(ByVal psOPDate As String, ByVal psNo As String) As Boolean
        On Error GoTo ErrHand
        Dim lrs As FitsRS
        Dim lsRemark As String = psNo
        Dim liRec As Integer
        WriteM_Check = False

        If lsRemark = "" Then
            lrs = goFC.Run("SELECT Remark FROM M_CHECK WHERE OPDate = @p0", 0, psOPDate)
            If Not lrs.EOF Then lsRemark = lrs("Remark") & ""
        End If
        goFC.Run("DELETE FROM M_CHECK WHERE OPDate = @p0", 0, psOPDate)

        vSQL = "INSERT INTO M_CHECK (OPDate, UserID, CustTotal, OrderAmt, Service, Tax, Discount,"
        vSQL &= " CheckAmt, CashAmt, CardAmt, SignAmt, PPayAmt, OtherAmt, POSID, StoreID, Remark, FileDate, UpdDate)"
        vSQL &= " SELECT CAST(@p0 AS date), @p1"
        vSQL &= " , COALESCE(Sum(CustTotal), 0), COALESCE(Sum(OrderAmt), 0), COALESCE(Sum(Service), 0)"
        vSQL &= " , COALESCE(Sum(Tax), 0), COALESCE(Sum(Discount), 0), COALESCE(Sum(CheckAmt), 0)"
        vSQL &= " , COALESCE(Sum(CashAmt), 0), COALESCE(Sum(PayAmt1), 0), COALESCE(Sum(PayAmt2), 0)"
        vSQL &= " , COALESCE(Sum(PayAmt3), 0), COALESCE(Sum(PayAmt4), 0)"
        vSQL &= " , @p2, @p3, @p4, " & gGetDate & ", " & gGetDate
        vSQL &= " FROM OCHECK WHERE OPDate = CAST(@p0 AS date) AND DelMark <> 'X'"
        goFC.Run(vSQL, liRec, psOPDate, gUserID, gPOSID, gStoreID, lsRemark)
        WriteM_Check = (liRec = 1)

EndFunc:
        Exit Function
ErrHand:
        ErrorProc("fmAP209_WriteM_Check")
        Resume EndFunc
    End Function

    ''' <summary>
    ''' Carry mode (DailyNoClear = "Y"): only what was settled gets the closing date. Bills and
    ''' invoices all do; orders only when billed (CheckNo) and items only when billed
    ''' (RefCheckNo). Open orders keep OPDate NULL and move to the next day, where the day close
    ''' renumbers them. TBLINFO is left alone because those tables are still taken.
    ''' </summary>
    Sub DailyNotClear(ByVal psOPDate As String)
        On Error GoTo ErrHand
        Dim lvTbl As Object
        Dim liRec As Integer

        For Each lvTbl In New String() {"OCHECK", "INVOICE", "ORDERH|CheckNo", "ORDERI|RefCheckNo"}
            vSQL = "UPDATE " & Split(lvTbl, "|")(0) & " SET OPDate = @p0 WHERE OPDate is NULL "
            If InStr(lvTbl, "|") > 0 Then vSQL &= " AND " & Split(lvTbl, "|")(1) & " <> '' "
            goFC.Run(vSQL, liRec, psOPDate)
            WriteLog("DailyNotClear " & lvTbl & ": " & liRec)
        Next

EndFunc:
        Exit Sub
ErrHand:
        ErrorProc("fmAP209_DailyNotClear")
        Resume EndFunc
    End Sub

    ''' <summary>
    ''' DailyAutoShift = "Y": the bills of the closed day that have no shift yet (the ones
    ''' DailyCheckShift counts) get the shift of SHIFT whose TimeB..TimeE holds their BillTime. A
    ''' shift with TimeB later than TimeE runs past midnight. Where shifts overlap, the lower
    ''' ShiftID wins; bills outside every shift stay without one.
    ''' </summary>
    Sub AutoShift(ByVal psOPDate As String)
        On Error GoTo ErrHand
        Dim lrs As FitsRS
        Dim lsTimeB As String, lsTimeE As String
        Dim liRec As Integer

        lrs = goFC.Execute("SELECT ShiftID, ShiftName, TimeB, TimeE FROM SHIFT ORDER BY ShiftID", 0)
        Do While Not lrs.EOF
            lsTimeB = lrs("TimeB") & ""
            lsTimeE = lrs("TimeE") & ""
            vSQL = "UPDATE OCHECK SET ShiftID = @p0, ShiftName = @p1, UpdDate = " & gGetDate
            vSQL &= " WHERE OPDate = @p2 AND ShiftID = '' AND BillTime <> '' "
            vSQL &= "   AND ( BillTime >= @p3" & IIf(lsTimeB > lsTimeE, " OR ", " AND ") & "BillTime <= @p4 )"
            goFC.Run(vSQL, liRec, lrs("ShiftID"), lrs("ShiftName"), psOPDate, lsTimeB, lsTimeE)
            WriteLog(_T("自動交班", "") & " " & lrs("ShiftID") & ": " & liRec)
            lrs.MoveNext()
        Loop

EndFunc:
        Exit Sub
ErrHand:
        ErrorProc("fmAP209_AutoShift")
        Resume EndFunc
    End Sub

    ''' <summary>
    ''' Writes this user's program settings (the registry tree GetSetting/SaveSetting use) to
    ''' psFile in the .reg text form, so they can be restored on another machine.
    ''' </summary>
    Function GetCurrentKeyToFile(ByVal psFile As String) As Boolean
        On Error GoTo ErrHand
        Dim lsw As IO.StreamWriter
        GetCurrentKeyToFile = False

        lsw = New IO.StreamWriter(psFile, False, System.Text.Encoding.Unicode)
        lsw.WriteLine("Windows Registry Editor Version 5.00")
        WriteRegKey(Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings"), lsw)
        lsw.Close()
        GetCurrentKeyToFile = True

EndFunc:
        Exit Function
ErrHand:
        ErrorProc("fmAP209_GetCurrentKeyToFile")
        Resume EndFunc
    End Function

    Private Sub WriteRegKey(ByVal pKey As Microsoft.Win32.RegistryKey, ByVal psw As IO.StreamWriter)
        Dim lsName As String
        If pKey Is Nothing Then Exit Sub
        psw.WriteLine()
        psw.WriteLine("[" & pKey.Name & "]")
        For Each lsName In pKey.GetValueNames()
            psw.WriteLine("""" & lsName & """=""" & Replace(Replace(pKey.GetValue(lsName) & "", "\", "\\"), """", "\""") & """")
        Next
        For Each lsName In pKey.GetSubKeyNames()
            WriteRegKey(pKey.OpenSubKey(lsName), psw)
        Next
    End Sub

    ''' <summary>
    ''' Sends the menu file and the day file to the second host (registry BKSENDBHQ\FTP2, the same
    ''' keys as the first host's BKSENDBHQ\FTP). An empty or missing file is skipped; each result
    ''' is logged.
    ''' </summary>
    Sub FTPSendHost2(ByVal psFile1 As String, ByVal psFile2 As String)
        On Error GoTo ErrHand
        Dim loFtp As FitsFTP
        Dim lsFile As Object
        Dim lsMsg As String = ""

        loFtp = New FitsFTP(GetSetting("BKSENDBHQ", "FTP2", "FtpHostIP", ""), GetSetting("BKSENDBHQ", "FTP2", "FtpUserName", ""), _
                            GetSetting("BKSENDBHQ", "FTP2", "FtpPassword", ""), GetSetting("BK3", "BKSendBHQ", "chkPassiveMode", ""))
        If loFtp.Open() = False OrElse loFtp.ChDir(GetSetting("BKSENDBHQ", "FTP2", "SendDir", "")) = False Then
            lsMsg = "ftp2 Error:" & loFtp.ErrorMesssage
            WriteLog(lsMsg)
            WriteAPLog(App.EXEName, _T("FTP傳送", ""), lsMsg, Nothing)
            GoTo EndFunc
        End If
        For Each lsFile In New String() {psFile1, psFile2}
            If lsFile <> "" AndAlso FileExists(lsFile) Then
                If loFtp.PutFile(lsFile, Mid(lsFile, InStrRev(Replace(lsFile, "/", "\"), "\") + 1), lsMsg) Then
                    lsMsg = _T("FTP傳送完成:", "") & "(2) " & lsFile
                Else
                    lsMsg = lsMsg & "=>無法上傳(2)"
                End If
                WriteLog(lsMsg)
                WriteAPLog(App.EXEName, _T("FTP傳送", ""), lsMsg, Nothing)
            End If
        Next
        loFtp.Close()

EndFunc:
        Exit Sub
ErrHand:
        ErrorProc("fmAP209_FTPSendHost2")
        Resume EndFunc
    End Sub

    ''' <summary>
    ''' DORRALIO: after the upload, fetches the menu the head office left for the new business
    ''' date, SS yyyyMMdd _ store .TXT in the FTP download folder (GetDir), into DAT, and loads it
    ''' with LoadDDMenu (the DDMenu file format). A loaded file is renamed to _OK like the other
    ''' update files of the day close. No file for the date means no change.
    ''' </summary>
    Sub LoadMenuSS(ByVal psOPDate As String)
        On Error GoTo ErrHand
        Dim loFtp As New FitsFTP
        Dim lsName As String, lsFile As String, lsMsg As String

        lsName = "SS" & FormatFS(CVDate(psOPDate), "yyyyMMdd") & "_" & gStoreID
        lsFile = App.Path & "\..\DAT\" & lsName & ".TXT"
        If loFtp.Open() AndAlso loFtp.ChDir(loFtp.GetDir) Then loFtp.GetFile(App.Path & "\..\DAT", lsName & ".TXT", Nothing, "")
        loFtp.Close()
        If FileExists(lsFile) = False Then
            WriteLog("LoadMenuSS: " & lsName & " " & loFtp.ErrorMesssage)
            GoTo EndFunc
        End If
        If LoadDDMenu(lsFile, True) Then
            lsMsg = _T("已載入菜單檔:", "") & lsFile
            If FileExists(App.Path & "\..\DAT\" & lsName & "_OK.TXT") Then Kill(App.Path & "\..\DAT\" & lsName & "_OK.TXT")
            Rename(lsFile, App.Path & "\..\DAT\" & lsName & "_OK.TXT")
        Else
            lsMsg = _T("菜單檔處理錯誤:", "") & lsFile
        End If
        WriteLog(lsMsg)
        WriteAPLog(App.EXEName, _T("日結作業", ""), lsMsg, Nothing)

EndFunc:
        Exit Sub
ErrHand:
        ErrorProc("fmAP209_LoadMenuSS")
        Resume EndFunc
    End Sub

End Class
