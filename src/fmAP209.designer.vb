Imports C1.Win.C1FlexGrid
Imports C1.Win.C1Command

Partial Class fmAP209
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fmAP209))
        Me.pnlBottom = New System.Windows.Forms.Panel
        Me.lblMsg = New System.Windows.Forms.Label
        Me.lblMode = New System.Windows.Forms.Label
        Me.cmdExit = New System.Windows.Forms.Button
        Me.pnlTop = New System.Windows.Forms.Panel
        Me.lblDate = New System.Windows.Forms.Label
        Me.lblProgID = New System.Windows.Forms.Label
        Me.lblTitle = New System.Windows.Forms.Label
        Me.pnlMain = New System.Windows.Forms.Panel
        Me.tabPage = New C1.Win.C1Command.C1DockingTab
        Me.pag0 = New C1.Win.C1Command.C1DockingTabPage
        Me.chkAutoNewOPdate = New System.Windows.Forms.CheckBox
        Me.pnlOption = New System.Windows.Forms.Panel
        Me.chkTM88form = New System.Windows.Forms.CheckBox
        Me.fgDWCode = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
        Me.cmdExec = New System.Windows.Forms.Button
        Me.fraCalcWeekDayNS = New System.Windows.Forms.GroupBox
        Me.optHolidayNext = New System.Windows.Forms.RadioButton
        Me.optWeekDayNext = New System.Windows.Forms.RadioButton
        Me.txtOrderHCount = New System.Windows.Forms.TextBox
        Me.lbl03 = New System.Windows.Forms.Label
        Me.txtOCheckCount = New System.Windows.Forms.TextBox
        Me.lbl02 = New System.Windows.Forms.Label
        Me.txtOpDate = New System.Windows.Forms.TextBox
        Me.lbl01 = New System.Windows.Forms.Label
        Me.pag1 = New C1.Win.C1Command.C1DockingTabPage
        Me.fg2 = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
        Me.pnlParam = New System.Windows.Forms.Panel
        Me.chkHolidayCheck = New System.Windows.Forms.CheckBox
        Me.fgCust = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
        Me.fg0 = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
        Me.pag2 = New C1.Win.C1Command.C1DockingTabPage
        Me.txtCount9 = New System.Windows.Forms.TextBox
        Me.cmdCount9 = New System.Windows.Forms.Button
        Me.txtAmt8 = New System.Windows.Forms.TextBox
        Me.txtCount8 = New System.Windows.Forms.TextBox
        Me.cmdCount8 = New System.Windows.Forms.Button
        Me.txtAmt7 = New System.Windows.Forms.TextBox
        Me.txtCount7 = New System.Windows.Forms.TextBox
        Me.cmdCount7 = New System.Windows.Forms.Button
        Me.txtAmt6 = New System.Windows.Forms.TextBox
        Me.txtCount6 = New System.Windows.Forms.TextBox
        Me.cmdCount6 = New System.Windows.Forms.Button
        Me.txtAmt5 = New System.Windows.Forms.TextBox
        Me.txtCount5 = New System.Windows.Forms.TextBox
        Me.cmdCount5 = New System.Windows.Forms.Button
        Me.txtAmt4 = New System.Windows.Forms.TextBox
        Me.txtCount4 = New System.Windows.Forms.TextBox
        Me.cmdCount4 = New System.Windows.Forms.Button
        Me.txtAmt3 = New System.Windows.Forms.TextBox
        Me.txtCount3 = New System.Windows.Forms.TextBox
        Me.cmdCount3 = New System.Windows.Forms.Button
        Me.txtAmt2 = New System.Windows.Forms.TextBox
        Me.txtCount2 = New System.Windows.Forms.TextBox
        Me.cmdCount2 = New System.Windows.Forms.Button
        Me.txtAmt1 = New System.Windows.Forms.TextBox
        Me.txtCount1 = New System.Windows.Forms.TextBox
        Me.cmdCount1 = New System.Windows.Forms.Button
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtAmt = New System.Windows.Forms.TextBox
        Me.txtCount = New System.Windows.Forms.TextBox
        Me.cmdCount = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtCashTotal = New System.Windows.Forms.TextBox
        Me.cmdCashList = New System.Windows.Forms.Button
        Me.C1SizerLight1 = New C1.Win.C1Sizer.C1SizerLight(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.pnlBottom.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        CType(Me.tabPage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabPage.SuspendLayout()
        Me.pag0.SuspendLayout()
        Me.pnlOption.SuspendLayout()
        CType(Me.fgDWCode, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraCalcWeekDayNS.SuspendLayout()
        Me.pag1.SuspendLayout()
        CType(Me.fg2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlParam.SuspendLayout()
        CType(Me.fgCust, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fg0, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pag2.SuspendLayout()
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
        Me.pnlBottom.Location = New System.Drawing.Point(0, 531)
        Me.pnlBottom.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(797, 41)
        Me.pnlBottom.TabIndex = 1
        '
        'lblMsg
        '
        Me.lblMsg.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblMsg.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblMsg.Font = New System.Drawing.Font("新細明體", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.lblMsg.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMsg.Location = New System.Drawing.Point(200, 3)
        Me.lblMsg.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(400, 35)
        Me.lblMsg.TabIndex = 12
        Me.lblMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblMode
        '
        Me.lblMode.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.lblMode.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMode.Location = New System.Drawing.Point(9, 9)
        Me.lblMode.Name = "lblMode"
        Me.lblMode.Size = New System.Drawing.Size(146, 26)
        Me.lblMode.TabIndex = 11
        Me.lblMode.Text = "lblMode"
        Me.lblMode.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmdExit
        '
        Me.cmdExit.AccessibleRole = System.Windows.Forms.AccessibleRole.None
        Me.cmdExit.Location = New System.Drawing.Point(680, 1)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(108, 35)
        Me.cmdExit.TabIndex = 10
        Me.cmdExit.TabStop = False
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
        Me.pnlTop.Size = New System.Drawing.Size(797, 40)
        Me.pnlTop.TabIndex = 2
        '
        'lblDate
        '
        Me.lblDate.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.lblDate.Font = New System.Drawing.Font("Times New Roman", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDate.Location = New System.Drawing.Point(643, 6)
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
        Me.lblProgID.Location = New System.Drawing.Point(28, 6)
        Me.lblProgID.Name = "lblProgID"
        Me.lblProgID.Size = New System.Drawing.Size(91, 26)
        Me.lblProgID.TabIndex = 1
        Me.lblProgID.Text = "AP209"
        Me.lblProgID.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTitle
        '
        Me.lblTitle.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblTitle.Font = New System.Drawing.Font("新細明體", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.lblTitle.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTitle.Location = New System.Drawing.Point(247, 3)
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(300, 35)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "日結作業"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlMain
        '
        Me.pnlMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.pnlMain.Controls.Add(Me.tabPage)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(0, 40)
        Me.pnlMain.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(797, 532)
        Me.pnlMain.TabIndex = 3
        '
        'tabPage
        '
        Me.tabPage.Controls.Add(Me.pag0)
        Me.tabPage.Controls.Add(Me.pag1)
        Me.tabPage.Controls.Add(Me.pag2)
        Me.tabPage.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tabPage.ItemSize = New System.Drawing.Size(120, 36)
        Me.tabPage.Location = New System.Drawing.Point(3, 3)
        Me.tabPage.Name = "tabPage"
        Me.tabPage.Size = New System.Drawing.Size(787, 490)
        Me.tabPage.TabIndex = 4
        Me.tabPage.TabsSpacing = 1
        Me.tabPage.TabStyle = CType(4, C1.Win.C1Command.TabStyleEnum)
        Me.tabPage.VisualStyleBase = CType(11, C1.Win.C1Command.VisualStyle)
        '
        'pag0
        '
        Me.pag0.Controls.Add(Me.chkAutoNewOPdate)
        Me.pag0.Controls.Add(Me.pnlOption)
        Me.pag0.Controls.Add(Me.fgDWCode)
        Me.pag0.Controls.Add(Me.cmdExec)
        Me.pag0.Controls.Add(Me.fraCalcWeekDayNS)
        Me.pag0.Controls.Add(Me.txtOrderHCount)
        Me.pag0.Controls.Add(Me.lbl03)
        Me.pag0.Controls.Add(Me.txtOCheckCount)
        Me.pag0.Controls.Add(Me.lbl02)
        Me.pag0.Controls.Add(Me.txtOpDate)
        Me.pag0.Controls.Add(Me.lbl01)
        Me.pag0.Location = New System.Drawing.Point(1, 39)
        Me.pag0.Name = "pag0"
        Me.pag0.Size = New System.Drawing.Size(785, 450)
        Me.pag0.TabIndex = 0
        Me.pag0.Text = "作業"
        '
        'chkAutoNewOPdate
        '
        Me.chkAutoNewOPdate.AutoSize = True
        Me.chkAutoNewOPdate.Checked = True
        Me.chkAutoNewOPdate.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAutoNewOPdate.Font = New System.Drawing.Font("新細明體", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.chkAutoNewOPdate.Location = New System.Drawing.Point(70, 194)
        Me.chkAutoNewOPdate.Name = "chkAutoNewOPdate"
        Me.chkAutoNewOPdate.Size = New System.Drawing.Size(161, 23)
        Me.chkAutoNewOPdate.TabIndex = 29
        Me.chkAutoNewOPdate.Text = "自動切換營業日"
        Me.chkAutoNewOPdate.UseVisualStyleBackColor = True
        '
        'pnlOption
        '
        Me.pnlOption.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlOption.Controls.Add(Me.chkTM88form)
        Me.pnlOption.Location = New System.Drawing.Point(70, 239)
        Me.pnlOption.Name = "pnlOption"
        Me.pnlOption.Size = New System.Drawing.Size(209, 88)
        Me.pnlOption.TabIndex = 38
        '
        'chkTM88form
        '
        Me.chkTM88form.AutoSize = True
        Me.chkTM88form.Font = New System.Drawing.Font("新細明體", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.chkTM88form.Location = New System.Drawing.Point(18, 33)
        Me.chkTM88form.Name = "chkTM88form"
        Me.chkTM88form.Size = New System.Drawing.Size(154, 23)
        Me.chkTM88form.TabIndex = 30
        Me.chkTM88form.Text = "8cm格式日報表"
        Me.chkTM88form.UseVisualStyleBackColor = True
        '
        'fgDWCode
        '
        Me.fgDWCode.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fgDWCode.ExtendLastCol = True
        Me.fgDWCode.FixedCols = 0
        Me.fgDWCode.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgDWCode.Location = New System.Drawing.Point(518, 194)
        Me.fgDWCode.Name = "fgDWCode"
        Me.fgDWCode.NodeClosedPicture = Nothing
        Me.fgDWCode.NodeOpenPicture = Nothing
        Me.fgDWCode.OutlineCol = -1
        Me.fgDWCode.RowHeightMin = 30
        Me.fgDWCode.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.fgDWCode.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
        Me.fgDWCode.Size = New System.Drawing.Size(230, 219)
        Me.fgDWCode.StyleInfo = resources.GetString("fgDWCode.StyleInfo")
        Me.fgDWCode.TabIndex = 37
        Me.fgDWCode.TreeColor = System.Drawing.Color.DarkGray
        Me.fgDWCode.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'cmdExec
        '
        Me.cmdExec.Location = New System.Drawing.Point(425, 84)
        Me.cmdExec.Name = "cmdExec"
        Me.cmdExec.Size = New System.Drawing.Size(118, 77)
        Me.cmdExec.TabIndex = 36
        Me.cmdExec.Text = "確定"
        Me.cmdExec.UseVisualStyleBackColor = True
        '
        'fraCalcWeekDayNS
        '
        Me.fraCalcWeekDayNS.Controls.Add(Me.optHolidayNext)
        Me.fraCalcWeekDayNS.Controls.Add(Me.optWeekDayNext)
        Me.fraCalcWeekDayNS.Location = New System.Drawing.Point(18, 345)
        Me.fraCalcWeekDayNS.Name = "fraCalcWeekDayNS"
        Me.fraCalcWeekDayNS.Size = New System.Drawing.Size(465, 68)
        Me.fraCalcWeekDayNS.TabIndex = 35
        Me.fraCalcWeekDayNS.TabStop = False
        Me.fraCalcWeekDayNS.Visible = False
        '
        'optHolidayNext
        '
        Me.optHolidayNext.AutoSize = True
        Me.optHolidayNext.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optHolidayNext.Location = New System.Drawing.Point(229, 29)
        Me.optHolidayNext.Name = "optHolidayNext"
        Me.optHolidayNext.Size = New System.Drawing.Size(208, 26)
        Me.optHolidayNext.TabIndex = 1
        Me.optHolidayNext.TabStop = True
        Me.optHolidayNext.Text = "明天假日要收服務費"
        Me.optHolidayNext.UseVisualStyleBackColor = True
        '
        'optWeekDayNext
        '
        Me.optWeekDayNext.AutoSize = True
        Me.optWeekDayNext.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optWeekDayNext.Location = New System.Drawing.Point(20, 29)
        Me.optWeekDayNext.Name = "optWeekDayNext"
        Me.optWeekDayNext.Size = New System.Drawing.Size(168, 26)
        Me.optWeekDayNext.TabIndex = 0
        Me.optWeekDayNext.TabStop = True
        Me.optWeekDayNext.Text = "明天不收服務費"
        Me.optWeekDayNext.UseVisualStyleBackColor = True
        '
        'txtOrderHCount
        '
        Me.txtOrderHCount.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtOrderHCount.Location = New System.Drawing.Point(246, 131)
        Me.txtOrderHCount.Name = "txtOrderHCount"
        Me.txtOrderHCount.ReadOnly = True
        Me.txtOrderHCount.Size = New System.Drawing.Size(103, 30)
        Me.txtOrderHCount.TabIndex = 34
        Me.txtOrderHCount.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl03
        '
        Me.lbl03.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lbl03.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl03.Location = New System.Drawing.Point(70, 131)
        Me.lbl03.Name = "lbl03"
        Me.lbl03.Size = New System.Drawing.Size(179, 30)
        Me.lbl03.TabIndex = 33
        Me.lbl03.Text = "未結帳點單筆數:"
        Me.lbl03.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtOCheckCount
        '
        Me.txtOCheckCount.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtOCheckCount.Location = New System.Drawing.Point(246, 89)
        Me.txtOCheckCount.Name = "txtOCheckCount"
        Me.txtOCheckCount.ReadOnly = True
        Me.txtOCheckCount.Size = New System.Drawing.Size(103, 30)
        Me.txtOCheckCount.TabIndex = 32
        Me.txtOCheckCount.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lbl02
        '
        Me.lbl02.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lbl02.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl02.Location = New System.Drawing.Point(70, 89)
        Me.lbl02.Name = "lbl02"
        Me.lbl02.Size = New System.Drawing.Size(179, 30)
        Me.lbl02.TabIndex = 31
        Me.lbl02.Text = "待日結帳單筆數:"
        Me.lbl02.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtOpDate
        '
        Me.txtOpDate.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtOpDate.Location = New System.Drawing.Point(169, 47)
        Me.txtOpDate.Name = "txtOpDate"
        Me.txtOpDate.ReadOnly = True
        Me.txtOpDate.Size = New System.Drawing.Size(135, 30)
        Me.txtOpDate.TabIndex = 28
        '
        'lbl01
        '
        Me.lbl01.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lbl01.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl01.Location = New System.Drawing.Point(70, 47)
        Me.lbl01.Name = "lbl01"
        Me.lbl01.Size = New System.Drawing.Size(103, 30)
        Me.lbl01.TabIndex = 27
        Me.lbl01.Text = "營業日期:"
        Me.lbl01.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pag1
        '
        Me.pag1.Controls.Add(Me.fg2)
        Me.pag1.Controls.Add(Me.pnlParam)
        Me.pag1.Controls.Add(Me.fgCust)
        Me.pag1.Controls.Add(Me.fg0)
        Me.pag1.Location = New System.Drawing.Point(1, 39)
        Me.pag1.Name = "pag1"
        Me.pag1.Size = New System.Drawing.Size(785, 450)
        Me.pag1.TabIndex = 1
        Me.pag1.Text = "設定"
        '
        'fg2
        '
        Me.fg2.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fg2.ExtendLastCol = True
        Me.fg2.FixedCols = 0
        Me.fg2.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fg2.Location = New System.Drawing.Point(288, 302)
        Me.fg2.Name = "fg2"
        Me.fg2.NodeClosedPicture = Nothing
        Me.fg2.NodeOpenPicture = Nothing
        Me.fg2.OutlineCol = -1
        Me.fg2.RowHeightMin = 30
        Me.fg2.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
        Me.fg2.Size = New System.Drawing.Size(309, 183)
        Me.fg2.StyleInfo = resources.GetString("fg2.StyleInfo")
        Me.fg2.TabIndex = 39
        Me.fg2.TreeColor = System.Drawing.Color.DarkGray
        Me.fg2.Visible = False
        Me.fg2.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'pnlParam
        '
        Me.pnlParam.Controls.Add(Me.chkHolidayCheck)
        Me.pnlParam.Location = New System.Drawing.Point(19, 23)
        Me.pnlParam.Name = "pnlParam"
        Me.pnlParam.Size = New System.Drawing.Size(349, 153)
        Me.pnlParam.TabIndex = 38
        '
        'chkHolidayCheck
        '
        Me.chkHolidayCheck.AutoSize = True
        Me.chkHolidayCheck.Location = New System.Drawing.Point(29, 114)
        Me.chkHolidayCheck.Name = "chkHolidayCheck"
        Me.chkHolidayCheck.Size = New System.Drawing.Size(238, 27)
        Me.chkHolidayCheck.TabIndex = 35
        Me.chkHolidayCheck.Text = "檢查平日不收服務費參數"
        Me.chkHolidayCheck.UseVisualStyleBackColor = True
        Me.chkHolidayCheck.Visible = False
        '
        'fgCust
        '
        Me.fgCust.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fgCust.ExtendLastCol = True
        Me.fgCust.FixedCols = 0
        Me.fgCust.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgCust.Location = New System.Drawing.Point(432, 244)
        Me.fgCust.Name = "fgCust"
        Me.fgCust.NodeClosedPicture = Nothing
        Me.fgCust.NodeOpenPicture = Nothing
        Me.fgCust.OutlineCol = -1
        Me.fgCust.RowHeightMin = 30
        Me.fgCust.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
        Me.fgCust.Size = New System.Drawing.Size(309, 183)
        Me.fgCust.StyleInfo = resources.GetString("fgCust.StyleInfo")
        Me.fgCust.TabIndex = 37
        Me.fgCust.TreeColor = System.Drawing.Color.DarkGray
        Me.fgCust.Visible = False
        Me.fgCust.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'fg0
        '
        Me.fg0.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fg0.ExtendLastCol = True
        Me.fg0.FixedCols = 0
        Me.fg0.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fg0.Location = New System.Drawing.Point(19, 244)
        Me.fg0.Name = "fg0"
        Me.fg0.NodeClosedPicture = Nothing
        Me.fg0.NodeOpenPicture = Nothing
        Me.fg0.OutlineCol = -1
        Me.fg0.RowHeightMin = 30
        Me.fg0.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
        Me.fg0.Size = New System.Drawing.Size(311, 154)
        Me.fg0.StyleInfo = resources.GetString("fg0.StyleInfo")
        Me.fg0.TabIndex = 36
        Me.fg0.TreeColor = System.Drawing.Color.DarkGray
        Me.fg0.Visible = False
        Me.fg0.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'pag2
        '
        Me.pag2.Controls.Add(Me.txtCount9)
        Me.pag2.Controls.Add(Me.cmdCount9)
        Me.pag2.Controls.Add(Me.txtAmt8)
        Me.pag2.Controls.Add(Me.txtCount8)
        Me.pag2.Controls.Add(Me.cmdCount8)
        Me.pag2.Controls.Add(Me.txtAmt7)
        Me.pag2.Controls.Add(Me.txtCount7)
        Me.pag2.Controls.Add(Me.cmdCount7)
        Me.pag2.Controls.Add(Me.txtAmt6)
        Me.pag2.Controls.Add(Me.txtCount6)
        Me.pag2.Controls.Add(Me.cmdCount6)
        Me.pag2.Controls.Add(Me.txtAmt5)
        Me.pag2.Controls.Add(Me.txtCount5)
        Me.pag2.Controls.Add(Me.cmdCount5)
        Me.pag2.Controls.Add(Me.txtAmt4)
        Me.pag2.Controls.Add(Me.txtCount4)
        Me.pag2.Controls.Add(Me.cmdCount4)
        Me.pag2.Controls.Add(Me.txtAmt3)
        Me.pag2.Controls.Add(Me.txtCount3)
        Me.pag2.Controls.Add(Me.cmdCount3)
        Me.pag2.Controls.Add(Me.txtAmt2)
        Me.pag2.Controls.Add(Me.txtCount2)
        Me.pag2.Controls.Add(Me.cmdCount2)
        Me.pag2.Controls.Add(Me.txtAmt1)
        Me.pag2.Controls.Add(Me.txtCount1)
        Me.pag2.Controls.Add(Me.cmdCount1)
        Me.pag2.Controls.Add(Me.Label4)
        Me.pag2.Controls.Add(Me.Label3)
        Me.pag2.Controls.Add(Me.txtAmt)
        Me.pag2.Controls.Add(Me.txtCount)
        Me.pag2.Controls.Add(Me.cmdCount)
        Me.pag2.Controls.Add(Me.Label2)
        Me.pag2.Controls.Add(Me.txtCashTotal)
        Me.pag2.Controls.Add(Me.cmdCashList)
        Me.pag2.Location = New System.Drawing.Point(1, 39)
        Me.pag2.Name = "pag2"
        Me.pag2.Size = New System.Drawing.Size(785, 450)
        Me.pag2.TabIndex = 2
        Me.pag2.Text = "點鈔作業"
        '
        'txtCount9
        '
        Me.txtCount9.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtCount9.Location = New System.Drawing.Point(231, 375)
        Me.txtCount9.Name = "txtCount9"
        Me.txtCount9.ReadOnly = True
        Me.txtCount9.Size = New System.Drawing.Size(51, 30)
        Me.txtCount9.TabIndex = 121
        '
        'cmdCount9
        '
        Me.cmdCount9.Location = New System.Drawing.Point(118, 370)
        Me.cmdCount9.Name = "cmdCount9"
        Me.cmdCount9.Size = New System.Drawing.Size(112, 36)
        Me.cmdCount9.TabIndex = 120
        Me.cmdCount9.Text = "1元"
        Me.cmdCount9.UseVisualStyleBackColor = True
        '
        'txtAmt8
        '
        Me.txtAmt8.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtAmt8.Location = New System.Drawing.Point(287, 339)
        Me.txtAmt8.Name = "txtAmt8"
        Me.txtAmt8.ReadOnly = True
        Me.txtAmt8.Size = New System.Drawing.Size(85, 30)
        Me.txtAmt8.TabIndex = 119
        '
        'txtCount8
        '
        Me.txtCount8.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtCount8.Location = New System.Drawing.Point(231, 339)
        Me.txtCount8.Name = "txtCount8"
        Me.txtCount8.ReadOnly = True
        Me.txtCount8.Size = New System.Drawing.Size(51, 30)
        Me.txtCount8.TabIndex = 118
        '
        'cmdCount8
        '
        Me.cmdCount8.Location = New System.Drawing.Point(118, 334)
        Me.cmdCount8.Name = "cmdCount8"
        Me.cmdCount8.Size = New System.Drawing.Size(112, 36)
        Me.cmdCount8.TabIndex = 117
        Me.cmdCount8.Text = "5元"
        Me.cmdCount8.UseVisualStyleBackColor = True
        '
        'txtAmt7
        '
        Me.txtAmt7.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtAmt7.Location = New System.Drawing.Point(287, 303)
        Me.txtAmt7.Name = "txtAmt7"
        Me.txtAmt7.ReadOnly = True
        Me.txtAmt7.Size = New System.Drawing.Size(85, 30)
        Me.txtAmt7.TabIndex = 116
        '
        'txtCount7
        '
        Me.txtCount7.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtCount7.Location = New System.Drawing.Point(231, 303)
        Me.txtCount7.Name = "txtCount7"
        Me.txtCount7.ReadOnly = True
        Me.txtCount7.Size = New System.Drawing.Size(51, 30)
        Me.txtCount7.TabIndex = 115
        '
        'cmdCount7
        '
        Me.cmdCount7.Location = New System.Drawing.Point(118, 298)
        Me.cmdCount7.Name = "cmdCount7"
        Me.cmdCount7.Size = New System.Drawing.Size(112, 36)
        Me.cmdCount7.TabIndex = 114
        Me.cmdCount7.Text = "10元"
        Me.cmdCount7.UseVisualStyleBackColor = True
        '
        'txtAmt6
        '
        Me.txtAmt6.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtAmt6.Location = New System.Drawing.Point(287, 267)
        Me.txtAmt6.Name = "txtAmt6"
        Me.txtAmt6.ReadOnly = True
        Me.txtAmt6.Size = New System.Drawing.Size(85, 30)
        Me.txtAmt6.TabIndex = 113
        '
        'txtCount6
        '
        Me.txtCount6.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtCount6.Location = New System.Drawing.Point(231, 267)
        Me.txtCount6.Name = "txtCount6"
        Me.txtCount6.ReadOnly = True
        Me.txtCount6.Size = New System.Drawing.Size(51, 30)
        Me.txtCount6.TabIndex = 112
        '
        'cmdCount6
        '
        Me.cmdCount6.Location = New System.Drawing.Point(118, 262)
        Me.cmdCount6.Name = "cmdCount6"
        Me.cmdCount6.Size = New System.Drawing.Size(112, 36)
        Me.cmdCount6.TabIndex = 111
        Me.cmdCount6.Text = "20元"
        Me.cmdCount6.UseVisualStyleBackColor = True
        '
        'txtAmt5
        '
        Me.txtAmt5.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtAmt5.Location = New System.Drawing.Point(287, 231)
        Me.txtAmt5.Name = "txtAmt5"
        Me.txtAmt5.ReadOnly = True
        Me.txtAmt5.Size = New System.Drawing.Size(85, 30)
        Me.txtAmt5.TabIndex = 110
        '
        'txtCount5
        '
        Me.txtCount5.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtCount5.Location = New System.Drawing.Point(231, 231)
        Me.txtCount5.Name = "txtCount5"
        Me.txtCount5.ReadOnly = True
        Me.txtCount5.Size = New System.Drawing.Size(51, 30)
        Me.txtCount5.TabIndex = 109
        '
        'cmdCount5
        '
        Me.cmdCount5.Location = New System.Drawing.Point(118, 226)
        Me.cmdCount5.Name = "cmdCount5"
        Me.cmdCount5.Size = New System.Drawing.Size(112, 36)
        Me.cmdCount5.TabIndex = 108
        Me.cmdCount5.Text = "50元"
        Me.cmdCount5.UseVisualStyleBackColor = True
        '
        'txtAmt4
        '
        Me.txtAmt4.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtAmt4.Location = New System.Drawing.Point(287, 195)
        Me.txtAmt4.Name = "txtAmt4"
        Me.txtAmt4.ReadOnly = True
        Me.txtAmt4.Size = New System.Drawing.Size(85, 30)
        Me.txtAmt4.TabIndex = 107
        '
        'txtCount4
        '
        Me.txtCount4.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtCount4.Location = New System.Drawing.Point(231, 195)
        Me.txtCount4.Name = "txtCount4"
        Me.txtCount4.ReadOnly = True
        Me.txtCount4.Size = New System.Drawing.Size(51, 30)
        Me.txtCount4.TabIndex = 106
        '
        'cmdCount4
        '
        Me.cmdCount4.Location = New System.Drawing.Point(118, 190)
        Me.cmdCount4.Name = "cmdCount4"
        Me.cmdCount4.Size = New System.Drawing.Size(112, 36)
        Me.cmdCount4.TabIndex = 105
        Me.cmdCount4.Text = "100元"
        Me.cmdCount4.UseVisualStyleBackColor = True
        '
        'txtAmt3
        '
        Me.txtAmt3.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtAmt3.Location = New System.Drawing.Point(287, 159)
        Me.txtAmt3.Name = "txtAmt3"
        Me.txtAmt3.ReadOnly = True
        Me.txtAmt3.Size = New System.Drawing.Size(85, 30)
        Me.txtAmt3.TabIndex = 104
        '
        'txtCount3
        '
        Me.txtCount3.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtCount3.Location = New System.Drawing.Point(231, 159)
        Me.txtCount3.Name = "txtCount3"
        Me.txtCount3.ReadOnly = True
        Me.txtCount3.Size = New System.Drawing.Size(51, 30)
        Me.txtCount3.TabIndex = 103
        '
        'cmdCount3
        '
        Me.cmdCount3.Location = New System.Drawing.Point(118, 154)
        Me.cmdCount3.Name = "cmdCount3"
        Me.cmdCount3.Size = New System.Drawing.Size(112, 36)
        Me.cmdCount3.TabIndex = 102
        Me.cmdCount3.Text = "200元"
        Me.cmdCount3.UseVisualStyleBackColor = True
        '
        'txtAmt2
        '
        Me.txtAmt2.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtAmt2.Location = New System.Drawing.Point(287, 123)
        Me.txtAmt2.Name = "txtAmt2"
        Me.txtAmt2.ReadOnly = True
        Me.txtAmt2.Size = New System.Drawing.Size(85, 30)
        Me.txtAmt2.TabIndex = 101
        '
        'txtCount2
        '
        Me.txtCount2.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtCount2.Location = New System.Drawing.Point(231, 123)
        Me.txtCount2.Name = "txtCount2"
        Me.txtCount2.ReadOnly = True
        Me.txtCount2.Size = New System.Drawing.Size(51, 30)
        Me.txtCount2.TabIndex = 100
        '
        'cmdCount2
        '
        Me.cmdCount2.Location = New System.Drawing.Point(118, 118)
        Me.cmdCount2.Name = "cmdCount2"
        Me.cmdCount2.Size = New System.Drawing.Size(112, 36)
        Me.cmdCount2.TabIndex = 99
        Me.cmdCount2.Text = "500元"
        Me.cmdCount2.UseVisualStyleBackColor = True
        '
        'txtAmt1
        '
        Me.txtAmt1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtAmt1.Location = New System.Drawing.Point(287, 87)
        Me.txtAmt1.Name = "txtAmt1"
        Me.txtAmt1.ReadOnly = True
        Me.txtAmt1.Size = New System.Drawing.Size(85, 30)
        Me.txtAmt1.TabIndex = 98
        '
        'txtCount1
        '
        Me.txtCount1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtCount1.Location = New System.Drawing.Point(231, 87)
        Me.txtCount1.Name = "txtCount1"
        Me.txtCount1.ReadOnly = True
        Me.txtCount1.Size = New System.Drawing.Size(51, 30)
        Me.txtCount1.TabIndex = 97
        '
        'cmdCount1
        '
        Me.cmdCount1.Location = New System.Drawing.Point(118, 82)
        Me.cmdCount1.Name = "cmdCount1"
        Me.cmdCount1.Size = New System.Drawing.Size(112, 36)
        Me.cmdCount1.TabIndex = 96
        Me.cmdCount1.Text = "1000元"
        Me.cmdCount1.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(287, 25)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(86, 23)
        Me.Label4.TabIndex = 95
        Me.Label4.Text = "金額小計"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(233, 25)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(48, 23)
        Me.Label3.TabIndex = 94
        Me.Label3.Text = "數量"
        '
        'txtAmt
        '
        Me.txtAmt.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtAmt.Location = New System.Drawing.Point(287, 51)
        Me.txtAmt.Name = "txtAmt"
        Me.txtAmt.ReadOnly = True
        Me.txtAmt.Size = New System.Drawing.Size(85, 30)
        Me.txtAmt.TabIndex = 93
        '
        'txtCount
        '
        Me.txtCount.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtCount.Location = New System.Drawing.Point(231, 51)
        Me.txtCount.Name = "txtCount"
        Me.txtCount.ReadOnly = True
        Me.txtCount.Size = New System.Drawing.Size(51, 30)
        Me.txtCount.TabIndex = 92
        '
        'cmdCount
        '
        Me.cmdCount.Location = New System.Drawing.Point(118, 46)
        Me.cmdCount.Name = "cmdCount"
        Me.cmdCount.Size = New System.Drawing.Size(112, 36)
        Me.cmdCount.TabIndex = 91
        Me.cmdCount.Text = "2000元"
        Me.cmdCount.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("新細明體", 14.0!)
        Me.Label2.Location = New System.Drawing.Point(500, 374)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(75, 19)
        Me.Label2.TabIndex = 90
        Me.Label2.Text = "總金額:"
        '
        'txtCashTotal
        '
        Me.txtCashTotal.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.txtCashTotal.Font = New System.Drawing.Font("Times New Roman", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCashTotal.Location = New System.Drawing.Point(581, 361)
        Me.txtCashTotal.Name = "txtCashTotal"
        Me.txtCashTotal.ReadOnly = True
        Me.txtCashTotal.Size = New System.Drawing.Size(140, 32)
        Me.txtCashTotal.TabIndex = 89
        Me.txtCashTotal.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'cmdCashList
        '
        Me.cmdCashList.Location = New System.Drawing.Point(572, 55)
        Me.cmdCashList.Name = "cmdCashList"
        Me.cmdCashList.Size = New System.Drawing.Size(124, 43)
        Me.cmdCashList.TabIndex = 88
        Me.cmdCashList.Text = "列印點鈔表"
        Me.cmdCashList.UseVisualStyleBackColor = True
        '
        'C1SizerLight1
        '
        Me.C1SizerLight1.Enabled = False
        Me.C1SizerLight1.ResizeFonts = False
        Me.C1SizerLight1.SetAutoResize(Me, False)
        '
        'fmAP209
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(797, 572)
        Me.Controls.Add(Me.pnlBottom)
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.pnlTop)
        Me.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "fmAP209"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "fmAP209"
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlTop.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        CType(Me.tabPage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabPage.ResumeLayout(False)
        Me.pag0.ResumeLayout(False)
        Me.pag0.PerformLayout()
        Me.pnlOption.ResumeLayout(False)
        Me.pnlOption.PerformLayout()
        CType(Me.fgDWCode, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraCalcWeekDayNS.ResumeLayout(False)
        Me.fraCalcWeekDayNS.PerformLayout()
        Me.pag1.ResumeLayout(False)
        CType(Me.fg2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlParam.ResumeLayout(False)
        Me.pnlParam.PerformLayout()
        CType(Me.fgCust, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fg0, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pag2.ResumeLayout(False)
        Me.pag2.PerformLayout()
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
