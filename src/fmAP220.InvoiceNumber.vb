' Handles buttons on the invoice grid fgINV that void an invoice or change its invoice number,
' each acting on the grid's current row. Every handler reads the row's RNo key and current number
' from the grid, then issues an UPDATE on INVOICE keyed by that RNo, with UpdDate set from
' gGetDate. When exactly one record changed, it reloads just that grid row through FGLoadRow with
' mvSQLINVOICE. Each handler then writes an application log entry, and errors go to ErrorProc
' before leaving through ExitSub. The step buttons also move the selection down one row, so
' repeated clicks renumber consecutive invoices.
Partial Public Class fmAP220
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Voids the selected invoice after the user confirms, keeping the record rather than deleting
    ''' it.
    ''' </summary>
    Private Sub cmdRemoveInvoice_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemoveInvoice.Click
        On Error GoTo ErrHand
        Dim vMsg As String = ""
        Dim vMsg2 As String = ""
        Dim vCheckNo, vInvNo, vInvRNo As Object
        Dim vTmpRow As Object
        vTmpRow = fgINV.Row
        ' Row values below 1 count as no invoice selected, and the handler leaves without a
        ' message.
        If vTmpRow < 1 Then Exit Sub
        vInvRNo = fgINV.Item(vTmpRow, FGInv_RNo)
        vInvNo = fgINV.Item(vTmpRow, FGInv_InvNo)
        vCheckNo = fgINV.Item(vTmpRow, FGInv_CheckNo)
        vMsg = _T("發票號碼:") & vInvNo & vbCrLf
        vMsg = vMsg & _T("確定要刪除這筆資料嗎?")
        If frmSure.ShowMsg(vMsg) = False Then GoTo ExitSub
        ' The row is marked void instead of removed: both dates are reset to 2000/01/01, the old
        ' invoice and check numbers are kept in Remark as "number/check", CheckNo is emptied and
        ' InvNo becomes the marker XX.
        vSQL = "UPDATE INVOICE  "
        vSQL = vSQL & " SET OPDate = " & goFC.QuotDate("2000/01/01")
        vSQL = vSQL & " , InvDate = " & goFC.QuotDate("2000/01/01")
        vSQL = vSQL & " , Remark = " & QuotStr(vInvNo & "/" & vCheckNo)
        vSQL = vSQL & " , CheckNo  = '' "
        vSQL = vSQL & " , InvNo = 'XX' "
        vSQL = vSQL & " , UpdDate = " & gGetDate
        vSQL = vSQL & " WHERE RNo = " & vInvRNo
        goFC.Execute(vSQL, vRecAffected)
        ' Only an update that touched exactly one record refreshes the grid row; on any other
        ' count the grid keeps showing the old values.
        If vRecAffected = 1 Then
            vSQL = mvSQLINVOICE
            vSQL = vSQL & "  WHERE RNo = " & vInvRNo
            FGLoadRow(fgINV, vSQL)

        End If
        ' The log entry is written whenever the confirmation was accepted and no error occurred,
        ' even if no record was updated.
        WriteAPLog(App.EXEName, _T("發票刪除"), _T("發票號碼:") & vInvNo)
ExitSub:
        On Error Resume Next
        Exit Sub
' Errors jump here, are reported through ErrorProc, and resume at ExitSub, so every statement
' after the failing one, including the log entry, is skipped.
ErrHand:
        ErrorProc("cmdRemoveInvoice_Click")
        Resume ExitSub
        Resume Next
    End Sub

    ''' <summary>
    ''' Replaces the selected invoice's number with one typed into the frmANumKey dialog.
    ''' </summary>
    Private Sub cmdUpdateInvNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdateInvNo.Click
        On Error GoTo ErrHand
        Dim vMsg As String = ""
        Dim vMsg2 As String = ""
        Dim vInvNo, vInvNoDesc As Object
        Dim vNewInvoiceNo, vOldInvoiceNo As String
        Dim vInvRNo As Object
        Dim vTmpRow As Object
        Dim vOPDate, vCheckNo As Object
        vTmpRow = fgINV.Row
        If vTmpRow < 1 Then
            vMsg = _T("請先點選要修改的發票..")
            DisplblMsg(lblMsg, vMsg)
            Exit Sub
        End If
        vNewInvoiceNo = ""
        vOldInvoiceNo = ""
        vOldInvoiceNo = fgINV.Item(vTmpRow, FGInv_InvNo)
        ' The dialog is given the current number; only a True return with a value exactly ten
        ' characters long goes on to the update, and a cancel or any other length exits without
        ' writing.
        If frmANumKey.ShowInput(vNewInvoiceNo, vOldInvoiceNo) = True Then
            If Len(vNewInvoiceNo) <> 10 Then
                vMsg = _T("發票號碼必需是10碼")
                DisplblMsg(lblMsg, vMsg)
                Exit Sub
            End If
        Else
            Exit Sub
        End If
        vInvRNo = fgINV.Item(vTmpRow, FGInv_RNo)
        vInvNo = fgINV.Item(vTmpRow, FGInv_DelMark)
        vOldInvoiceNo = fgINV.Item(vTmpRow, FGInv_InvNo)
        vInvNoDesc = fgINV.Item(vTmpRow, FGInv_CheckNo)
        vOPDate = fgINV.Item(vTmpRow, FGInv_UserID)
        vCheckNo = fgINV.Item(vTmpRow, FGInv_UpdDate)
        'INVOICE
        vSQL = "UPDATE INVOICE SET InvNo = " & QuotStr(vNewInvoiceNo)
        vSQL = vSQL & " , UpdDate = " & gGetDate
        vSQL = vSQL & " WHERE RNo = " & vInvRNo
        goFC.Execute(vSQL, vRecAffected)
        If vRecAffected = 1 Then
            vSQL = mvSQLINVOICE
            vSQL = vSQL & "  WHERE RNo = " & vInvRNo
            FGLoadRow(fgINV, vSQL)
        End If
        ' The log keeps both the old and the new number so the change can be traced afterwards.
        WriteAPLog(App.EXEName, _T("發票修改"), _T("原號碼:") & vOldInvoiceNo & _T("->改為:") & vNewInvoiceNo)
ExitSub:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("cmdUpdateInvNo_Click")
        Resume ExitSub
        Resume Next
    End Sub

    ''' <summary>
    ''' Lowers the selected invoice's number by one, treating the last four characters as a sequence
    ''' and the first six as a fixed prefix.
    ''' </summary>
    Private Sub cmdUpdateInvNoMinus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdateInvNoMinus.Click
        On Error GoTo ErrHand
        Dim vMsg As String = ""
        Dim vMsg2 As String = ""
        Dim vInvNo, vInvNoDesc, vInvRNo As Object
        Dim vNewInvoiceNo, vOldInvoiceNo As Object
        Dim vTmpRow As Object
        Dim vOPDate, vCheckNo As Object
        Dim vInvSeq As Object
        vTmpRow = fgINV.Row
        If vTmpRow < 1 Then
            vMsg = _T("請先點選要修改的發票..")
            DisplblMsg(lblMsg, vMsg)
            Exit Sub
        End If
        vInvRNo = fgINV.Item(vTmpRow, FGInv_RNo)
        vInvNo = fgINV.Item(vTmpRow, FGInv_DelMark)
        vOldInvoiceNo = fgINV.Item(vTmpRow, FGInv_InvNo)
        vInvNoDesc = fgINV.Item(vTmpRow, FGInv_CheckNo)
        'qty1 0001-9999
        vInvSeq = RightFS(vOldInvoiceNo, 4)
        vInvSeq = ValFS(vInvSeq) - 1
        vNewInvoiceNo = LeftFS(vOldInvoiceNo, 6) & FormatFS(vInvSeq, "0000")
        vOPDate = fgINV.Item(vTmpRow, FGInv_UserID)
        vCheckNo = fgINV.Item(vTmpRow, FGInv_UpdDate)
        'INVOICE
        vSQL = "UPDATE INVOICE SET InvNo = " & QuotStr(vNewInvoiceNo)
        vSQL = vSQL & " , UpdDate = " & gGetDate
        vSQL = vSQL & " WHERE RNo = " & vInvRNo
        goFC.Execute(vSQL, vRecAffected)
        If vRecAffected = 1 Then
            vSQL = mvSQLINVOICE
            vSQL = vSQL & "  WHERE RNo = " & vInvRNo
            FGLoadRow(fgINV, vSQL)
        End If
        WriteAPLog(App.EXEName, _T("發票修改"), _T("原號碼:") & vOldInvoiceNo & _T("->改為:") & vNewInvoiceNo)
        ' After the update the selection moves to the next row unless this was the last one, and
        ' the grid scrolls that row to the top when it is not visible; pressing again then
        ' renumbers the following invoice.
        If vTmpRow < fgINV.Rows - 1 Then
            fgINV.Row = vTmpRow + 1
            If fgINV.RowIsVisible(vTmpRow + 1) = False Then fgINV.TopRow = fgINV.Row
        End If
ExitSub:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("cmdUpdateInvNoMinus_Click")
        Resume ExitSub
        Resume Next
    End Sub

    ''' <summary>
    ''' Raises the selected invoice's number by one, the counterpart of the minus button, with the
    ''' same six-character prefix and four-digit sequence split.
    ''' </summary>
    Private Sub cmdUpdateInvNoAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdateInvNoAdd.Click
        On Error GoTo ErrHand
        Dim vMsg As String = ""
        Dim vMsg2 As String = ""
        Dim vInvNo, vInvNoDesc, vInvRNo As Object
        Dim vNewInvoiceNo, vOldInvoiceNo As Object
        Dim vTmpRow As Object
        Dim vOPDate, vCheckNo As Object
        Dim vInvSeq As Object
        vTmpRow = fgINV.Row
        If vTmpRow < 1 Then
            vMsg = _T("請先點選要修改的發票..")
            DisplblMsg(lblMsg, vMsg)
            Exit Sub
        End If
        vInvRNo = fgINV.Item(vTmpRow, FGInv_RNo)
        vInvNo = fgINV.Item(vTmpRow, FGInv_DelMark)
        vOldInvoiceNo = fgINV.Item(vTmpRow, FGInv_InvNo)
        vInvNoDesc = fgINV.Item(vTmpRow, FGInv_CheckNo)
        'qty1 0001-9999
        vInvSeq = RightFS(vOldInvoiceNo, 4)
        vInvSeq = ValFS(vInvSeq) + 1
        vNewInvoiceNo = LeftFS(vOldInvoiceNo, 6) & FormatFS(vInvSeq, "0000")
        vOPDate = fgINV.Item(vTmpRow, FGInv_UserID)
        vCheckNo = fgINV.Item(vTmpRow, FGInv_UpdDate)
        'INVOICE
        vSQL = "UPDATE INVOICE SET InvNo = " & QuotStr(vNewInvoiceNo)
        vSQL = vSQL & " , UpdDate = " & gGetDate
        vSQL = vSQL & " WHERE RNo = " & vInvRNo
        goFC.Execute(vSQL, vRecAffected)
        If vRecAffected = 1 Then
            vSQL = mvSQLINVOICE
            vSQL = vSQL & "  WHERE RNo = " & vInvRNo
            FGLoadRow(fgINV, vSQL)

        End If
        WriteAPLog(App.EXEName, _T("發票修改"), _T("原號碼:") & vOldInvoiceNo & _T("->改為:") & vNewInvoiceNo)
        ' Moving to the next row lets a run of invoices be stepped up one click each.
        If vTmpRow < fgINV.Rows - 1 Then
            fgINV.Row = vTmpRow + 1
            If fgINV.RowIsVisible(vTmpRow + 1) = False Then fgINV.TopRow = fgINV.Row
        End If
ExitSub:
        On Error Resume Next
        Exit Sub
ErrHand:
        ErrorProc("cmdUpdateInvNoAdd_Click")
        Resume ExitSub
        Resume Next
    End Sub

End Class
