' Prints a bill-detail report for one business date: it reads that date's non-deleted checks
' ordered by shift and check number and writes one summary row per check, followed by that check's
' order lines. For each check it looks up the table name, the invoice numbers, the member name,
' and three summed amounts from the order items. It keeps running totals and prints a subtotal
' whenever the shift changes, then starts a new page with fresh headers. Each printed row is also
' passed to blk.AddFGLine, and the finished document is shown modally before the form is disposed.
Partial Public Class fmAP301
    Inherits System.Windows.Forms.Form

    Private Sub cmdPrintD1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrintD1.Click
        ' Any runtime error jumps to L1, which reports it and resumes at L0, so the cursor reset
        ' and the dispose of blk always run.
        On Error GoTo L1
        Dim rsS, rsD, rsT As FitsRS
        Dim blk As frmVSPBlank = Nothing
        Dim s As String
        Dim vOPDate As String = txtDateB.Text
        Dim j, vAmt, vOPAmt, vCheckAmt, vCashAmt As Decimal
        Dim vShiftID As String = ""
        Dim vCheckNo, vCustTotal, vService, vItemName, vListNo, vOrderTime As String
        Dim vShiftName, vInvoice, vCustName As String
        Dim vQty, vPrice, vRefPrice, vNoKPDiscAmt, vTreat, vDiscount As Decimal
        Dim vPayAmt1, vPayAmt2, vPayAmt3, vPayAmt4 As Decimal
        Dim vTitle, vFormat, vField As String
        Dim dInvAmt, dCheckAmt, dCashAmt, dPayAmt1, dPayAmt2, dPayAmt3, dPayAmt4, dDiscount, dCorrect As Decimal
        Dim vPayName1, vPayName2, vPayName3, vPayName4, vVIPNo As String
        Dim vWork As String
        Dim vKey, vShiftStr, vBackStr As String
        ' "_X_" is the control-break sentinel: the first check never matches it, so headers are
        ' printed, but the subtotal branch is skipped because vKey still equals the sentinel.
        vKey = "_X_"
        ' An empty date stops the report before any query; it jumps to L0 while blk is still
        ' Nothing, so nothing is disposed.
        If vOPDate = "" Then
            s = _T("請指定帳務日期", "") : frmMsg.ShowMsg(s, "", False) : GoTo L0
        End If

        Dim cServiceSum, cCount As Decimal
        Dim dTotal, dGift, dTreatTotal As Decimal
        cServiceSum = 0 : cCount = 0
        dTotal = 0 : dTreatTotal = 0
        dCashAmt = 0 : dDiscount = 0 : dPayAmt1 = 0 : dPayAmt2 = 0 : dPayAmt3 = 0 : dPayAmt4 = 0

        ' The four payment names fill the headers of the four PayAmt columns, so the column titles
        ' follow whatever getMainPayType returns.
        getMainPayType(vPayName1, vPayName2, vPayName3, vPayName4)
        vShiftStr = _T("營業日|班別|帳單號碼|金 額|服務費| 折扣| 折價| 券抵|結帳金額|", "")
        vShiftStr &= _T("現金|", "") & vPayName1 & "|" & vPayName2 & "|" & vPayName3 & "|" & vPayName4 & "|"
        vShiftStr &= _T("招待|桌 號|發票號碼", "")
        ' The format has 17 entries, matching the 17 header names in vShiftStr and the 17 fields
        ' of every check row, subtotal and total; the first two columns get a width of 1.
        vFormat = "1|1|<1200|>700|>650|>650|>650|>650|>850|>700|>700|>700|>700|>650|>600|>700|>1050;"

        vField = _T("|||項次|品名|數量|單價|金額||||||||||;", "")
        ' Detail layout has 18 columns; the shared date and shift lead, nine width-1 columns sit
        ' in the middle, and the item code takes the last column, so the vField headers and each
        ' item row must also have 18 fields.
        vTitle = "1|1|1000|<600|<2000|>600|>700|>800|1|1|1|1|1|1|1|1|1|>1200;"

        blk = New frmVSPBlank
        blk.ResetPage(30, "")
        Me.Cursor = Cursors.WaitCursor

        With blk.vsp
            .PhysicalPage = True
            .MarginBottom = 500
            .MarginLeft = 400
            .MarginRight = 400
            .MarginTop = 500
            .LineSpacing = 100
            .SpaceBefore = 50
            .TableSep = "|;"
            blk.fvHeader = _T("帳單明細表", "") & "_" & FormatFS(vOPDate, "YYYYMMDD")
            blk.fvProgID = App.EXEName
            .Orientation = 0
            .StartDoc()
            .TextAlign = 6
            .TableBorder = 2

            ' The order by ShiftID is what the control break relies on; without it, one shift
            ' would be split into several subtotal blocks and pages.
            vSQL = "select * from ocheck "
            vSQL &= " where opdate = " & goFC.QuotDate(vOPDate)
            vSQL &= " and delmark <> 'X' "
            vSQL &= " order by ShiftID, CheckNo "
            rsS = goFC.Execute(vSQL, 0)

            While Not rsS.EOF
                vShiftID = rsS.Item("ShiftID") & ""
                vShiftName = rsS.Item("ShiftName") & ""
                ' The shift changed, or this is the first check: flush the previous shift's
                ' subtotal if there is one, then print the page headers for the new shift.
                If vShiftID <> vKey Then

                    If vKey <> "_X_" Then
                        vWork = ""
                        vWork &= vOPDate & "|"
                        vWork &= vKey & "|"
                        vWork &= _T("小計|", "")
                        vWork &= dTotal & "|"
                        vWork &= cServiceSum & "|"
                        vWork &= dDiscount & "|"
                        vWork &= dCorrect & "|"
                        vWork &= dGift & "|"
                        vWork &= dCheckAmt & "|"
                        vWork &= dCashAmt & "|"
                        vWork &= dPayAmt1 & "|"
                        vWork &= dPayAmt2 & "|"
                        vWork &= dPayAmt3 & "|"
                        vWork &= dPayAmt4 & "|"
                        vWork &= dTreatTotal & "|"
                        vWork &= "|"
                        vWork &= ";"

                        ' Border 3 marks the subtotal row, then border 2 is restored for the next
                        ' shift's header table.
                        .TableBorder = 3
                        .AddTable(vFormat, vShiftStr, vWork, "", "", True)
                        blk.AddFGLine(vWork)
                        ' Every accumulator printed in the subtotal is zeroed here, so each
                        ' subtotal covers only its own shift; cCount is not part of the row and is
                        ' not reset.
                        dTotal = 0
                        cServiceSum = 0
                        dDiscount = 0
                        dCorrect = 0
                        dGift = 0
                        dCheckAmt = 0
                        dCashAmt = 0
                        dPayAmt1 = 0
                        dPayAmt2 = 0
                        dPayAmt3 = 0
                        dPayAmt4 = 0
                        dTreatTotal = 0
                        .TableBorder = 2
                        .NewPage()
                    End If
                    ' vKey must be updated before the next check is read, or every check would
                    ' trigger another break.
                    vKey = vShiftID


                    .FontSize = 12
                    .TextAlign = 7
                    vWork = gCustName
                    .Paragraph = vWork
                    .FontSize = 14
                    .TextAlign = 7
                    vWork = blk.fvHeader
                    .Paragraph = vWork

                    .CurrentY = .CurrentY + 100
                    .FontSize = 12
                    .TextAlign = 6
                    vWork = _T("營業日:", "") & vOPDate & "  " & _T("班別:", "") & vShiftName
                    .Paragraph = vWork
                    blk.AddFGLine(vWork)

                    .CurrentY = .CurrentY + 100
                    .TextAlign = 7
                    .FontSize = 8
                    ' The header table is passed as data with an empty header argument, so the
                    ' column names print once per shift page as a row.
                    .AddTable(vFormat, "", vShiftStr, "", "", True)
                    blk.AddFGLine(vShiftStr)
                End If

                vCheckNo = rsS.Item("CheckNo") & ""
                vCustTotal = ValFS(rsS.Item("CustTotal") & "")
                vService = ValFS(rsS.Item("Service") & "")
                vCheckAmt = ValFS(rsS.Item("CheckAmt") & "")
                vOPAmt = ValFS(rsS.Item("OrderAmt") & "")
                vCashAmt = ValFS(rsS.Item("CashAmt") & "")
                vPayAmt1 = ValFS(rsS.Item("PayAmt1") & "")
                vPayAmt2 = ValFS(rsS.Item("PayAmt2") & "")
                vPayAmt3 = ValFS(rsS.Item("PayAmt3") & "")
                vPayAmt4 = ValFS(rsS.Item("PayAmt4") & "")
                vDiscount = ValFS(rsS.Item("Discount") & "")
                vVIPNo = rsS.Item("VIPNo") & ""

                ' Only the first matching order header is used for the table name; if there is
                ' none, the table column is blank.
                vSQL = "select * from orderh "
                vSQL &= " where checkno = " & QuotStr(vCheckNo, False)
                rsT = goFC.Execute(vSQL, 0)
                If rsT.EOF Then
                    vBackStr = ""
                Else
                    vBackStr = rsT.Item("TblName") & ""
                End If

                ' The database amounts go through ValFS on text, so a null field is concatenated
                ' to an empty string before conversion.
                cCount = cCount + vCustTotal
                cServiceSum = cServiceSum + vService
                dCheckAmt = dCheckAmt + vCheckAmt
                dCashAmt = dCashAmt + vCashAmt
                dPayAmt1 = dPayAmt1 + vPayAmt1
                dPayAmt2 = dPayAmt2 + vPayAmt2
                dPayAmt3 = dPayAmt3 + vPayAmt3
                dPayAmt4 = dPayAmt4 + vPayAmt4
                dDiscount = dDiscount + vDiscount

                vSQL = "select * from invoice "
                vSQL &= " where checkno = " & QuotStr(vCheckNo, False)
                vSQL &= "  And DelMark <> 'X' "
                vSQL &= " order by invno "
                rsT = goFC.Execute(vSQL, 0)
                vInvoice = ""
                dInvAmt = 0
                ' Invoice numbers for the check are joined with commas in invno order, for example
                ' "A001,A002"; dInvAmt is summed but never printed.
                While Not rsT.EOF
                    If vInvoice <> "" Then vInvoice = vInvoice & ","
                    vInvoice = vInvoice & rsT.Item("InvNo") & ""
                    dInvAmt = dInvAmt + ValFS(rsT.Item("InvAmt") & "")
                    rsT.MoveNext()
                End While

                ' An empty VIPNo still runs the lookup; an unmatched customer leaves the name
                ' blank.
                vSQL = "select * from Cust "
                vSQL &= " where CustNo = " & QuotStr(vVIPNo, False)
                rsT = goFC.Execute(vSQL, 0)
                If rsT.EOF Then
                    vCustName = ""
                Else
                    vCustName = rsT.Item("CustName") & ""
                End If

                ' Sums the negative-priced item amounts that carry a RefKPType and flips the sign,
                ' so items of -30 and -20 give vRefPrice 50, shown in the correction column.
                vSQL = "select sum(amt) as sumAmt From orderi "
                vSQL &= " where refcheckno = " & QuotStr(vCheckNo, False)
                vSQL &= " and Price < 0"
                vSQL &= " and RefKPType <> '' "
                rsT = goFC.Execute(vSQL, 0)
                If rsT.EOF Then
                    vRefPrice = 0
                Else
                    vRefPrice = ValFS(rsT.Item("SumAmt") & "") * -1
                End If
                dCorrect = dCorrect + vRefPrice

                ' The same sum, taken over negative-priced items with an empty RefKPType, feeds
                ' the gift or coupon column through dGift.
                vSQL = "select sum(amt) as sumAmt From orderi "
                vSQL &= " where refcheckno = " & QuotStr(vCheckNo, False)
                vSQL &= " and Price < 0"
                vSQL &= " and RefKPType = '' "
                rsT = goFC.Execute(vSQL, 0)
                If rsS.EOF Then
                    vNoKPDiscAmt = 0
                Else
                    vNoKPDiscAmt = ValFS(rsT.Item("SumAmt") & "") * -1
                End If
                dGift = dGift + vNoKPDiscAmt
                dTotal = dTotal + vOPAmt

                ' Treat value is price × qty for items charged at zero amount, so 2 × 80 with Amt
                ' 0 adds 160 to the treat column.
                vSQL = "select sum(price * qty) as sumAmt From orderi "
                vSQL &= " where refcheckno = " & QuotStr(vCheckNo, False)
                vSQL &= " and price <> 0 "
                vSQL &= " and amt = 0 "
                rsT = goFC.Execute(vSQL, 0)
                If rsS.EOF Then
                    vTreat = 0
                Else
                    vTreat = ValFS(rsT.Item("SumAmt") & "")
                End If
                dTreatTotal = dTreatTotal + vTreat


                ' Field order must match vShiftStr: date, shift, check, order amount, service,
                ' discount, correction, gift, check amount, cash, four payments, treat, table,
                ' invoices.
                vWork = ""
                vWork &= vOPDate & "|"
                vWork &= vShiftID & "|"
                vWork &= vCheckNo & "|"
                vWork &= vOPAmt & "|"
                vWork &= vService & "|"
                vWork &= vDiscount & "|"
                vWork &= vRefPrice & "|"
                vWork &= vNoKPDiscAmt & "|"
                vWork &= vCheckAmt & "|"
                vWork &= vCashAmt & "|"
                vWork &= vPayAmt1 & "|"
                vWork &= vPayAmt2 & "|"
                vWork &= vPayAmt3 & "|"
                vWork &= vPayAmt4 & "|"
                vWork &= vTreat & "|"
                vWork &= vBackStr & "|"
                vWork &= vInvoice & ";"
                .AddTable(vFormat, vShiftStr, vWork, "", "", True)
                blk.AddFGLine(vWork)
                ' Border, alignment and font are switched here for the member line and the item
                ' rows, then restored after the items for the next check row.
                .TableBorder = 0
                .TextAlign = 6
                .FontSize = 9

                ' The member line is printed only for member checks, as one 10800-wide cell under
                ' the check row.
                If vVIPNo <> "" Then
                    vWork = ",," & _T("會員編號:", "") & vVIPNo & "/" & vCustName & ";"
                    .AddTable("<10800;", "", vWork, "", "", True)
                    blk.AddFGLine(vWork)
                End If

                ' Items are listed in FileDate then ListNo order, and the list includes the
                ' negative and zero-amount items that were summed above.
                vSQL = "Select * From OrderI"
                vSQL &= " where refcheckno = " & QuotStr(vCheckNo, False)
                vSQL &= " Order By FileDate, ListNo"
                rsD = goFC.Execute(vSQL, 0)

                .FontSize = 9

                While Not rsD.EOF
                    vListNo = rsD.Item("ListNo") & ""
                    vOrderTime = rsD.Item("OrderTime") & ""
                    vItemName = rsD.Item("ItemName") & ""
                    vQty = rsD.Item("Qty") & ""
                    j = j + ValFS(CStr(vQty))
                    vPrice = rsD.Item("Price") & ""
                    vAmt = rsD.Item("Amt") & ""



                    vWork = ""
                    vWork = vWork & vOPDate & "|"
                    vWork = vWork & vShiftID & "|"
                    vWork = vWork & "" & "|"
                    vWork = vWork & vListNo & "|"
                    vWork = vWork & vItemName & "|"
                    vWork = vWork & vQty & "|"
                    vWork = vWork & vPrice & "|"
                    vWork = vWork & vAmt & "|"
                    ' Nine pipes give nine empty fields after the amount, so ItemCode lands in the
                    ' 18th column that vTitle sizes at 1200.
                    vWork = vWork & "|||||||||" & rsD.Item("ItemCode") & ";"
                    .AddTable(vTitle, vField, vWork, "", "", True)
                    blk.AddFGLine(vWork)
                    rsD.MoveNext()
                End While

                .TableBorder = 2
                .TextAlign = 7
                .FontSize = 8

                rsS.MoveNext()
            End While

            ' After the loop, the accumulators hold only the checks read since the last shift
            ' break, and vShiftID is the last check's shift; with no checks at all, this row
            ' prints zeros and a blank shift.
            vWork = ""
            vWork = vWork & vOPDate & "|"
            vWork = vWork & vShiftID & "|"
            vWork = vWork & _T("合計|", "")
            vWork = vWork & dTotal & "|"
            vWork = vWork & cServiceSum & "|"
            vWork = vWork & dDiscount & "|"
            vWork = vWork & dCorrect & "|"
            vWork = vWork & dGift & "|"
            vWork = vWork & dCheckAmt & "|"
            vWork = vWork & dCashAmt & "|"
            vWork = vWork & dPayAmt1 & "|"
            vWork = vWork & dPayAmt2 & "|"
            vWork = vWork & dPayAmt3 & "|"
            vWork = vWork & dPayAmt4 & "|"
            vWork = vWork & dTreatTotal & "|"
            vWork = vWork & "" & "|"
            vWork = vWork & "" & ";"
            ' Border 9 sets the closing total apart from the per-check rows and the shift
            ' subtotals.
            .TableBorder = 9
            .AddTable(vFormat, vShiftStr, vWork, "", "", True)
            blk.AddFGLine(vWork)

        End With

        ' EndDoc must come before ShowDialog so the preview gets a completed document; the cursor
        ' reset after it only runs once the dialog closes.
        blk.vsp.EndDoc()
        blk.ShowDialog()
        Me.Cursor = Cursors.Default
' Shared exit for success, the empty-date case and errors; Resume Next stops a failing cleanup
' step from re-entering the handler.
L0:
        On Error Resume Next
        Me.Cursor = Cursors.Default
        If blk IsNot Nothing Then blk.Dispose()
        Exit Sub
' ErrorProc gets the routine name, and Resume L0 sends control back through the cleanup instead of
' leaving the wait cursor set.
L1:
        ErrorProc("cmdPrintD1_Click")
        Resume L0
        Resume Next
    End Sub

End Class
