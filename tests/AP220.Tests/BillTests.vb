Imports AP220

''' <summary>
''' fmAP220's jobs on bills, table orders, day totals, order lines and rights (issue 11), run
''' through the form's own buttons and grids. Each test works on a business date of its own.
''' </summary>
Public Class BillTests

    ' A bill with one table order and one line on psDate (Nothing = not yet closed, OPDate Null).
    Private Shared Sub AddBill(ByVal psCheckNo As String, ByVal psDate As String, ByVal pcAmt As Decimal, Optional ByVal psPayType As String = "")
        TestEnv.Start()
        Sql("DELETE FROM OCHECK WHERE CheckNo = @p0; DELETE FROM ORDERH WHERE CheckNo = @p0; DELETE FROM ORDERI WHERE RefCheckNo = @p0", psCheckNo)
        Sql("INSERT INTO OCHECK (OPDate, CheckDate, CheckNo, BillTime, OrderAmt, CheckAmt, CashAmt, PayType, PayAmt1, CustTotal, POSID, UserID, StoreID) " &
            "VALUES (CAST(@p0 AS date), CAST(COALESCE(@p0, @p5) AS date), @p1, '12:00', CAST(@p2 AS numeric), CAST(@p2 AS numeric), " &
            "CASE WHEN @p3 = '' THEN CAST(@p2 AS numeric) ELSE 0 END, @p3, CASE WHEN @p3 = '1' THEN CAST(@p2 AS numeric) ELSE 0 END, 2, 'WS01', 'admin', 'S001')",
            psDate, psCheckNo, pcAmt, psPayType, Nothing, gOPDate)
        Sql("INSERT INTO ORDERH (OPDate, OrderPID, OrderDate, AreaNo, TblNo, TblName, OrderAmt, CheckNo, BillTime, CustTotal, POSID) " &
            "VALUES (CAST(@p0 AS date), @p1, CAST(COALESCE(@p0, @p3) AS date), 1, 1, 'A1', CAST(@p2 AS numeric), @p1, '12:00', 2, 'WS01')",
            psDate, psCheckNo, pcAmt, gOPDate)
        Sql("INSERT INTO ORDERI (OPDate, OrderPID, OrderDate, OrderTime, TblName, TypeNo, ListNo, ItemName, Price, Qty, Amt, RefCheckNo, POSID) " &
            "VALUES (CAST(@p0 AS date), @p1, CAST(COALESCE(@p0, @p3) AS date), '11:50', 'A1', 1, 1, '牛肉麵', CAST(@p2 AS numeric), 1, CAST(@p2 AS numeric), @p1, 'WS01')",
            psDate, psCheckNo, pcAmt, gOPDate)
    End Sub

    ' A new main window showing tab piTab for psDate, as a user picks the date and the tab.
    Private Shared Function OpenTab(ByVal psDate As String, ByVal piTab As Integer) As fmAP220
        TestEnv.Start()
        Dim loFm As New fmAP220
        loFm.Show()
        loFm.txtProcDate.Text = psDate
        loFm.TabPage.SelectedIndex = piTab
        Return loFm
    End Function

    Private Shared Sub PickRow(ByVal pFG As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic, ByVal psText As String, ByVal piCol As Integer)
        pFG.Row = pFG.FindRow(psText, 1, piCol)
        Assert.True(pFG.Row > 0, psText & " not in the grid")
    End Sub

    Private Shared Function Value(ByVal psSQL As String, ByVal ParamArray pvValues() As Object) As String
        Dim loRS As FitsRS = Sql(psSQL, pvValues)
        Return If(loRS.EOF, Nothing, loRS(0))
    End Function

    ''' <summary>
    ''' Answers the modal windows in turn, each step "form.button" or "form.button=text" (the text
    ''' typed into the window's txtInput first); a step waits until the window of the step before
    ''' it has closed.
    ''' </summary>
    Private Shared Sub Answers(ByVal ParamArray psSteps() As String)
        Dim liStep As Integer = 0
        Dim loLast As Form = Nothing
        Dim loTimer As New Timer With {.Interval = 100}
        AddHandler loTimer.Tick,
            Sub()
                If loLast IsNot Nothing AndAlso loLast.Visible Then Return
                Dim lsStep() As String = psSteps(liStep).Split(New Char() {"="c}, 2)
                Dim lsName() As String = lsStep(0).Split("."c)
                For Each loForm As Form In Application.OpenForms
                    If loForm.Name = lsName(0) AndAlso loForm.Visible Then
                        If lsStep.Length > 1 Then loForm.Controls.Find("txtInput", True)(0).Text = lsStep(1)
                        loLast = loForm
                        liStep += 1
                        If liStep > UBound(psSteps) Then loTimer.Stop()
                        CType(loForm.Controls.Find(lsName(1), True)(0), Button).PerformClick()
                        Exit For
                    End If
                Next
            End Sub
        loTimer.Start()
    End Sub

    <Fact>
    Public Sub J2_BillsOfTheDayAreListed()
        AddBill("J2A", "2024/02/02", 300)
        AddBill("J2B", "2024/02/02", 500, "1")
        Using loFm = OpenTab("2024/02/02", 1)
            Assert.Equal(3, loFm.fg1.Rows)
            Assert.Equal("J2A", loFm.fg1(1, 3))
            Assert.Equal(500D, CDec(loFm.fg1(2, 11)))
        End Using
    End Sub

    <Fact>
    Public Sub J5_VoidBill()
        AddBill("J5A", "2024/02/05", 300)
        AddBill("J5B", "2024/02/05", 500)
        Using loFm = OpenTab("2024/02/05", 1)
            PickRow(loFm.fg1, "J5B", 3)
            Answers("frmSure.cmdYes")
            loFm.cmdDelete.PerformClick()
            Assert.Equal("X", Value("SELECT DelMark FROM OCHECK WHERE CheckNo = 'J5B'"))
            Assert.Equal(0D, CDec(loFm.fg1(2, 11)))
            Assert.Equal("", Value("SELECT DelMark FROM OCHECK WHERE CheckNo = 'J5A'"))
        End Using
    End Sub

End Class
