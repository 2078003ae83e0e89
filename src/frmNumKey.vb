Option Strict Off
Option Explicit On

''' <summary>
''' Numeric keypad, used through its default instance: frmNumKey.ShowInput(value, prompt[,
''' proposed value]). The keys (cmdKey0..) add to txtInput, which also takes typing; ← removes the
''' last character. cmdOK answers True and hands back the text, cmdCancel (Esc, close box)
''' answers False and leaves the caller's variable as it was. frmANumKey is the same form with
''' letter keys.
''' </summary>
Public Class frmNumKey
    Inherits System.Windows.Forms.Form

    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents lblPrompt As System.Windows.Forms.Label
    Friend WithEvents txtInput As System.Windows.Forms.TextBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button

    Public Sub New()
        Me.New("789456123.0←", 3)
    End Sub

    ''' <summary>Builds the form with one key per character of psKeys, piCols keys a row.</summary>
    Protected Sub New(ByVal psKeys As String, ByVal piCols As Integer)
        Dim liKey As Integer, liW As Integer, liH As Integer
        Dim loKey As System.Windows.Forms.Button
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.lblPrompt = New System.Windows.Forms.Label()
        Me.txtInput = New System.Windows.Forms.TextBox()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        liW = Math.Max(360, piCols * 56 + 40)
        liH = 110 + ((Len(psKeys) + piCols - 1) \ piCols) * 52
        '
        'pnlTop
        '
        Me.pnlTop.BackColor = System.Drawing.Color.FromArgb(239, 246, 253)
        Me.pnlTop.Controls.Add(Me.lblPrompt)
        Me.pnlTop.Controls.Add(Me.txtInput)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(liW, liH)
        '
        'lblPrompt
        '
        Me.lblPrompt.ForeColor = System.Drawing.Color.Blue
        Me.lblPrompt.Location = New System.Drawing.Point(20, 10)
        Me.lblPrompt.Name = "lblPrompt"
        Me.lblPrompt.Size = New System.Drawing.Size(liW - 40, 40)
        Me.lblPrompt.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtInput
        '
        Me.txtInput.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtInput.Location = New System.Drawing.Point(20, 55)
        Me.txtInput.Name = "txtInput"
        Me.txtInput.Size = New System.Drawing.Size(liW - 40, 30)
        Me.txtInput.TabIndex = 0
        '
        'cmdKey0.. : one button per key character
        '
        For liKey = 0 To Len(psKeys) - 1
            loKey = New System.Windows.Forms.Button()
            loKey.BackColor = System.Drawing.Color.FromArgb(192, 192, 255)
            loKey.FlatStyle = System.Windows.Forms.FlatStyle.Popup
            loKey.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
            loKey.Location = New System.Drawing.Point((liW - piCols * 56) \ 2 + (liKey Mod piCols) * 56, 95 + (liKey \ piCols) * 52)
            loKey.Name = "cmdKey" & liKey
            loKey.Size = New System.Drawing.Size(52, 48)
            loKey.TabStop = False
            loKey.Text = psKeys.Substring(liKey, 1)
            loKey.UseVisualStyleBackColor = False
            AddHandler loKey.Click, AddressOf cmdKey_Click
            Me.pnlTop.Controls.Add(loKey)
        Next
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdOK.ForeColor = System.Drawing.Color.Black
        Me.cmdOK.Location = New System.Drawing.Point(liW \ 2 - 120, liH + 14)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(100, 43)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Text = _T("確定", "")
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdCancel.ForeColor = System.Drawing.Color.Black
        Me.cmdCancel.Location = New System.Drawing.Point(liW \ 2 + 20, liH + 14)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(100, 43)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = _T("取消", "")
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'frmNumKey
        '
        Me.AcceptButton = Me.cmdOK
        Me.CancelButton = Me.cmdCancel
        Me.BackColor = System.Drawing.Color.FromArgb(255, 224, 192)
        Me.ClientSize = New System.Drawing.Size(liW, liH + 70)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.pnlTop)
        Me.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = Me.GetType().Name
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = _T("請輸入", "")
        Me.TopMost = True
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Asks for a value under psPrompt, starting from psDefault. True: psValue = the text typed
    ''' (may be ""); False: cancelled, psValue unchanged.
    ''' </summary>
    Public Function ShowInput(ByRef psValue As Object, ByVal psPrompt As String, Optional ByVal psDefault As String = "") As Boolean
        On Error GoTo ErrHand
        ShowInput = False
        lblPrompt.Text = psPrompt
        txtInput.Text = psDefault & ""
        txtInput.SelectAll()
        ActiveControl = txtInput
        ' Mono keeps the last answer of a reused form until it is cleared.
        DialogResult = System.Windows.Forms.DialogResult.None
        If ShowDialog() <> System.Windows.Forms.DialogResult.OK Then GoTo EndFunc
        psValue = txtInput.Text
        ShowInput = True
EndFunc:
        Exit Function
ErrHand:
        ErrorProc("ShowInput")
        Resume EndFunc
    End Function

    Private Sub cmdKey_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim lsKey As String = CType(sender, System.Windows.Forms.Button).Text
        ' A key replaces the selected text (the proposed value is selected at first), ← removes
        ' the selection or the character before the caret.
        If lsKey = "←" Then
            If txtInput.SelectionLength = 0 AndAlso txtInput.SelectionStart > 0 Then txtInput.Select(txtInput.SelectionStart - 1, 1)
            txtInput.SelectedText = ""
        Else
            txtInput.SelectedText = lsKey
        End If
        txtInput.Focus()
    End Sub

End Class
