Imports AP220
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' The order items window fmQryOrder and the slip print engine frmTM88. Each
''' test prints for an order of its own with two items (牛肉麵 2 x 150 = 300, 紅茶 3 x 40 = 120)
''' and reads the slips back: VSPrinter documents from AP7_PRINT_DIR (run/print), ESC/POS jobs
''' from the receipt printer stand-in (run/printer). ORDER1 and KITCHEN1 are installed printers
''' (run/print/printers.lst); any other name and LPTn reach the receipt printer stand-in.
''' </summary>
Public Class OrderSlipTests
    Private Shared ReadOnly msVspDir As String = Environ("AP7_PRINT_DIR")
    Private Shared ReadOnly msEscDir As String = Path.Combine(Path.GetDirectoryName(msVspDir), "printer")

#Region "helpers"
    ''' <summary>A line of a slip: the item, its quantity, then (if given, after any unit price) its amount.</summary>
    Private Shared Function Line(ByVal psItem As String, ByVal psQty As String, Optional ByVal psAmt As String = "") As String
        Line = Regex.Escape(psItem) & "[^\n]*?(?<![\d-])" & Regex.Escape(psQty) & "(?!\d)"
        If psAmt <> "" Then Line &= "\s+(\d+\s+)?" & Regex.Escape(psAmt) & "(?!\d)"
    End Function

    ''' <summary>Asserts the table and both items of NewOrder(psTbl) on a slip, with amounts when pbAmt.</summary>
    Private Shared Sub AssertOrder(ByVal psSlip As String, ByVal psTbl As String, Optional ByVal pbAmt As Boolean = True)
        Assert.Matches(psTbl & "\s*-\s*1", psSlip)
        Assert.Matches(Line("牛肉麵", "2", If(pbAmt, "300", "")), psSlip)
        Assert.Matches(Line("紅茶", "3", If(pbAmt, "120", "")), psSlip)
    End Sub

    ''' <summary>Runs poAct and returns the text of every slip it printed, in the order they came.</summary>
    Private Shared Function Slips(ByVal poAct As Action) As String
        Dim loOld As New HashSet(Of String)(AllSlips())
        Dim loNew As New List(Of String)
        Dim liSame As Integer
        poAct()
        ' receipt printer jobs are written when the connection closes: wait until no more come
        For i = 1 To 50
            Threading.Thread.Sleep(100)
            Dim loNow = AllSlips().Where(Function(f) Not loOld.Contains(f)).ToList()
            liSame = If(loNow.Count > 0 AndAlso loNow.Count = loNew.Count, liSame + 1, 0)
            loNew = loNow
            If liSame >= 3 Then Exit For
        Next
        Return String.Join(vbLf, loNew.OrderBy(Function(f) File.GetLastWriteTime(f)).Select(Function(f) File.ReadAllText(f)))
    End Function

    Private Shared Function AllSlips() As IEnumerable(Of String)
        Directory.CreateDirectory(msEscDir)
        Return Directory.GetFiles(msVspDir, "*.txt").Concat(Directory.GetFiles(msEscDir, "*.txt"))
    End Function

    ''' <summary>Runs poAct with the registry settings AP7\KP "Key=Value;...", then restores them.</summary>
    Private Shared Sub WithKP(ByVal psSettings As String, ByVal poAct As Action)
        Dim loOld As New Dictionary(Of String, String)
        For Each lsPair In psSettings.Split(";"c)
            Dim lvKV = lsPair.Split("="c)
            If Not loOld.ContainsKey(lvKV(0)) Then loOld(lvKV(0)) = GetSetting("AP7", "KP", lvKV(0), "")
            SaveSetting("AP7", "KP", lvKV(0), lvKV(1))
        Next
        Try
            poAct()
        Finally
            For Each loKV In loOld
                SaveSetting("AP7", "KP", loKV.Key, loKV.Value)
            Next
        End Try
    End Sub

    ''' <summary>Runs poAct with the xxPARAM psID = psValue (read by a New frmTM88), then drops it.</summary>
    Private Shared Sub WithParam(ByVal psID As String, ByVal psValue As String, ByVal poAct As Action)
        Sql("DELETE FROM xxPARAM WHERE ParamID = @p0", psID)
        Sql("INSERT INTO xxPARAM (ParamID, ParamValue) VALUES (@p0, @p1)", psID, psValue)
        Try
            poAct()
        Finally
            Sql("DELETE FROM xxPARAM WHERE ParamID = @p0", psID)
        End Try
    End Sub

    ''' <summary>
    ''' The open order psTbl-1 of table psTbl (kitchen port psTbl) with the two items at 12:00:00;
    ''' with psCheckNo it is that bill's order.
    ''' </summary>
    Private Shared Function NewOrder(ByVal psTbl As String, Optional ByVal piArea As Integer = 1, Optional ByVal psCheckNo As String = "") As String
        Dim lsPID As String = psTbl & "-1"
        DropOrder(lsPID)
        Sql("INSERT INTO ORDERH (OrderPID, OrderDate, AreaNo, TblNo, TblName, TblSeq, OrderAmt, CustTotal, CheckNo, UserID) VALUES (@p0, @p1::date, @p2, 1, @p3, 1, 420, 2, @p4, 'admin')", lsPID, gOPDate, piArea, psTbl, psCheckNo)
        AddItem(lsPID, "12:00:00", "牛肉麵", "", 150, 2, psCheckNo)
        AddItem(lsPID, "12:00:00", "紅茶", "", 40, 3, psCheckNo)
        Return lsPID
    End Function

    Private Shared Sub AddItem(ByVal psPID As String, ByVal psTime As String, ByVal psItem As String, ByVal psType As String, ByVal pcPrice As Decimal, ByVal pcQty As Decimal, Optional ByVal psCheckNo As String = "")
        Dim lsTbl As String = psPID.Split("-"c)(0)
        Sql("INSERT INTO ORDERI (OrderPID, OrderDate, OrderTime, TblName, TblSeq, TypeNo, ListNo, ItemName, ItemType, Price, Qty, Amt, OrderUserID, UserID, KPort, RefKPType, ServType, RefCheckNo) " &
            "VALUES (@p0, @p1::date, @p2, @p3, 1, 1, (SELECT count(*) + 1 FROM ORDERI WHERE OrderPID = @p0), @p4, @p5, @p6, @p7, @p8, 'admin', 'admin', @p3, 'K', '外帶', @p9)",
            psPID, gOPDate, psTime, lsTbl, psItem, psType, pcPrice, pcQty, pcPrice * pcQty, psCheckNo)
    End Sub

    Private Shared Sub DropOrder(ByVal psPID As String)
        Sql("DELETE FROM ORDERI WHERE OrderPID = @p0", psPID)
        Sql("DELETE FROM ORDERH WHERE OrderPID = @p0", psPID)
    End Sub

    ''' <summary>Runs poAct once the form psForm is shown (from a timer, inside its modal loop).</summary>
    Private Shared Sub During(ByVal psForm As String, ByVal poAct As Action)
        Dim loTimer As New Timer With {.Interval = 100}
        AddHandler loTimer.Tick, Sub()
                                     For Each loForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                         If loForm.Name = psForm AndAlso loForm.Visible Then
                                             loTimer.Stop()
                                             poAct()
                                             Exit For
                                         End If
                                     Next
                                 End Sub
        loTimer.Start()
    End Sub

    ''' <summary>Like Answer, and keeps the text the message box showed.</summary>
    Private Shared Function Said(ByVal psForm As String, ByVal psButton As String) As Func(Of String)
        Dim lsText As String = Nothing
        During(psForm, Sub()
                           Dim loForm = Application.OpenForms(psForm)
                           lsText = loForm.Controls.Find("lblMsg", True)(0).Text
                           CType(loForm.Controls.Find(psButton, True)(0), Button).PerformClick()
                       End Sub)
        Return Function() lsText
    End Function

    ''' <summary>A new slip engine, reading the settings as they stand.</summary>
    Private Shared Function TM() As frmTM88
        Return New frmTM88
    End Function

    ''' <summary>A user's click on row piRow of the grid.</summary>
    Private Shared Sub ClickRow(ByVal poGrid As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic, ByVal piRow As Integer)
        poGrid.Row = piRow
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(poGrid, {EventArgs.Empty})
    End Sub
#End Region

#Region "fmQryOrder"
    <Fact>
    Public Sub QryOrderShowsTheTableOrderUntilClosed()
        TestEnv.Start()
        Dim fm As fmQryOrder = AP220.My.Forms.fmQryOrder
        Dim lsPID As String = NewOrder("Q52")
        Dim lvRows As New List(Of String)
        Try
            During("fmQryOrder", Sub()
                                     For r = 1 To fm.fgOrder.Rows - 1
                                         lvRows.Add(fm.fgOrder(r, 2) & "|" & fm.fgOrder(r, 5) & "|" & fm.fgOrder(r, 7))
                                     Next
                                     fm.cmdExit.PerformClick()
                                 End Sub)
            fm.QryOrder(gOPDate, lsPID)
            Assert.False(fm.Visible)
            Assert.Equal(lsPID, fm.lblTitle.Text)
            Assert.Equal({"牛肉麵|2|300", "紅茶|3|120"}, lvRows)
            ' an order that is not there: a message, no window
            Dim lfMsg = Said("frmMsg", "cmdOK")
            fm.QryOrder(gOPDate, "Q52-9")
            Assert.Contains("查詢錯誤", lfMsg())
        Finally
            DropOrder(lsPID)
        End Try
    End Sub

    <Fact>
    Public Sub QryOrderOfABillShowsItsItemsWithoutReturn()
        TestEnv.Start()
        Dim fm As fmQryOrder = AP220.My.Forms.fmQryOrder
        Dim lsPID As String = NewOrder("Q53", 1, "Q53001")
        Dim lsSeen As String = ""
        Try
            During("fmQryOrder", Sub()
                                     lsSeen = fm.lblTitle.Text & "|" & fm.lblProgID.Text & "|" & (fm.fgOrder.Rows - 1) & "|" & fm.cmdReturnItem.Visible
                                     fm.cmdExit.PerformClick()
                                 End Sub)
            fm.QryOrder("Q53001")
            Assert.Equal(lsPID & "|Q53001|2|False", lsSeen)
        Finally
            DropOrder(lsPID)
        End Try
    End Sub

    <Fact>
    Public Sub ASetMenuRowIsSelectedWithItsChoices()
        TestEnv.Start()
        Dim fm As fmQryOrder = AP220.My.Forms.fmQryOrder
        Dim lsPID As String = NewOrder("Q54")
        Dim lsApp As String = gvCustApp
        Dim lvSeen As New List(Of String)
        Dim lfState = Function() String.Join("", Enumerable.Range(1, fm.fgOrder.Rows - 1).Select(Function(r) If(CStr(fm.fgOrder.RowData(r)) = "S", "S", "-")))
        AddItem(lsPID, "12:10:00", "商業午餐", "S1", 200, 1)
        AddItem(lsPID, "12:10:00", "例湯", "S2", 0, 1)
        AddItem(lsPID, "12:10:00", "白飯", "S2", 0, 1)
        AddItem(lsPID, "12:10:00", "可樂", "", 30, 1)
        gvCustApp = "STL"      ' set menus select together (RTM mode)
        Try
            During("fmQryOrder", Sub()
                                     ClickRow(fm.fgOrder, 3)
                                     lvSeen.Add(lfState())
                                     ClickRow(fm.fgOrder, 4)
                                     lvSeen.Add(lfState() & " " & fm.lblMsg.Text)
                                     ClickRow(fm.fgOrder, 3)
                                     lvSeen.Add(lfState())
                                     fm.cmdExit.PerformClick()
                                 End Sub)
            fm.QryOrder(gOPDate, lsPID)
            Assert.Equal("--SSS-", lvSeen(0))
            Assert.StartsWith("--SSS- ", lvSeen(1))
            Assert.Contains("例湯", lvSeen(1))
            Assert.Equal("------", lvSeen(2))
        Finally
            gvCustApp = lsApp
            DropOrder(lsPID)
        End Try
    End Sub

    <Fact>
    Public Sub ReturnVoidsTheSelectedRowAndPrintsItsSlips()
        TestEnv.Start()
        Dim fm As fmQryOrder = AP220.My.Forms.fmQryOrder
        Dim lsPID As String = NewOrder("Q55")
        Dim lsService As String = gsTableService
        Dim lfNone As Func(Of String) = Nothing
        Dim lsSlips As String = ""
        gsTableService = "Y"   ' the return is offered for table service
        Try
            WithKP("OrderPrinter=ORDER1;PrintOrder58mm=;PrintOrderESC=;OK_Printer=KITCHEN1;PrintOKESC=;OB_Printer=;PackPrinter=",
                   Sub()
                       During("fmQryOrder", Sub()
                                                lfNone = Said("frmMsg", "cmdOK")
                                                fm.cmdReturnItem.PerformClick()
                                                ClickRow(fm.fgOrder, 1)
                                                Answer("frmSure", "cmdYes")
                                                lsSlips = Slips(Sub() fm.cmdReturnItem.PerformClick())
                                                fm.cmdExit.PerformClick()
                                            End Sub)
                       fm.QryOrder(gOPDate, lsPID)
                   End Sub)
            Assert.Contains("沒有選擇要退單的品項", lfNone())
            Dim rs = Sql("SELECT ItemName, Qty, Amt, DelMark, OrderTime FROM ORDERI WHERE OrderPID = @p0 ORDER BY RNo", lsPID)
            Dim lvRows As New List(Of String)
            Do While Not rs.EOF
                lvRows.Add(rs(0) & "|" & ValFS(rs(1)) & "|" & ValFS(rs(2)) & "|" & rs(3) & "|" & (rs(4) = "12:00:00"))
                rs.MoveNext()
            Loop
            Assert.Equal({"牛肉麵|2|300|2|True", "紅茶|3|120||True", "牛肉麵|-2|-300||False"}, lvRows)
            Assert.Equal(120D, ValFS(Sql("SELECT OrderAmt FROM ORDERH WHERE OrderPID = @p0", lsPID)(0)))
            ' the order slip of the return and the kitchen list
            Assert.Matches("Device: ORDER1[\s\S]*Q55-1[\s\S]*" & Line("牛肉麵", "-2", "-300"), lsSlips)
            Assert.Matches("Device: KITCHEN1[\s\S]*Q55-1[\s\S]*\[退\] " & Line("牛肉麵", "-2"), lsSlips)
            Assert.DoesNotContain("紅茶", lsSlips)
        Finally
            gsTableService = lsService
            DropOrder(lsPID)
        End Try
    End Sub

    <Fact>
    Public Sub RePrintOrderSendsTheBatchToTheReceiptPrinter()
        TestEnv.Start()
        Dim fm As fmQryOrder = AP220.My.Forms.fmQryOrder
        Dim lsPID As String = NewOrder("Q56")
        Dim lsESC As String = "", lsLPT As String = ""
        Dim lfNone As Func(Of String) = Nothing
        Try
            WithKP("OrderPrinter=ORDER1;PrintOrder58mm=;PrintOrderESC=Y",
                   Sub()
                       During("fmQryOrder", Sub()
                                                Answer("frmCombo", "cmdOK")
                                                lsESC = Slips(Sub() fm.cmdRePrintOrder.PerformClick())
                                                ' a port printer: the LPT/COM order slip
                                                SaveSetting("AP7", "KP", "OrderPrinter", "LPT1")
                                                Answer("frmCombo", "cmdOK")
                                                lsLPT = Slips(Sub() fm.cmdRePrintOrder.PerformClick())
                                                SaveSetting("AP7", "KP", "OrderPrinter", "")
                                                lfNone = Said("frmMsg", "cmdOK")
                                                fm.cmdRePrintOrder.PerformClick()
                                                fm.cmdExit.PerformClick()
                                            End Sub)
                       fm.QryOrder(gOPDate, lsPID)
                   End Sub)
            Assert.Contains("[CUT]", lsESC)
            Assert.Contains("點單> Q56 - 1", lsESC)
            AssertOrder(lsESC, "Q56")
            Assert.Contains("[CUT]", lsLPT)
            AssertOrder(lsLPT, "Q56")
            Assert.Contains("未設定點單出單機", lfNone())
        Finally
            DropOrder(lsPID)
        End Try
    End Sub

    <Fact>
    Public Sub PrintOrderListPrintsTheWholeOrder()
        TestEnv.Start()
        Dim fm As fmQryOrder = AP220.My.Forms.fmQryOrder
        Dim lsPID As String = NewOrder("Q57")
        Dim lsSlip As String = ""
        AddItem(lsPID, "12:30:00", "可樂", "", 30, 1)
        Try
            WithKP("OrderPrinter=ORDER1;PrintOrder58mm=;PrintOrderESC=",
                   Sub()
                       During("fmQryOrder", Sub()
                                                lsSlip = Slips(Sub() fm.cmdPrintOrderList.PerformClick())
                                                fm.cmdExit.PerformClick()
                                            End Sub)
                       fm.QryOrder(gOPDate, lsPID)
                   End Sub)
            Assert.Contains("Device: ORDER1", lsSlip)
            Assert.Contains("Q57-1 補印明細", lsSlip)
            AssertOrder(lsSlip, "Q57")
            Assert.Matches(Line("可樂", "1", "30"), lsSlip)
        Finally
            DropOrder(lsPID)
        End Try
    End Sub

    <Fact>
    Public Sub FireSendsRushSlipsAndMarksTheRows()
        TestEnv.Start()
        Dim fm As fmQryOrder = AP220.My.Forms.fmQryOrder
        Dim lsPID As String = NewOrder("Q58")
        Dim lsSlips As String = ""
        Sql("DELETE FROM XXCODE WHERE CodeType = @p0 AND Code = 'Fire'", gGrpID)
        Sql("INSERT INTO XXCODE (CodeType, Code, Dscp) VALUES (@p0, 'Fire', 'V')", gGrpID)   ' the group may fire
        Sql("DELETE FROM KPORT WHERE KPort = 'Q58'")
        Sql("INSERT INTO KPORT (KPort, KPortName, KPortType) VALUES ('Q58', 'KITCHEN1', 'K')")
        Try
            WithKP("OK_Printer=ORDER1",
                   Sub()
                       During("fmQryOrder", Sub()
                                                ClickRow(fm.fgOrder, 1)
                                                lsSlips = Slips(Sub() fm.cmdFire.PerformClick())
                                                fm.cmdExit.PerformClick()
                                            End Sub)
                       fm.QryOrder(gOPDate, lsPID)
                   End Sub)
            ' one slip for the item's kitchen port, one for OK_Printer
            Assert.Matches("Device: KITCHEN1[\s\S]*桌 號: Q58-1[\s\S]*\*\* 牛肉麵 X 2", lsSlips)
            Assert.Matches("Device: ORDER1[\s\S]*\*\* 牛肉麵 X 2", lsSlips)
            Assert.DoesNotContain("紅茶", lsSlips)
            Dim rs = Sql("SELECT Remark FROM ORDERI WHERE OrderPID = @p0 ORDER BY RNo", lsPID)
            Assert.Equal("*>", rs(0))
            rs.MoveNext()
            Assert.Equal("", rs(0))
        Finally
            Sql("DELETE FROM XXCODE WHERE CodeType = @p0 AND Code = 'Fire'", gGrpID)
            Sql("DELETE FROM KPORT WHERE KPort = 'Q58'")
            DropOrder(lsPID)
        End Try
    End Sub
#End Region

#Region "frmTM88"
    <Fact>
    Public Sub OrderSlipGoesTheWayTheRegistryChooses()
        TestEnv.Start()
        Dim lsPID As String = NewOrder("Q98")
        Try
            ' 58mm / ESC: PrintOrderS1, PrintOrder58S1 (VSPrinter), PrintOrderESC, PrintOrder58mm (ESC/POS)
            For Each lvRoute In {({"", ""}), ({"Y", ""}), ({"", "Y"}), ({"Y", "Y"})}
                Dim lsSlip As String = ""
                WithKP("PrintOrder58mm=" & lvRoute(0) & ";PrintOrderESC=" & lvRoute(1),
                       Sub() lsSlip = Slips(Sub() Assert.True(TM().PrintOrderS1(lsPID, "12:00:00", "ORDER1", ""))))
                Assert.Contains(If(lvRoute(1) = "Y", "[CUT]", "Device: ORDER1"), lsSlip)
                AssertOrder(lsSlip, "Q98")
            Next
            ' printing every round (ESC, 58mm ESC, LPT): a ~~~ line after the one earlier item, none
            ' above a first round
            AddItem(lsPID, "11:00:00", "滷蛋", "", 20, 1)
            Sql("UPDATE ORDERI SET FileDate = FileDate - interval '1 hour' WHERE OrderPID = @p0 AND OrderTime = '11:00:00'", lsPID)
            WithParam("PrintOrderListAll", "Y",
                      Sub()
                          For Each ls58mm In {"", "Y"}
                              For Each lsTime In {"12:00:00", "11:00:00"}
                                  Dim lsSlip As String = ""
                                  WithKP("PrintOrder58mm=" & ls58mm & ";PrintOrderESC=Y", Sub() lsSlip = Slips(Sub() Assert.True(TM().PrintOrderS1(lsPID, lsTime, "ORDER1", ""))))
                                  Assert.Equal(If(lsTime = "12:00:00", 1, 0), Regex.Matches(lsSlip, "~{4,}").Count)
                              Next
                          Next
                          Dim lsLPT As String = Slips(Sub() Assert.True(TM().TM_LPTorder(lsPID, "12:00:00", "LPT1")))
                          Assert.Matches("滷蛋[\s\S]*~~~~[\s\S]*牛肉麵", lsLPT)
                      End Sub)
        Finally
            DropOrder(lsPID)
        End Try
    End Sub

    <Fact>
    Public Sub SortedOrderSlipsListTheOrderItems()
        TestEnv.Start()
        Dim lsPID As String = NewOrder("Q97")
        Try
            WithParam("PrintOrderSort", "Y",
                      Sub()
                          For Each lvRoute In {({"Y", ""}), ({"", "Y"}), ({"Y", "Y"})}
                              Dim lsSlip As String = ""
                              WithKP("PrintOrder58mm=" & lvRoute(0) & ";PrintOrderESC=" & lvRoute(1),
                                     Sub() lsSlip = Slips(Sub() Assert.True(TM().PrintOrderS1(lsPID, "12:00:00", "ORDER1", ""))))
                              AssertOrder(lsSlip, "Q97")
                          Next
                          ' the LPT/COM order slip, sorted
                          Dim lsLPT As String = Slips(Sub() Assert.True(TM().TM_LPTorder(lsPID, "12:00:00", "LPT1")))
                          Assert.Contains("員: admin", lsLPT)
                          AssertOrder(lsLPT, "Q97")
                      End Sub)
        Finally
            DropOrder(lsPID)
        End Try
    End Sub

    <Fact>
    Public Sub KitchenListPrintsThroughEitherRoute()
        TestEnv.Start()
        Dim lsPID As String = NewOrder("Q99")
        Try
            ' the kitchen (RefKPType K) and the drinks (B) list, through VSPrinter or ESC/POS
            For Each lvRoute In {({"", False}), ({"Y", False}), ({"", True}), ({"Y", True})}
                Dim lsSlip As String = ""
                If lvRoute(1) Then Sql("UPDATE ORDERI SET RefKPType = 'B' WHERE OrderPID = @p0", lsPID)
                WithKP("PrintOKESC=" & lvRoute(0) & ";PrintOBESC=" & lvRoute(0),
                       Sub() lsSlip = Slips(Sub() Assert.True(TM().Print_KList(lsPID, "12:00:00", "KITCHEN1", lvRoute(1)))))
                Assert.Contains(If(lvRoute(0) = "Y", "[CUT]", "Device: KITCHEN1"), lsSlip)
                AssertOrder(lsSlip, "Q99", False)
            Next
            ' sorted by type, the merged lines still print whole, drinks of a longer type code too
            Sql("UPDATE ORDERI SET RefKPType = 'B1' WHERE OrderPID = @p0", lsPID)
            Dim lsSorted As String = ""
            WithParam("KPSortByType", "Y", Sub() WithKP("PrintOBESC=Y", Sub() lsSorted = Slips(Sub() Assert.True(TM().Print_KList(lsPID, "12:00:00", "KITCHEN1", True)))))
            Assert.Contains("[CUT]", lsSorted)
            AssertOrder(lsSorted, "Q99", False)
            ' an order of an earlier day, picked by its order date
            Dim lsDay As String = Format(CDate(gOPDate).AddDays(-1), "yyyy/MM/dd"), lsDated As String = ""
            Sql("UPDATE ORDERH SET OPDate = @p1::date, OrderDate = @p1::date WHERE OrderPID = @p0; UPDATE ORDERI SET OPDate = @p1::date, OrderDate = @p1::date WHERE OrderPID = @p0", lsPID, lsDay)
            WithKP("PrintOBESC=Y", Sub() lsDated = Slips(Sub() Assert.True(TM().Print_KList(lsPID, "12:00:00", "KITCHEN1", True, lsDay))))
            AssertOrder(lsDated, "Q99", False)
        Finally
            DropOrder(lsPID)
        End Try
    End Sub

    <Fact>
    Public Sub PackSlipGoesTheWayTheRegistryChoosesWithTheCustomer()
        TestEnv.Start()
        Dim lsPID As String = NewOrder("Q100", 91)   ' a delivery order: area 91, table = customer
        Sql("DELETE FROM Cust WHERE CustName = 'Q100'")
        Sql("INSERT INTO Cust (CustNo, CustName, Tel1, Mobile, BillAddr1) VALUES ('Q100', 'Q100', '', '0912000100', '中山路1號')")
        Try
            For Each lvRoute In {({"", ""}), ({"Y", ""}), ({"", "Y"}), ({"Y", "Y"})}
                Dim lsSlip As String = ""
                WithKP("PrintPack58mm=" & lvRoute(0) & ";PrintPackESC=" & lvRoute(1),
                       Sub() lsSlip = Slips(Sub() Assert.True(TM().PrintPack(lsPID, "12:00:00", "ORDER1"))))
                AssertOrder(lsSlip, "Q100", False)
                ' the ESC/POS pack slips print the customer's phone, the mobile when Tel1 is empty
                If lvRoute(1) = "Y" Then Assert.Contains("電話：0912000100", lsSlip)
            Next
            ' the ESC/POS pack slips sorted by type
            For Each ls58mm In {"", "Y"}
                Dim lsSorted As String = ""
                WithParam("KPSortByType", "Y", Sub() WithKP("PrintPack58mm=" & ls58mm & ";PrintPackESC=Y", Sub() lsSorted = Slips(Sub() Assert.True(TM().PrintPack(lsPID, "12:00:00", "ORDER1")))))
                Assert.Contains("[CUT]", lsSorted)
                AssertOrder(lsSorted, "Q100", False)
            Next
        Finally
            Sql("DELETE FROM Cust WHERE CustName = 'Q100'")
            DropOrder(lsPID)
        End Try
    End Sub

    <Fact>
    Public Sub CheckSlipGoesTheWayTheRegistryChooses()
        TestEnv.Start()
        Dim lsPID As String = NewOrder("Q101", 1, "Q101001")
        Dim lsApp As String = gvCustApp
        Dim lsCom2 As String = Environ("AP7_COM2")
        Sql("DELETE FROM OCHECK WHERE CheckNo = 'Q101001'")
        Sql("INSERT INTO OCHECK (OPDate, CheckDate, CheckNo, BillTime, OrderAmt, Service, CheckAmt, CashAmt, CustTotal, UserID) VALUES (@p0::date, @p0::date, 'Q101001', '12:30:00', 420, 42, 462, 462, 2, 'admin')", gOPDate)
        Sql("DELETE FROM Cust WHERE CustNo = 'Q101V'")
        Sql("INSERT INTO Cust (CustNo, CustName, TPoint) VALUES ('Q101V', 'Q101V', 88)")
        ' the cash machine's printer on COM2 is the receipt printer stand-in
        Environment.SetEnvironmentVariable("AP7_COM2", If(Environ("AP7_PRINTER") <> "", Environ("AP7_PRINTER"), "127.0.0.1:9100"))
        Try
            ' PrintCheckS1, PrintCheck58S1, PrintCheckESC, PrintCheck58mm, PrintCheck_RPSC
            For Each lvRoute In {({"", "", ""}), ({"Y", "", ""}), ({"", "Y", ""}), ({"Y", "Y", ""}), ({"", "Y", "RPSC"})}
                Dim lsSlip As String = ""
                gvCustApp = lvRoute(2)
                WithKP("PrintCheck58mm=" & lvRoute(0) & ";PrintCheckESC=" & lvRoute(1),
                       Sub() lsSlip = Slips(Sub() Assert.True(TM().PrintCheckS1("ORDER1", "Q101001", False))))
                AssertOrder(lsSlip, "Q101")
                Assert.Matches("(結帳額|總金額|總計):\s*462元", lsSlip)
            Next
            gvCustApp = lsApp
            Dim lsLPT As String = Slips(Sub() Assert.True(TM().TM_LPTCheck("LPT1", "Q101001")))
            AssertOrder(lsLPT, "Q101")
            Assert.Contains("總金額: 462元", lsLPT)
            For Each lsSlip In {Slips(Sub() TM().AVM_PrintCheck("Q101001", "")), Slips(Sub() TM().PrintCheck_K650("Q101001", ""))}
                AssertOrder(lsSlip, "Q101")
                Assert.Contains("總計:462元", lsSlip)
            Next
            Assert.Matches("退款憑單[\s\S]*退款金額: 50", Slips(Sub() TM().AVM_RefundNote(50, "")))
            ' a member's points on the ESC/POS receipt, without the member-name line
            Sql("UPDATE OCHECK SET VIPNo = 'Q101V' WHERE CheckNo = 'Q101001'")
            Dim lsVip As String = ""
            WithParam("InvPrintPoint", "Y", Sub() WithKP("PrintCheck58mm=;PrintCheckESC=Y", Sub() lsVip = Slips(Sub() Assert.True(TM().PrintCheckS1("ORDER1", "Q101001", False)))))
            Assert.Contains("累積點數: 88", lsVip)
            Assert.Contains("[CUT]", lsVip)
        Finally
            gvCustApp = lsApp
            Environment.SetEnvironmentVariable("AP7_COM2", lsCom2)
            Sql("DELETE FROM OCHECK WHERE CheckNo = 'Q101001'; DELETE FROM Cust WHERE CustNo = 'Q101V'")
            DropOrder(lsPID)
        End Try
    End Sub

    <Fact>
    Public Sub KitchenPortTicketsNumberEachItemAndMarkReprints()
        TestEnv.Start()
        Dim lsPID As String = NewOrder("Q102")
        AddItem(lsPID, "12:30:00", "紅茶", "", 40, -1)    ' a return: its ticket prints red
        Try
            Dim lsSlips As String = Slips(Sub() Assert.True(TM().PrintKPort(lsPID, "12:00:00", "Q102", "KITCHEN1", "Y", "Y", False)))
            ' the list of the batch, then a numbered ticket per item
            Assert.Matches("出菜單-\d{4}[\s\S]*Q102-1[\s\S]*" & Line("牛肉麵", "2") & "[\s\S]*" & Line("紅茶", "3"), lsSlips)
            Assert.Matches("K-(\d{4})\s+Q102-1\n[^\n]*\n\s*" & Line("牛肉麵", "2"), lsSlips)
            Dim rs = Sql("SELECT count(*) FROM ORDERI WHERE OrderPID = @p0 AND OrderTime = '12:00:00' AND KSMark <> ''", lsPID)
            Assert.Equal(2, CInt(rs(0)))
            ' ITEM mode: a ticket per summed item, the second print marks the tickets 補, a return prints red
            Sql("UPDATE ORDERI SET KSMark = '' WHERE OrderPID = @p0", lsPID)
            WithParam("KPSortByType", "ITEM",
                      Sub()
                          Dim lsFirst As String = Slips(Sub() TM().PrintKPort(lsPID, "12:00:00", "Q102", "KITCHEN1", "N", "Y", False))
                          Dim lsNo As String = Regex.Match(lsFirst, "K-(\d{4})\s+Q102-1\n[^\n]*\n\s*牛肉麵").Groups(1).Value
                          Assert.NotEqual("", lsNo)
                          Assert.Matches(Line("紅茶", "3"), lsFirst)
                          Assert.Contains("K-補" & lsNo & "  Q102-1", Slips(Sub() TM().PrintKPort(lsPID, "12:00:00", "Q102", "KITCHEN1", "N", "Y", False)))
                          Assert.Matches("<RED>[\s\S]*\[退\]紅茶\s+-1", Slips(Sub() TM().PrintKPort(lsPID, "12:30:00", "Q102", "KITCHEN1", "N", "Y", False)))
                      End Sub)
        Finally
            DropOrder(lsPID)
        End Try
    End Sub

    <Fact>
    Public Sub PreOrderSlipsListTheOrderedItems()
        TestEnv.Start()
        Sql("DELETE FROM PO_H WHERE OrderNo = 'Q103'")
        Sql("DELETE FROM PO_I WHERE OrderNo = 'Q103'")
        Sql("INSERT INTO PO_H (OrderNo, OrderDate, CustName, ShipCustName, Tel1, ShipTel1, ShipAddr, ShipDate, ShipTime, Amt) VALUES ('Q103', @p0::date, '陳先生', '預點A', '0911', '0911', '中正路', @p0::date, '18:00', 420)", gOPDate)
        Sql("INSERT INTO PO_I (OrderNo, OrderDate, ListNo, TypeNo, ItemName, Qty, Price, Amt) VALUES ('Q103', @p0::date, 1, 1, '牛肉麵', 2, 150, 300), ('Q103', @p0::date, 2, 1, '紅茶', 3, 40, 120)", gOPDate)
        Try
            For Each lsSlip In {Slips(Sub() Assert.True(TM().Print_PH("ORDER1", "Q103"))), Slips(Sub() TM().PrintOrderMPO("Q103", "ORDER1"))}
                Assert.Contains("預點A", lsSlip)
                Assert.Matches(Line("牛肉麵", "2", "300"), lsSlip)
                Assert.Matches(Line("紅茶", "3", "120"), lsSlip)
            Next
            Dim lsMPO58 As String = Slips(Sub() TM().PrintOrderMPO_58mm("Q103", "ORDER1"))
            Assert.Matches("預點單 - Q103[\s\S]*" & Line("牛肉麵", "2") & "[\s\S]*" & Line("紅茶", "3"), lsMPO58)
            ' purchase orders: unit price and quantity, and the order amount
            For Each lsSlip In {Slips(Sub() TM().Print_PO("Q103", "", "ORDER1")), Slips(Sub() TM().Print_POESC("Q103", "", "ORDER1"))}
                Assert.Matches("訂單編號:Q103[\s\S]*金額:420[\s\S]*牛肉麵\s+150\s+2\b[\s\S]*紅茶\s+40\s+3\b", lsSlip)
            Next
            Assert.Matches("訂單編號： Q103[\s\S]*客戶姓名： 陳先生", Slips(Sub() Assert.True(TM().Print_PP("ORDER1", "Q103"))))
        Finally
            Sql("DELETE FROM PO_H WHERE OrderNo = 'Q103'")
            Sql("DELETE FROM PO_I WHERE OrderNo = 'Q103'")
        End Try
    End Sub

    <Fact>
    Public Sub QRCodeSlipsCarryTheTableLink()
        TestEnv.Start()
        Dim lsPID As String = NewOrder("Q104")
        Try
            Assert.Matches("桌:Q104[\s\S]*\[QR http[^\]]*\?tblid=Q104&PassCode=P104\][\s\S]*\[CUT\]", Slips(Sub() TM().EscMPO_QRCode_MQR("ORDER1", "Q104", "P104", "", lsPID)))
            Assert.Matches("桌號: Q104[\s\S]*\[QR http[^\]]*\?tblid=Q104&PassCode=P104\]", Slips(Sub() TM().PrintMPO_QRCode("ORDER1", "Q104", "P104", "")))
            Assert.Matches("\[QR http[^\]]*index\.html\?tableName=Q104&PassCode=P104\]", Slips(Sub() TM().PrintMPO_QRCode_Tagfans("ORDER1", "Q104", "P104", "")))
            Assert.Matches("\[GS \( L[\s\S]*\[CUT\]", Slips(Sub() TM().Print_Promo("ORDER1", "UCC")))
            WithParam("SCLinkQRCode", "http://127.0.0.1/q?d=日期&t=桌號",
                      Sub() Assert.Matches("\[QR http://127.0.0.1/q\?d=[^&]*&t=" & lsPID & "\][\s\S]*\[CUT\]",
                                           Slips(Sub() TM().SCLink_PrintQRCode("ORDER1", lsPID, True))))
            ' an order slip with the table's ordering code ahead of it
            WithParam("PrintOrderOpenCode", "Y",
                      Sub()
                          Dim lsSlip As String = ""
                          WithKP("PrintOrder58mm=;PrintOrderESC=", Sub() lsSlip = Slips(Sub() TM().PrintOrderS1(lsPID, "", "ORDER1", "")))
                          Assert.Contains("?tblid=Q104]", lsSlip)
                          AssertOrder(lsSlip, "Q104")
                      End Sub)
        Finally
            DropOrder(lsPID)
        End Try
    End Sub

    <Fact>
    Public Sub OtherSlipsArrive()
        TestEnv.Start()
        Assert.Contains("號碼: 5001", Slips(Sub() Assert.True(TM().PrintToGo("ORDER1", "Q105001"))))
        Assert.Matches("<換桌通知>\s+Q105\s+轉到: Q106\s+客人要求", Slips(Sub() Assert.True(TM().PrintChgNote("ORDER1", "Q105", "Q106", "客人要求"))))
        Assert.Matches("桌號:Q105\s+最後點餐時間至13:30:00為止", Slips(Sub() TM().PrintRemSlip("ORDER1", "Q105", "13:30:00", "14:00")))
        Assert.Matches("卡號:4311-XXXX[\s\S]*卡別:VISA  金額:462[\s\S]*授權碼:A12345[\s\S]*\[CUT\]",
                       Slips(Sub() Assert.True(TM().PrintEDCSlip("ORDER1", "4311-XXXX|台灣銀行|VISA|2026/01/02 12:30|A12345|000001|T0001|462"))))
        Assert.Matches("Device: ORDER1[\s\S]*出單機[\s\S]*測試項目品名", Slips(Sub() Assert.True(TM().TestPrintU220("ORDER1", 1))))
    End Sub
#End Region
End Class
