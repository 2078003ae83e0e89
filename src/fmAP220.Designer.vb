Partial Class fmAP220
    Inherits System.Windows.Forms.Form

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請勿使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fmAP220))
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.lblMsg = New System.Windows.Forms.Label()
        Me.lblMode = New System.Windows.Forms.Label()
        Me.cmdExit = New System.Windows.Forms.Button()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.lblDate = New System.Windows.Forms.Label()
        Me.lblProgID = New System.Windows.Forms.Label()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.pnlMain = New System.Windows.Forms.Panel()
        Me.TabPage = New C1.Win.C1Command.C1DockingTab()
        Me.pag1 = New C1.Win.C1Command.C1DockingTabPage()
        Me.pnlCalendar = New System.Windows.Forms.Panel()
        Me.lblWeekday7 = New System.Windows.Forms.Label()
        Me.lblWeekday6 = New System.Windows.Forms.Label()
        Me.lblWeekday5 = New System.Windows.Forms.Label()
        Me.lblWeekday4 = New System.Windows.Forms.Label()
        Me.lblWeekday3 = New System.Windows.Forms.Label()
        Me.lblWeekday2 = New System.Windows.Forms.Label()
        Me.lblWeekday1 = New System.Windows.Forms.Label()
        Me.pnlDateSet = New System.Windows.Forms.Panel()
        Me.txtProcDate = New System.Windows.Forms.TextBox()
        Me.lbl02 = New System.Windows.Forms.Label()
        Me.cboMonth = New System.Windows.Forms.ComboBox()
        Me.cmdToday = New System.Windows.Forms.Button()
        Me.cmdNextYear = New System.Windows.Forms.Button()
        Me.cmdPrevYear = New System.Windows.Forms.Button()
        Me.cmdNext = New System.Windows.Forms.Button()
        Me.cmdPrev = New System.Windows.Forms.Button()
        Me.pag2 = New C1.Win.C1Command.C1DockingTabPage()
        Me.cmdSaveOCheck = New System.Windows.Forms.Button()
        Me.cmdPrintCheck = New System.Windows.Forms.Button()
        Me.cmdGenInvoice = New System.Windows.Forms.Button()
        Me.cmdVIPNo = New System.Windows.Forms.Button()
        Me.cmdUpdCustTotal = New System.Windows.Forms.Button()
        Me.cmdUpdPayType = New System.Windows.Forms.Button()
        Me.cmdUpdateShift = New System.Windows.Forms.Button()
        Me.cmdViewOCheck = New System.Windows.Forms.Button()
        Me.cmdUpdUserID = New System.Windows.Forms.Button()
        Me.cmdGenDDfile = New System.Windows.Forms.Button()
        Me.cmdCheckUnVoid = New System.Windows.Forms.Button()
        Me.cmdDelete = New System.Windows.Forms.Button()
        Me.cmdUpdateOPDate = New System.Windows.Forms.Button()
        Me.fg1 = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.pag3 = New C1.Win.C1Command.C1DockingTabPage()
        Me.cmdSaveOrderH = New System.Windows.Forms.Button()
        Me.cmdUpdCust = New System.Windows.Forms.Button()
        Me.cmdUpdServID = New System.Windows.Forms.Button()
        Me.cmdQryOrder = New System.Windows.Forms.Button()
        Me.cmdQryDayAdjust = New System.Windows.Forms.Button()
        Me.cmdDelORDERH = New System.Windows.Forms.Button()
        Me.fg2 = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.pag4 = New C1.Win.C1Command.C1DockingTabPage()
        Me.cmdSaveMCheck = New System.Windows.Forms.Button()
        Me.fg3 = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.pag5 = New C1.Win.C1Command.C1DockingTabPage()
        Me.cmdPrintMIE = New System.Windows.Forms.Button()
        Me.cmdSaveSlip = New System.Windows.Forms.Button()
        Me.fg4 = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.pag6 = New C1.Win.C1Command.C1DockingTabPage()
        Me.pnlInvEButton = New System.Windows.Forms.Panel()
        Me.cmdPrintInvEList2 = New System.Windows.Forms.Button()
        Me.cmdReGenInvFile = New System.Windows.Forms.Button()
        Me.pnlInv01 = New System.Windows.Forms.Panel()
        Me.cmdUpdateCardType = New System.Windows.Forms.Button()
        Me.cmdUpdateBNo = New System.Windows.Forms.Button()
        Me.cmdInvNoAdd = New System.Windows.Forms.Button()
        Me.cmdRemoveInvoice = New System.Windows.Forms.Button()
        Me.cmdUpdateInvNo = New System.Windows.Forms.Button()
        Me.cmdUpdateInvNoMinus = New System.Windows.Forms.Button()
        Me.cmdUpdateInvNoAdd = New System.Windows.Forms.Button()
        Me.cmdUpdateINVremark = New System.Windows.Forms.Button()
        Me.cmdSaveInv = New System.Windows.Forms.Button()
        Me.cmdReDoTxn = New System.Windows.Forms.Button()
        Me.cmdRePrintInv = New System.Windows.Forms.Button()
        Me.cmdUpdate = New System.Windows.Forms.Button()
        Me.cmdInvDelMark = New System.Windows.Forms.Button()
        Me.fgINV = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.pag7 = New C1.Win.C1Command.C1DockingTabPage()
        Me.cmdSaveOrderI = New System.Windows.Forms.Button()
        Me.fg6 = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.pag8 = New C1.Win.C1Command.C1DockingTabPage()
        Me.cmdQryItem = New System.Windows.Forms.Button()
        Me.fgS1List = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.pag9 = New C1.Win.C1Command.C1DockingTabPage()
        Me.cmdVoidIPASS = New System.Windows.Forms.Button()
        Me.cmdVoid12CM = New System.Windows.Forms.Button()
        Me.cmdVoidUPay = New System.Windows.Forms.Button()
        Me.cmdVCardTXN82 = New System.Windows.Forms.Button()
        Me.cmdVCardTXN85 = New System.Windows.Forms.Button()
        Me.cmdVoidLinePay = New System.Windows.Forms.Button()
        Me.cmdVCardTXN = New System.Windows.Forms.Button()
        Me.fgVCardLog = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.C1SizerLight1 = New C1.Win.C1Sizer.C1SizerLight(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.pnlBottom.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        CType(Me.TabPage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage.SuspendLayout()
        Me.pag1.SuspendLayout()
        Me.pnlCalendar.SuspendLayout()
        Me.pnlDateSet.SuspendLayout()
        Me.pag2.SuspendLayout()
        CType(Me.fg1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pag3.SuspendLayout()
        CType(Me.fg2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pag4.SuspendLayout()
        CType(Me.fg3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pag5.SuspendLayout()
        CType(Me.fg4, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pag6.SuspendLayout()
        Me.pnlInvEButton.SuspendLayout()
        Me.pnlInv01.SuspendLayout()
        CType(Me.fgINV, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pag7.SuspendLayout()
        CType(Me.fg6, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pag8.SuspendLayout()
        CType(Me.fgS1List, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pag9.SuspendLayout()
        CType(Me.fgVCardLog, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlBottom
        '
        Me.pnlBottom.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.pnlBottom.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlBottom.Controls.Add(Me.lblMsg)
        Me.pnlBottom.Controls.Add(Me.lblMode)
        Me.pnlBottom.Controls.Add(Me.cmdExit)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 681)
        Me.pnlBottom.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(1016, 41)
        Me.pnlBottom.TabIndex = 1
        '
        'lblMsg
        '
        Me.lblMsg.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblMsg.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblMsg.Font = New System.Drawing.Font("新細明體", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.lblMsg.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMsg.Location = New System.Drawing.Point(207, 2)
        Me.lblMsg.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(587, 35)
        Me.lblMsg.TabIndex = 12
        Me.lblMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblMode
        '
        Me.lblMode.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.lblMode.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMode.Location = New System.Drawing.Point(3, 8)
        Me.lblMode.Name = "lblMode"
        Me.lblMode.Size = New System.Drawing.Size(146, 26)
        Me.lblMode.TabIndex = 11
        Me.lblMode.Text = "lblMode"
        Me.lblMode.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmdExit
        '
        Me.cmdExit.Location = New System.Drawing.Point(903, 3)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(108, 35)
        Me.cmdExit.TabIndex = 10
        Me.cmdExit.Text = "結束"
        Me.cmdExit.UseVisualStyleBackColor = True
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(246, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.pnlTop.Controls.Add(Me.lblDate)
        Me.pnlTop.Controls.Add(Me.lblProgID)
        Me.pnlTop.Controls.Add(Me.lblTitle)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(1016, 40)
        Me.pnlTop.TabIndex = 2
        '
        'lblDate
        '
        Me.lblDate.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.lblDate.Font = New System.Drawing.Font("Times New Roman", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDate.Location = New System.Drawing.Point(864, 9)
        Me.lblDate.Name = "lblDate"
        Me.lblDate.Size = New System.Drawing.Size(146, 26)
        Me.lblDate.TabIndex = 2
        Me.lblDate.Text = "2014-09-11"
        Me.lblDate.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblProgID
        '
        Me.lblProgID.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.lblProgID.Font = New System.Drawing.Font("Times New Roman", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgID.Location = New System.Drawing.Point(12, 9)
        Me.lblProgID.Name = "lblProgID"
        Me.lblProgID.Size = New System.Drawing.Size(110, 26)
        Me.lblProgID.TabIndex = 1
        Me.lblProgID.Text = "AP220"
        Me.lblProgID.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTitle
        '
        Me.lblTitle.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblTitle.Font = New System.Drawing.Font("新細明體", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.lblTitle.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTitle.Location = New System.Drawing.Point(362, 2)
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(291, 35)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "帳務查詢"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlMain
        '
        Me.pnlMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.pnlMain.Controls.Add(Me.TabPage)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(0, 40)
        Me.pnlMain.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(1016, 682)
        Me.pnlMain.TabIndex = 3
        '
        'TabPage
        '
        Me.TabPage.Controls.Add(Me.pag1)
        Me.TabPage.Controls.Add(Me.pag2)
        Me.TabPage.Controls.Add(Me.pag3)
        Me.TabPage.Controls.Add(Me.pag4)
        Me.TabPage.Controls.Add(Me.pag5)
        Me.TabPage.Controls.Add(Me.pag6)
        Me.TabPage.Controls.Add(Me.pag7)
        Me.TabPage.Controls.Add(Me.pag8)
        Me.TabPage.Controls.Add(Me.pag9)
        Me.TabPage.Font = New System.Drawing.Font("新細明體", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabPage.Location = New System.Drawing.Point(3, 3)
        Me.TabPage.Name = "TabPage"
        Me.TabPage.Size = New System.Drawing.Size(1010, 636)
        Me.TabPage.TabIndex = 2
        Me.TabPage.TabsSpacing = 1
        Me.TabPage.TabStyle = C1.Win.C1Command.TabStyleEnum.OutlookGrip
        Me.TabPage.VisualStyleBase = C1.Win.C1Command.VisualStyle.Office2010Black
        '
        'pag1
        '
        Me.pag1.CaptionText = "TabPage1"
        Me.pag1.Controls.Add(Me.pnlCalendar)
        Me.pag1.Controls.Add(Me.pnlDateSet)
        Me.pag1.Location = New System.Drawing.Point(1, 35)
        Me.pag1.Name = "pag1"
        Me.pag1.Size = New System.Drawing.Size(1008, 600)
        Me.pag1.TabIndex = 0
        Me.pag1.Text = "選取日期"
        '
        'pnlCalendar
        '
        Me.pnlCalendar.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.pnlCalendar.Controls.Add(Me.lblWeekday7)
        Me.pnlCalendar.Controls.Add(Me.lblWeekday6)
        Me.pnlCalendar.Controls.Add(Me.lblWeekday5)
        Me.pnlCalendar.Controls.Add(Me.lblWeekday4)
        Me.pnlCalendar.Controls.Add(Me.lblWeekday3)
        Me.pnlCalendar.Controls.Add(Me.lblWeekday2)
        Me.pnlCalendar.Controls.Add(Me.lblWeekday1)
        Me.pnlCalendar.Location = New System.Drawing.Point(12, 63)
        Me.pnlCalendar.Name = "pnlCalendar"
        Me.pnlCalendar.Size = New System.Drawing.Size(988, 524)
        Me.pnlCalendar.TabIndex = 69
        '
        'lblWeekday7
        '
        Me.lblWeekday7.AutoSize = True
        Me.lblWeekday7.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblWeekday7.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWeekday7.ForeColor = System.Drawing.Color.Black
        Me.lblWeekday7.Location = New System.Drawing.Point(262, 198)
        Me.lblWeekday7.Name = "lblWeekday7"
        Me.lblWeekday7.Size = New System.Drawing.Size(68, 27)
        Me.lblWeekday7.TabIndex = 6
        Me.lblWeekday7.Text = "週日"
        '
        'lblWeekday6
        '
        Me.lblWeekday6.AutoSize = True
        Me.lblWeekday6.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblWeekday6.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWeekday6.ForeColor = System.Drawing.Color.Black
        Me.lblWeekday6.Location = New System.Drawing.Point(498, 316)
        Me.lblWeekday6.Name = "lblWeekday6"
        Me.lblWeekday6.Size = New System.Drawing.Size(68, 27)
        Me.lblWeekday6.TabIndex = 5
        Me.lblWeekday6.Text = "週六"
        '
        'lblWeekday5
        '
        Me.lblWeekday5.AutoSize = True
        Me.lblWeekday5.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblWeekday5.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWeekday5.ForeColor = System.Drawing.Color.Black
        Me.lblWeekday5.Location = New System.Drawing.Point(110, 198)
        Me.lblWeekday5.Name = "lblWeekday5"
        Me.lblWeekday5.Size = New System.Drawing.Size(68, 27)
        Me.lblWeekday5.TabIndex = 4
        Me.lblWeekday5.Text = "週五"
        '
        'lblWeekday4
        '
        Me.lblWeekday4.AutoSize = True
        Me.lblWeekday4.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblWeekday4.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWeekday4.ForeColor = System.Drawing.Color.Black
        Me.lblWeekday4.Location = New System.Drawing.Point(275, 134)
        Me.lblWeekday4.Name = "lblWeekday4"
        Me.lblWeekday4.Size = New System.Drawing.Size(68, 27)
        Me.lblWeekday4.TabIndex = 3
        Me.lblWeekday4.Text = "週四"
        '
        'lblWeekday3
        '
        Me.lblWeekday3.AutoSize = True
        Me.lblWeekday3.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblWeekday3.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWeekday3.ForeColor = System.Drawing.Color.Black
        Me.lblWeekday3.Location = New System.Drawing.Point(412, 180)
        Me.lblWeekday3.Name = "lblWeekday3"
        Me.lblWeekday3.Size = New System.Drawing.Size(68, 27)
        Me.lblWeekday3.TabIndex = 2
        Me.lblWeekday3.Text = "週三"
        '
        'lblWeekday2
        '
        Me.lblWeekday2.AutoSize = True
        Me.lblWeekday2.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblWeekday2.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWeekday2.ForeColor = System.Drawing.Color.Black
        Me.lblWeekday2.Location = New System.Drawing.Point(353, 269)
        Me.lblWeekday2.Name = "lblWeekday2"
        Me.lblWeekday2.Size = New System.Drawing.Size(68, 27)
        Me.lblWeekday2.TabIndex = 1
        Me.lblWeekday2.Text = "週二"
        '
        'lblWeekday1
        '
        Me.lblWeekday1.AutoSize = True
        Me.lblWeekday1.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblWeekday1.Font = New System.Drawing.Font("新細明體", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWeekday1.ForeColor = System.Drawing.Color.Black
        Me.lblWeekday1.Location = New System.Drawing.Point(216, 251)
        Me.lblWeekday1.Name = "lblWeekday1"
        Me.lblWeekday1.Size = New System.Drawing.Size(68, 27)
        Me.lblWeekday1.TabIndex = 0
        Me.lblWeekday1.Text = "週一"
        '
        'pnlDateSet
        '
        Me.pnlDateSet.BackColor = System.Drawing.Color.Blue
        Me.pnlDateSet.Controls.Add(Me.txtProcDate)
        Me.pnlDateSet.Controls.Add(Me.lbl02)
        Me.pnlDateSet.Controls.Add(Me.cboMonth)
        Me.pnlDateSet.Controls.Add(Me.cmdToday)
        Me.pnlDateSet.Controls.Add(Me.cmdNextYear)
        Me.pnlDateSet.Controls.Add(Me.cmdPrevYear)
        Me.pnlDateSet.Controls.Add(Me.cmdNext)
        Me.pnlDateSet.Controls.Add(Me.cmdPrev)
        Me.pnlDateSet.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlDateSet.Location = New System.Drawing.Point(0, 0)
        Me.pnlDateSet.Name = "pnlDateSet"
        Me.pnlDateSet.Size = New System.Drawing.Size(1008, 47)
        Me.pnlDateSet.TabIndex = 68
        '
        'txtProcDate
        '
        Me.txtProcDate.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtProcDate.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtProcDate.Location = New System.Drawing.Point(749, 10)
        Me.txtProcDate.Name = "txtProcDate"
        Me.txtProcDate.Size = New System.Drawing.Size(146, 30)
        Me.txtProcDate.TabIndex = 56
        Me.txtProcDate.Text = "2017/12/30"
        Me.txtProcDate.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl02
        '
        Me.lbl02.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lbl02.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.lbl02.Location = New System.Drawing.Point(653, 16)
        Me.lbl02.Name = "lbl02"
        Me.lbl02.Size = New System.Drawing.Size(81, fg1_UserID)
        Me.lbl02.TabIndex = 55
        Me.lbl02.Text = "選定日期:"
        '
        'cboMonth
        '
        Me.cboMonth.Font = New System.Drawing.Font("新細明體", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cboMonth.FormattingEnabled = True
        Me.cboMonth.Location = New System.Drawing.Point(219, 10)
        Me.cboMonth.Name = "cboMonth"
        Me.cboMonth.Size = New System.Drawing.Size(153, 29)
        Me.cboMonth.TabIndex = FG1_Remark
        '
        'cmdToday
        '
        Me.cmdToday.BackColor = System.Drawing.SystemColors.Control
        Me.cmdToday.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdToday.Location = New System.Drawing.Point(12, 3)
        Me.cmdToday.Name = "cmdToday"
        Me.cmdToday.Size = New System.Drawing.Size(69, 41)
        Me.cmdToday.TabIndex = FG1_POSID
        Me.cmdToday.Text = "今日"
        Me.cmdToday.UseVisualStyleBackColor = False
        '
        'cmdNextYear
        '
        Me.cmdNextYear.BackColor = System.Drawing.SystemColors.Control
        Me.cmdNextYear.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdNextYear.Location = New System.Drawing.Point(443, 3)
        Me.cmdNextYear.Name = "cmdNextYear"
        Me.cmdNextYear.Size = New System.Drawing.Size(69, 41)
        Me.cmdNextYear.TabIndex = fg1_UserID
        Me.cmdNextYear.Text = "後一年"
        Me.cmdNextYear.UseVisualStyleBackColor = False
        '
        'cmdPrevYear
        '
        Me.cmdPrevYear.BackColor = System.Drawing.SystemColors.Control
        Me.cmdPrevYear.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdPrevYear.Location = New System.Drawing.Point(82, 3)
        Me.cmdPrevYear.Name = "cmdPrevYear"
        Me.cmdPrevYear.Size = New System.Drawing.Size(69, 41)
        Me.cmdPrevYear.TabIndex = FG1_PayAmt4
        Me.cmdPrevYear.Text = "前一年"
        Me.cmdPrevYear.UseVisualStyleBackColor = False
        '
        'cmdNext
        '
        Me.cmdNext.BackColor = System.Drawing.SystemColors.Control
        Me.cmdNext.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdNext.Location = New System.Drawing.Point(382, 3)
        Me.cmdNext.Name = "cmdNext"
        Me.cmdNext.Size = New System.Drawing.Size(55, 41)
        Me.cmdNext.TabIndex = FG1_PayAmt3
        Me.cmdNext.Text = ">>"
        Me.cmdNext.UseVisualStyleBackColor = False
        '
        'cmdPrev
        '
        Me.cmdPrev.BackColor = System.Drawing.SystemColors.Control
        Me.cmdPrev.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdPrev.Location = New System.Drawing.Point(157, 3)
        Me.cmdPrev.Name = "cmdPrev"
        Me.cmdPrev.Size = New System.Drawing.Size(55, 41)
        Me.cmdPrev.TabIndex = 13
        Me.cmdPrev.Text = "<<"
        Me.cmdPrev.UseVisualStyleBackColor = False
        '
        'pag2
        '
        Me.pag2.Controls.Add(Me.cmdSaveOCheck)
        Me.pag2.Controls.Add(Me.cmdPrintCheck)
        Me.pag2.Controls.Add(Me.cmdGenInvoice)
        Me.pag2.Controls.Add(Me.cmdVIPNo)
        Me.pag2.Controls.Add(Me.cmdUpdCustTotal)
        Me.pag2.Controls.Add(Me.cmdUpdPayType)
        Me.pag2.Controls.Add(Me.cmdUpdateShift)
        Me.pag2.Controls.Add(Me.cmdViewOCheck)
        Me.pag2.Controls.Add(Me.cmdUpdUserID)
        Me.pag2.Controls.Add(Me.cmdGenDDfile)
        Me.pag2.Controls.Add(Me.cmdCheckUnVoid)
        Me.pag2.Controls.Add(Me.cmdDelete)
        Me.pag2.Controls.Add(Me.cmdUpdateOPDate)
        Me.pag2.Controls.Add(Me.fg1)
        Me.pag2.Location = New System.Drawing.Point(1, 35)
        Me.pag2.Name = "pag2"
        Me.pag2.Size = New System.Drawing.Size(1008, 600)
        Me.pag2.TabIndex = 1
        Me.pag2.Text = "帳單瀏覽"
        '
        'cmdSaveOCheck
        '
        Me.cmdSaveOCheck.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdSaveOCheck.Font = New System.Drawing.Font("新細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSaveOCheck.Location = New System.Drawing.Point(916, 538)
        Me.cmdSaveOCheck.Name = "cmdSaveOCheck"
        Me.cmdSaveOCheck.Size = New System.Drawing.Size(55, 45)
        Me.cmdSaveOCheck.TabIndex = 42
        Me.cmdSaveOCheck.Text = "存文字檔"
        Me.cmdSaveOCheck.UseVisualStyleBackColor = False
        '
        'cmdPrintCheck
        '
        Me.cmdPrintCheck.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdPrintCheck.Font = New System.Drawing.Font("新細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdPrintCheck.Location = New System.Drawing.Point(856, 538)
        Me.cmdPrintCheck.Name = "cmdPrintCheck"
        Me.cmdPrintCheck.Size = New System.Drawing.Size(55, 45)
        Me.cmdPrintCheck.TabIndex = 41
        Me.cmdPrintCheck.Text = "補印帳單"
        Me.cmdPrintCheck.UseVisualStyleBackColor = False
        '
        'cmdGenInvoice
        '
        Me.cmdGenInvoice.BackColor = System.Drawing.SystemColors.HighlightText
        Me.cmdGenInvoice.Font = New System.Drawing.Font("新細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdGenInvoice.Location = New System.Drawing.Point(785, 538)
        Me.cmdGenInvoice.Name = "cmdGenInvoice"
        Me.cmdGenInvoice.Size = New System.Drawing.Size(66, 45)
        Me.cmdGenInvoice.TabIndex = 40
        Me.cmdGenInvoice.Text = "補發票記錄"
        Me.cmdGenInvoice.UseVisualStyleBackColor = False
        '
        'cmdVIPNo
        '
        Me.cmdVIPNo.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdVIPNo.Font = New System.Drawing.Font("新細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdVIPNo.Location = New System.Drawing.Point(725, 537)
        Me.cmdVIPNo.Name = "cmdVIPNo"
        Me.cmdVIPNo.Size = New System.Drawing.Size(55, 45)
        Me.cmdVIPNo.TabIndex = 39
        Me.cmdVIPNo.Text = "會員編號"
        Me.cmdVIPNo.UseVisualStyleBackColor = False
        '
        'cmdUpdCustTotal
        '
        Me.cmdUpdCustTotal.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdUpdCustTotal.Font = New System.Drawing.Font("新細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdUpdCustTotal.Location = New System.Drawing.Point(665, 538)
        Me.cmdUpdCustTotal.Name = "cmdUpdCustTotal"
        Me.cmdUpdCustTotal.Size = New System.Drawing.Size(55, 45)
        Me.cmdUpdCustTotal.TabIndex = 38
        Me.cmdUpdCustTotal.Text = "修改客數"
        Me.cmdUpdCustTotal.UseVisualStyleBackColor = False
        '
        'cmdUpdPayType
        '
        Me.cmdUpdPayType.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdUpdPayType.Font = New System.Drawing.Font("新細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdUpdPayType.Location = New System.Drawing.Point(602, 538)
        Me.cmdUpdPayType.Name = "cmdUpdPayType"
        Me.cmdUpdPayType.Size = New System.Drawing.Size(58, 45)
        Me.cmdUpdPayType.TabIndex = 37
        Me.cmdUpdPayType.Text = "付款方式"
        Me.cmdUpdPayType.UseVisualStyleBackColor = False
        '
        'cmdUpdateShift
        '
        Me.cmdUpdateShift.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdUpdateShift.Font = New System.Drawing.Font("新細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdUpdateShift.Location = New System.Drawing.Point(541, 538)
        Me.cmdUpdateShift.Name = "cmdUpdateShift"
        Me.cmdUpdateShift.Size = New System.Drawing.Size(55, 45)
        Me.cmdUpdateShift.TabIndex = 36
        Me.cmdUpdateShift.Text = "修改班別"
        Me.cmdUpdateShift.UseVisualStyleBackColor = False
        '
        'cmdViewOCheck
        '
        Me.cmdViewOCheck.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.cmdViewOCheck.Font = New System.Drawing.Font("新細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdViewOCheck.Location = New System.Drawing.Point(403, 538)
        Me.cmdViewOCheck.Name = "cmdViewOCheck"
        Me.cmdViewOCheck.Size = New System.Drawing.Size(52, 45)
        Me.cmdViewOCheck.TabIndex = 35
        Me.cmdViewOCheck.Text = " 尋找帳單"
        Me.cmdViewOCheck.UseVisualStyleBackColor = False
        Me.cmdViewOCheck.Visible = False
        '
        'cmdUpdUserID
        '
        Me.cmdUpdUserID.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.cmdUpdUserID.Font = New System.Drawing.Font("新細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdUpdUserID.Location = New System.Drawing.Point(460, 538)
        Me.cmdUpdUserID.Name = "cmdUpdUserID"
        Me.cmdUpdUserID.Size = New System.Drawing.Size(63, 45)
        Me.cmdUpdUserID.TabIndex = 33
        Me.cmdUpdUserID.Text = "作業人員"
        Me.cmdUpdUserID.UseVisualStyleBackColor = False
        Me.cmdUpdUserID.Visible = False
        '
        'cmdGenDDfile
        '
        Me.cmdGenDDfile.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdGenDDfile.Font = New System.Drawing.Font("Tahoma", 11.25!)
        Me.cmdGenDDfile.Location = New System.Drawing.Point(319, 533)
        Me.cmdGenDDfile.Name = "cmdGenDDfile"
        Me.cmdGenDDfile.Size = New System.Drawing.Size(66, 52)
        Me.cmdGenDDfile.TabIndex = 32
        Me.cmdGenDDfile.Text = "重轉 DD檔"
        Me.cmdGenDDfile.UseVisualStyleBackColor = False
        '
        'cmdCheckUnVoid
        '
        Me.cmdCheckUnVoid.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdCheckUnVoid.Font = New System.Drawing.Font("Tahoma", 11.25!)
        Me.cmdCheckUnVoid.Location = New System.Drawing.Point(212, 533)
        Me.cmdCheckUnVoid.Name = "cmdCheckUnVoid"
        Me.cmdCheckUnVoid.Size = New System.Drawing.Size(92, 52)
        Me.cmdCheckUnVoid.TabIndex = 31
        Me.cmdCheckUnVoid.Text = "帳單復原"
        Me.cmdCheckUnVoid.UseVisualStyleBackColor = False
        '
        'cmdDelete
        '
        Me.cmdDelete.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdDelete.Font = New System.Drawing.Font("Tahoma", 11.25!)
        Me.cmdDelete.Location = New System.Drawing.Point(114, 533)
        Me.cmdDelete.Name = "cmdDelete"
        Me.cmdDelete.Size = New System.Drawing.Size(92, 52)
        Me.cmdDelete.TabIndex = 30
        Me.cmdDelete.Text = "帳單作廢"
        Me.cmdDelete.UseVisualStyleBackColor = False
        '
        'cmdUpdateOPDate
        '
        Me.cmdUpdateOPDate.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cmdUpdateOPDate.Font = New System.Drawing.Font("Tahoma", 11.25!)
        Me.cmdUpdateOPDate.Location = New System.Drawing.Point(4, 533)
        Me.cmdUpdateOPDate.Name = "cmdUpdateOPDate"
        Me.cmdUpdateOPDate.Size = New System.Drawing.Size(104, 52)
        Me.cmdUpdateOPDate.TabIndex = 29
        Me.cmdUpdateOPDate.Text = "修改營業日"
        Me.cmdUpdateOPDate.UseVisualStyleBackColor = False
        '
        'fg1
        '
        Me.fg1.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fg1.ExplorerBar = C1.Win.C1FlexGrid.Classic.ExplorerBarSettings.SortShow
        Me.fg1.ExtendLastCol = True
        Me.fg1.FixedCols = 0
        Me.fg1.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fg1.Location = New System.Drawing.Point(8, 15)
        Me.fg1.Name = "fg1"
        Me.fg1.NodeClosedPicture = Nothing
        Me.fg1.NodeOpenPicture = Nothing
        Me.fg1.OutlineCol = -1
        Me.fg1.RowHeightMin = 30
        Me.fg1.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.ListBox
        Me.fg1.Size = New System.Drawing.Size(984, 508)
        Me.fg1.StyleInfo = resources.GetString("fg1.StyleInfo")
        Me.fg1.TabIndex = FG1_CustNo
        Me.fg1.TreeColor = System.Drawing.Color.DarkGray
        Me.fg1.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'pag3
        '
        Me.pag3.Controls.Add(Me.cmdSaveOrderH)
        Me.pag3.Controls.Add(Me.cmdUpdCust)
        Me.pag3.Controls.Add(Me.cmdUpdServID)
        Me.pag3.Controls.Add(Me.cmdQryOrder)
        Me.pag3.Controls.Add(Me.cmdQryDayAdjust)
        Me.pag3.Controls.Add(Me.cmdDelORDERH)
        Me.pag3.Controls.Add(Me.fg2)
        Me.pag3.Location = New System.Drawing.Point(1, 35)
        Me.pag3.Name = "pag3"
        Me.pag3.Size = New System.Drawing.Size(1008, 600)
        Me.pag3.TabIndex = 2
        Me.pag3.Text = "桌次"
        '
        'cmdSaveOrderH
        '
        Me.cmdSaveOrderH.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.cmdSaveOrderH.Font = New System.Drawing.Font("Tahoma", 11.25!)
        Me.cmdSaveOrderH.Location = New System.Drawing.Point(934, 547)
        Me.cmdSaveOrderH.Name = "cmdSaveOrderH"
        Me.cmdSaveOrderH.Size = New System.Drawing.Size(55, 45)
        Me.cmdSaveOrderH.TabIndex = 45
        Me.cmdSaveOrderH.Text = "存文字檔"
        Me.cmdSaveOrderH.UseVisualStyleBackColor = False
        Me.cmdSaveOrderH.Visible = False
        '
        'cmdUpdCust
        '
        Me.cmdUpdCust.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.cmdUpdCust.Font = New System.Drawing.Font("Tahoma", 11.25!)
        Me.cmdUpdCust.Location = New System.Drawing.Point(869, 547)
        Me.cmdUpdCust.Name = "cmdUpdCust"
        Me.cmdUpdCust.Size = New System.Drawing.Size(66, 45)
        Me.cmdUpdCust.TabIndex = 44
        Me.cmdUpdCust.Text = "備註"
        Me.cmdUpdCust.UseVisualStyleBackColor = False
        Me.cmdUpdCust.Visible = False
        '
        'cmdUpdServID
        '
        Me.cmdUpdServID.BackColor = System.Drawing.SystemColors.ButtonHighlight
        Me.cmdUpdServID.Font = New System.Drawing.Font("Tahoma", 11.25!)
        Me.cmdUpdServID.Location = New System.Drawing.Point(804, 547)
        Me.cmdUpdServID.Name = "cmdUpdServID"
        Me.cmdUpdServID.Size = New System.Drawing.Size(66, 45)
        Me.cmdUpdServID.TabIndex = 43
        Me.cmdUpdServID.Text = "服務員"
        Me.cmdUpdServID.UseVisualStyleBackColor = False
        Me.cmdUpdServID.Visible = False
        '
        'cmdQryOrder
        '
        Me.cmdQryOrder.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdQryOrder.Font = New System.Drawing.Font("Tahoma", 12.25!)
        Me.cmdQryOrder.Location = New System.Drawing.Point(490, 541)
        Me.cmdQryOrder.Name = "cmdQryOrder"
        Me.cmdQryOrder.Size = New System.Drawing.Size(123, 55)
        Me.cmdQryOrder.TabIndex = 32
        Me.cmdQryOrder.Text = "查詢點單明細"
        Me.cmdQryOrder.UseVisualStyleBackColor = False
        '
        'cmdQryDayAdjust
        '
        Me.cmdQryDayAdjust.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdQryDayAdjust.Font = New System.Drawing.Font("Tahoma", 12.25!)
        Me.cmdQryDayAdjust.Location = New System.Drawing.Point(361, 541)
        Me.cmdQryDayAdjust.Name = "cmdQryDayAdjust"
        Me.cmdQryDayAdjust.Size = New System.Drawing.Size(123, 55)
        Me.cmdQryDayAdjust.TabIndex = 31
        Me.cmdQryDayAdjust.Text = "查詢調整誤差"
        Me.cmdQryDayAdjust.UseVisualStyleBackColor = False
        '
        'cmdDelORDERH
        '
        Me.cmdDelORDERH.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdDelORDERH.Font = New System.Drawing.Font("Tahoma", 12.25!)
        Me.cmdDelORDERH.Location = New System.Drawing.Point(31, 540)
        Me.cmdDelORDERH.Name = "cmdDelORDERH"
        Me.cmdDelORDERH.Size = New System.Drawing.Size(134, 56)
        Me.cmdDelORDERH.TabIndex = 30
        Me.cmdDelORDERH.Text = "桌次點單作廢  (取消點單明細)"
        Me.cmdDelORDERH.UseVisualStyleBackColor = False
        '
        'fg2
        '
        Me.fg2.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fg2.ExplorerBar = C1.Win.C1FlexGrid.Classic.ExplorerBarSettings.SortShow
        Me.fg2.ExtendLastCol = True
        Me.fg2.FixedCols = 0
        Me.fg2.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fg2.Location = New System.Drawing.Point(4, 5)
        Me.fg2.Name = "fg2"
        Me.fg2.NodeClosedPicture = Nothing
        Me.fg2.NodeOpenPicture = Nothing
        Me.fg2.OutlineCol = -1
        Me.fg2.RowHeightMin = 30
        Me.fg2.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.ByRow
        Me.fg2.Size = New System.Drawing.Size(995, 527)
        Me.fg2.StyleInfo = resources.GetString("fg2.StyleInfo")
        Me.fg2.TabIndex = FG1_FileDate
        Me.fg2.TreeColor = System.Drawing.Color.DarkGray
        Me.fg2.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'pag4
        '
        Me.pag4.Controls.Add(Me.cmdSaveMCheck)
        Me.pag4.Controls.Add(Me.fg3)
        Me.pag4.Location = New System.Drawing.Point(1, 35)
        Me.pag4.Name = "pag4"
        Me.pag4.Size = New System.Drawing.Size(1008, 600)
        Me.pag4.TabIndex = 3
        Me.pag4.Text = "日結檢查"
        '
        'cmdSaveMCheck
        '
        Me.cmdSaveMCheck.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdSaveMCheck.Font = New System.Drawing.Font("Tahoma", 12.25!)
        Me.cmdSaveMCheck.Location = New System.Drawing.Point(864, 552)
        Me.cmdSaveMCheck.Name = "cmdSaveMCheck"
        Me.cmdSaveMCheck.Size = New System.Drawing.Size(111, 45)
        Me.cmdSaveMCheck.TabIndex = 33
        Me.cmdSaveMCheck.Text = "存檔"
        Me.cmdSaveMCheck.UseVisualStyleBackColor = False
        '
        'fg3
        '
        Me.fg3.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fg3.ExplorerBar = C1.Win.C1FlexGrid.Classic.ExplorerBarSettings.SortShow
        Me.fg3.ExtendLastCol = True
        Me.fg3.FixedCols = 0
        Me.fg3.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fg3.Location = New System.Drawing.Point(3, 7)
        Me.fg3.Name = "fg3"
        Me.fg3.NodeClosedPicture = Nothing
        Me.fg3.NodeOpenPicture = Nothing
        Me.fg3.OutlineCol = -1
        Me.fg3.RowHeightMin = 30
        Me.fg3.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.ByRow
        Me.fg3.Size = New System.Drawing.Size(995, 535)
        Me.fg3.StyleInfo = resources.GetString("fg3.StyleInfo")
        Me.fg3.TabIndex = FG1_UpdDate
        Me.fg3.TreeColor = System.Drawing.Color.DarkGray
        Me.fg3.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'pag5
        '
        Me.pag5.Controls.Add(Me.cmdPrintMIE)
        Me.pag5.Controls.Add(Me.cmdSaveSlip)
        Me.pag5.Controls.Add(Me.fg4)
        Me.pag5.Location = New System.Drawing.Point(1, 35)
        Me.pag5.Name = "pag5"
        Me.pag5.Size = New System.Drawing.Size(1008, 600)
        Me.pag5.TabIndex = 4
        Me.pag5.Text = "收支"
        '
        'cmdPrintMIE
        '
        Me.cmdPrintMIE.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdPrintMIE.Font = New System.Drawing.Font("Tahoma", 12.25!)
        Me.cmdPrintMIE.Location = New System.Drawing.Point(795, 551)
        Me.cmdPrintMIE.Name = "cmdPrintMIE"
        Me.cmdPrintMIE.Size = New System.Drawing.Size(107, 47)
        Me.cmdPrintMIE.TabIndex = 35
        Me.cmdPrintMIE.Text = "&P 列印"
        Me.cmdPrintMIE.UseVisualStyleBackColor = False
        '
        'cmdSaveSlip
        '
        Me.cmdSaveSlip.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdSaveSlip.Font = New System.Drawing.Font("Tahoma", 12.25!)
        Me.cmdSaveSlip.Location = New System.Drawing.Point(668, 551)
        Me.cmdSaveSlip.Name = "cmdSaveSlip"
        Me.cmdSaveSlip.Size = New System.Drawing.Size(123, 46)
        Me.cmdSaveSlip.TabIndex = 34
        Me.cmdSaveSlip.Text = "存文字檔"
        Me.cmdSaveSlip.UseVisualStyleBackColor = False
        '
        'fg4
        '
        Me.fg4.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fg4.ExplorerBar = C1.Win.C1FlexGrid.Classic.ExplorerBarSettings.SortShow
        Me.fg4.ExtendLastCol = True
        Me.fg4.FixedCols = 0
        Me.fg4.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fg4.Location = New System.Drawing.Point(7, 7)
        Me.fg4.Name = "fg4"
        Me.fg4.NodeClosedPicture = Nothing
        Me.fg4.NodeOpenPicture = Nothing
        Me.fg4.OutlineCol = -1
        Me.fg4.RowHeightMin = 30
        Me.fg4.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.ByRow
        Me.fg4.Size = New System.Drawing.Size(995, 535)
        Me.fg4.StyleInfo = resources.GetString("fg4.StyleInfo")
        Me.fg4.TabIndex = FG1_RNo
        Me.fg4.TreeColor = System.Drawing.Color.DarkGray
        Me.fg4.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'pag6
        '
        Me.pag6.Controls.Add(Me.pnlInvEButton)
        Me.pag6.Controls.Add(Me.pnlInv01)
        Me.pag6.Controls.Add(Me.cmdSaveInv)
        Me.pag6.Controls.Add(Me.cmdReDoTxn)
        Me.pag6.Controls.Add(Me.cmdRePrintInv)
        Me.pag6.Controls.Add(Me.cmdUpdate)
        Me.pag6.Controls.Add(Me.cmdInvDelMark)
        Me.pag6.Controls.Add(Me.fgINV)
        Me.pag6.Location = New System.Drawing.Point(1, 35)
        Me.pag6.Name = "pag6"
        Me.pag6.Size = New System.Drawing.Size(1008, 600)
        Me.pag6.TabIndex = 5
        Me.pag6.Text = "發票資料"
        '
        'pnlInvEButton
        '
        Me.pnlInvEButton.Controls.Add(Me.cmdPrintInvEList2)
        Me.pnlInvEButton.Controls.Add(Me.cmdReGenInvFile)
        Me.pnlInvEButton.Location = New System.Drawing.Point(346, 541)
        Me.pnlInvEButton.Name = "pnlInvEButton"
        Me.pnlInvEButton.Size = New System.Drawing.Size(265, 56)
        Me.pnlInvEButton.TabIndex = 47
        Me.pnlInvEButton.Visible = False
        '
        'cmdPrintInvEList2
        '
        Me.cmdPrintInvEList2.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdPrintInvEList2.Font = New System.Drawing.Font("Tahoma", 12.25!)
        Me.cmdPrintInvEList2.Location = New System.Drawing.Point(145, 2)
        Me.cmdPrintInvEList2.Name = "cmdPrintInvEList2"
        Me.cmdPrintInvEList2.Size = New System.Drawing.Size(117, 52)
        Me.cmdPrintInvEList2.TabIndex = 48
        Me.cmdPrintInvEList2.Text = "補印電子發票明細"
        Me.cmdPrintInvEList2.UseVisualStyleBackColor = False
        '
        'cmdReGenInvFile
        '
        Me.cmdReGenInvFile.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdReGenInvFile.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdReGenInvFile.Location = New System.Drawing.Point(3, 2)
        Me.cmdReGenInvFile.Name = "cmdReGenInvFile"
        Me.cmdReGenInvFile.Size = New System.Drawing.Size(136, 52)
        Me.cmdReGenInvFile.TabIndex = 47
        Me.cmdReGenInvFile.Text = "重新產生電子發票交易檔"
        Me.cmdReGenInvFile.UseVisualStyleBackColor = False
        '
        'pnlInv01
        '
        Me.pnlInv01.Controls.Add(Me.cmdUpdateCardType)
        Me.pnlInv01.Controls.Add(Me.cmdUpdateBNo)
        Me.pnlInv01.Controls.Add(Me.cmdInvNoAdd)
        Me.pnlInv01.Controls.Add(Me.cmdRemoveInvoice)
        Me.pnlInv01.Controls.Add(Me.cmdUpdateInvNo)
        Me.pnlInv01.Controls.Add(Me.cmdUpdateInvNoMinus)
        Me.pnlInv01.Controls.Add(Me.cmdUpdateInvNoAdd)
        Me.pnlInv01.Controls.Add(Me.cmdUpdateINVremark)
        Me.pnlInv01.Location = New System.Drawing.Point(358, 540)
        Me.pnlInv01.Name = "pnlInv01"
        Me.pnlInv01.Size = New System.Drawing.Size(580, 57)
        Me.pnlInv01.TabIndex = 46
        '
        'cmdUpdateCardType
        '
        Me.cmdUpdateCardType.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdUpdateCardType.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdUpdateCardType.Location = New System.Drawing.Point(440, 3)
        Me.cmdUpdateCardType.Name = "cmdUpdateCardType"
        Me.cmdUpdateCardType.Size = New System.Drawing.Size(67, 52)
        Me.cmdUpdateCardType.TabIndex = 43
        Me.cmdUpdateCardType.Text = "修改卡別"
        Me.cmdUpdateCardType.UseVisualStyleBackColor = False
        '
        'cmdUpdateBNo
        '
        Me.cmdUpdateBNo.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdUpdateBNo.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdUpdateBNo.Location = New System.Drawing.Point(507, 3)
        Me.cmdUpdateBNo.Name = "cmdUpdateBNo"
        Me.cmdUpdateBNo.Size = New System.Drawing.Size(67, 52)
        Me.cmdUpdateBNo.TabIndex = 45
        Me.cmdUpdateBNo.Text = "修改統編"
        Me.cmdUpdateBNo.UseVisualStyleBackColor = False
        '
        'cmdInvNoAdd
        '
        Me.cmdInvNoAdd.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdInvNoAdd.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdInvNoAdd.Location = New System.Drawing.Point(290, 3)
        Me.cmdInvNoAdd.Name = "cmdInvNoAdd"
        Me.cmdInvNoAdd.Size = New System.Drawing.Size(81, 52)
        Me.cmdInvNoAdd.TabIndex = 42
        Me.cmdInvNoAdd.Text = "往下編流水號"
        Me.cmdInvNoAdd.UseVisualStyleBackColor = False
        '
        'cmdRemoveInvoice
        '
        Me.cmdRemoveInvoice.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdRemoveInvoice.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRemoveInvoice.Location = New System.Drawing.Point(1, 3)
        Me.cmdRemoveInvoice.Name = "cmdRemoveInvoice"
        Me.cmdRemoveInvoice.Size = New System.Drawing.Size(69, 52)
        Me.cmdRemoveInvoice.TabIndex = 37
        Me.cmdRemoveInvoice.Text = "刪除發票記錄"
        Me.cmdRemoveInvoice.UseVisualStyleBackColor = False
        '
        'cmdUpdateInvNo
        '
        Me.cmdUpdateInvNo.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdUpdateInvNo.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdUpdateInvNo.Location = New System.Drawing.Point(71, 3)
        Me.cmdUpdateInvNo.Name = "cmdUpdateInvNo"
        Me.cmdUpdateInvNo.Size = New System.Drawing.Size(81, 52)
        Me.cmdUpdateInvNo.TabIndex = 38
        Me.cmdUpdateInvNo.Text = "修改發票號碼"
        Me.cmdUpdateInvNo.UseVisualStyleBackColor = False
        '
        'cmdUpdateInvNoMinus
        '
        Me.cmdUpdateInvNoMinus.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdUpdateInvNoMinus.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdUpdateInvNoMinus.Location = New System.Drawing.Point(153, 3)
        Me.cmdUpdateInvNoMinus.Name = "cmdUpdateInvNoMinus"
        Me.cmdUpdateInvNoMinus.Size = New System.Drawing.Size(67, 52)
        Me.cmdUpdateInvNoMinus.TabIndex = 39
        Me.cmdUpdateInvNoMinus.Text = "號碼 -1"
        Me.cmdUpdateInvNoMinus.UseVisualStyleBackColor = False
        '
        'cmdUpdateInvNoAdd
        '
        Me.cmdUpdateInvNoAdd.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdUpdateInvNoAdd.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdUpdateInvNoAdd.Location = New System.Drawing.Point(221, 3)
        Me.cmdUpdateInvNoAdd.Name = "cmdUpdateInvNoAdd"
        Me.cmdUpdateInvNoAdd.Size = New System.Drawing.Size(68, 52)
        Me.cmdUpdateInvNoAdd.TabIndex = 40
        Me.cmdUpdateInvNoAdd.Text = "號碼 +1"
        Me.cmdUpdateInvNoAdd.UseVisualStyleBackColor = False
        '
        'cmdUpdateINVremark
        '
        Me.cmdUpdateINVremark.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdUpdateINVremark.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdUpdateINVremark.Location = New System.Drawing.Point(371, 3)
        Me.cmdUpdateINVremark.Name = "cmdUpdateINVremark"
        Me.cmdUpdateINVremark.Size = New System.Drawing.Size(69, 52)
        Me.cmdUpdateINVremark.TabIndex = 41
        Me.cmdUpdateINVremark.Text = "修改卡號"
        Me.cmdUpdateINVremark.UseVisualStyleBackColor = False
        '
        'cmdSaveInv
        '
        Me.cmdSaveInv.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdSaveInv.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSaveInv.Location = New System.Drawing.Point(932, 543)
        Me.cmdSaveInv.Name = "cmdSaveInv"
        Me.cmdSaveInv.Size = New System.Drawing.Size(68, 52)
        Me.cmdSaveInv.TabIndex = 44
        Me.cmdSaveInv.Text = "存文字檔"
        Me.cmdSaveInv.UseVisualStyleBackColor = False
        '
        'cmdReDoTxn
        '
        Me.cmdReDoTxn.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdReDoTxn.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdReDoTxn.Location = New System.Drawing.Point(160, 543)
        Me.cmdReDoTxn.Name = "cmdReDoTxn"
        Me.cmdReDoTxn.Size = New System.Drawing.Size(68, 52)
        Me.cmdReDoTxn.TabIndex = 36
        Me.cmdReDoTxn.Text = "作廢重開"
        Me.cmdReDoTxn.UseVisualStyleBackColor = False
        '
        'cmdRePrintInv
        '
        Me.cmdRePrintInv.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdRePrintInv.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRePrintInv.Location = New System.Drawing.Point(92, 543)
        Me.cmdRePrintInv.Name = "cmdRePrintInv"
        Me.cmdRePrintInv.Size = New System.Drawing.Size(67, 52)
        Me.cmdRePrintInv.TabIndex = 35
        Me.cmdRePrintInv.Text = "補印發票"
        Me.cmdRePrintInv.UseVisualStyleBackColor = False
        '
        'cmdUpdate
        '
        Me.cmdUpdate.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdUpdate.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdUpdate.Location = New System.Drawing.Point(229, 543)
        Me.cmdUpdate.Name = "cmdUpdate"
        Me.cmdUpdate.Size = New System.Drawing.Size(111, 52)
        Me.cmdUpdate.TabIndex = 34
        Me.cmdUpdate.Text = "發票作廢(帳單也作廢)"
        Me.cmdUpdate.UseVisualStyleBackColor = False
        '
        'cmdInvDelMark
        '
        Me.cmdInvDelMark.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdInvDelMark.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdInvDelMark.Location = New System.Drawing.Point(10, 543)
        Me.cmdInvDelMark.Name = "cmdInvDelMark"
        Me.cmdInvDelMark.Size = New System.Drawing.Size(81, 52)
        Me.cmdInvDelMark.TabIndex = 33
        Me.cmdInvDelMark.Text = "設定作廢記號"
        Me.cmdInvDelMark.UseVisualStyleBackColor = False
        '
        'fgINV
        '
        Me.fgINV.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fgINV.ExplorerBar = C1.Win.C1FlexGrid.Classic.ExplorerBarSettings.SortShow
        Me.fgINV.ExtendLastCol = True
        Me.fgINV.FixedCols = 0
        Me.fgINV.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgINV.Location = New System.Drawing.Point(7, 7)
        Me.fgINV.Name = "fgINV"
        Me.fgINV.NodeClosedPicture = Nothing
        Me.fgINV.NodeOpenPicture = Nothing
        Me.fgINV.OutlineCol = -1
        Me.fgINV.RowHeightMin = 30
        Me.fgINV.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.ByRow
        Me.fgINV.Size = New System.Drawing.Size(995, 528)
        Me.fgINV.StyleInfo = resources.GetString("fgINV.StyleInfo")
        Me.fgINV.TabIndex = 26
        Me.fgINV.TreeColor = System.Drawing.Color.DarkGray
        Me.fgINV.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'pag7
        '
        Me.pag7.Controls.Add(Me.cmdSaveOrderI)
        Me.pag7.Controls.Add(Me.fg6)
        Me.pag7.Location = New System.Drawing.Point(1, 35)
        Me.pag7.Name = "pag7"
        Me.pag7.Size = New System.Drawing.Size(1008, 600)
        Me.pag7.TabIndex = 6
        Me.pag7.Text = "點單明細"
        '
        'cmdSaveOrderI
        '
        Me.cmdSaveOrderI.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdSaveOrderI.Font = New System.Drawing.Font("Tahoma", 12.25!)
        Me.cmdSaveOrderI.Location = New System.Drawing.Point(797, 553)
        Me.cmdSaveOrderI.Name = "cmdSaveOrderI"
        Me.cmdSaveOrderI.Size = New System.Drawing.Size(92, 44)
        Me.cmdSaveOrderI.TabIndex = 35
        Me.cmdSaveOrderI.Text = "存檔"
        Me.cmdSaveOrderI.UseVisualStyleBackColor = False
        '
        'fg6
        '
        Me.fg6.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fg6.ExplorerBar = C1.Win.C1FlexGrid.Classic.ExplorerBarSettings.SortShow
        Me.fg6.ExtendLastCol = True
        Me.fg6.FixedCols = 0
        Me.fg6.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fg6.Location = New System.Drawing.Point(7, 6)
        Me.fg6.Name = "fg6"
        Me.fg6.NodeClosedPicture = Nothing
        Me.fg6.NodeOpenPicture = Nothing
        Me.fg6.OutlineCol = -1
        Me.fg6.RowHeightMin = 30
        Me.fg6.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.ByRow
        Me.fg6.Size = New System.Drawing.Size(995, 535)
        Me.fg6.StyleInfo = resources.GetString("fg6.StyleInfo")
        Me.fg6.TabIndex = 34
        Me.fg6.TreeColor = System.Drawing.Color.DarkGray
        Me.fg6.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'pag8
        '
        Me.pag8.Controls.Add(Me.cmdQryItem)
        Me.pag8.Controls.Add(Me.fgS1List)
        Me.pag8.Location = New System.Drawing.Point(1, 35)
        Me.pag8.Name = "pag8"
        Me.pag8.Size = New System.Drawing.Size(1008, 600)
        Me.pag8.TabIndex = 7
        Me.pag8.Text = "單品統計"
        '
        'cmdQryItem
        '
        Me.cmdQryItem.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdQryItem.Font = New System.Drawing.Font("Tahoma", 12.25!)
        Me.cmdQryItem.Location = New System.Drawing.Point(790, 237)
        Me.cmdQryItem.Name = "cmdQryItem"
        Me.cmdQryItem.Size = New System.Drawing.Size(123, 55)
        Me.cmdQryItem.TabIndex = 36
        Me.cmdQryItem.Text = "明細查詢"
        Me.cmdQryItem.UseVisualStyleBackColor = False
        '
        'fgS1List
        '
        Me.fgS1List.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fgS1List.ExplorerBar = C1.Win.C1FlexGrid.Classic.ExplorerBarSettings.SortShow
        Me.fgS1List.ExtendLastCol = True
        Me.fgS1List.FixedCols = 0
        Me.fgS1List.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgS1List.Location = New System.Drawing.Point(278, 3)
        Me.fgS1List.Name = "fgS1List"
        Me.fgS1List.NodeClosedPicture = Nothing
        Me.fgS1List.NodeOpenPicture = Nothing
        Me.fgS1List.OutlineCol = -1
        Me.fgS1List.RowHeightMin = 30
        Me.fgS1List.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.ByRow
        Me.fgS1List.Size = New System.Drawing.Size(447, 585)
        Me.fgS1List.StyleInfo = resources.GetString("fgS1List.StyleInfo")
        Me.fgS1List.TabIndex = FG1_CustNo
        Me.fgS1List.TreeColor = System.Drawing.Color.DarkGray
        Me.fgS1List.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'pag9
        '
        Me.pag9.Controls.Add(Me.cmdVoidIPASS)
        Me.pag9.Controls.Add(Me.cmdVoid12CM)
        Me.pag9.Controls.Add(Me.cmdVoidUPay)
        Me.pag9.Controls.Add(Me.cmdVCardTXN82)
        Me.pag9.Controls.Add(Me.cmdVCardTXN85)
        Me.pag9.Controls.Add(Me.cmdVoidLinePay)
        Me.pag9.Controls.Add(Me.cmdVCardTXN)
        Me.pag9.Controls.Add(Me.fgVCardLog)
        Me.pag9.Location = New System.Drawing.Point(1, 35)
        Me.pag9.Name = "pag9"
        Me.pag9.Size = New System.Drawing.Size(1008, 600)
        Me.pag9.TabIndex = 8
        Me.pag9.Text = "VCardLog紀錄"
        '
        'cmdVoidIPASS
        '
        Me.cmdVoidIPASS.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdVoidIPASS.Font = New System.Drawing.Font("Tahoma", 12.25!)
        Me.cmdVoidIPASS.Location = New System.Drawing.Point(240, 547)
        Me.cmdVoidIPASS.Name = "cmdVoidIPASS"
        Me.cmdVoidIPASS.Size = New System.Drawing.Size(98, 46)
        Me.cmdVoidIPASS.TabIndex = 44
        Me.cmdVoidIPASS.Text = "IPASS退款"
        Me.cmdVoidIPASS.UseVisualStyleBackColor = False
        Me.cmdVoidIPASS.Visible = False
        '
        'cmdVoid12CM
        '
        Me.cmdVoid12CM.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdVoid12CM.Font = New System.Drawing.Font("Tahoma", 12.25!)
        Me.cmdVoid12CM.Location = New System.Drawing.Point(803, 547)
        Me.cmdVoid12CM.Name = "cmdVoid12CM"
        Me.cmdVoid12CM.Size = New System.Drawing.Size(113, 46)
        Me.cmdVoid12CM.TabIndex = 43
        Me.cmdVoid12CM.Text = "12CM沖正"
        Me.cmdVoid12CM.UseVisualStyleBackColor = False
        Me.cmdVoid12CM.Visible = False
        '
        'cmdVoidUPay
        '
        Me.cmdVoidUPay.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdVoidUPay.Font = New System.Drawing.Font("Tahoma", 12.25!)
        Me.cmdVoidUPay.Location = New System.Drawing.Point(12, 547)
        Me.cmdVoidUPay.Name = "cmdVoidUPay"
        Me.cmdVoidUPay.Size = New System.Drawing.Size(106, 46)
        Me.cmdVoidUPay.TabIndex = 42
        Me.cmdVoidUPay.Text = "悠遊付退款"
        Me.cmdVoidUPay.UseVisualStyleBackColor = False
        Me.cmdVoidUPay.Visible = False
        '
        'cmdVCardTXN82
        '
        Me.cmdVCardTXN82.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdVCardTXN82.Font = New System.Drawing.Font("新細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdVCardTXN82.Location = New System.Drawing.Point(460, 547)
        Me.cmdVCardTXN82.Name = "cmdVCardTXN82"
        Me.cmdVCardTXN82.Size = New System.Drawing.Size(121, 46)
        Me.cmdVCardTXN82.TabIndex = 41
        Me.cmdVCardTXN82.Text = "儲值卡付款退貨"
        Me.cmdVCardTXN82.UseVisualStyleBackColor = False
        Me.cmdVCardTXN82.Visible = False
        '
        'cmdVCardTXN85
        '
        Me.cmdVCardTXN85.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdVCardTXN85.Font = New System.Drawing.Font("新細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdVCardTXN85.Location = New System.Drawing.Point(344, 547)
        Me.cmdVCardTXN85.Name = "cmdVCardTXN85"
        Me.cmdVCardTXN85.Size = New System.Drawing.Size(110, 46)
        Me.cmdVCardTXN85.TabIndex = 40
        Me.cmdVCardTXN85.Text = "當日加值沖正"
        Me.cmdVCardTXN85.UseVisualStyleBackColor = False
        Me.cmdVCardTXN85.Visible = False
        '
        'cmdVoidLinePay
        '
        Me.cmdVoidLinePay.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdVoidLinePay.Font = New System.Drawing.Font("Tahoma", 12.25!)
        Me.cmdVoidLinePay.Location = New System.Drawing.Point(124, 547)
        Me.cmdVoidLinePay.Name = "cmdVoidLinePay"
        Me.cmdVoidLinePay.Size = New System.Drawing.Size(110, 46)
        Me.cmdVoidLinePay.TabIndex = 39
        Me.cmdVoidLinePay.Text = "LinePay退款"
        Me.cmdVoidLinePay.UseVisualStyleBackColor = False
        Me.cmdVoidLinePay.Visible = False
        '
        'cmdVCardTXN
        '
        Me.cmdVCardTXN.BackColor = System.Drawing.SystemColors.ActiveBorder
        Me.cmdVCardTXN.Font = New System.Drawing.Font("Tahoma", 12.25!)
        Me.cmdVCardTXN.Location = New System.Drawing.Point(922, 547)
        Me.cmdVCardTXN.Name = "cmdVCardTXN"
        Me.cmdVCardTXN.Size = New System.Drawing.Size(78, 46)
        Me.cmdVCardTXN.TabIndex = 37
        Me.cmdVCardTXN.Text = "沖正"
        Me.cmdVCardTXN.UseVisualStyleBackColor = False
        '
        'fgVCardLog
        '
        Me.fgVCardLog.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fgVCardLog.ExplorerBar = C1.Win.C1FlexGrid.Classic.ExplorerBarSettings.SortShow
        Me.fgVCardLog.ExtendLastCol = True
        Me.fgVCardLog.FixedCols = 0
        Me.fgVCardLog.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgVCardLog.Location = New System.Drawing.Point(7, 6)
        Me.fgVCardLog.Name = "fgVCardLog"
        Me.fgVCardLog.NodeClosedPicture = Nothing
        Me.fgVCardLog.NodeOpenPicture = Nothing
        Me.fgVCardLog.OutlineCol = -1
        Me.fgVCardLog.RowHeightMin = 30
        Me.fgVCardLog.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.ByRow
        Me.fgVCardLog.Size = New System.Drawing.Size(995, 535)
        Me.fgVCardLog.StyleInfo = resources.GetString("fgVCardLog.StyleInfo")
        Me.fgVCardLog.TabIndex = 36
        Me.fgVCardLog.TreeColor = System.Drawing.Color.DarkGray
        Me.fgVCardLog.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'C1SizerLight1
        '
        Me.C1SizerLight1.ResizeFonts = False
        Me.C1SizerLight1.SetAutoResize(Me, True)
        '
        'fmAP220
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(1016, 722)
        Me.Controls.Add(Me.pnlBottom)
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.pnlTop)
        Me.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MinimizeBox = False
        Me.Name = "fmAP220"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "fmMain"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlTop.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        CType(Me.TabPage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage.ResumeLayout(False)
        Me.pag1.ResumeLayout(False)
        Me.pnlCalendar.ResumeLayout(False)
        Me.pnlCalendar.PerformLayout()
        Me.pnlDateSet.ResumeLayout(False)
        Me.pnlDateSet.PerformLayout()
        Me.pag2.ResumeLayout(False)
        CType(Me.fg1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pag3.ResumeLayout(False)
        CType(Me.fg2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pag4.ResumeLayout(False)
        CType(Me.fg3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pag5.ResumeLayout(False)
        CType(Me.fg4, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pag6.ResumeLayout(False)
        Me.pnlInvEButton.ResumeLayout(False)
        Me.pnlInv01.ResumeLayout(False)
        CType(Me.fgINV, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pag7.ResumeLayout(False)
        CType(Me.fg6, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pag8.ResumeLayout(False)
        CType(Me.fgS1List, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pag9.ResumeLayout(False)
        CType(Me.fgVCardLog, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
