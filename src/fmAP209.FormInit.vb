Imports System.IO
Imports System.Data.Odbc
Imports System.Reflection
Partial Public Class fmAP209
    Inherits System.Windows.Forms.Form

    Dim msVER_ID As String = "U.250917" 'Ver.
    Dim mlstCmd As New List(Of Button)
    Dim mlstCount As New List(Of TextBox)
    Dim mlstAmt As New List(Of TextBox)

    Private Sub initForm()
        On Error GoTo ErrHandle

        C1SizerLight1.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        DoEvents()

        Dim rs As FitsRS
        Dim sRet As String
        Dim toolTip1 As New ToolTip()

        ' The tooltip starts with App.UpdateDate; clicking lblProgID replaces it with the
        ' executable's creation time.
        toolTip1.SetToolTip(lblProgID, App.UpdateDate)

        lblDate.Text = Format(Date.Now, gCalendar)
        Timer1.Interval = 1000
        ' The timer stays off here, so lblMode keeps the user ID set below unless something else
        ' enables the timer.
        Timer1.Enabled = False

        Dim vChance As Integer
        Dim vValue As String

        initCaption(Me, False)

        lblDate.Text = Format(Date.Now, gCalendar)
        lblMode.Text = gUserID
        lblMsg.Text = msVER_ID

        ' The version tag is shown in lblMsg and also written to the log, so each start of the
        ' form leaves a version line in gLOGFile.
        WriteLog(lblProgID.Text & ": " & msVER_ID)
        Me.Text = ""

        FGSetHeader(fgDWCode, _T("^代碼|^天氣", ""))
        vSQL = "Select Code, Dscp From xxCode Where CodeType = 'DWCode' Order by Code"
        FGLoad(fgDWCode, vSQL)
        fgDWCode.ColWidth(0) = 90
        fgDWCode.ExplorerBar = C1.Win.C1FlexGrid.Classic.ExplorerBarSettings.flexExNone
        ' The grid is hidden when FGLoad added no data rows, leaving only the header row.
        If fgDWCode.Rows = 1 Then fgDWCode.Visible = False

        'SFT -----------------------------------------------------------------------------------------------------------------
        FGSetHeader(fg0, _T("班 別|名 稱|開始時間|結束時間", ""))
        vSQL = "Select ShiftID, ShiftName , timeb ,timee "
        vSQL = vSQL & " FROM SHIFT"
        vSQL = vSQL & " ORDER BY ShiftID"
        FGLoad(fg0, vSQL)

        'Cust -----------------------------------------------------------------------------------------------------------------
        FGSetHeader(fgCust, _T("RNo|客戶編號|客戶名稱|結算日|點數|累計消費|原點數", ""))
        fgCust.ColHidden(0) = True
        ' Only the header row is kept, so the customer grid starts empty; column 0 (RNo) stays
        ' hidden.
        fgCust.Rows = 1

        tabPage.SelectedIndex = 0
        InitPag2()

        initParamPanel(pnlParam)
        initRegistryPanel(pnlOption, App.EXEName)

        lblDate.Text = FormatFS(Date.Today, gCalendar)
        txtOpDate.Text = gOPDate
        If chkHolidayCheck.Checked Then
            optHolidayNext.Text = _T("明天是假日", "")
            optWeekDayNext.Text = _T("明天是平日", "")
            fraCalcWeekDayNS.Visible = True
            ' With FirstDayOfWeek.Monday, Weekday returns 1 for Monday through 7 for Sunday,
            ' tested on the day after txtOpDate. For example, an operating date on a Friday gives
            ' Saturday, which is 6, so the holiday option is checked and the weekday option is
            ' hidden.
            Select Case Weekday(DateAdd(DateInterval.Day, 1, CVDate(txtOpDate.Text)), FirstDayOfWeek.Monday)   ' 1 to 7. '一 二 三 四 五 六 日
                Case 1, 2, 3, 4, 5
                    optWeekDayNext.Checked = True
                    optWeekDayNext.ForeColor = Color.Red
                Case 6, 7
                    optHolidayNext.Checked = True
                    optHolidayNext.ForeColor = Color.Red
                    optWeekDayNext.Visible = False
            End Select
        Else
            chkHolidayCheck.Checked = False
            fraCalcWeekDayNS.Visible = False
        End If

        'AC check --------------------
        CheckIDE()

        '0. 未過帳的sales report
        vSQL = "SELECT Count(*) as OCheckCount "
        vSQL = vSQL & " From OCHECK"
        vSQL = vSQL & " WHERE OPDate is Null "

        ' This counts OCHECK rows whose OPDate is still null. If there are none, the count is
        ' shown as 0.
        rs = goFC.Execute(vSQL, 0)
        If Not rs.EOF Then
            txtOCheckCount.Text = rs!OCheckCount & ""
        End If

        '0. 未過帳的  OrderH
        vSQL = "SELECT Count(*) as OrderHCount "
        vSQL = vSQL & " From OrderH "
        vSQL = vSQL & " WHERE OPDate is Null "
        ' Besides OPDate being null, an order must have a blank BillTime. Table names that start
        ' with either translated prefix are left out of the count.
        vSQL = vSQL & "   AND BillTime = '' "
        vSQL = vSQL & "   AND not ( TblName like " & QuotStr(_T("試單", "") & "%", False) & " ) "
        vSQL = vSQL & "   AND not ( TblName like " & QuotStr(_T("離場", "") & "%", False) & " ) "

        rs = goFC.Execute(vSQL, 0)
        If Not rs.EOF Then
            txtOrderHCount.Text = rs!OrderHCount & ""
        End If

        tabPage.TabPages(1).TabVisible = False

        Me.Cursor = Cursors.Default
        DoEvents()
        C1SizerLight1.Enabled = True
        SetDispPM(Me)
        sRet = ""

        ' The CheckAP7Auth check runs only when no server ID is set, and a failed check ends the
        ' program at once.
        If gsServerID = "" Then
            If Not CheckAP7Auth(gsAP7CID, sRet) Then
                End
            End If
        End If

        If LLID = "GB" Then
            ' On success the failure counter in the registry is cleared. On failure it is read,
            ' raised by one and saved again, so a stored 2 becomes 3. When the raised value passes
            ' 5 (for example, a stored 5 becomes 6), the program ends after the message.
            If ChkAuthKey() Then
                SaveSetting(App.EXEName, "AuthKey", "Chance", "")
            Else
                sRet = _T("系統授權碼錯誤", "")
                frmMsg.ShowMsg(sRet, "", False)
                vValue = GetSetting(App.EXEName, "AuthKey", "Chance", "")
                vChance = ValFS(vValue)
                vChance += 1
                If vChance > 5 Then
                    sRet = _T("需設定正確系統授權碼才能進行作業", "")
                    frmMsg.ShowMsg(sRet, "", False)
                    End
                Else
                    vValue = vChance
                    SaveSetting(App.EXEName, "AuthKey", "Chance", vValue)
                End If
            End If
        End If
        ''DRPrintCashCount ==========================================================
        If Not goFC.GetParamValue("DRPrintCashCount", msDRPrintCashCount) Then msDRPrintCashCount = ""
        msDRPrintCashCount = UCase(msDRPrintCashCount)

        On Error Resume Next
        Exit Sub
' ErrorProc reports the failing routine, and Resume Next continues with the statement after the
' one that failed, so one failed query does not stop the rest of initForm.
ErrHandle:
        ErrorProc("initForm")
        Resume Next
    End Sub

    ''' <summary>
    ''' A double-click on the date opens the general log file, or reports its path in lblMsg if the
    ''' file is missing.
    ''' </summary>
    Private Sub lblDate_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblDate.DoubleClick
        On Error GoTo ErrHandle
        Dim vFile As String = ""
        Dim vSQL As String = ""

        If FileExists(gLOGFile) Then
            OpenTxtFile(gLOGFile)
        Else
            vFile = _T("沒找到檔案:", "") & gLOGFile
            DisplblMsg(lblMsg, vFile, 0)
        End If

        On Error Resume Next
        Exit Sub
ErrHandle:
        ErrorProc("lblDate_DoubleClick")
        Resume Next
    End Sub

    ''' <summary>
    ''' A double-click on the mode label opens the error file instead, using the same missing-file
    ''' message.
    ''' </summary>
    Private Sub lblMode_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblMode.DoubleClick
        On Error GoTo ErrHandle
        Dim vFile As String = ""
        Dim vSQL As String = ""

        If FileExists(gERRFile) Then
            OpenTxtFile(gERRFile)
        Else
            vFile = _T("沒找到檔案:", "") & gERRFile
            DisplblMsg(lblMsg, vFile, 0)
        End If

        On Error Resume Next
        Exit Sub
ErrHandle:
        ErrorProc("lblMode_DoubleClick")
        Resume Next
    End Sub

    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        End
    End Sub

    Private Sub fmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    ''' <summary>
    ''' When the timer is running, this overwrites the user ID in lblMode with the clock once a
    ''' second.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        lblMode.Text = Format(Now, "HH:mm:ss")
    End Sub

    Private Sub cmdViewLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        On Error GoTo ErrHandle
        Dim path As String = Application.StartupPath()

        On Error Resume Next
        Exit Sub
ErrHandle:
        ErrorProc("cmdViewLog_Click")
        Resume Next
    End Sub

    ''' <summary>
    ''' The executable's file name is joined to the startup folder, and that file's creation time
    ''' becomes the new tooltip on lblProgID.
    ''' </summary>
    Private Sub lblProgID_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblProgID.Click
        On Error GoTo ErrHandle
        '将文本添加到ToolTip中
        Dim info As FileInfo
        Dim appPath As String
        Dim startPath As String = Application.StartupPath()

        appPath = System.Reflection.Assembly.GetExecutingAssembly().Location
        Dim onlyFile As String = Path.GetFileName(appPath)

        info = My.Computer.FileSystem.GetFileInfo(startPath & "\" & onlyFile)
        Dim strNeed = info.CreationTime
        Dim toolTip1 As New ToolTip()
        toolTip1.SetToolTip(lblProgID, strNeed)

        On Error Resume Next
        Exit Sub
ErrHandle:
        ErrorProc("lblProgID_Click")
        Resume Next
    End Sub

    ''' <summary>
    ''' initForm runs inside the constructor, before the form is shown or Load fires, so an End
    ''' reached during authorization closes the program without ever showing the form.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        '啟動就執行 initform
        initForm()
    End Sub

    Private Sub chkGenDDMenu_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SetChkParam(sender)
    End Sub

    ''' <summary>
    ''' Every change of the checkbox is passed to SetChkParam.
    ''' </summary>
    Private Sub chkHolidayCheck_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkHolidayCheck.CheckedChanged
        SetChkParam(sender)
    End Sub

End Class
