<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fmPayType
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
Me.pnlTop = New System.Windows.Forms.Panel()
Me.cmdOK = New System.Windows.Forms.Button()
Me.cmdExit = New System.Windows.Forms.Button()
Me.lblPayAmt8 = New System.Windows.Forms.Label()
Me.lblPayAmt7 = New System.Windows.Forms.Label()
Me.lblPayAmt6 = New System.Windows.Forms.Label()
Me.lblPayAmt5 = New System.Windows.Forms.Label()
Me.cmdPayAmt8 = New System.Windows.Forms.Button()
Me.cmdPayAmt7 = New System.Windows.Forms.Button()
Me.cmdPayAmt6 = New System.Windows.Forms.Button()
Me.cmdPayAmt5 = New System.Windows.Forms.Button()
Me.lblPayAmt4 = New System.Windows.Forms.Label()
Me.cmdPayAmt4 = New System.Windows.Forms.Button()
Me.cmdPayAmt3 = New System.Windows.Forms.Button()
Me.cmdPayAmt2 = New System.Windows.Forms.Button()
Me.cmdPayAmt1 = New System.Windows.Forms.Button()
Me.cmdCashAmt = New System.Windows.Forms.Button()
Me.cmdCheckAmt = New System.Windows.Forms.Button()
Me.lblPayAmt3 = New System.Windows.Forms.Label()
Me.lblPayAmt2 = New System.Windows.Forms.Label()
Me.lblPayAmt1 = New System.Windows.Forms.Label()
Me.lblCashAmt = New System.Windows.Forms.Label()
Me.lblCheckAmt = New System.Windows.Forms.Label()
Me.pnlMain = New System.Windows.Forms.Panel()
Me.C1SizerLight1 = New C1.Win.C1Sizer.C1SizerLight(Me.components)
Me.pnlTop.SuspendLayout()
CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).BeginInit()
Me.SuspendLayout()
'
'pnlTop
'
Me.pnlTop.BackColor = System.Drawing.Color.FromArgb(CType(CType(239, Byte), Integer), CType(CType(246, Byte), Integer), CType(CType(253, Byte), Integer))
Me.pnlTop.Controls.Add(Me.cmdOK)
Me.pnlTop.Controls.Add(Me.cmdExit)
Me.pnlTop.Controls.Add(Me.lblPayAmt8)
Me.pnlTop.Controls.Add(Me.lblPayAmt7)
Me.pnlTop.Controls.Add(Me.lblPayAmt6)
Me.pnlTop.Controls.Add(Me.lblPayAmt5)
Me.pnlTop.Controls.Add(Me.cmdPayAmt8)
Me.pnlTop.Controls.Add(Me.cmdPayAmt7)
Me.pnlTop.Controls.Add(Me.cmdPayAmt6)
Me.pnlTop.Controls.Add(Me.cmdPayAmt5)
Me.pnlTop.Controls.Add(Me.lblPayAmt4)
Me.pnlTop.Controls.Add(Me.cmdPayAmt4)
Me.pnlTop.Controls.Add(Me.cmdPayAmt3)
Me.pnlTop.Controls.Add(Me.cmdPayAmt2)
Me.pnlTop.Controls.Add(Me.cmdPayAmt1)
Me.pnlTop.Controls.Add(Me.cmdCashAmt)
Me.pnlTop.Controls.Add(Me.cmdCheckAmt)
Me.pnlTop.Controls.Add(Me.lblPayAmt3)
Me.pnlTop.Controls.Add(Me.lblPayAmt2)
Me.pnlTop.Controls.Add(Me.lblPayAmt1)
Me.pnlTop.Controls.Add(Me.lblCashAmt)
Me.pnlTop.Controls.Add(Me.lblCheckAmt)
Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
Me.pnlTop.Location = New System.Drawing.Point(0, 0)
Me.pnlTop.Margin = New System.Windows.Forms.Padding(4)
Me.pnlTop.Name = "pnlTop"
Me.pnlTop.Size = New System.Drawing.Size(342, 570)
Me.pnlTop.TabIndex = 2
'
'cmdOK
'
Me.cmdOK.BackColor = System.Drawing.SystemColors.ButtonFace
Me.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.Popup
Me.cmdOK.ForeColor = System.Drawing.Color.Black
Me.cmdOK.Location = New System.Drawing.Point(52, 504)
Me.cmdOK.Name = "cmdOK"
Me.cmdOK.Size = New System.Drawing.Size(100, 43)
Me.cmdOK.TabIndex = 134
Me.cmdOK.Text = "確定"
Me.cmdOK.UseVisualStyleBackColor = False
'
'cmdExit
'
Me.cmdExit.BackColor = System.Drawing.SystemColors.ButtonFace
Me.cmdExit.FlatStyle = System.Windows.Forms.FlatStyle.Popup
Me.cmdExit.ForeColor = System.Drawing.Color.Black
Me.cmdExit.Location = New System.Drawing.Point(188, 504)
Me.cmdExit.Name = "cmdExit"
Me.cmdExit.Size = New System.Drawing.Size(100, 43)
Me.cmdExit.TabIndex = 133
Me.cmdExit.Text = "取消"
Me.cmdExit.UseVisualStyleBackColor = False
'
'lblPayAmt8
'
Me.lblPayAmt8.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
Me.lblPayAmt8.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.lblPayAmt8.ForeColor = System.Drawing.Color.Blue
Me.lblPayAmt8.Location = New System.Drawing.Point(180, 431)
Me.lblPayAmt8.Name = "lblPayAmt8"
Me.lblPayAmt8.Size = New System.Drawing.Size(120, 36)
Me.lblPayAmt8.TabIndex = 132
Me.lblPayAmt8.Text = "999,999"
Me.lblPayAmt8.TextAlign = System.Drawing.ContentAlignment.MiddleRight
Me.lblPayAmt8.Visible = False
'
'lblPayAmt7
'
Me.lblPayAmt7.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
Me.lblPayAmt7.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.lblPayAmt7.ForeColor = System.Drawing.Color.Blue
Me.lblPayAmt7.Location = New System.Drawing.Point(180, 386)
Me.lblPayAmt7.Name = "lblPayAmt7"
Me.lblPayAmt7.Size = New System.Drawing.Size(120, 36)
Me.lblPayAmt7.TabIndex = 131
Me.lblPayAmt7.Text = "999,999"
Me.lblPayAmt7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
Me.lblPayAmt7.Visible = False
'
'lblPayAmt6
'
Me.lblPayAmt6.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
Me.lblPayAmt6.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.lblPayAmt6.ForeColor = System.Drawing.Color.Blue
Me.lblPayAmt6.Location = New System.Drawing.Point(180, 341)
Me.lblPayAmt6.Name = "lblPayAmt6"
Me.lblPayAmt6.Size = New System.Drawing.Size(120, 36)
Me.lblPayAmt6.TabIndex = 130
Me.lblPayAmt6.Text = "999,999"
Me.lblPayAmt6.TextAlign = System.Drawing.ContentAlignment.MiddleRight
Me.lblPayAmt6.Visible = False
'
'lblPayAmt5
'
Me.lblPayAmt5.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
Me.lblPayAmt5.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.lblPayAmt5.ForeColor = System.Drawing.Color.Blue
Me.lblPayAmt5.Location = New System.Drawing.Point(180, 296)
Me.lblPayAmt5.Name = "lblPayAmt5"
Me.lblPayAmt5.Size = New System.Drawing.Size(120, 36)
Me.lblPayAmt5.TabIndex = 129
Me.lblPayAmt5.Text = "999,999"
Me.lblPayAmt5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
Me.lblPayAmt5.Visible = False
'
'cmdPayAmt8
'
Me.cmdPayAmt8.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
Me.cmdPayAmt8.FlatStyle = System.Windows.Forms.FlatStyle.Popup
Me.cmdPayAmt8.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
Me.cmdPayAmt8.Location = New System.Drawing.Point(41, 431)
Me.cmdPayAmt8.Name = "cmdPayAmt8"
Me.cmdPayAmt8.Size = New System.Drawing.Size(135, 36)
Me.cmdPayAmt8.TabIndex = 128
Me.cmdPayAmt8.UseVisualStyleBackColor = False
Me.cmdPayAmt8.Visible = False
'
'cmdPayAmt7
'
Me.cmdPayAmt7.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
Me.cmdPayAmt7.FlatStyle = System.Windows.Forms.FlatStyle.Popup
Me.cmdPayAmt7.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
Me.cmdPayAmt7.Location = New System.Drawing.Point(41, 386)
Me.cmdPayAmt7.Name = "cmdPayAmt7"
Me.cmdPayAmt7.Size = New System.Drawing.Size(135, 36)
Me.cmdPayAmt7.TabIndex = 127
Me.cmdPayAmt7.UseVisualStyleBackColor = False
Me.cmdPayAmt7.Visible = False
'
'cmdPayAmt6
'
Me.cmdPayAmt6.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
Me.cmdPayAmt6.FlatStyle = System.Windows.Forms.FlatStyle.Popup
Me.cmdPayAmt6.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
Me.cmdPayAmt6.Location = New System.Drawing.Point(41, 341)
Me.cmdPayAmt6.Name = "cmdPayAmt6"
Me.cmdPayAmt6.Size = New System.Drawing.Size(135, 36)
Me.cmdPayAmt6.TabIndex = 126
Me.cmdPayAmt6.UseVisualStyleBackColor = False
Me.cmdPayAmt6.Visible = False
'
'cmdPayAmt5
'
Me.cmdPayAmt5.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
Me.cmdPayAmt5.FlatStyle = System.Windows.Forms.FlatStyle.Popup
Me.cmdPayAmt5.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
Me.cmdPayAmt5.Location = New System.Drawing.Point(41, 296)
Me.cmdPayAmt5.Name = "cmdPayAmt5"
Me.cmdPayAmt5.Size = New System.Drawing.Size(135, 36)
Me.cmdPayAmt5.TabIndex = 125
Me.cmdPayAmt5.UseVisualStyleBackColor = False
Me.cmdPayAmt5.Visible = False
'
'lblPayAmt4
'
Me.lblPayAmt4.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
Me.lblPayAmt4.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.lblPayAmt4.ForeColor = System.Drawing.Color.Blue
Me.lblPayAmt4.Location = New System.Drawing.Point(180, 251)
Me.lblPayAmt4.Name = "lblPayAmt4"
Me.lblPayAmt4.Size = New System.Drawing.Size(120, 36)
Me.lblPayAmt4.TabIndex = 124
Me.lblPayAmt4.Text = "999,999"
Me.lblPayAmt4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
'
'cmdPayAmt4
'
Me.cmdPayAmt4.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
Me.cmdPayAmt4.FlatStyle = System.Windows.Forms.FlatStyle.Popup
Me.cmdPayAmt4.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
Me.cmdPayAmt4.Location = New System.Drawing.Point(41, 251)
Me.cmdPayAmt4.Name = "cmdPayAmt4"
Me.cmdPayAmt4.Size = New System.Drawing.Size(135, 36)
Me.cmdPayAmt4.TabIndex = 123
Me.cmdPayAmt4.UseVisualStyleBackColor = False
'
'cmdPayAmt3
'
Me.cmdPayAmt3.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
Me.cmdPayAmt3.FlatStyle = System.Windows.Forms.FlatStyle.Popup
Me.cmdPayAmt3.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
Me.cmdPayAmt3.Location = New System.Drawing.Point(41, 206)
Me.cmdPayAmt3.Name = "cmdPayAmt3"
Me.cmdPayAmt3.Size = New System.Drawing.Size(135, 36)
Me.cmdPayAmt3.TabIndex = 121
Me.cmdPayAmt3.UseVisualStyleBackColor = False
'
'cmdPayAmt2
'
Me.cmdPayAmt2.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
Me.cmdPayAmt2.FlatStyle = System.Windows.Forms.FlatStyle.Popup
Me.cmdPayAmt2.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
Me.cmdPayAmt2.Location = New System.Drawing.Point(41, 161)
Me.cmdPayAmt2.Name = "cmdPayAmt2"
Me.cmdPayAmt2.Size = New System.Drawing.Size(135, 36)
Me.cmdPayAmt2.TabIndex = 120
Me.cmdPayAmt2.UseVisualStyleBackColor = False
'
'cmdPayAmt1
'
Me.cmdPayAmt1.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
Me.cmdPayAmt1.FlatStyle = System.Windows.Forms.FlatStyle.Popup
Me.cmdPayAmt1.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
Me.cmdPayAmt1.Location = New System.Drawing.Point(41, 116)
Me.cmdPayAmt1.Name = "cmdPayAmt1"
Me.cmdPayAmt1.Size = New System.Drawing.Size(135, 36)
Me.cmdPayAmt1.TabIndex = 119
Me.cmdPayAmt1.UseVisualStyleBackColor = False
'
'cmdCashAmt
'
Me.cmdCashAmt.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
Me.cmdCashAmt.FlatStyle = System.Windows.Forms.FlatStyle.Flat
Me.cmdCashAmt.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
Me.cmdCashAmt.Location = New System.Drawing.Point(41, 71)
Me.cmdCashAmt.Name = "cmdCashAmt"
Me.cmdCashAmt.Size = New System.Drawing.Size(135, 36)
Me.cmdCashAmt.TabIndex = 118
Me.cmdCashAmt.Text = "現金金額"
Me.cmdCashAmt.UseVisualStyleBackColor = False
'
'cmdCheckAmt
'
Me.cmdCheckAmt.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
Me.cmdCheckAmt.FlatStyle = System.Windows.Forms.FlatStyle.Popup
Me.cmdCheckAmt.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
Me.cmdCheckAmt.Location = New System.Drawing.Point(40, 22)
Me.cmdCheckAmt.Name = "cmdCheckAmt"
Me.cmdCheckAmt.Size = New System.Drawing.Size(135, 36)
Me.cmdCheckAmt.TabIndex = 117
Me.cmdCheckAmt.Text = "結帳金額"
Me.cmdCheckAmt.UseVisualStyleBackColor = False
'
'lblPayAmt3
'
Me.lblPayAmt3.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
Me.lblPayAmt3.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.lblPayAmt3.ForeColor = System.Drawing.Color.Blue
Me.lblPayAmt3.Location = New System.Drawing.Point(180, 206)
Me.lblPayAmt3.Name = "lblPayAmt3"
Me.lblPayAmt3.Size = New System.Drawing.Size(120, 36)
Me.lblPayAmt3.TabIndex = 115
Me.lblPayAmt3.Text = "999,999"
Me.lblPayAmt3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
'
'lblPayAmt2
'
Me.lblPayAmt2.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
Me.lblPayAmt2.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.lblPayAmt2.ForeColor = System.Drawing.Color.Blue
Me.lblPayAmt2.Location = New System.Drawing.Point(180, 161)
Me.lblPayAmt2.Name = "lblPayAmt2"
Me.lblPayAmt2.Size = New System.Drawing.Size(120, 36)
Me.lblPayAmt2.TabIndex = 114
Me.lblPayAmt2.Text = "999,999"
Me.lblPayAmt2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
'
'lblPayAmt1
'
Me.lblPayAmt1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
Me.lblPayAmt1.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.lblPayAmt1.ForeColor = System.Drawing.Color.Blue
Me.lblPayAmt1.Location = New System.Drawing.Point(180, 116)
Me.lblPayAmt1.Name = "lblPayAmt1"
Me.lblPayAmt1.Size = New System.Drawing.Size(120, 36)
Me.lblPayAmt1.TabIndex = 113
Me.lblPayAmt1.Text = "999,999"
Me.lblPayAmt1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
'
'lblCashAmt
'
Me.lblCashAmt.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
Me.lblCashAmt.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.lblCashAmt.ForeColor = System.Drawing.Color.Blue
Me.lblCashAmt.Location = New System.Drawing.Point(180, 74)
Me.lblCashAmt.Name = "lblCashAmt"
Me.lblCashAmt.Size = New System.Drawing.Size(120, 32)
Me.lblCashAmt.TabIndex = 112
Me.lblCashAmt.Text = "999,999"
Me.lblCashAmt.TextAlign = System.Drawing.ContentAlignment.MiddleRight
'
'lblCheckAmt
'
Me.lblCheckAmt.BackColor = System.Drawing.Color.White
Me.lblCheckAmt.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
Me.lblCheckAmt.ForeColor = System.Drawing.Color.Navy
Me.lblCheckAmt.Location = New System.Drawing.Point(180, 25)
Me.lblCheckAmt.Name = "lblCheckAmt"
Me.lblCheckAmt.Size = New System.Drawing.Size(120, 32)
Me.lblCheckAmt.TabIndex = 111
Me.lblCheckAmt.Text = "999,999"
Me.lblCheckAmt.TextAlign = System.Drawing.ContentAlignment.MiddleRight
'
'pnlMain
'
Me.pnlMain.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
Me.pnlMain.Location = New System.Drawing.Point(0, 570)
Me.pnlMain.Margin = New System.Windows.Forms.Padding(4)
Me.pnlMain.Name = "pnlMain"
Me.pnlMain.Size = New System.Drawing.Size(342, 0)
Me.pnlMain.TabIndex = 3
'
'C1SizerLight1
'
Me.C1SizerLight1.Enabled = False
Me.C1SizerLight1.ResizeFonts = False
Me.C1SizerLight1.SetAutoResize(Me, False)
'
'fmPayType
'
Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 16.0!)
Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
Me.ClientSize = New System.Drawing.Size(342, 570)
Me.Controls.Add(Me.pnlMain)
Me.Controls.Add(Me.pnlTop)
Me.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
Me.Margin = New System.Windows.Forms.Padding(4)
Me.MinimizeBox = False
Me.Name = "fmPayType"
Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
Me.Text = "fmPayType"
Me.pnlTop.ResumeLayout(False)
CType(Me.C1SizerLight1, System.ComponentModel.ISupportInitialize).EndInit()
Me.ResumeLayout(False)

End Sub
  Friend WithEvents pnlTop As System.Windows.Forms.Panel
  Friend WithEvents pnlMain As System.Windows.Forms.Panel
  Friend WithEvents C1SizerLight1 As C1.Win.C1Sizer.C1SizerLight
  Friend WithEvents lblPayAmt8 As System.Windows.Forms.Label
  Friend WithEvents lblPayAmt7 As System.Windows.Forms.Label
  Friend WithEvents lblPayAmt6 As System.Windows.Forms.Label
  Friend WithEvents lblPayAmt5 As System.Windows.Forms.Label
  Friend WithEvents cmdPayAmt8 As System.Windows.Forms.Button
  Friend WithEvents cmdPayAmt7 As System.Windows.Forms.Button
  Friend WithEvents cmdPayAmt6 As System.Windows.Forms.Button
  Friend WithEvents cmdPayAmt5 As System.Windows.Forms.Button
  Friend WithEvents lblPayAmt4 As System.Windows.Forms.Label
  Friend WithEvents cmdPayAmt4 As System.Windows.Forms.Button
  Friend WithEvents cmdPayAmt3 As System.Windows.Forms.Button
  Friend WithEvents cmdPayAmt2 As System.Windows.Forms.Button
  Friend WithEvents cmdPayAmt1 As System.Windows.Forms.Button
  Friend WithEvents cmdCashAmt As System.Windows.Forms.Button
  Friend WithEvents cmdCheckAmt As System.Windows.Forms.Button
  Friend WithEvents lblPayAmt3 As System.Windows.Forms.Label
  Friend WithEvents lblPayAmt2 As System.Windows.Forms.Label
  Friend WithEvents lblPayAmt1 As System.Windows.Forms.Label
  Friend WithEvents lblCashAmt As System.Windows.Forms.Label
  Friend WithEvents lblCheckAmt As System.Windows.Forms.Label
  Friend WithEvents cmdOK As System.Windows.Forms.Button
  Friend WithEvents cmdExit As System.Windows.Forms.Button
End Class
