' Declares shared data-access contracts. A connection's Execute returns a record set that can be
' navigated both ways, read by column position or name, and exported as delimited text. The enums
' classify column types, form states and database kinds.
Option Strict Off
Option Explicit On
Imports ADODB
#Region "Data types"
Public Enum FitsDataType
    Text
    Numeric
    DateTime
    Unknown
End Enum

Public Enum FormMode
    ''' <summary>
    ''' Values are given explicitly, so each mode's number stays fixed if members are reordered.
    ''' </summary>
    AddNew = &H0
    Update = &H1
    Delete = &H2
    Browse = &H3
    Print = &H4
    Init = &H5
End Enum

Public Interface IConnection
    ''' <summary>
    ''' piRecAffected is ByRef, so an implementation can pass the affected row count back through
    ''' it.
    ''' </summary>
    Function Execute(Optional ByVal psSQL As String = "", Optional ByRef piRecAffected As Integer = 0) As IRecordSetBase
End Interface

Public Interface IRecordSetBase
    ReadOnly Property Item(ByVal Index As Integer) As String
    ReadOnly Property Item(ByVal FieldName As String) As String
    ReadOnly Property EOF() As Boolean
    Function MoveNext() As Boolean
    Function MovePrevious() As Boolean
    Function MoveLast() As Boolean
    Function MoveFirst() As Boolean
    ReadOnly Property FieldCount() As Integer
    ReadOnly Property DataType(ByVal Index As Integer) As FitsDataType
    ReadOnly Property IndexOf(ByVal psFieldName As String) As Integer
    ReadOnly Property IsNull() As Boolean
    Function WriteToFile(ByVal psFileName As String, Optional ByVal psTableName As String = "", Optional ByVal pbAppend As Boolean = False, Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As Boolean
    ''' <summary>
    ''' Adds an explicit encoding; the shared defaults still give quoted, comma-separated output
    ''' that overwrites rather than appends.
    ''' </summary>
    Function WriteToFile(ByVal psFileName As String, ByVal pEncoding As System.Text.Encoding, Optional ByVal psTableName As String = "", Optional ByVal pbAppend As Boolean = False, Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As Boolean
    Function WriteToLine(Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As String
    Function WriteToCSV(ByVal psFileName As String, Optional ByVal psTableName As String = "", Optional ByVal pbAppend As Boolean = False) As Boolean
End Interface
Public Enum DBType
    MSSQL = 1
    Access = 2
    Postgres = 3
    SQLite = 4
    Oracle = 5
    ''' <summary>
    ''' Unknow is 0, the value an unassigned DBType variable holds.
    ''' </summary>
    Unknow = 0
End Enum
#End Region
