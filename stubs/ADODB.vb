' Stands in for Microsoft ActiveX Data Objects (ADODB): only the Connection class the program
' creates (`New ADODB.Connection`, opened by bmADODB.ConnectADO and wrapped by FitsConnection).
' It takes the ODBC/OLEDB connection strings the program uses for PostgreSQL
' ("DRIVER={PostgreSQL Unicode};SERVER=..;PORT=..;DATABASE=..;UID=..;PWD=.." or
' "Provider=PostgreSQL;Server=..;Port=..;Database=..;Uid=..;Pwd=..") and hands the connection on to
' Npgsql. Other providers (SQL Server, Access, SQLite, Oracle) are not to be had here: Open raises
' the error ADO raises when a provider is not installed.
Imports Npgsql

Namespace ADODB

    Public Class Connection
        Private mvConn As NpgsqlConnection

        Public Property ConnectionString As String = ""
        ''' <summary>Seconds to wait for the server when opening (ADO default 15).</summary>
        Public Property ConnectionTimeout As Integer = 15

        Public Sub Open(Optional ByVal psConnectionString As String = "")
            If psConnectionString <> "" Then ConnectionString = psConnectionString
            Close()
            Dim loConn As New NpgsqlConnection(ToNpgsql(ConnectionString, ConnectionTimeout))
            loConn.Open()
            mvConn = loConn
        End Sub

        Public Sub Close()
            If mvConn IsNot Nothing Then
                mvConn.Dispose()
                mvConn = Nothing
            End If
        End Sub

        ''' <summary>adStateClosed = 0, adStateOpen = 1.</summary>
        Public ReadOnly Property State As Integer
            Get
                If mvConn IsNot Nothing AndAlso mvConn.State = System.Data.ConnectionState.Open Then Return 1
                Return 0
            End Get
        End Property

        ''' <summary>The open Npgsql connection behind this one (Nothing while closed).</summary>
        Public ReadOnly Property NpgsqlConnection As NpgsqlConnection
            Get
                Return mvConn
            End Get
        End Property

        ''' <summary>
        ''' ODBC/OLEDB keywords to Npgsql ones. Keys other than the provider, server, port, database,
        ''' user and password (e.g. Persist Security Info) are left out.
        ''' </summary>
        Private Shared Function ToNpgsql(ByVal psCntStr As String, ByVal piTimeOut As Integer) As String
            Dim lsProvider As String = ""
            Dim liPos As Integer
            Dim lsKey, lsValue As String
            Dim loBuilder As New NpgsqlConnectionStringBuilder

            For Each lsPart As String In psCntStr.Split(";"c)
                liPos = lsPart.IndexOf("="c)
                If liPos < 0 Then Continue For
                lsKey = lsPart.Substring(0, liPos).Trim().ToUpperInvariant()
                lsValue = lsPart.Substring(liPos + 1).Trim().TrimStart("{"c).TrimEnd("}"c)
                Select Case lsKey
                    Case "PROVIDER", "DRIVER"
                        lsProvider &= lsValue & ";"
                    Case "SERVER", "DATA SOURCE", "HOST"
                        loBuilder.Host = lsValue
                    Case "PORT"
                        loBuilder.Port = CInt(lsValue)
                    Case "DATABASE", "INITIAL CATALOG"
                        loBuilder.Database = lsValue
                    Case "UID", "USER ID", "USERNAME"
                        loBuilder.Username = lsValue
                    Case "PWD", "PASSWORD"
                        loBuilder.Password = lsValue
                End Select
            Next
            If lsProvider.IndexOf("PostgreSQL", StringComparison.OrdinalIgnoreCase) < 0 Then
                Throw New InvalidOperationException("Provider cannot be found. It may not be properly installed. (" & lsProvider & ")")
            End If
            If piTimeOut > 0 Then loBuilder.Timeout = Math.Min(piTimeOut, 1024)
            Return loBuilder.ConnectionString
        End Function
    End Class

End Namespace
