' Moves the selected checks from their business date to a date the user picks. For each check, the
' check, invoice, order header and order line rows are updated in one transaction. After the loop,
' product report rows move too when every row is selected. The daily summary is then rebuilt and
' the daily transaction file regenerated for both the old and new dates, with copies placed in a
' backup folder. Every selected check is matched against the one original date read from the
' current grid row, and ExitHandler always restores the cursor and form and rolls back any open
' transaction.
Option Explicit On
Imports System.IO
Imports ADODB
Imports AxVSPrinter8Lib
Imports C1.Win.C1FlexGrid
Imports C1.Win.C1Sizer
Imports VSPrinter8LibCtl

Partial Public Class fmAP220
    Inherits System.Windows.Forms.Form

    Private Sub cmdUpdateOPDate_Click(sender As Object, e As EventArgs) Handles cmdUpdateOPDate.Click
        Dim vRecCnt As Integer
        Dim vPaidAmt As Decimal
        Dim vInTrans As Boolean
        On Error GoTo ErrHandler
        Dim vMsg As String = ""
        Dim vRow As Integer
        Dim vCheckNo As String
        Dim vBakPath As String
        Dim vOPDate As String, vCheckDate As String
        Dim vChkCount As Integer, vInvCount As Integer, vOrdHCount As Integer, vOrdLCount As Integer
        Dim vCnt As Integer, vDD As String, vDate As Object

        ' The current row, not each selected row, supplies the original business date used as the
        ' filter for every selected check.
        vRow = fg1.Row
        If fg1.Rows < 1 Then GoTo ExitHandler
        If fg1.SelectedRows < 1 Then
            vMsg = _T("沒有選擇帳單", "")
            DisplblMsg(lblMsg, vMsg, 0)
            GoTo ExitHandler
        End If

        vOPDate = CStr(fg1(vRow, FG1_OPDate))
        ' Rows with no date, or dated on the open business day gOPDate, are refused.
        If vOPDate = "" Or vOPDate = gOPDate Then
            vMsg = _T("當日資料不能修改營業日", "")
            frmMsg.ShowMsg(vMsg, "", False)
            GoTo ExitHandler
        End If
        vMsg = _T("確定要修改營業日嗎?", "")
        If frmSure.ShowMsg(vMsg, "", True) = False Then GoTo ExitHandler
        ' The picker starts at the original date, and cancelling leaves without any change.
        If frmDate.PickDate(vOPDate, "") = True Then
            vCheckDate = frmDate.DatePicked
        Else
            GoTo ExitHandler
        End If

        ' The form stays disabled until ExitHandler re-enables it on every exit path.
        Cursor = Cursors.WaitCursor
        Enabled = False

        vChkCount = 0 : vInvCount = 0 : vOrdHCount = 0 : vOrdLCount = 0
        For vCnt = 0 To fg1.SelectedRows - 1
            vRow = fg1.SelectedRow(vCnt)

            vChkCount = vChkCount + 1
            vCheckNo = CStr(fg1(vRow, FG1_CheckNo))
            vPaidAmt = vPaidAmt + ValFS(CStr(fg1(vRow, fg1_CheckAmt)))

            ' Each check gets its own transaction, so checks committed earlier stay moved if a
            ' later one fails. vInTrans tells ExitHandler to roll back only a check left open
            ' mid-update.
            goFC.BeginTrans()
            vInTrans = True

            '開始更新資料庫
            vSQL = "UPDATE OCHECK SET OPDate = " & goFC.QuotDate(vCheckDate)
            vSQL = vSQL & "  , CheckDate = " & goFC.QuotDate(vCheckDate)
            vSQL = vSQL & "  , UpdDate = " & goFC.GetDateString
            vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(vOPDate)
            vSQL = vSQL & "   AND CheckNo = " & QuotStr(vCheckNo, False)

            goFC.Execute(vSQL, 0)

            vSQL = "UPDATE INVOICE SET OPDate = " & goFC.QuotDate(vCheckDate)
            ' When gvUseInvE is "Y", only the invoice business date moves and InvDate is kept.
            If gvUseInvE = "Y" Then
            Else
                vSQL = vSQL & "  , InvDate = " & goFC.QuotDate(vCheckDate)
            End If
            vSQL = vSQL & "  , UpdDate = " & goFC.GetDateString
            vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(vOPDate)
            vSQL = vSQL & "   AND CheckNo = " & QuotStr(vCheckNo, False)

            ' vRecCnt receives the number of affected rows, which adds up into the invoice count
            ' shown at the end.
            goFC.Execute(vSQL, vRecCnt)
            vInvCount = vInvCount + vRecCnt

            vSQL = "UPDATE ORDERH SET OPDate = " & goFC.QuotDate(vCheckDate)
            vSQL = vSQL & "  , OrderDate = " & goFC.QuotDate(vCheckDate)
            ' Each move appends another 'U' to OrderPID, so a check moved twice ends with two.
            vSQL = vSQL & "  , OrderPID = OrderPID + 'U' "
            vSQL = vSQL & "  , UpdDate = " & goFC.GetDateString
            vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(vOPDate)
            vSQL = vSQL & "   AND CheckNo = " & QuotStr(vCheckNo, False)

            goFC.Execute(vSQL, vRecCnt)
            vOrdHCount = vOrdHCount + vRecCnt

            vSQL = "UPDATE ORDERI SET OPDate = " & goFC.QuotDate(vCheckDate)
            vSQL = vSQL & "  , OrderDate = " & goFC.QuotDate(vCheckDate)
            vSQL = vSQL & "  , OrderPID = OrderPID + 'U' "
            vSQL = vSQL & "  , UpdDate = " & goFC.GetDateString
            vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(vOPDate)
            ' Order lines are matched by RefCheckNo rather than CheckNo.
            vSQL = vSQL & "   AND RefCheckNo = " & QuotStr(vCheckNo, False)

            goFC.Execute(vSQL, vRecCnt)
            vOrdLCount = vOrdLCount + vRecCnt

            goFC.CommitTrans()
            vInTrans = False

            '寫入Log
            vMsg = _T("帳單號:", "") & vCheckNo & "->" & vCheckDate
            WriteAPLog(App.EXEName, _T("修改營業日", ""), vMsg, Nothing)

            ' The VCardLog update runs after the commit, outside the transaction, and matches on
            ' TxnDate.
            vSQL = "UPDATE VCardLog SET TxnDate = " & goFC.QuotDate(vCheckDate)
            vSQL = vSQL & " WHERE TxnDate = " & goFC.QuotDate(vOPDate)
            vSQL = vSQL & "   AND RefCheckNo = " & QuotStr(vCheckNo, False)

            goFC.Execute(vSQL, 0)
        Next

        '更新產品銷售數量表
        If vChkCount >= fg1.Rows - 1 Then
            vSQL = "UPDATE ProdRPT SET ProdDate = " & goFC.QuotDate(vCheckDate)
            vSQL = vSQL & " WHERE ProdDate = " & goFC.QuotDate(vOPDate)

            goFC.Execute(vSQL, 0)
        End If

        '重新計算日結檔
        If fmAP209.WriteM_Check(vOPDate, "") = False Then
            vMsg = _T("寫入日結檔失敗: ", "") & vOPDate
            DisplblMsg(lblMsg, vMsg, 0)

            WriteAPLog(App.EXEName, _T("重作日結", ""), vMsg, Nothing)
        Else
            vMsg = _T("重寫日結檔: ", "") & vOPDate
            DisplblMsg(lblMsg, vMsg, 0)

            WriteAPLog(App.EXEName, _T("修改營業日", ""), vMsg, Nothing)
        End If
        DoEvents()
        If fmAP209.WriteM_Check(vCheckDate, "") = False Then
            vMsg = _T("寫入日結檔失敗: ", "") & vCheckDate
            DisplblMsg(lblMsg, vMsg, 0)

            WriteAPLog(App.EXEName, _T("重作日結", ""), vMsg, Nothing)
        Else
            vMsg = _T("重寫日結檔: ", "") & vCheckDate
            DisplblMsg(lblMsg, vMsg, 0)

            WriteAPLog(App.EXEName, _T("修改營業日", ""), vMsg, Nothing)
        End If

        vDD = "" : vBakPath = ""
        ' The file name is "DD", the date as yyyyMMdd, "_", the store ID and ".TXT", in the DAT
        ' folder next to the application folder.
        vDate = CVDate(vOPDate)
        vDD = "DD" & FormatFS(vDate, "yyyyMMdd") & "_" & gStoreID & ".TXT"
        vDD = App.Path & "\..\DAT\" & vDD

        ' Any existing file is deleted first, so DailyTXNbackup writes it afresh.
        If FileExists(vDD) Then
            File.Delete(vDD)
            DoEvents()
        End If

        If DailyTXNbackup(vOPDate, vDD) = False Then
            vMsg = _T("產生日交易資料檔失敗: ", "") & vDD
            DisplblMsg(lblMsg, vMsg, 0)

            WriteAPLog(App.EXEName, _T("重作DD檔", ""), vMsg, Nothing)
        Else
            ' If the BakPath parameter is not found, the fixed default folder is used. The copy is
            ' made only when that folder exists, so a missing folder skips it silently.
            If GetParamValue("BakPath", vBakPath, Nothing) = False Then vBakPath = "C:\BK35_SD"
            If DirExists(vBakPath) Then
                FileCopy(vDD, vBakPath & "\DD" & FormatFS(vDate, "yyyyMMdd") & "_" & gStoreID & ".TXT")
                vMsg = _T("產生日交易資料檔: ", "") & vDD
                DisplblMsg(lblMsg, vMsg, 0)

                WriteAPLog(App.EXEName, _T("重作DD檔", ""), vMsg, Nothing)
            End If
        End If

        ' The same regeneration and copy are repeated for the new date. vBakPath is read again
        ' here.
        vDate = CVDate(vCheckDate)
        vDD = "DD" & FormatFS(vDate, "yyyyMMdd") & "_" & gStoreID & ".TXT"
        vDD = App.Path & "\..\DAT\" & vDD

        If FileExists(vDD) Then
            File.Delete(vDD)
            DoEvents()
        End If

        If DailyTXNbackup(vCheckDate, vDD) = False Then
            vMsg = _T("產生日交易資料檔失敗: ", "") & vDD
            DisplblMsg(lblMsg, vMsg, 0)

            WriteAPLog(App.EXEName, _T("重作DD檔", ""), vMsg, Nothing)
        Else
            If GetParamValue("BakPath", vBakPath, Nothing) = False Then vBakPath = "C:\BK35_SD"
            If DirExists(vBakPath) Then
                FileCopy(vDD, vBakPath & "\DD" & FormatFS(vDate, "yyyyMMdd") & "_" & gStoreID & ".TXT")
                vMsg = _T("產生日交易資料檔: ", "") & vDD
                DisplblMsg(lblMsg, vMsg, 0)

                WriteAPLog(App.EXEName, _T("重作DD檔", ""), vMsg, Nothing)
            End If
        End If

        '通知盤後交易資料
        If DirExists("C:\GoBK") Then
            vMsg = "修改交易資料,原營業日:" & Replace(vOPDate, "/", "-") & vbCrLf
            vMsg = vMsg & "新營業日:" & Replace(vCheckDate, "/", "-")
            StartProg("C:\GoBK\ddpost.exe", Replace(vOPDate, "/", "-"), 0)
            DoEvents()
            Pause(0.5)
            StartProg("C:\GoBK\ddpost.exe", Replace(vCheckDate, "/", "-"), 0)

            'Send Notify here
            StartProg("C:\GoBK\notify.exe", gStoreID & vbCrLf & vMsg, 0)

            WriteLog(vMsg)
        End If

        vMsg = _T("修改營業日完成: ", "")
        ' vPaidAmt sums the check amounts of every selected row, and the counts are rows actually
        ' updated, not rows selected.
        vMsg = vMsg & vbCrLf & _T("  處理帳單筆數:", "") & vChkCount & _T(", 總金額:", "") & FormatFS(vPaidAmt, gAmtFmt)
        vMsg = vMsg & vbCrLf & _T("  發票筆數: ", "") & vInvCount
        vMsg = vMsg & vbCrLf & _T("  點單筆數: ", "") & vOrdHCount
        vMsg = vMsg & vbCrLf & _T("  點單明細筆數: ", "") & vOrdLCount
        frmMsg.ShowMsg(vMsg, "", False)

        vMsg = _T("處理帳單筆數:", "") & vChkCount & _T(", 總金額:", "") & FormatFS(vPaidAmt, gAmtFmt)
        WriteAPLog(App.EXEName, _T("修改營業日", ""), vMsg, Nothing)

        ' Returns to the first tab once the move is complete.
        TabPage.SelectedIndex = 0

ExitHandler:
        ' Errors are ignored from here on, so cleanup always finishes, even if the rollback itself
        ' fails.
        On Error Resume Next
        If vInTrans Then goFC.RollbackTrans()
        Cursor = Cursors.Default
        Enabled = True
        Exit Sub
ErrHandler:
        ' After reporting, control goes to the shared cleanup, so the Resume Next after it is
        ' never reached.
        ErrorProc("cmdUpdateOPDate_Click")
        GoTo ExitHandler
        Resume Next
    End Sub
End Class
