Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports AP220

''' <summary>
''' AP301's daily revenue reports (fmAP301) through the form's own buttons. What a report
''' prints is read back from the print folder of the VSPrinter stand-in, its runs of
''' spaces made one.
''' </summary>
Public Class ReportTests

    ''' <summary>
    ''' Two bills of psDate (psPfx 1 and 2): cash 300 (3 x 100 of department A at table psPfx A)
    ''' and VISA card 500 (2 x 250 of department B at table psPfx B), each with its invoice.
    ''' </summary>
    Private Shared Sub AddDay(ByVal psDate As String, ByVal psPfx As String)
        TestEnv.Start()
        For Each lsTable As String In {"OCHECK", "ORDERH", "ORDERI", "INVOICE"}
            Sql("DELETE FROM " & lsTable & " WHERE OPDate = @p0", psDate)
        Next
        Sql("INSERT INTO OCHECK (OPDate, CheckDate, CheckNo, BillTime, OrderAmt, CheckAmt, CashAmt, PayType, PayAmt1, CustTotal, POSID, ShiftID, ShiftName) VALUES " &
            "(@p0, @p0, @p1, '12:00:00', 300, 300, 300, '', 0, 2, 'WS01', '1', 'A'), (@p0, @p0, @p2, '13:00:00', 500, 500, 0, '1', 500, 3, 'WS01', '1', 'A')",
            psDate, psPfx & "1", psPfx & "2")
        Sql("INSERT INTO ORDERH (OPDate, OrderPID, OrderDate, AreaNo, TblNo, TblName, OrderAmt, CheckNo, BillTime, CustTotal) VALUES " &
            "(@p0, @p1, @p0, 1, 1, @p3, 300, @p1, '12:00:00', 2), (@p0, @p2, @p0, 1, 2, @p4, 500, @p2, '13:00:00', 3)",
            psDate, psPfx & "1", psPfx & "2", psPfx & "A", psPfx & "B")
        Sql("INSERT INTO ORDERI (OPDate, OrderPID, OrderDate, TblName, TypeNo, ItemName, Price, Qty, Amt, RefCheckNo, RefKPType, POSID) VALUES " &
            "(@p0, @p1, @p0, @p3, 1, 'Tea', 100, 3, 300, @p1, 'A', 'WS01'), (@p0, @p2, @p0, @p4, 2, 'Cake', 250, 2, 500, @p2, 'B', 'WS01')",
            psDate, psPfx & "1", psPfx & "2", psPfx & "A", psPfx & "B")
        Sql("INSERT INTO INVOICE (OPDate, CheckNo, InvDate, InvNo, InvAmt, CardType, POSID) VALUES " &
            "(@p0, @p1, @p0, @p3, 300, '', 'WS01'), (@p0, @p2, @p0, @p4, 500, 'VISA', 'WS01')",
            psDate, psPfx & "1", psPfx & "2", "AA" & psPfx & "1", "AA" & psPfx & "2")
    End Sub

    ''' <summary>The program's main window (shown, so its buttons click) set to the date psDate.</summary>
    Private Shared Function Fm(ByVal psDate As String) As fmAP301
        TestEnv.Start()
        Dim loFm As fmAP301 = AP220.My.Forms.fmAP301
        loFm.Show()
        loFm.txtDateB.Text = psDate
        Return loFm
    End Function

    ''' <summary>
    ''' Runs poDo (a click); meanwhile every preview is printed and closed, and every message and
    ''' calendar answered OK (the messages, one a line, go to psMsgs). Returns the text printed.
    ''' </summary>
    Private Shared Function Run(ByVal poDo As Action, ByRef psMsgs As String) As String
        Dim lsDir As String = Environment.GetEnvironmentVariable("AP7_PRINT_DIR")
        Dim lvBefore As New HashSet(Of String)(Directory.GetFiles(lsDir, "*.txt"))
        Dim lsMsgs As String = ""
        Dim loTimer As New Timer With {.Interval = 100}
        AddHandler loTimer.Tick, Sub()
                                     For Each loForm As Form In Application.OpenForms
                                         If Not loForm.Visible Then Continue For
                                         If TypeOf loForm Is frmVSPBlank Then
                                             CType(loForm.Controls.Find("cmdPrint", True)(0), Button).PerformClick()
                                             CType(loForm.Controls.Find("cmdExit", True)(0), Button).PerformClick()
                                             Exit For
                                         ElseIf TypeOf loForm Is frmMsg OrElse TypeOf loForm Is frmDate Then
                                             If TypeOf loForm Is frmMsg Then lsMsgs &= loForm.Controls.Find("lblMsg", True)(0).Text & vbLf
                                             CType(loForm.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                             Exit For
                                         End If
                                     Next
                                 End Sub
        loTimer.Start()
        Try
            poDo()
        Finally
            loTimer.Stop()
        End Try
        psMsgs = lsMsgs
        Return Regex.Replace(String.Concat(Directory.GetFiles(lsDir, "*.txt").Where(Function(f) Not lvBefore.Contains(f)).OrderBy(Function(f) f).Select(Function(f) File.ReadAllText(f))), " +", " ")
    End Function

    Private Shared Sub DoubleClick(ByVal poCtl As Control)
        GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(poCtl, {EventArgs.Empty})
    End Sub

    Private Shared Function LogSize(ByVal psFile As String) As Long
        Return If(File.Exists(psFile), New FileInfo(psFile).Length, 0)
    End Function

    ''' <summary>What a stand-in appended to its log psFile after byte piFrom, waiting for it up to 10 s.</summary>
    Private Shared Function LoggedSince(ByVal psFile As String, ByVal piFrom As Long) As String
        Dim ldEnd As Date = Now.AddSeconds(10)
        Do
            If LogSize(psFile) > piFrom Then Exit Do
            Application.DoEvents()
            Threading.Thread.Sleep(100)
        Loop While Now < ldEnd
        If LogSize(psFile) <= piFrom Then Return ""
        Dim lbData() As Byte = File.ReadAllBytes(psFile)
        Return Regex.Replace(Encoding.UTF8.GetString(lbData, CInt(piFrom), CInt(lbData.Length - piFrom)), " +", " ")
    End Function

    <Fact>
    Public Sub ReportDateStartsAtTheDayBeforeAndIsPickedFromTheCalendar()
        Dim lsMsgs As String = ""
        TestEnv.Start()
        Using loFm As New fmAP301
            loFm.Show()
            Assert.Equal(Format(CDate(gOPDate).AddDays(-1), gCalendar), loFm.txtDateB.Text)
            Run(Sub() DoubleClick(loFm.txtDateB), lsMsgs)
            Assert.Equal("", lsMsgs)
            Assert.Equal(Format(Today, gCalendar), loFm.txtDateB.Text)
        End Using
    End Sub

    <Fact>
    Public Sub DailyReportShowsAndPrintsTheTotalsOfTheBills()
        Dim lsMsgs As String = ""
        AddDay("2011/03/04", "R82")
        Dim lsDoc As String = Run(AddressOf Fm("2011/03/04").cmdPrint.PerformClick, lsMsgs)
        Assert.Equal("", lsMsgs)
        Assert.Contains("DocName: 日報表20110304", lsDoc)
        Assert.Contains("營收總額: 800", lsDoc)
        Assert.Contains("客數:5 * 客單價:160", lsDoc)
        Assert.Contains("VISA 1 500", lsDoc)
        Assert.Contains("收銀現金 1筆 300", lsDoc)
        Assert.Contains("信用卡 1筆 500", lsDoc)
        Assert.Contains("結帳總額 2筆 800", lsDoc)
    End Sub

    <Fact>
    Public Sub ReportsRefuseADateThatIsNone()
        Dim lsMsgs As String = ""
        Dim loFm As fmAP301 = Fm("2011/02/30")
        Assert.Equal("", Run(AddressOf loFm.cmdPrint.PerformClick, lsMsgs))
        Assert.Equal("請輸入正確日期" & vbLf, lsMsgs)
        Assert.Equal("", Run(AddressOf loFm.cmdPrintS.PerformClick, lsMsgs))
        Assert.Equal("請輸入正確日期" & vbLf, lsMsgs)
        loFm.txtDateB.Text = ""
        Assert.Equal("", Run(AddressOf loFm.cmdPrintD1.PerformClick, lsMsgs))
        Assert.Equal("請指定帳務日期" & vbLf, lsMsgs)
    End Sub

    <Fact>
    Public Sub BillPrinterReportGoesToThePrinterSetIn8cmOr58mm()
        Dim lsMsgs As String = ""
        Dim lsDoc As String
        Dim lsList As String = Path.Combine(Environment.GetEnvironmentVariable("AP7_PRINT_DIR"), "printers.lst")
        AddDay("2011/03/05", "R83")
        Dim loFm As fmAP301 = Fm("2011/03/05")
        SaveSetting("AP7", "KP", "CPrinter", "R83TM")
        Try
            ' a printer that is not installed is said, and the report goes to the preview's printer
            lsDoc = Run(AddressOf loFm.cmdPrintS.PerformClick, lsMsgs)
            Assert.Equal("帳單印表機未設定:R83TM" & vbLf, lsMsgs)
            Assert.DoesNotContain("Device: R83TM", lsDoc)
            Assert.Contains("結帳總額 2筆 800", lsDoc)
            File.AppendAllText(lsList, "R83TM" & vbLf)
            lsDoc = Run(AddressOf loFm.cmdPrintS.PerformClick, lsMsgs)
            Assert.Equal("", lsMsgs)
            Assert.Contains("Device: R83TM", lsDoc)
            Assert.Contains("結帳總額 2筆 800", lsDoc)
            SaveSetting("AP7", "KP", "PrintCheck58mm", "Y")
            lsDoc = Run(AddressOf loFm.cmdPrintS.PerformClick, lsMsgs)
            Assert.Equal("", lsMsgs)
            Assert.Contains("Device: R83TM", lsDoc)
            Assert.Contains("單號 結帳額 備註/付款", lsDoc)
            Assert.Contains("結帳總額 800", lsDoc)
        Finally
            File.WriteAllLines(lsList, File.ReadAllLines(lsList).Where(Function(l) l <> "R83TM"))
            SaveSetting("AP7", "KP", "CPrinter", "")
            SaveSetting("AP7", "KP", "PrintCheck58mm", "")
        End Try
    End Sub

    <Fact>
    Public Sub BillDetailListPrintsEachBillWithItsInvoicesAndLines()
        Dim lsMsgs As String = ""
        AddDay("2011/03/06", "R84")
        Dim lsDoc As String = Run(AddressOf Fm("2011/03/06").cmdPrintD1.PerformClick, lsMsgs)
        Assert.Equal("", lsMsgs)
        Assert.Contains("R841 300 0 0 0 0 300 300 0 0 0 0 0 R84A AAR841", lsDoc)
        Assert.Contains("Tea 3 100 300", lsDoc)
        Assert.Contains("R842 500 0 0 0 0 500 0 500 0 0 0 0 R84B AAR842", lsDoc)
        Assert.Contains("Cake 2 250 500", lsDoc)
        Assert.Contains("合計 800 0 0 0 0 800 300 500 0 0 0 0", lsDoc)
    End Sub

    <Fact>
    Public Sub AreaReportSumsTheBillsByTableType()
        Dim lsMsgs As String = ""
        Dim lsDoc As String
        AddDay("2011/03/07", "R85")
        Sql("INSERT INTO TBLINFO (TblName, TblType) VALUES ('R85A', '8X'), ('R85B', '8Y')")
        Try
            lsDoc = Run(AddressOf Fm("2011/03/07").cmdPrint_M.PerformClick, lsMsgs)
        Finally
            Sql("DELETE FROM TBLINFO WHERE TblName IN ('R85A', 'R85B')")
        End Try
        Assert.Equal("", lsMsgs)
        Assert.Contains("8X 1 2 300 0 0 0 300 0 0 0 300 300 0 0 0 0", lsDoc)
        Assert.Contains("8Y 1 3 500 0 0 0 500 0 0 0 500 0 500 0 0 0", lsDoc)
        Assert.Contains("合計 2 5 800 0 0 0 800 0 0 0 800 300 500 0 0 0", lsDoc)
        Assert.Contains("總計金額: 800", lsDoc)
    End Sub

    <Fact>
    Public Sub LanrarelReportCountsTheBillsByDineType()
        Dim lsMsgs As String = ""
        Dim lsDoc As String
        Dim lsCustApp As String = gvCustApp
        AddDay("2011/03/08", "R86")
        Sql("INSERT INTO TBLINFO (TblName, TblType) VALUES ('R86A', '內用'), ('R86B', '外帶')")
        ' a voided bill that kept its discount
        Sql("INSERT INTO OCHECK (OPDate, CheckDate, CheckNo, BillTime, Discount, DelMark, POSID) VALUES ('2011/03/08', '2011/03/08', 'R863', '14:00:00', 50, 'X', 'WS01')")
        gvCustApp = "LANRAREL"
        Try
            lsDoc = Run(AddressOf Fm("2011/03/08").cmdPrint.PerformClick, lsMsgs)
        Finally
            gvCustApp = lsCustApp
            Sql("DELETE FROM TBLINFO WHERE TblName IN ('R86A', 'R86B')")
        End Try
        Assert.Equal("", lsMsgs)
        Assert.Contains("800-0-0=800-0+0=800", lsDoc)
        Assert.Contains("內用 1 300", lsDoc)
        Assert.Contains("外賣 1 500", lsDoc)
        ' the voided bill's discount is neither a row nor in the total of the discount box
        Assert.Matches("折扣分析.*\n-.*\n 現金 300", lsDoc)
        Assert.DoesNotContain("合計 1 50", lsDoc)
    End Sub

    <Fact>
    Public Sub AvmChecklistListsTheCashTheMachineTook()
        Dim lsMsgs As String = ""
        Dim lsDoc As String
        AddDay("2011/03/09", "R87")
        Sql("UPDATE OCHECK SET ShiftName = 'AVM', PrePayAmt = 500, RoomAmt = 200 WHERE CheckNo = 'R871'")
        Sql("UPDATE OCHECK SET ShiftName = 'AVM' WHERE CheckNo = 'R872'")
        Sql("INSERT INTO xxPARAM (ParamID, ParamName, ParamValue) VALUES ('UseAVM', 'AVM', 'Y')")
        Try
            Using loFm As New fmAP301
                loFm.Show()
                Assert.Equal(gOPDate, loFm.txtDateB.Text)
                loFm.txtDateB.Text = "2011/03/09"
                lsDoc = Run(AddressOf loFm.cmdAVMPayCheck.PerformClick, lsMsgs)
            End Using
        Finally
            Sql("DELETE FROM xxPARAM WHERE ParamID = 'UseAVM'")
        End Try
        Assert.Equal("", lsMsgs)
        Assert.Contains("R871 300 500 200 0", lsDoc)
        Assert.Contains("R872 500 0 0 0", lsDoc)
        Assert.Contains("營業總額: 800", lsDoc)
        Assert.Contains("收鈔總額: 500", lsDoc)
        Assert.Contains("退鈔總額: 200", lsDoc)
    End Sub

    <Fact>
    Public Sub ReportOptionIsSavedWhenChangedAndReadBackAtStart()
        Dim lsMsgs As String = ""
        Dim lsDoc As String
        Dim lsExe As String = App.EXEName
        AddDay("2011/03/10", "R8A")
        App.EXEName = "AP301"
        Try
            Using loFm As New fmAP301
                loFm.chkInvCash.Checked = True
            End Using
            Assert.Equal("Y", GetSetting("AP7", "AP301", "InvCash"))
            Using loFm As New fmAP301
                loFm.Show()
                Assert.True(loFm.chkInvCash.Checked)
                loFm.txtDateB.Text = "2011/03/10"
                lsDoc = Run(AddressOf loFm.cmdPrint.PerformClick, lsMsgs)
                loFm.chkInvCash.Checked = False
            End Using
            Assert.Equal("", GetSetting("AP7", "AP301", "InvCash"))
        Finally
            App.EXEName = lsExe
            SaveSetting("AP7", "AP301", "InvCash", "")
        End Try
        Assert.Equal("", lsMsgs)
        Assert.Contains("現金發票 300", lsDoc)
        Assert.Contains("現金未開 0", lsDoc)
        Assert.Contains("發票合計 800", lsDoc)
    End Sub

    <Fact>
    Public Sub SalesSummaryIsSentToHqAndNotify()
        Dim lsMsgs As String = ""
        Dim liCloud As Long = LogSize("AP7Cloud.log")
        Dim liNotify As Long = LogSize("notify.log")
        AddDay("2011/03/11", "R88")
        Sql("INSERT INTO M_CHECK (OPDate, OrderAmt, StoreID) VALUES ('2011/03/11', 800, 'R88'), ('2011/02/11', 1200, 'R88')")
        Sql("INSERT INTO xxPARAM (ParamID, ParamName, ParamValue) VALUES ('AR01Key', 'AR01', 'R88KEY')")
        Try
            Using loFm As New fmAP301
                loFm.Show()
                loFm.txtDateB.Text = "2011/03/11"
                loFm.chkResendEMail.Checked = True
                Assert.Contains("營收淨額: 800", Run(AddressOf loFm.cmdPrint.PerformClick, lsMsgs))
                Assert.Equal("", lsMsgs)
                Dim lsSent As String = LoggedSince("AP7Cloud.log", liCloud)
                Assert.Contains("[AR01SEND_KEY0020110311R88KEY] -> [AR01SEND_KEY0020110311]", lsSent)
                Assert.Contains("[AR01SENDMAIL00S001| 店代號: S001\n營業日期: 2011/03/11", lsSent)
                Assert.Contains("營收淨額: 800\n 客數:5 * 客單價:160\n=>現金收入: 300\n=>信用卡: 500", lsSent)
                Assert.Contains("本月累計: 800 上月累計: 1,200", LoggedSince("notify.log", liNotify))
                ' no cloud to reach
                Sql("UPDATE xxPARAM SET ParamValue = '1' WHERE ParamID = 'AR01Port'")
                Run(AddressOf loFm.cmdPrint.PerformClick, lsMsgs)
                Assert.StartsWith("連線錯誤:", lsMsgs)
            End Using
        Finally
            Sql("UPDATE xxPARAM SET ParamValue = '3600' WHERE ParamID = 'AR01Port'")
            Sql("DELETE FROM xxPARAM WHERE ParamID = 'AR01Key'")
            Sql("DELETE FROM M_CHECK WHERE StoreID = 'R88'")
        End Try
    End Sub

    <Fact>
    Public Sub LogFileOpensInTheViewerFromTheDateLabel()
        Dim lsMsgs As String = ""
        Dim liFrom As Long = LogSize("xdg-open.log")
        Dim loFm As fmAP301 = Fm("")
        Run(Sub() DoubleClick(loFm.lblDate), lsMsgs)
        Assert.Equal("", lsMsgs)
        Assert.Contains(MapPath(gLOGFile), LoggedSince("xdg-open.log", liFrom))
    End Sub

    <Fact>
    Public Sub ProductionSummaryPricesTheDaysItemsFromTheMenu()
        Dim lsMsgs As String = ""
        Dim lsDoc As String
        Dim lsProdApp As String = gvProdAPP
        AddDay("2011/03/12", "R89")
        Sql("INSERT INTO MENUITEM (TypeNo, ItemNo, ItemName, Price1) VALUES (89, 1, 'R89Tea', 100), (89, 2, 'R89Cake', 250)")
        Sql("INSERT INTO PRODRPT (PRODDate, ItemName, Qty, SaleQty, Price) VALUES " &
            "('2011/03/12', 'R89Tea', 10, 3, 0), ('2011/03/12', 'R89Cake', 4, 2, 0), ('2011/03/01', 'R89Cake', 1, 1, 240)")
        gvProdAPP = "Y"
        Try
            lsDoc = Run(AddressOf Fm("2011/03/12").cmdPrint.PerformClick, lsMsgs)
            Assert.Equal(240D, CDec(Sql("SELECT Price FROM PRODRPT WHERE PRODDate = '2011/03/01' AND ItemName = 'R89Cake'")(0)))
        Finally
            gvProdAPP = lsProdApp
            Sql("DELETE FROM PRODRPT WHERE ItemName IN ('R89Tea', 'R89Cake')")
            Sql("DELETE FROM MENUITEM WHERE ItemName IN ('R89Tea', 'R89Cake')")
        End Try
        Assert.Equal("", lsMsgs)
        Assert.Contains("生產金額: 2,000", lsDoc)
        Assert.Contains("- 產銷額: 800", lsDoc)
    End Sub
End Class
