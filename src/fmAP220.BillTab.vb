Option Strict Off
Option Explicit On

Partial Public Class fmAP220
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' 補印帳單: prints the selected bill again through frmTM88's bill print on the bill printer
    ''' (AP7\KP\BillPrinter), marked 補印 on its check-number line.
    ''' </summary>
    Private Sub cmdPrintCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrintCheck.Click
        On Error GoTo ErrorHandler
        Dim vMsg As String = ""
        Dim vCheckNo As String
        If fg1.Row < 1 Then
            vMsg = _T("請先點選單號", "")
            DisplblMsg(lblMsg, vMsg, 0)
            Exit Sub
        End If
        vCheckNo = fg1(fg1.Row, FG1_CheckNo) & ""
        If frmTM88.PrintCheckS1(GetSetting("AP7", "KP", "BillPrinter", ""), vCheckNo, False, "", _T("補印", "")) Then
            vMsg = _T("補印帳單", "") & ":" & vCheckNo
            WriteAPLog(App.EXEName, _T("補印帳單", ""), vMsg, Nothing)
        Else
            vMsg = _T("補印帳單失敗", "") & ":" & vCheckNo
        End If
        DisplblMsg(lblMsg, vMsg, 0)
ExitHandler:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("cmdPrintCheck_Click")
        GoTo ExitHandler
        Resume Next
    End Sub

    ''' <summary>修改客數: sets the guest count of the selected bill from the keypad.</summary>
    Private Sub cmdUpdCustTotal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdCustTotal.Click
        On Error GoTo ErrorHandler
        Dim vMsg As String = ""
        Dim vCheckNo As String
        Dim vTmp As Object = ""
        If fg1.Row < 1 Then
            vMsg = _T("請先點選單號", "")
            DisplblMsg(lblMsg, vMsg, 0)
            Exit Sub
        End If
        vCheckNo = fg1(fg1.Row, FG1_CheckNo) & ""
        If frmNumKey.ShowInput(vTmp, _T("請輸入客數", ""), fg1(fg1.Row, fg1_CustTotal) & "") = True Then
            vSQL = "UPDATE OCHECK SET CustTotal = @p0, UpdDate = " & gGetDate & " WHERE CheckNo = @p1"
            goFC.Run(vSQL, 0, CInt(ValFS(vTmp)), vCheckNo)
            vMsg = _T("帳單號:", "") & vCheckNo & " " & _T("客數", "") & ":" & CInt(ValFS(vTmp))
            WriteAPLog(App.EXEName, _T("修改客數", ""), vMsg, Nothing)
        End If
        RefreshFg1Row(vCheckNo)
ExitHandler:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("cmdUpdCustTotal_Click")
        GoTo ExitHandler
        Resume Next
    End Sub

    ''' <summary>
    ''' 付款方式: changes the payment method of the selected bill, or splits it, in fmPayType (which
    ''' also updates the bill's invoices).
    ''' </summary>
    Private Sub cmdUpdPayType_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdPayType.Click
        On Error GoTo ErrorHandler
        Dim vMsg As String = ""
        Dim vCheckNo As String
        If fg1.Row < 1 Then
            vMsg = _T("請先點選單號", "")
            DisplblMsg(lblMsg, vMsg, 0)
            Exit Sub
        End If
        vCheckNo = fg1(fg1.Row, FG1_CheckNo) & ""
        If fmPayType.ShowForm(vCheckNo, ValFS(fg1(fg1.Row, fg1_CheckAmt) & "")) Then
            vMsg = _T("帳單號:", "") & vCheckNo
            WriteAPLog(App.EXEName, _T("修改付款方式", ""), vMsg, Nothing)
            RefreshFg1Row(vCheckNo)
        End If
ExitHandler:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("cmdUpdPayType_Click")
        GoTo ExitHandler
        Resume Next
    End Sub

    ''' <summary>修改班別: sets the shift of the selected bill to one picked from SHIFT.</summary>
    Private Sub cmdUpdateShift_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdateShift.Click
        On Error GoTo ErrorHandler
        Dim vMsg As String = ""
        Dim vCheckNo As String
        Dim vShiftID As Object = "", vShiftName As Object = ""
        If fg1.Row < 1 Then
            vMsg = _T("請先點選單號", "")
            DisplblMsg(lblMsg, vMsg, 0)
            Exit Sub
        End If
        vCheckNo = fg1(fg1.Row, FG1_CheckNo) & ""
        If frmCombo.PickSQL("SELECT ShiftID, ShiftName FROM SHIFT ORDER BY ShiftID", vShiftID, vShiftName, _T("班別", ""), _T("名稱", "")) = True Then
            vSQL = "UPDATE OCHECK SET ShiftID = @p0, ShiftName = @p1, UpdDate = " & gGetDate & " WHERE CheckNo = @p2"
            goFC.Run(vSQL, 0, vShiftID, vShiftName, vCheckNo)
            vMsg = _T("帳單號:", "") & vCheckNo & " " & _T("班別", "") & ":" & vShiftID
            WriteAPLog(App.EXEName, _T("修改班別", ""), vMsg, Nothing)
        End If
        RefreshFg1Row(vCheckNo)
ExitHandler:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("cmdUpdateShift_Click")
        GoTo ExitHandler
        Resume Next
    End Sub

End Class
