' Purges records older than a retention period from order, check, invoice, monthly, material,
' production, purchase and activity-log tables, handles the invoice-number batch file, and
' translates program IDs between two naming schemes. ClearOrderByDays computes one cutoff date and
' runs a series of dated DELETE statements through goFC, logging most of the row counts.
' ChangeNextInvNo and CheckInvNOBENext share the InvE_Dir registry setting and the InvNoBENext.txt
' file in that folder. Both derive a year and term from gOPDate and run InvPost with GetNext to
' produce that file. getAP7ProgID and getBKProgID map program IDs in opposite directions, and each
' routine reports errors and then resumes at the next statement.
Imports C1.Win.C1FlexGrid
Imports C1.Win.C1Sizer
Imports System.Math
Imports System.IO

Partial Module bmBK3

    '功能：清除超過KeeyDays的點單資料(含帳單記錄檔)
    Sub ClearOrderByDays(piKeeyDays As Integer)
        ' Because the handler ends in Resume Next, a DELETE that fails is reported through
        ' ErrorProc and the purge carries on with the next statement, so later tables are still
        ' cleared.
        On Error GoTo ErrHandle
        Dim i As Integer, ldate As Date
        Dim sDel As String, sMsg As String
        '刪除舊資料
#If DemoVer = 0 Then
        ' The day count is negated to move the cutoff back from today. For example, 30 gives a
        ' cutoff 30 days before today, and 0 makes today the cutoff. Each DELETE uses a strict
        ' "<", so rows dated exactly on the cutoff are kept.
        i = piKeeyDays * -1
        ldate = DateAdd("d", i, Date.Today)
        Dim lsDate As String
        lsDate = FormatFS(ldate, gCalendar)

        ' Every statement below reuses the same lsDate cutoff, quoted by goFC.QuotDate, so all
        ' tables are trimmed to one common boundary.
        sDel = "Delete FROM ORDERH"
        sDel = sDel & " WHERE OPDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(sDel, vRecAffected)

        sMsg = _T("點單記錄檔清除資料筆數:") & vRecAffected
        WriteLog(sMsg)

        sDel = "Delete FROM ORDERI"
        sDel = sDel & " WHERE OPDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(sDel, vRecAffected)

        sMsg = _T("點單明細檔清除資料筆數:") & vRecAffected
        WriteLog(sMsg)

        sDel = "Delete FROM OCHECK"
        sDel = sDel & " WHERE OPDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(sDel, vRecAffected)

        sMsg = _T("帳單檔清除資料筆數:") & vRecAffected
        WriteLog(sMsg)

        '清除付款記錄廠
        sDel = "Delete FROM INVOICE  "
        ' Unlike most steps, this count is not written with WriteLog; vRecAffected is simply
        ' overwritten by the next Execute.
        sDel = sDel & " WHERE OPDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(sDel, vRecAffected)

        '食品發票號碼
        If goFC.TableExists("InvE") Then
            ' This step runs only when InvE exists, so databases without that table skip it. It
            ' filters on FileDate instead of OPDate.
            sDel = "DELETE FROM INVE "
            sDel = sDel & " WHERE FileDate  < " & goFC.QuotDate(lsDate)
            goFC.Execute(sDel, vRecAffected)
        End If

        '月結檔
        sDel = "Delete FROM M_CHECK"
        sDel = sDel & " WHERE OPDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(sDel, vRecAffected)

        sMsg = _T("月結檔清除資料筆數:") & vRecAffected
        WriteLog(sMsg)

        ' From here on, each table is filtered on its own date column (SlipDate, SCDate,
        ' OrderDate, ProdDate, ShipDate, FileDate). A schema change to any of those columns must
        ' be matched in the matching WHERE clause.
        sDel = "Delete FROM M_SLIP"
        sDel = sDel & " WHERE SlipDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(sDel, vRecAffected)

        sMsg = _T("收支檔清除資料筆數:") & vRecAffected
        WriteLog(sMsg)

        sDel = "Delete FROM MATRPT "
        sDel = sDel & " WHERE SCDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(sDel, vRecAffected)

        sMsg = _T("MATRPT檔清除資料筆數:") & vRecAffected
        WriteLog(sMsg)

        sDel = "Delete FROM MATORDER "
        sDel = sDel & " WHERE OrderDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(sDel, vRecAffected)

        sMsg = _T("MATIO檔清除資料筆數:") & vRecAffected
        WriteLog(sMsg)

        sDel = "Delete FROM MATIO "
        sDel = sDel & " WHERE OPDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(sDel, vRecAffected)

        sMsg = _T("MATIO檔清除資料筆數:") & vRecAffected
        WriteLog(sMsg)

        sDel = "Delete FROM PRODRPT "
        sDel = sDel & " WHERE ProdDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(sDel, vRecAffected)

        sMsg = _T("PRODRPT檔清除資料筆數:") & vRecAffected
        WriteLog(sMsg)

        '生產入庫單
        sDel = "Delete FROM PRODH "
        sDel = sDel & " WHERE OPDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(sDel, vRecAffected)

        sMsg = _T("PRODH檔清除資料筆數:") & vRecAffected
        WriteLog(sMsg)

        sDel = "Delete FROM PRODI "
        sDel = sDel & " WHERE OPDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(sDel, vRecAffected)

        sMsg = _T("PRODI檔清除資料筆數:") & vRecAffected
        WriteLog(sMsg)

        sDel = "Delete FROM PO_H "
        sDel = sDel & " WHERE ShipDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(sDel, vRecAffected)

        sMsg = _T("PO_H檔清除資料筆數:") & vRecAffected
        WriteLog(sMsg)

        sDel = "Delete FROM PO_I "
        sDel = sDel & " WHERE ShipDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(sDel, vRecAffected)

        sMsg = _T("PO_I檔清除資料筆數:") & vRecAffected
        WriteLog(sMsg)

        ' xxAPLog is purged before WriteAPLog records completion, so the completion entry for this
        ' run is written after the delete has already happened.
        sDel = "DELETE FROM xxAPLog"
        sDel = sDel & " WHERE FileDate < " & goFC.QuotDate(lsDate)
        goFC.Execute(sDel, vRecAffected)

        sMsg = _T("作業記錄檔清除資料筆數:") & vRecAffected
        WriteLog(sMsg)

        sMsg = _T("作業完成, 清除資料日期:") & lsDate
        WriteAPLog(App.EXEName, "清檔作業", sMsg)
#End If

' Normal completion falls through to this label, which leaves the sub without entering ErrHandle.
ExitHandle:
        On Error Resume Next
        Exit Sub

ErrHandle:
        ErrorProc("ClearOrderByDays")
        Resume Next
    End Sub


    '功能：從現在批號+1 變為刪除現在批號 2015/4/13
    Public Function ChangeNextInvNo() As Boolean
        ' Both settings are read with GetSetting using empty defaults. If InvE_Dir is unset,
        ' TargetFile becomes a root-relative "\InvNoBENext.txt".
        Dim CmdStr As String, Path As String
        Dim TargetFile As String
        Dim ls1 As String

        On Error GoTo ErrHandle
        ' The result stays False on every early exit and becomes True only after InvPost has been
        ' run.
        ChangeNextInvNo = False

        '取目前需銷號碼
        ls1 = GetSetting("BK3", "IP", "LastInvNo", "")

        Path = GetSetting("BK3", "IP", "InvE_Dir", "")
        ' If SetInvNoBE reports failure for the stored LastInvNo, the function returns False
        ' before InvPost is started.
        If Not SetInvNoBE(Path, ls1) Then Exit Function

        Dim lsInvYear As String, lsInvTerm As String '取下一批號碼的檔案

        lsInvYear = ""
        lsInvTerm = ""
        ' getInvYearTerm fills lsInvYear and lsInvTerm, which become the GetNext arguments to InvPost.
        If Not getInvYearTerm(gOPDate, lsInvYear, lsInvTerm) Then Exit Function

        TargetFile = Path & "\InvNoBENext.txt"

        CmdStr = "InvPost GetNext " & lsInvYear & "," & lsInvTerm

        ' InvPost is expected to write InvNoBENext.txt into the same InvE_Dir folder that
        ' TargetFile points to.
        Call ShellAndWait(CmdStr, 0, 15)
        ' When the file is missing, the problem is shown and logged, but execution still reaches
        ' the True assignment below.
        If FileExists(TargetFile) = False Then
            ls1 = _T("取下一批號碼錯誤, 檔案找不到:" & TargetFile)
            frmMsg.ShowMsg(ls1, "", False)
            WriteLog(gPOSID & "_" & ls1)
        End If

        ChangeNextInvNo = True

ExitHandle:
        On Error Resume Next
        Exit Function

ErrHandle:
        Call ErrorProc("ChangeNextInvNo")
        Resume Next
    End Function

    '功能:系統啟動時檢查下一批號碼是否存在(前1000個號碼)
    Public Function CheckInvNOBENext() As Boolean
        On Error GoTo ErrHandle
        ' This returns True only when InvNoBENext.txt already exists. Otherwise it launches
        ' InvPost.exe to create the file and leaves the result False.
        CheckInvNOBENext = False
        Dim Path As String
        Dim lsArgs As String, TargetFile As String
        Path = GetSetting("BK3", "IP", "InvE_Dir", "")

        Dim lsInvYear As String, lsInvTerm As String      '取下一批號碼的檔案
        lsInvYear = ""
        lsInvTerm = ""
        ' The year and term are resolved before the file check, so a failure here returns False
        ' even if the file is present.
        If Not getInvYearTerm(gOPDate, lsInvYear, lsInvTerm) Then Exit Function
        TargetFile = Path & "\" & "InvNoBENext.txt"
        If FileExists(TargetFile) Then
            CheckInvNOBENext = True
            Exit Function
        End If

        lsArgs = "GetNext " & lsInvYear & "," & lsInvTerm
        StartProg("InvPost.exe", lsArgs, 0)

ExitHandle:
        On Error Resume Next
        Exit Function

ErrHandle:
        Call ErrorProc("CheckInvNOBENext")
        Resume Next
    End Function

    Public Function ChkAuthKey() As Boolean
#If DemoVer = 1 Then
        ' Builds compiled with DemoVer = 1 return True at once and never install the error
        ' handler.
        ChkAuthKey = True
        Exit Function
#End If

        On Error GoTo ErrHandle
        ChkAuthKey = False
        ChkAuthKey = True

ExitHandle:
        On Error Resume Next
        Exit Function

ErrHandle:
        ErrorProc("ChkAuthKey")
        Resume Next
    End Function

    '傳入ApName, 組裝對應的Exe Name, 主要用於將2.0的Exe Name轉成7.0的, 或檢視7.0對應的EXE Name
    '目前(20140403)是將BK用的ProgID 轉成 AP
    '刪除不需要轉AP的程式
    Public Function getAP7ProgID(ByVal psProgID As String) As String
        Dim sRet As String
        getAP7ProgID = ""
        On Error GoTo ErrHandle

        ' The branch depends on the first three characters. Examples: "VIP101" becomes "APV101",
        ' "BHQ0601" becomes "AP601", and "ID0101" becomes "APS01". Replace substitutes every
        ' occurrence of the pattern, not only the leading one.
        Select Case LeftFS(psProgID, 3)
            Case "VIP"
                sRet = Replace(psProgID, "VIP", "APV")
            Case "BHQ"
                sRet = Replace(psProgID, "BHQ0", "AP")
            Case "ID0"
                sRet = Replace(psProgID, "ID01", "APS")
            Case Else
                ' These cases are matched against the whole ID. "BKPO" maps to "AP402", while the
                ' listed BK IDs and BKPunch/BKSQLbackup are returned unchanged.
                Select Case psProgID
                    Case "BKPO"         '採購代叫,代出作業.
                        sRet = "AP402"
                    Case "BKSendBHQ"
                        sRet = "APSendHQ"
                    Case "BK0216", "BK0003", "BK0214"
                        sRet = psProgID
                    Case "BKPunch"          '不用轉AP7.0 中控程式
                        sRet = psProgID
                    Case "BKSQLbackup"          '不用轉AP7.0 中控程式
                        sRet = psProgID
                    Case Else
                        ' Any other ID starting with "BK0" loses that prefix in favour of "AP"
                        ' (for example, "BK0101" becomes "AP101"). IDs matching no rule pass
                        ' through as they are.
                        If LeftFS(psProgID, 3) = "BK0" Then
                            sRet = Replace(psProgID, "BK0", "AP")
                        Else
                            sRet = psProgID
                        End If
                End Select
        End Select

        getAP7ProgID = sRet

ExitHandle:
        On Error Resume Next
        Exit Function

ErrHandle:
        ErrorProc("getAP7ProgID")
        Resume Next
    End Function

    '傳入AP7.0的ProgID, 組裝對應的2.0 Exe Name, 主要用於使用7.0的EXE Name且要呼叫2.0的EXE
    Public Function getBKProgID(ByVal psProgID As String) As String
        ' This is the inverse lookup for a fixed list of IDs. For example, AP601 maps to BHQ0601,
        ' which getAP7ProgID turns back into AP601.
        On Error GoTo ErrHandle

        getBKProgID = ""

        ' The input is upper-cased before matching, so "ap101" also maps to "BK0101". That is also
        ' why APSendHQ is listed here as "APSENDHQ".
        Select Case UCase(psProgID)
            Case "AP101"
                getBKProgID = "BK0101"
            Case "AP102"
                getBKProgID = "BK0102"
            Case "AP103"
                getBKProgID = "BK0103"
            Case "AP104"
                getBKProgID = "BK0104"
            Case "AP105"
                getBKProgID = "BK0105"
            Case "AP201"
                getBKProgID = "BK0201"
            Case "AP208"
                getBKProgID = "BK0208"
            Case "AP209"
                getBKProgID = "BK0209"
            Case "AP220"
                getBKProgID = "BK0220"
            Case "APSENDHQ"         '增加AP212傳送 BK3 的資料 *衛星店*
                getBKProgID = "BKSendBHQ"
            Case "AP213"
                getBKProgID = "BK0213"
            Case "AP301"
                getBKProgID = "BK0301"
            Case "AP302"
                getBKProgID = "BK0302"
            Case "AP303"
                getBKProgID = "BK0303"
            Case "AP306"
                getBKProgID = "BK0306"
            Case "AP309"
                getBKProgID = "BK0309"
            Case "AP401"
                getBKProgID = "BK0401"
            Case "AP402"
                getBKProgID = "BKPO"
            Case "AP403"
                getBKProgID = "BK0403"
            Case "APS01"
                getBKProgID = "ID0101"
            Case "APS03"
                getBKProgID = "ID0103"
            Case "APS04"
                getBKProgID = "ID0104"
            Case "AP011"
                getBKProgID = "BK0011"
            Case "AP012"
                getBKProgID = "BK0012"
            Case "AP215"
                getBKProgID = "BK0215"
            Case "AP216"
                getBKProgID = "BK0216"
            Case "AP217"
                getBKProgID = "BK0217"
            Case "AP110"
                getBKProgID = "BK0110"
            Case "AP111"
                getBKProgID = "BK0111"
            Case "AP002"
                getBKProgID = "BK0002"
            Case "APV101"
                getBKProgID = "VIP101"
            Case "APV201"
                getBKProgID = "VIP201"
            Case "AP601" '20160826
                getBKProgID = "BHQ0601"
            Case "AP611"  '20160826
                getBKProgID = "BHQ0611"
            Case Else
                ' IDs not in the list are returned unchanged, keeping their original casing.
                getBKProgID = psProgID
        End Select

ExitHandle:
        On Error Resume Next
        Exit Function

ErrHandle:
        ' Errors in this function are passed to ErrorSave, whereas the other routines use
        ' ErrorProc.
        Call ErrorSave("getBKProgID")
        Resume Next
    End Function


End Module
