Option Strict Off
Option Explicit On

''' <summary>
''' Record list, used through its default instance: frmSelect.PickRST(rs, "caption|caption|...",
''' title, True, 0) shows every row of a recordset in fgList, one column per field, under the
''' given captions. cmdOK (or a double click) answers True, cmdCancel (Esc, close box) False.
''' </summary>
Public Class frmSelect
    Inherits System.Windows.Forms.Form

    Friend WithEvents fgList As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.fgList = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'fgList
        '
        Me.fgList.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.fgList.FixedCols = 0
        Me.fgList.Location = New System.Drawing.Point(15, 15)
        Me.fgList.Name = "fgList"
        Me.fgList.Size = New System.Drawing.Size(770, 450)
        Me.fgList.TabIndex = 0
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cmdOK.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdOK.ForeColor = System.Drawing.Color.Black
        Me.cmdOK.Location = New System.Drawing.Point(280, 480)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(100, 43)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Text = _T("確定", "")
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdCancel.ForeColor = System.Drawing.Color.Black
        Me.cmdCancel.Location = New System.Drawing.Point(420, 480)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(100, 43)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = _T("離開", "")
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'frmSelect
        '
        Me.AcceptButton = Me.cmdOK
        Me.CancelButton = Me.cmdCancel
        Me.BackColor = System.Drawing.Color.FromArgb(255, 224, 192)
        Me.ClientSize = New System.Drawing.Size(800, 540)
        Me.Controls.Add(Me.fgList)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.MinimizeBox = False
        Me.Name = "frmSelect"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.TopMost = True
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Lists the rows of pRS under the captions of psColDef (one per field, "|"-separated) with
    ''' psTitle as caption ("" = 資料明細). True = cmdOK. pbX and piY arrive as True and 0 and
    ''' change nothing.
    ''' </summary>
    Public Function PickRST(ByVal pRS As FitsRS, ByVal psColDef As String, ByVal psTitle As String, ByVal pbX As Boolean, ByVal piY As Integer) As Boolean
        Dim liCol As Integer
        Dim lsLine As String
        On Error GoTo ErrHand
        PickRST = False
        Text = If(psTitle = "", _T("資料明細", ""), psTitle)
        fgList.Rows = 1
        fgList.FormatString = psColDef
        If fgList.Cols < pRS.FieldCount Then fgList.Cols = pRS.FieldCount
        Do While Not pRS.EOF
            lsLine = pRS(0)
            For liCol = 1 To pRS.FieldCount - 1
                lsLine = lsLine & vbTab & pRS(liCol)
            Next
            fgList.AddItem(lsLine)
            pRS.MoveNext()
        Loop
        fgList.AutoSize(0, fgList.Cols - 1)
        If fgList.Rows > 1 Then fgList.Row = 1 Else fgList.Row = -1
        ActiveControl = fgList
        ' Mono keeps the last answer of a reused form until it is cleared.
        DialogResult = System.Windows.Forms.DialogResult.None
        PickRST = (ShowDialog() = System.Windows.Forms.DialogResult.OK)
EndFunc:
        Exit Function
ErrHand:
        ErrorProc("PickRST")
        Resume EndFunc
    End Function

    Private Sub fgList_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles fgList.DoubleClick
        If fgList.Row >= 1 Then DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

End Class
