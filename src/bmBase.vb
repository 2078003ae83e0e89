Option Strict Off
Option Explicit On
Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>
''' The shared base module: program-wide globals, the Null-safe text/number/date helpers, the log
''' and error files, and the file and process helpers. The start routines (InitGlobal, InitGCNT,
''' InitMsgDB, SetRight) are called by InitAP7Prog. Windows paths are used as the code writes them:
''' a drive-letter path "X:\a\b" is the folder "X:/a/b" under the working folder, and names are
''' matched without regard to letter case, as on Windows.
''' The helpers that error handlers call (WriteLog, ErrorSave, ErrorProc, FileExists) use Try
''' instead of On Error, because an On Error statement would clear the caller's Err.
''' </summary>
Public Module bmBase

#Region "globals"
    ''' <summary>"" = Traditional Chinese (no translation), "GB" = simplified; from AP7.ini.</summary>
    Public LLID As String = ""
    ''' <summary>Money format: "#,##0" or "General Number".</summary>
    Public gAmtFmt As String = "#,##0"
    ''' <summary>Date display format.</summary>
    Public gCalendar As String = "yyyy/MM/dd"
    Public gDateSep As String = "/"
    Public gCustName As String = ""
    Public gCorpName As String = ""
    ''' <summary>Logo file name; frmTM88 makes it a path under DAT.</summary>
    Public gLogoFile As String = ""
    Public gLOGFile As String = ""
    Public gERRFile As String = ""
    Public gWorkDir As String = ""
    Public gIDMENUTitle As String = ""
    ''' <summary>SQL for "now" on the main database (set by InitGCNT).</summary>
    Public gGetDate As String = "LOCALTIMESTAMP(0)"
    ''' <summary>Signed-in user (registry SYS\ID\UserID), its group and rights (SetRight).</summary>
    Public gUserID As String = ""
    Public gGrpID As String = ""
    Public gDFlag As String = ""
    Public gUFlag As String = ""
    ''' <summary>Shared message buffer.</summary>
    Public vMsg As String = ""
    ''' <summary>Only cleared by frmTM88 (frmTM88.Bill.vb); never read.</summary>
    Public vRemark2 As String = ""

    ' Translation table of _T, loaded by InitMsgDB when LLID names a language.
    Private mvMsgDB As Dictionary(Of String, String)
    ' Processes started by StartProg/StartDoc/ShellAndWait, by program name without extension:
    ' a started .exe runs as "mono", so its own name is not in the process list.
    Private ReadOnly mvStarted As New List(Of KeyValuePair(Of String, Process))
    Private mvTextBig5 As Encoding
#End Region

#Region "start routines"
    ''' <summary>
    ''' Reads App.Path\..\DAT\psINI (a missing file or key gives the defaults) into the globals,
    ''' the connection strings gCntStr and gIDMENUCNTSTR (the environment variable AP7_DB, when
    ''' set, replaces their database name) and the log files LOG\&lt;EXEName&gt;_yyyyMMdd.LOG/.ERR.
    ''' </summary>
    Public Sub InitGlobal(ByVal psINI As String, ByVal psX As String)
        On Error GoTo ErrHand
        Dim lsINI As String = App.Path & "\..\DAT\" & psINI
        Dim lsLogDir As String = App.Path & "\..\LOG\"
        Dim lsDB As String = Environment.GetEnvironmentVariable("AP7_DB")

        LLID = getIni(lsINI, "SYS", "LLID")
        gAmtFmt = IniOr(lsINI, "SYS", "AmtFmt", "#,##0")
        gCalendar = IniOr(lsINI, "SYS", "Calendar", "yyyy/MM/dd")
        gDateSep = IniOr(lsINI, "SYS", "DateSep", "/")
        gCustName = getIni(lsINI, "SYS", "CustName")
        gCorpName = getIni(lsINI, "SYS", "CorpName")
        gLogoFile = getIni(lsINI, "SYS", "LogoFile")

        gCntStr = getIni(lsINI, "DB", "ADOCntStr")
        gIDMENUCNTSTR = IniOr(lsINI, "DB", "IDMENUCntStr", gCntStr)
        If lsDB <> "" Then
            gCntStr = CntStrWithDB(gCntStr, lsDB)
            gIDMENUCNTSTR = CntStrWithDB(gIDMENUCNTSTR, lsDB)
        End If
        gDBPwd = CntStrPart(gCntStr, "PWD")

        MakeDirPath(lsLogDir)
        gLOGFile = lsLogDir & App.EXEName & "_" & Format(Now, "yyyyMMdd") & ".LOG"
        gERRFile = lsLogDir & App.EXEName & "_" & Format(Now, "yyyyMMdd") & ".ERR"
EndFunc:
        Exit Sub
ErrHand:
        ErrorProc("InitGlobal")
        Resume Next
    End Sub

    Private Function IniOr(ByVal psFile As String, ByVal psSection As String, ByVal psKey As String, ByVal psDefault As String) As String
        Dim lsValue As String = getIni(psFile, psSection, psKey)
        If lsValue = "" Then Return psDefault
        Return lsValue
    End Function

    ''' <summary>Value of the key psKey (upper case, e.g. "PWD") in a "k=v;k=v" connection string.</summary>
    Private Function CntStrPart(ByVal psCntStr As String, ByVal psKey As String) As String
        For Each lsPart As String In Split(psCntStr, ";")
            If UCase(Trim(Split(lsPart, "=")(0))) = psKey Then Return Trim(Mid(lsPart, InStr(lsPart, "=") + 1))
        Next
        Return ""
    End Function

    Private Function CntStrWithDB(ByVal psCntStr As String, ByVal psDB As String) As String
        Dim lsParts() As String = Split(psCntStr, ";")
        Dim liIdx As Integer
        For liIdx = 0 To UBound(lsParts)
            If UCase(Trim(Split(lsParts(liIdx), "=")(0))) = "DATABASE" Then lsParts(liIdx) = "Database=" & psDB
        Next
        Return Join(lsParts, ";")
    End Function

    ''' <summary>
    ''' Opens gCnt on gCntStr (psAPID "" = the program's own database) and sets gGetDate for the
    ''' database kind.
    ''' </summary>
    Public Sub InitGCNT(ByVal psAPID As String)
        On Error GoTo ErrHand
        If InStr(gCntStr, "PostgreSQL", CompareMethod.Text) > 0 Then
            gGetDate = "LOCALTIMESTAMP(0)"
        Else
            gGetDate = "GetDate()"
        End If
        gCnt = New ADODB.Connection
        gCnt.Open(gCntStr)
EndFunc:
        Exit Sub
ErrHand:
        ErrorProc("InitGCNT")
        Resume EndFunc
    End Sub

    ''' <summary>
    ''' Loads the translation table of _T from DAT\MSG_&lt;LLID&gt;.TXT (lines "text&lt;TAB&gt;translation").
    ''' With LLID "" the texts are shown as written and there is nothing to load.
    ''' </summary>
    Public Function InitMsgDB() As Boolean
        On Error GoTo ErrHand
        Dim lsFile As String
        Dim lsCols() As String
        InitMsgDB = False
        mvMsgDB = Nothing
        If LLID = "" Then Return True
        lsFile = App.Path & "\..\DAT\MSG_" & LLID & ".TXT"
        If Not FileExists(lsFile) Then Exit Function
        mvMsgDB = New Dictionary(Of String, String)
        For Each lsLine As String In Split(GetFileText(lsFile), vbLf)
            lsCols = Split(lsLine.TrimEnd(ControlChars.Cr), vbTab)
            If UBound(lsCols) >= 1 AndAlso lsCols(0) <> "" Then mvMsgDB(lsCols(0)) = lsCols(1)
        Next
        InitMsgDB = True
EndFunc:
        Exit Function
ErrHand:
        ErrorSave("InitMsgDB", "")
        Resume EndFunc
    End Function

    ''' <summary>
    ''' Rights of the signed-in user for program psProgID. The user is the one the menu program
    ''' hands on in the registry (SYS\ID\UserID, as StartBKProg does); the rights database
    ''' (gIDMENUCNTSTR, or pCnt) gives its group (ID_USER.GrpID) and the group's row for the
    ''' program in ID_RIGHT, whose DFlag/UFlag become gDFlag/gUFlag. False with the reason in
    ''' psErrMsg when there is no user, no such user, or no right to the program.
    ''' </summary>
    Public Function SetRight(ByVal psProgID As String, ByRef psErrMsg As String, Optional ByVal pCnt As FitsConnection = Nothing) As Boolean
        On Error GoTo ErrHand
        Dim loFC As FitsConnection = pCnt
        Dim loRS As FitsRS
        SetRight = False
        gUserID = GetSetting("SYS", "ID", "UserID", "")
        gGrpID = ""
        gDFlag = ""
        gUFlag = ""
        If gUserID = "" Then
            psErrMsg = _T("沒有登入的使用者", "")
            GoTo EndFunc
        End If
        If loFC Is Nothing Then loFC = New FitsConnection(gIDMENUCNTSTR)
        If Not loFC.IsOpen Then
            psErrMsg = _T("無法連接權限資料庫", "")
            GoTo EndFunc
        End If
        loRS = loFC.Run("SELECT GrpID FROM ID_USER WHERE UserID = @p0", 0, gUserID)
        If loRS.EOF Then
            psErrMsg = _T("使用者不存在", "") & ":" & gUserID
            GoTo EndFunc
        End If
        gGrpID = loRS("GrpID")
        loRS = loFC.Run("SELECT DFlag, UFlag FROM ID_RIGHT WHERE GrpID = @p0 AND ProgID = @p1", 0, gGrpID, psProgID)
        If loRS.EOF Then
            psErrMsg = _T("沒有此程式的執行權限", "") & ":" & gUserID & "/" & psProgID
            GoTo EndFunc
        End If
        gDFlag = UCase(loRS("DFlag"))
        gUFlag = UCase(loRS("UFlag"))
        SetRight = True
EndFunc:
        On Error Resume Next
        If pCnt Is Nothing AndAlso loFC IsNot Nothing Then loFC.Close()
        Exit Function
ErrHand:
        psErrMsg = Err.Description
        ErrorSave("SetRight", psProgID)
        Resume EndFunc
    End Function

    ''' <summary>
    ''' Value of psKey in [psSection] of an INI file (names in any letter case, quotes around the
    ''' value removed); "" when the file, section or key is missing.
    ''' </summary>
    Public Function getIni(ByVal psFile As String, ByVal psSection As String, ByVal psKey As String) As String
        On Error GoTo ErrHand
        Dim lsSection As String = ""
        Dim lsLine As String
        Dim liPos As Integer
        getIni = ""
        If Not FileExists(psFile) Then Exit Function
        For Each lsLine In Split(ReadText(psFile, Nothing, True), vbLf)
            lsLine = Trim(lsLine.TrimEnd(ControlChars.Cr))
            If lsLine.StartsWith("[") AndAlso lsLine.EndsWith("]") Then
                lsSection = Trim(Mid(lsLine, 2, Len(lsLine) - 2))
            ElseIf String.Compare(lsSection, psSection, True) = 0 AndAlso Not lsLine.StartsWith(";") Then
                liPos = InStr(lsLine, "=")
                If liPos > 1 AndAlso String.Compare(Trim(Left(lsLine, liPos - 1)), psKey, True) = 0 Then
                    getIni = Trim(Mid(lsLine, liPos + 1))
                    If Len(getIni) >= 2 AndAlso getIni.StartsWith("""") AndAlso getIni.EndsWith("""") Then getIni = Mid(getIni, 2, Len(getIni) - 2)
                    Exit Function
                End If
            End If
        Next
EndFunc:
        Exit Function
ErrHand:
        ErrorSave("getIni", psFile)
        Resume EndFunc
    End Function

    ''' <summary>True when a debugger is attached (the IDE run of the original).</summary>
    Public Function CheckIDE() As Boolean
        Return Debugger.IsAttached
    End Function
#End Region

#Region "text, number and date"
    ''' <summary>
    ''' psText in the language of LLID. With no translation table (LLID "") or no entry the text
    ''' comes back as written. psID is a context slot the code always passes as "".
    ''' </summary>
    Public Function _T(ByVal psText As String, Optional ByVal psID As String = "") As String
        Dim lsText As String = Nothing
        If mvMsgDB IsNot Nothing AndAlso psText IsNot Nothing AndAlso mvMsgDB.TryGetValue(psText, lsText) Then Return lsText
        Return psText
    End Function

    ''' <summary>
    ''' SQL text literal: the value between single quotes, inner quotes doubled; Nothing/DBNull
    ''' give ''. pbFlag is passed as False or left out by the code and changes nothing.
    ''' </summary>
    Public Function QuotStr(ByVal pvValue As Object, Optional ByVal pbFlag As Boolean = True) As String
        Return "'" & Replace(pvValue & "", "'", "''") & "'"
    End Function

    ''' <summary>SQL date literal of the main connection (goFC.QuotDate).</summary>
    Public Function QuotDate(ByVal pvDate As Object, Optional ByVal psFmt As String = "") As String
        Return goFC.QuotDate(pvDate)
    End Function

    ''' <summary>
    ''' Val that takes Nothing/DBNull/"" as 0 and ignores thousands separators, so it reads back
    ''' FormatFS(x, "#,##0"). Decimal, so sums of money stay exact.
    ''' </summary>
    Public Function ValFS(ByVal pvValue As Object) As Decimal
        If pvValue Is Nothing OrElse IsDBNull(pvValue) Then Return 0
        If IsNumeric(pvValue) AndAlso Not TypeOf pvValue Is String Then Return CDec(pvValue)
        Return CDec(Val(Replace(CStr(pvValue), ",", "")))
    End Function

    ''' <summary>
    ''' Format as VB6 did: Nothing/DBNull/"" give ""; text is read as a date or a number first
    ''' (text that is neither comes back as it is); date tokens in any letter case (YYYYMMDD,
    ''' YYMMDD_HHmm, HH:MM:SS: m after an hour is minutes, h is 24-hour); named formats such as
    ''' "General Number" and number masks (#,##0, 00, 0.0) as VB's Format.
    ''' </summary>
    Public Function FormatFS(ByVal pvValue As Object, ByVal psFmt As String) As String
        Dim lsText As String
        Dim lbDateFmt As Boolean = IsDateFmt(psFmt & "")
        If pvValue Is Nothing OrElse IsDBNull(pvValue) Then Return ""
        If TypeOf pvValue Is String Then
            lsText = Trim(pvValue)
            If lsText = "" Then Return ""
            If lbDateFmt AndAlso IsDate(lsText) Then
                pvValue = CDate(lsText)
            ElseIf Not lbDateFmt AndAlso IsNumeric(lsText) Then
                pvValue = CDec(lsText)
            ElseIf IsDate(lsText) Then
                pvValue = CDate(lsText)
            Else
                Return pvValue
            End If
        End If
        If TypeOf pvValue Is Date AndAlso lbDateFmt AndAlso Not IsNamedFmt(psFmt) Then
            Return CDate(pvValue).ToString(NetDateFmt(psFmt), CultureInfo.InvariantCulture)
        End If
        If String.Compare(psFmt, "General Number", True) = 0 AndAlso IsNumeric(pvValue) Then pvValue = CDbl(pvValue)
        Return Format(pvValue, psFmt)
    End Function

    Private Function IsNamedFmt(ByVal psFmt As String) As Boolean
        Select Case LCase(Trim(psFmt))
            Case "general date", "long date", "medium date", "short date", "long time", "medium time", "short time",
                 "general number", "currency", "fixed", "standard", "percent", "scientific", "yes/no", "true/false", "on/off"
                Return True
        End Select
        Return False
    End Function

    ''' <summary>A named date/time format, or one with y m d h n s outside quotes.</summary>
    Private Function IsDateFmt(ByVal psFmt As String) As Boolean
        Dim lbQuote As Boolean
        If IsNamedFmt(psFmt) Then Return LCase(psFmt).EndsWith("date") OrElse LCase(psFmt).EndsWith("time")
        For Each lcCh As Char In psFmt
            If lcCh = """"c Then lbQuote = Not lbQuote
            If Not lbQuote AndAlso "ymdhns".IndexOf(Char.ToLowerInvariant(lcCh)) >= 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>VB6 date format to a .NET custom one; every other character is kept as a literal.</summary>
    Private Function NetDateFmt(ByVal psFmt As String) As String
        Dim loOut As New StringBuilder
        Dim liPos As Integer = 0
        Dim liLen As Integer
        Dim lcCh As Char
        Dim lbHour As Boolean
        Do While liPos < psFmt.Length
            lcCh = Char.ToLowerInvariant(psFmt(liPos))
            If lcCh = """"c Then
                liLen = psFmt.IndexOf(""""c, liPos + 1)
                If liLen < 0 Then liLen = psFmt.Length
                For Each lcLit As Char In psFmt.Substring(liPos + 1, liLen - liPos - 1)
                    loOut.Append("\"c).Append(lcLit)
                Next
                liPos = liLen + 1
                Continue Do
            End If
            If lcCh = "\"c AndAlso liPos + 1 < psFmt.Length Then
                loOut.Append("\"c).Append(psFmt(liPos + 1))
                liPos += 2
                Continue Do
            End If
            liLen = 1
            Do While liPos + liLen < psFmt.Length AndAlso Char.ToLowerInvariant(psFmt(liPos + liLen)) = lcCh
                liLen += 1
            Loop
            Select Case lcCh
                Case "y"c
                    loOut.Append(If(liLen <= 2, "yy", "yyyy"))
                    lbHour = False
                Case "m"c
                    If lbHour Then
                        loOut.Append(If(liLen = 1, "m", "mm"))
                    Else
                        loOut.Append(New String("M"c, Math.Min(liLen, 4)))
                    End If
                    lbHour = False
                Case "n"c
                    loOut.Append(If(liLen = 1, "m", "mm"))
                    lbHour = False
                Case "d"c
                    loOut.Append(New String("d"c, Math.Min(liLen, 4)))
                    lbHour = False
                Case "h"c
                    loOut.Append(If(liLen = 1, "H", "HH"))
                    lbHour = True
                Case "s"c
                    loOut.Append(If(liLen = 1, "s", "ss"))
                    lbHour = False
                Case " "c
                    loOut.Append(" "c, liLen)
                Case Else
                    For liIdx As Integer = 1 To liLen
                        loOut.Append("\"c).Append(psFmt(liPos))
                    Next
            End Select
            liPos += liLen
        Loop
        If loOut.Length = 1 Then loOut.Insert(0, "%")
        Return loOut.ToString()
    End Function

    ''' <summary>Left by characters; Nothing/DBNull give "".</summary>
    Public Function LeftFS(ByVal pvValue As Object, ByVal piLen As Integer) As String
        Return Left(pvValue & "", Math.Max(piLen, 0))
    End Function

    Public Function RightFS(ByVal pvValue As Object, ByVal piLen As Integer) As String
        Return Right(pvValue & "", Math.Max(piLen, 0))
    End Function

    Public Function TrimFS(ByVal pvValue As Object) As String
        Return Trim(pvValue & "")
    End Function

    ''' <summary>Big5, the ANSI code page of the Windows the program was written for.</summary>
    Friend Function TextBig5() As Encoding
        If mvTextBig5 Is Nothing Then mvTextBig5 = Encoding.GetEncoding(950)
        Return mvTextBig5
    End Function

    ''' <summary>Printer columns of the text: its Big5 byte count (a Chinese character is two).</summary>
    Public Function LenB(ByVal pvValue As Object) As Integer
        Return TextBig5().GetByteCount(pvValue & "")
    End Function

    ''' <summary>The text in exactly piLen printer columns, padded with spaces on the right.</summary>
    Public Function FixLenLeft(ByVal pvValue As Object, ByVal piLen As Integer) As String
        Dim lsText As String = FitCols(pvValue & "", piLen, False)
        Return lsText & Space(piLen - LenB(lsText))
    End Function

    ''' <summary>The text in exactly piLen printer columns, padded with spaces on the left.</summary>
    Public Function FixLenRight(ByVal pvValue As Object, ByVal piLen As Integer) As String
        Dim lsText As String = FitCols(pvValue & "", piLen, True)
        Return Space(piLen - LenB(lsText)) & lsText
    End Function

    ''' <summary>The text in exactly piLen columns, padded with zeros on the left ("350" → "0000000350").</summary>
    Public Function FixLenRightWith0(ByVal pvValue As Object, ByVal piLen As Integer) As String
        Dim lsText As String = FitCols(pvValue & "", piLen, True)
        Return New String("0"c, Math.Max(piLen - LenB(lsText), 0)) & lsText
    End Function

    ''' <summary>
    ''' The first (or, with pbKeepRight, the last) characters of psText that fill at most piLen
    ''' columns; a two-column character that would be split is left out.
    ''' </summary>
    Private Function FitCols(ByVal psText As String, ByVal piLen As Integer, ByVal pbKeepRight As Boolean) As String
        Dim liCols As Integer = 0
        Dim liCount As Integer = 0
        Dim liIdx As Integer
        Dim liW As Integer
        If piLen < 0 Then piLen = 0
        If LenB(psText) <= piLen Then Return psText
        For liIdx = 0 To psText.Length - 1
            liW = TextBig5().GetByteCount(psText.Substring(If(pbKeepRight, psText.Length - 1 - liIdx, liIdx), 1))
            If liCols + liW > piLen Then Exit For
            liCols += liW
            liCount += 1
        Next
        If pbKeepRight Then Return psText.Substring(psText.Length - liCount)
        Return psText.Substring(0, liCount)
    End Function

    ''' <summary>VB6 CVDate: the value as a Date.</summary>
    Public Function CVDate(ByVal pvValue As Object) As Date
        Return CDate(pvValue)
    End Function

    ''' <summary>Chinese weekday of a date: 日 一 二 三 四 五 六.</summary>
    Public Function CWeekDay(ByVal pvDate As Object) As String
        On Error GoTo ErrHand
        CWeekDay = Mid("日一二三四五六", Weekday(CVDate(pvDate)), 1)
EndFunc:
        Exit Function
ErrHand:
        CWeekDay = ""
        Resume EndFunc
    End Function

    ''' <summary>"yyyyMMdd" → "yyyy/MM/dd" with gDateSep; other text comes back as it is.</summary>
    Public Function DateAddSep(ByVal psDate As String) As String
        If Len(psDate) <> 8 OrElse Not IsNumeric(psDate) Then Return psDate
        Return Left(psDate, 4) & gDateSep & Mid(psDate, 5, 2) & gDateSep & Right(psDate, 2)
    End Function

    ''' <summary>The date in psFmt, or in gCalendar when psFmt is "".</summary>
    Public Function DateDisp(ByVal pvDate As Date, ByVal psFmt As String) As String
        If psFmt = "" Then psFmt = gCalendar
        Return FormatFS(pvDate, psFmt)
    End Function

    ''' <summary>Bit piBit (0 = lowest) of piValue into piBitValue; False for a bit outside 0-31.</summary>
    Public Function GetBit(ByVal piValue As Integer, ByVal piBit As Integer, ByRef piBitValue As Integer) As Boolean
        If piBit < 0 OrElse piBit > 31 Then Return False
        piBitValue = (piValue >> piBit) And 1
        Return True
    End Function
#End Region

#Region "log, errors and screen"
    ''' <summary>
    ''' Adds "yyyy/MM/dd HH:mm:ss message" to psLogFile (gLOGFile when ""). The log files are
    ''' UTF-8: only people read them. A log that cannot be written is skipped.
    ''' </summary>
    Public Sub WriteLog(ByVal psMsg As String, Optional ByVal psLogFile As String = "")
        If psLogFile = "" Then psLogFile = gLOGFile
        If psLogFile = "" Then Exit Sub
        Try
            File.AppendAllText(MapPath(psLogFile), Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & psMsg & vbCrLf, New UTF8Encoding(False))
        Catch
        End Try
    End Sub

    ''' <summary>Writes the current error (Err) of procedure psProcName, and psMsg, to gERRFile. Shows nothing.</summary>
    Public Sub ErrorSave(ByVal psProcName As String, Optional ByVal psMsg As String = "")
        SaveErr(psProcName, Err.Number, Err.Description, psMsg)
    End Sub

    ''' <summary>
    ''' Writes the current error (Err) of procedure psProcName to gERRFile, like ErrorSave, and
    ''' shows it to the user in frmMsg.
    ''' </summary>
    Public Sub ErrorProc(ByVal psProcName As String)
        Dim liNum As Integer = Err.Number
        Dim lsDesc As String = Err.Description
        SaveErr(psProcName, liNum, lsDesc, "")
        If liNum = 0 Then Exit Sub
        Try
            frmMsg.ShowMsg(psProcName & vbCrLf & _T("錯誤", "") & " " & liNum & ": " & lsDesc, "", False)
        Catch
        End Try
    End Sub

    Private Sub SaveErr(ByVal psProcName As String, ByVal piNum As Integer, ByVal psDesc As String, ByVal psMsg As String)
        Dim lsLine As String = App.EXEName & " " & psProcName & " Err=" & piNum & " " & psDesc
        If psMsg <> "" Then lsLine &= " / " & psMsg
        WriteLog(lsLine, gERRFile)
    End Sub

    ''' <summary>Shows psMsg in the form's message label at once. piMode is always 0.</summary>
    Public Sub DisplblMsg(ByVal pLabel As Label, ByVal psMsg As String, Optional ByVal piMode As Integer = 0)
        pLabel.Text = psMsg
        pLabel.Refresh()
    End Sub

    Public Sub DoEvents()
        Application.DoEvents()
    End Sub

    ''' <summary>Waits pdSeconds while the windows keep working.</summary>
    Public Sub Pause(ByVal pdSeconds As Double)
        Dim ldEnd As Date = Now.AddSeconds(pdSeconds)
        Do While Now < ldEnd
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Puts the captions of the form's labels, buttons, boxes and tab pages (and, with pbFlag,
    ''' the form's own caption) through _T.
    ''' </summary>
    Public Sub initCaption(ByVal pForm As Form, Optional ByVal pbFlag As Boolean = True)
        If pbFlag Then pForm.Text = _T(pForm.Text, "")
        CaptionOf(pForm.Controls)
    End Sub

    Private Sub CaptionOf(ByVal pControls As Control.ControlCollection)
        For Each loCtl As Control In pControls
            If TypeOf loCtl Is Label OrElse TypeOf loCtl Is ButtonBase OrElse TypeOf loCtl Is GroupBox OrElse TypeOf loCtl Is TabPage Then
                loCtl.Text = _T(loCtl.Text, "")
            End If
            CaptionOf(loCtl.Controls)
        Next
    End Sub

    ''' <summary>
    ''' Called at the end of Form_Load once the sizer is on. The designers already place and
    ''' size the forms, and nothing the callers do afterwards depends on it: it changes nothing.
    ''' </summary>
    Public Sub SetDispPM(ByVal pForm As Form)
    End Sub
#End Region

#Region "files"
    ''' <summary>
    ''' The path as this machine finds it: "\" as separator, a drive-letter path "X:\a" as the
    ''' folder "X:/a" under the working folder, and each existing part in the letter case it has
    ''' on disk (Windows names are not case-sensitive).
    ''' </summary>
    Friend Function MapPath(ByVal psPath As String) As String
        Dim lsPath As String = Replace(psPath & "", "\", "/")
        Dim lsParts() As String
        Dim lsDir As String
        Dim lsFound As String
        If lsPath Like "[A-Za-z]:*" Then lsPath = Directory.GetCurrentDirectory() & "/" & lsPath
        lsPath = System.IO.Path.GetFullPath(lsPath)
        lsParts = lsPath.Split("/"c)
        lsDir = "/"
        For Each lsPart As String In lsParts
            If lsPart = "" Then Continue For
            lsFound = lsDir & lsPart
            If Not File.Exists(lsFound) AndAlso Not Directory.Exists(lsFound) AndAlso Directory.Exists(lsDir) Then
                For Each lsEntry As String In Directory.GetFileSystemEntries(lsDir)
                    If String.Compare(System.IO.Path.GetFileName(lsEntry), lsPart, True) = 0 Then
                        lsFound = lsEntry
                        Exit For
                    End If
                Next
            End If
            lsDir = lsFound & "/"
        Next
        Return lsDir.TrimEnd("/"c)
    End Function

    Public Function FileExists(ByVal psFile As String) As Boolean
        Try
            Return psFile <> "" AndAlso File.Exists(MapPath(psFile))
        Catch
            Return False
        End Try
    End Function

    Public Function DirExists(ByVal psDir As String) As Boolean
        Try
            Return psDir <> "" AndAlso Directory.Exists(MapPath(psDir))
        Catch
            Return False
        End Try
    End Function

    ''' <summary>VB's Kill with the name in any letter case, as on Windows (Mono's matches it exactly).</summary>
    Public Sub Kill(ByVal psFile As String)
        Microsoft.VisualBasic.FileSystem.Kill(MapPath(psFile))
    End Sub

    ''' <summary>VB's MkDir and FileCopy on the paths as this machine finds them (MapPath).</summary>
    Public Sub MkDir(ByVal psDir As String)
        Microsoft.VisualBasic.FileSystem.MkDir(MapPath(psDir))
    End Sub

    Public Sub FileCopy(ByVal psSource As String, ByVal psDest As String)
        Microsoft.VisualBasic.FileSystem.FileCopy(MapPath(psSource), MapPath(psDest))
    End Sub

    ''' <summary>Creates the folder and its parents; True when it exists afterwards.</summary>
    Public Function MakeDirPath(ByVal psDir As String) As Boolean
        On Error Resume Next
        Directory.CreateDirectory(MapPath(psDir))
        Return DirExists(psDir)
    End Function

    Public Function AddBackslash(ByVal psPath As String, Optional ByVal psSep As String = "\") As String
        If Right(psPath, Len(psSep)) = psSep Then Return psPath
        Return psPath & psSep
    End Function

    ''' <summary>The file name part of a Windows or Linux path.</summary>
    Public Function GetFileName(ByVal psPath As String) As String
        Dim lsPath As String = Replace(psPath & "", "\", "/")
        Return Mid(lsPath, InStrRev(lsPath, "/") + 1)
    End Function

    Public Function GetFileNameNoExt(ByVal psPath As String) As String
        Dim lsName As String = GetFileName(psPath)
        If InStrRev(lsName, ".") > 1 Then lsName = Left(lsName, InStrRev(lsName, ".") - 1)
        Return lsName
    End Function

    ''' <summary>
    ''' Appends psText and a line end to psFile. With pEncoding Nothing the text is Big5, as the
    ''' Windows original wrote it: these files go to the terminal, gateway and invoice programs
    ''' and up to head office. Errors reach the caller.
    ''' </summary>
    Public Sub WriteText(ByVal psText As String, ByVal psFile As String, Optional ByVal pEncoding As Encoding = Nothing)
        File.AppendAllText(MapPath(psFile), psText & vbCrLf, If(pEncoding, TextBig5()))
    End Sub

    ''' <summary>Writes psText to psFile as it is, replacing the file: fixed-width request files, Big5 by default.</summary>
    Public Sub WriteStr(ByVal psText As String, ByVal psFile As String, Optional ByVal pEncoding As Encoding = Nothing)
        File.WriteAllText(MapPath(psFile), psText, If(pEncoding, TextBig5()))
    End Sub

    ''' <summary>The whole file as text, read as Big5 (the reply files of the terminal programs).</summary>
    Public Function GetFileText(ByVal psFile As String) As String
        Return ReadText(psFile, TextBig5(), False)
    End Function

    ''' <summary>
    ''' Reads a text file in pEncoding; with pbUTF8First, a file that is valid UTF-8 is read as
    ''' UTF-8 and any other as Big5 (the INI files: ours are UTF-8, the Windows ones Big5).
    ''' </summary>
    Private Function ReadText(ByVal psFile As String, ByVal pEncoding As Encoding, ByVal pbUTF8First As Boolean) As String
        Dim lbData() As Byte = File.ReadAllBytes(MapPath(psFile))
        If pbUTF8First Then
            Try
                Return New UTF8Encoding(False, True).GetString(lbData).TrimStart(ChrW(&HFEFF))
            Catch ex As DecoderFallbackException
                pEncoding = TextBig5()
            End Try
        End If
        Return pEncoding.GetString(lbData)
    End Function

    ''' <summary>Picture from a file, without keeping the file open.</summary>
    Public Function LoadImageFromFile(ByVal psFile As String) As Image
        Using loStream As New MemoryStream(File.ReadAllBytes(MapPath(psFile)))
            Using loImage As Image = Image.FromStream(loStream)
                Return New Bitmap(loImage)
            End Using
        End Using
    End Function

    ''' <summary>Opens the text file (a log) in the desktop's viewer: xdg-open (Mono cannot shell-open a document).</summary>
    Public Sub OpenTxtFile(ByVal psFile As String)
        On Error GoTo ErrHand
        StartCmd("xdg-open", """" & MapPath(psFile) & """", 1)
EndFunc:
        Exit Sub
ErrHand:
        ErrorProc("OpenTxtFile")
        Resume EndFunc
    End Sub
#End Region

#Region "processes"
    ''' <summary>Starts psExe (a name alone is looked for in App.Path) with psArgs; no wait. 0 = hidden.</summary>
    Public Sub StartProg(ByVal psExe As String, Optional ByVal psArgs As String = "", Optional ByVal piWinStyle As Integer = 1)
        On Error GoTo ErrHand
        StartCmd(psExe, psArgs, piWinStyle)
EndFunc:
        Exit Sub
ErrHand:
        ErrorSave("StartProg", psExe & " " & psArgs)
        Resume EndFunc
    End Sub

    ''' <summary>Starts a command line ("taskkill /F /IM ecr.EXE", "C:\ECR\ECR.EXE"); no wait.</summary>
    Public Sub StartDoc(ByVal psCmdOrFile As String, Optional ByVal piWinStyle As Integer = 1)
        On Error GoTo ErrHand
        Dim lsProg As String = "", lsArgs As String = ""
        SplitCmd(psCmdOrFile, lsProg, lsArgs)
        StartCmd(lsProg, lsArgs, piWinStyle)
EndFunc:
        Exit Sub
ErrHand:
        ErrorSave("StartDoc", psCmdOrFile)
        Resume EndFunc
    End Sub

    ''' <summary>Runs a command line and waits for it to end, at most piTimeOutSec seconds (0 = no limit).</summary>
    Public Sub ShellAndWait(ByVal psCmd As String, Optional ByVal piWinStyle As Integer = 1, Optional ByVal piTimeOutSec As Integer = 0)
        On Error GoTo ErrHand
        Dim lsProg As String = "", lsArgs As String = ""
        Dim loProc As Process
        Dim ldEnd As Date = Now.AddSeconds(piTimeOutSec)
        SplitCmd(psCmd, lsProg, lsArgs)
        loProc = StartCmd(lsProg, lsArgs, piWinStyle)
        Do Until loProc.WaitForExit(100)
            Application.DoEvents()
            If piTimeOutSec > 0 AndAlso Now > ldEnd Then Exit Do
        Loop
EndFunc:
        Exit Sub
ErrHand:
        ErrorSave("ShellAndWait", psCmd)
        Resume EndFunc
    End Sub

    ''' <summary>
    ''' True when a program of that name (no extension, any letter case) is running: one this
    ''' program started and that has not ended, or a process of that name.
    ''' </summary>
    Public Function IsProcessRunning(ByVal psName As String) As Boolean
        SyncLock mvStarted
            mvStarted.RemoveAll(Function(p) p.Value.HasExited)
            For Each lvItem As KeyValuePair(Of String, Process) In mvStarted
                If String.Compare(lvItem.Key, psName, True) = 0 Then Return True
            Next
        End SyncLock
        Return Process.GetProcessesByName(psName).Length > 0
    End Function

    ''' <summary>Program and arguments of a command line: the whole text when it names a file, else the first (quoted) word.</summary>
    Private Sub SplitCmd(ByVal psCmd As String, ByRef psProg As String, ByRef psArgs As String)
        Dim liEnd As Integer
        psCmd = Trim(psCmd)
        If FileExists(psCmd) Then
            psProg = psCmd
            psArgs = ""
        ElseIf psCmd.StartsWith("""") Then
            liEnd = InStr(2, psCmd, """")
            If liEnd = 0 Then liEnd = Len(psCmd) + 1
            psProg = Mid(psCmd, 2, liEnd - 2)
            psArgs = Trim(Mid(psCmd, liEnd + 1))
        ElseIf InStr(psCmd, " ") > 0 Then
            psProg = Left(psCmd, InStr(psCmd, " ") - 1)
            psArgs = Trim(Mid(psCmd, InStr(psCmd, " ") + 1))
        Else
            psProg = psCmd
            psArgs = ""
        End If
    End Sub

    ''' <summary>
    ''' Starts psProg: a path, a name found in App.Path (with or without ".exe"), or a command on
    ''' PATH. A .exe runs with mono. The process is remembered for IsProcessRunning.
    ''' </summary>
    Private Function StartCmd(ByVal psProg As String, ByVal psArgs As String, ByVal piWinStyle As Integer) As Process
        Dim lsFile As String = ""
        Dim loInfo As ProcessStartInfo
        Dim loProc As Process
        For Each lsTry As String In New String() {psProg, App.Path & "\" & psProg, App.Path & "\" & psProg & ".exe"}
            If FileExists(lsTry) Then
                lsFile = MapPath(lsTry)
                Exit For
            End If
        Next
        If lsFile = "" Then
            ' Not a file here: a bare command name is looked for on PATH, anything else is missing.
            If InStr(psProg, "\") > 0 OrElse InStr(psProg, "/") > 0 OrElse InStr(psProg, ".") > 0 Then Throw New FileNotFoundException(_T("找不到程式", "") & ":" & psProg)
            lsFile = psProg
        End If
        If lsFile.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then
            loInfo = New ProcessStartInfo("mono", """" & lsFile & """ " & psArgs)
        Else
            loInfo = New ProcessStartInfo(lsFile, psArgs)
        End If
        loInfo.UseShellExecute = False
        If piWinStyle = 0 Then loInfo.WindowStyle = ProcessWindowStyle.Hidden
        loProc = Process.Start(loInfo)
        SyncLock mvStarted
            mvStarted.Add(New KeyValuePair(Of String, Process)(GetFileNameNoExt(lsFile), loProc))
        End SyncLock
        Return loProc
    End Function
#End Region

End Module
