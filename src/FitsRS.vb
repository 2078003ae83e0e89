Option Strict Off
Option Explicit On
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Npgsql

''' <summary>
''' One query result, read whole into memory so the cursor can move both ways (MovePrevious,
''' MoveFirst, MoveLast). Every value comes back as text: NULL as "", a date column as
''' gCalendar text, a timestamp column as gCalendar &amp; " HH:mm:ss", numbers with "." decimals
''' and no trailing zeros. Columns are found by name without regard to case.
''' </summary>
Public Class FitsRS
    Implements IRecordSetBase

    Private mvNames As New List(Of String)
    Private mvPgTypes As New List(Of String)
    Private mvTypes As New List(Of FitsDataType)
    Private mvIndex As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private mvRows As New List(Of Object())
    Private miPos As Integer

    ''' <summary>An empty result (what action SQL returns).</summary>
    Public Sub New()
    End Sub

    ''' <summary>Reads the first result set of pReader to its end.</summary>
    Friend Sub New(ByVal pReader As NpgsqlDataReader)
        Dim liCol As Integer
        Dim lvRow() As Object
        For liCol = 0 To pReader.FieldCount - 1
            mvNames.Add(pReader.GetName(liCol))
            mvPgTypes.Add(pReader.GetDataTypeName(liCol))
            mvTypes.Add(KindOf(pReader.GetFieldType(liCol)))
            If Not mvIndex.ContainsKey(mvNames(liCol)) Then mvIndex.Add(mvNames(liCol), liCol)
        Next
        Do While pReader.Read()
            ReDim lvRow(pReader.FieldCount - 1)
            pReader.GetValues(lvRow)
            mvRows.Add(lvRow)
        Loop
    End Sub

    Private Shared Function KindOf(ByVal pType As Type) As FitsDataType
        Select Case Type.GetTypeCode(pType)
            Case TypeCode.String, TypeCode.Char
                Return FitsDataType.Text
            Case TypeCode.DateTime
                Return FitsDataType.DateTime
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                 TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return FitsDataType.Numeric
            Case Else
                Return FitsDataType.Unknown
        End Select
    End Function

    ''' <summary>The text of one stored value, as Item gives it.</summary>
    Private Function ValueText(ByVal piCol As Integer, ByVal pvValue As Object) As String
        Dim lsCalendar As String = bmBase.gCalendar
        If pvValue Is Nothing OrElse TypeOf pvValue Is DBNull Then Return ""
        If lsCalendar = "" Then lsCalendar = "yyyy/MM/dd"
        Select Case True
            Case TypeOf pvValue Is String
                Return pvValue
            Case TypeOf pvValue Is Date
                If mvPgTypes(piCol) = "date" Then Return CDate(pvValue).ToString(lsCalendar, CultureInfo.InvariantCulture)
                Return CDate(pvValue).ToString(lsCalendar & " HH:mm:ss", CultureInfo.InvariantCulture)
            Case TypeOf pvValue Is Decimal
                Return CDec(pvValue).ToString("0.############################", CultureInfo.InvariantCulture)
            Case TypeOf pvValue Is Double, TypeOf pvValue Is Single
                Return CDbl(pvValue).ToString("R", CultureInfo.InvariantCulture)
            Case TypeOf pvValue Is IFormattable
                Return CType(pvValue, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Case Else
                Return pvValue.ToString()
        End Select
    End Function

    Private Function CurrentRow() As Object()
        If miPos < 0 OrElse miPos >= mvRows.Count Then
            Throw New InvalidOperationException(_T("BOF 或 EOF 為 True, 目前沒有資料列", ""))
        End If
        Return mvRows(miPos)
    End Function

    Default Public ReadOnly Property Item(ByVal Index As Integer) As String Implements IRecordSetBase.Item
        Get
            Return ValueText(Index, CurrentRow()(Index))
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal FieldName As String) As String Implements IRecordSetBase.Item
        Get
            Dim liCol As Integer = IndexOf(FieldName)
            If liCol < 0 Then Throw New IndexOutOfRangeException(_T("查無此欄位", "") & ": " & FieldName)
            Return Item(liCol)
        End Get
    End Property

    ''' <summary>Same as Item, by name (String) or position (number).</summary>
    Public ReadOnly Property Fields(ByVal Index As Object) As Object
        Get
            If TypeOf Index Is String Then Return Item(CStr(Index))
            Return Item(CInt(Index))
        End Get
    End Property

    Public ReadOnly Property Field(ByVal Index As Object) As Object
        Get
            Return Fields(Index)
        End Get
    End Property

    Public ReadOnly Property RowData(ByVal Index As Object) As Object
        Get
            Return Fields(Index)
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean Implements IRecordSetBase.EOF
        Get
            Return miPos >= mvRows.Count
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements IRecordSetBase.MoveNext
        If miPos < mvRows.Count Then miPos += 1
        Return Not EOF
    End Function

    Public Function MovePrevious() As Boolean Implements IRecordSetBase.MovePrevious
        If miPos >= 0 Then miPos -= 1
        Return miPos >= 0
    End Function

    Public Function MoveFirst() As Boolean Implements IRecordSetBase.MoveFirst
        miPos = 0
        Return Not EOF
    End Function

    Public Function MoveLast() As Boolean Implements IRecordSetBase.MoveLast
        miPos = Math.Max(mvRows.Count - 1, 0)
        Return Not EOF
    End Function

    Public ReadOnly Property FieldCount As Integer Implements IRecordSetBase.FieldCount
        Get
            Return mvNames.Count
        End Get
    End Property

    ''' <summary>Column name by 0-based position, as the server gives it (lower case).</summary>
    Public ReadOnly Property FieldName(ByVal Index As Integer) As String
        Get
            Return mvNames(Index)
        End Get
    End Property

    Public ReadOnly Property DataType(ByVal Index As Integer) As FitsDataType Implements IRecordSetBase.DataType
        Get
            Return mvTypes(Index)
        End Get
    End Property

    ''' <summary>Position of the named column, -1 when the result has none.</summary>
    Public ReadOnly Property IndexOf(ByVal psFieldName As String) As Integer Implements IRecordSetBase.IndexOf
        Get
            Dim liCol As Integer
            If mvIndex.TryGetValue(psFieldName, liCol) Then Return liCol
            Return -1
        End Get
    End Property

    ''' <summary>True when the result has no rows.</summary>
    Public ReadOnly Property IsNull As Boolean Implements IRecordSetBase.IsNull
        Get
            Return mvRows.Count = 0
        End Get
    End Property

    Public Sub Close()
        mvRows.Clear()
        miPos = 0
    End Sub

    ''' <summary>
    ''' One row as a line: text (and dates) in double quotes when pbQuot, numbers bare, NULL empty.
    ''' </summary>
    Private Function RowLine(ByVal pvRow() As Object, ByVal pbQuot As Boolean, ByVal psSeparator As String, ByVal psQuote As String) As String
        Dim loLine As New StringBuilder
        Dim lsText As String
        For liCol As Integer = 0 To mvNames.Count - 1
            If liCol > 0 Then loLine.Append(psSeparator)
            lsText = ValueText(liCol, pvRow(liCol))
            If pbQuot AndAlso mvTypes(liCol) <> FitsDataType.Numeric AndAlso Not (TypeOf pvRow(liCol) Is DBNull) Then
                ' Between # the field becomes an SQL literal, so its quotes are doubled.
                If psQuote = "#" Then lsText = lsText.Replace("'", "''")
                lsText = psQuote & lsText & psQuote
            End If
            loLine.Append(lsText)
        Next
        Return loLine.ToString()
    End Function

    Private Function WriteRows(ByVal psFileName As String, ByVal pEncoding As Encoding, ByVal psTableName As String, ByVal pbAppend As Boolean,
                               ByVal pbQuot As Boolean, ByVal psSeparator As String, ByVal psQuote As String) As Boolean
        On Error GoTo ErrHand
        WriteRows = False
        Using loWriter As New StreamWriter(psFileName, pbAppend, pEncoding)
            If psTableName <> "" Then loWriter.WriteLine("TABLECSV_" & psTableName)
            loWriter.WriteLine(String.Join(psSeparator, mvNames))
            For Each lvRow As Object() In mvRows
                loWriter.WriteLine(RowLine(lvRow, pbQuot, psSeparator, psQuote))
            Next
        End Using
        WriteRows = True
EndFunc:
        Exit Function
ErrHand:
        ErrorSave("FitsRS_WriteRows", psFileName)
        Resume EndFunc
    End Function

    ''' <summary>
    ''' Writes a column-name line and every row, text and dates between # (the TABLECSV loaders
    ''' turn # into ' and put the fields into an INSERT as they are), NULL as an empty field. A
    ''' table name puts a "TABLECSV_name" line first.
    ''' </summary>
    Public Function WriteToCSV(ByVal psFileName As String, Optional ByVal psTableName As String = "", Optional ByVal pbAppend As Boolean = False) As Boolean Implements IRecordSetBase.WriteToCSV
        Return WriteRows(psFileName, Encoding.Default, psTableName, pbAppend, True, ",", "#")
    End Function

    Public Function WriteToFile(ByVal psFileName As String, Optional ByVal psTableName As String = "", Optional ByVal pbAppend As Boolean = False, Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As Boolean Implements IRecordSetBase.WriteToFile
        Return WriteRows(psFileName, Encoding.Default, psTableName, pbAppend, pbQuot, psSeparator, """")
    End Function

    Public Function WriteToFile(ByVal psFileName As String, ByVal pEncoding As Encoding, Optional ByVal psTableName As String = "", Optional ByVal pbAppend As Boolean = False, Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As Boolean Implements IRecordSetBase.WriteToFile
        Return WriteRows(psFileName, pEncoding, psTableName, pbAppend, pbQuot, psSeparator, """")
    End Function

    ''' <summary>The current row as one line.</summary>
    Public Function WriteToLine(Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As String Implements IRecordSetBase.WriteToLine
        Return RowLine(CurrentRow(), pbQuot, psSeparator, """")
    End Function

End Class
