' Sets up the daily-closing form and checks, before a day is closed, that each check's invoices
' add up to its amount. initForm runs first. It restores the panels' last values through
' initRegistry and defaults the date field to the day before gOPDate. It then loads named
' parameters into form fields, mostly upper-cased when found and blanked when missing, and shows
' or hides controls from them. InvAmtCheck walks the OCHECK rows of one operating date and reports
' every check whose amount plus IA item adjustments differs from its invoice total. The remaining
' handlers open the log or error file, show the clock, and print the daily report for the typed
' date.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.IO

Partial Public Class fmAP301
    Inherits System.Windows.Forms.Form

    '日結顯示

    Private Sub FindBalanceError(ByRef sBalanceError As String)
        On Error GoTo ErrorHandler
ExitProc:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorSave("FindBalanceError", "")
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns True when no check fails the balance test, including when the date has no checks at
    ''' all. On a mismatch it returns False and psMsg receives one text block per unbalanced check.
    ''' On a runtime error it returns False and leaves psMsg untouched.
    ''' </summary>
    Private Function InvAmtCheck(ByVal pvOPDate As String, ByRef psMsg As String) As Boolean
        On Error GoTo ErrorHandler
        'True: 正確 可以關帳
        'False : 有錯誤
        InvAmtCheck = False

        Dim itmDr As FitsRS, ocashDr As FitsRS, rsInvoice As FitsRS
        Dim sCheckNo As String, iCheckAmt As Decimal, sInvNo As String
        Dim sErrorType As String = ""
        Dim sMessage As String = ""
        Dim sEachMessage As String

        Dim itmAmt As Decimal, sumitmAmt As Decimal, invAmt As Decimal, suminvAmt As Decimal

        vSQL = "Select CheckNo, CheckAmt"
        vSQL = vSQL & " From OCHECK"
        vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " order by CheckNo"
        ' Checks are read in CheckNo order, so the message blocks come out in that order.
        ocashDr = goFC.Execute(vSQL, 0)

        While Not ocashDr.EOF
            sCheckNo = "" & ocashDr("CheckNo")
            iCheckAmt = ValFS("" & ocashDr("CheckAmt"))

            '發票總額
            vSQL = "SELECT InvNo, InvAmt "
            vSQL = vSQL & "From INVOICE "
            vSQL = vSQL & "where CheckNo = " & QuotStr(sCheckNo, False)
            ' Invoices carrying Delmark 'X' are left out of the invoice total.
            vSQL = vSQL & "and Delmark <> 'X' "
            rsInvoice = goFC.Execute(vSQL, 0)

            suminvAmt = 0
            While Not rsInvoice.EOF
                sInvNo = "" & rsInvoice("InvNo")
                invAmt = ValFS("" & rsInvoice("InvAmt"))

                suminvAmt = suminvAmt + invAmt
                rsInvoice.MoveNext()
            End While

            '品項總額
            vSQL = ""
            vSQL = vSQL & "select amt from orderi "
            vSQL = vSQL & " where refcheckno = " & QuotStr(sCheckNo, False)
            ' Only ORDERI rows of item type 'IA' that point back to this check through refcheckno
            ' adjust the expected amount.
            vSQL = vSQL & " and itemtype = 'IA' "
            itmDr = goFC.Execute(vSQL, 0)

            itmAmt = 0
            sumitmAmt = 0
            While Not itmDr.EOF

                itmAmt = ValFS("" & itmDr("Amt"))
                sumitmAmt = sumitmAmt + itmAmt

                itmDr.MoveNext()
            End While
            ' The IA total is negated before the comparison. For example, CheckAmt 1000 with IA
            ' amounts totalling -50 gives sumitmAmt 50, so the check balances only when its
            ' invoices total 1050.
            sumitmAmt = -sumitmAmt

            ' This is an exact Decimal comparison with no tolerance, and a balanced check adds
            ' nothing to the message.
            If iCheckAmt + sumitmAmt = suminvAmt Then
            Else
                ' The flag only records that some check failed; it is never cleared for later
                ' checks.
                sErrorType = "D"

                ' The same invoice query is run again here only to list the invoice numbers in the
                ' message.
                vSQL = "SELECT InvNo, InvAmt "
                vSQL = vSQL & "From INVOICE "
                vSQL = vSQL & "where CheckNo = " & QuotStr(sCheckNo, False)
                vSQL = vSQL & "and Delmark <> 'X' "
                rsInvoice = goFC.Execute(vSQL, 0)

                ' Each block holds the check number and amount, the summed invoice amount, then
                ' one line per invoice number, each ending in a semicolon.
                sEachMessage = "帳單:" & sCheckNo & "  金額:" & iCheckAmt & Chr(13) + Chr(10)

                sEachMessage = sEachMessage & _
                    "開立發票金額: " & suminvAmt & Chr(13) + Chr(10)

                While Not rsInvoice.EOF
                    sInvNo = "" & rsInvoice("InvNo") & ";"
                    sEachMessage = sEachMessage & _
                        "        號碼: " & sInvNo & Chr(13) + Chr(10)
                    rsInvoice.MoveNext()

                End While

                sMessage = sMessage & sEachMessage
            End If

            ocashDr.MoveNext()

        End While

        If sErrorType = "" Then
            InvAmtCheck = True
        Else
            psMsg = sMessage
        End If

ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("fmAP301_InvAmtCheck")
        InvAmtCheck = False
        ' Resume ExitProc abandons the remaining checks instead of continuing the loop.
        Resume ExitProc
    End Function

    Private Sub initForm()
        On Error GoTo ErrorHandler

        CheckIDE()

        ' Resizing stays disabled and the wait cursor shows until setup is done; both are restored
        ' near the end of initForm.
        C1SizerLight1.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        DoEvents()

        Dim ToolTip1 As New ToolTip()
        ToolTip1.SetToolTip(lblProgID, App.UpdateDate)
        ' The timer gets a one-second tick but starts off; once running, Timer1_Tick overwrites
        ' the user ID that lblMode shows here.
        Timer1.Interval = 1000
        Timer1.Enabled = False
        initCaption(Me, False)
        lblDate.Text = Format(Now, gCalendar)
        lblMode.Text = gUserID
        lblMsg.Text = msVER_ID
        WriteLog(lblProgID.Text & ": " & msVER_ID)
        Me.Text = ""
        ' The date default below is assigned after initRegistry, so it replaces anything the
        ' restore put in txtDateB.
        initRegistry()
        '參數 from AP110-113

        txtDateB.Text = FormatFS(DateAdd(DateInterval.Day, -1, CVDate(gOPDate)), gCalendar)


        lblDate.Text = FormatFS(Now, gCalendar)

        ' Each parameter follows the same pattern: a failed lookup blanks the field, and a found
        ' value is upper-cased so later comparisons do not depend on how it was stored.
        If goFC.GetParamValue("DRCountS1", msDRCountS1) = False Then
            msDRCountS1 = ""
        Else
            msDRCountS1 = UCase(msDRCountS1)
        End If

        If goFC.GetParamValue("DRPrintTimeRpt", msDRPrintTimeRpt) = False Then
            msDRPrintTimeRpt = ""
        Else
            msDRPrintTimeRpt = UCase(msDRPrintTimeRpt)
        End If

        If goFC.GetParamValue("DRPrintTblType", msDRPrintTblType) = False Then
            msDRPrintTblType = ""
        Else
            msDRPrintTblType = UCase(msDRPrintTblType)
        End If

        If goFC.GetParamValue("DRNoDoItemDetail", msDRNoDoItemDetail) = False Then
            msDRNoDoItemDetail = ""
        Else
            msDRNoDoItemDetail = UCase(msDRNoDoItemDetail)
        End If

        If goFC.GetParamValue("DRInvoiceSum", msDRInvoiceSum) = False Then
            msDRInvoiceSum = ""
        Else
            msDRInvoiceSum = UCase(msDRInvoiceSum)
        End If

        If goFC.GetParamValue("DRPrintFreeAmtSum", msDRPrintFreeAmtSum) = False Then
            msDRPrintFreeAmtSum = ""
        Else
            msDRPrintFreeAmtSum = UCase(msDRPrintFreeAmtSum)
        End If

        If goFC.GetParamValue("DRPrintCashCount", msDRPrintCashCount) = False Then
            msDRPrintCashCount = ""
        Else
            msDRPrintCashCount = UCase(msDRPrintCashCount)
        End If

        If goFC.GetParamValue("DRTaxIsSales", msDRTaxIsSales) = False Then
            msDRTaxIsSales = ""
        Else
            msDRTaxIsSales = UCase(msDRTaxIsSales)
        End If


        ' Unlike the others, this parameter defaults to "N" and is upper-cased whether or not it
        ' was found.
        If goFC.GetParamValue("DailyReportItemSum", mvDailyReportItemSum) = False Then
            mvDailyReportItemSum = "N"
        End If
        mvDailyReportItemSum = UCase(mvDailyReportItemSum)

        ' BatchKey is kept exactly as stored, with no upper-casing.
        If goFC.GetParamValue("BatchKey", mvBatchKey) = False Then
            mvBatchKey = ""
        End If

        If goFC.GetParamValue("AR01Key", mvAR01Key) = False Then
            mvAR01Key = ""
        Else
            mvAR01Key = UCase(mvAR01Key)
        End If
        ' The resend checkbox shows when an AR01Key is set.
        If mvAR01Key = "" Then
            chkResendEMail.Visible = False
        Else
            chkResendEMail.Visible = True
        End If

        ' The presence of this file alone also makes the resend checkbox visible, even with no
        ' AR01Key.
        If FileExists("C:\GoBK\notify.exe") = True Then
            chkResendEMail.Visible = True
        End If

        If goFC.GetParamValue("ShiftReportByPOSID", mvShiftReportByPOSID) = False Then
            mvShiftReportByPOSID = ""
        Else
            mvShiftReportByPOSID = UCase(mvShiftReportByPOSID)
        End If

        ' The third and fourth tabs, at indexes 2 and 3, are always hidden.
        TabPage.TabPages(2).TabVisible = False
        TabPage.TabPages(3).TabVisible = False
        Me.Cursor = Cursors.Default

        Dim sUseAVM As String = ""
        If goFC.GetParamValue("UseAVM", sUseAVM) = False Then
            sUseAVM = ""
        Else
            sUseAVM = UCase(sUseAVM)
        End If

        ' With UseAVM set to "Y", the date field switches from the previous day to gOPDate itself,
        ' and the AVM button appears.
        If sUseAVM = "Y" Then
            cmdAVMPayCheck.Visible = True
            txtDateB.Text = gOPDate
        Else
            cmdAVMPayCheck.Visible = False
        End If
        DoEvents()

        ' The logged state is the one left after the registry restore.
        If chkFreeAmt2.Checked = True Then
            WriteLog("chkFreeAmt2 checked")
        Else
            WriteLog("chkFreeAmt2 not checked")
            ' RALRETIX always gets chkFreeAmt2 on, even when the saved state had it off.
            If gvCustApp = "RALRETIX" Then
                chkFreeAmt2.Checked = True
                WriteLog("RALRETIX set chkFreeAmt2")
            End If
        End If
        C1SizerLight1.Enabled = True
        SetDispPM(Me)

ExitProc:
        On Error Resume Next
        Exit Sub
' Resume Next carries on with the following statement, so one failing step does not stop the rest
' of the setup.
ErrorHandler:
        ErrorProc("initForm")
        Resume Next
    End Sub

    Private Sub initRegistry()
        On Error GoTo ErrorHandler

        '登錄視窗上次離開的值,AP304不用
        initRegistryPanel(pag1, "AP301")
        ' Both panels are restored under the same "AP301" key.
        initRegistryPanel(pag2, "AP301")

ExitProc:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("initRegistry")
        Resume Next
    End Sub

    Private Sub lblDate_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblDate.DoubleClick
        On Error GoTo ErrorHandler
        Dim sMsg As String = ""
        Dim sFileName As String = ""
        ' Double-clicking the date label opens the log file, or reports in lblMsg that it is
        ' missing.
        If FileExists(gLOGFile) Then
            OpenTxtFile(gLOGFile)
        Else
            sMsg = _T("沒找到檔案:", "") & gLOGFile
            DisplblMsg(lblMsg, sMsg, 0)
        End If
ExitProc:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("lblDate_DoubleClick")
        Resume Next
    End Sub

    Private Sub lblMode_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMode.DoubleClick
        On Error GoTo ErrorHandler
        Dim sMsg As String = ""
        Dim sFileName As String = ""
        ' Double-clicking lblMode does the same for the error file.
        If FileExists(gERRFile) Then
            OpenTxtFile(gERRFile)
        Else
            sMsg = _T("沒找到檔案:", "") & gERRFile
            DisplblMsg(lblMsg, sMsg, 0)
        End If
ExitProc:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("lblMode_DoubleClick")
        Resume Next
    End Sub

    ''' <summary>
    ''' End stops the whole process at once, without the normal form-closing sequence.
    ''' </summary>
    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        End
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim sMsg As String
        ' The time uses a 24-hour format.
        sMsg = Format(Now, "HH:mm:ss")
        lblMode.Text = sMsg
    End Sub

    Private Sub cmdViewLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        On Error GoTo ErrorHandler
        Dim sTemp As String
        sTemp = Application.StartupPath
ExitProc:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("cmdViewLog_Click")
        Resume Next
    End Sub

    Private Sub lblProgID_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblProgID.Click
        On Error GoTo ErrorHandler
        Dim fileTime As FileInfo
        Dim sLocation As String
        Dim sPath As String = Application.StartupPath
        sLocation = System.Reflection.Assembly.GetExecutingAssembly.Location
        Dim sExeName As String = Path.GetFileName(sLocation)
        ' The tooltip shows the creation time of the running executable, found by its file name in
        ' the startup folder.
        fileTime = My.Computer.FileSystem.GetFileInfo(sPath & "\" & sExeName)
        Dim d As Object = fileTime.CreationTime
        Dim ToolTip1 As New ToolTip()
        ToolTip1.SetToolTip(lblProgID, d)
ExitProc:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("lblProgID_Click")
        Resume Next
    End Sub

    Private Sub cmdPrintS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrintS.Click
        On Error GoTo ErrorHandler
        '列印日結單, select from OPday where OPDate = txtDateB.Text
        Dim sSQL, sOPDate As String
        Dim sMsg, sEmployeeID As String
        sMsg = ""
        sEmployeeID = ""
        ' The date is taken as typed. A value that IsDate rejects shows a message and stops before
        ' anything is printed.
        sOPDate = txtDateB.Text
        If IsDate(sOPDate) = False Then
            sMsg = _T("請輸入正確日期", "")
            frmMsg.ShowMsg(sMsg, "", False)
            Exit Sub
        End If

        '有傳真機時要列印一份
        PrintDailyRpt(sOPDate, "Y", False)

ExitProc:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        ErrorProc("cmdPrintS_Click")
        Resume Next
    End Sub

End Class
