Imports VB = Microsoft.VisualBasic
Imports System
Imports System.IO.Ports
Imports System.Threading
Imports System.Text
Imports System.Security.Cryptography

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class fmEDC
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Timer1 and ComPort are created inside this container, so disposing it also disposes
            ' the timer and the serial port.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Finally makes sure the base form is disposed even if disposing a component throws.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fmEDC))
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.lblDate = New System.Windows.Forms.Label()
        Me.lblProgID = New System.Windows.Forms.Label()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.lblMsg = New System.Windows.Forms.Label()
        Me.lblMode = New System.Windows.Forms.Label()
        Me.cmdExit = New System.Windows.Forms.Button()
        Me.pnlMain = New System.Windows.Forms.Panel()
        Me.cmdReadPort = New System.Windows.Forms.Button()
        Me.fgLog = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ComPort = New System.IO.Ports.SerialPort(Me.components)
        Me.pnlTop.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        CType(Me.fgLog, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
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
        Me.pnlTop.TabIndex = 3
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
        Me.lblDate.Visible = False
        '
        'lblProgID
        '
        Me.lblProgID.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.lblProgID.Font = New System.Drawing.Font("Times New Roman", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgID.Location = New System.Drawing.Point(12, 9)
        Me.lblProgID.Name = "lblProgID"
        Me.lblProgID.Size = New System.Drawing.Size(110, 26)
        Me.lblProgID.TabIndex = 1
        Me.lblProgID.Text = "lblProgID"
        Me.lblProgID.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblProgID.Visible = False
        '
        'lblTitle
        '
        Me.lblTitle.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblTitle.Font = New System.Drawing.Font("新細明體", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.lblTitle.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTitle.Location = New System.Drawing.Point(250, 1)
        Me.lblTitle.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(300, 35)
        Me.lblTitle.TabIndex = 0
        Me.lblTitle.Text = "EDC "
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlBottom
        '
        Me.pnlBottom.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.pnlBottom.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlBottom.Controls.Add(Me.lblMsg)
        Me.pnlBottom.Controls.Add(Me.lblMode)
        Me.pnlBottom.Controls.Add(Me.cmdExit)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 479)
        Me.pnlBottom.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(792, 41)
        Me.pnlBottom.TabIndex = 4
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
        Me.lblMode.ForeColor = System.Drawing.Color.Red
        Me.lblMode.Location = New System.Drawing.Point(9, 9)
        Me.lblMode.Name = "lblMode"
        Me.lblMode.Size = New System.Drawing.Size(146, 26)
        Me.lblMode.TabIndex = 11
        Me.lblMode.Text = "lblMode"
        Me.lblMode.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmdExit
        '
        Me.cmdExit.Font = New System.Drawing.Font("新細明體", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdExit.Location = New System.Drawing.Point(680, 1)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(108, 35)
        Me.cmdExit.TabIndex = 10
        Me.cmdExit.Text = "離開"
        Me.cmdExit.UseVisualStyleBackColor = True
        '
        'pnlMain
        '
        Me.pnlMain.BackColor = System.Drawing.Color.LightGray
        Me.pnlMain.Controls.Add(Me.fgLog)
        Me.pnlMain.Controls.Add(Me.cmdReadPort)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(0, 40)
        Me.pnlMain.Margin = New System.Windows.Forms.Padding(4)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(792, 439)
        Me.pnlMain.TabIndex = 5
        '
        'cmdReadPort
        '
        Me.cmdReadPort.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.cmdReadPort.Location = New System.Drawing.Point(342, 381)
        Me.cmdReadPort.Name = "cmdReadPort"
        Me.cmdReadPort.Size = New System.Drawing.Size(108, 51)
        Me.cmdReadPort.TabIndex = 23
        Me.cmdReadPort.Text = "確 認"
        Me.cmdReadPort.UseVisualStyleBackColor = True
        Me.cmdReadPort.Visible = False
        '
        'fgLog
        '
        Me.fgLog.Cols = 2
        Me.fgLog.ColumnInfo = "2,0,0,0,0,130,Columns:"
        Me.fgLog.ExtendLastCol = True
        Me.fgLog.FixedCols = 0
        Me.fgLog.GridColorFixed = System.Drawing.SystemColors.ControlDark
        Me.fgLog.Location = New System.Drawing.Point(13, 22)
        Me.fgLog.Name = "fgLog"
        Me.fgLog.NodeClosedPicture = Nothing
        Me.fgLog.NodeOpenPicture = Nothing
        Me.fgLog.OutlineCol = -1
        Me.fgLog.RowHeightMin = 30
        Me.fgLog.SelectionMode = C1.Win.C1FlexGrid.Classic.SelModeSettings.flexSelectionByRow
        Me.fgLog.Size = New System.Drawing.Size(767, 389)
        Me.fgLog.StyleInfo = resources.GetString("fgLog.StyleInfo")
        Me.fgLog.TabIndex = 22
        Me.fgLog.TreeColor = System.Drawing.Color.DarkGray
        Me.fgLog.VisualStyle = C1.Win.C1FlexGrid.VisualStyle.Office2010Blue
        '
        'ComPort
        '
        Me.ComPort.DataBits = 7
        Me.ComPort.DtrEnable = True
        Me.ComPort.Parity = System.IO.Ports.Parity.Even
        '
        'fmEDC
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(792, 520)
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.pnlBottom)
        Me.Controls.Add(Me.pnlTop)
        Me.Name = "fmEDC"
        Me.Text = "fmEDC"
        Me.pnlTop.ResumeLayout(False)
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        CType(Me.fgLog, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    ''' <summary>
    ''' WithEvents lets Handles clauses attach event handlers to these fields; assigning a different
    ''' object to one of them moves those handlers to the new object.
    ''' </summary>
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    ''' <summary>
    ''' lblDate and lblProgID start hidden, so code has to set Visible before either label shows.
    ''' </summary>
    Friend WithEvents lblDate As System.Windows.Forms.Label
    Friend WithEvents lblProgID As System.Windows.Forms.Label
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents lblMsg As System.Windows.Forms.Label
    Friend WithEvents lblMode As System.Windows.Forms.Label
    Friend WithEvents cmdExit As System.Windows.Forms.Button
    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, so its handler can update controls
    ''' directly, and it raises nothing until Enabled is set or Start is called.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    ''' <summary>
    ''' Set up with two columns, none fixed, the last one stretched to fill the grid width, and
    ''' whole-row selection.
    ''' </summary>
    Friend WithEvents fgLog As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    ''' <summary>
    ''' Only data bits, even parity and DTR are set here. Port name and baud rate keep the
    ''' SerialPort defaults until they are assigned, and PortName cannot be changed while the port
    ''' is open.
    ''' </summary>
    Friend WithEvents ComPort As System.IO.Ports.SerialPort
    ''' <summary>
    ''' Starts hidden, so it cannot be clicked until code makes it visible.
    ''' </summary>
    Friend WithEvents cmdReadPort As System.Windows.Forms.Button

#Region "Global Variables"
    '-----------------------------------Command_Code-----------------------------------'
    Private Declare Function ECRCOMM Lib "c:\ecr\ECRCOMM.dll" () As Integer

    ''' <summary>
    ''' A class-level Dim declares a private field; this Boolean starts False until assigned.
    ''' </summary>
    Dim mbFlag_RUNNING As Boolean

    'Control Code
    Const STX As Char = Chr(2)
    ''' <summary>
    ''' These are ASCII control characters with decimal codes; for example NAK is Chr(21), which is
    ''' 0x15.
    ''' </summary>
    Const ETX As Char = Chr(3)
    Const EOT As Char = Chr(4)
    Const ENQ As Char = Chr(5)
    Const ACK As Char = Chr(6)
    Const NAK As Char = Chr(21)
    Const LF As Char = Chr(10)
    Const CR As Char = Chr(13)
    Const ESC As Char = Chr(27)
    Const SPA As Char = Chr(32)

    'Global Variables Operation Control
    Dim miPtr As IntPtr
    ''' <summary>
    ''' mbOK starts False, and the two counters below start at 0 until code assigns them.
    ''' </summary>
    Dim mbOK As Boolean
    Dim miTimeOut As Integer
    Dim miTimeCount As Integer

    'Global Variables Operation Data
    Dim msPort As String
    ''' <summary>
    ''' These strings start as Nothing until assigned.
    ''' </summary>
    Dim msPortSetting As String
    Dim msBaudRate As String
    Dim miMsgLen As Integer

    ''' <summary>
    ''' Each Pos field pairs with the Len field declared right after it; all six start at 0.
    ''' </summary>
    Dim miEDCAmountPos As Integer
    Dim miEDCAmountLen As Integer
    Dim miApprCodePos As Integer
    Dim miApprCodeLen As Integer
    Dim miRespCodePos As Integer
    Dim miRespCodeLen As Integer

    'Global Variables Request Data
    Dim msEDCType As String
    ''' <summary>
    ''' Like the other string fields, these start as Nothing until assigned.
    ''' </summary>
    Dim msDirectType As String
    Dim msCardNo As String
    Dim msApprCode As String
    Dim msRespCode As String

#End Region

End Class
