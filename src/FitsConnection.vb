Option Strict Off
Option Explicit On
Imports System.Globalization
Imports System.IO
Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' The program's database connection: runs its SQL through an ADODB.Connection (PostgreSQL via
''' Npgsql) and answers each statement with a FitsRS. SQL errors are raised to the caller, so its
''' On Error handler sees them (Err.Description = the server's message); the statement is written
''' to the log first. The helpers for xxPARAM, xxCODE, xxAPLog and xxNO take their values as
''' parameters.
''' </summary>
Public Class FitsConnection
    Implements IConnection

    Private mvConn As ADODB.Connection
    Private mvCntStr As String = ""
    Private mvDscp As DBType = DBType.Unknow
    Private mvTrans As NpgsqlTransaction
    Private mvSQL As String = ""

    ''' <summary>
    ''' Opens a new connection from an ODBC/OLEDB connection string. A connection that cannot be
    ''' opened raises nothing here: IsOpen answers False.
    ''' </summary>
    Public Sub New(ByVal psCntStr As String)
        On Error GoTo ErrHand
        mvCntStr = psCntStr
        mvDscp = DscpOf(psCntStr)
        mvConn = New ADODB.Connection
        mvConn.Open(psCntStr)
EndFunc:
        Exit Sub
ErrHand:
        ErrorSave("FitsConnection_New", Err.Description)
        Resume EndFunc
    End Sub

    ''' <summary>Wraps an ADODB.Connection already opened with psCntStr.</summary>
    Public Sub New(ByVal pConn As ADODB.Connection, ByVal psCntStr As String)
        mvConn = pConn
        mvCntStr = psCntStr
        mvDscp = DscpOf(psCntStr)
    End Sub

    Private Shared Function DscpOf(ByVal psCntStr As String) As DBType
        Dim lsCntStr As String = UCase(psCntStr)
        Select Case True
            Case lsCntStr.Contains("POSTGRESQL")
                Return DBType.Postgres
            Case lsCntStr.Contains("SQLITE")
                Return DBType.SQLite
            Case lsCntStr.Contains(".MDB"), lsCntStr.Contains("JET.OLEDB"), lsCntStr.Contains("ACE.OLEDB")
                Return DBType.Access
            Case lsCntStr.Contains("ORACLE"), lsCntStr.Contains("ORAOLEDB"), lsCntStr.Contains("MSDAORA")
                Return DBType.Oracle
            Case lsCntStr.Contains("SQLOLEDB"), lsCntStr.Contains("SQLNCLI"), lsCntStr.Contains("SQL SERVER")
                Return DBType.MSSQL
            Case Else
                Return DBType.Unknow
        End Select
    End Function

    ''' <summary>Kind of database the connection string names.</summary>
    Public ReadOnly Property Dscp As DBType
        Get
            Return mvDscp
        End Get
    End Property

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return mvConn IsNot Nothing AndAlso mvConn.State = 1
        End Get
    End Property

    Public Sub Close()
        If mvConn IsNot Nothing Then mvConn.Close()
        mvTrans = Nothing
    End Sub

    Public Sub BeginTrans()
        mvTrans = mvConn.NpgsqlConnection.BeginTransaction()
    End Sub

    Public Sub CommitTrans()
        mvTrans.Commit()
        mvTrans = Nothing
    End Sub

    ''' <summary>Undoes the open transaction; one that has already ended is just let go.</summary>
    Public Sub RollbackTrans()
        Try
            mvTrans.Rollback()
        Catch
        End Try
        mvTrans = Nothing
    End Sub

    ''' <summary>SQL that Execute/ExecuteCMD run when they are given none.</summary>
    Public Property SQL As String
        Get
            Return mvSQL
        End Get
        Set(ByVal value As String)
            mvSQL = value
        End Set
    End Property

    ''' <summary>
    ''' Runs psSQL (or .SQL when psSQL is empty). A query answers its rows; action SQL answers an
    ''' empty FitsRS and its row count in piRecAffected (-1 for a query).
    ''' </summary>
    Public Function Execute(Optional ByVal psSQL As String = "", Optional ByRef piRecAffected As Integer = 0) As FitsRS
        If psSQL = "" Then psSQL = mvSQL
        Return Run(psSQL, piRecAffected)
    End Function

    Private Function IConnection_Execute(Optional ByVal psSQL As String = "", Optional ByRef piRecAffected As Integer = 0) As IRecordSetBase Implements IConnection.Execute
        Return Execute(psSQL, piRecAffected)
    End Function

    Public Function ExecuteSet(ByVal psSQL As String) As FitsRS
        Return Execute(psSQL)
    End Function

    ''' <summary>Runs action SQL (or .SQL when psSQL is empty); True when it ran.</summary>
    Public Function ExecuteCMD(ByVal psSQL As String, ByRef piRecAffected As Integer) As Boolean
        Execute(psSQL, piRecAffected)
        Return True
    End Function

    ''' <summary>
    ''' Runs psSQL with pvValues as @p0, @p1, ... Each value goes as text of unknown type, so the
    ''' server reads it as the column or function argument needs; Nothing/DBNull goes as NULL.
    ''' </summary>
    Friend Function Run(ByVal psSQL As String, ByRef piRecAffected As Integer, ByVal ParamArray pvValues() As Object) As FitsRS
        Dim loRS As FitsRS
        Dim liIdx As Integer
        Try
            If Not IsOpen Then Throw New InvalidOperationException(_T("資料庫未連線", ""))
            Using loCmd As New NpgsqlCommand(psSQL, mvConn.NpgsqlConnection, mvTrans)
                For liIdx = 0 To UBound(pvValues)
                    loCmd.Parameters.Add(New NpgsqlParameter("p" & liIdx, NpgsqlDbType.Unknown) With {.Value = ParamText(pvValues(liIdx))})
                Next
                Using loReader As NpgsqlDataReader = loCmd.ExecuteReader()
                    loRS = New FitsRS(loReader)
                    Do While loReader.NextResult()
                    Loop
                    loReader.Close()
                    piRecAffected = loReader.RecordsAffected
                End Using
            End Using
            Return loRS
        Catch ex As Exception
            WriteLog("SQL Error: " & ex.Message & " / SQL: " & psSQL)
            Throw
        End Try
    End Function

    Private Shared Function ParamText(ByVal pvValue As Object) As Object
        If pvValue Is Nothing OrElse TypeOf pvValue Is DBNull Then Return DBNull.Value
        If TypeOf pvValue Is Date Then Return CDate(pvValue).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        If TypeOf pvValue Is IFormattable Then Return CType(pvValue, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
        Return pvValue.ToString()
    End Function

    ''' <summary>
    ''' A column name read from a file, quoted for SQL: lower case, as the schema's unquoted names
    ''' are stored, so the text can name only a column.
    ''' </summary>
    Public Shared Function QuotName(ByVal psName As String) As String
        Return """" & Replace(LCase(Trim(psName)), """", """""") & """"
    End Function

    ''' <summary>
    ''' Date literal for SQL: '2024-05-01' (with " HH:mm:ss" when the value has a time of day).
    ''' Empty text gives NULL, the value the code stores for a date not yet set. Text that is no
    ''' date is quoted as it is, for the server to judge.
    ''' </summary>
    Public Function QuotDate(ByVal pvDate As Object) As String
        Dim ldDate As Date
        If pvDate Is Nothing OrElse TypeOf pvDate Is DBNull OrElse Trim(pvDate & "") = "" Then Return "NULL"
        If TypeOf pvDate Is Date Then
            ldDate = pvDate
        ElseIf Not Date.TryParse(CStr(pvDate), CultureInfo.InvariantCulture, DateTimeStyles.None, ldDate) Then
            Return "'" & Replace(CStr(pvDate), "'", "''") & "'"
        End If
        If ldDate.TimeOfDay = TimeSpan.Zero Then Return "'" & ldDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
        Return "'" & ldDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
    End Function

    ''' <summary>SQL for the current date and time, to the second.</summary>
    Public ReadOnly Property GetDateString As String
        Get
            Return "LOCALTIMESTAMP(0)"
        End Get
    End Property

    ''' <summary>RNo given to the row this connection inserted last.</summary>
    Public ReadOnly Property GetNewRNo As Integer
        Get
            Return CInt(Execute("SELECT lastval()")(0))
        End Get
    End Property

    Public Function TableExists(ByVal psTable As String) As Boolean
        On Error GoTo ErrHand
        TableExists = (Run("SELECT to_regclass(@p0) IS NOT NULL", 0, psTable)(0) = "True")
EndFunc:
        Exit Function
ErrHand:
        ErrorSave("FitsConnection_TableExists", psTable)
        Resume EndFunc
    End Function

#Region "xxPARAM, xxCODE, xxNO, xxAPLog"
    ''' <summary>ParamValue of xxPARAM row psParamID (any letter case); False when there is none.</summary>
    Public Function GetParamValue(ByVal psParamID As String, ByRef psValue As String) As Boolean
        On Error GoTo ErrHand
        Dim loRS As FitsRS
        GetParamValue = False
        psValue = ""
        loRS = Run("SELECT ParamValue FROM xxPARAM WHERE upper(ParamID) = upper(@p0)", 0, psParamID)
        If loRS.EOF Then Exit Function
        psValue = loRS(0)
        GetParamValue = True
EndFunc:
        Exit Function
ErrHand:
        ErrorSave("FitsConnection_GetParamValue", psParamID)
        Resume EndFunc
    End Function

    ''' <summary>Writes ParamValue of row psParamID, adding the row when there is none.</summary>
    Public Function SetParamValue(ByVal psParamID As String, ByVal psValue As String) As Boolean
        On Error GoTo ErrHand
        Dim liCount As Integer
        SetParamValue = False
        Run("UPDATE xxPARAM SET ParamValue = @p1, UpdDate = LOCALTIMESTAMP(0) WHERE upper(ParamID) = upper(@p0)", liCount, psParamID, psValue)
        If liCount = 0 Then
            Run("INSERT INTO xxPARAM (ParamID, ParamValue, UserID) VALUES (@p0, @p1, @p2)", liCount, psParamID, psValue, bmBase.gUserID)
        End If
        SetParamValue = True
EndFunc:
        Exit Function
ErrHand:
        ErrorSave("FitsConnection_SetParamValue", psParamID)
        Resume EndFunc
    End Function

    ''' <summary>The parameter's value, or psDefault when the row is missing.</summary>
    Public Function Param(ByVal psParamID As String, Optional ByVal psDefault As String = "") As String
        Dim lsValue As String = ""
        If GetParamValue(psParamID, lsValue) Then Return lsValue
        Return psDefault
    End Function

    Public Function get_Param(ByVal psParamID As String, ByVal psDefault As String) As String
        Return Param(psParamID, psDefault)
    End Function

    ''' <summary>
    ''' Dscp (and Remark in psDscp2) of xxCODE row (psCodeType, pvCode), letter case ignored;
    ''' False and "" when there is none.
    ''' </summary>
    Public Function GetCodeDscp(ByVal psCodeType As String, ByVal pvCode As Object, ByRef psDscp As String, Optional ByRef psDscp2 As String = "") As Boolean
        On Error GoTo ErrHand
        Dim loRS As FitsRS
        GetCodeDscp = False
        psDscp = ""
        psDscp2 = ""
        loRS = Run("SELECT Dscp, Remark FROM xxCODE WHERE upper(CodeType) = upper(@p0) AND upper(Code) = upper(@p1)", 0, psCodeType, pvCode & "")
        If loRS.EOF Then Exit Function
        psDscp = loRS(0)
        psDscp2 = loRS(1)
        GetCodeDscp = True
EndFunc:
        Exit Function
ErrHand:
        ErrorSave("FitsConnection_GetCodeDscp", psCodeType & "/" & pvCode)
        Resume EndFunc
    End Function

    Public Function CodeDscp(ByVal psCodeType As String, ByVal pvCode As Object) As String
        Dim lsDscp As String = ""
        GetCodeDscp(psCodeType, pvCode, lsDscp)
        Return lsDscp
    End Function

    ''' <summary>
    ''' Next number of the counter (psKey, psDateKey) in xxNO, 1 for a new pair: piSeq gets the
    ''' number, psData the date key followed by the number in four digits.
    ''' </summary>
    Public Function GetNextXXNo(ByVal psKey As String, ByVal psDateKey As String, ByRef piSeq As Object, ByRef psData As String) As Boolean
        On Error GoTo ErrHand
        Dim liSeq As Integer
        GetNextXXNo = False
        liSeq = CInt(Run("INSERT INTO xxNO (NoKey, NoDate, NoSeq) VALUES (@p0, @p1, 1)" &
                         " ON CONFLICT (NoKey, NoDate) DO UPDATE SET NoSeq = xxNO.NoSeq + 1, UpdDate = LOCALTIMESTAMP(0)" &
                         " RETURNING NoSeq", 0, psKey, psDateKey)(0))
        piSeq = liSeq
        psData = psDateKey & liSeq.ToString("0000")
        GetNextXXNo = True
EndFunc:
        Exit Function
ErrHand:
        ErrorSave("FitsConnection_GetNextXXNo", psKey & "/" & psDateKey)
        Resume EndFunc
    End Function

    ''' <summary>
    ''' Adds an xxAPLog row: ActionID = today as yyyyMMdd, Remark = psAction, LogMsg = psMsg (the
    ''' void bookkeeping reads it back that way, bmDRADAVEX HIQbm_VoidFlagCheck).
    ''' </summary>
    Public Sub WriteAPLog(ByVal psProgID As String, ByVal psAction As String, ByVal psMsg As String)
        On Error GoTo ErrHand
        Run("INSERT INTO xxAPLog (UserID, LoginWS, ProgID, ActionID, LogMsg, Remark) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", 0,
            bmBase.gUserID, Environment.MachineName, psProgID, Now.ToString("yyyyMMdd"), psMsg, psAction)
EndFunc:
        Exit Sub
ErrHand:
        ErrorSave("FitsConnection_WriteAPLog", psAction & ":" & psMsg)
        Resume EndFunc
    End Sub
#End Region

    ''' <summary>
    ''' Loads a comma-separated text file into psTable: the first line names the columns, each
    ''' further line is one row (quotes around a field are removed, an empty field is NULL).
    ''' piCount = rows added, piErr = lines refused; True when every line went in.
    ''' </summary>
    Public Function LoadText(ByVal psFile As String, ByVal psTable As String, ByRef piCount As Integer, ByRef piErr As Integer, Optional ByVal pX As Object = Nothing) As Boolean
        On Error GoTo ErrHand
        Dim lsLines() As String
        Dim lsFields() As String
        Dim lvValues() As Object
        Dim lsSQL As String
        Dim liLine, liCol As Integer
        LoadText = False
        piCount = 0
        piErr = 0
        lsLines = File.ReadAllLines(psFile, System.Text.Encoding.Default)
        If lsLines.Length = 0 Then Exit Function
        lsFields = Split(lsLines(0), ",")
        For liCol = 0 To UBound(lsFields)
            lsFields(liCol) = QuotName(UnQuot(lsFields(liCol)))
        Next
        lsSQL = "INSERT INTO " & psTable & " (" & Join(lsFields, ",") & ") VALUES ("
        For liCol = 0 To UBound(lsFields)
            lsSQL &= If(liCol > 0, ", ", "") & "@p" & liCol
        Next
        lsSQL &= ")"
        For liLine = 1 To UBound(lsLines)
            If Trim(lsLines(liLine)) = "" Then Continue For
            lvValues = Split(lsLines(liLine), ",")
            For liCol = 0 To UBound(lvValues)
                lvValues(liCol) = UnQuot(lvValues(liCol))
                If lvValues(liCol) = "" Then lvValues(liCol) = Nothing
            Next
            If InsertRow(lsSQL, lvValues) Then piCount += 1 Else piErr += 1
        Next
        LoadText = (piErr = 0)
EndFunc:
        Exit Function
ErrHand:
        ErrorSave("FitsConnection_LoadText", psFile)
        Resume EndFunc
    End Function

    Private Function InsertRow(ByVal psSQL As String, ByVal pvValues() As Object) As Boolean
        On Error GoTo ErrHand
        InsertRow = False
        Run(psSQL, 0, pvValues)
        InsertRow = True
EndFunc:
        Exit Function
ErrHand:
        Resume EndFunc
    End Function

End Class
