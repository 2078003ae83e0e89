Option Strict Off
Option Explicit On

''' <summary>
''' Database globals and the module forms of the FitsConnection helpers: each takes an optional
''' connection at the end and uses goFC when it is Nothing.
''' </summary>
Module bmADODB
    ''' <summary>Shared buffer the code builds its SQL in.</summary>
    Public vSQL As String = ""
    ''' <summary>Receives the row count of Execute(vSQL, vRecAffected).</summary>
    Public vRecAffected As Integer
    ''' <summary>Main connection, opened from gCntStr by InitGCNT (see ConnectADO).</summary>
    Public gCnt As ADODB.Connection
    ''' <summary>Connection string of the main database (ODBC/OLEDB form).</summary>
    Public gCntStr As String = ""
    ''' <summary>Connection string of the menu/rights (ID_*) database.</summary>
    Public gIDMENUCNTSTR As String = ""
    ''' <summary>Password of the main database, handed to programs started from here.</summary>
    Public gDBPwd As String = ""

    ''' <summary>
    ''' Opens pConn (made by the caller with New ADODB.Connection) on psCntStr, waiting at most
    ''' piTimeOutSec seconds (0 = the default 15). False when it cannot be opened (logged).
    ''' </summary>
    Public Function ConnectADO(ByVal psCntStr As String, ByVal pConn As ADODB.Connection, Optional ByVal piTimeOutSec As Integer = 0) As Boolean
        On Error GoTo ErrHand
        ConnectADO = False
        If piTimeOutSec > 0 Then pConn.ConnectionTimeout = piTimeOutSec
        pConn.Open(psCntStr)
        ConnectADO = True
EndFunc:
        Exit Function
ErrHand:
        ErrorSave("bmADODB_ConnectADO", Err.Description)
        Resume EndFunc
    End Function

    Private Function CntOf(ByVal pCnt As FitsConnection) As FitsConnection
        If pCnt Is Nothing Then Return goFC
        Return pCnt
    End Function

    Public Sub WriteAPLog(ByVal psProgID As String, ByVal psAction As String, ByVal psMsg As String, Optional ByVal pCnt As FitsConnection = Nothing)
        CntOf(pCnt).WriteAPLog(psProgID, psAction, psMsg)
    End Sub

    Public Function GetParamValue(ByVal psParamID As String, ByRef psValue As String, Optional ByVal pCnt As FitsConnection = Nothing) As Boolean
        Return CntOf(pCnt).GetParamValue(psParamID, psValue)
    End Function

    Public Function SetParamValue(ByVal psParamID As String, ByVal psValue As String, Optional ByVal pCnt As FitsConnection = Nothing) As Boolean
        Return CntOf(pCnt).SetParamValue(psParamID, psValue)
    End Function

    ''' <summary>Dscp of the xxCODE row in psDscp, its Remark in psDscp2.</summary>
    Public Function GetCodeDscp(ByVal psCodeType As String, ByVal pvCode As Object, ByRef psDscp As String, Optional ByRef psDscp2 As String = "", Optional ByVal pCnt As FitsConnection = Nothing) As Boolean
        Return CntOf(pCnt).GetCodeDscp(psCodeType, pvCode, psDscp, psDscp2)
    End Function

    Public Function GetNextXXNo(ByVal psKey As String, ByVal psDateKey As String, ByRef piSeq As Object, ByRef psNo As String, Optional ByVal pCnt As FitsConnection = Nothing) As Boolean
        Return CntOf(pCnt).GetNextXXNo(psKey, psDateKey, piSeq, psNo)
    End Function

    ''' <summary>pvValue as a JSON string: between double quotes, with \ and " escaped.</summary>
    Public Function QuotDStr(ByVal pvValue As Object) As String
        Return """" & Replace(Replace(pvValue & "", "\", "\\"), """", "\""") & """"
    End Function

    ''' <summary>
    ''' A field without the quotes (' or ") around it, inner doubled quotes made single:
    ''' "'a''b'" gives "a'b". A field not quoted comes back trimmed.
    ''' </summary>
    Public Function UnQuot(ByVal psValue As String) As String
        Dim lsValue As String = Trim(psValue & "")
        Dim lsQuote As String = Left(lsValue, 1)
        If Len(lsValue) >= 2 AndAlso (lsQuote = "'" OrElse lsQuote = """") AndAlso Right(lsValue, 1) = lsQuote Then
            Return Replace(Mid(lsValue, 2, Len(lsValue) - 2), lsQuote & lsQuote, lsQuote)
        End If
        Return lsValue
    End Function
End Module
