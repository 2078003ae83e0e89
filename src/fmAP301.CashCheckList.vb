' Holds part of the fmAP301 form: a query helper that counts and totals checks for one table type,
' a button that prints a check list for one date through a frmVSPBlank preview, a date picker on
' the date box, and many checkbox handlers. The report reads its date only from txtDateB, so a
' date must be picked or typed before the button is pressed. Each checkbox handler passes its own
' control to SetChkSetting, so every option change goes through that one routine.
Imports C1.Win.C1FlexGrid

Partial Public Class fmAP301
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns through its ByRef arguments the number and total CheckAmt of ocheck rows on psOPDate
    ''' whose delmark is not X and whose check number appears in orderh on the same date for a table
    ''' listed in tblinfo under psTblType. For example, two qualifying checks of 300 and 450 give
    ''' piCount 2 and piAmt 750.
    ''' </summary>
    Private Sub calcTblTypeByCYT(ByVal psOPDate As String, ByVal psTblType As String, ByRef piCount As Integer,
        ByRef piAmt As Decimal)
        Dim lrs As FitsRS

        ' The query nests two IN subqueries, from table type to table names and then to check
        ' numbers, so a check is counted once even if several of its orderh rows match. Both dates
        ' are quoted with goFC.QuotDate and the type with QuotStr.
        goFC.SQL = "select count(*) as countRS  , sum(CheckAmt) as sumAmt" &
                    " from ocheck " &
                   " where opdate = " & goFC.QuotDate(psOPDate) &
                    "   and delmark <> 'X' " &
                   "   and checkno in (  " &
                "select distinct checkno from orderh  " &
                 " where opdate = " & goFC.QuotDate(psOPDate) &
                  "    and tblname in (  " &
                  "select distinct tblname from tblinfo" &
                  " where tbltype = " & QuotStr(psTblType) & ") ) "
        lrs = goFC.Execute
        ' No returned row is reported as zero count and zero amount. When rows do come back, each
        ' field is appended to an empty string before ValFS, so a null count or sum reaches ValFS
        ' as an empty string instead of a null.
        If lrs.EOF Then
            piCount = 0
            piAmt = 0
        Else
            piCount = CInt(ValFS(lrs("countRS") & ""))
            piAmt = ValFS(lrs("sumamt") & "")
        End If

    End Sub
    Private Sub lblHead_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblHead.Click
        ' Appends two ItemName Like conditions joined by or to the shared vSQL and shows the
        ' resulting text in a message box. Nothing is run against the database here.
        vSQL = vSQL & _
            "    And (ItemName Like " + QuotStr(_T("簽帳回款")) + "%"
        vSQL = vSQL & _
            "     or  ItemName Like " + QuotStr(_T("訂金預收")) + "% & )"

        frmMsg.ShowMsg(vSQL)
    End Sub
    Private Sub cmdSetAR01Key_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSetAR01Key.Click

    End Sub
    Private Sub chkTotalOnly_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTotalOnly.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub txtDateB_DoubleClick1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDateB.DoubleClick

        ' If any step fails, ErrorProc is called with the handler's name and Resume Next carries
        ' on from the next line.
        On Error GoTo L1

        Dim lsDate As String = ""
        Dim lsRef As String = ""

        ' Leaves the text unchanged when PickDate returns False. Otherwise the picked date
        ' replaces the text and raises TextChanged.
        If Not frmDate.PickDate() Then

            Exit Sub
        End If

        txtDateB.Text = frmDate.DatePicked

        Exit Sub
L1:
        ErrorProc("txtDateB_DoubleClick")
        Resume Next
    End Sub
    Private Sub txtDateB_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDateB.TextChanged

    End Sub
    ''' <summary>
    ''' Prints a list for the txtDateB date of the OCHECK rows whose ShiftID is M or ShiftName is
    ''' AVM, one row per check ordered by CheckNo, followed by four grand totals, and shows it in a
    ''' modal preview.
    ''' </summary>
    Private Sub cmdAVMPayCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAVMPayCheck.Click
        On Error GoTo L1

        Dim lrsOCHECK As FitsRS

        Dim lsDate As String
        Dim lsRpt1 As String, lsRpt2 As String
        Dim lsRpt As String
        Dim lsMsg As String
        Dim ldCheckAmt As Decimal
        Dim lsCheckNo As String
        Dim ldMisc As Decimal
        Dim ldRefund As Decimal
        Dim ldRoomAmt As Decimal
        Dim ldTotAmt As Decimal
        Dim ldTotRefund As Decimal
        Dim ldTotRoomAmt As Decimal
        Dim ldTotMiscAmt As Decimal
        Dim lsDefPrinter As Object

        Dim vsp As frmVSPBlank = Nothing

        lsDate = txtDateB.Text
        ' Stops before any printer or database work when the text is not a date, so the query
        ' below always receives a value that IsDate accepts.
        If Not IsDate(lsDate) Then
            lsMsg = _T("請輸入正確日期")
            frmMsg.ShowMsg(lsMsg)
            Exit Sub
        End If

        ' Reads the CPrinter value saved under AP7/KP in the user's VB settings. That device is
        ' used only when vsp reports it as installed; otherwise the preview keeps its own device.
        lsDefPrinter = GetSetting("AP7", "KP", "CPrinter")

        vsp = New frmVSPBlank
        vsp.ResetPage(5)
        If vsp.IsPrinterInstalled(lsDefPrinter) Then
            vsp.vsp.Device = lsDefPrinter
        End If


        Me.Cursor = Cursors.WaitCursor

        '讀取資料
        vSQL = " SELECT * From OCHECK "
        vSQL = vSQL & " Where CheckDate = " & goFC.QuotDate(lsDate)
        vSQL = vSQL & " And (ShiftID = 'M' or ShiftName = 'AVM') "
        vSQL = vSQL & " ORDER BY CheckNo "
        lrsOCHECK = goFC.Execute(vSQL)
        If lrsOCHECK.EOF Then
            lsMsg = _T("沒有找到資料")
        End If

        vsp.fvHeader = _T("收鈔檢查表") & _
                        FormatFS(lsDate, "YYYYMMDD")

        With vsp.vsp
            .StartDoc()
            ' With TableSep set to "#;", # separates the cells and ; ends each row in both the
            ' layout string lsRpt1 and the row strings passed to AddTable.
            .TableSep = "#;"

            .Paragraph = _T("收銀檢查表")
            .CurrentY = .CurrentY + 200
            .Paragraph = _T("日期:") & lsDate
            .FontBold = False
            .FontSize = 10

            lsRpt1 = "<600#>750#>700#>700#>700;"
            lsRpt2 = _T("單號#結帳額#收鈔#退鈔#退幣;")
            lsRpt = lsRpt2
            .AddTable(lsRpt1, "", lsRpt)
            vsp.AddFGLine(lsRpt)

            ' Each row prints in this order: CheckNo passed through RightFS(…, 4), CheckAmt,
            ' PrePayAmt, RoomAmt and MiscAmt. The same four amounts are added to the running
            ' totals, so the footer lines match the printed columns in order.
            Do Until lrsOCHECK.EOF
                lsCheckNo = lrsOCHECK("CheckNo") & ""
                lsCheckNo = RightFS(lsCheckNo, 4)
                ldCheckAmt = ValFS(lrsOCHECK("CheckAmt") & "")
                ldMisc = ValFS(lrsOCHECK("PrePayAmt") & "")
                ldRoomAmt = ValFS(lrsOCHECK("RoomAmt") & "")
                ldRefund = ValFS(lrsOCHECK("MiscAmt") & "")

                lsRpt = lsCheckNo
                lsRpt = lsRpt & "#" & ldCheckAmt
                lsRpt = lsRpt & "#" & ldMisc
                lsRpt = lsRpt & "#" & ldRoomAmt
                lsRpt = lsRpt & "#" & ldRefund & ";"

                .AddTable(lsRpt1, "", lsRpt)

                ' The totals start at zero because VB initialises Decimal locals. For example,
                ' CheckAmt values of 100 and 250 give a first total of 350. If no row matches,
                ' only the headings and four zero totals are printed.
                ldTotAmt = ldTotAmt + ldCheckAmt
                ldTotMiscAmt = ldTotMiscAmt + ldMisc
                ldTotRoomAmt = ldTotRoomAmt + ldRoomAmt
                ldTotRefund = ldTotRefund + ldRefund

                lrsOCHECK.MoveNext()
            Loop

            .CurrentY = .CurrentY + 200

            .Paragraph = _T(" 營業總額: ") & FormatFS(ldTotAmt, gAmtFmt)
            .Paragraph = _T(" 收鈔總額: ") & FormatFS(ldTotMiscAmt, gAmtFmt)
            .Paragraph = _T(" 退鈔總額: ") & FormatFS(ldTotRoomAmt, gAmtFmt)
            .Paragraph = _T(" 退幣總額: ") & FormatFS(ldTotRefund, gAmtFmt)
        End With

        ' EndDoc must run before ShowDialog so that the preview shows a finished document. The
        ' form is disposed once the dialog closes.
        vsp.vsp.EndDoc()

        vsp.ShowDialog()
        If vsp IsNot Nothing Then vsp.Dispose()

        Me.Cursor = Cursors.Default

        Exit Sub
' After ErrorProc, Resume Next continues at the next statement. A failure inside the loop
' therefore still reaches EndDoc, the preview and the cursor reset.
L1:
        ErrorProc("cmdAVMPayCheck_Click")
        Resume Next

    End Sub
    ''' <summary>
    ''' Passes the checkbox itself as sender, so SetChkSetting can tell which option changed from
    ''' the control it receives.
    ''' </summary>
    Private Sub chkReturnList_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkReturnList.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkNoDeptTotal_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkNoDeptTotal.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkTest00_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SetChkSetting(sender)
    End Sub
    Private Sub chkPayType3NI_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPayType3NI.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkPrice2AdjustAmt_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPrice2AdjustAmt.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkPriceTypeD_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPriceTypeD.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkNoDiscountDetail_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkNoDiscountDetail.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkAvgCustAmtBySales_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAvgCustAmtBySales.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkPrintNetSales_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPrintNetSales.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkSumByDiscType_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSumByDiscType.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkPrintItemCodeType_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPrintItemCodeType.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkWriteSlip_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SetChkSetting(sender)
    End Sub
    Private Sub chkPrintTORate_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPrintTORate.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkInvoiceByPage_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkInvoiceByPage.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkInvDelSum_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkInvDelSum.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkInvCash_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkInvCash.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkNoReport_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkNoReport.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkNoPreview_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkNoPreview.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkNoCheckUpdList_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkNoCheckUpdList.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkDeptTotalQty_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDeptTotalQty.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkFreeLi_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkFreeList.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkRptSum02_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRptSum02.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkT88TblName_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkT88TblName.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkNoICtxn_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkNoICtxn.CheckedChanged
        SetChkSetting(sender)
    End Sub
    Private Sub chkInvAmtCheck_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkInvAmtCheck.CheckedChanged
        SetChkSetting(sender)
    End Sub
    ''' <summary>
    ''' The last of the checkbox handlers. A new option checkbox follows the same one-line pattern,
    ''' with a Handles clause on its CheckedChanged event.
    ''' </summary>
    Private Sub chkFreeAmt2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkFreeAmt2.CheckedChanged
        SetChkSetting(sender)
    End Sub
End Class
