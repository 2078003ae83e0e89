Option Strict Off
Option Explicit On

''' <summary>
''' Shared message box, used through its default instance: frmMsg.ShowMsg(msg[, title[, flag]]).
''' Shows the message with 確定 (cmdOK, answers True) and 取消 (cmdCancel, Esc or the close box,
''' answers False). frmSure is the same box with its own buttons.
''' </summary>
Public Class frmMsg
    Inherits System.Windows.Forms.Form

    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents lblMsg As System.Windows.Forms.Label
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.lblMsg = New System.Windows.Forms.Label()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.pnlTop.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.FromArgb(239, 246, 253)
        Me.pnlTop.Controls.Add(Me.lblMsg)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Padding = New System.Windows.Forms.Padding(20)
        '
        'lblMsg
        '
        Me.lblMsg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblMsg.Font = New System.Drawing.Font("新細明體", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.lblMsg.ForeColor = System.Drawing.Color.Blue
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cmdOK.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdOK.ForeColor = System.Drawing.Color.Black
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(130, 43)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdCancel.ForeColor = System.Drawing.Color.Black
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(130, 43)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'frmMsg
        '
        Me.AcceptButton = Me.cmdOK
        Me.CancelButton = Me.cmdCancel
        Me.BackColor = System.Drawing.Color.FromArgb(255, 224, 192)
        Me.ClientSize = New System.Drawing.Size(480, 200)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.pnlTop)
        Me.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMsg"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.TopMost = True
        Me.pnlTop.ResumeLayout(False)
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Shows psMsg; True = 確定, False = 取消. psTitle is the window caption when it is a text
    ''' (one call passes 7: then the program ID stays the caption). pvFlag arrives as False or
    ''' "N" and changes nothing.
    ''' </summary>
    Public Function ShowMsg(ByVal psMsg As String, Optional ByVal psTitle As Object = "", Optional ByVal pvFlag As Object = False) As Boolean
        ShowMsg = ShowBox(psMsg, psTitle, _T("確定", ""), _T("取消", ""), True)
    End Function

    ''' <summary>
    ''' The box itself: psOKText on cmdOK (True), psCancelText on cmdCancel (False); pbOKDefault
    ''' gives cmdOK the focus, else cmdCancel. No error handler here: ErrorProc shows its
    ''' message through this box, so an error goes to the caller's handler instead.
    ''' </summary>
    Protected Function ShowBox(ByVal psMsg As String, ByVal psTitle As Object, ByVal psOKText As String, ByVal psCancelText As String, ByVal pbOKDefault As Boolean) As Boolean
        Dim liH As Integer
        ' Asked again while this box is open (an error raised under it): a second box answers.
        If Visible Then
            Using loBox As frmMsg = CType(Activator.CreateInstance(Me.GetType()), frmMsg)
                Return loBox.ShowBox(psMsg, psTitle, psOKText, psCancelText, pbOKDefault)
            End Using
        End If
        If TypeOf psTitle Is String AndAlso psTitle <> "" Then Text = psTitle Else Text = App.EXEName
        lblMsg.Text = psMsg
        cmdOK.Text = psOKText
        cmdCancel.Text = psCancelText
        liH = TextRenderer.MeasureText(psMsg & "", lblMsg.Font, New Size(440, 0), TextFormatFlags.WordBreak).Height
        pnlTop.Height = Math.Min(Math.Max(liH, 60), 600) + 40
        ClientSize = New Size(480, pnlTop.Height + 70)
        cmdOK.Location = New Point(90, pnlTop.Height + 14)
        cmdCancel.Location = New Point(260, pnlTop.Height + 14)
        ActiveControl = If(pbOKDefault, cmdOK, cmdCancel)
        ' Mono keeps the last answer of a reused form until it is cleared.
        DialogResult = System.Windows.Forms.DialogResult.None
        ShowBox = (ShowDialog() = System.Windows.Forms.DialogResult.OK)
    End Function

End Class
