' Builds diagnostic and maintenance actions for a form that lists orders and invoices for a
' processing date. One handler runs four consistency queries against the order header, order item
' and check tables and prints every mismatch into one document in a print form. The other handlers
' act on the selected grid row: opening the order behind a row, toggling an invoice's void mark,
' or reprinting an invoice. An electronic invoice is printed in-process or handed to an external
' program, depending on its print type. Every handler uses the same On Error pattern: ErrorProc is
' given the handler's name, then control resumes at ErrExit.
Partial Public Class fmAP220
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs four mismatch queries for one processing date and appends each result set to the same
    ''' print document, then shows it in a modal print form.
    ''' </summary>
    Private Sub cmdQryDayAdjust_Click(sender As System.Object, e As System.EventArgs) Handles cmdQryDayAdjust.Click
        On Error GoTo ErrHand
        Dim rs As FitsRS
        Dim vSumOrderAmt, vCheckAmt, vAdjAmt As Object
        Dim vCheckNo As Object
        Dim vData As Object
        Dim vCols, vHead As Object


        Dim vOpDate As String
        vOpDate = txtProcDate.Text
        ' An empty date box falls back to gOPDate. Choosing that date also changes every WHERE
        ' clause below so that rows whose OPDate is still NULL are included; any other date
        ' matches exactly.
        If vOpDate = "" Then vOpDate = gOPDate

        vSQL = "SELECT orderh.CheckNo "
        vSQL &= " , Sum(orderh.orderamt) as SumOrderAmt"
        ' The left join repeats the single check row once per order header, so Avg returns that
        ' check's amount once while Sum adds up the headers. Example: a check of 300 with headers
        ' of 100 and 150 gives Avg 300, Sum 250 and Diff 50, so the Having clause keeps it.
        vSQL &= " , Avg(ocheck.orderamt) as SumCheckOrder"
        vSQL &= " ,  (Avg(ocheck.orderamt) - Sum(orderh.orderamt)) as DiffOrderAmt"
        vSQL &= " from orderh left join ocheck"
        vSQL &= "   on orderh.checkno = ocheck.checkno"
        If vOpDate = gOPDate Then
            vSQL &= "  Where ( ORDERH.OPDate = " & goFC.QuotDate(vOpDate)
            vSQL &= "          OR OrderH.OPDate is NULL )"
        Else
            vSQL &= "  Where ORDERH.OPDate = " & goFC.QuotDate(vOpDate)
        End If
        ' Only headers with a non-empty BillTime are compared.
        vSQL &= "   AND ORDERH.BillTime <> ''"
        vSQL &= "  group by orderh.checkno"
        vSQL &= "   Having (Avg(OCHECK.OrderAmt) - Sum(ORDERH.OrderAmt)) <> 0"

        rs = goFC.Execute(vSQL)
        Dim frmP As New frmPrint
        frmP.fvHeader = _T("查詢調整誤差") & vOpDate

        With frmP.vsp
            .StartDoc()
            .FontSize = 11
            .FontBold = True
            .TableSep = "|;"
            vCols = "1800|>1500|>1500|>1200;"
            vHead = _T("帳單號|點單金額|帳單小計|調整;")
            ' The header row is added once before the loop; every data row reuses vCols so the
            ' columns line up.
            .AddTable(vCols, "", vHead, "", Color.Yellow, False)
            While Not rs.EOF
                vCheckNo = rs("CheckNo") & ""
                ' Concatenating "" turns a NULL field into an empty string before ValFS converts
                ' it.
                vSumOrderAmt = ValFS(rs("SumOrderAmt") & "")
                vCheckAmt = ValFS(rs("SumCheckOrder") & "")
                vAdjAmt = ValFS(rs("DiffOrderAmt") & "")
                vData = ""
                vData &= vCheckNo & "|"
                vData &= vSumOrderAmt & "|"
                vData &= vCheckAmt & "|"
                vData &= vAdjAmt & ";"
                .AddTable(vCols, vHead, vData, Color.Yellow, "", True)
                rs.MoveNext()
            End While

            .Paragraph = ""
            ' Second check: an order header's amount against the sum of its item amounts.
            ' orderh.orderamt is in the GROUP BY so it can be selected and compared in Having.
            vSQL = "SELECT orderi.refcheckno, orderh.orderamt, sum(orderi.amt) as sumOrderI "
            vSQL &= " from orderi left join orderh on orderi.refcheckno = orderh.checkno"
            If vOpDate = gOPDate Then
                vSQL &= "  Where ( ORDERI.OPDate = " & goFC.QuotDate(vOpDate)
                vSQL &= "          OR OrderI.OPDate is NULL )"
            Else
                vSQL &= "  Where ORDERI.OPDate = " & goFC.QuotDate(vOpDate)
            End If
            vSQL &= "  And ORDERI.RefCheckNo <> '' "
            vSQL &= " group by orderi.refcheckno, orderh.orderamt"
            vSQL &= " Having ORDERH.OrderAmt <> Sum(ORDERI.Amt)"

            rs = goFC.Execute(vSQL)

            ' The section title is written only when rows exist, but the column header table is
            ' added either way.
            If Not rs.EOF Then .Paragraph = _T("檢核誤差查詢明細")
            vCols = "1800|>1500|>1500;"
            vHead = _T("帳單號碼|點單金額|明細小計;")
            .AddTable(vCols, "", vHead, "", Color.Yellow, False)
            While Not rs.EOF
                vCheckNo = rs("RefCheckNo") & ""
                vSumOrderAmt = ValFS(rs("OrderAmt") & "")
                vAdjAmt = ValFS(rs("sumOrderI") & "")


                vData = ""
                vData &= vCheckNo & "|"
                vData &= vSumOrderAmt & "|"
                vData &= vAdjAmt & ";"
                .AddTable(vCols, vHead, vData, Color.Yellow, "", True)
                rs.MoveNext()
            End While


            .Paragraph = ""
            '錯單未掉  check

            vSQL = "Select c.CheckNo, c.CheckAmt, h.OPDate "
            ' Third check: the left join from checks to headers.
            vSQL &= " From OCHECK c left join ORDERH h"
            vSQL &= "   on c.CheckNO = h.CheckNo"

            If vOpDate = gOPDate Then
                vSQL &= "  Where ( c.OPDate = " & goFC.QuotDate(vOpDate)
                vSQL &= "          OR c.OPDate is NULL )"
            Else
                vSQL &= "  Where c.OPDate = " & goFC.QuotDate(vOpDate)
            End If

            ' A NULL header CheckNo means a check with no order header. A differing OPDate means
            ' the header was booked on another day.
            vSQL &= "   and ( h.CheckNo is null or h.OPDate <> c.OPDate )"

            rs = goFC.Execute(vSQL)

            If Not rs.EOF Then .Paragraph = _T("錯誤帳單檢核誤差查詢")
            vCols = "1800|>1200|>1800;"
            vHead = _T("帳單號碼|帳單金額|對應明細日期;")
            .AddTable(vCols, "", vHead, "", Color.Yellow, False)
            While Not rs.EOF
                vCheckNo = rs("CheckNo") & ""
                vData = ""
                vData &= vCheckNo & "|"
                vData &= rs("CheckAmt") & "|"
                vData &= rs("OPDate") & ";"
                .AddTable(vCols, vHead, vData, Color.Yellow, "", True)

                rs.MoveNext()
            End While

            '錯誤日期未抓到
            vSQL = "Select CheckNo, OrderDate, OrderAmt "
            ' Fourth check: headers whose OPDate is not their OrderDate.
            vSQL &= " From ORDERH h"

            If vOpDate = gOPDate Then
                vSQL &= "  Where ( OPDate = " & goFC.QuotDate(vOpDate)
                vSQL &= "          OR OPDate is NULL )"
            Else
                vSQL &= "  Where OPDate = " & goFC.QuotDate(vOpDate)
            End If

            vSQL &= "   and OPDate <> OrderDate "

            rs = goFC.Execute(vSQL)

            ' Unlike the earlier sections, the title and column header are added only when this
            ' query returns rows.
            If Not rs.EOF Then
                .Paragraph = ""
                .Paragraph = _T("錯誤日期檢核查詢")
                vCols = "1800|>1500|>1500;"
                vHead = _T("帳單號碼|OrderDate| 金 額;")
                .AddTable(vCols, "", vHead, "", Color.Yellow, False)
            End If
            While Not rs.EOF

                vCheckNo = rs("CheckNo") & ""


                vData = ""
                vData &= vCheckNo & "|"
                vData &= rs("OrderDate") & "|"
                vData &= rs("OrderAmt") & ";"
                .AddTable(vCols, vHead, vData, Color.Yellow, "", True)
                rs.MoveNext()
            End While
            ' The document is closed before ShowDialog so the form shows the finished pages.
            .EndDoc()
        End With
        frmP.ShowDialog()
' Reached on both success and error. Resume Next keeps Dispose from raising a second error.
ErrExit:
        On Error Resume Next
        frmP.Dispose()
        Exit Sub
ErrHand:
        ErrorProc("cmdQryDayAdjust_Click")
        Resume ErrExit
        Resume Next
    End Sub

    ''' <summary>
    ''' Opens the order behind a double-clicked row by passing column 0 (RNo) and column 4 (check
    ''' number) to fmQryOrder.QryOrder.
    ''' </summary>
    Private Sub fg2_DoubleClick(sender As Object, e As System.EventArgs) Handles fg2.DoubleClick
        On Error GoTo ErrHand
        Dim vRNo As String = ""
        Dim vInvNo As String = ""
        Dim vcheckNo As String
        With fg2
            ' A grid with one row holds only its header. The row index must be a data row between
            ' 1 and Rows - 1.
            If .Rows <> 1 Then
                Dim rr As Object = .Row
                If rr < 1 Or rr > .Rows - 1 Then Exit Sub
                vcheckNo = .Item(rr, 4)
                vRNo = .Item(rr, 0)
                lblMsg.Text = vcheckNo
                fmQryOrder.QryOrder(vRNo, vcheckNo)
            End If
        End With
ErrExit:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("fg2_DoubleClick")
        Resume ErrExit
        Resume Next
    End Sub

    ''' <summary>
    ''' Toggles the selected invoice's void state. An empty mark in column 1 means void it; any mark
    ''' means unvoid it.
    ''' </summary>
    Private Sub cmdInvDelMark_Click(sender As System.Object, e As System.EventArgs) Handles cmdInvDelMark.Click
        On Error GoTo ErrHand
        Dim vRNo As String = ""
        Dim vInvNo As String = ""

        Dim vCheckNo As String

        Dim vBNo As String
        Dim vOPDate As String
        Dim vInvType As String
        Dim vDelMark As String
        Dim vPOSID As Object
        Dim vUserID As String
        Dim vCol16 As String
        vInvType = GetSetting("BK3", "IP", "InvPrintType", "")
        With fgINV
            Dim rr As Object = .Row
            If rr < 1 Then Exit Sub
            ' Column 0 holds the RNo that later reloads only this grid row.
            Dim vrR As Integer = CInt(.Item(.Row, 0))
            vDelMark = .Item(.Row, 1)
            vInvNo = .Item(.Row, 2)
            vOPDate = .Item(.Row, 8)

            If vOPDate = "" Then vOPDate = txtProcDate.Text
            vCheckNo = .Item(.Row, 4)
            vUserID = .Item(.Row, 11)
            vCol16 = .Item(.Row, 16)
            vBNo = .Item(.Row, 3)
            vPOSID = .Item(.Row, 14)
            If vDelMark = "" Then
                If InvoiceVoid(vInvNo, False) Then
                    ' On success only the edited row is reloaded, using mvSQLINVOICE filtered by
                    ' RNo, so the grid shows the new mark. Success and failure are both written to
                    ' the application log.
                    vSQL = mvSQLINVOICE
                    vSQL &= "  WHERE RNo = " & vrR
                    FGLoadRow(fgINV, vSQL)
                    WriteAPLog(App.EXEName, _T("發票作廢"), _T("發票號碼:") & vInvNo)
                Else
                    WriteAPLog(App.EXEName, _T("發票作廢失敗"), _T("發票號碼:") & vInvNo)
                End If

            Else
                If InvoiceUnVoid(vInvNo, False) Then
                    vSQL = mvSQLINVOICE
                    vSQL &= "  WHERE RNo = " & vrR
                    FGLoadRow(fgINV, vSQL)
                    WriteAPLog(App.EXEName, _T("發票作廢取消"), _T("發票號碼:") & vInvNo)
                Else
                    WriteAPLog(App.EXEName, _T("發票作廢取消失敗"), _T("發票號碼:") & vInvNo)
                End If
            End If


        End With

ErrExit:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("cmdInvDelMark_Click")
        Resume ErrExit
        Resume Next
    End Sub

    ''' <summary>
    ''' Reprints the selected invoice, either in-process for electronic invoices or through the
    ''' external BKPrintInv.exe.
    ''' </summary>
    Private Sub cmdRePrintInv_Click(sender As System.Object, e As System.EventArgs) Handles cmdRePrintInv.Click
        On Error GoTo ErrHand
        Dim vFile As String
        Dim vMsg As String = ""
        Dim vPOSID As String
        Dim vGUINo As String = ""
        Dim vInvNo As String

        With fgINV
            Dim rr As Object = .Row
            CheckIDE()
            If rr < 1 Then Exit Sub
            vInvNo = .Item(.Row, 2)
            vPOSID = .Item(.Row, 14)
            ' Under this customer setting, an electronic invoice may be reprinted only on the POS
            ' that issued it (grid column 14).
            If gvCustApp = "SOLMETIA" Then
                If gvUseInvE = "Y" Then
                    If vPOSID <> gPOSID Then
                        bmBase.vMsg = "電子發票必需在同一台POS機上補印"
                        frmMsg.ShowMsg(bmBase.vMsg)
                        Exit Sub
                    End If
                End If
            End If

            Dim rrINV As FitsRS
            ' Electronic invoice path. The stored filedate is formatted for the printout and stays
            ' empty if the invoice row is missing.
            If gvInvE = "Y" Then
                Dim vFileDateStr As String = ""
                Dim vSQLDate As String = "select filedate from invoice where invno = " & QuotStr(vInvNo)
                rrINV = goFC.ExecuteSet(vSQLDate)
                If Not rrINV.EOF Then
                    vFileDateStr = FormatFS(rrINV("filedate"), "yyyy/MM/dd HH:mm:ss")
                End If
                vSQL = "Select * From InvE Where InvNo = " & QuotStr(vInvNo)
                ' If no InvE row with ListNo below 1 exists, checkSetInvE is called and logged
                ' before the print data is read.
                vSQL &= " And ListNo < 1 "
                vSQL &= " Order By ListNo "
                Dim rsd As FitsRS = goFC.Execute(vSQL)

                If rsd.EOF Then
                    vMsg = "補上InvE發票明細:" & vInvNo
                    WriteLog(vMsg)
                    checkSetInvE(vInvNo)
                End If

                Dim vInv As InvPrinter
                vInv = New InvPrinter
                Dim dataArray As List(Of String) = New List(Of String)


                getInvData(vInvNo, vInv, dataArray)
                Dim CarrierCode As String = vInv.CarrierCode
                Dim LoveCode As String = vInv.LoveCode
                ' An invoice with a carrier or donation code gets only its detail printed, and the
                ' handler returns.
                If CarrierCode <> "" Or LoveCode <> "" Then
                    vMsg = vInvNo & " 使用載具，僅補印明細"
                    frmMsg.ShowMsg(vMsg)
                    vInv.PrintInvCarrier(dataArray, vFileDateStr)
                    Exit Sub
                Else

                    vMsg = "補印發票標示補印字樣，中獎後不能直接兌獎，需連同正本發票方能兌獎，若為統編發票則可直接補印"
                    frmMsg.ShowMsg(vMsg)

                End If

                ' An empty print type stops the reprint, and T70E2 prints in-process. Any other
                ' type falls through to the external program, as do non-electronic invoices.
                Select Case vInv.InvPrintType
                    Case ""
                        vMsg = _T("發票型別未設定")
                        WriteLog(vMsg)
                        frmMsg.ShowMsg(vMsg)
                        Exit Sub
                    Case "T70E2"
                        vMsg = _T("T70E2,使用AP7處理")
                        WriteLog(vMsg)
                        vInv.PrintInv_T70E2(dataArray, True, vFileDateStr)
                        Exit Sub
                End Select
                vMsg = _T("使用BKPrintInv處理") & ":" & vInv.InvPrintType
                WriteLog(vMsg)
            End If

            ' The program is expected in the application folder and receives the invoice number as
            ' its argument.
            vFile = App.Path & "\" & "BKPrintInv.exe"
            If FileExists(vFile) = False Then
                vMsg = _T("沒找到發票補印程式:") & vFile
                frmMsg.ShowMsg(vMsg)
                Exit Sub

            Else
                vMsg = _T("Call BKPrintInv") & ":" & vInvNo
                WriteLog(vMsg)
                StartDoc("BKPrintInv.exe " & vInvNo, 1)
            End If

        End With
ErrExit:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("cmdRePrintInv_Click")
        Resume ErrExit
        Resume Next
    End Sub

    ''' <summary>
    ''' Sets cmdUpdate.Tag to "REDOTXN" before raising its click. The Tag is the only value changed
    ''' first, so the update handler runs in that mode.
    ''' </summary>
    Private Sub cmdReDoTxn_Click(sender As System.Object, e As System.EventArgs) Handles cmdReDoTxn.Click
        On Error GoTo ErrHand
        Dim vRNo As String = ""
        Dim vInvNo As String = ""

        cmdUpdate.Tag = "REDOTXN"
        cmdUpdate.PerformClick()
ErrExit:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("cmdReDoTxn_Click")
        Resume ErrExit
        Resume Next
    End Sub

End Class
