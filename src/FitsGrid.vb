Option Strict Off
Option Explicit On
Imports C1.Win.C1FlexGrid.Classic

''' <summary>
''' Wrapper around a grid of a form (fmQryOrder.fgOrder, fmAP301.fgSort): every member hands on to
''' the wrapped C1FlexGridClassic.
''' </summary>
Public Class FitsGrid
    Private mvFG As C1FlexGridClassic

    Public Sub New(ByVal pFG As C1FlexGridClassic)
        mvFG = pFG
    End Sub

    Public Property Rows As Integer
        Get
            Return mvFG.Rows
        End Get
        Set(ByVal value As Integer)
            mvFG.Rows = value
        End Set
    End Property

    Public Property Cols As Integer
        Get
            Return mvFG.Cols
        End Get
        Set(ByVal value As Integer)
            mvFG.Cols = value
        End Set
    End Property

    Public Property Item(ByVal piRow As Integer, ByVal piCol As Integer) As Object
        Get
            ' A row past the end reads as empty: fmAP301 lists a fixed number of rows of a list
            ' that may be shorter.
            If piRow >= mvFG.Rows Then Return ""
            Return mvFG(piRow, piCol)
        End Get
        Set(ByVal value As Object)
            mvFG(piRow, piCol) = value
        End Set
    End Property

    ''' <summary>Adds one row of vbTab-separated cells.</summary>
    Public Sub AddRow(ByVal psRow As String)
        mvFG.AddItem(psRow)
    End Sub

    Public Function FindRow(ByVal pvValue As Object, ByVal piStartRow As Integer, ByVal piCol As Integer) As Integer
        Return mvFG.FindRow(pvValue & "", piStartRow, piCol)
    End Function

    ''' <summary>Makes piCol the column Sort works on.</summary>
    Public Sub SelectColumn(ByVal piCol As Integer)
        mvFG.Col = piCol
    End Sub

    Public WriteOnly Property Sort As SortSettings
        Set(ByVal value As SortSettings)
            mvFG.Sort = value
        End Set
    End Property

    Public Property ColHidden(ByVal piCol As Integer) As Boolean
        Get
            Return mvFG.ColHidden(piCol)
        End Get
        Set(ByVal value As Boolean)
            mvFG.ColHidden(piCol) = value
        End Set
    End Property

    Public Property Editable As EditableSettings
        Get
            Return mvFG.Editable
        End Get
        Set(ByVal value As EditableSettings)
            mvFG.Editable = value
        End Set
    End Property

    Public Property FormatString As String
        Get
            Return mvFG.FormatString
        End Get
        Set(ByVal value As String)
            mvFG.FormatString = value
        End Set
    End Property

    Public Property HighLight As C1.Win.C1FlexGrid.HighLightEnum
        Get
            Return mvFG.HighLight
        End Get
        Set(ByVal value As C1.Win.C1FlexGrid.HighLightEnum)
            mvFG.HighLight = value
        End Set
    End Property

    Public Property SelectionMode As SelModeSettings
        Get
            Return mvFG.SelectionMode
        End Get
        Set(ByVal value As SelModeSettings)
            mvFG.SelectionMode = value
        End Set
    End Property

End Class
