Option Strict Off
Option Explicit On
Imports System.Net

''' <summary>
''' FTP client of the day-end upload (fmAP209) over FtpWebRequest. Each call is its own request
''' and login (no connection is kept open); the object holds the server, the login and the
''' current remote folder. Open checks the login, ChDir checks the folder exists. SendDir and
''' GetDir are the upload and download folders set in the registry (BKSENDBHQ\FTP).
''' </summary>
Public Class FitsFTP
    Private mvHost As String, mvUser As String, mvPwd As String
    Private mbPassive As Boolean
    Private mvSendDir As String, mvGetDir As String
    Private mvCurDir As String = ""
    Private mvErrMsg As String = ""

    ''' <summary>The head-office server of the registry: BKSENDBHQ\FTP\FtpHostIP, FtpUserName, FtpPassword; passive mode when BK3\BKSendBHQ\chkPassiveMode = "Y".</summary>
    Public Sub New()
        Me.New(GetSetting("BKSENDBHQ", "FTP", "FtpHostIP", ""), GetSetting("BKSENDBHQ", "FTP", "FtpUserName", ""), _
               GetSetting("BKSENDBHQ", "FTP", "FtpPassword", ""), GetSetting("BK3", "BKSendBHQ", "chkPassiveMode", ""))
    End Sub

    ''' <summary>psPassive "Y" = passive mode; psPort "" = 21.</summary>
    Public Sub New(ByVal psHost As String, ByVal psUser As String, ByVal psPwd As String, Optional ByVal psPassive As String = "", Optional ByVal psPort As String = "")
        mvHost = psHost & IIf(psPort = "", "", ":" & psPort)
        mvUser = psUser
        mvPwd = psPwd
        mbPassive = (UCase(psPassive) = "Y")
        mvSendDir = GetSetting("BKSENDBHQ", "FTP", "SendDir", "")
        mvGetDir = GetSetting("BKSENDBHQ", "FTP", "GetDir", "")
    End Sub

    Public ReadOnly Property SendDir() As String
        Get
            Return mvSendDir
        End Get
    End Property

    Public ReadOnly Property GetDir() As String
        Get
            Return mvGetDir
        End Get
    End Property

    ''' <summary>Text of the last failure (spelled as its caller, fmAP209.DayEndRun.vb, spells it).</summary>
    Public ReadOnly Property ErrorMesssage() As String
        Get
            Return mvErrMsg
        End Get
    End Property

    ''' <summary>Logs in and lists the login folder; the remote folder starts there.</summary>
    Public Function Open() As Boolean
        mvCurDir = ""
        Return ListNames("") IsNot Nothing
    End Function

    ''' <summary>psDir relative to the current folder, or from the login folder when it starts with "/". "" stays.</summary>
    Public Function ChDir(ByVal psDir As String) As Boolean
        Dim lsDir As String
        lsDir = Replace(psDir, "\", "/")
        If Left(lsDir, 1) <> "/" And mvCurDir <> "" Then lsDir = mvCurDir & "/" & lsDir
        lsDir = Trim(lsDir).Trim("/"c)
        If ListNames(lsDir) Is Nothing Then Return False
        mvCurDir = lsDir
        Return True
    End Function

    ''' <summary>Uploads psLocalFile as psRemoteName into the current folder; psMsg gets the server's answer or the error.</summary>
    Public Function PutFile(ByVal psLocalFile As String, ByVal psRemoteName As String, ByRef psMsg As String) As Boolean
        On Error GoTo ErrHand
        Dim loReq As FtpWebRequest
        Dim lbData() As Byte
        Dim loStream As IO.Stream
        Dim loResp As FtpWebResponse
        PutFile = False
        mvErrMsg = ""

        lbData = IO.File.ReadAllBytes(psLocalFile)
        loReq = NewRequest(DirPath(mvCurDir) & psRemoteName, WebRequestMethods.Ftp.UploadFile)
        loReq.ContentLength = lbData.Length
        loStream = loReq.GetRequestStream()
        loStream.Write(lbData, 0, lbData.Length)
        loStream.Close()
        loResp = loReq.GetResponse()
        psMsg = Trim(Replace(Replace(loResp.StatusDescription, vbCr, ""), vbLf, " "))
        loResp.Close()
        PutFile = True
        Exit Function
ErrHand:
        mvErrMsg = psLocalFile & ": " & ErrText()
        psMsg = mvErrMsg
    End Function

    ''' <summary>Downloads the files of the current folder whose names match psPattern (Like, any letter case) into psLocalDir. False on an error or when none matched. pvX and psY are not used (the only caller passes Nothing and "").</summary>
    Public Function GetFile(ByVal psLocalDir As String, ByVal psPattern As String, ByVal pvX As Object, ByVal psY As String) As Boolean
        On Error GoTo ErrHand
        Dim lsNames() As String
        Dim lsName As String
        Dim liCount As Integer
        Dim loResp As FtpWebResponse
        Dim loFile As IO.FileStream
        GetFile = False

        lsNames = ListNames(mvCurDir)
        If lsNames Is Nothing Then Exit Function
        For Each lsName In lsNames
            lsName = Mid(lsName, InStrRev(lsName, "/") + 1)
            If LCase(lsName) Like LCase(psPattern) Then
                loResp = NewRequest(DirPath(mvCurDir) & lsName, WebRequestMethods.Ftp.DownloadFile).GetResponse()
                loFile = IO.File.Create(psLocalDir & "\" & lsName)
                loResp.GetResponseStream().CopyTo(loFile)
                loFile.Close()
                loResp.Close()
                liCount = liCount + 1
            End If
        Next
        If liCount = 0 Then mvErrMsg = psPattern & ": no file"
        GetFile = (liCount > 0)
        Exit Function
ErrHand:
        mvErrMsg = psPattern & ": " & ErrText()
    End Function

    ''' <summary>No connection stays open between calls; Close forgets the current folder.</summary>
    Public Sub Close()
        mvCurDir = ""
    End Sub

    ''' <summary>Names in folder psDir (NLST); Nothing on failure, with the error in ErrorMesssage.</summary>
    Private Function ListNames(ByVal psDir As String) As String()
        On Error GoTo ErrHand
        Dim loResp As FtpWebResponse
        Dim lsr As IO.StreamReader
        ListNames = Nothing
        mvErrMsg = ""

        loResp = NewRequest(DirPath(psDir), WebRequestMethods.Ftp.ListDirectory).GetResponse()
        lsr = New IO.StreamReader(loResp.GetResponseStream())
        ListNames = lsr.ReadToEnd().Split(New String() {vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        lsr.Close()
        loResp.Close()
        Exit Function
ErrHand:
        mvErrMsg = "ftp://" & mvHost & "/" & psDir & ": " & ErrText()
    End Function

    ''' <summary>Err.Description on one line (the server's answers end in line breaks).</summary>
    Private Function ErrText() As String
        Return Trim(Replace(Replace(Err.Description, vbCr, ""), vbLf, " "))
    End Function

    Private Function DirPath(ByVal psDir As String) As String
        Return IIf(psDir = "", "", psDir & "/")
    End Function

    Private Function NewRequest(ByVal psPath As String, ByVal psMethod As String) As FtpWebRequest
        Dim loReq As FtpWebRequest
        loReq = WebRequest.Create("ftp://" & mvHost & "/" & psPath)
        loReq.Method = psMethod
        loReq.Credentials = New NetworkCredential(mvUser, mvPwd)
        loReq.UsePassive = mbPassive
        loReq.KeepAlive = False
        Return loReq
    End Function
End Class
