' Stands in for a card terminal on a serial line, for fmEDC's DIRECT protocol (ProcCardPay):
' `EDCTerm <port>` is the terminal at the far end of the line, which the program reaches as COMn
' through bmBase's rule AP7_COM<n>=127.0.0.1:<port> (scripts/standins.sh: COM3, port 9301; Mono's
' SerialPort cannot open a pseudo-terminal, so the line is a local TCP connection). Each request
' frame STX data ETX LRC is answered with ACK ACK and, a second later, the reply frame
' STX reply ETX LRC (LRC = XOR of the reply bytes and ETX). The reply is the request with the card
' (card.txt in the working folder, else 4311950000001234) at 11/19, an approval "A" + the last five
' whole digits of the amount at ApprCodePos/Len and response 0000 at RespCodePos/Len, the positions
' the program also reads (registry AP7\EDC\*, defaults 58/6 and 76/4); the amount is read at
' EDCAmountPos/EDCAmountLen, or at 43/12 for DirectType 聯信400X. An amount whose whole units end
' in 51 is declined with 0051.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module EdcTerm
    Function EDCTerm_Main() As Integer
        On Error GoTo ErrHand
        Dim loListener As New TcpListener(IPAddress.Loopback, CInt(gsArgs(0)))
        EDCTerm_Main = 1
        gsDir = Directory.GetCurrentDirectory()
        loListener.Start()
        WriteLogLine("listening on 127.0.0.1:" & gsArgs(0))
        Do
            Using loClient As TcpClient = loListener.AcceptTcpClient()
                Serve(loClient.GetStream())
            End Using
        Loop
EndFunc:
        Exit Function
ErrHand:
        ErrorProc("EDCTerm_Main")
        Resume EndFunc
    End Function

    Private Sub Serve(ByVal poLine As NetworkStream)
        On Error GoTo ErrHand
        Dim loFrame As New List(Of Byte), lbIn As Boolean = False, liByte As Integer
        Do
            liByte = poLine.ReadByte()
            If liByte < 0 Then Exit Do
            If liByte = 2 Then
                loFrame.Clear()
                lbIn = True
            ElseIf liByte = 3 And lbIn Then
                lbIn = False
                poLine.ReadByte()                       ' the LRC
                poLine.Write(New Byte() {6, 6}, 0, 2)
                Thread.Sleep(1000)
                Dim lsReq As String = Encoding.Default.GetString(loFrame.ToArray())
                Dim lsReply As String = EDCTerm_Reply(lsReq)
                Dim loOut As New List(Of Byte)(Encoding.Default.GetBytes(lsReply)), lbLRC As Byte = 3
                For Each lbB As Byte In loOut
                    lbLRC = lbLRC Xor lbB
                Next
                loOut.Insert(0, 2)
                loOut.AddRange(New Byte() {3, lbLRC})
                poLine.Write(loOut.ToArray(), 0, loOut.Count)     ' one frame in one piece
                WriteLogLine("request=[" & lsReq & "] reply=[" & lsReply & "]")
            ElseIf lbIn Then
                loFrame.Add(CByte(liByte))
            End If                                      ' ACKs from the program are dropped
        Loop
EndFunc:
        Exit Sub
ErrHand:
        ErrorProc("EDCTerm_Serve")
        Resume EndFunc
    End Sub

    Private Function EDCTerm_Reply(ByVal psReq As String) As String
        Dim liAmtPos As Integer = Val(GetSetting("AP7", "EDC", "EDCAmountPos", "0"))
        Dim liAmtLen As Integer = Val(GetSetting("AP7", "EDC", "EDCAmountLen", "12"))
        Dim liAppr As Integer = Val(GetSetting("AP7", "EDC", "ApprCodePos", "58"))
        Dim liApprLen As Integer = Val(GetSetting("AP7", "EDC", "ApprCodeLen", "6"))
        Dim liResp As Integer = Val(GetSetting("AP7", "EDC", "RespCodePos", "76"))
        Dim liRespLen As Integer = Val(GetSetting("AP7", "EDC", "RespCodeLen", "4"))
        Dim ldAmt As Decimal, lsReply As String = psReq
        If GetSetting("AP7", "IP", "DirectType", "") = "聯信400X" Then liAmtPos = 43 : liAmtLen = 12
        If liAppr <= 0 Then liAppr = 58
        If liApprLen <= 0 Then liApprLen = 6
        If liResp <= 0 Then liResp = 76
        If liRespLen <= 0 Then liRespLen = 4
        If liAmtPos > 0 Then ldAmt = Val(Mid(psReq, liAmtPos, liAmtLen)) / IIf(liAmtLen = 12, 100, 1)
        PutFld(lsReply, 11, CardAtTerminal("4311950000001234").PadRight(19))
        If Fix(ldAmt) Mod 100 = 51 Then
            PutFld(lsReply, liAppr, Space(liApprLen))
            PutFld(lsReply, liResp, Left("0051".PadRight(liRespLen), liRespLen))
        Else
            PutFld(lsReply, liAppr, Left(ApprCode(ldAmt).PadRight(liApprLen), liApprLen))
            PutFld(lsReply, liResp, Left("0000".PadRight(liRespLen), liRespLen))
        End If
        Return lsReply
    End Function
End Module
