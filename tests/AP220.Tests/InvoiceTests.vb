Imports System.IO
Imports System.Reflection
Imports AP220

''' <summary>
''' The invoice tab of fmAP220. Each test adds its own invoices of the business day
''' on the track "ZZ" and a random block, with their bills and order lines, and removes them after.
''' </summary>
Public Class InvoiceTests
    Implements IDisposable

    Private ReadOnly msBlock As String = Format(New Random().Next(1000, 9999), "0000")
    Private ReadOnly msInvE As String = gvInvE
    Private ReadOnly msUseInvE As String = gvUseInvE
    Private moForm As fmAP220

    Public Sub New()
        TestEnv.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If moForm IsNot Nothing Then moForm.Dispose()
        gvInvE = msInvE
        gvUseInvE = msUseInvE
        Sql("DELETE FROM INVOICE WHERE InvNo LIKE @p0 OR Remark LIKE @p0", "ZZ" & msBlock & "%")
        Sql("DELETE FROM InvE WHERE InvNo LIKE @p0", "ZZ" & msBlock & "%")
        Sql("DELETE FROM OCHECK WHERE CheckNo LIKE @p0", "%" & msBlock & "__")
        Sql("DELETE FROM ORDERI WHERE RefCheckNo LIKE @p0", "%" & msBlock & "__")
        Sql("DELETE FROM ORDERH WHERE CheckNo LIKE @p0", "%" & msBlock & "__")
    End Sub

    ''' <summary>Invoice ZZ&lt;block&gt;&lt;piNo&gt; of the business day for 100 (a 牛肉麵 and a 紅茶 on
    ''' its bill &lt;yyMMdd&gt;&lt;block&gt;&lt;piNo&gt;), from psPOSID (default this POS).</summary>
    Private Function NewInv(ByVal piNo As Integer, Optional ByVal psPOSID As String = "", Optional ByVal psCheckDate As String = "") As String
        Dim lsCheckNo As String = CheckNo(piNo, psCheckDate)
        If psPOSID = "" Then psPOSID = gPOSID
        Sql("INSERT INTO OCHECK (OPDate, CheckDate, CheckNo, OrderAmt, CheckAmt, CashAmt, POSID) VALUES (@p0, @p0, @p1, 100, 100, 100, @p2)", gOPDate, lsCheckNo, psPOSID)
        Sql("INSERT INTO ORDERI (OrderDate, TypeNo, ItemName, Price, Qty, Amt, RefCheckNo) VALUES (@p0, 1, '牛肉麵', 80, 1, 80, @p1), (@p0, 2, '紅茶', 20, 1, 20, @p1)", gOPDate, lsCheckNo)
        Sql("INSERT INTO INVOICE (OPDate, InvDate, InvNo, CheckNo, InvAmt, POSID, StoreID) VALUES (@p0, @p0, @p1, @p2, 100, @p3, @p4)", gOPDate, InvNo(piNo), lsCheckNo, psPOSID, gStoreID)
        Return InvNo(piNo)
    End Function

    Private Function InvNo(ByVal piNo As Integer) As String
        Return "ZZ" & msBlock & Format(piNo, "0000")
    End Function

    Private Function CheckNo(ByVal piNo As Integer, Optional ByVal psDate As String = "") As String
        Return Format(CDate(If(psDate = "", gOPDate, psDate)), "yyMMdd") & msBlock & Format(piNo, "00")
    End Function

    ''' <summary>One column of the invoice row.</summary>
    Private Function Col(ByVal psInvNo As String, ByVal psColumn As String) As String
        Return Sql("SELECT " & psColumn & " FROM INVOICE WHERE InvNo = @p0", psInvNo)(0) & ""
    End Function

    ''' <summary>fmAP220 as the program starts it, with e-invoices on or off, on its invoice tab.</summary>
    Private Function OpenTab(ByVal pbInvE As Boolean) As fmAP220
        gvInvE = If(pbInvE, "Y", "")
        gvUseInvE = If(pbInvE, "Y", "N")
        moForm = New fmAP220
        moForm.Show()
        moForm.TabPage.SelectedIndex = 5
        Return moForm
    End Function

    ''' <summary>Selects the grid row of the invoice (-1: none).</summary>
    Private Sub Pick(ByVal psInvNo As String)
        moForm.fgINV.Row = If(psInvNo = "", -1, moForm.fgINV.FindRow(psInvNo, 1, 2))
    End Sub

    ''' <summary>
    ''' Runs poAction and answers the modal windows it opens, in order, with psAnswers: "form:button"
    ''' or "form:button:value" (value typed into txtInput, or the grid row whose first cell it is
    ''' selected). A window beyond them is closed and marked "!". Returns "form: text" per window.
    ''' </summary>
    Private Shared Function Dialogs(ByVal poAction As Action, ByVal ParamArray psAnswers() As String) As String
        Dim lsSeen As New List(Of String)
        Dim liNext As Integer = 0
        Dim loTimer As New Timer With {.Interval = 100}
        AddHandler loTimer.Tick,
            Sub()
                For Each loForm As Form In Application.OpenForms
                    If loForm.Modal AndAlso loForm.Visible AndAlso loForm.DialogResult = DialogResult.None Then
                        Dim lsText As String = FormText(loForm)
                        Dim laAns() As String = Split(If(liNext > UBound(psAnswers), "", psAnswers(liNext)), ":", 3)
                        If laAns(0) <> loForm.Name AndAlso laAns(0) <> "*" Then
                            lsSeen.Add("!" & loForm.Name & ": " & lsText)
                            loForm.DialogResult = DialogResult.Cancel
                            Exit For
                        End If
                        lsSeen.Add(loForm.Name & ": " & lsText)
                        liNext += 1
                        If laAns.Length > 2 Then
                            For Each loCtl As Control In loForm.Controls.Find("txtInput", True)
                                loCtl.Text = laAns(2)
                            Next
                            For Each loGrid As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic In FindGrids(loForm)
                                loGrid.Row = loGrid.FindRow(laAns(2), 1, 0)
                            Next
                        End If
                        ButtonOf(loForm, laAns(1)).PerformClick()
                        Exit For
                    End If
                Next
            End Sub
        loTimer.Start()
        Try
            poAction()
        Finally
            loTimer.Stop()
            loTimer.Dispose()
        End Try
        Return String.Join(vbLf, lsSeen)
    End Function

    ''' <summary>The labels' texts of a window and the rows of its grids.</summary>
    Private Shared Function FormText(ByVal poCtl As Control) As String
        Dim lsText As String = ""
        For Each loCtl As Control In poCtl.Controls
            If TypeOf loCtl Is Label Then
                lsText &= loCtl.Text & " "
            ElseIf TypeOf loCtl Is C1.Win.C1FlexGrid.Classic.C1FlexGridClassic Then
                Dim loGrid = CType(loCtl, C1.Win.C1FlexGrid.Classic.C1FlexGridClassic)
                For liRow = 0 To loGrid.Rows - 1
                    For liCol = 0 To loGrid.Cols - 1
                        lsText &= loGrid(liRow, liCol) & "|"
                    Next
                    lsText &= ";"
                Next
            Else
                lsText &= FormText(loCtl)
            End If
        Next
        Return lsText
    End Function

    ''' <summary>The button named psButton, or else the one whose caption is psButton.</summary>
    Private Shared Function ButtonOf(ByVal poCtl As Control, ByVal psButton As String) As Button
        If poCtl.Name = psButton OrElse (TypeOf poCtl Is Button AndAlso poCtl.Text.Replace("&", "") = psButton) Then Return poCtl
        For Each loCtl As Control In poCtl.Controls
            ButtonOf = ButtonOf(loCtl, psButton)
            If ButtonOf IsNot Nothing Then Exit Function
        Next
        Return Nothing
    End Function

    Private Shared Function FindGrids(ByVal poCtl As Control) As List(Of C1.Win.C1FlexGrid.Classic.C1FlexGridClassic)
        FindGrids = New List(Of C1.Win.C1FlexGrid.Classic.C1FlexGridClassic)
        For Each loCtl As Control In poCtl.Controls
            If TypeOf loCtl Is C1.Win.C1FlexGrid.Classic.C1FlexGridClassic Then FindGrids.Add(loCtl) Else FindGrids.AddRange(FindGrids(loCtl))
        Next
    End Function

    ''' <summary>Raises a mouse event of the grid as the user's click or double-click does.</summary>
    Private Sub Mouse(ByVal psEvent As String)
        GetType(Control).GetMethod("On" & psEvent, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(moForm.fgINV, New Object() {EventArgs.Empty})
    End Sub

    ''' <summary>What the receipt-printer stand-in printed from ldFrom on (its readable copies), after
    ''' waiting up to 5 s for piJobs jobs.</summary>
    Private Shared Function Printed(ByVal ldFrom As Date, ByVal piJobs As Integer) As String
        Dim lsFiles As String() = {}
        Dim ldEnd As Date = Now.AddSeconds(5)
        Do
            Application.DoEvents()
            If Directory.Exists("printer") Then lsFiles = Directory.GetFiles("printer", "*.txt").Where(Function(f) File.GetLastWriteTime(f) >= ldFrom).ToArray()
        Loop Until lsFiles.Length >= piJobs OrElse Now > ldEnd
        Return Join(lsFiles.OrderBy(Function(f) f).Select(Function(f) File.ReadAllText(f)).ToArray(), vbLf)
    End Function

    Private Shared Function InvEFile(ByVal psSub As String, ByVal psName As String) As String
        Dim lsFile As String = "InvE/" & psSub & "/" & psName
        Return If(File.Exists(lsFile), File.ReadAllText(lsFile, Text.Encoding.GetEncoding(950)).TrimEnd(), Nothing)
    End Function

    <Fact>
    Public Sub BrowseListsTheDaysInvoicesAndAClickShowsBillAndCarrier()
        Dim lsInv1 As String = NewInv(1), lsInv2 As String = NewInv(2)
        Sql("INSERT INTO InvE (OPDate, InvNo, ListNo, LineType, LineText) VALUES (@p0, @p1, 0, 'CarrierCode', '/ABC+123')", gOPDate, lsInv2)
        OpenTab(False)
        With moForm.fgINV
            Assert.True(.FindRow(lsInv1, 1, 2) > 0)
            Pick(lsInv2)
            Assert.Equal(CheckNo(2), .Item(.Row, 4))
            Assert.Equal(100D, CDec(.Item(.Row, 10)))
        End With
        Mouse("Click")
        Assert.Equal("結帳單號:" & CheckNo(2) & " 載具號碼:/ABC+123", moForm.lblMsg.Text)
        Pick(lsInv1)
        Mouse("Click")
        Assert.Equal("結帳單號:" & CheckNo(1), moForm.lblMsg.Text)
    End Sub

    <Fact>
    Public Sub DoubleClickListsTheEInvoiceLinesAndNothingWithoutLines()
        Dim lsInv1 As String = NewInv(1), lsInv2 As String = NewInv(2)
        Sql("INSERT INTO InvE (OPDate, InvNo, ListNo, LineType, LineText) VALUES (@p0, @p1, 0, 'Random', '4711'), (@p0, @p1, 1, '', '牛肉麵:1:80: :80')", gOPDate, lsInv1)
        OpenTab(False)
        Pick(lsInv1)
        Dim lsSeen As String = Dialogs(Sub() Mouse("DoubleClick"), "frmSelect:cmdOK")
        Assert.Contains("0|Random|4711|;1||牛肉麵:1:80: :80|;", lsSeen)
        Pick(lsInv2)
        Assert.Equal("", Dialogs(Sub() Mouse("DoubleClick")))
        Pick("")
        Assert.Equal("", Dialogs(Sub() Mouse("DoubleClick")))
    End Sub

    <Fact>
    Public Sub VoidMarksTheInvoiceAndItsBillAndWritesTheVoidFile()
        Dim lsInvs As String() = {NewInv(1), NewInv(2)}
        OpenTab(True)
        For liNo = 1 To 2
            Pick(lsInvs(liNo - 1))
            Assert.Equal("frmSure: 發票號碼:" & InvNo(liNo) & vbCrLf & "交易編號:" & CheckNo(liNo) & vbCrLf & "請確定是否要作廢此筆交易? ",
                         Dialogs(Sub() moForm.cmdUpdate.PerformClick(), "frmSure:cmdYes"))
            Assert.Equal("X", Col(InvNo(liNo), "DelMark"))
            Assert.Equal("X", moForm.fgINV(moForm.fgINV.Row, 1))
            Assert.Equal("X", Sql("SELECT DelMark FROM OCHECK WHERE CheckNo = @p0", CheckNo(liNo))(0))
            Assert.StartsWith(gOPDate & "," & Format(Now, "yyyy/MM/dd") & ",", InvEFile("Void", InvNo(liNo) & ".TXT"))
        Next
    End Sub

    <Fact>
    Public Sub VoidRefusesAVoidedInvoiceAnotherPOSAndAMovedBusinessDate()
        Dim lsInv1 As String = NewInv(1), lsInv2 As String = NewInv(2, "ZZ9")
        Dim lsInv3 As String = NewInv(3, "", CDate(gOPDate).AddDays(-1).ToString("yyyy/MM/dd"))
        Sql("UPDATE INVOICE SET DelMark = 'X' WHERE InvNo = @p0", lsInv1)
        OpenTab(True)
        Pick(lsInv1)
        Assert.Equal("frmMsg: 本發票已作廢 ", Dialogs(Sub() moForm.cmdUpdate.PerformClick(), "frmMsg:cmdOK"))
        Pick(lsInv2)
        Assert.Equal("frmMsg: 電子發票必需在同一台POS機上作異動處理 ", Dialogs(Sub() moForm.cmdUpdate.PerformClick(), "frmMsg:cmdOK"))
        Pick(lsInv3)
        Assert.Equal("frmMsg: 本發票已修改過營業日, 無法由POS作廢! ", Dialogs(Sub() moForm.cmdUpdate.PerformClick(), "frmMsg:cmdOK"))
        Pick("")
        Assert.Equal("", Dialogs(Sub() moForm.cmdUpdate.PerformClick()))
        Assert.Equal(0, Sql("SELECT count(*) FROM OCHECK WHERE CheckNo LIKE @p0 AND DelMark = 'X'", "%" & msBlock & "__")(0))
        Assert.Equal("", Col(lsInv2, "DelMark") & Col(lsInv3, "DelMark"))
    End Sub

    <Fact>
    Public Sub VoidAndReissueSavesTheBillLinesAndVoidsOnlyTheInvoice()
        Dim lsFile As String = App.Path & "/TxnTmp_" & gPOSID & ".txt"
        Dim lsInv1 As String = NewInv(1), lsInv2 As String = NewInv(2)
        Sql("DELETE FROM ORDERI WHERE RefCheckNo = @p0", CheckNo(2))
        OpenTab(True)
        Pick(lsInv1)
        Assert.DoesNotContain("!", Dialogs(Sub() moForm.cmdReDoTxn.PerformClick(), "frmSure:cmdYes"))
        Dim lsLines As String() = File.ReadAllLines(lsFile, Text.Encoding.GetEncoding(950))
        Assert.Equal(2, lsLines.Length)
        Assert.StartsWith("1" & vbTab & "牛肉麵" & vbTab, lsLines(0))
        Assert.StartsWith("2" & vbTab & "紅茶" & vbTab, lsLines(1))
        ' A bill without order lines: the message, and the invoice is voided all the same.
        Pick(lsInv2)
        Assert.Contains("frmMsg: 產生TxnTmp_" & gPOSID & ".txt失敗", Dialogs(Sub() moForm.cmdReDoTxn.PerformClick(), "frmSure:cmdYes", "frmMsg:cmdOK"))
        Assert.Equal("XX", Col(lsInv1, "DelMark") & Col(lsInv2, "DelMark"))
        Assert.Equal(0, Sql("SELECT count(*) FROM OCHECK WHERE CheckNo LIKE @p0 AND DelMark = 'X'", "%" & msBlock & "__")(0))
        Assert.NotNull(InvEFile("Void", lsInv2 & ".TXT"))
        Assert.Equal("", moForm.cmdUpdate.Tag)
        File.Delete(lsFile)
    End Sub

    <Fact>
    Public Sub VoidMarkTogglesAndWithdrawsOrCancelsTheVoidFile()
        Dim lsInv1 As String = NewInv(1), lsInv2 As String = NewInv(2)
        OpenTab(True)
        For Each lsInv In {lsInv1, lsInv2}
            Pick(lsInv)
            Dialogs(Sub() moForm.cmdInvDelMark.PerformClick())
            Assert.Equal("X", Col(lsInv, "DelMark"))
            Assert.NotNull(InvEFile("Void", lsInv & ".TXT"))
        Next
        Assert.Equal(0, Sql("SELECT count(*) FROM OCHECK WHERE CheckNo LIKE @p0 AND DelMark = 'X'", "%" & msBlock & "__")(0))
        ' Still waiting in Void\: the file is withdrawn. Already sent: an Unvoid file goes out.
        File.Delete("InvE/Void/" & lsInv2 & ".TXT")
        For Each lsInv In {lsInv1, lsInv2}
            Pick(lsInv)
            Dialogs(Sub() moForm.cmdInvDelMark.PerformClick())
            Assert.Equal("", Col(lsInv, "DelMark"))
            Assert.Equal("", moForm.fgINV(moForm.fgINV.Row, 1))
        Next
        Assert.Null(InvEFile("Void", lsInv1 & ".TXT"))
        Assert.Null(InvEFile("Unvoid", lsInv1 & ".TXT"))
        Assert.StartsWith(lsInv2 & "," & gOPDate & ",," & Format(Now, "yyyy/MM/dd") & ",", InvEFile("Unvoid", lsInv2 & ".TXT"))
        Assert.EndsWith(",操作錯誤", InvEFile("Unvoid", lsInv2 & ".TXT"))
        Pick("")
        Dialogs(Sub() moForm.cmdInvDelMark.PerformClick())
        Assert.Equal("", Col(lsInv1, "DelMark"))
    End Sub

    <Fact>
    Public Sub ReprintPrintsTheInvoiceOrOnlyTheDetailOfACarrierInvoice()
        Dim lsInv1 As String = NewInv(1), lsInv2 As String = NewInv(2)
        Sql("INSERT INTO InvE (OPDate, InvNo, ListNo, LineType, LineText) VALUES (@p0, @p1, 0, 'CheckNo', @p2), (@p0, @p1, 0, 'CarrierType', '3J0002'), (@p0, @p1, 0, 'CarrierCode', '/ABC+123'), (@p0, @p1, 1, '', '牛肉麵:1:80: :80')", gOPDate, lsInv2, CheckNo(2))
        ' an invoice issued at another time prints that time, not the time of the reprint
        Sql("UPDATE INVOICE SET FileDate = '2020-01-02 03:04:05' WHERE InvNo = @p0", lsInv1)
        OpenTab(True)
        Dim ldFrom As Date = Now.AddSeconds(-1)
        Pick(lsInv1)
        ' Without QRDLL.dll the QR code's encryption fails into the code's error message.
        Dim lsSeen As String = Dialogs(Sub() moForm.cmdRePrintInv.PerformClick(), "frmMsg:cmdOK", "frmMsg:cmdOK")
        Assert.StartsWith("frmMsg: 補印發票標示補印字樣", lsSeen)
        Assert.Contains(vbLf & "frmMsg: QRCodeAES", lsSeen)
        ' The missing InvE lines are made from the bill first.
        Assert.Equal(2, Sql("SELECT count(*) FROM InvE WHERE InvNo = @p0 AND ListNo > 0", lsInv1)(0))
        Pick(lsInv2)
        Assert.Equal("frmMsg: " & lsInv2 & " 使用載具，僅補印明細 ", Dialogs(Sub() moForm.cmdRePrintInv.PerformClick(), "frmMsg:cmdOK"))
        Dim lsPrinted As String = Printed(ldFrom, 2)
        Assert.Contains("電子發票證明聯", lsPrinted)
        Assert.Contains("ZZ-" & Mid(lsInv1, 3), lsPrinted)
        Assert.Contains("2020-01-02 03:04:05", lsPrinted)
        Assert.Contains("發票號碼:ZZ-" & Mid(lsInv2, 3), lsPrinted)
        Assert.Contains("載具:3J0002 /ABC+123", lsPrinted)
        Pick("")
        Assert.Equal("", Dialogs(Sub() moForm.cmdRePrintInv.PerformClick()))
    End Sub

    <Fact>
    Public Sub ExportWritesTheInvoiceGridAsCSV()
        Dim lsInv1 As String = NewInv(1), lsInv2 As String = NewInv(2)
        Dim lsFile As String = App.Path & "/../DAT/發票檔_" & Format(CDate(gOPDate), "yyyyMMdd") & ".CSV"
        File.Delete(lsFile)
        OpenTab(False)
        Dialogs(Sub() moForm.cmdSaveInv.PerformClick(), "*:Cancel")
        Assert.False(File.Exists(lsFile))
        Dialogs(Sub() moForm.cmdSaveInv.PerformClick(), "*:Save")
        Dim lsText As String = File.ReadAllText(lsFile)
        Assert.StartsWith("序號,作廢,發票號碼,", lsText)
        Assert.Contains("," & lsInv1 & ",," & CheckNo(1) & ",", lsText)
        Assert.Contains("," & lsInv2 & ",," & CheckNo(2) & ",", lsText)
        File.Delete(lsFile)
    End Sub

    <Fact>
    Public Sub DeleteRecordClearsTheInvoiceAndKeepsItsNumberInRemark()
        Dim lsInv1 As String = NewInv(1), lsInv2 As String = NewInv(2)
        OpenTab(False)
        Pick(lsInv1)
        Dialogs(Sub() moForm.cmdRemoveInvoice.PerformClick(), "frmSure:cmdNo")
        Assert.Equal(CheckNo(1), Col(lsInv1, "CheckNo"))
        For Each liNo In {1, 2}
            Pick(InvNo(liNo))
            Dialogs(Sub() moForm.cmdRemoveInvoice.PerformClick(), "frmSure:cmdYes")
            Dim loRS = Sql("SELECT InvNo, CheckNo, to_char(InvDate, 'YYYY/MM/DD') || to_char(OPDate, 'YYYY/MM/DD') FROM INVOICE WHERE Remark = @p0", InvNo(liNo) & "/" & CheckNo(liNo))
            Assert.Equal("XX||2000/01/012000/01/01", loRS(0) & "|" & loRS(1) & "|" & loRS(2))
        Next
        Assert.Equal("XX", moForm.fgINV(moForm.fgINV.Row, 2))
    End Sub

    <Fact>
    Public Sub ChangeNumberTakesTenCharactersOrStepsByOne()
        Dim lsInv1 As String = NewInv(1), lsInv2 As String = NewInv(2), lsInv3 As String = NewInv(3)
        OpenTab(False)
        Pick(lsInv1)
        Dialogs(Sub() moForm.cmdUpdateInvNo.PerformClick(), "frmANumKey:cmdOK:" & InvNo(11))
        Assert.Equal(InvNo(11), moForm.fgINV(moForm.fgINV.Row, 2))
        Pick(lsInv2)
        Dialogs(Sub() moForm.cmdUpdateInvNoMinus.PerformClick())
        Assert.Equal(lsInv3, moForm.fgINV(moForm.fgINV.Row, 2))
        moForm.cmdUpdateInvNoAdd.PerformClick()
        Assert.Equal(CheckNo(2), Col(InvNo(1), "CheckNo"))
        Assert.Equal(CheckNo(3), Col(InvNo(4), "CheckNo"))
        Assert.Equal(CheckNo(1), Col(InvNo(11), "CheckNo"))
        ' Nine characters; no row.
        Pick(InvNo(11))
        Dialogs(Sub() moForm.cmdUpdateInvNo.PerformClick(), "frmANumKey:cmdOK:" & Left(InvNo(12), 9))
        Assert.Equal("發票號碼必需是10碼", moForm.lblMsg.Text)
        Pick("")
        moForm.cmdUpdateInvNoAdd.PerformClick()
        Assert.Equal("請先點選要修改的發票..", moForm.lblMsg.Text)
        Assert.Equal(CheckNo(1), Col(InvNo(11), "CheckNo"))
    End Sub

    <Fact>
    Public Sub RenumberFollowingInvoicesStopsAtAnotherPOS()
        Dim lsInv1 As String = NewInv(1), lsInv2 As String = NewInv(5), lsInv3 As String = NewInv(9), lsInv4 As String = NewInv(20, "ZZ9")
        OpenTab(False)
        Pick(lsInv1)
        Dim lsSeen As String = Dialogs(Sub() moForm.cmdInvNoAdd.PerformClick(), "frmSure:cmdYes", "frmSure:cmdYes", "frmMsg:cmdOK")
        Assert.Contains("->發票:" & lsInv4 & "的POSID不同, 停止往下調整", lsSeen)
        Assert.EndsWith("frmMsg: 已調整2筆資料" & vbCrLf & " ", lsSeen)
        Assert.Equal(CheckNo(5) & CheckNo(9) & CheckNo(20), Col(InvNo(2), "CheckNo") & Col(InvNo(3), "CheckNo") & Col(lsInv4, "CheckNo"))
        ' The last row; no row.
        moForm.fgINV.Row = moForm.fgINV.Rows - 1
        moForm.cmdInvNoAdd.PerformClick()
        Assert.Equal("這是最後一張發票..", moForm.lblMsg.Text)
        Pick("")
        moForm.cmdInvNoAdd.PerformClick()
        Assert.Equal("請先點選要修改的發票..", moForm.lblMsg.Text)
    End Sub

    <Fact>
    Public Sub CardNumberGoesToRemarkWithItsCardType()
        Dim lsInv1 As String = NewInv(1), lsInv2 As String = NewInv(2)
        OpenTab(False)
        Pick(lsInv1)
        Dialogs(Sub() moForm.cmdUpdateINVremark.PerformClick(), "frmANumKey:cmdOK:4111111111111111")
        Pick(lsInv2)
        Dialogs(Sub() moForm.cmdUpdateINVremark.PerformClick(), "frmANumKey:cmdOK:")
        Assert.Equal("C/N:4111111111111111|VISA", Col(lsInv1, "Remark") & "|" & Col(lsInv1, "CardType"))
        Assert.Equal("信用卡|", Col(lsInv2, "Remark") & "|" & Col(lsInv2, "CardType"))
        Assert.Equal("信用卡", moForm.fgINV(moForm.fgINV.Row, 12))
        Pick("")
        moForm.cmdUpdateINVremark.PerformClick()
        Assert.Equal("請先點選要修改的發票..", moForm.lblMsg.Text)
    End Sub

    <Fact>
    Public Sub CardTypeIsPickedFromTheCodesAndNeedsThem()
        Dim lsInv1 As String = NewInv(1), lsInv2 As String = NewInv(2)
        OpenTab(False)
        Pick(lsInv1)
        Dialogs(Sub() moForm.cmdUpdateCardType.PerformClick(), "frmCombo:cmdOK:MASTER")
        Pick(lsInv2)
        Dialogs(Sub() moForm.cmdUpdateCardType.PerformClick(), "frmCombo:cmdOK:JCB")
        Assert.Equal("MASTER|JCB", Col(lsInv1, "CardType") & "|" & Col(lsInv2, "CardType"))
        Assert.Equal("JCB", moForm.fgINV(moForm.fgINV.Row, 13))
        Dim loCodes = Sql("SELECT Code, Dscp FROM xxCODE WHERE CodeType = 'CardType'")
        Sql("DELETE FROM xxCODE WHERE CodeType = 'CardType'")
        Try
            Assert.Equal("frmMsg: 卡別代碼未建檔 ", Dialogs(Sub() moForm.cmdUpdateCardType.PerformClick(), "frmMsg:cmdOK"))
        Finally
            Do Until loCodes.EOF
                Sql("INSERT INTO xxCODE (CodeType, Code, Dscp) VALUES ('CardType', @p0, @p1)", loCodes(0), loCodes(1))
                loCodes.MoveNext()
            Loop
        End Try
        Assert.Equal("JCB", Col(lsInv2, "CardType"))
    End Sub

    <Fact>
    Public Sub BuyerTaxIDIsSetOrLeftOnCancel()
        Dim lsInv1 As String = NewInv(1), lsInv2 As String = NewInv(2)
        OpenTab(False)
        Pick(lsInv1)
        Dialogs(Sub() moForm.cmdUpdateBNo.PerformClick(), "frmANumKey:cmdOK:12345678")
        Pick(lsInv2)
        Dialogs(Sub() moForm.cmdUpdateBNo.PerformClick(), "frmANumKey:cmdOK:87654321")
        Assert.Equal("87654321", moForm.fgINV(moForm.fgINV.Row, 3))
        Dialogs(Sub() moForm.cmdUpdateBNo.PerformClick(), "frmANumKey:cmdCancel:11111111")
        Pick("")
        Assert.Equal("", Dialogs(Sub() moForm.cmdUpdateBNo.PerformClick()))
        Assert.Equal("12345678|87654321", Col(lsInv1, "BNo") & "|" & Col(lsInv2, "BNo"))
    End Sub

    <Fact>
    Public Sub RegenerateWritesTheUploadFileOfEachSelectedInvoice()
        Dim lsInv1 As String = NewInv(1), lsInv2 As String = NewInv(2)
        For Each liNo In {1, 2}
            Sql("INSERT INTO InvE (OPDate, InvNo, ListNo, LineType, LineText, FileDate) VALUES (@p0, @p1, 0, 'CheckNo', @p2, @p3), (@p0, @p1, 0, 'Random', '471' || @p4, @p3), (@p0, @p1, 0, 'InvPayType', '1', @p3), (@p0, @p1, 0, 'InvAmt', '100', @p3), (@p0, @p1, 0, 'InvPreTaxAmt', '95', @p3), (@p0, @p1, 0, 'NTAmt', '0', @p3)",
                gOPDate, InvNo(liNo), CheckNo(liNo), gOPDate & " 12:34:5" & liNo, liNo)
        Next
        Sql("INSERT INTO ORDERH (OPDate, CheckNo, TblName) VALUES (@p0, @p1, '外帶入')", gOPDate, CheckNo(2))
        OpenTab(True)
        For Each lsInv In {lsInv1, lsInv2}
            File.Delete("InvE/ADD/" & lsInv & ".txt")
            Pick(lsInv)
            Assert.Equal("", Dialogs(Sub() moForm.cmdReGenInvFile.PerformClick()))
        Next
        Assert.Equal(gOPDate & ",12:34:51," & CheckNo(1) & ",,,,4711,95,5,100,1,,,0", InvEFile("ADD", lsInv1 & ".txt"))
        Assert.Equal(gOPDate & ",12:34:52," & CheckNo(2) & ",,,,4712,95,5,100,1,,外帶入,0", InvEFile("ADD", lsInv2 & ".txt"))
        File.Delete("InvE/ADD/" & lsInv1 & ".txt")
        Pick("")
        moForm.cmdReGenInvFile.PerformClick()
        Assert.Null(InvEFile("ADD", lsInv1 & ".txt"))
    End Sub

    <Fact>
    Public Sub ReprintDetailListPrintsOnTheT70E2Only()
        Dim lsInv1 As String = NewInv(1), lsInv2 As String = NewInv(2)
        For Each liNo In {1, 2}
            Sql("INSERT INTO InvE (OPDate, InvNo, ListNo, LineType, LineText) VALUES (@p0, @p1, 0, 'CheckNo', @p2), (@p0, @p1, 1, '', '牛肉麵:1:80: :80'), (@p0, @p1, 2, '', '紅茶:1:20: :20')", gOPDate, InvNo(liNo), CheckNo(liNo))
        Next
        Sql("INSERT INTO InvE (OPDate, InvNo, ListNo, LineType, LineText) VALUES (@p0, @p1, 0, 'LoveCode', '8585')", gOPDate, lsInv2)
        OpenTab(True)
        Dim ldFrom As Date = Now.AddSeconds(-1)
        For Each lsInv In {lsInv1, lsInv2}
            Pick(lsInv)
            Assert.Equal("", Dialogs(Sub() moForm.cmdPrintInvEList2.PerformClick()))
        Next
        Dim lsPrinted As String = Printed(ldFrom, 2)
        Assert.Contains("發票號碼:ZZ-" & Mid(lsInv1, 3), lsPrinted)
        Assert.Contains("發票號碼:ZZ-" & Mid(lsInv2, 3), lsPrinted)
        Assert.Contains("捐贈碼:8585", lsPrinted)
        Assert.Contains("紅茶", lsPrinted)
        SaveSetting("BK3", "IP", "InvPrintType", "SP300")
        Try
            Assert.Equal("frmMsg: AP7發票模組不支援:SP300 ", Dialogs(Sub() moForm.cmdPrintInvEList2.PerformClick(), "frmMsg:cmdOK"))
        Finally
            SaveSetting("BK3", "IP", "InvPrintType", "T70E2")
        End Try
    End Sub
End Class
