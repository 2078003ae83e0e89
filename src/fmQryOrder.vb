''' <summary>
''' Shows the line items of one order in a grid and lets the user void selected items, reprint order
''' slips and print a rush slip to kitchen printers. Either QryOrder overload fills the grid and the
''' labels, then opens the form modally; lblTitle holds the order PID, lblDate the order date and
''' lblProgID the check number, and later handlers read these back. fgOrder_Click marks a selected
''' row by storing "S" in its RowData. The void, rush and rush-print routines all scan RowData for
''' that mark. A void runs ItemReturn for each selected row, then ItemReturn_Print sends the slips,
''' then the grid reloads.
''' </summary>
Public Class fmQryOrder
    Private mvKPFire
    Private mvPrintOrderByArea
    Private mvPrintOrderNoRI

    Private mvOPrinter
    Private mvOPrinter2

    ''' <summary>
    ''' Grid column indexes follow the column order of the SELECT built in initForm. For example,
    ''' RNo is the 20th selected column, so its index is 19. Reordering that SELECT without changing
    ''' these constants breaks every handler that reads cells by index.
    ''' </summary>
    Const fgOrder_OrderTime As Integer = 0
    Const fgOrder_ListNo As Integer = 1
    Const FGORDER_ItemName = 2    '菜式名稱
    Const fgOrder_PriceCap As Integer = 3
    Const FGORDER_Price = 4    'Price
    Const FGORDER_Qty = 5    'Qty
    Const fgOrder_DelMark As Integer = 6    '退菜
    Const FGORDER_Amt = 7    'Amt
    Const fgOrder_Remark As Integer = 8
    Const fgOrder_RefKPType As Integer = 9
    Const fgOrder_KPMark As Integer = 10
    Const fgOrder_KSMark As Integer = 11
    Const fgOrder_ItemType As Integer = 12
    Const fgOrder_ServType As Integer = 13
    Const fgOrder_TypeNo As Integer = 14
    Const fgOrder_OrderUserID As Integer = 15
    Const fgOrder_PriceType As Integer = 16
    Const fgOrder_POSID As Integer = 17
    Const fgOrder_KPort As Integer = 18
    Const fgOrder_RNo As Integer = 19
    Const fgOrder_FileDate As Integer = 20
    Const fgOrder_UpdDate As Integer = 21
    ''' <summary>
    ''' Holds only the SELECT clause, built once in initForm. Every grid query appends its own FROM,
    ''' WHERE and ORDER BY, so all reloads produce the same column layout the constants expect.
    ''' </summary>
    Private msQrySelect As String
    ''' <summary>
    ''' Applies group rights from XXCODE rows whose CodeType is the current group or 'ALL'. A Dscp
    ''' of v/V turns a right on and x/X turns it off. Code 退單 drives cmdReturnItem.Enabled and code
    ''' Fire drives cmdFire.Visible. Rows are applied in the order they are read, so when both a
    ''' group row and an ALL row exist for one code, the last row read wins. The query has no ORDER
    ''' BY.
    ''' </summary>
    Private Sub ChkGrpRightCode()
        Dim rs As FitsRS
        Dim blnValid As Boolean
        Dim sDscp, sCode
        On Error GoTo ErrorPart
        vSQL = "Select * From XXCODE Where CodeType = " & QuotStr(gGrpID)
        vSQL = vSQL & " Or CodeType = 'ALL' "
        rs = goFC.Execute(vSQL)
        ' With no matching rows the buttons keep whatever state the caller set.
        If rs.EOF Then Exit Sub
        While Not rs.EOF
            sCode = "" & rs!Code
            sDscp = "" & rs!Dscp
            Select Case sDscp
                Case "v", "V"
                    blnValid = True
                Case "x", "X"
                    blnValid = False
                Case Else
                    ' A row whose Dscp is neither v nor x changes no button.
                    GoTo nextRec
            End Select
            Select Case sCode
                Case _T("退單")
                    cmdReturnItem.Enabled = blnValid
                Case "Fire"
                    cmdFire.Visible = blnValid
            End Select
nextRec:
            rs.MoveNext()
        End While
ProcExit:
        On Error Resume Next
        Exit Sub
ErrorPart:
        ErrorProc("fmQryOrder_ChkGrpRightCode")
        GoTo ProcExit
        Resume Next
    End Sub
    ''' <summary>
    ''' Loads the items of an order by date and PID, fills the header labels, sets up the void
    ''' button and shows the form modally. If no ORDERH row matches, it shows an error message and
    ''' returns without opening the form.
    ''' </summary>
    Sub QryOrder(psOrderDate As String, psOrderPID As String)
        Dim rs As FitsRS
        Dim i
        Dim sCheckNo As String
        Dim sBillTime As String
        Dim strMsg As String
        On Error GoTo ErrorPart
        vSQL = msQrySelect
        vSQL = vSQL & " FROM ORDERI"
        vSQL = vSQL & " Where ( OrderDate = " & goFC.QuotDate(psOrderDate)
        ' Rows with no OPDate are included whatever their OrderDate, so open orders still appear
        ' when the date passed differs.
        vSQL = vSQL & "  or OPDate is null ) "
        vSQL = vSQL & "  And OrderPID = " & QuotStr(psOrderPID)
        vSQL = vSQL & " ORDER BY RNo "
        FGLoad(fgOrder, vSQL)
        ' Sizes every column from 0 through the last one, UpdDate.
        fgOrder.AutoSize(0, fgOrder_UpdDate)
        ' Lets the grid repaint before the colouring pass.
        DoEvents()
        For i = 1 To fgOrder.Rows - 1
            ' cmdFire prefixes Remark with "*>", so rows already sent as rush items are painted
            ' magenta again on every load.
            If LeftFS(fgOrder(i, fgOrder_Remark), 2) = "*>" Then
                fgOrder.Cell(C1.Win.C1FlexGrid.Classic.CellPropertySettings.flexcpBackColor, i, fgOrder_OrderTime, i, fgOrder.Cols - 1) = Color.Magenta
            End If
        Next
        vSQL = "SELECT * "
        vSQL = vSQL & " FROM ORDERH"
        vSQL = vSQL & " Where ( OrderDate = " & goFC.QuotDate(psOrderDate)
        vSQL = vSQL & "  or OPDate is null ) "
        vSQL = vSQL & "  And OrderPID = " & QuotStr(psOrderPID)
        sBillTime = ""
        sCheckNo = ""
        rs = goFC.Execute(vSQL)
        If Not rs.EOF Then
            lblTitle.Text = rs!OrderPID
            lblDate.Text = rs!OrderDate
            sCheckNo = rs!CheckNo
            sBillTime = rs!BillTime
            lblProgID.Text = sCheckNo
        Else
            strMsg = _T("查詢錯誤:") & psOrderDate & "/" & psOrderPID
            frmMsg.ShowMsg(strMsg)
            GoTo ProcExit
        End If
        ' Stays False unless a void is carried out while this dialog is open; cmdReturnItem_Click
        ' sets it to True.
        ITEM_RETURN_FLAG = False
        ' With table service on, the void button is shown when there is no check number and hidden
        ' once a bill time exists. A check number with an empty bill time leaves visibility as it
        ' was. With table service off the button is always hidden.
        If gsTableService = "Y" Then
            If sCheckNo = "" Then
                cmdReturnItem.Visible = True
            Else
                If sBillTime <> "" Then
                    cmdReturnItem.Visible = False
                End If
            End If
            ' Only the SERVICE group can be barred from voiding, through gsServiceNoReturn; every
            ' other group is enabled here.
            Select Case gGrpID
                Case "SERVICE"
                    If gsServiceNoReturn = "Y" Then
                        cmdReturnItem.Enabled = False
                    Else
                        cmdReturnItem.Enabled = True
                    End If
                Case Else
                    cmdReturnItem.Enabled = True
            End Select
        Else
            cmdReturnItem.Visible = False
        End If
        ' Runs after the Enabled setting above, so an XXCODE right can still override it. It does
        ' not change the void button's visibility.
        ChkGrpRightCode()
        ' Blocks until the form is hidden by cmdExit_Click.
        ShowDialog()
ProcExit:
        On Error Resume Next
        Exit Sub
ErrorPart:
        ErrorProc("QryOrder")
        GoTo ProcExit
        Resume Next
    End Sub
    ''' <summary>
    ''' Loads the items billed under one check number, with no date filter and no magenta marking of
    ''' rush rows. The void button is always hidden. The form opens even when no ORDERH row matches,
    ''' in which case the title and date labels keep their previous text. Group rights are not
    ''' applied here, so cmdFire keeps the visibility set in initForm.
    ''' </summary>
    Sub QryOrder(psCheckNo As String)
        Dim rs As FitsRS
        On Error GoTo ErrorPart
        vSQL = msQrySelect
        vSQL = vSQL & " FROM ORDERI"
        vSQL = vSQL & " Where RefCheckNo = " & QuotStr(psCheckNo)
        vSQL = vSQL & " ORDER BY RNo "
        FGLoad(fgOrder, vSQL)
        fgOrder.AutoSize(0, fgOrder_UpdDate)
        DoEvents()
        vSQL = "SELECT * "
        vSQL = vSQL & " FROM ORDERH"
        vSQL = vSQL & " Where CheckNo = " & QuotStr(psCheckNo)
        rs = goFC.Execute(vSQL)
        If Not rs.EOF Then
            lblTitle.Text = rs!OrderPID
            lblDate.Text = rs!OrderDate
        End If
        lblProgID.Text = psCheckNo
        cmdReturnItem.Visible = False
        ITEM_RETURN_FLAG = False
        ShowDialog()
ProcExit:
        On Error Resume Next
        Exit Sub
ErrorPart:
        ErrorProc("QryOrder_CheckNo")
        GoTo ProcExit
        Resume Next
    End Sub
    ''' <summary>
    ''' Public result flag; QryOrder clears it and cmdReturnItem_Click sets it after voiding.
    ''' </summary>
    Public ITEM_RETURN_FLAG As Boolean
    ''' <summary>
    ''' Voids piReturnQty of the ORDERI row with RNo piRNo. It raises that row's DelMark and inserts
    ''' a negative copy of the line, then recomputes ORDERH.OrderAmt from the open lines. It returns
    ''' True only when the header update touches exactly one row. Example: Qty 3, DelMark "1",
    ''' return 2 gives DelQty 3, which is allowed. DelMark becomes 3, UPDDate is stamped, and a new
    ''' line with Qty -2 is added. The steps are separate statements, so an early exit leaves
    ''' earlier writes in place.
    ''' </summary>
    Function ItemReturn(piRNo As Integer, piReturnQty As Decimal, psReturnTime As String, psReturnType As String, Optional pbNoPrintKB As Boolean = False) As Boolean
        Dim OrderAmt As Decimal
        Dim DelQty As Integer
        Dim orderIt As ORDERI
        Dim UpdStr1 As String
        Dim strMsg As String
        Dim logFile As String
        Dim strCheckNo As String
        Dim rs As FitsRS
        Dim rs2 As FitsRS

        Dim rc As Integer
        Dim KPReturnNoSlip As String
        On Error GoTo ErrorPart
        ItemReturn = False
        logFile = ""
        strCheckNo = ""
        UpdStr1 = ""
        goFC.SQL = "select * from orderi where rno = " & piRNo
        rs = goFC.Execute()

        If rs.EOF Then
            WriteLog(_T("找不到要退單的品項:" & piRNo))
            Exit Function
        End If
        logFile = "ItemReturn" & piRNo
        WriteLog(logFile)
        orderIt = New ORDERI(rs)
        ' Val turns an empty DelMark into 0.
        DelQty = Val(orderIt.DelMark)
        DelQty = DelQty + piReturnQty
        ' Rejects a void that would push the total voided quantity past the ordered quantity.
        If orderIt.Qty < DelQty Then
            WriteLog(_T("退單的數量大於點單的數量:" & piReturnQty & "/" & orderIt.DelMark))
            Exit Function
        End If
        UpdStr1 = "update Orderi set DelMark =  " & DelQty
        ' UPDDate is stamped only when the line becomes fully voided.
        If DelQty >= orderIt.Qty Then
            UpdStr1 = UpdStr1 & " , UPDDate = " & goFC.GetDateString
        End If

        UpdStr1 = UpdStr1 & " Where RNo = " & piRNo
        goFC.Execute(UpdStr1)

        ' Reuses the loaded record as the new negative line. Its OrderTime becomes the return
        ' time, and the caller passes that same time to ItemReturn_Print.
        orderIt.Qty = -1 * piReturnQty
        orderIt.OrderTime = psReturnTime
        ' A zero-amount line stays zero. Otherwise the amount is Price times the negative
        ' quantity, for example 120 × -2 = -240.
        If orderIt.Amt <> 0 Then
            orderIt.Amt = orderIt.Price * orderIt.Qty
        End If
        ' The new line starts with no void count and empty kitchen marks, and its Remark carries
        ' the chosen return reason.
        orderIt.DelMark = ""
        orderIt.Remark = psReturnType
        orderIt.KPMark = ""
        orderIt.KSMark = ""
        KPReturnNoSlip = ""
        ' The KPReturnNoSlip parameter, in any letter case, forces the no-slip path. Here that
        ' only sets the new line's KPort to 補單.
        If GetParamValue("KPReturnNoSlip", KPReturnNoSlip) Then
            KPReturnNoSlip = UCase(KPReturnNoSlip)
        End If
        If KPReturnNoSlip = "Y" Then
            pbNoPrintKB = True
        End If
        If pbNoPrintKB Then
            orderIt.KPort = _T("補單")
        End If
        If Not orderIt.AddNew(goFC) Then
            WriteLog(_T("無法新增退單品項:" & orderIt.ItemName))
            Exit Function
        End If
        ' Sums Amt over all open lines of this PID, including the negative line just inserted, to
        ' get the new order total.
        vSQL = " Select Sum(Amt) as OrderAmt From ORDERI "
        vSQL = vSQL & " Where OPDate is NULL "
        vSQL = vSQL & "   AND OrderPID = " & QuotStr(orderIt.OrderPID)
        rs2 = goFC.Execute(vSQL)
        If Not rs2.EOF Then
            OrderAmt = ValFS("" & rs2!OrderAmt)
            OrderAmt = TrimAmtFS(OrderAmt)
        Else
            OrderAmt = 0
        End If
        vSQL = "UPDATE ORDERH SET OrderAmt = " & OrderAmt

        vSQL = vSQL & " WHERE OrderPID = " & QuotStr(orderIt.OrderPID)
        vSQL = vSQL & "   AND OPDate is NULL"
        goFC.Execute(vSQL, rc)
        ' rc receives the affected row count. Zero or several open headers for the PID count as
        ' failure.
        If rc <> 1 Then
            logFile = _T("更新點單主檔失敗") & orderIt.OrderPID
            WriteLog(logFile & ":" & vSQL)
            WriteAPLog(App.EXEName, "ItemReturn", logFile)
            Exit Function
        End If

        ItemReturn = True
ProcExit:
        On Error Resume Next
        Exit Function
ErrorPart:
        ErrorProc("fmAP03_ItemReturn")
        GoTo ProcExit
        Resume Next
    End Function

    ''' <summary>
    ''' Runs once from the constructor. It builds the shared SELECT and the grid headings, hides
    ''' columns, and sets the rush button's caption and visibility. It also reads the by-area
    ''' printing switch. The sizer is disabled while controls are set up and re-enabled at the end.
    ''' </summary>
    Private Sub initForm()
        Dim tip1 As ToolTip
        Dim oGrid As FitsGrid
        Dim sKey As String, sTitle As String
        Dim strMsg As String
        On Error GoTo ErrorPart
        C1SizerLight1.Enabled = False
        Cursor = Cursors.WaitCursor
        DoEvents()

        tip1 = New ToolTip
        tip1.SetToolTip(lblProgID, App.UpdateDate)

        Text = ""
        initCaption(Me)
        lblMode.Text = ""

        vSQL = "SELECT "
        vSQL = vSQL & " OrderTime, ListNo, ItemName, PriceCap, Price "
        vSQL = vSQL & " , Qty, DelMark, Amt, Remark, RefKPType, KPMark "
        vSQL = vSQL & " , KSMark, ItemType, ServType, TypeNo, OrderUserID, PriceType, POSID, KPort,  RNo "
        vSQL = vSQL & " , FileDate, UpdDate "

        msQrySelect = vSQL
        ' One pipe-separated heading per column constant, in the same order; a leading ^ centres
        ' the column in the grid's FormatString. The empty heading is ServType.
        sTitle = "時間|^項|菜式名稱|^價別|單價|"
        sTitle = sTitle & "數量|退|金額|備註|部門|出單號|"
        sTitle = sTitle & "出單流水|類別||類號|點單員|PT|POS|KPort|RNo|點單時間|出菜時間"
        oGrid = New FitsGrid(fgOrder)
        With oGrid
            .FormatString = _T(sTitle)
            .SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
            .Editable = C1.Win.C1FlexGrid.Classic.EditableSettings.flexEDNone
            .HighLight = C1.Win.C1FlexGrid.HighLightEnum.Never

            .ColHidden(fgOrder_RNo) = True
            ' Index 16 is fgOrder_PriceType.
            .ColHidden(16) = True
        End With
        sKey = goFC.Param("KPFire")
        strMsg = App.EXEName
        ' A KPFire value of one character or fewer keeps the designer caption.
        If sKey.Length > 1 Then
            cmdFire.Text = sKey
        End If
        ' The rush button is hidden for one specific executable name and shown for all others.
        ' ChkGrpRightCode may change it later.
        If strMsg = "AP220" Then
            cmdFire.Visible = False
        Else
            cmdFire.Visible = True
        End If
        ' Reads the per-user VB settings store. A value of "Y" makes the print routines look up a
        ' printer by table area.
        mvPrintOrderByArea = GetSetting("AP7", "KP", "PrintOrderByArea", "")
        Cursor = Cursors.Default
        DoEvents()
        C1SizerLight1.Enabled = True
ProcExit:
        On Error Resume Next
        Exit Sub
ErrorPart:
        ErrorProc("initForm")
        GoTo ProcExit
        Resume Next
    End Sub
    Private Sub cmdExit_Click(sender As Object, e As EventArgs) Handles cmdExit.Click
        Me.Hide()
    End Sub

    Private Sub fmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

    ''' <summary>
    ''' Shows the current time in lblMode on each tick.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Dim t As String
        t = Format(Now, "HH:mm:ss")
        lblMode.Text = t
    End Sub

    Private Sub cmdViewLog_Click(sender As Object, e As EventArgs)
        On Error GoTo ErrorPart
        Dim mypath As String
        mypath = Application.StartupPath
ProcExit:
        On Error Resume Next
        Exit Sub
ErrorPart:
        ErrorProc("cmdViewLog_Click")
        GoTo ProcExit
        Resume Next
    End Sub

    ''' <summary>
    ''' Puts the creation time of the running assembly file in a tooltip on lblProgID; each click
    ''' creates a new ToolTip.
    ''' </summary>
    Private Sub lblProgID_Click(sender As Object, e As EventArgs) Handles lblProgID.Click
        Dim mypath As String
        Dim myfile As String
        Dim myinfo As IO.FileInfo
        Dim myTitle
        On Error GoTo ErrorPart
        mypath = Application.StartupPath
        myfile = System.Reflection.Assembly.GetExecutingAssembly.Location
        myfile = IO.Path.GetFileName(myfile)
        myinfo = My.Computer.FileSystem.GetFileInfo(mypath & "\" & myfile)
        myTitle = myinfo.CreationTime
        Dim toolTip1 As New ToolTip
        toolTip1.SetToolTip(Me.lblProgID, myTitle)
ProcExit:
        On Error Resume Next
        Exit Sub
ErrorPart:
        ErrorProc("lblProgID_Click")
        GoTo ProcExit
        Resume Next
    End Sub

    Private Sub cmdExec_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub cmdViewLog_Click_1(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' initForm must follow InitializeComponent because it sets properties of designer-created
    ''' controls.
    ''' </summary>
    Public Sub New()
        ' 此為設計工具所需的呼叫。
        InitializeComponent()
        ' 在 InitializeComponent() 呼叫之後加入任何初始設定。
        initForm()
    End Sub

    ''' <summary>
    ''' Toggles the selection mark on the clicked row. In RTM mode, child rows cannot be picked
    ''' alone, and picking a parent row carries its children with it.
    ''' </summary>
    Private Sub fgOrder_Click(sender As Object, e As EventArgs) Handles fgOrder.Click
        Dim RTM As Boolean
        Dim rowNo As Integer
        Dim itemType As String
        Dim RowData As String
        Dim MsgStr As String
        Dim i As Integer

        On Error GoTo ErrorPart
        MsgStr = ""
        rowNo = fgOrder.Row
        ' Ignores clicks on the header row or with no current row.
        If rowNo < 1 Then Exit Sub
        If rowNo > fgOrder.Rows - 1 Then Exit Sub
        'S1是套餐或綜合客
        RowData = fgOrder.RowData(rowNo)
        RTM = False
        ' RTM mode runs under the IDE or for the STL and SOLMETIA customers. In this mode,
        ' S2/SX/S3 child rows cannot be picked on their own, and picking an S1/SN row toggles its
        ' children with it.
        If CheckIDE() Then RTM = True
        Select Case gvCustApp
            Case "STL", "SOLMETIA"
                RTM = True
            Case Else
                'do nothing
        End Select
        itemType = fgOrder(rowNo, fgOrder_ItemType)
        'S2是選擇項
        Select Case itemType
            ' S1 rows pass with no check; only the S2, SX and S3 child types are refused, and only
            ' in RTM mode.
            Case "S1"
            Case "S2", "SX", "S3"
                If RTM Then
                    MsgStr = _T("無法選取S2品項") & ":" & fgOrder(rowNo, 2)
                    DisplblMsg(lblMsg, MsgStr)
                    Exit Sub
                End If
        End Select
        ' Selected rows turn yellow. Deselected rows turn white, which also clears any magenta
        ' rush colour, and the grid's current row is cleared.
        If RowData <> "S" Then
            RowData = "S"
            fgOrder.Cell(C1.Win.C1FlexGrid.Classic.CellPropertySettings.flexcpBackColor, rowNo, fgOrder_OrderTime, rowNo, fgOrder.Cols - 1) = Color.Yellow
        Else
            RowData = ""
            fgOrder.Cell(C1.Win.C1FlexGrid.Classic.CellPropertySettings.flexcpBackColor, rowNo, fgOrder_OrderTime, rowNo, fgOrder.Cols - 1) = Color.White
            fgOrder.Row = -1
        End If
        fgOrder.RowData(rowNo) = RowData
        '20120907
        'S1要選中S2 品項
        '組合底下所有的S2 
        If RTM Then
            Select Case itemType
                Case "S1", "SN"
                    For i = rowNo + 1 To fgOrder.Rows - 1
                        Select Case fgOrder(i, fgOrder_ItemType)
                            Case "S2", "SX", "S3"
                                fgOrder.RowData(i) = RowData
                                If RowData = "S" Then
                                    fgOrder.Cell(C1.Win.C1FlexGrid.Classic.CellPropertySettings.flexcpBackColor, i, fgOrder_OrderTime, i, fgOrder.Cols - 1) = Color.Yellow
                                Else
                                    fgOrder.Cell(C1.Win.C1FlexGrid.Classic.CellPropertySettings.flexcpBackColor, i, fgOrder_OrderTime, i, fgOrder.Cols - 1) = Color.White
                                End If
                            Case Else
                                Exit For
                        End Select
                    Next
            End Select
        End If

ProcExit:
        On Error Resume Next
        Exit Sub
ErrorPart:
        ErrorProc("ProcessName")
        GoTo ProcExit
        Resume Next
    End Sub

    Private Sub lblTitle_Click(sender As Object, e As EventArgs) Handles lblTitle.Click

    End Sub

    ''' <summary>
    ''' Works in two passes over the selected rows. The first pass checks every row, and any refused
    ''' row aborts before anything is written. After confirmation and an optional reason, the second
    ''' pass voids each row's remaining quantity. A row that fails is logged and the loop moves on.
    ''' Slips are then printed and the grid reloads.
    ''' </summary>
    Private Sub cmdReturnItem_Click(sender As Object, e As EventArgs) Handles cmdReturnItem.Click
        Dim MsgStr As String
        Dim rowCnt As Integer
        Dim qty As Decimal
        Dim sQty As Decimal
        Dim ItemData As String
        Dim ItemName As String
        Dim i As Integer
        Dim itemTypeNo As String
        Dim itemType As String
        Dim ReturnCodeRs As FitsRS
        Dim sCode As String
        Dim returnTime As String
        Dim orderPID As String

        Dim ServType As String
        Dim KPSkipMark As String
        Dim sRowList As String
        On Error GoTo ErrorPart
        MsgStr = ""
        orderPID = ""
        returnTime = ""
        sCode = ""
        rowCnt = 0
        sQty = 0
        qty = 0
        sRowList = ""
        Me.Enabled = False
        DoEvents()
        For i = 1 To fgOrder.Rows - 1
            If fgOrder.RowData(i) <> "S" Then Continue For
            ' Remaining quantity is Qty minus the already voided count. For example, Qty 2 with
            ' DelMark 2 gives 0, and the row is refused.
            qty = ValFS(fgOrder(i, FGORDER_Qty)) - ValFS(fgOrder(i, fgOrder_DelMark))
            If qty <= 0 Then
                MsgStr = _T("無法選取品項:") & ":" & fgOrder(i, 2) & ", " & _T("數量") & ":" & qty
                frmMsg.ShowMsg(MsgStr)
                GoTo ProcExit
            End If
            ' Lines are refused when their Remark is PD or their item type column is PD.
            KPSkipMark = fgOrder(i, fgOrder_Remark)
            If KPSkipMark = "PD" Then
                MsgStr = _T("無法選取PD品項:") & ":" & fgOrder(i, 2)
                frmMsg.ShowMsg(MsgStr)
                GoTo ProcExit
            End If
            ServType = fgOrder(i, fgOrder_ItemType)
            If ServType = "PD" Then
                MsgStr = _T("無法選取PD品項:") & fgOrder(i, 2)
                frmMsg.ShowMsg(MsgStr)
                GoTo ProcExit
            End If

            ItemName = fgOrder(i, 2)
            itemTypeNo = fgOrder(i, fgOrder_TypeNo)
            Call getItemInfo(itemTypeNo, ItemName, itemType, sCode)


            ' Only the first two characters of the item type from getItemInfo are checked. TU and
            ' TS are refused only when the TKAutoSaveOrder parameter is Y.
            Select Case LeftFS(itemType, 2)
                Case "TK", "TM", "P+", "P-", "VA", "VD"
                    MsgStr = _T("無法選取品項:") & ":" & fgOrder(i, 2)
                    frmMsg.ShowMsg(MsgStr)
                    GoTo ProcExit
                Case "TU", "TS"
                    Dim TkAutoSave As String
                    TkAutoSave = goFC.Param("TKAutoSaveOrder")
                    If TkAutoSave = "Y" Then
                        MsgStr = _T("無法選取品項:") & ":" & fgOrder(i, 2)
                        frmMsg.ShowMsg(MsgStr)
                        GoTo ProcExit
                    End If
            End Select
            rowCnt = rowCnt + 1
            sQty = sQty + qty
            sRowList = sRowList & "," & i
        Next
        If rowCnt < 1 Then
            MsgStr = _T("沒有選擇要退單的品項")
            frmMsg.ShowMsg(MsgStr)
            GoTo ProcExit
        End If
        MsgStr = _T("已選擇") & rowCnt & "項, 總數:" & sQty
        MsgStr = MsgStr & vbCrLf & _T("確定要全部退單?")
        ' Declining the confirmation ends the void with nothing written.
        If Not frmSure.ShowMsg(MsgStr, "", True) Then GoTo ProcExit
        Dim returnType As String
        returnType = ""
        vSQL = "SELECT Code, Dscp "
        vSQL = vSQL & " From xxCODE "
        vSQL = vSQL & " Where CodeType = 'RETURNCODE' "
        vSQL = vSQL & " ORDER BY CODE "
        ReturnCodeRs = goFC.Execute(vSQL)
        ' When RETURNCODE entries exist, the user must pick one and cancelling aborts. With none,
        ' returnType stays empty and the voided lines get an empty Remark.
        If Not ReturnCodeRs.EOF Then
            If Not frmCombo.PickRST(ReturnCodeRs, sCode, returnType, _T("代碼"), _T("退菜原因")) Then
                GoTo ProcExit
            End If
        End If
        orderPID = lblTitle.Text
        ' One time string is shared by every line voided in this click, so ItemReturn_Print
        ' receives all of them under a single order time.
        returnTime = Now.ToString("HH:mm:ss")
        For i = 1 To fgOrder.Rows - 1
            If fgOrder.RowData(i) <> "S" Then Continue For
            qty = ValFS(fgOrder(i, FGORDER_Qty)) - ValFS(fgOrder(i, fgOrder_DelMark))
            ' Voids the whole remaining quantity of each selected row; partial voids are not
            ' offered here.
            If Not ItemReturn(ValFS(fgOrder(i, fgOrder_RNo)), qty, returnTime, returnType) Then
                MsgStr = fgOrder(i, 2) & "/" & fgOrder(i, fgOrder_RNo)
                WriteAPLog(App.EXEName, _T("查詢退單"), MsgStr)
            End If
        Next
        ITEM_RETURN_FLAG = True
        ' Printing is not suppressed here. KPReturnNoSlip only alters the new lines' KPort inside
        ' ItemReturn.
        ItemReturn_Print(orderPID, returnTime, False, False)

        '重新查詢
        vSQL = msQrySelect
        ' The reload filters on OrderDate alone, without QryOrder's open-order branch. It also
        ' skips the magenta marking of rush rows and does not reset RowData marks.
        vSQL = vSQL & " FROM ORDERI"
        vSQL = vSQL & " Where OrderDate = " & QuotDate(lblDate.Text)
        vSQL = vSQL & "  And OrderPID = " & QuotStr(orderPID)
        vSQL = vSQL & " ORDER BY RNo "
        FGLoad(fgOrder, vSQL)
        fgOrder.AutoSize(0, fgOrder_UpdDate)
ProcExit:
        On Error Resume Next
        ' Every abort above jumps here, so the form is re-enabled on each exit path, errors
        ' included.
        Me.Enabled = True
        Exit Sub
ErrorPart:
        ErrorProc("cmdReturnItem_Click")
        GoTo ProcExit
        Resume Next
    End Sub

    ''' <summary>
    ''' Prints the slips for one batch: the order slip, the OK and OB kitchen slips, and the pack
    ''' slip. The table number is the text before the first "-" of the PID. A PID without "-" gives
    ''' Mid a negative length, which raises an error that ends in ErrorPart with nothing printed.
    ''' pbNoPrintKB blanks the kitchen and pack printers, and pbNoPrintOrder blanks the order
    ''' printer.
    ''' </summary>
    Public Sub ItemReturn_Print(psOrderPID As String, pOrderTime As String, pbNoPrintKB As Boolean, pbNoPrintOrder As Boolean)
        Dim alertMsg As String
        Dim vTblNo As String
        Dim msTableNo As String
        Dim vPrinter_S1 As String
        Dim vPrinter_KS
        Dim vPrinter_KB As String
        Dim aryPrinters() As String
        Dim aInd As Integer
        Dim vPrinter_Pack As String
        Dim vOrderTime As String
        Dim vTblType As String
        Dim rs As FitsRS
        Dim vQuery As String
        On Error GoTo ErrorPart
        alertMsg = ""
        vTblNo = ""
        vPrinter_S1 = GetSetting("AP7", "KP", "OrderPrinter", "")
        msTableNo = Mid(psOrderPID, 1, InStr(psOrderPID, "-") - 1)
        ' Area lookup goes from TblInfo by table name to TblType, then to the AreaPrinter code
        ' row's Dscp. With no matching area row, the registry OrderPrinter stays in use. "X" or an
        ' empty value means no order slip.
        If mvPrintOrderByArea = "Y" Then
            vTblType = ""
            vQuery = "Select *  From TblInfo "
            vQuery = vQuery & " Where TblName = " & QuotStr(msTableNo)
            rs = goFC.Execute(vQuery)
            If Not rs.EOF Then
                vTblType = rs!TblType & ""
            End If
            vQuery = "select code , Dscp  , Remark from xxcode "
            vQuery = vQuery & " where codetype = 'AreaPrinter' "
            vQuery = vQuery & "   And Code = " & QuotStr(vTblType)
            rs = goFC.Execute(vQuery)
            If Not rs.EOF Then
                vPrinter_S1 = rs!Dscp & ""
            End If
            If vPrinter_S1 = "X" Then
                alertMsg = "區域點單設X, 不出單"
                WriteLog(alertMsg)
                vPrinter_S1 = ""
            ElseIf vPrinter_S1 = "" Then
                alertMsg = "區域點單設空白, 不出單"
                WriteLog(alertMsg)
            End If
        End If
        If pbNoPrintOrder Then
            vPrinter_S1 = ""
        End If
        Select Case vPrinter_S1
            Case ""
            Case Else
                frmTM88.PrintOrderS1(psOrderPID, pOrderTime, vPrinter_S1, "")
        End Select

        ' A list is split on commas, or else on slashes, with commas taking precedence. The
        ' separator must come after the first character, so a leading separator leaves the value
        ' as one name. For example, "KP1,KP2" prints twice with the last argument False.
        vPrinter_KS = GetSetting("AP7", "KP", "OK_Printer", "")
        If pbNoPrintKB Then
            vPrinter_KS = ""
        End If
        Select Case vPrinter_KS
            Case ""
            Case Else
                If InStr(vPrinter_KS, ",", CompareMethod.Text) > 1 Then
                    aryPrinters = Split(vPrinter_KS, ",")
                    For aInd = 0 To UBound(aryPrinters)
                        vPrinter_KS = aryPrinters(aInd)
                        frmTM88.Print_KList(psOrderPID, pOrderTime, vPrinter_KS, False)
                    Next
                ElseIf InStr(vPrinter_KS, "/", CompareMethod.Text) > 1 Then
                    aryPrinters = Split(vPrinter_KS, "/")
                    For aInd = 0 To UBound(aryPrinters)
                        vPrinter_KS = aryPrinters(aInd)
                        frmTM88.Print_KList(psOrderPID, pOrderTime, vPrinter_KS, False)
                    Next
                Else
                    frmTM88.Print_KList(psOrderPID, pOrderTime, vPrinter_KS, False)
                End If
                DoEvents()
        End Select

        ' Same splitting as the OK list, but each call passes True as the last argument.
        vPrinter_KB = GetSetting("AP7", "KP", "OB_Printer", "")
        If pbNoPrintKB Then
            vPrinter_KB = ""
        End If
        Select Case vPrinter_KB
            Case ""
            Case Else
                If InStr(vPrinter_KB, ",", CompareMethod.Text) > 1 Then
                    aryPrinters = Split(vPrinter_KB, ",")
                    For aInd = 0 To UBound(aryPrinters)
                        vPrinter_KB = aryPrinters(aInd)
                        frmTM88.Print_KList(psOrderPID, pOrderTime, vPrinter_KB, True)
                    Next
                ElseIf InStr(vPrinter_KB, "/", CompareMethod.Text) > 1 Then
                    aryPrinters = Split(vPrinter_KB, "/")
                    For aInd = 0 To UBound(aryPrinters)
                        vPrinter_KB = aryPrinters(aInd)
                        frmTM88.Print_KList(psOrderPID, pOrderTime, vPrinter_KB, True)
                    Next
                Else
                    frmTM88.Print_KList(psOrderPID, pOrderTime, vPrinter_KB, True)
                End If
                DoEvents()
        End Select

        ' With gvPrintPackALL set to Y, the pack slip gets an empty order time instead of this
        ' batch's time.
        If gvPrintPackALL = "Y" Then
            vOrderTime = ""
        Else
            vOrderTime = pOrderTime
        End If
        vPrinter_Pack = GetSetting("AP7", "KP", "PackPrinter", "")
        If pbNoPrintKB Then
            vPrinter_Pack = ""
        End If
        Select Case vPrinter_Pack
            Case ""
            Case Else
                frmTM88.PrintPack(psOrderPID, vOrderTime, vPrinter_Pack)
        End Select
ProcExit:
        On Error Resume Next
        Exit Sub
ErrorPart:
        ErrorProc("fmQryOrder_ItemReturn_Print")
        GoTo ProcExit
        Resume Next
    End Sub

    ''' <summary>
    ''' Reprints the order slip for one order time the user picks from the distinct time and user
    ''' pairs in ORDERI. When the label date is not the current operating date, the query filters by
    ''' OPDate and the print call gets the date. Port names go straight to TM_LPTorder and skip the
    ''' area lookup.
    ''' </summary>
    Private Sub cmdRePrintOrder_Click(sender As Object, e As EventArgs) Handles cmdRePrintOrder.Click
        Dim rs As FitsRS
        Dim sPrinter As String
        Dim vOrderTime As String
        Dim sOrderPID As String
        Dim sOrderUserID As String
        Dim vQuery As String
        Dim MsgStr As String
        Dim msTableNo As String
        Dim vTblType As String
        Dim vPrinter_OB
        On Error GoTo ErrorPart
        MsgStr = ""
        vOrderTime = ""
        sOrderUserID = ""
        sOrderPID = lblTitle.Text
        sPrinter = GetSetting("AP7", "KP", "OrderPrinter", "")
        msTableNo = Mid(sOrderPID, 1, InStr(sOrderPID, "-") - 1)

        If sPrinter = "" Then
            MsgStr = _T("未設定點單出單機")
            frmMsg.ShowMsg(MsgStr)
            Exit Sub
        End If
        vQuery = "select OrderTime, OrderUserID "
        vQuery = vQuery & " From ORDERI"
        If lblDate.Text <> gOPDate Then
            vQuery = vQuery & " Where OPDate = " & goFC.QuotDate(lblDate.Text)
        Else
            vQuery = vQuery & " Where OPDate Is Null"
        End If
        vQuery = vQuery & "   AND OrderPID = " & QuotStr(sOrderPID)
        vQuery = vQuery & " Group By OrderTime, OrderUserID "
        vQuery = vQuery & " Order By OrderTime "
        If Not frmCombo.PickSQL(vQuery, vOrderTime, sOrderUserID, "點單時間", "點單人") Then
            Exit Sub
        End If
        If vOrderTime = "" Then Exit Sub
        Select Case sPrinter
            Case ""
                'no printer
                MsgStr = _T("未設定點單出單機")
                frmMsg.ShowMsg(MsgStr)
                Exit Sub
            Case "LPT1", "LPT2", "COM1", "COM2", "COM3", "COM4"
                If lblDate.Text <> gOPDate Then
                    frmTM88.TM_LPTorder(sOrderPID, vOrderTime, sPrinter, "", lblDate.Text)
                Else
                    frmTM88.TM_LPTorder(sOrderPID, vOrderTime, sPrinter)
                End If
                Exit Sub
        End Select
        If mvPrintOrderByArea = "Y" Then
            vTblType = ""
            vQuery = "Select *  From TblInfo "
            vQuery = vQuery & " Where TblName = " & QuotStr(msTableNo)
            rs = goFC.Execute(vQuery)
            If Not rs.EOF Then
                vTblType = "" & rs!TblType
            End If

            vQuery = "select code , Dscp  , Remark from xxcode "
            vQuery = vQuery & " where codetype = 'AreaPrinter' "
            vQuery = vQuery & "   And Code = " & QuotStr(vTblType)
            rs = goFC.Execute(vQuery)
            If Not rs.EOF Then
                vPrinter_OB = "" & rs!Dscp
            End If

            ' When no AreaPrinter row matches, vPrinter_OB stays Nothing, which compares equal to
            ' an empty string. So nothing prints, unlike ItemReturn_Print, which keeps
            ' OrderPrinter.
            If vPrinter_OB = "X" Then
                MsgStr = "區域點單設X, 不出單"
                WriteLog(MsgStr)
                Exit Sub
            ElseIf vPrinter_OB = "" Then
                MsgStr = "區域點單設空白, 不出單"
                WriteLog(MsgStr)
                Exit Sub
            End If
            sPrinter = vPrinter_OB
        End If

        If lblDate.Text <> gOPDate Then
            frmTM88.PrintOrderS1(sOrderPID, vOrderTime, sPrinter, "", lblDate.Text)
        Else
            frmTM88.PrintOrderS1(sOrderPID, vOrderTime, sPrinter, "")
        End If
ProcExit:
        On Error Resume Next
        Exit Sub
ErrorPart:
        ErrorProc("cmdRePrintOrder_Click")
        GoTo ProcExit
        Resume Next
    End Sub

    ''' <summary>
    ''' Prints the whole order, with an empty order time, to OrderPrinter or to the area printer. It
    ''' uses the same lookup rules and the same no-match outcome as cmdRePrintOrder_Click.
    ''' </summary>
    Private Sub cmdPrintOrderList_Click(sender As Object, e As EventArgs) Handles cmdPrintOrderList.Click
        Dim sPrinter As String

        Dim sOrderPID As String
        Dim msTableNo As String
        Dim MsgStr As String
        Dim orPrinter
        On Error GoTo ErrorPart
        MsgStr = ""
        sOrderPID = lblTitle.Text
        msTableNo = Mid(sOrderPID, 1, InStr(sOrderPID, "-") - 1)
        sPrinter = GetSetting("AP7", "KP", "OrderPrinter", "")
        If sPrinter = "" Then
            MsgStr = _T("未設定點單出單機")
            frmMsg.ShowMsg(MsgStr)
            Exit Sub
        End If
        If mvPrintOrderByArea = "Y" Then
            Dim strSQL As String
            Dim rs As FitsRS
            Dim vTblType As String
            vTblType = ""
            strSQL = "Select *  From TblInfo "
            strSQL = strSQL & " Where TblName = " & QuotStr(msTableNo)
            rs = goFC.Execute(strSQL)
            If Not rs.EOF Then
                vTblType = "" & rs!TblType
            End If
            strSQL = "select code , Dscp  , Remark from xxcode "
            strSQL = strSQL & " where codetype = 'AreaPrinter' "
            strSQL = strSQL & "   And Code = " & QuotStr(vTblType)
            rs = goFC.Execute(strSQL)
            If Not rs.EOF Then
                orPrinter = "" & rs!Dscp
            End If

            If orPrinter = "X" Then
                MsgStr = "區域點單設X, 不出單"
                WriteLog(MsgStr)
                Exit Sub
            ElseIf orPrinter = "" Then
                MsgStr = "區域點單設空白, 不出單"
                WriteLog(MsgStr)
                Exit Sub
            End If
            sPrinter = orPrinter
        End If
        If lblDate.Text <> gOPDate Then
            frmTM88.PrintOrderS1(sOrderPID, "", sPrinter, "", lblDate.Text)
        Else
            frmTM88.PrintOrderS1(sOrderPID, "", sPrinter, "")
        End If

ProcExit:
        On Error Resume Next
        Exit Sub
ErrorPart:
        ErrorProc("cmdPrintOrderList_Click")
        GoTo ProcExit
        Resume Next
    End Sub


    ''' <summary>
    ''' Sends a rush slip for the selected rows. Unless KPFireNoCheck is Y, it refuses once a check
    ''' number is shown. It gathers the distinct KPorts of selected rows that have a named printer
    ''' and prints one slip per KPort. It then prints one slip to OK_Printer and marks each selected
    ''' row with "*&gt;" in the database and the grid.
    ''' </summary>
    Private Sub cmdFire_Click(sender As Object, e As EventArgs) Handles cmdFire.Click
        Dim rc As Integer
        Dim rs As FitsRS
        Dim alertMsg As String
        Dim sPrinter As String
        Dim sOKPrinter As String
        Dim C1
        Dim ItemName, orderQty, KPMark
        Dim pvKPort, pvPrinter
        Dim sOrderPID

        On Error GoTo ErrorPart
        alertMsg = ""
        cmdFire.Visible = False
        DoEvents()
        sOrderPID = Trim(lblTitle.Text)
        sPrinter = goFC.Param("KPFireNoCheck")
        If sPrinter = "Y" Then

        Else
            If lblProgID.Text <> "" Then
                alertMsg = _T("已結帳單不能" & cmdFire.Text)
                frmMsg.ShowMsg(alertMsg)
                GoTo ProcExit
            End If
        End If


        sOKPrinter = ""
        ' fgKPort is reset to its header row and serves as a scratch list of KPort and printer
        ' pairs.
        fgKPort.Rows = 1
        FGSetHeader(fgKPort, _T("出單口|出單機"))
        For C1 = 1 To fgOrder.Rows - 1
            If fgOrder.RowData(C1) <> "S" Then Continue For
            ItemName = fgOrder(C1, 2)
            KPMark = fgOrder(C1, fgOrder_Remark)
            ' Separator rows named "------" never reach a printer.
            If ItemName = "------" Then Continue For
            pvKPort = fgOrder(C1, fgOrder_KPort)
            vSQL = "Select * From KPort Where KPort = " & QuotStr(pvKPort)
            vSQL = vSQL & " And KPortType <> '' "
            vSQL = vSQL & " And KPortName <> '' "
            rs = goFC.Execute(vSQL)
            If rs.EOF Then
                pvPrinter = ""
            Else
                pvPrinter = rs!KPortName
            End If
            If pvPrinter = "" Then Continue For
            ' Searches column 0 from row 1, so each KPort is added once however many selected rows
            ' share it.
            rc = fgKPort.FindRow(pvKPort, 1, 0)
            If rc < 1 Then
                fgKPort.AddItem(pvKPort & vbTab & pvPrinter)
            End If
        Next

        For C1 = 1 To fgKPort.Rows - 1
            pvKPort = fgKPort(C1, 0)
            pvPrinter = fgKPort(C1, 1)
            PrintFire(pvKPort, sOrderPID, pvPrinter)
        Next

        sOKPrinter = GetSetting("AP7", "KP", "OK_Printer", "")
        If sOKPrinter <> "" Then
            ' An empty KPort makes PrintFire list the rows whose RefKPType contains K.
            PrintFire("", sOrderPID, sOKPrinter)
        End If
        Dim vRNo
        For C1 = 1 To fgOrder.Rows - 1
            If fgOrder.RowData(C1) <> "S" Then Continue For
            vRNo = ValFS(fgOrder(C1, fgOrder_RNo))
            ItemName = fgOrder(C1, 2)
            orderQty = fgOrder(C1, 5)
            KPMark = fgOrder(C1, fgOrder_Remark)
            ' The prefix is added again on every rush, so a row sent twice reads "*>*>". COALESCE
            ' keeps a NULL Remark from blanking the result. The database change is limited to open
            ' lines, while the grid is updated regardless.
            vSQL = "Update OrderI set Remark = '*>' + COALESCE(Remark, '')"
            vSQL = vSQL & " Where OPDate is NULL "
            vSQL = vSQL & "   And RNo = " & vRNo
            goFC.Execute(vSQL)

            fgOrder(C1, fgOrder_Remark) = "*>" + fgOrder(C1, fgOrder_Remark)
            fgOrder.Cell(Global.C1.Win.C1FlexGrid.Classic.CellPropertySettings.flexcpBackColor, C1, fgOrder_OrderTime, C1, fgOrder.Cols - 1) = Color.Magenta
        Next
ProcExit:
        On Error Resume Next
        ' The button ends visible on every exit path, whatever its state before the click.
        cmdFire.Visible = True
        DoEvents()

        Exit Sub
ErrorPart:
        ErrorProc("cmdFire_Click")
        GoTo ProcExit
        Resume Next
    End Sub

    ''' <summary>
    ''' Prints one rush slip to pvPrinter through a new frmTM88 print control. When that printer is
    ''' not installed it returns without printing or showing a message. With an empty pvKPort it
    ''' lists selected rows whose RefKPType contains K; otherwise it lists rows whose KPort equals
    ''' pvKPort.
    ''' </summary>
    Private Sub PrintFire(pvKPort As Object, pvOrderPID As Object, pvPrinter As Object)
        Dim alertMsg As String
        Dim C1 As Integer, Msg As Object
        Dim ItemName As Object, Qty As Object, KPMark As Object
        Dim KPort As Object
        Dim vPrinter As Object
        Dim vItemName As Object
        Dim orderPID As Object
        Dim vbPrintFire As frmTM88
        On Error GoTo ErrorPart

        vbPrintFire = New frmTM88
        If vbPrintFire.IsPrinterInstalled(pvPrinter) = True Then
            vbPrintFire.vsp.Device = pvPrinter
        Else
            alertMsg = _T("出單機未安裝")
            GoTo ProcExit
        End If
        Dim vsp As AxVSPrinter8Lib.AxVSPrinter = vbPrintFire.vsp

        vsp.DocName = _T("催菜單")
        vsp.StartDoc()

        vsp.FontName = "Arial"
        vsp.FontBold = False
        vsp.TextColor = Color.Red
        vsp.FontName = "8 cpi (RED)"
        vsp.FontSize = 12

        vsp.Paragraph = "<< " & cmdFire.Text & " >>"
        vsp.LineSpacing = 110
        vsp.SpaceBefore = 50
        vsp.Paragraph = "."

        vsp.FontName = _T("新細明體")
        vsp.Paragraph = _T(" 桌 號: ") & pvOrderPID
        vsp.Paragraph = _T(" 時 間: ") & FormatFS(Now, "MM/DD  HH:mm:ss")
        vsp.Paragraph = _T(" 人 員: ") & gUserID
        vsp.CurrentY = vsp.CurrentY + 100
        vsp.DrawLine(vsp.MarginLeft + 50, vsp.CurrentY, vsp.MarginLeft + 3600, vsp.CurrentY)
        vsp.CurrentY = vsp.CurrentY + 100
        vsp.FontSize = 16
        For C1 = 1 To fgOrder.Rows - 1
            vItemName = fgOrder(C1, 2)
            If fgOrder.RowData(C1) <> "S" Then Continue For
            If vItemName = "------" Then Continue For

            Qty = fgOrder(C1, 5)
            KPMark = fgOrder(C1, fgOrder_Remark)

            ' When the button caption is 上菜, rows already marked "*>" are left off. cmdFire_Click
            ' adds the mark only after all slips print, so only marks from earlier clicks count.
            If LeftFS(KPMark, 2) = "*>" Then
                If cmdFire.Text = _T("上菜") Then Continue For
            End If
            If pvKPort = "" Then
                If InStr(1, fgOrder(C1, fgOrder_RefKPType), "K", CompareMethod.Text) >= 1 Then
                    Msg = "  ** " & vItemName & " X " & Qty & "  " & KPMark
                    vsp.Paragraph = Msg
                End If
            Else
                If pvKPort = fgOrder(C1, fgOrder_KPort) Then
                    Msg = "  ** " & vItemName & " X " & Qty & "  " & KPMark
                    vsp.Paragraph = Msg
                End If
            End If
        Next

        vsp.CurrentY = vsp.CurrentY + 50
        vsp.DrawLine(vsp.MarginLeft + 50, vsp.CurrentY, vsp.MarginLeft + 3600, vsp.CurrentY)
        vsp.CurrentY = vsp.CurrentY + 300
        vsp.Paragraph = "      ...<< " & pvOrderPID & " >>..."
        vsp.FontName = "control"
        vsp.Text = "C"
        vsp.TextColor = Color.Black
        vsp.EndDoc()

        vsp = Nothing
ProcExit:
        On Error Resume Next
        ' The print form is disposed on every exit path, including the early exit for a missing
        ' printer.
        If vbPrintFire IsNot Nothing Then
            vbPrintFire.Dispose()
            vbPrintFire = Nothing
        End If
        Exit Sub
ErrorPart:
        ErrorProc("fmQryOrder_PrintFire")
        GoTo ProcExit
        Resume Next
    End Sub


End Class
