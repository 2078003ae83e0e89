' Month calendar and data-browsing tabs of form fmAP220. Clicking the navigation buttons, the
' month combo or "today" moves _currentDate, and each move goes through SetCalendar, which lays
' out one button per day (weeks start on Monday), writes the date into txtProcDate and rebuilds
' the month combo. InitPageGrid builds the base SELECT strings and the column headers and types of
' every grid. TabPage_SelectedIndexChanged then reads txtProcDate, adds a date filter to those
' SELECTs and loads the grid of the chosen tab. Run InitPageGrid before any tab change, because
' the tab handler appends WHERE clauses to the SQL strings it stores.
Imports C1.Win.C1FlexGrid.Classic
Imports C1.Win.C1Sizer
Imports C1.Win.C1Command

Partial Public Class fmAP220
    Inherits System.Windows.Forms.Form

    Private msVER_ID As String = "U.251208"

    Private msLINEPAYCode As String = ""

    '@FG1@
    ' The FG1_ indexes (fmAP220.vb) follow the OCHECK select list built in InitPageGrid, counting
    ' from 0: PayAmt3 is 17, PayAmt4 18, CustNo 22, RNo 25. Change them together with that list.

    Private _currentDate As Date = Now '系統目前的日期
    ''' <summary>
    ''' Day buttons of the calendar: element k is always the button for day k+1 of the shown month,
    ''' so SetCalendar needs at least 31 entries here.
    ''' </summary>
    Private _buttonList As New List(Of Button)
    Private _datePicked As String = ""

    ''' <summary>
    ''' Hover highlight: the button that was marked last goes back to black and the button under the
    ''' mouse turns red, so at most one day is red at a time.
    ''' </summary>
    Private Sub cmdDate_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        If _currentButton IsNot Nothing Then
            _currentButton.ForeColor = Color.Black
        End If
        _currentButton = TryCast(sender, Button)
        _currentButton.ForeColor = Color.Red
    End Sub
    ''' <summary>
    ''' DateAdd by months keeps the day when it can and otherwise moves it to the last day of the
    ''' target month; for example, Mar 31 minus one month gives Feb 28 or 29. SetCalendar then
    ''' redraws that month.
    ''' </summary>
    Private Sub cmdPrev_Click(sender As System.Object, e As System.EventArgs) Handles cmdPrev.Click
        _currentDate = DateAdd("M", -1, _currentDate)
        SetCalendar()
    End Sub
    Private Sub cmdPrevYear_Click(sender As System.Object, e As System.EventArgs) Handles cmdPrevYear.Click
        _currentDate = DateAdd("yyyy", -1, _currentDate)
        SetCalendar()
    End Sub
    Private Sub cmdNext_Click(sender As System.Object, e As System.EventArgs) Handles cmdNext.Click
        _currentDate = DateAdd("M", 1, _currentDate)
        SetCalendar()
    End Sub
    Private Sub cmdNextYear_Click(sender As System.Object, e As System.EventArgs) Handles cmdNextYear.Click
        _currentDate = DateAdd("yyyy", 1, _currentDate)
        SetCalendar()
    End Sub

    Private Sub cboMonth_TextChanged(sender As System.Object, e As System.EventArgs)
        Dim myMonth As Integer
        ' The combo holds 25 months with the shown month at index 12, so SelectedIndex - 12 is the
        ' month offset from -12 to +12; picking index 15 moves three months forward.
        myMonth = cboMonth.SelectedIndex - 12
        _currentDate = DateAdd("M", myMonth, _currentDate)
        SetCalendar()
    End Sub

    ''' <summary>
    ''' Redraws the calendar for _currentDate. It hides all buttons, then places and shows one
    ''' button per day of the month in a 7-column grid that starts on Monday, fills the month combo
    ''' and marks the button of _currentDate red.
    ''' </summary>
    Private Sub SetCalendar()
        On Error GoTo SetCalendar_Error
        Dim i As Integer
        Dim btnDate As Button
        Dim myFirstDate As Date
        Dim myLastDate As Date
        Dim currentMonthInitial As Integer
        Dim myDiffDateTotal As Integer
        Dim myDayOfFirstWeek As Integer
        Dim myWeekTotal As Integer
        Dim myHeight As Integer
        Dim myWidth As Integer
        Dim myButtonHeight As Integer
        Dim myButtonWidth As Integer
        Dim myDayIndex As Integer
        Dim myMargin As Integer
        Dim myYear As Integer
        Dim myMonth As Integer
        Dim mySQL As String = ""
        Dim sMsg As String = ""
        Dim j As Integer

        txtProcDate.Text = bmBase.FormatFS(_currentDate, gCalendar)
        ' The handler is detached while the combo is cleared and refilled, because otherwise those
        ' changes would run cboMonth_TextChanged, which shifts _currentDate and calls SetCalendar
        ' again partway through this redraw.
        RemoveHandler cboMonth.TextChanged, AddressOf cboMonth_TextChanged

        '計算當月第一天、最後一天
        myYear = Year(_currentDate)
        myMonth = Month(_currentDate)
        myFirstDate = DateSerial(myYear, myMonth, 1)
        ' Last day is the first of the next month minus one day, so leap years need no special
        ' case.
        myLastDate = DateAdd("d", -1, DateAdd("M", 1, myFirstDate))

        '第一天星期一的前面須留出多少天空白
        myDayOfFirstWeek = myFirstDate.DayOfWeek
        ' DayOfWeek gives 0 for Sunday; remapping it to 7 makes Monday 1 through Sunday 7, so day
        ' 1 goes in column myDayOfFirstWeek - 1. Example: a 31-day month starting on Wednesday (3)
        ' has 7-3+1 = 5 days in its first week, 26 days left, and 1 + Int(26/7) = 4 weeks so far.
        If myDayOfFirstWeek = 0 Then myDayOfFirstWeek = 7

        '當月總天數
        myDiffDateTotal = DateDiff("d", myFirstDate, myLastDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1
        '計算1/1起始日為星期1，有幾個完整的星期
        currentMonthInitial = myDiffDateTotal - (7 - myDayOfFirstWeek + 1)

        '計算該月總共會佔幾週
        myWeekTotal = 1 + Int(currentMonthInitial / 7)

        '處理不滿足一週的天數
        '前面天數已滿七，還有剩下的天數，表示到下周
        If currentMonthInitial Mod 7 > 0 Then
            ' A remainder means a last, partial week: in the Wednesday example 26 Mod 7 = 5, which
            ' gives 5 rows (1–5, 6–12, 13–19, 20–26, 27–31).
            myWeekTotal += 1
        End If

        '面版高度、寬度，設定每個Button的高度、寬度
        myHeight = pnlCalendar.Height - lblWeekday1.Top - lblWeekday1.Height
        ' Button height only uses the space below the weekday header label.
        myWidth = pnlCalendar.Width
        ' Seven columns have eight gaps (left edge, six between, right edge), hence 8 * myMargin;
        ' a 300-pixel panel gives Int((300-24)/7) = 39 pixels per button. Rows likewise have
        ' myWeekTotal + 1 gaps.
        myMargin = 3
        '暫時x3邊距(含左右)
        myButtonWidth = Int((myWidth - 8 * myMargin) / 7)
        '暫時x3邊距(含上下)
        myButtonHeight = Int((myHeight - (myWeekTotal + 1) * myMargin) / myWeekTotal)

        '一開始只有放一個
        myDayIndex = 1

        '初始化，要隱藏所有的按紐
        For i = 0 To 30
            ' Buttons for days 29–31 stay hidden in shorter months because only existing days are
            ' shown again below.
            _buttonList(i).Visible = False
        Next

        ' Row i and column j place each day; in row 0 the columns before the first weekday are
        ' skipped, so day 1 falls under its own weekday.
        For i = 0 To myWeekTotal - 1
            For j = 0 To 6

                '3邊距，表示由第一欄算起
                If i = 0 Then
                    If j < myDayOfFirstWeek - 1 Then
                        Continue For
                    End If
                End If

                '把第一天放到第一欄 ROW=0時 COL=myDayOfFirstWeek -1
                '把第一天放到第一欄
                btnDate = _buttonList(myDayIndex - 1)

                '設定格式
                btnDate.Width = myButtonWidth
                btnDate.Height = myButtonHeight

                '設定左邊距 margin + j * (按紐.Width + 邊距)
                btnDate.Left = myMargin + j * (myMargin + myButtonWidth)
                '設定上邊距 標頭Top + 標頭.Height + 邊距 + i * (按紐.Height + 邊距)
                btnDate.Top = lblWeekday1.Top + lblWeekday1.Height + myMargin + i * (myMargin + myButtonHeight)
                ' Tag holds the date formatted by DateDisp, so each button carries the date it
                ' stands for.
                btnDate.Tag = DateDisp(DateSerial(myYear, myMonth, myDayIndex), "")
                btnDate.Visible = True

                '只設定實際有幾天的即可
                myDayIndex = myDayIndex + 1
                ' Exit For leaves only the j loop; the week count above makes the row holding the
                ' last day the final i, so the outer loop ends too.
                If myDayIndex > myLastDate.Day Then
                    Exit For
                End If
            Next j
        Next i

        ' Months are added oldest first (12 back down to 1 back), then the current month, then 1
        ' to 12 ahead, which puts the current month at index 12 as cboMonth_TextChanged expects.
        cboMonth.Items.Clear()
        For i = 12 To 1 Step -1
            Dim myDiff As Date = DateAdd("M", i * -1, myFirstDate)
            '再前i個月
            cboMonth.Items.Add(_T(CStr(myDiff.Year) + _T("年", "") + Format(myDiff.Month, "00") + _T("月", ""), ""))
        Next

        cboMonth.Items.Add(_T(myFirstDate.Year & _T("年", "") + Format(myFirstDate.Month, "00") + _T("月", ""), ""))

        For i = 1 To 12
            Dim myDiff As Date = DateAdd("M", i, myFirstDate)
            '再加i個月
            cboMonth.Items.Add(_T(myDiff.Year & _T("年", "") + Format(myDiff.Month, "00") + _T("月", ""), ""))
        Next

        ' Setting the selection here does not move the date, because the TextChanged handler is
        ' still detached.
        cboMonth.SelectedIndex = 12

        AddHandler cboMonth.TextChanged, AddressOf cboMonth_TextChanged

        If Not _currentButton Is Nothing Then
            _currentButton.ForeColor = Color.Black
        End If

        ' The highlight goes back to the current day's button after the redraw. Day - 1 is always
        ' below 31, so the index stays within the buttons hidden above.
        _currentButton = _buttonList(_currentDate.Day - 1)
        _currentButton.ForeColor = Color.Red
' Exit Sub keeps normal flow out of the handler. On an error, ErrorProc reports it and Resume Next
' continues at the statement after the one that failed, so the rest of the layout still runs.
Exit Sub
SetCalendar_Error:
    ErrorProc("SetCalendar")
    Resume Next
    End Sub

    ''' <summary>
    ''' Stores the unfiltered SELECTs for OCHECK, ORDERH, INVOICE and VCardLog in form fields and
    ''' sets the headers, frozen columns, hidden columns and Decimal column types of each grid.
    ''' Column positions follow each SELECT's column order.
    ''' </summary>
    Private Sub InitPageGrid()
        On Error GoTo InitPageGridErr
        Dim sCaption As String = ""
        Dim Cate As String = ""

        vSQL = " Select RNo, RefCheckNo, TxnType, CardNo, "
        vSQL = vSQL & "    TxnAmt, TxnPoint,"
        vSQL = vSQL & "    POSID , UserID, Remark, FileDate, TxnDept, TxnDate "
        vSQL = vSQL & " From VCardLog "
        msSQLVCARDLOG = vSQL

        vSQL = "SELECT OrderDate, AreaNo, TblNo, TblName "
        vSQL = vSQL & " , OrderPID, CustTotal, OrderAmt, CheckNo, BillTime "
        vSQL = vSQL & " , ServID, UserID, Remark, POSID, FileDate, OPDate, RNo"
        vSQL = vSQL & " FROM ORDERH "
        mvSQLORDERH = vSQL
        '傳票資料
        vSQL = " SELECT RNo, DelMark, InvNo, BNo as CustBN ,CheckNo, "
        vSQL = vSQL & " InvMonth, InvDate, InvType,"
        vSQL = vSQL & " OPDate, SCharge, InvAmt,"
        vSQL = vSQL & "  UserID,"
        vSQL = vSQL & " Remark , CardType, POSID, FileDate, UpdDate"
        vSQL = vSQL & " FROM INVOICE"
        mvSQLINVOICE = vSQL

        '主要付款方式一/主要付款方式二/主要付款方式三/招待類別
        Dim sPay1Cap As String = ""
        Dim sPay2Cap As String = ""
        Dim sPay3Cap As String = ""
        Dim sPay4Cap As String = ""
        ' The four main payment-type captions from getMainPayType name both the PayAmt1–4 columns
        ' of fg1 and the four payment columns of fg3.
        getMainPayType(sPay1Cap, sPay2Cap, sPay3Cap, sPay4Cap)

        vSQL = " SELECT  OPDate, CheckDate, ShiftID, CheckNo, BillTime, "
        vSQL &= "  CustTotal, OrderAmt, Service, Tax, Discount, DeductAmt, "
        vSQL &= "  CheckAmt, CashAmt, PayType, VIPNo, PayAmt1, "
        vSQL &= "  PayAmt2, PayAmt3, PayAmt4, UserID, POSID, "
        vSQL &= "  Remark, CustNo, FileDate, UpdDate, RNo "
        vSQL &= "  From OCHECK"
        ' These SQL strings have no WHERE or ORDER BY; TabPage_SelectedIndexChanged appends them
        ' for the selected date.
        msSQLOCHECK = vSQL

        sCaption = _T("營業日期|帳單日期|^班別|帳單號|收款|", "")
        sCaption &= _T(">客數|>小計|>服務費|>加項|>折扣額| |", "")
        sCaption &= _T(">結帳金額|>現 金|付款別|會員編號|", "")
        sCaption &= ">" & sPay1Cap & "|>" & sPay2Cap & "|>" & sPay3Cap & "|>" & sPay4Cap & "|"
        sCaption &= _T("作業人員|POSID|", "")
        sCaption &= _T("備註說明|特殊註記|建檔時間|更修時間|序號", "")
        sCaption = _T(sCaption, "")
        GridFunc.FGSetHeader(fg1, sCaption)

        fg1.FrozenCols = 4
        fg1.Rows = 1
        ' Decimal typing makes the grid sort and format these amount columns as numbers; the
        ' indexes count from 0 in the OCHECK select list (5 CustTotal through 16 PayAmt2).
        fg1.ColDataType(5) = GetType(Decimal)
        fg1.ColDataType(6) = GetType(Decimal)
        fg1.ColDataType(7) = GetType(Decimal)
        fg1.ColDataType(8) = GetType(Decimal)
        fg1.ColDataType(12) = GetType(Decimal)
        fg1.ColDataType(11) = GetType(Decimal)
        fg1.ColDataType(FG1_CustNo) = GetType(Decimal)
        fg1.ColDataType(9) = GetType(Decimal)
        fg1.ColDataType(6) = GetType(Decimal)
        fg1.ColDataType(15) = GetType(Decimal)
        fg1.ColDataType(16) = GetType(Decimal)
        fg1.ColDataType(FG1_PayAmt3) = GetType(Decimal)
        fg1.ColDataType(FG1_PayAmt4) = GetType(Decimal)
        fg1.ColDataType(FG1_RNo) = GetType(Decimal)

        sCaption = _T("點單日期|區|桌號|桌名|桌次|客數|小計|帳單號|收款|服務員|作業員|備 註|POSID|入座點單|營業日期|RNo", "")
        sCaption = _T(sCaption, "")
        GridFunc.FGSetHeader(fg2, sCaption)

        fg2.FrozenCols = 5
        ' Column 15 is RNo, which is loaded but kept out of view.
        fg2.ColHidden(15) = True
        fg2.ColDataType(2) = GetType(Decimal)
        fg2.ColDataType(5) = GetType(Decimal)
        fg2.ColDataType(6) = GetType(Decimal)
        sCaption = _T("序號|營業日期|結帳人員|客/單數|>營業淨額|>服務費|>稅金|>折扣額|>POS收支合計|>現金金額|>刷卡金額|>簽帳金額|>公司招待|>其它金額|備 註|建檔時間|更修時間", "")
        sCaption = _T(sCaption, "")
        GridFunc.FGSetHeader(fg3, sCaption)

        ' Header cells 10–13 are overwritten after FGSetHeader so the fixed captions are replaced
        ' by the configured payment-type names.
        fg3(0, 10) = sPay1Cap
        fg3(0, 11) = sPay2Cap
        fg3(0, 12) = sPay3Cap
        fg3(0, 13) = sPay4Cap

        ' Columns 0, 5, 6 and 7 (RNo, Service, Tax, Discount) stay loaded but hidden.
        fg3.ColHidden(0) = True
        fg3.ColHidden(5) = True
        fg3.ColHidden(6) = True
        fg3.ColHidden(7) = True
        '序號
        fg3.ColDataType(0) = GetType(Decimal)
        fg3.ColDataType(3) = GetType(Decimal)
        fg3.ColDataType(4) = GetType(Decimal)
        fg3.ColDataType(5) = GetType(Decimal)
        fg3.ColDataType(6) = GetType(Decimal)
        fg3.ColDataType(7) = GetType(Decimal)
        fg3.ColDataType(8) = GetType(Decimal)
        fg3.ColDataType(9) = GetType(Decimal)
        fg3.ColDataType(10) = GetType(Decimal)
        fg3.ColDataType(11) = GetType(Decimal)
        fg3.ColDataType(12) = GetType(Decimal)
        fg3.ColDataType(13) = GetType(Decimal)

        sCaption = _T("收支類別|收支日期|編號|收支項目|收支項目代碼|金額|備註說明|作業人員|修改人員|建檔時間|更修時間|序號", "")
        sCaption = _T(sCaption, "")
        GridFunc.FGSetHeader(fg4, sCaption)

        fg4.ColDataType(5) = GetType(Decimal)

        sCaption = _T("序號|作廢|發票號碼|客戶統編|帳單號|發票月份|>發票日期|類別|>營業日期|服務費|發票金額|作業人員|備註說明|卡別|POSID|建檔時間|更修時間", "")
        sCaption = _T(sCaption, "")
        GridFunc.FGSetHeader(fgINV, sCaption)
        fgINV.FrozenCols = 5
        fgINV.ColDataType(3) = GetType(String)
        fgINV.ColDataType(9) = GetType(Decimal)
        fgINV.ColDataType(10) = GetType(Decimal)

        sCaption = _T("序號|營業日期|桌次號|點單日期|時間|帳單號|桌名|輪序|類別|項次|項目名稱|菜式別|價格|數量|金額|價別碼|價別|送廚別|送廚出口|點單人|POSID|刪改記號|送廚記號|出菜條號|外賣|備註說明|建檔日期|修改日期", "")
        sCaption = _T(sCaption, "")
        GridFunc.FGSetHeader(fg6, sCaption)

        fg6.Rows = 1
        fg6.ColHidden(0) = True
        fg6.ColHidden(1) = True
        ' Column 2 of fg6 holds OrderPID, and it is hidden only when gvHideTimeMark is "Y".
        If gvHideTimeMark = "Y" Then
            fg6.ColHidden(2) = True
        End If
        fg6.FrozenCols = 6
        fg6.ColDataType(7) = GetType(Decimal)
        fg6.ColDataType(8) = GetType(Decimal)
        fg6.ColDataType(12) = GetType(Decimal)
        fg6.ColDataType(13) = GetType(Decimal)
        fg6.ColDataType(14) = GetType(Decimal)
        sCaption = _T("記錄號|參考單號|交易別|卡號|交易金額|點數|POSID|作業人員|備註|建檔日期||", "")
        sCaption = _T(sCaption, "")
        GridFunc.FGSetHeader(fgVCardLog, sCaption)
        ' Columns 10 and 11 are TxnDept and TxnDate, which get blank captions and stay hidden.
        fgVCardLog.ColHidden(10) = True
        fgVCardLog.ColHidden(11) = True
        fgVCardLog.ColDataType(4) = GetType(Decimal)
        fgVCardLog.ColDataType(5) = GetType(Decimal)

        '所有的表格都可以複選
        fg1.SelectionMode = SelModeSettings.flexSelectionListBox
        ' List-box selection lets the user select several rows in each grid.
        fg2.SelectionMode = SelModeSettings.flexSelectionListBox
        fg3.SelectionMode = SelModeSettings.flexSelectionListBox
        fg4.SelectionMode = SelModeSettings.flexSelectionListBox
        fg6.SelectionMode = SelModeSettings.flexSelectionListBox
        fgINV.SelectionMode = SelModeSettings.flexSelectionListBox

        Exit Sub
InitPageGridErr:
        ErrorProc("InitPageGrid")
        Resume Next
    End Sub

    ''' <summary>
    ''' End stops the whole application at once rather than only closing this form.
    ''' </summary>
    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        End
    End Sub

    Private Sub fmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Shows the current time in 24-hour format in lblMode on each timer tick.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        '顯示時間
        Dim sTime As String
        sTime = Format(Now, "HH:mm:ss")
        lblMode.Text = sTime
    End Sub

    ''' <summary>
    ''' initForm runs after InitializeComponent because it needs the controls to exist first.
    ''' </summary>
    Public Sub New()
        ' 此呼叫為設計工具所必要的。
        InitializeComponent()

        ' 在 InitializeComponent() 呼叫之後加入任何初始設定。
        Call initForm()
    End Sub

#Region "日曆 相關程式"

    Private Sub cmdToday_Click(sender As System.Object, e As System.EventArgs) Handles cmdToday.Click
        '按下本日的時後
        On Error GoTo cmdToday_Click_Error
        Dim sMsg As String = ""
        Dim Cate As String = ""
        ' Resetting to Now and redrawing also puts today's date into txtProcDate, so tabs opened
        ' next load today's data.
        _currentDate = Now
        SetCalendar()
        Exit Sub
cmdToday_Click_Error:
    ErrorProc("cmdToday_Click")
        Resume Next
    End Sub

    ''' <summary>
    ''' Loads the grid of the selected tab for the date in txtProcDate. Tabs 1, 2, 5, 6 and 7 filter
    ''' on that business date, tabs 3 and 4 on its whole month, and tab 8 on TxnDate. Index 0 and
    ''' any index above 8 load nothing. When mvCheckNo is longer than 6 characters, tabs 1, 2, 5 and
    ''' 8 scroll to the first row with that check number.
    ''' </summary>
    Private Sub TabPage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TabPage.SelectedIndexChanged
        On Error GoTo TabPage_SelectedIndexChanged_Error
        Dim sMsg As String = ""
        Dim Cate As String = ""

        Dim selectDate As String
        Dim iRow As Integer '
        Dim iIndex As Integer
        Dim i As Integer
        Dim myFirstDate As Date
        Dim myLastDate As Date

        selectDate = txtProcDate.Text

        Select Case TabPage.SelectedIndex
            Case 1
                vSQL = msSQLOCHECK
                ' The text is compared with gOPDate as strings, so both must be in the same
                ' format. When they match, rows whose OPDate is still null are included with the
                ' rows of that date.
                If selectDate = gOPDate Then
                    vSQL &= "  WHERE OPDate is Null "
                    vSQL &= "     OR OPDate  = " & FitsDB.goFC.QuotDate(selectDate)
                Else
                    vSQL &= "  WHERE OPDate  = " & FitsDB.goFC.QuotDate(selectDate)
                End If
                vSQL &= "  ORDER BY CheckNo "

                GridFunc.FGLoad(fg1, vSQL)

                fg1.AutoSize(0, fg1.Cols - 1)


                '跳到指定的桌次
                '按照桌次排序，跳到要到的地方
                If Len(mvCheckNo) > 6 Then
                    ' FindRow searches from row 1 in column 3, which holds CheckNo in fg1; TopRow
                    ' then scrolls the found row to the top.
                    iIndex = fg1.FindRow(mvCheckNo, 1, 3)
                    If iIndex > 0 Then
                        fg1.Row = iIndex
                        fg1.TopRow = fg1.Row
                    End If
                End If

                ' The un-void button is shown only when the delete button is visible.
                If cmdDelete.Visible = False Then
                    cmdCheckUnVoid.Visible = False
                Else
                    cmdCheckUnVoid.Visible = True
                End If

                ' Rows - 1 leaves out the header row.
                sMsg = _T("帳單筆數:", "") & fg1.Rows - 1
            Case 2
                vSQL = mvSQLORDERH
                If selectDate = gOPDate Then
                    vSQL &= "  WHERE OPDate is Null "
                    vSQL &= "     OR OPDate  = " & FitsDB.goFC.QuotDate(selectDate)
                Else
                    vSQL = vSQL & " Where OPDate = " & FitsDB.goFC.QuotDate(selectDate)
                End If
                vSQL = vSQL & " ORDER BY AreaNo, TblNo, OrderPID "
                GridFunc.FGLoad(fg2, vSQL)

                '自動寬度
                fg2.AutoSize(0, fg2.Cols - 1)

                '如果有傳入CheckNo 
                If Len(mvCheckNo) > 6 Then
                    iIndex = fg2.FindRow(mvCheckNo, 1, 7)
                    If iIndex > 0 Then
                        fg2.Row = iIndex
                        fg2.TopRow = fg2.Row
                    End If
                End If


            Case 3
                '營業日期、帳單日期、帳號、營業淨額、發票金額、折扣金額、現金、刷卡、簽帳、作業人員、建檔時間、修改人員、修改時間
                myFirstDate = DateSerial(Year(selectDate), Month(selectDate), 1)
                ' Example: 2024-01-31 plus one month is 2024-02-29; the first of that month is
                ' 2024-02-01, and one day earlier is 2024-01-31.
                myLastDate = DateAdd("m", 1, selectDate)
                myLastDate = DateSerial(Year(myLastDate), Month(myLastDate), 1)
                myLastDate = DateAdd("d", -1, myLastDate)
                vSQL = "  SELECT RNo, OPDate, UserID, CustTotal "
                vSQL = vSQL & " ,OrderAmt, Service, Tax, Discount "
                vSQL = vSQL & " ,CheckAmt, CashAmt, CardAmt, SignAmt "
                vSQL = vSQL & " ,PPayAmt, OtherAmt, Remark,  FileDate,UpdDate "
                vSQL = vSQL & " From M_CHECK"
                vSQL = vSQL & " WHERE OPDate >= " & FitsDB.goFC.QuotDate(myFirstDate)
                vSQL = vSQL & "   AND OPDate <= " & FitsDB.goFC.QuotDate(myLastDate)
                vSQL = vSQL & " ORDER BY OPDate "

                GridFunc.FGLoad(fg3, vSQL)

                fg3.AutoSize(0, fg3.Cols - 1)

            Case 4
                '顯示收支月份項目
                myFirstDate = DateSerial(Year(selectDate), Month(selectDate), 1)
                myLastDate = DateAdd("m", 1, selectDate)
                myLastDate = DateSerial(Year(myLastDate), Month(myLastDate), 1)
                myLastDate = DateAdd("d", -1, myLastDate)

                vSQL = " SELECT "
                vSQL = vSQL & " SlipType, SlipDate, SlipNo,"
                vSQL = vSQL & "   SlipItem, SlipCode, Amt, Remark,"
                vSQL = vSQL & "   UserID , UPDUserID, FileDate, UpdDate, RNo "
                vSQL = vSQL & " From M_SLIP"
                vSQL = vSQL & " WHERE SlipDate >= " & FitsDB.goFC.QuotDate(myFirstDate)
                vSQL = vSQL & "  AND SlipDate <= " & FitsDB.goFC.QuotDate(myLastDate)
                vSQL = vSQL & "  ORDER BY SlipType, SlipDate, SlipNo"
                GridFunc.FGLoad(fg4, vSQL)

                fg4.AutoSize(0, fg4.Cols - 1)

            Case 5

                '顯示傳票資料
                vSQL = mvSQLINVOICE
                If selectDate = gOPDate Then
                    vSQL &= "  WHERE OPDate is Null "
                    vSQL &= "     OR OPDate  = " & FitsDB.goFC.QuotDate(selectDate)
                Else
                    vSQL &= "  WHERE OPDate  = " & FitsDB.goFC.QuotDate(selectDate)
                End If
                vSQL &= "  ORDER BY InvNo"
                GridFunc.FGLoad(fgINV, vSQL)
                fgINV.AutoSize(0, fgINV.Cols - 1)

                '如果有傳入CheckNo 
                If Len(mvCheckNo) > 6 Then
                    ' In fgINV the check number is in column 4 (CheckNo in the INVOICE select).
                    iIndex = fgINV.FindRow(mvCheckNo, 1, 4)
                    If iIndex > 0 Then
                        fgINV.Row = iIndex
                        fgINV.TopRow = fgINV.Row
                    End If
                End If

            Case 6
                vSQL = "SELECT   RNo, OPDate, OrderPID, OrderDate, "
                vSQL = vSQL & "   OrderTime, RefCheckNo, TblName, TblSeq, TypeNo,"
                vSQL = vSQL & "   ListNo, ItemName, ItemType, Price,"
                vSQL = vSQL & "   Qty, Amt, PriceType, PriceCap,"
                vSQL = vSQL & "   RefKPType, KPort, OrderUserID, POSID, DelMark,"
                vSQL = vSQL & "   KPMark, KSMark, ServType, Remark, FileDate, UpdDate"
                vSQL = vSQL & " FROM ORDERI "
                If selectDate = gOPDate Then
                    vSQL &= "  WHERE OPDate is Null "
                    vSQL &= "     OR OPDate  = " & FitsDB.goFC.QuotDate(selectDate)
                Else
                    vSQL = vSQL & " Where OPDate = " & FitsDB.goFC.QuotDate(selectDate)
                End If

                vSQL = vSQL & " ORDER BY FileDate "
                GridFunc.FGLoad(fg6, vSQL)

                '自動寬度
                fg6.AutoSize(0, fg6.Cols - 1)
            Case 7
                vSQL = ""
                vSQL = vSQL & "Select  i.TypeNo, i.ItemName, Sum(Qty) as SumQty , Sum(Amt) as SumAmt"
                vSQL = vSQL & "   From ORDERI i"

                ' The parentheses keep the OR condition together as one group ahead of the GROUP
                ' BY.
                If selectDate = gOPDate Then
                    vSQL &= "  WHERE ( OPDate is Null "
                    vSQL &= "     OR OPDate  = " & FitsDB.goFC.QuotDate(selectDate) & " )"
                Else
                    vSQL = vSQL & " Where OPDate = " & FitsDB.goFC.QuotDate(selectDate)
                End If

                vSQL = vSQL & "  Group By  i.TypeNo,  i.ItemName "
                vSQL = vSQL & "  Order By  i.TypeNo,  i.ItemName "

                ' Setting Cols and Rows to 1 data-free row rebuilds this summary grid each time
                ' before it is loaded, so earlier results do not remain.
                fgS1List.Cols = 4
                fgS1List.Rows = 1
                GridFunc.FGSetHeader(fgS1List, _T("類別|品項|數量|當日小計", ""))
                fgS1List.ColDataType(0) = GetType(Decimal)
                fgS1List.ColDataType(2) = GetType(Decimal)
                fgS1List.ColDataType(3) = GetType(Decimal)
                GridFunc.FGLoad(fgS1List, vSQL)
                fgS1List.AutoSize(0, fgS1List.Cols - 1)
            Case 8

                vSQL = msSQLVCARDLOG
                ' Card log rows are matched on TxnDate, with no null case, unlike the other daily
                ' tabs.
                vSQL = vSQL & "   Where TxnDate = " & FitsDB.goFC.QuotDate(selectDate)
                vSQL = vSQL & "   Order By RNo "

                GridFunc.FGLoad(fgVCardLog, vSQL)

                fgVCardLog.AutoSize(0, fgVCardLog.Cols - 1)

                '如果有傳入CheckNo 
                If Len(mvCheckNo) > 6 Then
                    ' Column 1 of the card log is RefCheckNo, the column searched for the check
                    ' number.
                    iIndex = fgVCardLog.FindRow(mvCheckNo, 1, 1)
                    If iIndex > 0 Then
                        fgVCardLog.Row = iIndex
                        fgVCardLog.TopRow = iIndex
                    End If
                End If
        End Select
        ' On an error, ErrorProc reports the handler name and Resume Next carries on with the
        ' following statement.
        Exit Sub
TabPage_SelectedIndexChanged_Error:
        ErrorProc("TabPage_SelectedIndexChanged")
        Resume Next
    End Sub

#End Region

End Class
