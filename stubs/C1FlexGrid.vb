' Stand-in for the ComponentOne FlexGrid Classic grid (C1.Win.C1FlexGrid.Classic.C1FlexGridClassic)
' and the C1.Win.C1FlexGrid enums the program uses. Only the members src/ calls (and the few the
' in-house GridFunc/FitsGrid helpers forward: FormatString, Editable, HighLight, Col, Sort).
' The cells are kept in the control itself (grids used as hidden data tables need no window);
' the control paints them (fixed rows shaded, selected rows highlighted, scroll bars).
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace C1.Win.C1FlexGrid

    Public Enum AggregateEnum
        Sum = 1
    End Enum

    Public Enum VisualStyle
        Office2010Blue = 1
    End Enum

    <Flags()>
    Public Enum FileFlags
        IncludeFixedCells = 1
    End Enum

    Public Enum FileFormatEnum
        TextComma = 1
    End Enum

    Public Enum HighLightEnum
        Always = 0
        Never = 1
    End Enum

End Namespace

Namespace C1.Win.C1FlexGrid.Classic

    ' Both spellings appear in the designers; equal values.
    Public Enum SelModeSettings
        flexSelectionByRow = 1
        ByRow = 1
        flexSelectionListBox = 3
        ListBox = 3
    End Enum

    Public Enum CellPropertySettings
        flexcpBackColor = 6
    End Enum

    Public Enum EditableSettings
        flexEDNone = 0
    End Enum

    Public Enum ExplorerBarSettings
        flexExNone = 0
        flexExSortShow = 5
        SortShow = 5
    End Enum

    Public Enum SortSettings
        flexSortNumericDescending = 4
    End Enum

    Public Class C1FlexGridClassic
        Inherits Control
        Implements ISupportInitialize

        Private Class GridRow
            Public Cells() As Object
            Public BackColors() As Color
            Public Data As Object
            Public Selected As Boolean
        End Class

        Private Class GridCol
            Public Width As Integer = 80
            Public Hidden As Boolean
            Public DataType As Type
            Public Align As HorizontalAlignment = HorizontalAlignment.Left
            Public AlignSet As Boolean
        End Class

        Private mvRows As New List(Of GridRow)
        Private mvCols As New List(Of GridCol)
        Private mvFixedRows As Integer = 1
        Private mvFixedCols As Integer = 1
        Private mvFrozenCols As Integer
        Private mvRow As Integer = -1
        Private mvCol As Integer
        Private mvTopRow As Integer = 1
        Private mvLeftPx As Integer
        Private mvSortCol As Integer = -1
        Private mvSortDesc As Boolean
        Private mvInLayout As Boolean
        Private WithEvents vsb As New VScrollBar
        Private WithEvents hsb As New HScrollBar

        Public Property SelectionMode As SelModeSettings = SelModeSettings.flexSelectionByRow
        Public Property ExplorerBar As ExplorerBarSettings
        Public Property ExtendLastCol As Boolean
        Public Property RowHeightMin As Integer
        Public Property StyleInfo As String
        Public Property GridColorFixed As Color = SystemColors.ControlDark
        Public Property TreeColor As Color
        Public Property NodeOpenPicture As Image
        Public Property NodeClosedPicture As Image
        Public Property OutlineCol As Integer = -1
        Public Property VisualStyle As C1.Win.C1FlexGrid.VisualStyle
        Public Property ScrollBars As ScrollBars = ScrollBars.Both
        Public Property Editable As EditableSettings
        Public Property HighLight As C1.Win.C1FlexGrid.HighLightEnum

        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
            BackColor = SystemColors.Window
            vsb.Visible = False
            hsb.Visible = False
            Controls.Add(vsb)
            Controls.Add(hsb)
            Cols = 10
            Rows = 1
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            Invalidate()
        End Sub

#Region "cells"
        Default Public Property Item(ByVal piRow As Integer, ByVal piCol As Integer) As Object
            Get
                CheckCell(piRow, piCol)
                Return mvRows(piRow).Cells(piCol)
            End Get
            Set(ByVal value As Object)
                CheckCell(piRow, piCol)
                mvRows(piRow).Cells(piCol) = ConvertCell(piCol, value)
                Invalidate()
            End Set
        End Property

        Private Sub CheckCell(ByVal piRow As Integer, ByVal piCol As Integer)
            If piRow < 0 OrElse piRow >= mvRows.Count OrElse piCol < 0 OrElse piCol >= mvCols.Count Then
                Throw New IndexOutOfRangeException("Cell (" & piRow & "," & piCol & ") is out of range.")
            End If
        End Sub

        Private Function ConvertCell(ByVal piCol As Integer, ByVal pvValue As Object) As Object
            Dim ldValue As Decimal
            If pvValue Is Nothing OrElse TypeOf pvValue Is DBNull Then Return Nothing
            Dim ltType As Type = mvCols(piCol).DataType
            If ltType Is GetType(Decimal) AndAlso TypeOf pvValue Is String Then
                If Decimal.TryParse(CStr(pvValue), NumberStyles.Any, CultureInfo.CurrentCulture, ldValue) Then Return ldValue
            ElseIf ltType Is GetType(String) Then
                Return Convert.ToString(pvValue)
            End If
            Return pvValue
        End Function

        Private Function CellText(ByVal piRow As Integer, ByVal piCol As Integer) As String
            Return Convert.ToString(mvRows(piRow).Cells(piCol))
        End Function

        Public Property Rows As Integer
            Get
                Return mvRows.Count
            End Get
            Set(ByVal value As Integer)
                If value < 0 Then value = 0
                If mvRows.Count > value Then mvRows.RemoveRange(value, mvRows.Count - value)
                Do While mvRows.Count < value
                    mvRows.Add(NewRow())
                Loop
                If mvRow >= value Then mvRow = -1
                Invalidate()
            End Set
        End Property

        Public Property Cols As Integer
            Get
                Return mvCols.Count
            End Get
            Set(ByVal value As Integer)
                If value < 0 Then value = 0
                If mvCols.Count > value Then mvCols.RemoveRange(value, mvCols.Count - value)
                Do While mvCols.Count < value
                    mvCols.Add(New GridCol)
                Loop
                For Each lvRow As GridRow In mvRows
                    ReDim Preserve lvRow.Cells(value - 1)
                    If lvRow.BackColors IsNot Nothing Then ReDim Preserve lvRow.BackColors(value - 1)
                Next
                Invalidate()
            End Set
        End Property

        Private Function NewRow() As GridRow
            Dim lvRow As New GridRow
            ReDim lvRow.Cells(mvCols.Count - 1)
            Return lvRow
        End Function

        Public Property FixedRows As Integer
            Get
                Return mvFixedRows
            End Get
            Set(ByVal value As Integer)
                mvFixedRows = value
                If Rows < value Then Rows = value
                mvTopRow = value
                Invalidate()
            End Set
        End Property

        Public Property FixedCols As Integer
            Get
                Return mvFixedCols
            End Get
            Set(ByVal value As Integer)
                mvFixedCols = value
                If Cols < value Then Cols = value
                Invalidate()
            End Set
        End Property

        Public Property FrozenCols As Integer
            Get
                Return mvFrozenCols
            End Get
            Set(ByVal value As Integer)
                mvFrozenCols = value
                Invalidate()
            End Set
        End Property

        ' Designer string "n,0,0,0,0,145,Columns:": the first number is the column count.
        Private mvColumnInfo As String
        Public Property ColumnInfo As String
            Get
                Return mvColumnInfo
            End Get
            Set(ByVal value As String)
                Dim liCols As Integer
                mvColumnInfo = value
                If value <> "" AndAlso Integer.TryParse(value.Split(","c)(0), liCols) Then Cols = liCols
            End Set
        End Property

        ' "^center|>right|<left|plain": sets Cols, the captions of row 0 and the column alignment.
        Private mvFormatString As String
        Public Property FormatString As String
            Get
                Return mvFormatString
            End Get
            Set(ByVal value As String)
                Dim lsCaps() As String
                Dim lsCap As String
                Dim liCol As Integer
                mvFormatString = value
                lsCaps = If(value, "").Split("|"c)
                Cols = lsCaps.Length
                If Rows < 1 Then Rows = 1
                For liCol = 0 To lsCaps.Length - 1
                    lsCap = lsCaps(liCol)
                    If lsCap.StartsWith("^") OrElse lsCap.StartsWith(">") OrElse lsCap.StartsWith("<") Then
                        mvCols(liCol).Align = If(lsCap(0) = "^"c, HorizontalAlignment.Center, If(lsCap(0) = ">"c, HorizontalAlignment.Right, HorizontalAlignment.Left))
                        mvCols(liCol).AlignSet = True
                        lsCap = lsCap.Substring(1)
                    End If
                    mvRows(0).Cells(liCol) = lsCap
                Next
                Invalidate()
            End Set
        End Property

        Public Sub AddItem(ByVal psItem As String)
            Dim lsCells() As String = If(psItem, "").Split(ControlChars.Tab)
            Dim lvRow As GridRow = NewRow()
            Dim liCol As Integer
            For liCol = 0 To Math.Min(lsCells.Length, mvCols.Count) - 1
                lvRow.Cells(liCol) = ConvertCell(liCol, lsCells(liCol))
            Next
            mvRows.Add(lvRow)
            Invalidate()
        End Sub

        Public Property ColDataType(ByVal piCol As Integer) As Type
            Get
                Return mvCols(piCol).DataType
            End Get
            Set(ByVal value As Type)
                mvCols(piCol).DataType = value
            End Set
        End Property

        Public Property ColHidden(ByVal piCol As Integer) As Boolean
            Get
                Return mvCols(piCol).Hidden
            End Get
            Set(ByVal value As Boolean)
                mvCols(piCol).Hidden = value
                Invalidate()
            End Set
        End Property

        Public Property ColWidth(ByVal piCol As Integer) As Integer
            Get
                Return mvCols(piCol).Width
            End Get
            Set(ByVal value As Integer)
                mvCols(piCol).Width = value
                Invalidate()
            End Set
        End Property

        Public Property RowData(ByVal piRow As Integer) As Object
            Get
                Return mvRows(piRow).Data
            End Get
            Set(ByVal value As Object)
                mvRows(piRow).Data = value
            End Set
        End Property

        Public Property Cell(ByVal piSetting As CellPropertySettings, ByVal piRow1 As Integer, ByVal piCol1 As Integer, ByVal piRow2 As Integer, ByVal piCol2 As Integer) As Object
            Get
                CheckCell(piRow1, piCol1)
                If mvRows(piRow1).BackColors Is Nothing Then Return Color.Empty
                Return mvRows(piRow1).BackColors(piCol1)
            End Get
            Set(ByVal value As Object)
                Dim liRow, liCol As Integer
                CheckCell(piRow1, piCol1)
                CheckCell(piRow2, piCol2)
                For liRow = Math.Min(piRow1, piRow2) To Math.Max(piRow1, piRow2)
                    If mvRows(liRow).BackColors Is Nothing Then ReDim mvRows(liRow).BackColors(mvCols.Count - 1)
                    For liCol = Math.Min(piCol1, piCol2) To Math.Max(piCol1, piCol2)
                        mvRows(liRow).BackColors(liCol) = CType(value, Color)
                    Next
                Next
                Invalidate()
            End Set
        End Property

        ' Exact match of the cell text in one column, from piStartRow on; -1 when absent.
        Public Function FindRow(ByVal psText As String, ByVal piStartRow As Integer, ByVal piCol As Integer) As Integer
            Return FindRow(CObj(psText), piStartRow, piCol, False)
        End Function

        Public Function FindRow(ByVal pvValue As Object, ByVal piStartRow As Integer, ByVal piCol As Integer, ByVal pbWrap As Boolean) As Integer
            Dim lsText As String = Convert.ToString(pvValue)
            Dim liRow As Integer
            For liRow = Math.Max(piStartRow, 0) To mvRows.Count - 1
                If CellText(liRow, piCol) = lsText Then Return liRow
            Next
            If pbWrap Then
                For liRow = 0 To Math.Min(piStartRow, mvRows.Count) - 1
                    If CellText(liRow, piCol) = lsText Then Return liRow
                Next
            End If
            Return -1
        End Function

        ' Sum of the cells of the range that read as numbers (blank and text cells are skipped).
        Public Function Aggregate(ByVal piFunc As C1.Win.C1FlexGrid.AggregateEnum, ByVal piRow1 As Integer, ByVal piCol1 As Integer, ByVal piRow2 As Integer, ByVal piCol2 As Integer) As Double
            Dim ldSum As Double
            Dim ldValue As Double
            Dim liRow, liCol As Integer
            For liRow = Math.Max(Math.Min(piRow1, piRow2), 0) To Math.Min(Math.Max(piRow1, piRow2), mvRows.Count - 1)
                For liCol = Math.Min(piCol1, piCol2) To Math.Max(piCol1, piCol2)
                    If Double.TryParse(CellText(liRow, liCol), NumberStyles.Any, CultureInfo.CurrentCulture, ldValue) Then ldSum += ldValue
                Next
            Next
            Return ldSum
        End Function

        ' Write-only like the original: sorts the scrollable rows by the current column.
        Public WriteOnly Property Sort As SortSettings
            Set(ByVal value As SortSettings)
                SortRows(mvCol, True, True)
            End Set
        End Property

        Private Sub SortRows(ByVal piCol As Integer, ByVal pbNumeric As Boolean, ByVal pbDesc As Boolean)
            Dim lvCur As GridRow = If(mvRow >= mvFixedRows AndAlso mvRow < mvRows.Count, mvRows(mvRow), Nothing)
            Dim lvList As List(Of GridRow) = mvRows.GetRange(mvFixedRows, Math.Max(mvRows.Count - mvFixedRows, 0))
            Dim lvOrder As New Dictionary(Of GridRow, Integer)
            For Each lvRow As GridRow In lvList
                lvOrder(lvRow) = lvOrder.Count
            Next
            lvList.Sort(Function(a As GridRow, b As GridRow)
                            Dim liCmp As Integer = CompareCells(a.Cells(piCol), b.Cells(piCol), pbNumeric)
                            If pbDesc Then liCmp = -liCmp
                            If liCmp = 0 Then liCmp = lvOrder(a).CompareTo(lvOrder(b))
                            Return liCmp
                        End Function)
            mvRows.RemoveRange(mvFixedRows, lvList.Count)
            mvRows.AddRange(lvList)
            If lvCur IsNot Nothing Then mvRow = mvRows.IndexOf(lvCur)
            Invalidate()
        End Sub

        Private Shared Function CompareCells(ByVal pvA As Object, ByVal pvB As Object, ByVal pbNumeric As Boolean) As Integer
            Dim ldA, ldB As Decimal
            Dim lsA As String = Convert.ToString(pvA)
            Dim lsB As String = Convert.ToString(pvB)
            If pbNumeric AndAlso Decimal.TryParse(lsA, NumberStyles.Any, CultureInfo.CurrentCulture, ldA) _
               AndAlso Decimal.TryParse(lsB, NumberStyles.Any, CultureInfo.CurrentCulture, ldB) Then
                Return ldA.CompareTo(ldB)
            End If
            Return String.Compare(lsA, lsB, StringComparison.CurrentCulture)
        End Function

        ' Column widths to fit the texts of columns piCol1..piCol2 (all rows).
        Public Shadows Sub AutoSize(ByVal piCol1 As Integer, ByVal piCol2 As Integer)
            Dim liCol, liRow, liWidth As Integer
            Dim lsText As String
            For liCol = Math.Max(piCol1, 0) To Math.Min(piCol2, mvCols.Count - 1)
                liWidth = 20
                For liRow = 0 To mvRows.Count - 1
                    lsText = CellText(liRow, liCol)
                    If lsText <> "" Then liWidth = Math.Max(liWidth, TextRenderer.MeasureText(lsText, Font).Width + 10)
                Next
                mvCols(liCol).Width = liWidth
            Next
            Invalidate()
        End Sub
#End Region

#Region "current row and selection"
        Public Property Row As Integer
            Get
                Return mvRow
            End Get
            Set(ByVal value As Integer)
                If value < -1 OrElse value >= mvRows.Count Then Throw New IndexOutOfRangeException("Row " & value & " is out of range.")
                For Each lvRow As GridRow In mvRows
                    lvRow.Selected = False
                Next
                mvRow = value
                If value >= 0 Then mvRows(value).Selected = True
                Invalidate()
            End Set
        End Property

        Public Property Col As Integer
            Get
                Return mvCol
            End Get
            Set(ByVal value As Integer)
                mvCol = value
            End Set
        End Property

        Public ReadOnly Property SelectedRows As Integer
            Get
                Return mvRows.FindAll(Function(r) r.Selected).Count
            End Get
        End Property

        Public ReadOnly Property SelectedRow(ByVal piIndex As Integer) As Integer
            Get
                Dim liRow As Integer
                For liRow = 0 To mvRows.Count - 1
                    If mvRows(liRow).Selected Then
                        If piIndex = 0 Then Return liRow
                        piIndex -= 1
                    End If
                Next
                Return -1
            End Get
        End Property

        Public ReadOnly Property IsSelected(ByVal piRow As Integer) As Boolean
            Get
                Return mvRows(piRow).Selected
            End Get
        End Property

        ' First scrollable row shown under the fixed rows.
        Public Property TopRow As Integer
            Get
                Return mvTopRow
            End Get
            Set(ByVal value As Integer)
                mvTopRow = Math.Max(mvFixedRows, Math.Min(value, mvRows.Count - VisibleRowCount()))
                Invalidate()
            End Set
        End Property

        Public ReadOnly Property RowIsVisible(ByVal piRow As Integer) As Boolean
            Get
                If piRow < mvFixedRows Then Return piRow >= 0
                Return piRow >= mvTopRow AndAlso piRow < mvTopRow + VisibleRowCount()
            End Get
        End Property
#End Region

#Region "files"
        ' Comma-separated text of the rows from FixedRows on (the caller sets FixedRows 0 to add the
        ' header). UTF-8 with a byte order mark, which Excel reads as such.
        Public Sub SaveGrid(ByVal psFile As String, ByVal piFormat As C1.Win.C1FlexGrid.FileFormatEnum)
            Dim lsLine As New StringBuilder
            Dim lsText As String
            Dim liRow, liCol As Integer
            Using lvWriter As New StreamWriter(psFile, False, New UTF8Encoding(True))
                lvWriter.NewLine = ControlChars.CrLf
                For liRow = mvFixedRows To mvRows.Count - 1
                    lsLine.Length = 0
                    For liCol = mvFixedCols To mvCols.Count - 1
                        If liCol > mvFixedCols Then lsLine.Append(",")
                        lsText = CellText(liRow, liCol)
                        If lsText.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then lsText = """" & lsText.Replace("""", """""") & """"
                        lsLine.Append(lsText)
                    Next
                    lvWriter.WriteLine(lsLine.ToString())
                Next
            End Using
        End Sub

        ' An Excel 97-2003 (.xls) workbook of one sheet; numbers stay numbers.
        Public Sub SaveExcel(ByVal psFile As String, ByVal piFlags As C1.Win.C1FlexGrid.FileFlags)
            Dim loBook As New NPOI.HSSF.UserModel.HSSFWorkbook()
            Dim loSheet As NPOI.SS.UserModel.ISheet = loBook.CreateSheet("Sheet1")
            Dim loRow As NPOI.SS.UserModel.IRow
            Dim lbFixed As Boolean = (piFlags And C1.Win.C1FlexGrid.FileFlags.IncludeFixedCells) <> 0
            Dim liRow0 As Integer = If(lbFixed, 0, mvFixedRows)
            Dim liCol0 As Integer = If(lbFixed, 0, mvFixedCols)
            Dim liRow, liCol As Integer
            Dim lvValue As Object
            For liRow = liRow0 To mvRows.Count - 1
                loRow = loSheet.CreateRow(liRow - liRow0)
                For liCol = liCol0 To mvCols.Count - 1
                    lvValue = mvRows(liRow).Cells(liCol)
                    If TypeOf lvValue Is Decimal OrElse TypeOf lvValue Is Double OrElse TypeOf lvValue Is Integer _
                       OrElse TypeOf lvValue Is Long OrElse TypeOf lvValue Is Single OrElse TypeOf lvValue Is Short Then
                        loRow.CreateCell(liCol - liCol0).SetCellValue(Convert.ToDouble(lvValue))
                    ElseIf lvValue IsNot Nothing Then
                        loRow.CreateCell(liCol - liCol0).SetCellValue(Convert.ToString(lvValue))
                    End If
                Next
            Next
            For liCol = liCol0 To mvCols.Count - 1
                loSheet.SetColumnWidth(liCol - liCol0, Math.Min(mvCols(liCol).Width * 36, 255 * 256))
            Next
            Using lvStream As New FileStream(psFile, FileMode.Create, FileAccess.Write)
                loBook.Write(lvStream)
            End Using
        End Sub
#End Region

#Region "drawing and mouse"
        Private Function RowHeight() As Integer
            Return Math.Max(RowHeightMin, Font.Height + 8)
        End Function

        Private Function VisibleRowCount() As Integer
            Dim liHeight As Integer = ClientSize.Height - If(hsb.Visible, hsb.Height, 0) - mvFixedRows * RowHeight()
            Return Math.Max(liHeight \ RowHeight(), 1)
        End Function

        ' Visible columns as {col, x, width}: fixed and frozen columns first (they stay), then the
        ' others shifted by the horizontal scroll.
        Private Function ColLayout(ByRef piFrozenWidth As Integer, ByRef piTotal As Integer) As List(Of Integer())
            Dim lvList As New List(Of Integer())
            Dim liX As Integer = 0
            Dim liCol As Integer
            For liCol = 0 To mvCols.Count - 1
                If liCol = mvFixedCols + mvFrozenCols Then piFrozenWidth = liX
                If Not mvCols(liCol).Hidden Then
                    lvList.Add(New Integer() {liCol, liX, mvCols(liCol).Width})
                    liX += mvCols(liCol).Width
                End If
            Next
            If mvCols.Count <= mvFixedCols + mvFrozenCols Then piFrozenWidth = liX
            piTotal = liX
            Dim liAvail As Integer = ClientSize.Width - If(vsb.Visible, vsb.Width, 0)
            If ExtendLastCol AndAlso lvList.Count > 0 AndAlso liX < liAvail Then lvList(lvList.Count - 1)(2) += liAvail - liX
            For Each lvItem As Integer() In lvList
                If lvItem(0) >= mvFixedCols + mvFrozenCols Then lvItem(1) -= mvLeftPx
            Next
            Return lvList
        End Function

        Private Sub UpdateScrollBars()
            Dim liFrozen, liTotal As Integer
            Dim liScrollRows As Integer = mvRows.Count - mvFixedRows
            If mvInLayout Then Exit Sub
            mvInLayout = True
            ColLayout(liFrozen, liTotal)
            hsb.Visible = ScrollBars <> ScrollBars.None AndAlso liTotal > ClientSize.Width
            vsb.Visible = ScrollBars <> ScrollBars.None AndAlso liScrollRows > VisibleRowCount()
            hsb.Visible = ScrollBars <> ScrollBars.None AndAlso liTotal > ClientSize.Width - If(vsb.Visible, vsb.Width, 0)
            vsb.SetBounds(ClientSize.Width - vsb.Width, 0, vsb.Width, ClientSize.Height - If(hsb.Visible, hsb.Height, 0))
            hsb.SetBounds(0, ClientSize.Height - hsb.Height, ClientSize.Width - If(vsb.Visible, vsb.Width, 0), hsb.Height)
            If vsb.Visible Then
                vsb.Maximum = Math.Max(liScrollRows - 1, 0)
                vsb.LargeChange = VisibleRowCount()
                vsb.Value = Math.Max(0, Math.Min(mvTopRow - mvFixedRows, vsb.Maximum - vsb.LargeChange + 1))
            End If
            mvTopRow = If(vsb.Visible, mvFixedRows + vsb.Value, mvFixedRows)
            If hsb.Visible Then
                hsb.Maximum = liTotal - liFrozen
                hsb.LargeChange = Math.Max(ClientSize.Width - If(vsb.Visible, vsb.Width, 0) - liFrozen, 1)
                hsb.SmallChange = 40
                mvLeftPx = Math.Max(0, Math.Min(mvLeftPx, hsb.Maximum - hsb.LargeChange + 1))
                hsb.Value = mvLeftPx
            Else
                mvLeftPx = 0
            End If
            mvInLayout = False
        End Sub

        Private Sub vsb_Scroll(ByVal sender As Object, ByVal e As ScrollEventArgs) Handles vsb.Scroll
            mvTopRow = mvFixedRows + e.NewValue
            Invalidate()
        End Sub

        Private Sub hsb_Scroll(ByVal sender As Object, ByVal e As ScrollEventArgs) Handles hsb.Scroll
            mvLeftPx = e.NewValue
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            If Not vsb.Visible Then Exit Sub
            vsb.Value = Math.Max(0, Math.Min(vsb.Value - Math.Sign(e.Delta) * 3, vsb.Maximum - vsb.LargeChange + 1))
            mvTopRow = mvFixedRows + vsb.Value
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim g As Graphics = e.Graphics
            Dim liRowH As Integer = RowHeight()
            Dim liFrozen, liTotal, liRow, liY As Integer
            UpdateScrollBars()
            Dim lvLayout As List(Of Integer()) = ColLayout(liFrozen, liTotal)
            Dim liBottom As Integer = ClientSize.Height - If(hsb.Visible, hsb.Height, 0)
            g.Clear(BackColor)
            For liRow = 0 To mvRows.Count - 1
                If liRow >= mvFixedRows AndAlso liRow < mvTopRow Then Continue For
                liY = If(liRow < mvFixedRows, liRow, mvFixedRows + liRow - mvTopRow) * liRowH
                If liY >= liBottom Then Exit For
                For Each lvItem As Integer() In lvLayout
                    If lvItem(0) >= mvFixedCols + mvFrozenCols Then
                        g.SetClip(New Rectangle(liFrozen, 0, ClientSize.Width, liBottom))
                    Else
                        g.SetClip(New Rectangle(0, 0, ClientSize.Width, liBottom))
                    End If
                    PaintCell(g, liRow, lvItem(0), New Rectangle(lvItem(1), liY, lvItem(2), liRowH))
                Next
            Next
            g.ResetClip()
            g.DrawRectangle(SystemPens.ControlDark, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
        End Sub

        Private Sub PaintCell(ByVal g As Graphics, ByVal piRow As Integer, ByVal piCol As Integer, ByVal pRect As Rectangle)
            Dim lbFixed As Boolean = piRow < mvFixedRows OrElse piCol < mvFixedCols
            Dim lvRow As GridRow = mvRows(piRow)
            Dim lcBack As Color = BackColor
            Dim lcFore As Color = ForeColor
            Dim lsText As String = CellText(piRow, piCol)
            Dim lvFlags As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix
            Dim lvAlign As HorizontalAlignment = mvCols(piCol).Align
            If lbFixed Then
                lcBack = SystemColors.Control
            ElseIf lvRow.Selected AndAlso HighLight <> C1.Win.C1FlexGrid.HighLightEnum.Never Then
                lcBack = SystemColors.Highlight
                lcFore = SystemColors.HighlightText
            ElseIf lvRow.BackColors IsNot Nothing AndAlso Not lvRow.BackColors(piCol).IsEmpty Then
                lcBack = lvRow.BackColors(piCol)
            End If
            If Not mvCols(piCol).AlignSet AndAlso Not lbFixed AndAlso (TypeOf lvRow.Cells(piCol) Is Decimal OrElse TypeOf lvRow.Cells(piCol) Is Double OrElse TypeOf lvRow.Cells(piCol) Is Integer) Then lvAlign = HorizontalAlignment.Right
            lvFlags = lvFlags Or If(lvAlign = HorizontalAlignment.Center, TextFormatFlags.HorizontalCenter, If(lvAlign = HorizontalAlignment.Right, TextFormatFlags.Right, TextFormatFlags.Left))
            If piRow = 0 AndAlso mvFixedRows > 0 AndAlso piCol = mvSortCol Then lsText &= If(mvSortDesc, " ▼", " ▲")
            Using lvBrush As New SolidBrush(lcBack)
                g.FillRectangle(lvBrush, pRect)
            End Using
            TextRenderer.DrawText(g, lsText, Font, New Rectangle(pRect.X + 3, pRect.Y, pRect.Width - 6, pRect.Height), lcFore, lvFlags)
            Using lvPen As New Pen(If(lbFixed, GridColorFixed, SystemColors.ControlLight))
                g.DrawLine(lvPen, pRect.Right - 1, pRect.Top, pRect.Right - 1, pRect.Bottom - 1)
                g.DrawLine(lvPen, pRect.Left, pRect.Bottom - 1, pRect.Right - 1, pRect.Bottom - 1)
            End Using
        End Sub

        ' Row and Col point at the clicked cell before Click/DoubleClick are raised (on mouse up).
        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            Dim liRowH As Integer = RowHeight()
            Dim liFrozen, liTotal, liRow, liCol, liFrom As Integer
            Dim lvLayout As List(Of Integer())
            Focus()
            If e.Button = MouseButtons.Left Then
                lvLayout = ColLayout(liFrozen, liTotal)
                liCol = -1
                For Each lvItem As Integer() In lvLayout
                    If e.X >= Math.Max(lvItem(1), If(lvItem(0) >= mvFixedCols + mvFrozenCols, liFrozen, 0)) AndAlso e.X < lvItem(1) + lvItem(2) Then liCol = lvItem(0)
                Next
                liRow = e.Y \ liRowH
                If liRow >= mvFixedRows Then liRow = mvTopRow + liRow - mvFixedRows
                If liCol >= 0 AndAlso liRow < mvFixedRows AndAlso ExplorerBar = ExplorerBarSettings.SortShow Then
                    mvSortDesc = (mvSortCol = liCol) AndAlso Not mvSortDesc
                    mvSortCol = liCol
                    Dim ltType As Type = mvCols(liCol).DataType
                    SortRows(liCol, ltType Is GetType(Decimal) OrElse ltType Is GetType(Double) OrElse ltType Is GetType(Integer), mvSortDesc)
                ElseIf liRow >= mvFixedRows AndAlso liRow < mvRows.Count Then
                    If liCol >= 0 Then mvCol = liCol
                    If SelectionMode = SelModeSettings.flexSelectionListBox AndAlso (ModifierKeys And Keys.Control) <> 0 Then
                        mvRows(liRow).Selected = Not mvRows(liRow).Selected
                        mvRow = liRow
                    ElseIf SelectionMode = SelModeSettings.flexSelectionListBox AndAlso (ModifierKeys And Keys.Shift) <> 0 AndAlso mvRow >= mvFixedRows Then
                        liFrom = mvRow
                        Row = liRow
                        For liY As Integer = Math.Min(liFrom, liRow) To Math.Max(liFrom, liRow)
                            mvRows(liY).Selected = True
                        Next
                    Else
                        Row = liRow
                    End If
                    Invalidate()
                End If
            End If
            MyBase.OnMouseDown(e)
        End Sub
#End Region

    End Class

End Namespace
