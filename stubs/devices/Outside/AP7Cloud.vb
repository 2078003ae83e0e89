' Stands in for the AP7 vendor cloud: `AP7Cloud <port>...` listens on 127.0.0.1 at each port
' (xxParam AP7Port, licence and membership check, default 3456; AR01Port, daily report, default
' 3600) and answers every request on a connection until the caller closes it.
' Frame (both ways, as bmBase.SockSendRecv): "Y" or "N", the text's length in bytes as 6 decimal
' digits, the text in UTF-8, and after "Y" the XOR of the text bytes as 2 upper-case hex digits;
' a reply carries a checksum when its request did.
' Text: 12-character verb, 2-character LLID, data; reply: the verb, a 2-character status, data.
'   AP7SCUST_CHK<LLID><CID>           -> AP7SCUST_CHK01NOT LICENSED:<CID>   (always refused)
'   AR01SEND_KEY<LLID><yyyyMMdd><key> -> AR01SEND_KEY00<yyyyMMdd>
'   AR01SENDMAIL<LLID><store>|<text>  -> AR01SENDMAIL00<store>,<number of lines of text>
'   anything else                     -> <verb>98UNKNOWN
' Every request and reply is recorded in AP7Cloud.log in the working folder.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module AP7Cloud
    Function AP7Cloud_Main() As Integer
        On Error GoTo ErrHand
        AP7Cloud_Main = 1
        For Each lsPort As String In gsArgs
            Dim loListener As New TcpListener(IPAddress.Loopback, CInt(lsPort))
            loListener.Start()
            Dim loThread As New Thread(Sub()
                                           Do
                                               Dim loClient As TcpClient = loListener.AcceptTcpClient()
                                               Dim loServe As New Thread(Sub() Serve(loClient, lsPort))
                                               loServe.Start()
                                           Loop
                                       End Sub)
            loThread.Start()
            WriteLogLine("listening on 127.0.0.1:" & lsPort)
        Next
        AP7Cloud_Main = 0
EndFunc:
        Exit Function
ErrHand:
        ErrorProc("AP7Cloud_Main")
        Resume EndFunc
    End Function

    Private Sub Serve(ByVal poClient As TcpClient, ByVal psPort As String)
        On Error GoTo ErrHand
        Dim loStream As NetworkStream = poClient.GetStream(), lsHead As String, lbData As Byte()
        Do
            lsHead = Encoding.ASCII.GetString(ReadN(loStream, 7))
            If lsHead = "" Then Exit Do
            Dim lsReq As String = Encoding.UTF8.GetString(ReadN(loStream, CInt(Mid(lsHead, 2))))
            If Left(lsHead, 1) = "Y" Then ReadN(loStream, 2)
            Dim lsReply As String = AP7_Reply(lsReq)
            lbData = Encoding.UTF8.GetBytes(lsReply)
            loStream.Write(Encoding.ASCII.GetBytes(Left(lsHead, 1) & lbData.Length.ToString("000000")), 0, 7)
            loStream.Write(lbData, 0, lbData.Length)
            If Left(lsHead, 1) = "Y" Then
                Dim liSum As Integer = 0
                For Each lbB As Byte In lbData
                    liSum = liSum Xor lbB
                Next
                loStream.Write(Encoding.ASCII.GetBytes(liSum.ToString("X2")), 0, 2)
            End If
            WriteLogLine(psPort & " [" & lsReq & "] -> [" & lsReply & "]")
        Loop
EndFunc:
        On Error Resume Next
        poClient.Close()
        Exit Sub
ErrHand:
        ErrorProc("AP7Cloud_Serve")
        Resume EndFunc
    End Sub

    ''' <summary>piLen bytes from the stream; none when the caller has closed it.</summary>
    Private Function ReadN(ByVal poStream As NetworkStream, ByVal piLen As Integer) As Byte()
        Dim lbData(piLen - 1) As Byte, liGot As Integer = 0, liRead As Integer
        Do While liGot < piLen
            liRead = poStream.Read(lbData, liGot, piLen - liGot)
            If liRead = 0 Then Return New Byte() {}
            liGot += liRead
        Loop
        Return lbData
    End Function

    Private Function AP7_Reply(ByVal psReq As String) As String
        Dim lsVerb As String = Left(psReq, 12), lsData As String = Mid(psReq, 15)
        Select Case lsVerb
            Case "AP7SCUST_CHK"
                Return lsVerb & "01NOT LICENSED:" & lsData
            Case "AR01SEND_KEY"
                Return lsVerb & "00" & Left(lsData, 8)
            Case "AR01SENDMAIL"
                Dim liBar As Integer = InStr(lsData & "|", "|")
                Dim lsText As String = Mid(lsData, liBar + 1)
                Return lsVerb & "00" & Left(lsData, liBar - 1) & "," & (UBound(Split(lsText, vbLf)) + 1)
            Case Else
                Return lsVerb & "98UNKNOWN"
        End Select
    End Function
End Module
