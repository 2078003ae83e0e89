<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fmQryOrder
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fmQryOrder))
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.lblMsg = New System.Windows.Forms.Label()
        Me.lblMode = New System.Windows.Forms.Label()
        Me.cmdExit = New System.Windows.Forms.Button()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.lblDate = New System.Windows.Forms.Label()
        Me.lblProgID = New System.Windows.Forms.Label()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.pnlMain = New System.Windows.Forms.Panel()
        Me.cmdFire = New System.Windows.Forms.Button()
        Me.cmdPrintOrderList = New System.Windows.Forms.Button()
        Me.cmdRePrintOrder = New System.Windows.Forms.Button()
        Me.cmdReturnItem = New System.Windows.Forms.Button()
        Me.fgOrder = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.C1SizerLight1 = New C1.Win.C1Sizer.C1SizerLight(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.fgKPort = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.pnlBottom.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        CType(Me.fgOrder, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgKPort, System.ComponentModel.ISupportInitialize).BeginInit()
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
        Me.lblMsg.Size = New System.Drawing.Size(395, 35)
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
        Me.cmdExit.Location = New System.Drawing.Point(694, 1)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(94, 35)
        Me.cmdExit.TabIndex = 10
        Me.cmdExit.Text = "離開"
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
        Me.lblProgID.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblProgID.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.lblProgID.Font = New System.Drawing.Font("Times New Roman", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgID.Location = New System.Drawing.Point(11, 4)
        Me.lblProgID.Name = "lblProgID"
        Me.lblProgID.Size = New System.Drawing.Size(164, 34)
        Me.lblProgID.TabIndex = 1
        Me.lblProgID.Text = "QryOrder"
        Me.lblProgID.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTitle
        '
        Me.lblTitle.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblTitle.Font = New System.Drawing.Font("新細明體", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.lblTitle.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTitle.Location = New System.Drawing.Point(279, 4)
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(215, 35)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "lblTitle"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlMain
        '
        Me.pnlMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.pnlMain.Controls.Add(Me.fgKPort)
        Me.pnlMain.Controls.Add(Me.cmdFire)
        Me.pnlMain.Controls.Add(Me.cmdPrintOrderList)
        Me.pnlMain.Controls.Add(Me.cmdRePrintOrder)
        Me.pnlMain.Controls.Add(Me.cmdReturnItem)
        Me.pnlMain.Controls.Add(Me.fgOrder)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(0, 40)
        Me.pnlMain.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(792, 530)
        Me.pnlMain.TabIndex = 3
        '
        'cmdFire
        '
        Me.cmdFire.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.cmdFire.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdFire.Location = New System.Drawing.Point(452, 442)
        Me.cmdFire.Name = "cmdFire"
        Me.cmdFire.Size = New System.Drawing.Size(94, 43)
        Me.cmdFire.TabIndex = 96
        Me.cmdFire.TabStop = False
        Me.cmdFire.Text = "Fire"
        Me.cmdFire.UseVisualStyleBackColor = False
        '
        'cmdPrintOrderList
        '
        Me.cmdPrintOrderList.BackColor = System.Drawing.Color.White
        Me.cmdPrintOrderList.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdPrintOrderList.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdPrintOrderList.Location = New System.Drawing.Point(233, 443)
        Me.cmdPrintOrderList.Name = "cmdPrintOrderList"
        Me.cmdPrintOrderList.Size = New System.Drawing.Size(105, 40)
        Me.cmdPrintOrderList.TabIndex = 95
        Me.cmdPrintOrderList.Text = "點單明細"
        Me.cmdPrintOrderList.UseVisualStyleBackColor = False
        '
        'cmdRePrintOrder
        '
        Me.cmdRePrintOrder.BackColor = System.Drawing.Color.White
        Me.cmdRePrintOrder.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdRePrintOrder.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRePrintOrder.Location = New System.Drawing.Point(102, 443)
        Me.cmdRePrintOrder.Name = "cmdRePrintOrder"
        Me.cmdRePrintOrder.Size = New System.Drawing.Size(105, 40)
        Me.cmdRePrintOrder.TabIndex = 94
        Me.cmdRePrintOrder.Text = "補印點單"
        Me.cmdRePrintOrder.UseVisualStyleBackColor = False
        '
        'cmdReturnItem
        '
        Me.cmdReturnItem.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.cmdReturnItem.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdReturnItem.Location = New System.Drawing.Point(592, 442)
        Me.cmdReturnItem.Name = "cmdReturnItem"
        Me.cmdReturnItem.Size = New System.Drawing.Size(94, 43)
        Me.cmdReturnItem.TabIndex = 93
        Me.cmdReturnItem.TabStop = False
        Me.cmdReturnItem.Text = "退單"
        Me.cmdReturnItem.UseVisualStyleBackColor = False
        '
        'fgOrder
        '
        Me.fgOrder.ColumnInfo = "10,0,0,0,0,130,Columns:"
        Me.fgOrder.ExtendLastCol = True
        Me.fgOrder.FixedCols = 0
        Me.fgOrder.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgOrder.Location = New System.Drawing.Point(3, 7)
        Me.fgOrder.Name = "fgOrder"
        Me.fgOrder.NodeClosedPicture = Nothing
        Me.fgOrder.NodeOpenPicture = Nothing
        Me.fgOrder.OutlineCol = -1
        Me.fgOrder.RowHeightMin = 30
        Me.fgOrder.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
        Me.fgOrder.Size = New System.Drawing.Size(786, 429)
        Me.fgOrder.StyleInfo = resources.GetString("fgOrder.StyleInfo")
        Me.fgOrder.TabIndex = 21
        Me.fgOrder.TreeColor = System.Drawing.Color.DarkGray
        Me.fgOrder.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'C1SizerLight1
        '
        Me.C1SizerLight1.Enabled = False
        Me.C1SizerLight1.ResizeFonts = False
        '
        'fgKPort
        '
        Me.fgKPort.ColumnInfo = "10,0,0,0,0,130,Columns:"
        Me.fgKPort.ExtendLastCol = True
        Me.fgKPort.FixedCols = 0
        Me.fgKPort.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgKPort.Location = New System.Drawing.Point(513, 265)
        Me.fgKPort.Name = "fgKPort"
        Me.fgKPort.NodeClosedPicture = Nothing
        Me.fgKPort.NodeOpenPicture = Nothing
        Me.fgKPort.OutlineCol = -1
        Me.fgKPort.RowHeightMin = 30
        Me.fgKPort.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
        Me.fgKPort.Size = New System.Drawing.Size(279, 171)
        Me.fgKPort.StyleInfo = resources.GetString("fgKPort.StyleInfo")
        Me.fgKPort.TabIndex = 97
        Me.fgKPort.TreeColor = System.Drawing.Color.DarkGray
        Me.fgKPort.Visible = False
        Me.fgKPort.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'fmQryOrder
        '
        Me.C1SizerLight1.SetAutoResize(Me, False)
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
        Me.Name = "fmQryOrder"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "fmMain"
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlTop.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        CType(Me.fgOrder, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgKPort, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    Friend WithEvents C1SizerLight1 As C1.Win.C1Sizer.C1SizerLight
    Friend WithEvents cmdExit As System.Windows.Forms.Button
    Friend WithEvents lblMode As System.Windows.Forms.Label
    Friend WithEvents lblMsg As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents lblDate As System.Windows.Forms.Label
    Friend WithEvents lblProgID As System.Windows.Forms.Label
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents fgOrder As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents cmdReturnItem As System.Windows.Forms.Button
    Friend WithEvents cmdRePrintOrder As System.Windows.Forms.Button
    Friend WithEvents cmdPrintOrderList As System.Windows.Forms.Button
    Friend WithEvents cmdFire As System.Windows.Forms.Button
    Friend WithEvents fgKPort As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
End Class
