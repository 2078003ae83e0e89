Partial Class fmAP301
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fmAP301))
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.lblMsg = New System.Windows.Forms.Label()
        Me.lblMode = New System.Windows.Forms.Label()
        Me.cmdExit = New System.Windows.Forms.Button()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.lblDate = New System.Windows.Forms.Label()
        Me.lblProgID = New System.Windows.Forms.Label()
        Me.lblHead = New System.Windows.Forms.Label()
        Me.pnlMain = New System.Windows.Forms.Panel()
        Me.TabPage = New C1.Win.C1Command.C1DockingTab()
        Me.pag1 = New C1.Win.C1Command.C1DockingTabPage()
        Me.fgSort = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.cmdPrint_M = New System.Windows.Forms.Button()
        Me.cmdPrintD1 = New System.Windows.Forms.Button()
        Me.chkTotalOnly = New System.Windows.Forms.CheckBox()
        Me.cmdAVMPayCheck = New System.Windows.Forms.Button()
        Me.cmdSetAR01Key = New System.Windows.Forms.Button()
        Me.fgTemp = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.chkResendEMail = New System.Windows.Forms.CheckBox()
        Me.cmdPrint = New System.Windows.Forms.Button()
        Me.cmdPrintS = New System.Windows.Forms.Button()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtDateB = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.fg0 = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.pag2 = New C1.Win.C1Command.C1DockingTabPage()
        Me.chkPayTypeRpt = New System.Windows.Forms.CheckBox()
        Me.chkInvAmtCheck = New System.Windows.Forms.CheckBox()
        Me.chkReturnList = New System.Windows.Forms.CheckBox()
        Me.pnlNo = New System.Windows.Forms.Panel()
        Me.chkNoSumShift = New System.Windows.Forms.CheckBox()
        Me.chkFormCadd = New System.Windows.Forms.CheckBox()
        Me.chkRptSum02 = New System.Windows.Forms.CheckBox()
        Me.chkT_ItemSum = New System.Windows.Forms.CheckBox()
        Me.chkRptSum01 = New System.Windows.Forms.CheckBox()
        Me.chkPrintDoNo = New System.Windows.Forms.CheckBox()
        Me.chkNoReport = New System.Windows.Forms.CheckBox()
        Me.chkPrintItemCodeType = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TextBox5 = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.chkPayType3NI = New System.Windows.Forms.CheckBox()
        Me.chkPrice2AdjustAmt = New System.Windows.Forms.CheckBox()
        Me.chkProdDeptTotal = New System.Windows.Forms.CheckBox()
        Me.chkNoICtxn = New System.Windows.Forms.CheckBox()
        Me.chkNILists = New System.Windows.Forms.CheckBox()
        Me.chkNoDeptTotal = New System.Windows.Forms.CheckBox()
        Me.chkFreeAmt2 = New System.Windows.Forms.CheckBox()
        Me.chkT88TblName = New System.Windows.Forms.CheckBox()
        Me.chkFreeList = New System.Windows.Forms.CheckBox()
        Me.chkNoCheckUpdList = New System.Windows.Forms.CheckBox()
        Me.chkDeptTotalQty = New System.Windows.Forms.CheckBox()
        Me.chkNoPreview = New System.Windows.Forms.CheckBox()
        Me.chkInvCash = New System.Windows.Forms.CheckBox()
        Me.chkInvDelSum = New System.Windows.Forms.CheckBox()
        Me.chkPrintNetSales = New System.Windows.Forms.CheckBox()
        Me.chkInvoiceByPage = New System.Windows.Forms.CheckBox()
        Me.chkPrintTORate = New System.Windows.Forms.CheckBox()
        Me.chkPriceTypeD = New System.Windows.Forms.CheckBox()
        Me.chkSumByDiscType = New System.Windows.Forms.CheckBox()
        Me.chkAvgCustAmtBySales = New System.Windows.Forms.CheckBox()
        Me.chkNoDiscountDetail = New System.Windows.Forms.CheckBox()
        Me.pag3 = New C1.Win.C1Command.C1DockingTabPage()
        Me.fgSumKPTypeAmt = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.fgList = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.TextBox4 = New System.Windows.Forms.TextBox()
        Me.fgKPType = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.fgTblType = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.fgTmp = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.fgReport = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.fgSlip = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.pag4 = New C1.Win.C1Command.C1DockingTabPage()
        Me.cmdPrintCustRpt = New System.Windows.Forms.Button()
        Me.cmdSaveSetting = New System.Windows.Forms.Button()
        Me.TextBox3 = New System.Windows.Forms.TextBox()
        Me.fgCustRpt = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.fgCustRptSetting = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.C1SizerLight1 = New C1.Win.C1Sizer.C1SizerLight(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.pnlBottom.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        CType(Me.TabPage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage.SuspendLayout()
        Me.pag1.SuspendLayout()
        CType(Me.fgSort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgTemp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fg0, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pag2.SuspendLayout()
        Me.pnlNo.SuspendLayout()
        Me.pag3.SuspendLayout()
        CType(Me.fgSumKPTypeAmt, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgList, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgKPType, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgTblType, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgTmp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgReport, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgSlip, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pag4.SuspendLayout()
        CType(Me.fgCustRpt, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgCustRptSetting, System.ComponentModel.ISupportInitialize).BeginInit()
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
        Me.pnlBottom.Location = New System.Drawing.Point(0, 529)
        Me.pnlBottom.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(792, 41)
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
        Me.cmdExit.Location = New System.Drawing.Point(680, 1)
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
        Me.pnlTop.Controls.Add(Me.lblHead)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(792, 40)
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
        Me.lblProgID.Location = New System.Drawing.Point(12, 9)
        Me.lblProgID.Name = "lblProgID"
        Me.lblProgID.Size = New System.Drawing.Size(110, 26)
        Me.lblProgID.TabIndex = 1
        Me.lblProgID.Text = "AP301"
        Me.lblProgID.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblHead
        '
        Me.lblHead.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblHead.Font = New System.Drawing.Font("新細明體", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.lblHead.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblHead.Location = New System.Drawing.Point(248, 2)
        Me.lblHead.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblHead.Name = "lblHead"
        Me.lblHead.Size = New System.Drawing.Size(300, 35)
        Me.lblHead.TabIndex = 0
        Me.lblHead.Text = "日營收統計表"
        Me.lblHead.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlMain
        '
        Me.pnlMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.pnlMain.Controls.Add(Me.TabPage)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(0, 40)
        Me.pnlMain.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(792, 530)
        Me.pnlMain.TabIndex = 3
        '
        'TabPage
        '
        Me.TabPage.Controls.Add(Me.pag1)
        Me.TabPage.Controls.Add(Me.pag2)
        Me.TabPage.Controls.Add(Me.pag3)
        Me.TabPage.Controls.Add(Me.pag4)
        Me.TabPage.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabPage.ItemSize = New System.Drawing.Size(120, 36)
        Me.TabPage.Location = New System.Drawing.Point(2, 0)
        Me.TabPage.Name = "TabPage"
        Me.TabPage.Size = New System.Drawing.Size(788, 489)
        Me.TabPage.TabIndex = 4
        Me.TabPage.TabsSpacing = 1
        Me.TabPage.TabStyle = C1.Win.C1Command.TabStyleEnum.Office2007
        Me.TabPage.VisualStyleBase = C1.Win.C1Command.VisualStyle.Office2010Black
        '
        'pag1
        '
        Me.pag1.CaptionText = "TabPage1"
        Me.pag1.Controls.Add(Me.fgSort)
        Me.pag1.Controls.Add(Me.cmdPrint_M)
        Me.pag1.Controls.Add(Me.cmdPrintD1)
        Me.pag1.Controls.Add(Me.chkTotalOnly)
        Me.pag1.Controls.Add(Me.cmdAVMPayCheck)
        Me.pag1.Controls.Add(Me.cmdSetAR01Key)
        Me.pag1.Controls.Add(Me.fgTemp)
        Me.pag1.Controls.Add(Me.chkResendEMail)
        Me.pag1.Controls.Add(Me.cmdPrint)
        Me.pag1.Controls.Add(Me.cmdPrintS)
        Me.pag1.Controls.Add(Me.TextBox2)
        Me.pag1.Controls.Add(Me.Label1)
        Me.pag1.Controls.Add(Me.txtDateB)
        Me.pag1.Controls.Add(Me.Label3)
        Me.pag1.Controls.Add(Me.fg0)
        Me.pag1.Location = New System.Drawing.Point(1, 39)
        Me.pag1.Name = "pag1"
        Me.pag1.Size = New System.Drawing.Size(786, 449)
        Me.pag1.TabIndex = 0
        Me.pag1.Text = "日報表"
        '
        'fgSort
        '
        Me.fgSort.Cols = 3
        Me.fgSort.ColumnInfo = "3,0,0,0,0,145,Columns:"
        Me.fgSort.FixedCols = 0
        Me.fgSort.FixedRows = 0
        Me.fgSort.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgSort.Location = New System.Drawing.Point(22, 142)
        Me.fgSort.Name = "fgSort"
        Me.fgSort.NodeClosedPicture = Nothing
        Me.fgSort.NodeOpenPicture = Nothing
        Me.fgSort.OutlineCol = -1
        Me.fgSort.Rows = 0
        Me.fgSort.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionListBox
        Me.fgSort.Size = New System.Drawing.Size(231, 192)
        Me.fgSort.StyleInfo = resources.GetString("fgSort.StyleInfo")
        Me.fgSort.TabIndex = 49
        Me.fgSort.TreeColor = System.Drawing.Color.DarkGray
        Me.fgSort.Visible = False
        '
        'cmdPrint_M
        '
        Me.cmdPrint_M.Font = New System.Drawing.Font("新細明體", 11.0!)
        Me.cmdPrint_M.Location = New System.Drawing.Point(198, 233)
        Me.cmdPrint_M.Name = "cmdPrint_M"
        Me.cmdPrint_M.Size = New System.Drawing.Size(101, 65)
        Me.cmdPrint_M.TabIndex = 48
        Me.cmdPrint_M.Text = "分區營業日報表(M)"
        Me.cmdPrint_M.UseVisualStyleBackColor = True
        '
        'cmdPrintD1
        '
        Me.cmdPrintD1.Font = New System.Drawing.Font("新細明體", 11.0!)
        Me.cmdPrintD1.Location = New System.Drawing.Point(332, 245)
        Me.cmdPrintD1.Name = "cmdPrintD1"
        Me.cmdPrintD1.Size = New System.Drawing.Size(101, 53)
        Me.cmdPrintD1.TabIndex = 47
        Me.cmdPrintD1.Text = "帳單明細表"
        Me.cmdPrintD1.UseVisualStyleBackColor = True
        '
        'chkTotalOnly
        '
        Me.chkTotalOnly.AutoSize = True
        Me.chkTotalOnly.BackColor = System.Drawing.SystemColors.Control
        Me.chkTotalOnly.Location = New System.Drawing.Point(394, 178)
        Me.chkTotalOnly.Name = "chkTotalOnly"
        Me.chkTotalOnly.Size = New System.Drawing.Size(105, 27)
        Me.chkTotalOnly.TabIndex = 38
        Me.chkTotalOnly.Text = "只印總計"
        Me.chkTotalOnly.UseVisualStyleBackColor = False
        '
        'cmdAVMPayCheck
        '
        Me.cmdAVMPayCheck.Font = New System.Drawing.Font("新細明體", 11.0!)
        Me.cmdAVMPayCheck.Location = New System.Drawing.Point(461, 245)
        Me.cmdAVMPayCheck.Name = "cmdAVMPayCheck"
        Me.cmdAVMPayCheck.Size = New System.Drawing.Size(101, 53)
        Me.cmdAVMPayCheck.TabIndex = 46
        Me.cmdAVMPayCheck.Text = "收鈔檢查表"
        Me.cmdAVMPayCheck.UseVisualStyleBackColor = True
        '
        'cmdSetAR01Key
        '
        Me.cmdSetAR01Key.BackColor = System.Drawing.Color.DeepSkyBlue
        Me.cmdSetAR01Key.Location = New System.Drawing.Point(596, 112)
        Me.cmdSetAR01Key.Name = "cmdSetAR01Key"
        Me.cmdSetAR01Key.Size = New System.Drawing.Size(150, 40)
        Me.cmdSetAR01Key.TabIndex = 44
        Me.cmdSetAR01Key.Text = "設定營業回報"
        Me.cmdSetAR01Key.UseVisualStyleBackColor = False
        Me.cmdSetAR01Key.Visible = False
        '
        'fgTemp
        '
        Me.fgTemp.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fgTemp.ExtendLastCol = True
        Me.fgTemp.FixedCols = 0
        Me.fgTemp.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgTemp.Location = New System.Drawing.Point(480, 304)
        Me.fgTemp.Name = "fgTemp"
        Me.fgTemp.NodeClosedPicture = Nothing
        Me.fgTemp.NodeOpenPicture = Nothing
        Me.fgTemp.OutlineCol = -1
        Me.fgTemp.RowHeightMin = 30
        Me.fgTemp.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
        Me.fgTemp.Size = New System.Drawing.Size(303, 139)
        Me.fgTemp.StyleInfo = resources.GetString("fgTemp.StyleInfo")
        Me.fgTemp.TabIndex = 43
        Me.fgTemp.TreeColor = System.Drawing.Color.DarkGray
        Me.fgTemp.Visible = False
        Me.fgTemp.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'chkResendEMail
        '
        Me.chkResendEMail.AutoSize = True
        Me.chkResendEMail.BackColor = System.Drawing.SystemColors.Control
        Me.chkResendEMail.Location = New System.Drawing.Point(635, 168)
        Me.chkResendEMail.Name = "chkResendEMail"
        Me.chkResendEMail.Size = New System.Drawing.Size(111, 27)
        Me.chkResendEMail.TabIndex = 42
        Me.chkResendEMail.Text = "補傳EMail"
        Me.chkResendEMail.UseVisualStyleBackColor = False
        Me.chkResendEMail.Visible = False
        '
        'cmdPrint
        '
        Me.cmdPrint.Font = New System.Drawing.Font("新細明體", 11.0!)
        Me.cmdPrint.Location = New System.Drawing.Point(332, 103)
        Me.cmdPrint.Name = "cmdPrint"
        Me.cmdPrint.Size = New System.Drawing.Size(101, 65)
        Me.cmdPrint.TabIndex = 41
        Me.cmdPrint.Text = "列印日報表(A4)"
        Me.cmdPrint.UseVisualStyleBackColor = True
        '
        'cmdPrintS
        '
        Me.cmdPrintS.Font = New System.Drawing.Font("新細明體", 11.0!)
        Me.cmdPrintS.Location = New System.Drawing.Point(461, 103)
        Me.cmdPrintS.Name = "cmdPrintS"
        Me.cmdPrintS.Size = New System.Drawing.Size(91, 65)
        Me.cmdPrintS.TabIndex = 40
        Me.cmdPrintS.Text = "日報表 (8cm列印)"
        Me.cmdPrintS.UseVisualStyleBackColor = True
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(316, 10)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(89, 30)
        Me.TextBox2.TabIndex = 37
        Me.TextBox2.Visible = False
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Location = New System.Drawing.Point(274, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(46, 25)
        Me.Label1.TabIndex = 36
        Me.Label1.Text = "-至-"
        Me.Label1.Visible = False
        '
        'txtDateB
        '
        Me.txtDateB.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.txtDateB.Location = New System.Drawing.Point(159, 75)
        Me.txtDateB.Name = "txtDateB"
        Me.txtDateB.ReadOnly = True
        Me.txtDateB.Size = New System.Drawing.Size(137, 30)
        Me.txtDateB.TabIndex = 35
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Location = New System.Drawing.Point(56, 75)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(97, 27)
        Me.Label3.TabIndex = 34
        Me.Label3.Text = "統計日期:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'fg0
        '
        Me.fg0.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fg0.ExtendLastCol = True
        Me.fg0.FixedCols = 0
        Me.fg0.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fg0.Location = New System.Drawing.Point(421, 284)
        Me.fg0.Name = "fg0"
        Me.fg0.NodeClosedPicture = Nothing
        Me.fg0.NodeOpenPicture = Nothing
        Me.fg0.OutlineCol = -1
        Me.fg0.RowHeightMin = 30
        Me.fg0.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
        Me.fg0.Size = New System.Drawing.Size(303, 139)
        Me.fg0.StyleInfo = resources.GetString("fg0.StyleInfo")
        Me.fg0.TabIndex = 33
        Me.fg0.TreeColor = System.Drawing.Color.DarkGray
        Me.fg0.Visible = False
        Me.fg0.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'pag2
        '
        Me.pag2.Controls.Add(Me.chkPayTypeRpt)
        Me.pag2.Controls.Add(Me.chkInvAmtCheck)
        Me.pag2.Controls.Add(Me.chkReturnList)
        Me.pag2.Controls.Add(Me.pnlNo)
        Me.pag2.Controls.Add(Me.chkProdDeptTotal)
        Me.pag2.Controls.Add(Me.chkNoICtxn)
        Me.pag2.Controls.Add(Me.chkNILists)
        Me.pag2.Controls.Add(Me.chkNoDeptTotal)
        Me.pag2.Controls.Add(Me.chkFreeAmt2)
        Me.pag2.Controls.Add(Me.chkT88TblName)
        Me.pag2.Controls.Add(Me.chkFreeList)
        Me.pag2.Controls.Add(Me.chkNoCheckUpdList)
        Me.pag2.Controls.Add(Me.chkDeptTotalQty)
        Me.pag2.Controls.Add(Me.chkNoPreview)
        Me.pag2.Controls.Add(Me.chkInvCash)
        Me.pag2.Controls.Add(Me.chkInvDelSum)
        Me.pag2.Controls.Add(Me.chkPrintNetSales)
        Me.pag2.Controls.Add(Me.chkInvoiceByPage)
        Me.pag2.Controls.Add(Me.chkPrintTORate)
        Me.pag2.Controls.Add(Me.chkPriceTypeD)
        Me.pag2.Controls.Add(Me.chkSumByDiscType)
        Me.pag2.Controls.Add(Me.chkAvgCustAmtBySales)
        Me.pag2.Controls.Add(Me.chkNoDiscountDetail)
        Me.pag2.Location = New System.Drawing.Point(1, 39)
        Me.pag2.Name = "pag2"
        Me.pag2.Size = New System.Drawing.Size(786, 449)
        Me.pag2.TabIndex = 1
        Me.pag2.Text = "報表選項"
        '
        'chkPayTypeRpt
        '
        Me.chkPayTypeRpt.AutoSize = True
        Me.chkPayTypeRpt.BackColor = System.Drawing.SystemColors.Control
        Me.chkPayTypeRpt.Font = New System.Drawing.Font("Tahoma", 12.25!)
        Me.chkPayTypeRpt.Location = New System.Drawing.Point(25, 88)
        Me.chkPayTypeRpt.Name = "chkPayTypeRpt"
        Me.chkPayTypeRpt.Size = New System.Drawing.Size(131, 25)
        Me.chkPayTypeRpt.TabIndex = 39
        Me.chkPayTypeRpt.Text = "依收款別列印"
        Me.chkPayTypeRpt.UseVisualStyleBackColor = False
        Me.chkPayTypeRpt.Visible = False
        '
        'chkInvAmtCheck
        '
        Me.chkInvAmtCheck.AutoSize = True
        Me.chkInvAmtCheck.BackColor = System.Drawing.SystemColors.Control
        Me.chkInvAmtCheck.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkInvAmtCheck.Location = New System.Drawing.Point(299, 268)
        Me.chkInvAmtCheck.Name = "chkInvAmtCheck"
        Me.chkInvAmtCheck.Size = New System.Drawing.Size(167, 21)
        Me.chkInvAmtCheck.TabIndex = 62
        Me.chkInvAmtCheck.Text = "發票/結帳金額檢查"
        Me.chkInvAmtCheck.UseVisualStyleBackColor = False
        '
        'chkReturnList
        '
        Me.chkReturnList.AutoSize = True
        Me.chkReturnList.BackColor = System.Drawing.SystemColors.Control
        Me.chkReturnList.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkReturnList.Location = New System.Drawing.Point(25, 200)
        Me.chkReturnList.Name = "chkReturnList"
        Me.chkReturnList.Size = New System.Drawing.Size(129, 21)
        Me.chkReturnList.TabIndex = 70
        Me.chkReturnList.Text = "列印退單明細"
        Me.chkReturnList.UseVisualStyleBackColor = False
        '
        'pnlNo
        '
        Me.pnlNo.Controls.Add(Me.chkNoSumShift)
        Me.pnlNo.Controls.Add(Me.chkFormCadd)
        Me.pnlNo.Controls.Add(Me.chkRptSum02)
        Me.pnlNo.Controls.Add(Me.chkT_ItemSum)
        Me.pnlNo.Controls.Add(Me.chkRptSum01)
        Me.pnlNo.Controls.Add(Me.chkPrintDoNo)
        Me.pnlNo.Controls.Add(Me.chkNoReport)
        Me.pnlNo.Controls.Add(Me.chkPrintItemCodeType)
        Me.pnlNo.Controls.Add(Me.Label5)
        Me.pnlNo.Controls.Add(Me.TextBox5)
        Me.pnlNo.Controls.Add(Me.Label6)
        Me.pnlNo.Controls.Add(Me.chkPayType3NI)
        Me.pnlNo.Controls.Add(Me.chkPrice2AdjustAmt)
        Me.pnlNo.Location = New System.Drawing.Point(547, 7)
        Me.pnlNo.Name = "pnlNo"
        Me.pnlNo.Size = New System.Drawing.Size(232, 437)
        Me.pnlNo.TabIndex = 88
        Me.pnlNo.Visible = False
        '
        'chkNoSumShift
        '
        Me.chkNoSumShift.AutoSize = True
        Me.chkNoSumShift.BackColor = System.Drawing.SystemColors.Control
        Me.chkNoSumShift.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkNoSumShift.Location = New System.Drawing.Point(3, 3)
        Me.chkNoSumShift.Name = "chkNoSumShift"
        Me.chkNoSumShift.Size = New System.Drawing.Size(146, 21)
        Me.chkNoSumShift.TabIndex = 45
        Me.chkNoSumShift.Text = "不列印各班統計"
        Me.chkNoSumShift.UseVisualStyleBackColor = False
        '
        'chkFormCadd
        '
        Me.chkFormCadd.AutoSize = True
        Me.chkFormCadd.BackColor = System.Drawing.SystemColors.Control
        Me.chkFormCadd.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkFormCadd.Location = New System.Drawing.Point(3, 141)
        Me.chkFormCadd.Name = "chkFormCadd"
        Me.chkFormCadd.Size = New System.Drawing.Size(123, 21)
        Me.chkFormCadd.TabIndex = 85
        Me.chkFormCadd.Text = "表C加印格式"
        Me.chkFormCadd.UseVisualStyleBackColor = False
        '
        'chkRptSum02
        '
        Me.chkRptSum02.AutoSize = True
        Me.chkRptSum02.BackColor = System.Drawing.SystemColors.Control
        Me.chkRptSum02.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkRptSum02.Location = New System.Drawing.Point(3, 371)
        Me.chkRptSum02.Name = "chkRptSum02"
        Me.chkRptSum02.Size = New System.Drawing.Size(197, 21)
        Me.chkRptSum02.TabIndex = 84
        Me.chkRptSum02.Text = "單項招待金額調整列印"
        Me.chkRptSum02.UseVisualStyleBackColor = False
        '
        'chkT_ItemSum
        '
        Me.chkT_ItemSum.AutoSize = True
        Me.chkT_ItemSum.BackColor = System.Drawing.SystemColors.Control
        Me.chkT_ItemSum.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkT_ItemSum.Location = New System.Drawing.Point(3, 114)
        Me.chkT_ItemSum.Name = "chkT_ItemSum"
        Me.chkT_ItemSum.Size = New System.Drawing.Size(180, 21)
        Me.chkT_ItemSum.TabIndex = 69
        Me.chkT_ItemSum.Text = "列印票券付款別統計"
        Me.chkT_ItemSum.UseVisualStyleBackColor = False
        '
        'chkRptSum01
        '
        Me.chkRptSum01.AutoSize = True
        Me.chkRptSum01.BackColor = System.Drawing.SystemColors.Control
        Me.chkRptSum01.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkRptSum01.Location = New System.Drawing.Point(3, 53)
        Me.chkRptSum01.Name = "chkRptSum01"
        Me.chkRptSum01.Size = New System.Drawing.Size(184, 21)
        Me.chkRptSum01.TabIndex = 49
        Me.chkRptSum01.Text = "不列印退單/招待金額"
        Me.chkRptSum01.UseVisualStyleBackColor = False
        '
        'chkPrintDoNo
        '
        Me.chkPrintDoNo.AutoSize = True
        Me.chkPrintDoNo.BackColor = System.Drawing.SystemColors.Control
        Me.chkPrintDoNo.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkPrintDoNo.Location = New System.Drawing.Point(3, 80)
        Me.chkPrintDoNo.Name = "chkPrintDoNo"
        Me.chkPrintDoNo.Size = New System.Drawing.Size(129, 21)
        Me.chkPrintDoNo.TabIndex = 71
        Me.chkPrintDoNo.Text = "列印禮券編號"
        Me.chkPrintDoNo.UseVisualStyleBackColor = False
        '
        'chkNoReport
        '
        Me.chkNoReport.AutoSize = True
        Me.chkNoReport.BackColor = System.Drawing.SystemColors.Control
        Me.chkNoReport.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkNoReport.ForeColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.chkNoReport.Location = New System.Drawing.Point(4, 300)
        Me.chkNoReport.Name = "chkNoReport"
        Me.chkNoReport.Size = New System.Drawing.Size(129, 21)
        Me.chkNoReport.TabIndex = 78
        Me.chkNoReport.Text = "日結時不印表"
        Me.chkNoReport.UseVisualStyleBackColor = False
        '
        'chkPrintItemCodeType
        '
        Me.chkPrintItemCodeType.AutoSize = True
        Me.chkPrintItemCodeType.BackColor = System.Drawing.SystemColors.Control
        Me.chkPrintItemCodeType.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkPrintItemCodeType.Location = New System.Drawing.Point(3, 222)
        Me.chkPrintItemCodeType.Name = "chkPrintItemCodeType"
        Me.chkPrintItemCodeType.Size = New System.Drawing.Size(215, 21)
        Me.chkPrintItemCodeType.TabIndex = 57
        Me.chkPrintItemCodeType.Text = "依代碼類別統計營業額(x)"
        Me.chkPrintItemCodeType.UseVisualStyleBackColor = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.BackColor = System.Drawing.SystemColors.Control
        Me.Label5.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.Label5.Location = New System.Drawing.Point(47, 262)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(115, 17)
        Me.Label5.TabIndex = 58
        Me.Label5.Text = "(依菜式代碼前"
        '
        'TextBox5
        '
        Me.TextBox5.BackColor = System.Drawing.Color.White
        Me.TextBox5.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.TextBox5.Location = New System.Drawing.Point(164, 256)
        Me.TextBox5.Name = "TextBox5"
        Me.TextBox5.Size = New System.Drawing.Size(25, 27)
        Me.TextBox5.TabIndex = 59
        Me.TextBox5.Text = "10"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.BackColor = System.Drawing.SystemColors.Control
        Me.Label6.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.Label6.Location = New System.Drawing.Point(190, 262)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(30, 17)
        Me.Label6.TabIndex = 60
        Me.Label6.Text = "碼)"
        '
        'chkPayType3NI
        '
        Me.chkPayType3NI.AutoSize = True
        Me.chkPayType3NI.BackColor = System.Drawing.SystemColors.Control
        Me.chkPayType3NI.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkPayType3NI.Location = New System.Drawing.Point(3, 347)
        Me.chkPayType3NI.Name = "chkPayType3NI"
        Me.chkPayType3NI.Size = New System.Drawing.Size(232, 21)
        Me.chkPayType3NI.TabIndex = 64
        Me.chkPayType3NI.Text = "公司招待不計營收(付款別3)"
        Me.chkPayType3NI.UseVisualStyleBackColor = False
        '
        'chkPrice2AdjustAmt
        '
        Me.chkPrice2AdjustAmt.AutoSize = True
        Me.chkPrice2AdjustAmt.BackColor = System.Drawing.SystemColors.Control
        Me.chkPrice2AdjustAmt.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkPrice2AdjustAmt.Location = New System.Drawing.Point(4, 324)
        Me.chkPrice2AdjustAmt.Name = "chkPrice2AdjustAmt"
        Me.chkPrice2AdjustAmt.Size = New System.Drawing.Size(163, 21)
        Me.chkPrice2AdjustAmt.TabIndex = 67
        Me.chkPrice2AdjustAmt.Text = "統計抵用價營業額"
        Me.chkPrice2AdjustAmt.UseVisualStyleBackColor = False
        '
        'chkProdDeptTotal
        '
        Me.chkProdDeptTotal.AutoSize = True
        Me.chkProdDeptTotal.BackColor = System.Drawing.SystemColors.Control
        Me.chkProdDeptTotal.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkProdDeptTotal.Location = New System.Drawing.Point(299, 133)
        Me.chkProdDeptTotal.Name = "chkProdDeptTotal"
        Me.chkProdDeptTotal.Size = New System.Drawing.Size(163, 21)
        Me.chkProdDeptTotal.TabIndex = 46
        Me.chkProdDeptTotal.Text = "列印生產部門統計"
        Me.chkProdDeptTotal.UseVisualStyleBackColor = False
        '
        'chkNoICtxn
        '
        Me.chkNoICtxn.AutoSize = True
        Me.chkNoICtxn.BackColor = System.Drawing.SystemColors.Control
        Me.chkNoICtxn.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkNoICtxn.Location = New System.Drawing.Point(25, 335)
        Me.chkNoICtxn.Name = "chkNoICtxn"
        Me.chkNoICtxn.Size = New System.Drawing.Size(145, 21)
        Me.chkNoICtxn.TabIndex = 87
        Me.chkNoICtxn.Text = "不印IC交易明細"
        Me.chkNoICtxn.UseVisualStyleBackColor = False
        '
        'chkNILists
        '
        Me.chkNILists.AutoSize = True
        Me.chkNILists.BackColor = System.Drawing.SystemColors.Control
        Me.chkNILists.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkNILists.Location = New System.Drawing.Point(299, 344)
        Me.chkNILists.Name = "chkNILists"
        Me.chkNILists.Size = New System.Drawing.Size(146, 21)
        Me.chkNILists.TabIndex = 72
        Me.chkNILists.Text = "列印預代收明細"
        Me.chkNILists.UseVisualStyleBackColor = False
        '
        'chkNoDeptTotal
        '
        Me.chkNoDeptTotal.AutoSize = True
        Me.chkNoDeptTotal.BackColor = System.Drawing.SystemColors.Control
        Me.chkNoDeptTotal.Font = New System.Drawing.Font("新細明體", 12.25!)
        Me.chkNoDeptTotal.Location = New System.Drawing.Point(299, 99)
        Me.chkNoDeptTotal.Name = "chkNoDeptTotal"
        Me.chkNoDeptTotal.Size = New System.Drawing.Size(146, 21)
        Me.chkNoDeptTotal.TabIndex = 47
        Me.chkNoDeptTotal.Text = "不列印部門統計"
        Me.chkNoDeptTotal.UseVisualStyleBackColor = False
        '
        'chkFreeAmt2
        '
        Me.chkFreeAmt2.AutoSize = True
        Me.chkFreeAmt2.BackColor = System.Drawing.SystemColors.Control
        Me.chkFreeAmt2.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkFreeAmt2.Location = New System.Drawing.Point(299, 307)
        Me.chkFreeAmt2.Name = "chkFreeAmt2"
        Me.chkFreeAmt2.Size = New System.Drawing.Size(197, 21)
        Me.chkFreeAmt2.TabIndex = 65
        Me.chkFreeAmt2.Text = "單項招待金額計入營收"
        Me.chkFreeAmt2.UseVisualStyleBackColor = False
        '
        'chkT88TblName
        '
        Me.chkT88TblName.AutoSize = True
        Me.chkT88TblName.BackColor = System.Drawing.SystemColors.Control
        Me.chkT88TblName.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkT88TblName.Location = New System.Drawing.Point(25, 34)
        Me.chkT88TblName.Name = "chkT88TblName"
        Me.chkT88TblName.Size = New System.Drawing.Size(118, 21)
        Me.chkT88TblName.TabIndex = 86
        Me.chkT88TblName.Text = "TM88印桌號"
        Me.chkT88TblName.UseVisualStyleBackColor = False
        '
        'chkFreeList
        '
        Me.chkFreeList.AutoSize = True
        Me.chkFreeList.BackColor = System.Drawing.SystemColors.Control
        Me.chkFreeList.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkFreeList.Location = New System.Drawing.Point(25, 173)
        Me.chkFreeList.Name = "chkFreeList"
        Me.chkFreeList.Size = New System.Drawing.Size(129, 21)
        Me.chkFreeList.TabIndex = 83
        Me.chkFreeList.Text = "列印招待明細"
        Me.chkFreeList.UseVisualStyleBackColor = False
        '
        'chkNoCheckUpdList
        '
        Me.chkNoCheckUpdList.AutoSize = True
        Me.chkNoCheckUpdList.BackColor = System.Drawing.SystemColors.Control
        Me.chkNoCheckUpdList.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkNoCheckUpdList.ForeColor = System.Drawing.Color.Black
        Me.chkNoCheckUpdList.Location = New System.Drawing.Point(25, 308)
        Me.chkNoCheckUpdList.Name = "chkNoCheckUpdList"
        Me.chkNoCheckUpdList.Size = New System.Drawing.Size(146, 21)
        Me.chkNoCheckUpdList.TabIndex = 81
        Me.chkNoCheckUpdList.Text = "不列印異動明細"
        Me.chkNoCheckUpdList.UseVisualStyleBackColor = False
        '
        'chkDeptTotalQty
        '
        Me.chkDeptTotalQty.AutoSize = True
        Me.chkDeptTotalQty.BackColor = System.Drawing.SystemColors.Control
        Me.chkDeptTotalQty.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkDeptTotalQty.Location = New System.Drawing.Point(299, 65)
        Me.chkDeptTotalQty.Name = "chkDeptTotalQty"
        Me.chkDeptTotalQty.Size = New System.Drawing.Size(129, 21)
        Me.chkDeptTotalQty.TabIndex = 80
        Me.chkDeptTotalQty.Text = "統計部門數量"
        Me.chkDeptTotalQty.UseVisualStyleBackColor = False
        '
        'chkNoPreview
        '
        Me.chkNoPreview.AutoSize = True
        Me.chkNoPreview.BackColor = System.Drawing.SystemColors.Control
        Me.chkNoPreview.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkNoPreview.Location = New System.Drawing.Point(299, 31)
        Me.chkNoPreview.Name = "chkNoPreview"
        Me.chkNoPreview.Size = New System.Drawing.Size(129, 21)
        Me.chkNoPreview.TabIndex = 79
        Me.chkNoPreview.Text = "日結時不預覽"
        Me.chkNoPreview.UseVisualStyleBackColor = False
        '
        'chkInvCash
        '
        Me.chkInvCash.AutoSize = True
        Me.chkInvCash.BackColor = System.Drawing.SystemColors.Control
        Me.chkInvCash.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkInvCash.ForeColor = System.Drawing.Color.Black
        Me.chkInvCash.Location = New System.Drawing.Point(299, 201)
        Me.chkInvCash.Name = "chkInvCash"
        Me.chkInvCash.Size = New System.Drawing.Size(163, 21)
        Me.chkInvCash.TabIndex = 77
        Me.chkInvCash.Text = "統計發票現金金額"
        Me.chkInvCash.UseVisualStyleBackColor = False
        '
        'chkInvDelSum
        '
        Me.chkInvDelSum.AutoSize = True
        Me.chkInvDelSum.BackColor = System.Drawing.SystemColors.Control
        Me.chkInvDelSum.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkInvDelSum.ForeColor = System.Drawing.Color.Black
        Me.chkInvDelSum.Location = New System.Drawing.Point(299, 167)
        Me.chkInvDelSum.Name = "chkInvDelSum"
        Me.chkInvDelSum.Size = New System.Drawing.Size(129, 21)
        Me.chkInvDelSum.TabIndex = 76
        Me.chkInvDelSum.Text = "列印發票稅額"
        Me.chkInvDelSum.UseVisualStyleBackColor = False
        '
        'chkPrintNetSales
        '
        Me.chkPrintNetSales.AutoSize = True
        Me.chkPrintNetSales.BackColor = System.Drawing.SystemColors.Control
        Me.chkPrintNetSales.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkPrintNetSales.Location = New System.Drawing.Point(25, 146)
        Me.chkPrintNetSales.Name = "chkPrintNetSales"
        Me.chkPrintNetSales.Size = New System.Drawing.Size(246, 21)
        Me.chkPrintNetSales.TabIndex = 54
        Me.chkPrintNetSales.Text = "列印淨營收(營業淨額-服務費)"
        Me.chkPrintNetSales.UseVisualStyleBackColor = False
        '
        'chkInvoiceByPage
        '
        Me.chkInvoiceByPage.AutoSize = True
        Me.chkInvoiceByPage.BackColor = System.Drawing.SystemColors.Control
        Me.chkInvoiceByPage.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkInvoiceByPage.ForeColor = System.Drawing.Color.Black
        Me.chkInvoiceByPage.Location = New System.Drawing.Point(299, 235)
        Me.chkInvoiceByPage.Name = "chkInvoiceByPage"
        Me.chkInvoiceByPage.Size = New System.Drawing.Size(163, 21)
        Me.chkInvoiceByPage.TabIndex = 75
        Me.chkInvoiceByPage.Text = "發票列印分卷列印"
        Me.chkInvoiceByPage.UseVisualStyleBackColor = False
        '
        'chkPrintTORate
        '
        Me.chkPrintTORate.AutoSize = True
        Me.chkPrintTORate.BackColor = System.Drawing.SystemColors.Control
        Me.chkPrintTORate.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkPrintTORate.Location = New System.Drawing.Point(25, 61)
        Me.chkPrintTORate.Name = "chkPrintTORate"
        Me.chkPrintTORate.Size = New System.Drawing.Size(146, 21)
        Me.chkPrintTORate.TabIndex = 74
        Me.chkPrintTORate.Text = "列印翻桌翻座率"
        Me.chkPrintTORate.UseVisualStyleBackColor = False
        '
        'chkPriceTypeD
        '
        Me.chkPriceTypeD.AutoSize = True
        Me.chkPriceTypeD.BackColor = System.Drawing.SystemColors.Control
        Me.chkPriceTypeD.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkPriceTypeD.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkPriceTypeD.Location = New System.Drawing.Point(25, 227)
        Me.chkPriceTypeD.Name = "chkPriceTypeD"
        Me.chkPriceTypeD.Size = New System.Drawing.Size(163, 21)
        Me.chkPriceTypeD.TabIndex = 68
        Me.chkPriceTypeD.Text = "列印單項折扣明細"
        Me.chkPriceTypeD.UseVisualStyleBackColor = False
        '
        'chkSumByDiscType
        '
        Me.chkSumByDiscType.AutoSize = True
        Me.chkSumByDiscType.BackColor = System.Drawing.SystemColors.Control
        Me.chkSumByDiscType.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkSumByDiscType.Location = New System.Drawing.Point(25, 281)
        Me.chkSumByDiscType.Name = "chkSumByDiscType"
        Me.chkSumByDiscType.Size = New System.Drawing.Size(163, 21)
        Me.chkSumByDiscType.TabIndex = 55
        Me.chkSumByDiscType.Text = "依折扣別統計業績"
        Me.chkSumByDiscType.UseVisualStyleBackColor = False
        '
        'chkAvgCustAmtBySales
        '
        Me.chkAvgCustAmtBySales.AutoSize = True
        Me.chkAvgCustAmtBySales.BackColor = System.Drawing.SystemColors.Control
        Me.chkAvgCustAmtBySales.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkAvgCustAmtBySales.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkAvgCustAmtBySales.Location = New System.Drawing.Point(25, 119)
        Me.chkAvgCustAmtBySales.Name = "chkAvgCustAmtBySales"
        Me.chkAvgCustAmtBySales.Size = New System.Drawing.Size(214, 21)
        Me.chkAvgCustAmtBySales.TabIndex = 53
        Me.chkAvgCustAmtBySales.Text = "使用營業總額計算客單價"
        Me.chkAvgCustAmtBySales.UseVisualStyleBackColor = False
        '
        'chkNoDiscountDetail
        '
        Me.chkNoDiscountDetail.AutoSize = True
        Me.chkNoDiscountDetail.BackColor = System.Drawing.SystemColors.Control
        Me.chkNoDiscountDetail.Font = New System.Drawing.Font("新細明體", 12.5!)
        Me.chkNoDiscountDetail.Location = New System.Drawing.Point(25, 254)
        Me.chkNoDiscountDetail.Name = "chkNoDiscountDetail"
        Me.chkNoDiscountDetail.Size = New System.Drawing.Size(180, 21)
        Me.chkNoDiscountDetail.TabIndex = 48
        Me.chkNoDiscountDetail.Text = "不列印折扣類別統計"
        Me.chkNoDiscountDetail.UseVisualStyleBackColor = False
        '
        'pag3
        '
        Me.pag3.Controls.Add(Me.fgSumKPTypeAmt)
        Me.pag3.Controls.Add(Me.fgList)
        Me.pag3.Controls.Add(Me.TextBox4)
        Me.pag3.Controls.Add(Me.fgKPType)
        Me.pag3.Controls.Add(Me.fgTblType)
        Me.pag3.Controls.Add(Me.fgTmp)
        Me.pag3.Controls.Add(Me.fgReport)
        Me.pag3.Controls.Add(Me.fgSlip)
        Me.pag3.Controls.Add(Me.Label4)
        Me.pag3.Location = New System.Drawing.Point(1, 39)
        Me.pag3.Name = "pag3"
        Me.pag3.Size = New System.Drawing.Size(786, 449)
        Me.pag3.TabIndex = 2
        Me.pag3.Text = "特別報表"
        '
        'fgSumKPTypeAmt
        '
        Me.fgSumKPTypeAmt.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fgSumKPTypeAmt.ExtendLastCol = True
        Me.fgSumKPTypeAmt.FixedCols = 0
        Me.fgSumKPTypeAmt.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgSumKPTypeAmt.Location = New System.Drawing.Point(305, 147)
        Me.fgSumKPTypeAmt.Name = "fgSumKPTypeAmt"
        Me.fgSumKPTypeAmt.NodeClosedPicture = Nothing
        Me.fgSumKPTypeAmt.NodeOpenPicture = Nothing
        Me.fgSumKPTypeAmt.OutlineCol = -1
        Me.fgSumKPTypeAmt.RowHeightMin = 30
        Me.fgSumKPTypeAmt.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
        Me.fgSumKPTypeAmt.Size = New System.Drawing.Size(176, 155)
        Me.fgSumKPTypeAmt.StyleInfo = resources.GetString("fgSumKPTypeAmt.StyleInfo")
        Me.fgSumKPTypeAmt.TabIndex = 49
        Me.fgSumKPTypeAmt.TreeColor = System.Drawing.Color.DarkGray
        Me.fgSumKPTypeAmt.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'fgList
        '
        Me.fgList.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fgList.ExtendLastCol = True
        Me.fgList.FixedCols = 0
        Me.fgList.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgList.Location = New System.Drawing.Point(309, 326)
        Me.fgList.Name = "fgList"
        Me.fgList.NodeClosedPicture = Nothing
        Me.fgList.NodeOpenPicture = Nothing
        Me.fgList.OutlineCol = -1
        Me.fgList.RowHeightMin = 30
        Me.fgList.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
        Me.fgList.Size = New System.Drawing.Size(105, 93)
        Me.fgList.StyleInfo = resources.GetString("fgList.StyleInfo")
        Me.fgList.TabIndex = 48
        Me.fgList.TreeColor = System.Drawing.Color.DarkGray
        Me.fgList.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'TextBox4
        '
        Me.TextBox4.Location = New System.Drawing.Point(621, 22)
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.Size = New System.Drawing.Size(41, 30)
        Me.TextBox4.TabIndex = 47
        '
        'fgKPType
        '
        Me.fgKPType.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fgKPType.ExtendLastCol = True
        Me.fgKPType.FixedCols = 0
        Me.fgKPType.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgKPType.Location = New System.Drawing.Point(602, 264)
        Me.fgKPType.Name = "fgKPType"
        Me.fgKPType.NodeClosedPicture = Nothing
        Me.fgKPType.NodeOpenPicture = Nothing
        Me.fgKPType.OutlineCol = -1
        Me.fgKPType.RowHeightMin = 30
        Me.fgKPType.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
        Me.fgKPType.Size = New System.Drawing.Size(176, 155)
        Me.fgKPType.StyleInfo = resources.GetString("fgKPType.StyleInfo")
        Me.fgKPType.TabIndex = 45
        Me.fgKPType.TreeColor = System.Drawing.Color.DarkGray
        Me.fgKPType.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'fgTblType
        '
        Me.fgTblType.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fgTblType.ExtendLastCol = True
        Me.fgTblType.FixedCols = 0
        Me.fgTblType.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgTblType.Location = New System.Drawing.Point(603, 103)
        Me.fgTblType.Name = "fgTblType"
        Me.fgTblType.NodeClosedPicture = Nothing
        Me.fgTblType.NodeOpenPicture = Nothing
        Me.fgTblType.OutlineCol = -1
        Me.fgTblType.RowHeightMin = 30
        Me.fgTblType.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
        Me.fgTblType.Size = New System.Drawing.Size(176, 155)
        Me.fgTblType.StyleInfo = resources.GetString("fgTblType.StyleInfo")
        Me.fgTblType.TabIndex = 44
        Me.fgTblType.TreeColor = System.Drawing.Color.DarkGray
        Me.fgTblType.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'fgTmp
        '
        Me.fgTmp.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fgTmp.ExtendLastCol = True
        Me.fgTmp.FixedCols = 0
        Me.fgTmp.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgTmp.Location = New System.Drawing.Point(420, 264)
        Me.fgTmp.Name = "fgTmp"
        Me.fgTmp.NodeClosedPicture = Nothing
        Me.fgTmp.NodeOpenPicture = Nothing
        Me.fgTmp.OutlineCol = -1
        Me.fgTmp.RowHeightMin = 30
        Me.fgTmp.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
        Me.fgTmp.Size = New System.Drawing.Size(176, 155)
        Me.fgTmp.StyleInfo = resources.GetString("fgTmp.StyleInfo")
        Me.fgTmp.TabIndex = 43
        Me.fgTmp.TreeColor = System.Drawing.Color.DarkGray
        Me.fgTmp.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'fgReport
        '
        Me.fgReport.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fgReport.ExtendLastCol = True
        Me.fgReport.FixedCols = 0
        Me.fgReport.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgReport.Location = New System.Drawing.Point(415, 103)
        Me.fgReport.Name = "fgReport"
        Me.fgReport.NodeClosedPicture = Nothing
        Me.fgReport.NodeOpenPicture = Nothing
        Me.fgReport.OutlineCol = -1
        Me.fgReport.RowHeightMin = 30
        Me.fgReport.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
        Me.fgReport.Size = New System.Drawing.Size(176, 155)
        Me.fgReport.StyleInfo = resources.GetString("fgReport.StyleInfo")
        Me.fgReport.TabIndex = 42
        Me.fgReport.TreeColor = System.Drawing.Color.DarkGray
        Me.fgReport.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'fgSlip
        '
        Me.fgSlip.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fgSlip.ExtendLastCol = True
        Me.fgSlip.FixedCols = 0
        Me.fgSlip.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgSlip.Location = New System.Drawing.Point(6, 140)
        Me.fgSlip.Name = "fgSlip"
        Me.fgSlip.NodeClosedPicture = Nothing
        Me.fgSlip.NodeOpenPicture = Nothing
        Me.fgSlip.OutlineCol = -1
        Me.fgSlip.RowHeightMin = 30
        Me.fgSlip.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
        Me.fgSlip.Size = New System.Drawing.Size(282, 279)
        Me.fgSlip.StyleInfo = resources.GetString("fgSlip.StyleInfo")
        Me.fgSlip.TabIndex = 41
        Me.fgSlip.TreeColor = System.Drawing.Color.DarkGray
        Me.fgSlip.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Font = New System.Drawing.Font("新細明體", 12.0!)
        Me.Label4.Location = New System.Drawing.Point(493, 22)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(130, 30)
        Me.Label4.TabIndex = 46
        Me.Label4.Text = "X_小菜分配比率"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pag4
        '
        Me.pag4.Controls.Add(Me.cmdPrintCustRpt)
        Me.pag4.Controls.Add(Me.cmdSaveSetting)
        Me.pag4.Controls.Add(Me.TextBox3)
        Me.pag4.Controls.Add(Me.fgCustRpt)
        Me.pag4.Controls.Add(Me.fgCustRptSetting)
        Me.pag4.Controls.Add(Me.Label2)
        Me.pag4.Location = New System.Drawing.Point(1, 39)
        Me.pag4.Name = "pag4"
        Me.pag4.Size = New System.Drawing.Size(786, 449)
        Me.pag4.TabIndex = 3
        Me.pag4.Text = "自訂報表"
        '
        'cmdPrintCustRpt
        '
        Me.cmdPrintCustRpt.Font = New System.Drawing.Font("新細明體", 11.0!)
        Me.cmdPrintCustRpt.Location = New System.Drawing.Point(596, 362)
        Me.cmdPrintCustRpt.Name = "cmdPrintCustRpt"
        Me.cmdPrintCustRpt.Size = New System.Drawing.Size(109, 45)
        Me.cmdPrintCustRpt.TabIndex = 44
        Me.cmdPrintCustRpt.Text = "列印日報表"
        Me.cmdPrintCustRpt.UseVisualStyleBackColor = True
        '
        'cmdSaveSetting
        '
        Me.cmdSaveSetting.Font = New System.Drawing.Font("新細明體", 11.0!)
        Me.cmdSaveSetting.Location = New System.Drawing.Point(606, 311)
        Me.cmdSaveSetting.Name = "cmdSaveSetting"
        Me.cmdSaveSetting.Size = New System.Drawing.Size(89, 45)
        Me.cmdSaveSetting.TabIndex = 43
        Me.cmdSaveSetting.Text = "儲存設定"
        Me.cmdSaveSetting.UseVisualStyleBackColor = True
        '
        'TextBox3
        '
        Me.TextBox3.Location = New System.Drawing.Point(689, 224)
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.Size = New System.Drawing.Size(38, 30)
        Me.TextBox3.TabIndex = 42
        '
        'fgCustRpt
        '
        Me.fgCustRpt.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fgCustRpt.ExtendLastCol = True
        Me.fgCustRpt.FixedCols = 0
        Me.fgCustRpt.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgCustRpt.Location = New System.Drawing.Point(523, 69)
        Me.fgCustRpt.Name = "fgCustRpt"
        Me.fgCustRpt.NodeClosedPicture = Nothing
        Me.fgCustRpt.NodeOpenPicture = Nothing
        Me.fgCustRpt.OutlineCol = -1
        Me.fgCustRpt.RowHeightMin = 30
        Me.fgCustRpt.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
        Me.fgCustRpt.Size = New System.Drawing.Size(257, 144)
        Me.fgCustRpt.StyleInfo = resources.GetString("fgCustRpt.StyleInfo")
        Me.fgCustRpt.TabIndex = 40
        Me.fgCustRpt.TreeColor = System.Drawing.Color.DarkGray
        Me.fgCustRpt.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'fgCustRptSetting
        '
        Me.fgCustRptSetting.ColumnInfo = "10,0,0,0,0,145,Columns:"
        Me.fgCustRptSetting.ExtendLastCol = True
        Me.fgCustRptSetting.FixedCols = 0
        Me.fgCustRptSetting.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgCustRptSetting.Location = New System.Drawing.Point(5, 2)
        Me.fgCustRptSetting.Name = "fgCustRptSetting"
        Me.fgCustRptSetting.NodeClosedPicture = Nothing
        Me.fgCustRptSetting.NodeOpenPicture = Nothing
        Me.fgCustRptSetting.OutlineCol = -1
        Me.fgCustRptSetting.RowHeightMin = 30
        Me.fgCustRptSetting.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
        Me.fgCustRptSetting.Size = New System.Drawing.Size(512, 436)
        Me.fgCustRptSetting.StyleInfo = resources.GetString("fgCustRptSetting.StyleInfo")
        Me.fgCustRptSetting.TabIndex = 39
        Me.fgCustRptSetting.TreeColor = System.Drawing.Color.DarkGray
        Me.fgCustRptSetting.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Font = New System.Drawing.Font("新細明體", 12.25!)
        Me.Label2.Location = New System.Drawing.Point(566, 226)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(129, 28)
        Me.Label2.TabIndex = 41
        Me.Label2.Text = "報表字體大小:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'C1SizerLight1
        '
        Me.C1SizerLight1.Enabled = False
        Me.C1SizerLight1.ResizeFonts = False
        Me.C1SizerLight1.SetAutoResize(Me, False)
        '
        'fmAP301
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(792, 570)
        Me.Controls.Add(Me.pnlBottom)
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.pnlTop)
        Me.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MinimizeBox = False
        Me.Name = "fmAP301"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "fmMain"
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlTop.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        CType(Me.TabPage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage.ResumeLayout(False)
        Me.pag1.ResumeLayout(False)
        Me.pag1.PerformLayout()
        CType(Me.fgSort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgTemp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fg0, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pag2.ResumeLayout(False)
        Me.pag2.PerformLayout()
        Me.pnlNo.ResumeLayout(False)
        Me.pnlNo.PerformLayout()
        Me.pag3.ResumeLayout(False)
        Me.pag3.PerformLayout()
        CType(Me.fgSumKPTypeAmt, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgList, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgKPType, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgTblType, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgTmp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgReport, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgSlip, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pag4.ResumeLayout(False)
        Me.pag4.PerformLayout()
        CType(Me.fgCustRpt, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgCustRptSetting, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
