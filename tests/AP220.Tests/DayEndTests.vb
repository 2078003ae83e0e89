Imports AP220
Imports System.IO

''' <summary>
''' AP209's day-end close (fmAP209) through the form's own buttons, and the day totals
''' WriteM_Check. A close that runs to its end ends the program (End), so that test runs
''' the close in a second run of this test program (AP7_DAYEND_CLOSE=1) and checks what it left.
''' </summary>
Public Class DayEndTests

    ' The day the close of two bills closes: a Friday, so the next day is a Saturday (a holiday).
    Private Const CLOSE_DAY As String = "2003/05/09"

    ' Text of every box answered by Answers, in order.
    Private Shared ReadOnly mlsShown As New List(Of String)

    ''' <summary>
    ''' Answers the modal windows in turn: a step "form.button" clicks the button of that name or
    ''' caption ("a+b" clicks several) once the window it answered before has closed. With no
    ''' step, every frmSure is answered yes, every frmMsg OK and every preview printed and closed,
    ''' for as long as the program runs. The text of each box goes to mlsShown and the console.
    ''' </summary>
    Private Shared Sub Answers(ByVal ParamArray psSteps() As String)
        Dim liStep As Integer = 0
        Dim loLast As Form = Nothing
        Dim loTimer As New Timer With {.Interval = 100}
        AddHandler loTimer.Tick,
            Sub()
                If loLast IsNot Nothing AndAlso loLast.Visible Then Return
                For Each loForm As Form In Application.OpenForms
                    Dim lsStep As String = ""
                    If Not loForm.Visible Then Continue For
                    Dim lsForm As String = If(loForm.Name = "", loForm.GetType().Name, loForm.Name)
                    If psSteps.Length = 0 Then
                        Select Case lsForm
                            Case "frmSure" : lsStep = "cmdYes"
                            Case "frmMsg" : lsStep = "cmdOK"
                            Case "frmVSPBlank" : lsStep = "cmdPrint+cmdExit"
                        End Select
                    ElseIf Split(psSteps(liStep), ".")(0) = lsForm Then
                        lsStep = Split(psSteps(liStep), ".")(1)
                        liStep += 1
                        If liStep > UBound(psSteps) Then loTimer.Stop()
                    End If
                    If lsStep = "" Then Continue For
                    Dim loMsg() As Control = loForm.Controls.Find("lblMsg", True)
                    If loMsg.Length > 0 Then
                        mlsShown.Add(loMsg(0).Text)
                        Console.WriteLine(lsForm & ": " & loMsg(0).Text)
                    End If
                    ' a window shown again (the default instances are) waits until it has closed
                    Dim loShown As Form = loForm
                    Dim loClosed As EventHandler = Nothing
                    loClosed = Sub(sender, e)
                                   If loShown.Visible Then Return
                                   loLast = Nothing
                                   RemoveHandler loShown.VisibleChanged, loClosed
                               End Sub
                    AddHandler loShown.VisibleChanged, loClosed
                    loLast = loForm
                    For Each lsButton As String In Split(lsStep, "+")
                        FindButton(loForm, lsButton).PerformClick()
                    Next
                    Exit For
                Next
            End Sub
        loTimer.Start()
    End Sub

    ''' <summary>Lines a stand-in logged (run/&lt;name&gt;.log, "yyyy/MM/dd HH:mm:ss TAB text") from pdSince on.</summary>
    Private Shared Function LoggedSince(ByVal psName As String, ByVal pdSince As Date) As String()
        If Not File.Exists(psName & ".log") Then Return New String() {}
        Return File.ReadAllLines(psName & ".log").Where(Function(l) l.Length >= 19 AndAlso CDate(Left(l, 19)) >= pdSince.AddSeconds(-1)).ToArray()
    End Function

    Private Shared Function FindButton(ByVal poParent As Control, ByVal psName As String) As Button
        For Each loCtl As Control In poParent.Controls
            If TypeOf loCtl Is Button AndAlso (loCtl.Name = psName OrElse loCtl.Text = psName) Then Return loCtl
            Dim loFound As Button = FindButton(loCtl, psName)
            If loFound IsNot Nothing Then Return loFound
        Next
        Return Nothing
    End Function

    Private Shared Function Value(ByVal psSQL As String, ByVal ParamArray pvValues() As Object) As String
        Dim loRS As FitsRS = Sql(psSQL, pvValues)
        Return If(loRS.EOF, Nothing, loRS(0) & "")
    End Function

    ' A bill with its table order and one order line, not yet closed (OPDate Null) unless psDate.
    Private Shared Sub AddBill(ByVal psCheckNo As String, ByVal pcCash As Decimal, ByVal pcCard As Decimal, Optional ByVal psVIPNo As String = "", Optional ByVal psDate As String = Nothing)
        Sql("INSERT INTO OCHECK (OPDate, CheckDate, CheckNo, BillTime, OrderAmt, CheckAmt, CashAmt, PayAmt1, PayType, CustTotal, VIPNo, POSID, StoreID) " &
            "VALUES (CAST(@p4 AS date), current_date, @p0, '12:00', CAST(@p1 AS numeric) + CAST(@p2 AS numeric), CAST(@p1 AS numeric) + CAST(@p2 AS numeric), " &
            "CAST(@p1 AS numeric), CAST(@p2 AS numeric), CASE WHEN CAST(@p2 AS numeric) > 0 THEN '1' ELSE '' END, 2, @p3, 'WS01', 'S001')", psCheckNo, pcCash, pcCard, psVIPNo, psDate)
        Sql("INSERT INTO ORDERH (OPDate, OrderPID, OrderDate, AreaNo, TblNo, TblName, OrderAmt, CheckNo, BillTime, CustTotal, POSID) " &
            "VALUES (CAST(@p1 AS date), @p0, current_date, 1, 1, 'A1', 0, @p0, '12:00', 2, 'WS01')", psCheckNo, psDate)
        Sql("INSERT INTO ORDERI (OPDate, OrderPID, OrderDate, TblName, TypeNo, ListNo, ItemName, Qty, RefCheckNo, POSID) " &
            "VALUES (CAST(@p1 AS date), @p0, current_date, 'A1', 1, 1, '牛肉麵', 1, @p0, 'WS01')", psCheckNo, psDate)
    End Sub

    ' A new day-end window (its start shows the trial-licence notice, answered here).
    Private Shared Function OpenAP209() As fmAP209
        Answers("frmMsg.cmdOK")
        Dim loFm As New fmAP209
        loFm.Show()
        Return loFm
    End Function

    <Fact>
    Public Sub NoLicenceRunsInTrialModeAndTheCloudRefuses()
        TestEnv.Start()
        Dim lsTrial As String = GetSetting("AP7", "AP7CID", "NONO", "")
        Dim lsMsg As String = ""
        Dim ldStart As Date = Now
        Try
            Answers("frmMsg.cmdOK")
            Assert.True(CheckAP7Auth(gsAP7CID, lsMsg))
            Assert.StartsWith("授權使用期限還有:", mlsShown.Last())
            Assert.InRange(CDate(GetSetting("AP7", "AP7CID", "NONO", "")), Date.Today, Date.Today.AddDays(10))
            Assert.Contains(LoggedSince("AP7Cloud", ldStart), Function(l) l.Contains("-> [AP7SCUST_CHK01NOT LICENSED"))

            SaveSetting("AP7", "AP7CID", "NONO", FormatFS(Date.Today.AddDays(-1), gCalendar))
            Answers("frmMsg.cmdOK")
            Assert.False(CheckAP7Auth(gsAP7CID, lsMsg))
            Assert.Contains("授權使用期限結束", mlsShown.Last())
        Finally
            SaveSetting("AP7", "AP7CID", "NONO", lsTrial)
        End Try
    End Sub

    <Fact>
    Public Sub WriteM_CheckTotalsTheDaysBillsAndKeepsTheWeatherCode()
        TestEnv.Start()
        AddBill("WM1", 300, 0, "", "2003/04/01")
        AddBill("WM2", 0, 500, "", "2003/04/01")
        AddBill("WM3", 70, 0, "", "2003/04/01")
        Sql("UPDATE OCHECK SET DelMark = 'X' WHERE CheckNo = 'WM3'")
        Using loFm = OpenAP209()
            Assert.True(loFm.WriteM_Check("2003/04/01", "2"))
            Assert.Equal("4|800.0000|300.0000|500.0000|2", Value("SELECT CustTotal || '|' || OrderAmt || '|' || CashAmt || '|' || CardAmt || '|' || Remark FROM M_CHECK WHERE OPDate = '2003-04-01'"))
            ' AP220 rebuilds the day after moving a bill away, without a weather code
            Sql("UPDATE OCHECK SET OPDate = '2003-04-02' WHERE CheckNo = 'WM1'")
            Assert.True(loFm.WriteM_Check("2003/04/01", ""))
            Assert.Equal("1|500.0000|2", Value("SELECT count(*) || '|' || max(OrderAmt) || '|' || max(Remark) FROM M_CHECK WHERE OPDate = '2003-04-01'"))
        End Using
    End Sub

    <Fact>
    Public Sub CloseStopsOnOpenOrdersOnAMissingCashCountAndOnADayWithNothingToClose()
        TestEnv.Start()
        Dim lsDay As String = Value("SELECT ParamValue FROM xxPARAM WHERE ParamID = 'OPDate'")
        For Each lsTable As String In {"OCHECK", "ORDERH", "ORDERI", "INVOICE"}
            Sql("DELETE FROM " & lsTable & " WHERE OPDate IS NULL")
        Next
        Using loFm = OpenAP209()
            Assert.Equal(gOPDate & "|0|0", loFm.txtOpDate.Text & "|" & loFm.txtOCheckCount.Text & "|" & loFm.txtOrderHCount.Text)
            Answers("frmMsg.cmdOK")
            loFm.cmdExec.PerformClick()
            Assert.StartsWith("沒有交易資料, 無法進行日結!", mlsShown.Last())
        End Using

        goFC.SetParamValue("DRPrintCashCount", "Y")
        Sql("INSERT INTO ORDERH (OrderPID, OrderDate, AreaNo, TblNo, TblName, OrderAmt) VALUES ('OPEN1', current_date, 1, 2, 'A2', 100)")
        Try
            Using loFm = OpenAP209()
                Assert.Equal("1", loFm.txtOrderHCount.Text)
                Answers("frmSure.cmdNo")
                loFm.cmdExec.PerformClick()
                Assert.Equal("還有1張點單未結帳!" & vbCrLf & "要繼續作業嗎?", mlsShown.Last())
                Answers("frmSure.cmdYes", "frmMsg.cmdOK")
                loFm.cmdExec.PerformClick()
                Assert.Equal("必需先輸入點鈔金額", mlsShown.Last())
                Assert.True(loFm.cmdExec.Visible And loFm.Enabled)
            End Using
            Assert.Equal(lsDay, Value("SELECT ParamValue FROM xxPARAM WHERE ParamID = 'OPDate'"))
            Assert.Equal("", Value("SELECT OPDate FROM ORDERH WHERE OrderPID = 'OPEN1'"))
        Finally
            Sql("DELETE FROM ORDERH WHERE OrderPID = 'OPEN1'; DELETE FROM xxPARAM WHERE ParamID = 'DRPrintCashCount'")
        End Try
    End Sub

    <Fact>
    Public Sub ErrorFileViewerTellsWhenThereIsNone()
        TestEnv.Start()
        Dim lsErr As String = gERRFile
        Using loFm = OpenAP209()
            gERRFile = App.Path & "/../LOG/none.ERR"
            GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(loFm.lblMode, {EventArgs.Empty})
            Assert.Equal("沒找到檔案:" & gERRFile, loFm.lblMsg.Text)
        End Using
        gERRFile = lsErr
    End Sub

    <Fact>
    Public Sub CashCountIsAddedUpAndItsSheetPrinted()
        TestEnv.Start()
        Dim ldStart As Date = Now
        Using loFm = OpenAP209()
            loFm.tabPage.SelectedIndex = 2
            Answers("frmNumKey.3+cmdOK", "frmNumKey.4+cmdOK", "frmVSPBlank.cmdPrint+cmdExit")
            loFm.cmdCount1.PerformClick()
            loFm.cmdCount9.PerformClick()
            Assert.Equal("3,000|3,004", loFm.txtAmt1.Text & "|" & loFm.txtCashTotal.Text)
            loFm.cmdCashList.PerformClick()
        End Using
        Dim lsSheet As String = Directory.GetFiles(Environment.GetEnvironmentVariable("AP7_PRINT_DIR")) _
            .Where(Function(f) File.GetLastWriteTime(f) >= ldStart.AddSeconds(-1)).Select(Function(f) File.ReadAllText(f)) _
            .Single(Function(t) t.Contains("點鈔表"))
        Assert.Contains("3,004", lsSheet)
    End Sub

    ''' <summary>
    ''' Runs the close as a user runs AP209 (weather code 2 picked if any, every question answered yes,
    ''' the report's preview printed), in a second run of this test program, as the close ends the
    ''' program; answers True when it ran to that end. psOut gets the texts the close showed.
    ''' </summary>
    Private Shared Function RunClose(ByVal psTest As String, ByRef psOut As String) As Boolean
        Dim lsOut As New Text.StringBuilder
        Dim loKeep As DataReceivedEventHandler = Sub(s, e)
                                                     SyncLock lsOut
                                                         lsOut.AppendLine(e.Data)
                                                     End SyncLock
                                                 End Sub
        Dim loRun As New Process
        loRun.StartInfo = New ProcessStartInfo("mono", """" & Environment.GetCommandLineArgs()(0) & """ """ & GetType(DayEndTests).Assembly.Location &
                                               """ -noshadow -parallel none -noautoreporters -method AP220.Tests.DayEndTests." & psTest) _
            With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        loRun.StartInfo.EnvironmentVariables("AP7_DAYEND_CLOSE") = "1"
        AddHandler loRun.OutputDataReceived, loKeep
        AddHandler loRun.ErrorDataReceived, loKeep
        loRun.Start()
        loRun.BeginOutputReadLine()
        loRun.BeginErrorReadLine()
        If Not loRun.WaitForExit(300000) Then loRun.Kill()
        loRun.WaitForExit()
        psOut = Replace(lsOut.ToString(), vbCrLf, vbLf)
        Return loRun.ExitCode = 0
    End Function

    ''' <summary>The close in the second run (AP7_DAYEND_CLOSE=1): True when this is that run.</summary>
    Private Shared Function CloseHere() As Boolean
        If Environment.GetEnvironmentVariable("AP7_DAYEND_CLOSE") <> "1" Then Return False
        TestEnv.Start("AP209")
        Answers()
        Dim loFm As fmAP209 = Global.AP220.My.MyProject.Forms.fmAP209
        loFm.Show()
        If loFm.fgDWCode.Rows > 2 Then loFm.fgDWCode.Row = 2
        loFm.cmdExec.PerformClick()
        Throw New Exception("the close stopped before its end")
    End Function

    ''' <summary>Sets the parameters psParams, each "ID=value".</summary>
    Private Shared Sub SetParams(ByVal ParamArray psParams() As String)
        For Each lsParam As String In psParams
            goFC.SetParamValue(Split(lsParam, "=")(0), Split(lsParam, "=")(1))
        Next
    End Sub

    ''' <summary>
    ''' A day with two bills closed: CustApp SELLAVIA (card terminal settlement), e-invoices on
    ''' (InvPost DU), member points (1 a 100), shifts set by the close, a price-change file for the
    ''' next day, the upload to the FTP server and to the second host (its download folder).
    ''' </summary>
    <Fact>
    Public Sub CloseStampsTheDayWritesTotalsExportsPrintsUploadsAndMovesTheDate()
        If CloseHere() Then Return
        TestEnv.Start()
        Dim lsRun As String = Directory.GetCurrentDirectory()
        Dim lsDat As String = App.Path & "/../DAT/"
        Dim lsDay As String = Value("SELECT ParamValue FROM xxPARAM WHERE ParamID = 'OPDate'")
        Dim lsEDC As String = GetSetting("AP7", "IP", "EDC_Type", "")
        Dim ldStart As Date = Now
        Dim lsShown As String = ""
        For Each lsTable As String In {"OCHECK", "ORDERH", "ORDERI", "INVOICE"}
            Sql("DELETE FROM " & lsTable & " WHERE OPDate IS NULL")
        Next
        ' what an earlier close left: its backups, and its uploads in the FTP folder (kept across checkouts)
        For Each lsDir As String In {"/C:/BK35_SD/PO", "/C:/BK35_SD/IDMENU"}
            If Directory.Exists(lsRun & lsDir) Then Directory.Delete(lsRun & lsDir, True)
        Next
        For Each lsFile As String In Directory.GetFiles(lsRun & "/ftp", "*", SearchOption.AllDirectories)
            File.Delete(lsFile)
        Next
        AddBill("DE1", 300, 0)
        AddBill("DE2", 0, 500, "DEV1")
        Sql("INSERT INTO Cust (CustNo, CustName) VALUES ('DEV1', '王小明')")
        ' customers changed since the last export go out; the invoice backup of 120 days before goes
        SaveSetting("AP7", "AP209", "DDCustLastDate", "2003/05/01")
        Sql("INSERT INTO Cust (CustNo, CustName, FileDate, UpdDate) VALUES ('DEV2', '李小華', '2003-05-05', '2003-05-05')")
        File.WriteAllText(lsRun & "/C:/BK35_SD/InvD20030109_S001.txt", "")
        Sql("INSERT INTO xxCODE (CodeType, Code, Dscp) VALUES ('DWCode', '1', '晴'), ('DWCode', '2', '雨') ON CONFLICT DO NOTHING")
        Sql("INSERT INTO TBLAREA (AreaNo, AreaName) VALUES (9, '露台')")
        Sql("INSERT INTO SHIFT (ShiftID, ShiftName, TimeB, TimeE) VALUES ('7', '早班', '06:00', '14:59'), ('8', '晚班', '15:00', '05:59')")
        Sql("INSERT INTO MENUTYPE (TypeNo, TypeName) VALUES (91, '飯類')")
        Sql("INSERT INTO MENUITEM (TypeNo, ItemNo, ItemName, Price1) VALUES (91, 1, '滷肉飯', 50)")
        Sql("INSERT INTO PO_H (OrderNo, OrderDate, OrderType, Status) VALUES ('DEPO1', @p0, '2', 'A')", CDate(CLOSE_DAY))
        Dim lsRNo As String = Value("SELECT RNo FROM MENUITEM WHERE ItemName = '滷肉飯'")
        File.WriteAllText(lsDat & "PC20030510.TXT", "TypeNo,ItemNo,ItemName,ItemType,Price1,Price2,Price3,KPtype,OpenCode,ItemCode,Remark,CtrlFlag,AvailTime" & vbCrLf &
                          "91,1,滷肉飯,碗,60,0,0,A,,,,," & vbCrLf & "91,1,雞肉飯,碗,55,0,0,A,,,,," & vbCrLf, New Text.UTF8Encoding(False))
        SetParams("OPDate=" & CLOSE_DAY, "HolidayCheck=Y", "VIPPointRate=100", "CustApp=SELLAVIA", "DailyAutoShift=Y")
        SaveSetting("AP7", "IP", "EDC_Type", "台新400")
        SaveSetting("BK3", "SYS", "InvE", "Y")
        SaveSetting("BK3", "BKSendBHQ", "chkSendHostIP2", "Y")
        For Each lsKey As String In {"FtpHostIP", "FtpUserName", "FtpPassword"}
            SaveSetting("BKSENDBHQ", "FTP2", lsKey, GetSetting("BKSENDBHQ", "FTP", lsKey, ""))
        Next
        SaveSetting("BKSENDBHQ", "FTP2", "SendDir", "download")
        Try
            Assert.True(RunClose("CloseStampsTheDayWritesTotalsExportsPrintsUploadsAndMovesTheDate", lsShown), lsShown)
            Assert.Contains("日結作業完成" & vbLf & "設定新營業日期:2003/05/10", lsShown)
            Assert.DoesNotContain("結帳清機失敗", lsShown)

            ' the day stamped and the date moved on, Saturday is a holiday, the 8 cm choice kept
            Assert.Equal("2|2|2", Value("SELECT (SELECT count(*) FROM OCHECK WHERE OPDate = '2003-05-09') || '|' || (SELECT count(*) FROM ORDERH WHERE OPDate = '2003-05-09') || '|' || (SELECT count(*) FROM ORDERI WHERE OPDate = '2003-05-09')"))
            Assert.Equal("2003/05/10|Y", Value("SELECT ParamValue FROM xxPARAM WHERE ParamID = 'OPDate'") & "|" & Value("SELECT ParamValue FROM xxPARAM WHERE ParamID = 'HolidayN'"))
            Assert.Equal("N", GetSetting("AP7", "AP209", "TM88form", ""))
            ' day totals with the weather code, the bills' shift
            Assert.Equal("4|800.0000|300.0000|500.0000|2", Value("SELECT CustTotal || '|' || OrderAmt || '|' || CashAmt || '|' || CardAmt || '|' || Remark FROM M_CHECK WHERE OPDate = '2003-05-09'"))
            Assert.Equal("7", Value("SELECT ShiftID FROM OCHECK WHERE CheckNo = 'DE1'"))
            ' the day file uploaded and moved to LOG, the customer file uploaded, both hosts; backups
            Dim lsDD As String = File.ReadAllText(App.Path & "/../LOG/DD20030509_S001.TXT")
            Assert.Contains("TABLECSV_M_CHECK", lsDD)
            Assert.Contains("'DE2'", lsDD)
            Assert.Equal(lsDD, File.ReadAllText(lsRun & "/ftp/upload/DD20030509_S001.TXT"))
            Assert.Equal(lsDD, File.ReadAllText(lsRun & "/ftp/download/DD20030509_S001.TXT"))
            Assert.Contains("DEV1", File.ReadAllText(lsRun & "/ftp/upload/DDCD030509_S001.TXT"))
            Assert.Contains("DEV2", File.ReadAllText(lsRun & "/ftp/upload/DDCD030509_S001.TXT"))
            Assert.False(File.Exists(lsRun & "/C:/BK35_SD/InvD20030109_S001.txt"))
            Assert.Contains("露台", File.ReadAllText(lsRun & "/ftp/download/DDMenu_S001.TXT"))
            Assert.False(File.Exists(lsDat & "DD20030509_S001.TXT"))
            Assert.True(File.Exists(lsRun & "/C:/BK35_SD/DD20030509_S001.TXT"))
            Assert.Contains("FtpHostIP", File.ReadAllText(lsRun & "/C:/BK35_SD/Reg_" & My.Computer.Name & ".TXT", Text.Encoding.Unicode))
            Assert.True(File.Exists(lsRun & "/C:/BK35_SD/PO/PODEPO1_S001.txt"))
            Assert.True(File.Exists(lsRun & "/C:/BK35_SD/IDMENU/ID_APSYS.TXT"))
            Assert.DoesNotContain(Directory.GetDirectories(lsRun), Function(d) d.Contains("\"))
            ' the price-change file: one item re-priced in place, one added after the last number
            Assert.Equal(lsRNo & "|60.0000", Value("SELECT RNo || '|' || Price1 FROM MENUITEM WHERE ItemName = '滷肉飯'"))
            Assert.Equal("2", Value("SELECT ItemNo FROM MENUITEM WHERE ItemName = '雞肉飯'"))
            Assert.True(File.Exists(lsDat & "PC20030510_OK.TXT"))
            ' member points, the day's report printed, InvPost, card terminal, ddpost
            Assert.Equal("5", Value("SELECT TPoint FROM Cust WHERE CustNo = 'DEV1'"))
            Assert.Contains(Directory.GetFiles(Environment.GetEnvironmentVariable("AP7_PRINT_DIR")) _
                .Where(Function(f) File.GetLastWriteTime(f) >= ldStart.AddSeconds(-1)).Select(Function(f) File.ReadAllText(f)),
                Function(t) t.Contains("營業日報表") AndAlso t.Contains("營業日: 2003/05/09"))
            Assert.Contains(LoggedSince("InvPost", ldStart), Function(l) l.Contains(vbTab & "DU"))
            Assert.StartsWith("5003", File.ReadAllText(lsRun & "/C:/ECR/In.dat"))
            Assert.Contains(vbTab & "2003-05-09", LoggedSince("ddpost", ldStart).Last())
        Finally
            For Each lsParam As String In {"HolidayCheck", "HolidayN", "VIPPointRate", "CustApp", "DailyAutoShift"}
                Sql("DELETE FROM xxPARAM WHERE ParamID = @p0", lsParam)
            Next
            SetParams("OPDate=" & lsDay, "UseInvE=N")
            Sql("DELETE FROM SHIFT WHERE ShiftID IN ('7', '8'); DELETE FROM TBLAREA WHERE AreaNo = 9; DELETE FROM PO_H WHERE OrderNo = 'DEPO1'")
            SaveSetting("AP7", "IP", "EDC_Type", lsEDC)
            SaveSetting("BK3", "SYS", "InvE", "")
            SaveSetting("BK3", "BKSendBHQ", "chkSendHostIP2", "")
            For Each lsFile As String In {"PC20030510.TXT", "PC20030510_OK.TXT", "DDMenu_S001.TXT", "PODEPO1_S001.txt"}
                File.Delete(lsDat & lsFile)
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Carry mode (DailyNoClear): the billed order closes with its bill, the open order stays open
    ''' and is renumbered under the next day; without silent FTP the upload goes to APSendHQ.exe.
    ''' </summary>
    <Fact>
    Public Sub CarryModeKeepsOpenOrdersForTheNextDayAndAPSendHQUploads()
        If CloseHere() Then Return
        TestEnv.Start()
        Dim lsDay As String = Value("SELECT ParamValue FROM xxPARAM WHERE ParamID = 'OPDate'")
        Dim ldStart As Date = Now
        Dim lsShown As String = ""
        For Each lsTable As String In {"OCHECK", "ORDERH", "ORDERI", "INVOICE"}
            Sql("DELETE FROM " & lsTable & " WHERE OPDate IS NULL")
        Next
        AddBill("DN1", 200, 0)
        Sql("INSERT INTO ORDERH (OrderPID, OrderDate, AreaNo, TblNo, TblName, OrderAmt) VALUES ('C4-9', '2003-06-02', 3, 4, 'C4', 150)")
        Sql("INSERT INTO ORDERI (OrderPID, OrderDate, TblName, TypeNo, ListNo, ItemName, Qty, Amt) VALUES ('C4-9', '2003-06-02', 'C4', 1, 1, '水餃', 1, 150)")
        SetParams("OPDate=2003/06/02", "DailyNoClear=Y")
        SaveSetting("BK3", "BKSendBHQ", "chkAutoSilentSend", "")
        Try
            Assert.True(RunClose("CarryModeKeepsOpenOrdersForTheNextDayAndAPSendHQUploads", lsShown), lsShown)
            Assert.DoesNotContain("點單未結帳", lsShown)
            Assert.Equal("1|1|1", Value("SELECT (SELECT count(*) FROM OCHECK WHERE OPDate = '2003-06-02') || '|' || (SELECT count(*) FROM ORDERH WHERE OPDate = '2003-06-02') || '|' || (SELECT count(*) FROM ORDERI WHERE OPDate = '2003-06-02')"))
            Assert.Equal("C4-1|2003-06-03|C4-1|2003-06-03", Value("SELECT h.OrderPID || '|' || h.OrderDate || '|' || i.OrderPID || '|' || i.OrderDate FROM ORDERH h, ORDERI i WHERE h.TblName = 'C4' AND i.TblName = 'C4' AND h.OPDate IS NULL AND i.OPDate IS NULL"))
            Assert.Equal("2003/06/03", Value("SELECT ParamValue FROM xxPARAM WHERE ParamID = 'OPDate'"))
            Assert.NotEmpty(LoggedSince("APSendHQ", ldStart))
        Finally
            Sql("DELETE FROM ORDERH WHERE TblName = 'C4'; DELETE FROM ORDERI WHERE TblName = 'C4'; DELETE FROM xxPARAM WHERE ParamID = 'DailyNoClear'")
            SetParams("OPDate=" & lsDay)
            SaveSetting("BK3", "BKSendBHQ", "chkAutoSilentSend", "Y")
            File.Delete(App.Path & "/../DAT/DDMenu_S001.TXT")
        End Try
    End Sub

    ''' <summary>
    ''' DORRALIO with e-invoices: the voided invoice of this POS goes to InvE_Dir\Void for InvPost
    ''' DU before the close, and after the upload the menu the head office left for the next day
    ''' (SS file in the FTP download folder) is loaded.
    ''' </summary>
    <Fact>
    Public Sub DorralioSendsVoidedInvoicesAndLoadsTheHeadOfficeMenu()
        If CloseHere() Then Return
        TestEnv.Start()
        Dim lsRun As String = Directory.GetCurrentDirectory()
        Dim lsDay As String = Value("SELECT ParamValue FROM xxPARAM WHERE ParamID = 'OPDate'")
        Dim lsInvDir As String = GetSetting("BK3", "IP", "InvE_Dir", "")
        Dim ldStart As Date = Now
        Dim lsShown As String = ""
        For Each lsTable As String In {"OCHECK", "ORDERH", "ORDERI", "INVOICE"}
            Sql("DELETE FROM " & lsTable & " WHERE OPDate IS NULL")
        Next
        AddBill("DR1", 100, 0)
        Sql("INSERT INTO INVOICE (CheckNo, InvDate, InvNo, DelMark, POSID) VALUES ('DR1', '2003-07-01', 'DR00000001', 'X', 'WS01')")
        Directory.CreateDirectory(lsRun & "/C:/InvE/Void")
        ' a table the head office sends with no rows, before the menu types
        File.WriteAllText(lsRun & "/ftp/download/SS20030702_S001.TXT", "TABLECSV_MENUNOTE" & vbCrLf & "ItemNote,TypeNo" & vbCrLf &
                          "TABLECSV_MENUTYPE" & vbCrLf & "TypeNo,TypeName" & vbCrLf & "92,'麵類'" & vbCrLf)
        SetParams("OPDate=2003/07/01", "CustApp=DORRALIO")
        SaveSetting("BK3", "SYS", "InvE", "Y")
        SaveSetting("BK3", "IP", "InvE_Dir", "C:\InvE")
        Try
            Assert.True(RunClose("DorralioSendsVoidedInvoicesAndLoadsTheHeadOfficeMenu", lsShown), lsShown)
            Assert.Contains(LoggedSince("InvPost", ldStart), Function(l) l.Contains("sent Void/DR00000001.TXT 2003/07/01,"))
            Assert.Equal("麵類", Value("SELECT TypeName FROM MENUTYPE WHERE TypeNo = 92"))
            Assert.True(File.Exists(App.Path & "/../DAT/SS20030702_S001_OK.TXT"))
        Finally
            Sql("DELETE FROM xxPARAM WHERE ParamID = 'CustApp'")
            SetParams("OPDate=" & lsDay, "UseInvE=N")
            SaveSetting("BK3", "SYS", "InvE", "")
            SaveSetting("BK3", "IP", "InvE_Dir", lsInvDir)
            For Each lsFile As String In {"SS20030702_S001_OK.TXT", "SS20030702_S001.TXT", "DDMenu_S001.TXT"}
                File.Delete(App.Path & "/../DAT/" & lsFile)
            Next
        End Try
    End Sub

End Class
