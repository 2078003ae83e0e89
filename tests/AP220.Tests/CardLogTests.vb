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
                ' J41: the day's rows are listed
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
        Finally
            If loForm IsNot Nothing Then loForm.Dispose()
            Sql("DELETE FROM xxCODE WHERE CodeType = 'PayType' AND Code = 'LP'")
        End Try
    End Sub
End Class
