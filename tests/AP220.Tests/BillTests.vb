Imports AP220
Imports System.IO

''' <summary>
''' fmAP220's jobs on bills, table orders, day totals, order lines and rights, run
''' through the form's own buttons and grids. Each test works on business dates of its own.
''' </summary>
Public Class BillTests
    Implements IDisposable

#Region "helpers"
    ' What the answered (or stray) modal windows showed: form name | their labels | grid=rows ...
    Private Shared mvSeen As New List(Of String)
    Private Shared mvAnswer As Timer
    Private Shared mvWatch As Timer
    Private Shared mvShownSince As New Dictionary(Of Form, Date)

    ' A paid bill with one table order and one line (牛肉麵) on psDate; Nothing = today's bill not
    ' yet closed by the day-end (OPDate Null).
    Private Shared Sub AddBill(ByVal psCheckNo As String, ByVal psDate As String, ByVal pcAmt As Decimal)
        TestEnv.Start()
        Sql("DELETE FROM OCHECK WHERE CheckNo = @p0; DELETE FROM ORDERH WHERE CheckNo = @p0; DELETE FROM ORDERI WHERE RefCheckNo = @p0; DELETE FROM INVOICE WHERE CheckNo = @p0", psCheckNo)
        Sql("INSERT INTO OCHECK (OPDate, CheckDate, CheckNo, BillTime, OrderAmt, CheckAmt, CashAmt, CustTotal, POSID, UserID, StoreID) " &
            "VALUES (CAST(@p0 AS date), CAST(COALESCE(@p0, @p3) AS date), @p1, '12:00', @p2, @p2, @p2, 2, 'WS01', 'admin', 'S001')", psDate, psCheckNo, pcAmt, gOPDate)
        Sql("INSERT INTO ORDERH (OPDate, OrderPID, OrderDate, AreaNo, TblNo, TblName, OrderAmt, CheckNo, BillTime, CustTotal, POSID) " &
            "VALUES (CAST(@p0 AS date), @p1, CAST(COALESCE(@p0, @p3) AS date), 1, 1, 'A1', @p2, @p1, '12:00', 2, 'WS01')", psDate, psCheckNo, pcAmt, gOPDate)
        Sql("INSERT INTO ORDERI (OPDate, OrderPID, OrderDate, OrderTime, TblName, TypeNo, ListNo, ItemName, Price, Qty, Amt, RefCheckNo, POSID) " &
            "VALUES (CAST(@p0 AS date), @p1, CAST(COALESCE(@p0, @p3) AS date), '11:50', 'A1', 1, 1, '牛肉麵', @p2, 1, @p2, @p1, 'WS01')", psDate, psCheckNo, pcAmt, gOPDate)
    End Sub

    ' Drops bills (with their orders and lines) left open on the business date, which other tests'
    ' day-end would close.
    Private Shared Sub DropBills(ByVal ParamArray psCheckNos() As String)
        For Each lsNo As String In psCheckNos
            Sql("DELETE FROM OCHECK WHERE CheckNo = @p0; DELETE FROM ORDERH WHERE CheckNo = @p0 OR OrderPID = @p0; DELETE FROM ORDERI WHERE RefCheckNo = @p0 OR OrderPID = @p0", lsNo)
        Next
    End Sub

    ' A new main window on psDate showing tab piTab, as a user picks the date and the tab.
    Private Shared Function OpenTab(ByVal psDate As String, ByVal piTab As Integer) As fmAP220
        TestEnv.Start()
        StartWatch()
        Dim loFm As New fmAP220
        loFm.Show()
        loFm.txtProcDate.Text = psDate
        loFm.TabPage.SelectedIndex = piTab
        Return loFm
    End Function

    Private Shared Sub PickRow(ByVal pFG As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic, ByVal psText As String, ByVal piCol As Integer)
        pFG.Row = pFG.FindRow(psText, 1, piCol)
        Assert.True(pFG.Row > 0, psText & " is not in the grid")
    End Sub

    Private Shared Function Value(ByVal psSQL As String, ByVal ParamArray pvValues() As Object) As String
        Dim loRS As FitsRS = Sql(psSQL, pvValues)
        Return If(loRS.EOF, Nothing, loRS(0))
    End Function

    Private Shared Sub DoubleClick(ByVal pControl As Control)
        GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(pControl, New Object() {EventArgs.Empty})
    End Sub

    ' A past business date of this test's own: day piDay of the year 2020 + piYear, in the month
    ' of the business date when pbThisMonth (the void code compares months).
    Private Shared Function Day(ByVal piYear As Integer, ByVal piDay As Integer, Optional ByVal pbThisMonth As Boolean = False) As String
        TestEnv.Start()
        Return Format(DateSerial(2000 + piYear, If(pbThisMonth, Month(CDate(gOPDate)), 3), piDay), "yyyy/MM/dd")
    End Function

    Private Shared Function Dat(ByVal psName As String) As String
        Return Path.Combine(App.Path, "..", "DAT", psName)
    End Function

    Private Shared Function Shown(ByVal psForm As String) As String
        Return mvSeen.FindLast(Function(s) s.StartsWith(psForm & "|"))
    End Function

    Private Shared Sub Snap(ByVal pForm As Form)
        Dim lsText As String = "", lsGrids As String = ""
        Dim loStack As New Stack(Of Control)({pForm})
        Do While loStack.Count > 0
            Dim loCtl As Control = loStack.Pop()
            If TypeOf loCtl Is Label Then lsText &= loCtl.Text & " "
            If TypeOf loCtl Is C1.Win.C1FlexGrid.Classic.C1FlexGridClassic Then lsGrids &= "|" & loCtl.Name & "=" & CType(loCtl, C1.Win.C1FlexGrid.Classic.C1FlexGridClassic).Rows
            For Each loChild As Control In loCtl.Controls
                loStack.Push(loChild)
            Next
        Loop
        mvSeen.Add(FormName(pForm) & "|" & lsText & lsGrids)
    End Sub

    Private Shared Function FormName(ByVal pForm As Form) As String
        Return If(pForm.Name <> "", pForm.Name, pForm.GetType().Name)
    End Function

    ''' <summary>
    ''' Answers the modal windows in turn, each step "form.button" with an optional "=text" (typed
    ''' into the window's txtInput, or the date of a frmDate) or "#code" (the row of the window's
    ''' grid with that first column). The button is named, or captioned (Mono's file dialog). A
    ''' step waits until the window of the step before has closed; steps left over are dropped by
    ''' the next call.
    ''' </summary>
    Private Shared Sub Answers(ByVal ParamArray psSteps() As String)
        Dim liStep As Integer = 0
        Dim loLast As Form = Nothing
        If mvAnswer IsNot Nothing Then mvAnswer.Stop()
        mvAnswer = New Timer With {.Interval = 100}
        Dim loTimer As Timer = mvAnswer
        AddHandler loTimer.Tick,
            Sub()
                If loLast IsNot Nothing AndAlso loLast.Visible AndAlso loLast.DialogResult <> DialogResult.None Then Return
                Dim lsStep As String = psSteps(liStep)
                Dim lsArg As String = Nothing, lsCode As String = Nothing
                If lsStep.Contains("=") Then lsArg = lsStep.Substring(lsStep.IndexOf("=") + 1) : lsStep = lsStep.Remove(lsStep.IndexOf("="))
                If lsStep.Contains("#") Then lsCode = lsStep.Substring(lsStep.IndexOf("#") + 1) : lsStep = lsStep.Remove(lsStep.IndexOf("#"))
                Dim lsName() As String = lsStep.Split("."c)
                Dim loForm As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) FormName(f) = lsName(0) AndAlso f.Visible)
                If loForm Is Nothing Then Return
                Dim loAll As Control() = loForm.Controls.Find(lsName(1), True)
                Dim loButton As Button = If(loAll.Length > 0, CType(loAll(0), Button), FindButton(loForm, lsName(1)))
                If lsArg IsNot Nothing Then
                    If TypeOf loForm Is frmDate Then CType(loForm, frmDate).calDate.SetDate(CDate(lsArg)) Else loForm.Controls.Find("txtInput", True)(0).Text = lsArg
                End If
                If lsCode IsNot Nothing Then
                    Dim loGrid = loForm.Controls.OfType(Of C1.Win.C1FlexGrid.Classic.C1FlexGridClassic)().First()
                    loGrid.Row = loGrid.FindRow(lsCode, 1, 0)
                End If
                Snap(loForm)
                loLast = loForm
                liStep += 1
                If liStep > UBound(psSteps) Then loTimer.Stop()
                loButton.PerformClick()
            End Sub
        loTimer.Start()
    End Sub

    Private Shared Function FindButton(ByVal pParent As Control, ByVal psText As String) As Button
        For Each loCtl As Control In pParent.Controls
            If TypeOf loCtl Is Button AndAlso loCtl.Text.Replace("&", "") = psText Then Return CType(loCtl, Button)
            Dim loFound As Button = FindButton(loCtl, psText)
            If loFound IsNot Nothing Then Return loFound
        Next
        Return Nothing
    End Function

    ' A modal window nobody answers within 20 s is noted (as "stray|...") and cancelled, so that a
    ' test fails instead of hanging the run.
    Private Shared Sub StartWatch()
        If mvWatch IsNot Nothing Then Return
        mvWatch = New Timer With {.Interval = 1000}
        AddHandler mvWatch.Tick,
            Sub()
                For Each loForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If Not (loForm.Visible AndAlso loForm.Modal) Then mvShownSince.Remove(loForm) : Continue For
                    If Not mvShownSince.ContainsKey(loForm) Then mvShownSince(loForm) = Now
                    If Now.Subtract(mvShownSince(loForm)).TotalSeconds > 20 Then
                        mvSeen.Add("stray|" & FormName(loForm))
                        Snap(loForm)
                        loForm.DialogResult = DialogResult.Cancel
                        loForm.Hide()
                    End If
                Next
            End Sub
        mvWatch.Start()
    End Sub

    ' After each test: no answer or watch left running into the next one.
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each loTimer As Timer In {mvAnswer, mvWatch}
            If loTimer IsNot Nothing Then loTimer.Stop()
        Next
        mvAnswer = Nothing
        mvWatch = Nothing
    End Sub
#End Region

    <Fact>
    Public Sub CalendarPicksTheDateAndALockedPeriodKeepsTheDayTab()
        Dim ldPrev As Date
        Using loFm = OpenTab(gOPDate, 0)
            loFm.cmdPrev.PerformClick()
            loFm.pnlCalendar.Controls.OfType(Of Button)().First(Function(b) b.Visible AndAlso b.Text = "3").PerformClick()
            ldPrev = DateAdd("M", -1, CDate(gOPDate))
            Assert.Equal(Format(DateSerial(Year(ldPrev), Month(ldPrev), 3), "yyyy/MM/dd"), loFm.txtProcDate.Text)
        End Using
        Sql("INSERT INTO xxPARAM (ParamID, ParamName, ParamValue) VALUES ('LastDayUpdate', '', '5')")
        Try
            Answers("frmMsg.cmdOK")
            Using loFm = OpenTab(Format(DateAdd("M", -3, CDate(gOPDate)), "yyyy/MM/dd"), 1)
                Assert.Equal(0, loFm.TabPage.SelectedIndex)
                Assert.Contains("無法調整歷史帳務", Shown("frmMsg"))
                loFm.txtProcDate.Text = gOPDate
                loFm.TabPage.SelectedIndex = 1
                Assert.Equal(1, loFm.TabPage.SelectedIndex)
            End Using
        Finally
            Sql("DELETE FROM xxPARAM WHERE ParamID = 'LastDayUpdate'")
        End Try
    End Sub

    <Fact>
    Public Sub BillsOfTheDayAreListed()
        AddBill("J2A", Day(2, 2), 300)
        AddBill("J2B", Day(2, 2), 500)
        AddBill("J2C", Nothing, 100)
        Using loFm = OpenTab(Day(2, 2), 1)
            Assert.Equal(3, loFm.fg1.Rows)
            Assert.Equal("J2A", loFm.fg1(1, 3))
            Assert.Equal(500D, CDec(loFm.fg1(2, 11)))
            loFm.TabPage.SelectedIndex = 0
            loFm.txtProcDate.Text = gOPDate
            loFm.TabPage.SelectedIndex = 1
            Assert.True(loFm.fg1.FindRow("J2C", 1, 3) > 0)
        End Using
        DropBills("J2C")
    End Sub

    <Fact>
    Public Sub DoubleClickOnABillOpensItsItems()
        AddBill("J3A", Day(3, 3), 300)
        AddBill("J3B", Day(3, 3), 200)
        Using loFm = OpenTab(Day(3, 3), 1)
            Dim lsMsg As String = loFm.lblMsg.Text
            DoubleClick(loFm.fg1)
            Assert.Equal(lsMsg, loFm.lblMsg.Text)
            PickRow(loFm.fg1, "J3B", 3)
            Answers("fmQryOrder.cmdExit")
            DoubleClick(loFm.fg1)
            Assert.Contains("J3B", Shown("fmQryOrder"))
            Assert.Contains("fgOrder=2", Shown("fmQryOrder"))
        End Using
    End Sub

    <Fact>
    Public Sub GridsExportToExcelFiles()
        AddBill("J4A", Day(4, 4), 300)
        AddBill("J4B", Day(4, 4), 200)
        Sql("DELETE FROM M_CHECK WHERE OPDate = @p0; INSERT INTO M_CHECK (OPDate, CheckAmt) VALUES (@p0, 500)", Day(4, 4))
        Using loFm = OpenTab(Day(4, 4), 1)
            For Each lvCase In {Tuple.Create(1, loFm.cmdSaveOCheck, "帳單_20040304.XLS"), Tuple.Create(3, loFm.cmdSaveMCheck, "日結_200403.XLS"), Tuple.Create(6, loFm.cmdSaveOrderI, "點單明細_20040304.XLS")}
                loFm.TabPage.SelectedIndex = lvCase.Item1
                File.Delete(Dat(lvCase.Item3))
                Answers("DialogForm.Save")
                lvCase.Item2.PerformClick()
                Assert.True(File.Exists(Dat(lvCase.Item3)), lvCase.Item3 & " / " & loFm.lblMsg.Text)
                Assert.True(New FileInfo(Dat(lvCase.Item3)).Length > 0)
                File.Delete(Dat(lvCase.Item3))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub VoidBillAndItsInvoice()
        AddBill("J5A", Day(5, 5), 300)
        AddBill("J5B", Day(5, 5), 500)
        Sql("INSERT INTO INVOICE (OPDate, CheckNo, InvNo, InvAmt, InvType) VALUES (@p0, 'J5B', 'JB00000005', 500, '2')", Day(5, 5))
        Using loFm = OpenTab(Day(5, 5), 1)
            PickRow(loFm.fg1, "J5B", 3)
            Answers("frmSure.cmdYes", "frmSure.cmdYes")
            loFm.cmdDelete.PerformClick()
            Assert.Equal("X", Value("SELECT DelMark FROM OCHECK WHERE CheckNo = 'J5B'"))
            Assert.StartsWith("作廢500", Value("SELECT Remark FROM OCHECK WHERE CheckNo = 'J5B'"))
            Assert.Equal(0D, CDec(Value("SELECT Sum(Qty) FROM ORDERI WHERE RefCheckNo = 'J5B'")))
            Assert.Equal("X", Value("SELECT DelMark FROM INVOICE WHERE InvNo = 'JB00000005'"))
            Assert.Equal(0D, CDec(loFm.fg1(2, 11)))
            Assert.Equal("", Value("SELECT DelMark FROM OCHECK WHERE CheckNo = 'J5A'"))
        End Using
    End Sub

    <Fact>
    Public Sub VoidRefusesNoRowAVoidedBillAndAnUnpaidBill()
        AddBill("J5C", Day(5, 6), 100)
        AddBill("J5X", Day(5, 6), 100)
        Sql("UPDATE OCHECK SET DelMark = 'X', Remark = '作廢100' WHERE CheckNo = 'J5X'")
        AddBill("J5U", Nothing, 100)
        Sql("UPDATE OCHECK SET BillTime = '' WHERE CheckNo = 'J5U'")
        Using loFm = OpenTab(Day(5, 6), 1)
            loFm.cmdDelete.PerformClick()
            Assert.Equal("請先點選單號", loFm.lblMsg.Text)
            PickRow(loFm.fg1, "J5X", 3)
            Answers("frmMsg.cmdOK")
            loFm.cmdDelete.PerformClick()
            Assert.Contains("本帳單已經作廢了:J5X", Shown("frmMsg"))
        End Using
        Try
            Using loFm = OpenTab(gOPDate, 1)
                PickRow(loFm.fg1, "J5U", 3)
                Answers("frmMsg.cmdOK")
                loFm.cmdDelete.PerformClick()
                Assert.Contains("本帳單還沒有收款:J5U", Shown("frmMsg"))
            End Using
            Assert.Equal("", Value("SELECT DelMark FROM OCHECK WHERE CheckNo = 'J5U'"))
        Finally
            DropBills("J5U")
        End Try
    End Sub

    <Fact>
    Public Sub VoidOfAPastBillBooksReversalBillsAndRewritesTheDDFile()
        Dim lsDate As String = Day(1, 7, True)
        Dim lsDD As String = Dat("DD" & Format(CDate(lsDate), "yyyyMMdd") & "_S001.TXT")
        AddBill("J5E", lsDate, 300)
        AddBill("J5F", lsDate, 200)
        Sql("DELETE FROM OCHECK WHERE CheckNo IN ('VJ5E', 'J5ER'); DELETE FROM ORDERI WHERE RefCheckNo = 'VJ5E'")
        Sql("INSERT INTO INVOICE (OPDate, CheckNo, InvNo, InvAmt, InvType) VALUES (@p0, 'J5E', 'JE00000007', 300, '2')", lsDate)
        Sql("INSERT INTO xxPARAM (ParamID, ParamName, ParamValue) VALUES ('UseInvDisc', '', 'Y'), ('CancelR', '', 'Y')")
        Try
            File.Delete(lsDD)
            Using loFm = OpenTab(lsDate, 1)
                PickRow(loFm.fg1, "J5E", 3)
                Answers("frmSure.cmdYes", "frmSure.cmdYes")
                loFm.cmdDelete.PerformClick()
            End Using
            Assert.Equal("", Value("SELECT DelMark FROM OCHECK WHERE CheckNo = 'J5E'"))
            Assert.Equal(-300D, CDec(Value("SELECT CheckAmt FROM OCHECK WHERE CheckNo = 'VJ5E'")))
            Assert.Equal("99/98", Value("SELECT AreaNo || '/' || TblNo FROM ORDERH WHERE CheckNo = 'VJ5E'"))
            Assert.Equal(-1D, CDec(Value("SELECT Sum(Qty) FROM ORDERI WHERE RefCheckNo = 'VJ5E'")))
            Assert.Equal(0D, CDec(Value("SELECT CheckAmt FROM OCHECK WHERE CheckNo = 'J5ER'")))
            Assert.Equal("X", Value("SELECT DelMark FROM INVOICE WHERE InvNo = 'JE00000007'"))
            Assert.True(File.Exists(lsDD))
        Finally
            Sql("DELETE FROM xxPARAM WHERE ParamID IN ('UseInvDisc', 'CancelR')")
            DropBills("VJ5E", "J5ER")
            File.Delete(lsDD)
        End Try
    End Sub

    <Fact>
    Public Sub RestoreVoidedBill()
        AddBill("J6A", Day(6, 6), 300)
        AddBill("J6B", Day(6, 6), 200)
        ' a line with no remark keeps its quantity and amount for the restore
        Sql("UPDATE ORDERI SET Remark = NULL WHERE RefCheckNo = 'J6A'")
        Using loFm = OpenTab(Day(6, 6), 1)
            PickRow(loFm.fg1, "J6A", 3)
            Answers("frmSure.cmdYes")
            loFm.cmdDelete.PerformClick()
            Assert.Equal("X", Value("SELECT DelMark FROM OCHECK WHERE CheckNo = 'J6A'"))
            Answers("frmSure.cmdYes")
            loFm.cmdCheckUnVoid.PerformClick()
            Assert.Equal("", Value("SELECT DelMark FROM OCHECK WHERE CheckNo = 'J6A'"))
            Assert.Equal(300D, CDec(Value("SELECT CheckAmt FROM OCHECK WHERE CheckNo = 'J6A'")))
            Assert.Equal(300D, CDec(Value("SELECT Sum(Amt) FROM ORDERI WHERE RefCheckNo = 'J6A'")))
            Assert.Equal(300D, CDec(loFm.fg1(1, 11)))
            PickRow(loFm.fg1, "J6B", 3)
            Answers("frmMsg.cmdOK")
            loFm.cmdCheckUnVoid.PerformClick()
            Assert.Contains("本筆帳單沒有作廢, 無法復原", Shown("frmMsg"))
            ' a line whose backup is broken: nothing is restored, the bill stays voided whole
            PickRow(loFm.fg1, "J6A", 3)
            Answers("frmSure.cmdYes")
            loFm.cmdDelete.PerformClick()
            Sql("UPDATE ORDERI SET Remark = 'broken' WHERE RefCheckNo = 'J6A'")
            PickRow(loFm.fg1, "J6A", 3)
            Answers("frmSure.cmdYes", "frmMsg.cmdOK")
            loFm.cmdCheckUnVoid.PerformClick()
            Assert.Contains("OrderI備份欄位錯誤", Shown("frmMsg"))
            Assert.Equal("X|0|0", Value("SELECT c.DelMark || '|' || c.CheckAmt::int || '|' || h.OrderAmt::int FROM OCHECK c JOIN ORDERH h ON h.CheckNo = c.CheckNo WHERE c.CheckNo = 'J6A'"))
        End Using
    End Sub

    <Fact>
    Public Sub AddMissingInvoiceRecord()
        AddBill("J7A", Day(7, 7), 300)
        AddBill("J7B", Day(7, 7), 200)
        Sql("DELETE FROM INVOICE WHERE InvNo = 'CD12345678'")
        Using loFm = OpenTab(Day(7, 7), 1)
            PickRow(loFm.fg1, "J7A", 3)
            Answers("frmANumKey.cmdOK=CD1234567")
            loFm.cmdGenInvoice.PerformClick()
            Assert.Equal("發票號碼必須為10碼", loFm.lblMsg.Text)
            Answers("frmANumKey.cmdOK=CD12345678", "frmNumKey.cmdOK=", "frmNumKey.cmdOK", "frmANumKey.cmdOK")
            loFm.cmdGenInvoice.PerformClick()
        End Using
        Assert.Equal("J7A|300|現收|2", Value("SELECT CheckNo || '|' || InvAmt::int || '|' || Remark || '|' || InvType FROM INVOICE WHERE InvNo = 'CD12345678'"))
        Assert.Equal(CDate(Day(7, 7)), CDate(Value("SELECT OPDate FROM INVOICE WHERE InvNo = 'CD12345678'")))
    End Sub

    <Fact>
    Public Sub SetMemberNumber()
        AddBill("J8A", Day(8, 8), 300)
        AddBill("J8B", Day(8, 8), 200)
        Using loFm = OpenTab(Day(8, 8), 1)
            PickRow(loFm.fg1, "J8B", 3)
            Answers("frmANumKey.cmdOK=M0008")
            loFm.cmdVIPNo.PerformClick()
            Assert.Equal("M0008", Value("SELECT VIPNo FROM OCHECK WHERE CheckNo = 'J8B'"))
            Assert.Equal("M0008", loFm.fg1(2, 14))
        End Using
    End Sub

    ' Moving bills touches fmAP209 (WriteM_Check), whose construction runs the licence check: with
    ' no key the code's own trial mode lets it through (10 days from the first run of this
    ' working folder, with a message); once the trial is over the code Ends the whole process.
    <Fact>
    Public Sub MoveBillToAnotherBusinessDate()
        Dim lsFrom As String = Day(9, 9), lsTo As String = Day(9, 10)
        Dim lsTrial As String = GetSetting("AP7", "AP7CID", "NONO", "")
        Assert.False(lsTrial <> "" AndAlso CDate(lsTrial) <= Today, "trial over: fmAP209's licence check would End the run")
        AddBill("J9A", lsFrom, 300)
        AddBill("J9B", lsFrom, 200)
        AddBill("J9F", lsFrom, 100)
        Sql("DELETE FROM M_CHECK WHERE OPDate IN (@p0, @p1)", lsFrom, lsTo)
        Try
            Using loFm = OpenTab(lsFrom, 1)
                loFm.cmdUpdateOPDate.PerformClick()
                Assert.Equal("沒有選擇帳單", loFm.lblMsg.Text)
                ' a bill whose move fails stays on its day, and the next move still works
                Sql("CREATE FUNCTION j9_refuse() RETURNS trigger LANGUAGE plpgsql AS 'BEGIN RAISE EXCEPTION ''refused''; END'; " &
                    "CREATE TRIGGER j9_refuse BEFORE UPDATE ON ORDERI FOR EACH ROW WHEN (OLD.RefCheckNo = 'J9F') EXECUTE FUNCTION j9_refuse()")
                Try
                    PickRow(loFm.fg1, "J9F", 3)
                    Answers("frmSure.cmdYes", "frmDate.cmdOK=" & lsTo, "frmMsg.cmdOK")
                    loFm.cmdUpdateOPDate.PerformClick()
                Finally
                    Sql("DROP TRIGGER j9_refuse ON ORDERI; DROP FUNCTION j9_refuse()")
                End Try
                Assert.Contains("refused", Shown("frmMsg"))
                Assert.Equal(CDate(lsFrom), CDate(Value("SELECT OPDate FROM OCHECK WHERE CheckNo = 'J9F'")))
                DropBills("J9F")
                PickRow(loFm.fg1, "J9A", 3)
                Answers("frmSure.cmdYes", "frmDate.cmdOK=" & lsTo, "frmMsg.cmdOK", "frmMsg.cmdOK")
                loFm.cmdUpdateOPDate.PerformClick()
            End Using
            Assert.Contains("修改營業日完成", String.Join(" ", mvSeen))
            Assert.Equal(CDate(lsTo), CDate(Value("SELECT OPDate FROM OCHECK WHERE CheckNo = 'J9A'")))
            Assert.Equal("J9AU", Value("SELECT OrderPID FROM ORDERH WHERE CheckNo = 'J9A'"))
            Assert.Equal(CDate(lsTo), CDate(Value("SELECT OPDate FROM ORDERI WHERE RefCheckNo = 'J9A'")))
            Assert.Equal(200D, CDec(Value("SELECT CheckAmt FROM M_CHECK WHERE OPDate = @p0", lsFrom)))
            Assert.Equal(300D, CDec(Value("SELECT CheckAmt FROM M_CHECK WHERE OPDate = @p0", lsTo)))
            For Each lsDate In {lsFrom, lsTo}
                Dim lsName As String = "DD" & Format(CDate(lsDate), "yyyyMMdd") & "_S001.TXT"
                Assert.True(File.Exists(Dat(lsName)), lsName)
                Assert.True(File.Exists(Path.Combine(Directory.GetCurrentDirectory(), "C:", "BK35_SD", lsName)), "BK35_SD " & lsName)
            Next
            Assert.Contains("J9A", File.ReadAllText(Dat("DD" & Format(CDate(lsTo), "yyyyMMdd") & "_S001.TXT")))
        Finally
            For Each lsDate In {lsFrom, lsTo}
                File.Delete(Dat("DD" & Format(CDate(lsDate), "yyyyMMdd") & "_S001.TXT"))
            Next
        End Try
        AddBill("J9C", Nothing, 100)
        Try
            Using loFm = OpenTab(gOPDate, 1)
                PickRow(loFm.fg1, "J9C", 3)
                Answers("frmMsg.cmdOK")
                loFm.cmdUpdateOPDate.PerformClick()
                Assert.Contains("當日資料不能修改營業日", Shown("frmMsg"))
            End Using
        Finally
            DropBills("J9C")
        End Try
    End Sub

    <Fact>
    Public Sub RegenerateDDFileOfAPastDay()
        Dim lsDD As String = Dat("DD20100310_S001.TXT")
        AddBill("J10A", Day(10, 10), 300)
        AddBill("J10B", Day(10, 10), 200)
        File.Delete(lsDD)
        Try
            Using loFm = OpenTab(Day(10, 10), 1)
                loFm.cmdGenDDfile.PerformClick()
            End Using
            Assert.Contains("J10B", File.ReadAllText(lsDD))
        Finally
            File.Delete(lsDD)
        End Try
        AddBill("J10C", Nothing, 100)
        Try
            Using loFm = OpenTab(gOPDate, 1)
                Answers("frmMsg.cmdOK")
                loFm.cmdGenDDfile.PerformClick()
                Assert.Contains("當日資料不能重轉", Shown("frmMsg"))
            End Using
        Finally
            DropBills("J10C")
        End Try
    End Sub

    <Fact>
    Public Sub ReprintBillOnTheBillPrinter()
        Dim lsDir As String = Environ("AP7_PRINT_DIR")
        Dim lsPrinter As String = GetSetting("AP7", "KP", "BillPrinter", "")
        AddBill("J11A", Day(11, 11), 300)
        AddBill("J11B", Day(11, 11), 200)
        Using loFm = OpenTab(Day(11, 11), 1)
            PickRow(loFm.fg1, "J11B", 3)
            ' on the bill printer that the settings seed (DAT/registry.sh)
            Dim ldStart As Date = Now.AddSeconds(-1)
            loFm.cmdPrintCheck.PerformClick()
            Assert.Equal("補印帳單:J11B", loFm.lblMsg.Text)
            Dim lsPrinted As String = String.Join("", New DirectoryInfo(lsDir).GetFiles("*.txt").Where(Function(f) f.LastWriteTime >= ldStart).Select(Function(f) File.ReadAllText(f.FullName)))
            Assert.Contains("單號:J11B", lsPrinted)
            Assert.Contains("補印", lsPrinted)
            Assert.Contains("牛肉麵", lsPrinted)
            SaveSetting("AP7", "KP", "BillPrinter", "")
            Try
                Answers("frmMsg.cmdOK")
                loFm.cmdPrintCheck.PerformClick()
            Finally
                SaveSetting("AP7", "KP", "BillPrinter", lsPrinter)
            End Try
            Assert.Contains("沒有安裝印表機", Shown("frmMsg"))
            Assert.Equal("補印帳單失敗:J11B", loFm.lblMsg.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ChangeGuestCount()
        AddBill("J12A", Day(12, 12), 300)
        AddBill("J12B", Day(12, 12), 200)
        Using loFm = OpenTab(Day(12, 12), 1)
            PickRow(loFm.fg1, "J12A", 3)
            Answers("frmNumKey.cmdOK=5")
            loFm.cmdUpdCustTotal.PerformClick()
            Assert.Equal("5", Value("SELECT CustTotal FROM OCHECK WHERE CheckNo = 'J12A'"))
            Assert.Equal(5D, CDec(loFm.fg1(1, 5)))
        End Using
    End Sub

    <Fact>
    Public Sub ChangePaymentMethod()
        AddBill("J13A", Day(13, 13), 300)
        AddBill("J13B", Day(13, 13), 200)
        Using loFm = OpenTab(Day(13, 13), 1)
            PickRow(loFm.fg1, "J13B", 3)
            Answers("frmCombo.cmdOK#2")
            loFm.cmdUpdPayType.PerformClick()
            Assert.Equal("2|0|200", Value("SELECT PayType || '|' || CashAmt::int || '|' || PayAmt2::int FROM OCHECK WHERE CheckNo = 'J13B'"))
            Assert.Equal("2", loFm.fg1(2, 13))
        End Using
    End Sub

    <Fact>
    Public Sub ChangeShift()
        AddBill("J14A", Day(14, 14), 300)
        AddBill("J14B", Day(14, 14), 200)
        Sql("INSERT INTO SHIFT (ShiftID, ShiftName) VALUES ('7', 'J14班')")
        Try
            Using loFm = OpenTab(Day(14, 14), 1)
                PickRow(loFm.fg1, "J14A", 3)
                Answers("frmCombo.cmdOK#7")
                loFm.cmdUpdateShift.PerformClick()
                Assert.Equal("7|J14班", Value("SELECT ShiftID || '|' || ShiftName FROM OCHECK WHERE CheckNo = 'J14A'"))
                Assert.Equal("7", loFm.fg1(1, 2))
            End Using
        Finally
            Sql("DELETE FROM SHIFT WHERE ShiftID = '7'")
        End Try
    End Sub

    <Fact>
    Public Sub BillTabButtonsAskForABillFirst()
        AddBill("J14C", Day(14, 15), 300)
        Using loFm = OpenTab(Day(14, 15), 1)
            For Each loButton In {loFm.cmdPrintCheck, loFm.cmdUpdCustTotal, loFm.cmdUpdPayType, loFm.cmdUpdateShift}
                loFm.lblMsg.Text = ""
                loButton.PerformClick()
                Assert.Equal("請先點選單號", loFm.lblMsg.Text)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TableOrdersListedAndOpened()
        AddBill("J15A", Day(15, 15), 300)
        AddBill("J15B", Day(15, 15), 200)
        Using loFm = OpenTab(Day(15, 15), 2)
            Assert.Equal(3, loFm.fg2.Rows)
            PickRow(loFm.fg2, "J15B", 4)
            Answers("fmQryOrder.cmdExit")
            loFm.cmdQryOrder.PerformClick()
            Assert.Contains("J15B", Shown("fmQryOrder"))
            Assert.Contains("fgOrder=2", Shown("fmQryOrder"))
        End Using
    End Sub

    <Fact>
    Public Sub VoidOpenTableOrder()
        TestEnv.Start()
        Sql("DELETE FROM ORDERH WHERE OrderPID IN ('J17-1', 'J17-2'); DELETE FROM ORDERI WHERE OrderPID = 'J17-1'; DELETE FROM TBLINFO WHERE AreaNo = 17")
        Sql("INSERT INTO ORDERH (OrderPID, OrderDate, AreaNo, TblNo, TblName, OrderAmt, CustTotal) VALUES ('J17-1', @p0, 17, 1, 'J17', 120, 2)", gOPDate)
        Sql("INSERT INTO ORDERI (OrderPID, OrderDate, TblName, ItemName, Price, Qty, Amt) VALUES ('J17-1', @p0, 'J17', '紅茶', 60, 2, 120)", gOPDate)
        Sql("INSERT INTO TBLINFO (AreaNo, TblNo, TblName, SeqCount, Status) VALUES (17, 1, 'J17', 1, 'U')")
        Sql("INSERT INTO ORDERH (OrderPID, OrderDate, AreaNo, TblNo, TblName, OrderAmt, BillTime, CustTotal) VALUES ('J17-2', @p0, 17, 2, 'J17', 80, '12:34:56', 1)", gOPDate)
        AddBill("J17P", Nothing, 300)
        Try
            Using loFm = OpenTab(gOPDate, 2)
                PickRow(loFm.fg2, "J17P", 4)
                Answers("frmMsg.cmdOK")
                loFm.cmdDelORDERH.PerformClick()
                Assert.Contains("已結帳收款, 請改用帳單作廢功能", Shown("frmMsg"))
                PickRow(loFm.fg2, "J17-2", 4)
                Answers("frmMsg.cmdOK")
                loFm.cmdDelORDERH.PerformClick()
                Assert.Contains("已印過帳單, 請改用帳單取消功能", Shown("frmMsg"))
                PickRow(loFm.fg2, "J17-1", 4)
                Answers("frmSure.cmdYes", "frmMsg.cmdOK")
                loFm.cmdDelORDERH.PerformClick()
                Assert.Contains("桌次點單作廢OK", Shown("frmMsg"))
                ' a voided order is not voided again: its lines and the table's count stay as below
                PickRow(loFm.fg2, "J17-1", 4)
                Answers("frmMsg.cmdOK")
                loFm.cmdDelORDERH.PerformClick()
                Assert.Contains("點單已作廢", Shown("frmMsg"))
            End Using
            Assert.Equal("0|點單作廢", Value("SELECT OrderAmt::int || '|' || Remark FROM ORDERH WHERE OrderPID = 'J17-1'"))
            Assert.Equal("0|VOID:2.0000", Value("SELECT Qty::int || '|' || Remark FROM ORDERI WHERE OrderPID = 'J17-1'"))
            Assert.Equal("0|", Value("SELECT SeqCount || '|' || Status FROM TBLINFO WHERE AreaNo = 17"))
            Assert.Equal("300", Value("SELECT OrderAmt::int FROM ORDERH WHERE CheckNo = 'J17P'"))
        Finally
            DropBills("J17P", "J17-1", "J17-2")
            Sql("DELETE FROM TBLINFO WHERE AreaNo = 17")
        End Try
    End Sub

    <Fact>
    Public Sub OrderAndBillDiscrepanciesArePrinted()
        Dim lsDir As String = Environ("AP7_PRINT_DIR")
        AddBill("J18A", Day(18, 18), 300)
        AddBill("J18B", Day(18, 18), 200)
        Sql("UPDATE ORDERH SET OrderAmt = 250 WHERE CheckNo = 'J18A'")
        Dim ldStart As Date = Now.AddSeconds(-1)
        Using loFm = OpenTab(Day(18, 18), 2)
            Answers("frmPrint.cmdPrint", "frmPrint.cmdExit")
            loFm.cmdQryDayAdjust.PerformClick()
        End Using
        Dim lsPrinted As String = String.Join("", New DirectoryInfo(lsDir).GetFiles("*.txt").Where(Function(f) f.LastWriteTime >= ldStart).Select(Function(f) File.ReadAllText(f.FullName)))
        Assert.Contains("查詢調整誤差" & Day(18, 18), lsPrinted)
        Assert.Matches("J18A\s+250\s+300\s+50", lsPrinted)
        Assert.Matches("J18A\s+250\s+300\b", lsPrinted.Substring(lsPrinted.IndexOf("檢核誤差查詢明細")))
        Assert.DoesNotContain("J18B", lsPrinted)
    End Sub

    <Fact>
    Public Sub DayTotalsOfTheMonthAreListed()
        TestEnv.Start()
        Sql("DELETE FROM M_CHECK WHERE OPDate IN (@p0, @p1, @p2); INSERT INTO M_CHECK (OPDate, CheckAmt) VALUES (@p0, 800), (@p1, 900), (@p2, 700)", Day(19, 1), Day(19, 19), Format(DateSerial(2019, 4, 1), "yyyy/MM/dd"))
        Using loFm = OpenTab(Day(19, 19), 3)
            Assert.Equal(3, loFm.fg3.Rows)
            Assert.Equal(900D, CDec(loFm.fg3(2, 8)))
        End Using
    End Sub

    <Fact>
    Public Sub OrderLinesOfTheDayAreListed()
        AddBill("J37A", Day(37, 7), 300)
        AddBill("J37B", Day(37, 7), 200)
        Using loFm = OpenTab(Day(37, 7), 6)
            Assert.Equal(3, loFm.fg6.Rows)
            Assert.True(loFm.fg6.FindRow("J37B", 1, 5) > 0)
        End Using
    End Sub

    <Fact>
    Public Sub ItemSummaryAndItsLines()
        AddBill("J39A", Day(39, 9), 300)
        AddBill("J39B", Day(39, 9), 200)
        Using loFm = OpenTab(Day(39, 9), 7)
            Assert.Equal(2, loFm.fgS1List.Rows)
            Assert.Equal("牛肉麵|2|500", loFm.fgS1List(1, 1) & "|" & CDec(loFm.fgS1List(1, 2)) & "|" & CDec(loFm.fgS1List(1, 3)))
            loFm.cmdQryItem.PerformClick()
            Assert.Null(Shown("frmSelect"))
            loFm.fgS1List.Row = 1
            Answers("frmSelect.cmdOK")
            loFm.cmdQryItem.PerformClick()
            Assert.Contains("fgList=3", Shown("frmSelect"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingErrorFileIsReported()
        Using loFm = OpenTab(gOPDate, 0)
            Dim lsErr As String = gERRFile
            gERRFile = Path.Combine(Path.GetTempPath(), "J49_none.ERR")
            Try
                DoubleClick(loFm.lblMode)
                Assert.Equal("沒找到檔案:" & gERRFile, loFm.lblMsg.Text)
            Finally
                gERRFile = lsErr
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RightsHideAndDisableBillActions()
        Dim lsErr As String = ""
        TestEnv.Start()
        Sql("UPDATE ID_RIGHT SET DFlag = 'N', UFlag = 'N' WHERE ProgID = 'AP220'")
        Sql("INSERT INTO XXCODE (CodeType, Code, Dscp) VALUES (@p0, '修改營業日', 'X'), ('ALL', '重轉DD檔', 'V')", gGrpID)
        Try
            SetRight("AP220", lsErr, Nothing)
            Using loFm = OpenTab(Day(51, 1), 1)
                Assert.False(loFm.cmdDelete.Visible)
                Assert.False(loFm.cmdCheckUnVoid.Visible)
                Assert.False(loFm.cmdUpdPayType.Visible)
                Assert.False(loFm.cmdVIPNo.Visible)
                Assert.False(loFm.cmdUpdateOPDate.Enabled)
                Assert.True(loFm.cmdGenDDfile.Enabled)
            End Using
        Finally
            Sql("UPDATE ID_RIGHT SET DFlag = 'Y', UFlag = 'Y' WHERE ProgID = 'AP220'")
            Sql("DELETE FROM XXCODE WHERE Code IN ('修改營業日', '重轉DD檔')")
            SetRight("AP220", lsErr, Nothing)
        End Try
        Assert.Equal("Y", gDFlag)
    End Sub

End Class
