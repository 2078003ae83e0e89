' Provides the button handlers of the fmAP220 form that act on its grids: voiding the table order
' selected in fg2, opening that order's details, saving the fg3, fg1 and fg6 grids to Excel files,
' and listing the ORDERI lines for the item selected in fgS1List. The void path reads the selected
' fg2 row and refuses orders that are checked out, billed or already voided. After the user
' confirms, it zeroes the ORDERH header and its ORDERI lines through goFC.Execute, may lower the
' table's TBLINFO counter, and reloads fg2 from mvSQLORDERH. The void and item handlers build
' their SQL in vSQL, which is not declared as a local here. Every handler sends errors to
' ErrorProc and then runs the ExitSub cleanup.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms
Partial Public Class fmAP220
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Voids the fg2 order by zeroing its amounts and marking its Remark instead of deleting rows,
    ''' so the order stays listed in fg2 after the reload.
    ''' </summary>
    Private Sub cmdDelORDERH_Click(sender As System.Object, e As System.EventArgs) Handles cmdDelORDERH.Click
        On Error GoTo ErrorHandler
        Dim vMsg As String = ""
        Dim vTmp As String = ""
        Dim vRow As Integer
        Dim vAreaNo As Object
        Dim vTblNo As Object
        Dim vOrderPID As String
        Dim vBillTime As String
        Dim vOPDate As String
        Dim vOrderAmt As Decimal
        Dim vRefCheckNo As String
        Dim vOrderRemark As String
        Dim vSeq As Integer

        ' A row below 1 is the fixed header row or no selection, so nothing is voided.
        vRow = fg2.Row
        If vRow < 1 Then GoTo ExitSub
        vOPDate = fg2(vRow, FG2_OPDate)
        vSeq = fg2(vRow, FG2_RNo)
        vOrderPID = fg2(vRow, FG2_OrderPID)
        vOrderAmt = ValFS(fg2(vRow, FG2_OrderAmt))
        vBillTime = fg2(vRow, FG2_BillTime)
        vRefCheckNo = fg2(vRow, FG2_CheckNo)
        vOrderRemark = fg2(vRow, FG2_Remark)

        ' A non-empty check number means the order was already settled, and the user is sent to
        ' the bill-void function instead.
        If vRefCheckNo <> "" Then
            vMsg = _T("已結帳收款, 請改用帳單作廢功能", "")
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo ExitSub
        End If
        ' A BillTime longer than six characters is taken as a printed bill, which must go through
        ' bill cancel instead.
        If Len(vBillTime) > 6 Then
            vMsg = _T("已印過帳單, 請改用帳單取消功能", "")
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo ExitSub
        End If

        ' An order whose Remark already carries the void mark has been voided and is refused.
        If vOrderRemark = _T("點單作廢", "") Then
            vMsg = _T("點單已作廢", "")
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo ExitSub
        End If

        ' The order number is appended to the confirmation text, and declining leaves the data
        ' unchanged.
        vMsg = _T("確定要取消桌次點單嗎?", "")
        vMsg = vMsg & vOrderPID
        If Not frmSure.ShowMsg(vMsg, "", True) Then
            GoTo ExitSub
        End If

        ' The button is hidden and the wait cursor shown while the statements run, which blocks a
        ' second click. ExitSub restores both, even after an error.
        cmdDelORDERH.Visible = False
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor : Call DoEvents()

        vMsg = _T("取消點單:", "") & vOrderPID
        ' The log entry is written before any update, so an attempt is recorded even if a later
        ' statement fails.
        WriteAPLog(App.EXEName, _T("取消點單", ""), vMsg, Nothing)

        'UPDATE ORDERH
        vSQL = "UPDATE ORDERH SET OrderAmt = 0, CustTotal = 0"
        ' The header amount and all four customer counts are set to zero.
        vSQL = vSQL & " , CustCount01 = 0, CustCount02 = 0, CustCount03 = 0, CustCount04 = 0 "
        vSQL = vSQL & " , Remark = " & QuotStr(_T("點單作廢", ""), False)
        vSQL = vSQL & " , UserID = " & QuotStr(gUserID, False)
        ' "HH:mm" is 5 characters, so the Len > 6 printed-bill test does not block a voided
        ' order; the Remark test above keeps it from being voided again.
        vSQL = vSQL & " , BillTime = " & QuotStr(VB.Format(Now, "HH:mm"), False)
        vSQL = vSQL & " , UpdDate = " & gGetDate
        vSQL = vSQL & " Where OrderPID = " & QuotStr(vOrderPID, False)
        ' When the row's date equals the business date gOPDate or is empty, rows with a null
        ' OPDate also match. Any other date must match exactly. The same filter is used for ORDERH
        ' and both ORDERI updates, so the header and its lines select rows by the same rule.
        If vOPDate = gOPDate Or vOPDate = "" Then
            vSQL = vSQL & "    AND (OPDate is Null "
            vSQL = vSQL & "     OR OPDate  = " & goFC.QuotDate(vOPDate) & ") "
        Else
            vSQL = vSQL & "    AND OPDate  = " & goFC.QuotDate(vOPDate)
        End If
        goFC.Execute(vSQL, 0)
        WriteAPLog(App.EXEName, _T("點單作廢", ""), _T("點單桌次", "") & ":" & vOrderPID, Nothing)

        'UPDATE ORDERI
        vSQL = "UPDATE ORDERI SET Remark = Qty , Amt = 0 ,  Qty = 0 "
        ' In standard SQL the SET right-hand sides read pre-update values, so Remark receives the
        ' old Qty even though Qty is zeroed in the same statement.
        vSQL = vSQL & " WHERE OrderPID = " & QuotStr(vOrderPID, False)
        If vOPDate = gOPDate Or vOPDate = "" Then
            vSQL = vSQL & "    AND (OPDate is Null "
            vSQL = vSQL & "     OR OPDate  = " & goFC.QuotDate(vOPDate) & ") "
        Else
            vSQL = vSQL & "    AND OPDate  = " & goFC.QuotDate(vOPDate)
        End If
        goFC.Execute(vSQL, 0)

        ' Must run after the update above, which copied the old quantity into Remark. This step
        ' prefixes it, so a line that had quantity 3 ends with Remark 'VOID:3' and Qty 0. The
        ' void-mark test at the top keeps an order from being voided, and prefixed, twice.
        vSQL = "UPDATE ORDERI SET Remark = 'VOID:' + Remark "
        ' UpdDate on the lines is stamped only in this second update.
        vSQL = vSQL & " , UpdDate = " & gGetDate
        vSQL = vSQL & " WHERE OrderPID = " & QuotStr(vOrderPID, False)
        If vOPDate = gOPDate Or vOPDate = "" Then
            vSQL = vSQL & "    AND (OPDate is Null "
            vSQL = vSQL & "     OR OPDate  = " & goFC.QuotDate(vOPDate) & ") "
        Else
            vSQL = vSQL & "    AND OPDate  = " & goFC.QuotDate(vOPDate)
        End If
        goFC.Execute(vSQL, 0)
        WriteAPLog(App.EXEName, _T("點單明細作廢", ""), _T("點單桌次", "") & ":" & vOrderPID, Nothing)

        vAreaNo = fg2(fg2.Row, FG2_AreaNo)
        vTblNo = fg2(fg2.Row, FG2_TblNo)

        '桌次點單作廢須對TBLINFO入門號減1
        If vOPDate = "" Then
            ' Runs only for an order with an empty date. The SeqCount > 0 guard keeps the counter
            ' from going negative: a table already at 0 is not touched, so vRecAffected is not 1
            ' and no log entry is written. AreaNo and TblNo are inserted without quotes.
            vSQL = " Update TBLINFO Set SeqCount = SeqCount - 1, Status = '', RoomPriceS = 0 "
            vSQL = vSQL & " Where AreaNo = " & vAreaNo
            vSQL = vSQL & " And TblNo = " & vTblNo
            vSQL = vSQL & " And SeqCount > 0 "
            ' Unlike the earlier calls, this call is given vRecAffected, which the check below
            ' reads.
            goFC.Execute(vSQL, vRecAffected)
            If vRecAffected = 1 Then
                Call WriteAPLog(App.EXEName, _T("更新桌號番數", ""), _T("區號", "") & ":" & CStr(vAreaNo) & _T("桌號", "") & ":" & CStr(vTblNo), Nothing)
            End If
        End If

        '依日期取出選定資料
        vSQL = mvSQLORDERH

        ' The current-day reload filters on gOPDate rather than vOPDate, so it lists all of the
        ' business day's orders.
        If vOPDate = gOPDate Or vOPDate = "" Then
            vSQL = vSQL & "  WHERE OPDate is Null "
            vSQL = vSQL & "     OR OPDate  = " & goFC.QuotDate(gOPDate)
        Else
            vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(vOPDate)
        End If

        vSQL = vSQL & " ORDER BY AreaNo, TblNo, OrderPID "
        Call FGLoad(fg2, vSQL)
        ' Rows were updated, not removed, and their sort keys did not change, so the same index
        ' points back at the voided order when no other rows changed.
        fg2.Row = vRow

        vMsg = _T("桌次點單作廢OK", "")
        frmMsg.ShowMsg(vMsg, "", False)
ExitSub:
        On Error Resume Next
        Me.Cursor = System.Windows.Forms.Cursors.Default
        cmdDelORDERH.Visible = True
        Exit Sub
ErrorHandler:
        ' The handler name is passed to ErrorProc, and control then returns to ExitSub, so the
        ' cursor and button are still restored.
        ErrorProc("cmdDelORDERH_Click")
        GoTo ExitSub
        Resume Next
    End Sub


    Private Sub cmdQryOrder_Click(sender As System.Object, e As System.EventArgs) Handles cmdQryOrder.Click
        On Error GoTo ErrorHandler
        Dim vMsg As String = ""
        Dim vTmp As String = ""

        Dim vOPDate As String
        Dim vOrderPID As String
        Dim vRow As Object

        If fg2.Rows = 1 Then GoTo ExitSub
        vRow = fg2.Row
        ' Rejects the header row and any index past the last data row.
        If vRow < 1 Or vRow > fg2.Rows - 1 Then GoTo ExitSub
        vOrderPID = fg2(vRow, FG2_OrderPID)
        ' The date comes from the FG2_OrderDate column, not FG2_OPDate, which the void handler
        ' uses.
        vOPDate = fg2(vRow, FG2_OrderDate)
        lblMsg.Text = vOrderPID
        fmQryOrder.QryOrder(vOPDate, vOrderPID)
ExitSub:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("cmdQryOrder_Click")
        GoTo ExitSub
        Resume Next
    End Sub


    ''' <summary>
    ''' Saves fg3 to an Excel file whose default name carries the year and month of txtProcDate.
    ''' </summary>
    Private Sub cmdSaveMCheck_Click(sender As System.Object, e As System.EventArgs) Handles cmdSaveMCheck.Click
        On Error GoTo ErrorHandler
        Dim vMsg As String = ""
        Dim vTmp As String = ""

        Dim vYYYYMM As String
        Dim vSaveFileDialog1 As SaveFileDialog
        vYYYYMM = FormatFS(txtProcDate.Text, "YYYYMM")

        vSaveFileDialog1 = New SaveFileDialog
        ' The default folder is DAT beside the application folder. RestoreDirectory puts the
        ' working directory back after the dialog closes.
        vSaveFileDialog1.InitialDirectory = App.Path & "\..\DAT"        '預設路徑
        vSaveFileDialog1.FileName = _T("日結", "") & "_" & vYYYYMM & ".XLS" '預設檔名
        vSaveFileDialog1.RestoreDirectory = True                        '關閉對話框前還原目前目錄
        If vSaveFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' IncludeFixedCells also writes the fixed header rows, so column titles go into the
            ' file.
            fg3.SaveExcel(vSaveFileDialog1.FileName, C1.Win.C1FlexGrid.FileFlags.IncludeFixedCells)
            vMsg = _T("已存入", "") & ":" & vSaveFileDialog1.FileName
            DisplblMsg(lblMsg, vMsg, 0)
        End If
ExitSub:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("cmdSaveMCheck_Click")
        GoTo ExitSub
        Resume Next
    End Sub


    ''' <summary>
    ''' Saves fg1 to an Excel file whose default name carries the full date of txtProcDate.
    ''' </summary>
    Private Sub cmdSaveOCheck_Click(sender As System.Object, e As System.EventArgs) Handles cmdSaveOCheck.Click
        On Error GoTo ErrorHandler
        Dim vMsg As String = ""
        Dim vTmp As String = ""

        Dim vOPDate As Object
        Dim vSaveFileDialog1 As SaveFileDialog
        vOPDate = FormatFS(txtProcDate.Text, "YYYYMMDD")

        vSaveFileDialog1 = New SaveFileDialog
        vSaveFileDialog1.InitialDirectory = App.Path & "\..\DAT"        '預設路徑
        vSaveFileDialog1.FileName = _T("帳單", "") & "_" & vOPDate & ".XLS" '預設檔名
        vSaveFileDialog1.RestoreDirectory = True                        '關閉對話框前還原目前目錄
        If vSaveFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            vMsg = "OK" & vSaveFileDialog1.FileName
            fg1.SaveExcel(vSaveFileDialog1.FileName, C1.Win.C1FlexGrid.FileFlags.IncludeFixedCells)
            vMsg = _T("已存入", "") & ":" & vSaveFileDialog1.FileName
            DisplblMsg(lblMsg, vMsg, 0)
        End If

ExitSub:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("cmdSaveOCheck_Click")
        GoTo ExitSub
        Resume Next
    End Sub

    ''' <summary>
    ''' Saves fg6 the same way, with its own default name prefix.
    ''' </summary>
    Private Sub cmdSaveOrderI_Click(sender As System.Object, e As System.EventArgs) Handles cmdSaveOrderI.Click
        On Error GoTo ErrorHandler
        Dim vMsg As String = ""
        Dim vTmp As String = ""

        Dim vOPDate As Object
        Dim vSaveFileDialog1 As SaveFileDialog
        vOPDate = FormatFS(txtProcDate.Text, "YYYYMMDD")

        vSaveFileDialog1 = New SaveFileDialog
        vSaveFileDialog1.InitialDirectory = App.Path & "\..\DAT"        '預設路徑
        vSaveFileDialog1.FileName = _T("點單明細", "") & "_" & vOPDate & ".XLS" '預設檔名
        vSaveFileDialog1.RestoreDirectory = True                        '關閉對話框前還原目前目錄
        If vSaveFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            vMsg = "OK" & vSaveFileDialog1.FileName
            fg6.SaveExcel(vSaveFileDialog1.FileName, C1.Win.C1FlexGrid.FileFlags.IncludeFixedCells)
            vMsg = _T("已存入", "") & ":" & vSaveFileDialog1.FileName
            DisplblMsg(lblMsg, vMsg, 0)
        End If
ExitSub:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("cmdSaveOrderI_Click")
        GoTo ExitSub
        Resume Next
    End Sub

    ''' <summary>
    ''' Lists every ORDERI line of the processing date whose type number and item name match the
    ''' selected fgS1List row.
    ''' </summary>
    Private Sub cmdQryItem_Click(sender As System.Object, e As System.EventArgs) Handles cmdQryItem.Click
        On Error GoTo ErrorHandler
        Dim vTitle As String = ""
        Dim vTmp As String = ""

        Dim vRS As FitsRS
        Dim vOPDate As Object
        Dim vItemName As Object
        Dim vTypeNo As Object
        Dim vRow As Object

        vRow = fgS1List.Row
        ' Leaves directly, without ErrorProc, when no data row is selected.
        If vRow < 1 Then Exit Sub

        vOPDate = txtProcDate.Text
        ' Column 0 of fgS1List supplies the type number and column 1 the item name.
        vTypeNo = fgS1List(vRow, 0)
        vItemName = fgS1List(vRow, 1)

        vSQL = "SELECT   RNo, OrderPID, "
        vSQL = vSQL & "   OrderTime, RefCheckNo, TypeNo,"
        vSQL = vSQL & "   ItemName, ItemType, Price,"
        vSQL = vSQL & "   Qty, Amt, PriceType, PriceCap,"
        vSQL = vSQL & "   RefKPType, KPort, OrderUserID, POSID, DelMark,"
        vSQL = vSQL & "   KPMark, KSMark, ServType, Remark, FileDate, UpdDate"
        vSQL = vSQL & " FROM ORDERI "

        ' Here the raw txtProcDate text is compared with gOPDate, and an empty date is not treated
        ' as the current day.
        If vOPDate = gOPDate Then
            vSQL = vSQL & "  WHERE ( OPDate is Null "
            vSQL = vSQL & "     OR OPDate  = " & goFC.QuotDate(vOPDate) & " ) "
        Else
            vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(vOPDate)
        End If
        vSQL = vSQL & "   AND TypeNo = " & ValFS(vTypeNo)
        vSQL = vSQL & "   AND ItemName = " & QuotStr(vItemName, False)

        ' Ordering by FileDate lists the lines in the order they were entered.
        vSQL = vSQL & " ORDER BY FileDate "

        vRS = goFC.Execute(vSQL, 0)

        ' There are 23 pipe-separated headings for the 23 selected columns, in the same order. The
        ' empty heading falls on ItemType.
        vTitle = _T("序號|桌次號|時間|帳單號|類別|項目名稱||價格|數量|金額|價別|-|送廚別|KPort|點單人|POSID|刪改記號|送廚記號|出菜條號|外賣|備註說明|建檔日期|修改日期", "")
        vTitle = _T(vTitle, "")

        ' The recordset and headings are passed to frmSelect.PickRST for display.
        frmSelect.PickRST(vRS, vTitle, _T("點單明細", ""), True, 0)
ExitSub:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("cmdQryItem_Click")
        GoTo ExitSub
        Resume Next
    End Sub

End Class
