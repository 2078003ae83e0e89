Option Strict Off
Option Explicit On
Imports C1.Win.C1FlexGrid.Classic

''' <summary>Loading query results and log lines into the program's grids.</summary>
Public Module GridFunc

    ''' <summary>
    ''' Runs psSQL on goFC and puts its rows under the grid's fixed rows, one column per selected
    ''' field in select order (the grid gets more columns when the query has more).
    ''' </summary>
    Public Sub FGLoad(ByVal pFG As C1FlexGridClassic, ByVal psSQL As String)
        On Error GoTo ErrHand
        Dim loRS As FitsRS
        loRS = goFC.Execute(psSQL, 0)
        pFG.Rows = pFG.FixedRows
        If pFG.Cols < loRS.FieldCount Then pFG.Cols = loRS.FieldCount
        Do While Not loRS.EOF
            pFG.Rows = pFG.Rows + 1
            SetRow(pFG, pFG.Rows - 1, loRS)
            loRS.MoveNext()
        Loop
EndFunc:
        Exit Sub
ErrHand:
        ErrorProc("FGLoad")
        Resume EndFunc
    End Sub

    ''' <summary>
    ''' Reloads the current row (pFG.Row) from the first row of psSQL, or adds it at the end when
    ''' no data row is current. When the query finds nothing, pbClear empties the current row;
    ''' False leaves it as it was.
    ''' </summary>
    Public Sub FGLoadRow(ByVal pFG As C1FlexGridClassic, ByVal psSQL As String, Optional ByVal pbClear As Boolean = True)
        On Error GoTo ErrHand
        Dim loRS As FitsRS
        Dim liRow As Integer = pFG.Row
        Dim liCol As Integer
        loRS = goFC.Execute(psSQL, 0)
        If loRS.EOF Then
            If pbClear AndAlso liRow >= pFG.FixedRows Then
                For liCol = 0 To pFG.Cols - 1
                    pFG(liRow, liCol) = Nothing
                Next
            End If
            Exit Sub
        End If
        If pFG.Cols < loRS.FieldCount Then pFG.Cols = loRS.FieldCount
        If liRow < pFG.FixedRows Then
            pFG.Rows = pFG.Rows + 1
            liRow = pFG.Rows - 1
        End If
        SetRow(pFG, liRow, loRS)
EndFunc:
        Exit Sub
ErrHand:
        ErrorProc("FGLoadRow")
        Resume EndFunc
    End Sub

    Private Sub SetRow(ByVal pFG As C1FlexGridClassic, ByVal piRow As Integer, ByVal pRS As FitsRS)
        Dim liCol As Integer
        For liCol = 0 To pRS.FieldCount - 1
            pFG(piRow, liCol) = pRS(liCol)
        Next
    End Sub

    ''' <summary>
    ''' Column captions in row 0 from "a|b|c"; a leading ^ centres the column, &gt; right-aligns
    ''' and &lt; left-aligns it. The grid gets as many columns as captions.
    ''' </summary>
    Public Sub FGSetHeader(ByVal pFG As C1FlexGridClassic, ByVal psHeader As String)
        On Error GoTo ErrHand
        pFG.FormatString = psHeader
EndFunc:
        Exit Sub
ErrHand:
        ErrorProc("FGSetHeader")
        Resume EndFunc
    End Sub

    ''' <summary>
    ''' Adds a line to a log grid: time and psType in the first column, psMsg in the second
    ''' (("", "") adds an empty separator line), and scrolls it into view.
    ''' </summary>
    Public Sub writeFGLog(ByVal pFG As C1FlexGridClassic, ByVal psType As String, ByVal psMsg As String)
        On Error GoTo ErrHand
        Dim liRow As Integer
        pFG.Rows = pFG.Rows + 1
        liRow = pFG.Rows - 1
        If psType <> "" OrElse psMsg <> "" Then
            pFG(liRow, 0) = Format(Now, "HH:mm:ss") & " " & psType
            pFG(liRow, pFG.Cols - 1) = psMsg
        End If
        If Not pFG.RowIsVisible(liRow) Then pFG.TopRow = liRow
EndFunc:
        Exit Sub
ErrHand:
        ErrorSave("writeFGLog", psType & ":" & psMsg)
        Resume EndFunc
    End Sub

End Module
