Option Strict Off
Option Explicit On

''' <summary>
''' Code picker: a list of (code, name) rows in fgCode; the cashier picks a row and cmdOK (or a
''' double click) answers True with that row's code and name, cmdCancel (Esc, close box) answers
''' False and leaves the caller's variables as they were. Used through its default instance
''' (PickRST over a recordset, PickSQL over a query) or as an own instance whose fgCode the
''' caller fills with AddItem(code &amp; vbTab &amp; name) before PickList (fmPayType).
''' </summary>
Public Class frmCombo
    Inherits System.Windows.Forms.Form

    Friend WithEvents fgCode As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.fgCode = New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'fgCode: row 0 holds the captions, column 0 the code, column 1 the name
        '
        Me.fgCode.Cols = 2
        Me.fgCode.ExtendLastCol = True
        Me.fgCode.FixedCols = 0
        Me.fgCode.FixedRows = 1
        Me.fgCode.Location = New System.Drawing.Point(15, 15)
        Me.fgCode.Name = "fgCode"
        Me.fgCode.Rows = 1
        Me.fgCode.Size = New System.Drawing.Size(370, 380)
        Me.fgCode.TabIndex = 0
        '
        'cmdOK
        '
        Me.cmdOK.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.cmdOK.ForeColor = System.Drawing.Color.Black
        Me.cmdOK.Location = New System.Drawing.Point(80, 410)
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
        Me.cmdCancel.Location = New System.Drawing.Point(220, 410)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(100, 43)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = _T("取消", "")
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'frmCombo
        '
        Me.AcceptButton = Me.cmdOK
        Me.CancelButton = Me.cmdCancel
        Me.BackColor = System.Drawing.Color.FromArgb(255, 224, 192)
        Me.ClientSize = New System.Drawing.Size(400, 470)
        Me.Controls.Add(Me.fgCode)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.Font = New System.Drawing.Font("新細明體", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(136, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCombo"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = _T("請選擇", "")
        Me.TopMost = True
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Lets the cashier pick one of the rows already in fgCode under the captions psCodeCaption /
    ''' psNameCaption ("" = 代碼 / 名稱). True: psCode, psName = the picked row; False: cancelled
    ''' or no row, both unchanged.
    ''' </summary>
    Public Function PickList(ByRef psCode As Object, ByRef psName As Object, ByVal psCodeCaption As String, ByVal psNameCaption As String) As Boolean
        On Error GoTo ErrHand
        PickList = False
        fgCode(0, 0) = If(psCodeCaption = "", _T("代碼", ""), psCodeCaption)
        fgCode(0, 1) = If(psNameCaption = "", _T("名稱", ""), psNameCaption)
        fgCode.AutoSize(0, 1)
        If fgCode.Rows > 1 Then fgCode.Row = 1 Else fgCode.Row = -1
        ActiveControl = fgCode
        ' Mono keeps the last answer of a reused form until it is cleared.
        DialogResult = System.Windows.Forms.DialogResult.None
        If ShowDialog() <> System.Windows.Forms.DialogResult.OK Then GoTo EndFunc
        If fgCode.Row < 1 Then GoTo EndFunc
        psCode = fgCode(fgCode.Row, 0) & ""
        psName = fgCode(fgCode.Row, 1) & ""
        PickList = True
EndFunc:
        Exit Function
ErrHand:
        ErrorProc("PickList")
        Resume EndFunc
    End Function

    ''' <summary>PickList over the rows of pRS: its 1st column is the code, its 2nd (if any) the name.</summary>
    Public Function PickRST(ByVal pRS As FitsRS, ByRef psCode As Object, ByRef psName As Object, ByVal psCodeCaption As String, ByVal psNameCaption As String) As Boolean
        On Error GoTo ErrHand
        PickRST = False
        fgCode.Rows = 1
        Do While Not pRS.EOF
            fgCode.AddItem(pRS(0) & vbTab & If(pRS.FieldCount > 1, pRS(1), ""))
            pRS.MoveNext()
        Loop
        PickRST = PickList(psCode, psName, psCodeCaption, psNameCaption)
EndFunc:
        Exit Function
ErrHand:
        ErrorProc("PickRST")
        Resume EndFunc
    End Function

    ''' <summary>PickRST over the rows psSQL returns.</summary>
    Public Function PickSQL(ByVal psSQL As String, ByRef psCode As Object, ByRef psName As Object, ByVal psCodeCaption As String, ByVal psNameCaption As String) As Boolean
        On Error GoTo ErrHand
        PickSQL = False
        PickSQL = PickRST(goFC.Execute(psSQL, 0), psCode, psName, psCodeCaption, psNameCaption)
EndFunc:
        Exit Function
ErrHand:
        ErrorProc("PickSQL")
        Resume EndFunc
    End Function

    Private Sub fgCode_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles fgCode.DoubleClick
        If fgCode.Row >= 1 Then DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

End Class
