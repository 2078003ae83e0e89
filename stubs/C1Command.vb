' Stand-in for the ComponentOne Command docking tab (C1.Win.C1Command.C1DockingTab, C1DockingTabPage,
' SelectedIndexChangingEventArgs and the two enums the designers set). A tab strip painted by the
' control over a page area; pages come in through Controls.Add in designer order, hidden pages
' (TabVisible False) keep their index.
Imports System.ComponentModel

Namespace C1.Win.C1Command

    Public Enum TabStyleEnum
        OutlookGrip = 2
        Office2007 = 3
    End Enum

    Public Enum VisualStyle
        Office2010Black = 4
    End Enum

    Public Class SelectedIndexChangingEventArgs
        Inherits CancelEventArgs
    End Class

    Public Class C1DockingTabPage
        Inherits Panel

        Private mvTabVisible As Boolean = True

        Public Property CaptionText As String

        Public Property TabVisible As Boolean
            Get
                Return mvTabVisible
            End Get
            Set(ByVal value As Boolean)
                mvTabVisible = value
                If Parent IsNot Nothing Then Parent.Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
            MyBase.OnTextChanged(e)
            If Parent IsNot Nothing Then Parent.Invalidate()
        End Sub
    End Class

    Public Class C1DockingTab
        Inherits Control
        Implements ISupportInitialize

        Private mvPages As New List(Of C1DockingTabPage)
        Private mvSelectedIndex As Integer = -1

        Public Property TabsSpacing As Integer
        Public Property TabStyle As TabStyleEnum
        Public Property VisualStyleBase As VisualStyle
        Public Property ItemSize As Size = New Size(0, 32)

        Public Event SelectedIndexChanging As EventHandler(Of SelectedIndexChangingEventArgs)
        Public Event SelectedIndexChanged As EventHandler

        Public Sub New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            PerformLayout()
        End Sub

        ' All pages in designer order, hidden ones included.
        Public ReadOnly Property TabPages As System.Collections.ObjectModel.ReadOnlyCollection(Of C1DockingTabPage)
            Get
                Return mvPages.AsReadOnly()
            End Get
        End Property

        ' Raises the cancellable SelectedIndexChanging (SelectedIndex still the old page), then
        ' shows the new page and raises SelectedIndexChanged.
        Public Property SelectedIndex As Integer
            Get
                Return mvSelectedIndex
            End Get
            Set(ByVal value As Integer)
                If value = mvSelectedIndex OrElse value < 0 OrElse value >= mvPages.Count Then Exit Property
                Dim lvArgs As New SelectedIndexChangingEventArgs()
                RaiseEvent SelectedIndexChanging(Me, lvArgs)
                If lvArgs.Cancel Then Exit Property
                mvSelectedIndex = value
                ShowSelected()
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Private Sub ShowSelected()
            Dim liIdx As Integer
            For liIdx = 0 To mvPages.Count - 1
                mvPages(liIdx).Visible = (liIdx = mvSelectedIndex)
            Next
            Invalidate()
        End Sub

        Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            If TypeOf e.Control Is C1DockingTabPage Then
                mvPages.Add(DirectCast(e.Control, C1DockingTabPage))
                If mvSelectedIndex < 0 Then mvSelectedIndex = 0
                ShowSelected()
                PerformLayout()
            End If
        End Sub

        Private Function HeaderHeight() As Integer
            Return ItemSize.Height + 3
        End Function

        Protected Overrides Sub OnLayout(ByVal e As LayoutEventArgs)
            MyBase.OnLayout(e)
            For Each lvPage As C1DockingTabPage In mvPages
                lvPage.SetBounds(1, HeaderHeight(), Width - 2, Math.Max(Height - HeaderHeight() - 1, 0))
            Next
        End Sub

        ' Header rectangles of the visible tabs, indexed like the pages (Empty for a hidden tab).
        Private Function TabRects() As Rectangle()
            Dim lvRects(mvPages.Count - 1) As Rectangle
            Dim liX As Integer = 2
            Dim liWidth, liIdx As Integer
            For liIdx = 0 To mvPages.Count - 1
                If mvPages(liIdx).TabVisible Then
                    liWidth = Math.Max(ItemSize.Width, TextRenderer.MeasureText(mvPages(liIdx).Text, Font).Width + 16)
                    lvRects(liIdx) = New Rectangle(liX, 2, liWidth, ItemSize.Height)
                    liX += liWidth + TabsSpacing
                End If
            Next
            Return lvRects
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim g As Graphics = e.Graphics
            Dim lvRects() As Rectangle = TabRects()
            Dim liIdx As Integer
            g.Clear(SystemColors.ControlDark)
            For liIdx = 0 To mvPages.Count - 1
                If Not lvRects(liIdx).IsEmpty Then
                    Using lvBrush As New SolidBrush(If(liIdx = mvSelectedIndex, SystemColors.Window, SystemColors.Control))
                        g.FillRectangle(lvBrush, lvRects(liIdx))
                    End Using
                    g.DrawRectangle(SystemPens.ControlDarkDark, lvRects(liIdx))
                    TextRenderer.DrawText(g, mvPages(liIdx).Text, Font, lvRects(liIdx), SystemColors.ControlText, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine)
                End If
            Next
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            Dim lvRects() As Rectangle = TabRects()
            Dim liIdx As Integer
            For liIdx = 0 To mvPages.Count - 1
                If lvRects(liIdx).Contains(e.Location) Then SelectedIndex = liIdx
            Next
        End Sub
    End Class

End Namespace
