Imports System.IO
Imports AP220

''' <summary>
''' The card and payment log (AP220 tab 8), its refunds and reversals through CTK.EXE and ECR.EXE,
''' and the outside legs of a bill void (tickets, LinePay, DRADAVEX, notify). The stand-ins keep
''' what they were sent in run/: C:/CTK/IN.txt, C:/ECR/ecr_in.dat and &lt;name&gt;.log.
''' </summary>
Public Class CardLogTests
    Private Shared miSeq As Integer

    ''' <summary>A new check number, unique across runs.</summary>
    Private Shared Function NewNo() As String
        miSeq += 1
        Return "CL" & Format(Now, "MMddHHmmss") & miSeq
    End Function

    ''' <summary>AP220 shown on the card log tab of psDate.</summary>
    Private Shared Function OpenTab(ByVal psDate As String, Optional ByVal piTab As Integer = 8) As fmAP220
        Dim loForm As New fmAP220
        loForm.Show()
        loForm.txtProcDate.Text = psDate
        loForm.TabPage.SelectedIndex = piTab
        Application.DoEvents()
        Return loForm
    End Function

    ''' <summary>Selects the card log row of that check number (column 1) and type (column 2).</summary>
    Private Shared Sub PickLog(ByVal poForm As fmAP220, ByVal psCheckNo As String, ByVal psType As String)
        For liRow As Integer = 1 To poForm.fgVCardLog.Rows - 1
            If poForm.fgVCardLog.Item(liRow, 1) = psCheckNo And poForm.fgVCardLog.Item(liRow, 2) = psType Then
                poForm.fgVCardLog.Row = liRow
                Exit Sub
            End If
        Next
        Throw New Exception("no log row " & psCheckNo & "/" & psType)
    End Sub

    Private Shared Function AddLog(ByVal psCheckNo As String, ByVal psType As String, ByVal psCardNo As String, ByVal pdAmt As Decimal, ByVal psRemark As String, Optional ByVal psDate As String = "") As Integer
        Return Sql("INSERT INTO VCardLog (TxnDate, RefCheckNo, TxnType, CardNo, TxnAmt, Remark, POSID, TxnDept) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7) RETURNING RNo",
                   CDate(If(psDate = "", gOPDate, psDate)), psCheckNo, psType, psCardNo, pdAmt, psRemark, gPOSID, gStoreID)(0)
    End Function

    ''' <summary>A stored-value transaction on the terminal (ECR.EXE) for that check, as the POS makes it: its ROC.</summary>
    Private Shared Function SvcTxn(ByVal psCheckNo As String, ByVal psType As String, ByVal pdAmt As Decimal) As String
        Dim luIn As New bmSVC.UDT_SVC_InData, luOut As New bmSVC.UDT_SVC_OutData
        luIn.CardType = "82" : luIn.TransType = psType : luIn.TransAmt = pdAmt : luIn.ROC = ""
        luIn.CheckNo = psCheckNo : luOut.CheckNo = psCheckNo
        Assert.True(ProcSVC(luIn, luOut))
        Return luOut.ROC
    End Function

    Private Shared Sub AddBill(ByVal psCheckNo As String, ByVal psDate As String, ByVal pdAmt As Decimal, Optional ByVal pdPayAmt2 As Decimal = 0, Optional ByVal psVIPNo As String = "", Optional ByVal psBillTime As String = "12:00")
        Sql("INSERT INTO OCHECK (CheckNo, OPDate, CheckDate, BillTime, OrderAmt, CheckAmt, CashAmt, PayAmt2, VIPNo, POSID) VALUES (@p0, @p1, @p2, @p3, @p4, @p4, @p5, @p6, @p7, @p8)",
            psCheckNo, If(psBillTime = "", CObj(DBNull.Value), CDate(psDate)), CDate(psDate), psBillTime, pdAmt, pdAmt - pdPayAmt2, pdPayAmt2, psVIPNo, gPOSID)
    End Sub

    Private Shared Sub AddLine(ByVal psCheckNo As String, ByVal psItem As String, ByVal pdAmt As Decimal, Optional ByVal psRemark As String = "", Optional ByVal piTypeNo As Integer = 1)
        Sql("INSERT INTO ORDERI (RefCheckNo, TypeNo, ListNo, ItemName, Price, Qty, Amt, Remark) VALUES (@p0, @p1, 1, @p2, @p3, 1, @p3, @p4)", psCheckNo, piTypeNo, psItem, pdAmt, psRemark)
    End Sub

    ''' <summary>Selects the bill of that number in the bill grid (column 3).</summary>
    Private Shared Sub PickBill(ByVal poForm As fmAP220, ByVal psCheckNo As String)
        poForm.fg1.Row = poForm.fg1.FindRow(psCheckNo, 1, 3)
        Assert.True(poForm.fg1.Row > 0)
    End Sub

    ''' <summary>Removes the bills, lines, log rows and invoices of these checks and the bills made from them.</summary>
    Private Shared Sub Clean(ByVal ParamArray psNos() As String)
        For Each lsNo As String In psNos
            Sql("DELETE FROM ORDERI WHERE RefCheckNo IN (SELECT CheckNo FROM OCHECK WHERE Remark = @p3) OR RefCheckNo IN (@p0, @p1);" &
                "DELETE FROM ORDERH WHERE CheckNo IN (SELECT CheckNo FROM OCHECK WHERE Remark = @p3) OR CheckNo IN (@p0, @p1);" &
                "DELETE FROM OCHECK WHERE CheckNo IN (@p0, @p1, @p2) OR Remark = @p3;" &
                "DELETE FROM VCardLog WHERE RefCheckNo = @p0 OR CardNo LIKE @p4 OR Remark LIKE @p4;" &
                "DELETE FROM INVOICE WHERE CheckNo = @p0", lsNo, "V" & lsNo, lsNo & "R", "原單號:" & lsNo, "%" & lsNo & "%")
        Next
    End Sub

    ''' <summary>The first column of the first row, "(none)" when there is no row.</summary>
    Private Shared Function Val1(ByVal psSQL As String, ByVal ParamArray pvValues() As Object) As String
        Dim loRs As FitsRS = Sql(psSQL, pvValues)
        Return If(loRs.EOF, "(none)", loRs(0) & "")
    End Function

    ''' <summary>Lines of run/&lt;name&gt;.log so far; the lines after that mark.</summary>
    Private Shared Function LogMark(ByVal psName As String) As Integer
        Return If(File.Exists(psName & ".log"), File.ReadAllLines(psName & ".log").Length, 0)
    End Function

    Private Shared Function LogSince(ByVal psName As String, ByVal piMark As Integer) As String
        If Not File.Exists(psName & ".log") Then Return ""
        Return Join(File.ReadAllLines(psName & ".log").Skip(piMark).ToArray(), vbLf)
    End Function

    ''' <summary>
    ''' Answers every frmMsg (確定) and frmSure (Sure: cmdYes or cmdNo) shown while it lives, and
    ''' keeps their texts.
    ''' </summary>
    Private Class Dialogs
        Implements IDisposable
        Public ReadOnly Texts As New List(Of String)
        Public Sure As String = "cmdYes"
        Public Input As String = ""
        Private ReadOnly moTimer As New Timer With {.Interval = 100}

        Public Sub New()
            AddHandler moTimer.Tick, AddressOf Tick
            moTimer.Start()
        End Sub

        Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
            For Each loForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                If loForm.Visible AndAlso (loForm.Name = "frmMsg" OrElse loForm.Name = "frmSure") Then
                    Texts.Add(loForm.Controls.Find("lblMsg", True)(0).Text)
                    CType(loForm.Controls.Find(If(loForm.Name = "frmSure", Sure, "cmdOK"), True)(0), Button).PerformClick()
                ElseIf loForm.Visible AndAlso TypeOf loForm Is frmANumKey Then
                    loForm.Controls.Find("txtInput", True)(0).Text = Input
                    CType(loForm.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                End If
            Next
        End Sub

        Public ReadOnly Property All As String
            Get
                Return Join(Texts.ToArray(), "|")
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            moTimer.Dispose()
        End Sub
    End Class

    <Fact>
    Public Sub CardLogListsTheDayAndLinePayRefundsItsPayments()
        TestEnv.Start()
        Dim lsA As String = NewNo(), lsB As String = NewNo(), lsC As String = NewNo()
        Sql("INSERT INTO xxCODE (CodeType, Code, Dscp) VALUES ('PayType', 'LP', 'LINEPAY')")
        AddLog(lsA, "PAYMENT", "TA" & lsA, 150, "LPAY:INFO")
        AddLog(lsB, "PAYMENT", "TB" & lsB, 80, "LPAY:INFO")
        AddLog(lsC, "86", "8800000000000001", 500, "000000000001")
        AddLog(lsC, "REFUND", "TC" & lsC, 60, "LPAY:INFO")
        Dim loForm As fmAP220 = Nothing
        Try
            loForm = OpenTab(gOPDate)
            Using loDlg As New Dialogs
                ' the day's rows are listed
                Assert.True(loForm.fgVCardLog.FindRow(lsC, 1, 1) > 0)
                Assert.True(loForm.cmdVoidLinePay.Visible)
                For Each lsNo As String In {lsA, lsB}
                    PickLog(loForm, lsNo, "PAYMENT")
                    loForm.cmdVoidLinePay.PerformClick()
                    Dim ldAmt As Decimal = If(lsNo = lsA, 150, 80)
                    Assert.Equal("LPAYREFUND  0000T" & If(lsNo = lsA, "A", "B") & lsNo & "," & ldAmt, File.ReadAllText("C:/CTK/IN.txt").Trim())
                    Dim loRs As FitsRS = Sql("SELECT CardNo, TxnAmt, Remark FROM VCardLog WHERE RefCheckNo = @p0 AND TxnType = 'REFUND'", lsNo)
                    Assert.Equal({"RT" & If(lsNo = lsA, "A", "B") & lsNo, CStr(ldAmt), "LPAY:REFUND:" & ldAmt}, {loRs(0) & "", CStr(CDec(loRs(1))), loRs(2) & ""})
                Next
                PickLog(loForm, lsC, "86")
                loForm.cmdVoidLinePay.PerformClick()
                PickLog(loForm, lsC, "REFUND")
                loForm.cmdVoidLinePay.PerformClick()
                Assert.Equal("並非LinePay交易|並非付款交易", loDlg.All)
            End Using
            ' a 悠遊付 payment's row references the order number of its reply, which the refund sends
            Dim luPay As bmCTK.UDT_CTK
            luPay.TKAPID = "UPAY" : luPay.TxnType = "ORDERPAY" : luPay.OtherPay_PayInfo = "PAY,U" & lsA : luPay.TxnAmt = 100
            Assert.True(bmCTK.ProcCTK(luPay, True))
            Assert.Equal("U" & lsA & "|U" & lsA, Val1("SELECT RefCheckNo || '|' || CardNo FROM VCardLog WHERE RNo = @p0", luPay.VCardLog_RNo))
        Finally
            If loForm IsNot Nothing Then loForm.Dispose()
            Clean(lsA, lsB, lsC)
            Sql("DELETE FROM xxCODE WHERE CodeType = 'PayType' AND Code = 'LP'")
        End Try
    End Sub

    <Fact>
    Public Sub TopUpReversalReversesTheTerminalAndOffersTheBillVoid()
        TestEnv.Start()
        Dim lsA As String = NewNo(), lsB As String = NewNo(), lsC As String = NewNo(), loForm As fmAP220 = Nothing
        Sql("INSERT INTO xxPARAM (ParamID, ParamName, ParamValue) VALUES ('SVCTYPE', '', 'SVC')")
        Try
            Dim lsRocA As String = SvcTxn(lsA, "86", 500), lsRocB As String = SvcTxn(lsB, "86", 300)
            AddBill(lsA, gOPDate, 500) : AddBill(lsB, gOPDate, 300)
            AddLog(lsC, "81", "8800000000000001", 120, "000000000009")
            loForm = OpenTab(gOPDate)
            Using loDlg As New Dialogs
                PickLog(loForm, lsA, "86")
                loForm.cmdVCardTXN85.PerformClick()
                loDlg.Sure = "cmdNo"
                PickLog(loForm, lsB, "86")
                loForm.cmdVCardTXN85.PerformClick()
                PickLog(loForm, lsC, "81")
                loForm.cmdVCardTXN85.PerformClick()
                Assert.EndsWith("這筆資料不是加值交易, 無法作業", loDlg.All)
            End Using
            ' the void of bill A backs the log rows' amounts up into their remarks
            Assert.Equal("作廢:500.0000|0|" & lsRocA & "/0", Val1("SELECT Remark || '/' || TxnAmt::int FROM VCardLog WHERE RefCheckNo = @p0 AND TxnType = '85'", lsA))
            Assert.Equal(lsRocB & "/300", Val1("SELECT Remark || '/' || TxnAmt::int FROM VCardLog WHERE RefCheckNo = @p0 AND TxnType = '85'", lsB))
            Assert.Equal("X", Val1("SELECT DelMark FROM OCHECK WHERE CheckNo = @p0", lsA))
            Assert.Equal("", Val1("SELECT DelMark FROM OCHECK WHERE CheckNo = @p0", lsB))
            Assert.Equal("(none)", Val1("SELECT RNo FROM VCardLog WHERE RefCheckNo = @p0 AND TxnType <> '81'", lsC))
            ' the balance query of a card not at hand sends its number as typed: the first 12
            ' characters in the amount field, the rest in ROC
            Using loDlg As New Dialogs With {.Input = "0012345678901234"}
                DoSVCCard("無卡查詢餘額", 0, 0, "", "")
            End Using
            Assert.Equal("82900012345678901234", Left(File.ReadAllText("C:/ECR/ecr_in.dat"), 20))
        Finally
            If loForm IsNot Nothing Then loForm.Dispose()
            Clean(lsA, lsB, lsC)
            Sql("DELETE FROM xxPARAM WHERE ParamID = 'SVCTYPE'; DELETE FROM VCardLog WHERE TxnType = '90'")
        End Try
    End Sub

    <Fact>
    Public Sub GenericReversalReversesPaymentsAndTopUps()
        TestEnv.Start()
        Dim lsA As String = NewNo(), lsB As String = NewNo(), lsC As String = NewNo(), loForm As fmAP220 = Nothing
        Dim lsRocA As String = SvcTxn(lsA, "81", 120), lsRocB As String = SvcTxn(lsB, "86", 400)
        AddLog(lsC, "81", "8800000000000001", 50, "")
        Try
            loForm = OpenTab(gOPDate)
            Using loDlg As New Dialogs
                PickLog(loForm, lsA, "81")
                loForm.cmdVCardTXN.PerformClick()
                PickLog(loForm, lsB, "86")
                loForm.cmdVCardTXN.PerformClick()
                PickLog(loForm, lsC, "81")
                loForm.cmdVCardTXN.PerformClick()
                Assert.Equal("無調閱編號", loDlg.All)
            End Using
            Assert.Equal("82/" & lsRocA & "/120", Val1("SELECT TxnType || '/' || Remark || '/' || TxnAmt::int FROM VCardLog WHERE RefCheckNo = @p0 AND TxnType <> '81'", lsA))
            Assert.Equal("85/" & lsRocB & "/400", Val1("SELECT TxnType || '/' || Remark || '/' || TxnAmt::int FROM VCardLog WHERE RefCheckNo = @p0 AND TxnType <> '86'", lsB))
            Assert.Equal("(none)", Val1("SELECT RNo FROM VCardLog WHERE RefCheckNo = @p0 AND TxnType <> '81'", lsC))
        Finally
            If loForm IsNot Nothing Then loForm.Dispose()
            Clean(lsA, lsB, lsC)
        End Try
    End Sub

    <Fact>
    Public Sub PastPaymentRefundWritesAReversalBillAndVoidsTheInvoice()
        TestEnv.Start()
        Dim lsA As String = NewNo(), lsB As String = NewNo(), lsC As String = NewNo(), loForm As fmAP220 = Nothing
        Dim lsPast As String = Format(CDate(gOPDate).AddDays(-1), "yyyy/MM/dd")
        Sql("INSERT INTO xxPARAM (ParamID, ParamName, ParamValue) VALUES ('SVCTYPE', '', 'SVC')")
        Try
            Dim lsRocA As String = SvcTxn(lsA, "81", 200), lsRocB As String = SvcTxn(lsB, "81", 90)
            AddLog(lsC, "86", "8800000000000001", 70, "000000000009")
            Sql("UPDATE VCardLog SET TxnDate = @p0 WHERE RefCheckNo IN (@p1, @p2, @p3)", CDate(lsPast), lsA, lsB, lsC)
            AddBill(lsA, lsPast, 200, 200) : AddBill(lsB, lsPast, 90, 90)
            Sql("INSERT INTO INVOICE (CheckNo, InvNo, DelMark, BNo) VALUES (@p0, @p1, '', '')", lsA, "IV" & Right(lsA, 8))
            loForm = OpenTab(lsPast)
            Using loDlg As New Dialogs
                PickLog(loForm, lsA, "81")
                loForm.cmdVCardTXN82.PerformClick()
                PickLog(loForm, lsB, "81")
                loForm.cmdVCardTXN82.PerformClick()
                PickLog(loForm, lsC, "86")
                loForm.cmdVCardTXN82.PerformClick()
                Assert.Equal("是否作廢對應發票:IV" & Right(lsA, 8) & "|這筆資料不是抵扣, 無法作業", loDlg.All)
            End Using
            For Each lsNo As String In {lsA, lsB}
                Dim liAmt As Integer = If(lsNo = lsA, 200, 90), lsRoc As String = If(lsNo = lsA, lsRocA, lsRocB)
                Assert.Equal(lsRoc & "/" & liAmt, Val1("SELECT Remark || '/' || TxnAmt::int FROM VCardLog WHERE RefCheckNo = @p0 AND TxnType = '82'", lsNo))
                Dim lsNew As String = Val1("SELECT CheckNo FROM OCHECK WHERE Remark = @p0", "原單號:" & lsNo)
                Assert.Equal(-liAmt & "/" & -liAmt & "/2", Val1("SELECT CheckAmt::int || '/' || PayAmt2::int || '/' || PayType FROM OCHECK WHERE CheckNo = @p0", lsNew))
                Assert.Equal("補帳", Val1("SELECT TblName FROM ORDERH WHERE CheckNo = @p0", lsNew))
                Assert.Equal("隨享卡退貨/" & -liAmt & "/ROC:" & lsRoc, Val1("SELECT ItemName || '/' || Amt::int || '/' || Remark FROM ORDERI WHERE RefCheckNo = @p0", lsNew))
            Next
            Assert.Equal("X", Val1("SELECT DelMark FROM INVOICE WHERE CheckNo = @p0", lsA))
            Assert.Equal("(none)", Val1("SELECT RNo FROM VCardLog WHERE RefCheckNo = @p0 AND TxnType <> '86'", lsC))
        Finally
            If loForm IsNot Nothing Then loForm.Dispose()
            Clean(lsA, lsB, lsC)
            Sql("DELETE FROM xxPARAM WHERE ParamID = 'SVCTYPE'")
        End Try
    End Sub

    <Fact>
    Public Sub SameDayPaymentRefundVoidsTheBillAndItsInvoiceThroughTheVoidButton()
        TestEnv.Start()
        Dim lsA As String = NewNo(), loForm As fmAP220 = Nothing
        Sql("INSERT INTO xxPARAM (ParamID, ParamName, ParamValue) VALUES ('SVCTYPE', '', 'SVC')")
        Try
            Dim lsRoc As String = SvcTxn(lsA, "81", 150)
            AddBill(lsA, gOPDate, 150, 150)
            Sql("INSERT INTO INVOICE (CheckNo, InvNo, DelMark, BNo) VALUES (@p0, @p1, '', '')", lsA, "IV" & Right(lsA, 8))
            loForm = OpenTab(gOPDate)
            Using loDlg As New Dialogs
                PickLog(loForm, lsA, "81")
                loForm.cmdVCardTXN82.PerformClick()
                Assert.StartsWith("當日交易, 自動作廢帳單發票|", loDlg.All)
            End Using
            ' the reversal row, its amount then backed up by the bill's void
            Assert.Equal("作廢:150.0000|0|" & lsRoc & "/0", Val1("SELECT Remark || '/' || TxnAmt::int FROM VCardLog WHERE RefCheckNo = @p0 AND TxnType = '82'", lsA))
            Assert.Equal("X", Val1("SELECT DelMark FROM OCHECK WHERE CheckNo = @p0", lsA))
            Assert.Equal("X", Val1("SELECT DelMark FROM INVOICE WHERE CheckNo = @p0", lsA))
            Assert.Equal("(none)", Val1("SELECT CheckNo FROM OCHECK WHERE Remark = @p0", "原單號:" & lsA))
        Finally
            If loForm IsNot Nothing Then loForm.Dispose()
            Clean(lsA)
            Sql("DELETE FROM xxPARAM WHERE ParamID = 'SVCTYPE'")
        End Try
    End Sub

    <Fact>
    Public Sub TwelveCMReversalSendsTheSelectedRowToCTK()
        TestEnv.Start()
        Dim lsA As String = NewNo(), lsB As String = NewNo(), loForm As fmAP220 = Nothing
        AddLog(lsA, "PAYMENT", "K" & lsA, 45, "")
        AddLog(lsB, "PAYMENT", "K" & lsB, 30, "")
        Sql("INSERT INTO xxPARAM (ParamID, ParamName, ParamValue) VALUES ('TKAPID', '', '12CM')")
        Try
            loForm = OpenTab(gOPDate)
            Dim liMark As Integer = LogMark("CTK")
            Using loDlg As New Dialogs
                PickLog(loForm, lsA, "PAYMENT")
                loForm.cmdVoid12CM.PerformClick()
                PickLog(loForm, lsB, "PAYMENT")
                loForm.cmdVoid12CM.PerformClick()
                loDlg.Sure = "cmdNo"
                loForm.cmdVoid12CM.PerformClick()
                loForm.fgVCardLog.Row = 0
                loForm.cmdVoid12CM.PerformClick()
            End Using
            Dim lsLog As String = LogSince("CTK", liMark)
            Assert.Contains("IN=[12CMCANCEL  0000K" & lsA & ",45," & lsA & "]", lsLog)
            Assert.Contains("IN=[12CMCANCEL  0000K" & lsB & ",30," & lsB & "]", lsLog)
            Assert.Equal(2, Split(lsLog, vbLf).Length)
        Finally
            If loForm IsNot Nothing Then loForm.Dispose()
            Clean(lsA, lsB)
            Sql("DELETE FROM xxPARAM WHERE ParamID = 'TKAPID'")
        End Try
    End Sub

    <Fact>
    Public Sub IPassRefundRefundsPassPayments()
        TestEnv.Start()
        Dim lsA As String = NewNo(), lsB As String = NewNo(), loForm As fmAP220 = Nothing
        AddLog(lsA, "PAYMENT", "P" & lsA, 65, "PASS:X" & lsA)
        AddLog(lsB, "PAYMENT", "P" & lsB, 20, "PASS:X" & lsB)
        AddLog(lsB, "PAYMENT", "T" & lsB, 20, "LPAY:INFO")
        Sql("INSERT INTO xxCODE (CodeType, Code, Dscp) VALUES ('PayType', 'IP', 'IPASSMONEY')")
        Try
            loForm = OpenTab(gOPDate)
            Dim liMark As Integer = LogMark("CTK")
            Using loDlg As New Dialogs
                PickLog(loForm, lsA, "PAYMENT")
                loForm.cmdVoidIPASS.PerformClick()
                loForm.fgVCardLog.Row = loForm.fgVCardLog.FindRow("P" & lsB, 1, 3)
                loForm.cmdVoidIPASS.PerformClick()
                loForm.fgVCardLog.Row = loForm.fgVCardLog.FindRow("T" & lsB, 1, 3)
                loForm.cmdVoidIPASS.PerformClick()
                Assert.Equal("並非IPASS交易", loDlg.All)
            End Using
            Dim lsLog As String = LogSince("CTK", liMark)
            Assert.Contains("IN=[PASSREFUND  0000X" & lsA & ",65]", lsLog)
            Assert.Contains("IN=[PASSREFUND  0000X" & lsB & ",20]", lsLog)
            Assert.Equal(2, Split(lsLog, vbLf).Length)
        Finally
            If loForm IsNot Nothing Then loForm.Dispose()
            Clean(lsA, lsB)
            Sql("DELETE FROM xxCODE WHERE CodeType = 'PayType' AND Code = 'IP'")
        End Try
    End Sub

    <Fact>
    Public Sub VoidCancelsTicketsOnTheTicketDatabaseAndNotifies()
        TestEnv.Start()
        Dim lsA As String = NewNo(), lsB As String = NewNo(), lsC As String = NewNo(), lsD As String = NewNo(), loForm As fmAP220 = Nothing
        Dim lsSold As String = "票S" & lsA, lsUsed As String = "票U" & lsA
        Sql("INSERT INTO xxPARAM (ParamID, ParamName, ParamValue) VALUES ('VoidTK', '', 'Y')")
        Sql("INSERT INTO MENUITEM (TypeNo, ItemName, CtrlFlag) VALUES (901, @p0, 'TS'), (901, @p1, 'TU')", lsSold, lsUsed & "店名")
        Sql("INSERT INTO xxCODE (CodeType, Code, Dscp) VALUES ('TKTYPE', @p0, @p1), ('TKTYPE', @p2, @p3)", "S" & lsA, lsSold, "U" & lsA, lsUsed)
        ' tickets: A sold (unused) and A used here; C sold but used since
        Sql("INSERT INTO TK_I (TKNo, TKType, CSNO, TKBatch, TKPrice, UStoreID, TKDateU, CheckNo) VALUES (@p0, @p1, 'CS', @p2, 100, '', NULL, ''), (@p3, @p4, 'CS', @p2, 100, 'S009', current_date, @p5), (@p6, @p1, 'CS', @p2, 100, 'S009', current_date, 'X')",
            "K1" & lsA, "S" & lsA, "B" & lsA, "K2" & lsA, "U" & lsA, lsA, "K3" & lsA)
        Sql("INSERT INTO TK_H (CSNO, TKBatch, TKType, TKDscp, TKCount, TKAmt) VALUES ('CS', @p0, @p1, @p2, 5, 500)", "B" & lsA, "S" & lsA, lsSold)
        AddBill(lsA, gOPDate, 100) : AddLine(lsA, lsSold, 100, "K1" & lsA & "~1", 901) : AddLine(lsA, lsUsed & "店名", 0, "K2" & lsA & "~1", 901)
        AddBill(lsB, gOPDate, 80) : AddLine(lsB, "咖啡", 80)
        AddBill(lsC, gOPDate, 100) : AddLine(lsC, lsSold, 100, "K3" & lsA & "~1", 901)
        AddBill(lsD, gOPDate, 60, 0, "", "")
        Dim liMark As Integer = LogMark("notify")
        Try
            loForm = OpenTab(gOPDate, 1)
            Using loDlg As New Dialogs
                For Each lsNo As String In {lsA, lsB, lsC, lsD}
                    PickBill(loForm, lsNo)
                    loForm.cmdDelete.PerformClick()
                Next
                Assert.Contains("票券取消失敗,無法作廢發票!", loDlg.All)
                Assert.Contains("本帳單還沒有收款:" & lsD, loDlg.All)
                loForm.fg1.Row = 0
                loForm.cmdDelete.PerformClick()
                Assert.Equal("請先點選單號", loForm.lblMsg.Text)
            End Using
            Assert.Equal("(none)", Val1("SELECT TKNo FROM TK_I WHERE TKNo = @p0", "K1" & lsA))
            Assert.Equal("4/400", Val1("SELECT TKCount || '/' || TKAmt::int FROM TK_H WHERE TKBatch = @p0", "B" & lsA))
            Assert.Equal("//", Val1("SELECT UStoreID || '/' || coalesce(TKDateU::text, '') || '/' || CheckNo FROM TK_I WHERE TKNo = @p0", "K2" & lsA))
            Assert.Equal("S009", Val1("SELECT UStoreID FROM TK_I WHERE TKNo = @p0", "K3" & lsA))
            Assert.Equal("X/X//", Join({lsA, lsB, lsC, lsD}.Select(Function(s) Val1("SELECT DelMark FROM OCHECK WHERE CheckNo = @p0", s)).ToArray(), "/"))
            Dim lsLog As String = LogSince("notify", liMark)
            Assert.Contains("帳單作廢:" & lsA, lsLog)
            Assert.Contains("帳單作廢:" & lsB, lsLog)
            Assert.Equal(2, Split(lsLog, vbLf).Length)
        Finally
            If loForm IsNot Nothing Then loForm.Dispose()
            Clean(lsA, lsB, lsC, lsD)
            Sql("DELETE FROM xxPARAM WHERE ParamID = 'VoidTK'")
            Sql("DELETE FROM MENUITEM WHERE TypeNo = 901 AND ItemName LIKE @p0; DELETE FROM xxCODE WHERE CodeType = 'TKTYPE' AND Code IN (@p1, @p2);" &
                "DELETE FROM TK_I WHERE TKBatch = @p3; DELETE FROM TK_H WHERE TKBatch = @p3", "%" & lsA & "%", "S" & lsA, "U" & lsA, "B" & lsA)
        End Try
    End Sub

    <Fact>
    Public Sub PastDayVoidRefundsLinePayAndBooksAReversalBill()
        TestEnv.Start()
        Dim lsA As String = NewNo(), lsB As String = NewNo(), loForm As fmAP220 = Nothing
        Dim lsPast As String = Format(CDate(gOPDate).AddDays(-1), "yyyy/MM/dd")
        Sql("INSERT INTO xxPARAM (ParamID, ParamName, ParamValue) VALUES ('UseInvDisc', '', 'Y')")
        AddBill(lsA, lsPast, 250) : AddLine(lsA, "牛排", 100) : AddLine(lsA, "龍蝦", 150)
        AddBill(lsB, lsPast, 80) : AddLine(lsB, "咖啡", 80)
        AddLog(lsA, "PAYMENT", "T" & lsA, 250, "LPAY:INFO", lsPast)
        Dim liMark As Integer = LogMark("CTK")
        Try
            loForm = OpenTab(lsPast, 1)
            Using loDlg As New Dialogs
                For Each lsNo As String In {lsA, lsB}
                    PickBill(loForm, lsNo)
                    loForm.cmdDelete.PerformClick()
                Next
            End Using
            Dim lsLog As String = LogSince("CTK", liMark)
            Assert.Contains("IN=[LPAYREFUND  0000T" & lsA & ",250]", lsLog)
            Assert.Equal(1, Split(lsLog, vbLf).Length)
            Assert.Equal("R" & "T" & lsA, Val1("SELECT CardNo FROM VCardLog WHERE RefCheckNo = @p0 AND TxnType = 'REFUND'", lsA))
            Assert.Equal("-250/" & lsA & "現金", Val1("SELECT CheckAmt::int || '/' || Remark FROM OCHECK WHERE CheckNo = @p0", "V" & lsA))
            Assert.Equal("-100/-150", Val1("SELECT string_agg(Amt::int::text, '/' ORDER BY RNo) FROM ORDERI WHERE RefCheckNo = @p0", "V" & lsA))
            Assert.Equal("-80", Val1("SELECT CheckAmt::int FROM OCHECK WHERE CheckNo = @p0", "V" & lsB))
        Finally
            If loForm IsNot Nothing Then loForm.Dispose()
            Clean(lsA, lsB)
            Sql("DELETE FROM xxPARAM WHERE ParamID = 'UseInvDisc'")
        End Try
    End Sub

    <Fact>
    Public Sub DradavexVoidReversesPointsStoredValueAndUpload()
        TestEnv.Start()
        Dim lsA As String = NewNo(), lsB As String = NewNo(), loForm As fmAP220 = Nothing, lsApp As String = gvCustApp
        Dim lsPast As String = Format(CDate(gOPDate).AddDays(-1), "yyyy/MM/dd")
        Dim lsDD As String = App.Path & "/../DAT/DD" & Format(CDate(lsPast), "yyyyMMdd") & "_" & gStoreID & ".TXT"
        AddBill(lsA, gOPDate, 200, 200, "V" & lsA) : AddLine(lsA, "健康幣抵扣", -30, "RM" & lsA & "~RC" & lsA)
        Sql("INSERT INTO VCardLog (TxnDate, TxnType, TxnDept, RefCheckNo, Remark, TxnPoint, CardNo, TxnAmt) VALUES (@p0, '健康幣抵扣', @p1, @p2, @p3, 30, '', 0), (@p0, '上傳交易明細', @p4, 'INV', @p5, 0, @p6, 200)",
            CDate(gOPDate), "RM" & lsA, "RC" & lsA, "CARD" & lsA, "UP" & lsA, "V" & lsA, lsA)
        Dim lsRoc As String = SvcTxn(lsA, "81", 200)
        AddBill(lsB, lsPast, 90)
        Dim liMark As Integer = LogMark("CTK")
        Try
            gvCustApp = "DRADAVEX"
            Using loDlg As New Dialogs
                loForm = OpenTab(gOPDate, 1)
                PickBill(loForm, lsA)
                loForm.cmdDelete.PerformClick()
                loForm.Dispose()
                loForm = OpenTab(lsPast, 1)
                PickBill(loForm, lsB)
                loForm.cmdDelete.PerformClick()
            End Using
            Dim lsLog As String = LogSince("CTK", liMark)
            Assert.Contains("IN=[DRADPOINTADD0000C,CARD" & lsA & ",", lsLog)
            Assert.Contains(",cancel," & lsA & ",200", lsLog)
            Assert.Equal("作廢 :CARD" & lsA, Val1("SELECT Remark FROM VCardLog WHERE TxnType = '健康幣抵扣被沖正' AND TxnDept = @p0", "RM" & lsA))
            Assert.Equal("1", Val1("SELECT count(*) FROM VCardLog WHERE TxnType = '健康幣沖正' AND Remark = @p0", "CARD" & lsA))
            Assert.EndsWith("|RM" & lsA & "~作廢取消", Val1("SELECT Remark FROM ORDERI WHERE RefCheckNo = @p0", lsA))
            Assert.EndsWith("|" & lsRoc, Val1("SELECT Remark FROM VCardLog WHERE RefCheckNo = @p0 AND TxnType = '82'", lsA))
            Assert.Equal("作廢 :V" & lsA & "\" & lsA, Val1("SELECT Remark FROM VCardLog WHERE TxnType = '上傳交易明細被取消' AND TxnDept = @p0", "UP" & lsA))
            Assert.Equal("1", Val1("SELECT count(*) FROM VCardLog WHERE TxnType = '交易明細發動取消' AND CardNo = @p0", lsA))
            Assert.Equal("作廢完成", Val1("SELECT Remark FROM xxAPLog WHERE LogMsg = @p0 AND Remark IN ('開始作廢作業', '作廢完成')", lsA))
            Assert.Equal("X/X", Val1("SELECT string_agg(DelMark, '/') FROM OCHECK WHERE CheckNo IN (@p0, @p1)", lsA, lsB))
            ' the past day's void also books the empty bill "<no>R" and rebuilds that day's DD file
            Assert.Equal("0", Val1("SELECT CheckAmt::int FROM OCHECK WHERE CheckNo = @p0", lsB & "R"))
            Assert.True(File.Exists(lsDD))
        Finally
            gvCustApp = lsApp
            If File.Exists(lsDD) Then File.Delete(lsDD)
            If loForm IsNot Nothing Then loForm.Dispose()
            Clean(lsA, lsB)
        End Try
    End Sub
End Class
