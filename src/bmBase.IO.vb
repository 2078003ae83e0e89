Option Strict Off
Option Explicit On

Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Text

' bmBase I/O: receipt printers, serial ports and sockets.
'
' How a printer or port name is reached (EP_Open, EscP_Open, PortOpen):
'   host:port        TCP to that address (a network ESC/POS printer on its raw port)
'   IP\host[:port]   the same; the port is 9100 when none is given
'   COMn             the device in the environment variable AP7_COM<n>: host:port (TCP, where a
'                    stand-in listens) or a serial device such as /dev/ttyUSB0 (opened with the
'                    caller's baud, parity and data bits; Mono 6.8 cannot open a pty /dev/pts/N as
'                    a serial port); no such variable = no such port, the open fails
'   anything else    a Windows printer name (KITCHEN1, CPrinter, ...) or LPTn: the TCP printer in
'                    the environment variable AP7_PRINTER, 127.0.0.1:9100 when it is not set
'   ""               no printer, the open fails
' Strings go out as Big5 (cp950); a character made by Chr(128..255) goes out as that one byte.
' Byte() goes out as it is. A handle is the number of an open connection, 0 = none.
' EP_Put/EP_Line/EscP_Text/PortPut raise into the caller's error handler when the handle is not
' open or the connection broke; the Close routines accept any handle.
'
' Vendor-cloud frame (SockSendRecv, the same both ways):
'   1 byte   "Y" or "N"   "Y" = a checksum follows the payload
'   6 bytes  payload length in bytes, decimal, zero padded
'   payload  UTF-8 text
'   2 bytes  only after "Y": XOR of all payload bytes as two upper-case hex digits
Partial Public Module bmBase

    Public Const ESC As String = Chr(27)
    Public Const FS As String = Chr(28)
    Public Const GS As String = Chr(29)
    Public Const NUL As String = Chr(0)
    Public Const vbEsc As String = Chr(27)
    Public Const vbFS As String = Chr(28)
    Public Const vbGS As String = Chr(29)

    ' VSPrinter settings that frmTM88.Bill.vb names without their enum
    Public Const tbNone As VSPrinter8Lib.TableBorderSettings = VSPrinter8Lib.TableBorderSettings.tbNone
    Public Const tbBoxOut As VSPrinter8Lib.TableBorderSettings = VSPrinter8Lib.TableBorderSettings.tbBox
    Public Const tbAllBorders As VSPrinter8Lib.TableBorderSettings = VSPrinter8Lib.TableBorderSettings.tbAll
    Public Const taCenterBaseline As VSPrinter8Lib.TextAlignSettings = VSPrinter8Lib.TextAlignSettings.taCenterBaseline

    Private mvIOPorts As New Dictionary(Of Integer, Object)   'handle -> TcpClient / SerialPort
    Private mvIOLastPort As Integer
    Private mvIOBig5 As Encoding
    Private mvIOChrByte As Dictionary(Of Char, Byte)           'Chr(128..255) -> its byte

    ''' <summary>Opens a receipt printer by name (see the rule above). False when it cannot be reached.</summary>
    Public Function EP_Open(ByVal psPrinter As String, ByRef phPrinter As IntPtr, Optional ByVal piBaud As Integer = 9600, Optional ByVal piParity As Integer = 0) As Boolean
        EP_Open = IOOpen(psPrinter, phPrinter, piBaud, piParity, 10000, 8)
    End Function

    Public Sub EP_Put(ByVal psPrinter As String, ByVal phPrinter As IntPtr, ByVal pvData As Object)
        IOWrite(phPrinter, pvData)
    End Sub

    Public Sub EP_Line(ByVal psPrinter As String, ByVal phPrinter As IntPtr, ByVal psText As String)
        IOWrite(phPrinter, psText & vbLf)
    End Sub

    Public Sub EP_Close(ByVal psPrinter As String, ByVal phPrinter As IntPtr)
        IOClose(phPrinter)
    End Sub

    ''' <summary>Raw job to a Windows printer by name: the same connection as EP_Open.</summary>
    Public Function EscP_Open(ByVal psPrinter As String, ByRef phPrinter As IntPtr) As Boolean
        EscP_Open = IOOpen(psPrinter, phPrinter, 9600, 0, 10000, 8)
    End Function

    Public Sub EscP_Text(ByVal phPrinter As IntPtr, ByVal psData As String)
        IOWrite(phPrinter, psData)
    End Sub

    Public Sub EscP_Close(ByVal phPrinter As IntPtr)
        IOClose(phPrinter)
    End Sub

    ''' <summary>Opens COMn / LPTn (or any name, see the rule above); reads wait piTimeOutMs.</summary>
    Public Function PortOpen(ByVal psPort As String, ByRef phPort As IntPtr, ByVal piBaud As Integer, ByVal piParity As Integer, ByVal piTimeOutMs As Integer, ByVal piDataBits As Integer) As Boolean
        PortOpen = IOOpen(psPort, phPort, piBaud, piParity, piTimeOutMs, piDataBits)
    End Function

    Public Sub PortPut(ByVal phPort As IntPtr, ByVal pvData As Object)
        IOWrite(phPort, pvData)
    End Sub

    ''' <summary>
    ''' Reads what has arrived, up to piMaxLen bytes, into pbBuf. False when nothing came within the
    ''' port's time-out or the port is not open; True with piReadLen = 0 when the other side closed.
    ''' </summary>
    Public Function PortRead(ByVal phPort As IntPtr, ByRef pbBuf() As Byte, ByVal piMaxLen As Integer, ByRef piReadLen As Integer) As Boolean
        On Error GoTo ErrHand
        Dim loPort As Object = Nothing

        PortRead = False
        piReadLen = 0
        If Not mvIOPorts.TryGetValue(phPort.ToInt32(), loPort) Then GoTo EndFunc
        If piMaxLen > pbBuf.Length Then piMaxLen = pbBuf.Length
        If TypeOf loPort Is SerialPort Then
            piReadLen = CType(loPort, SerialPort).Read(pbBuf, 0, piMaxLen)
        Else
            piReadLen = CType(loPort, TcpClient).GetStream().Read(pbBuf, 0, piMaxLen)
        End If
        PortRead = True
EndFunc:
        Exit Function
ErrHand:
        Resume EndFunc
    End Function

    Public Sub PortClose(ByVal phPort As IntPtr)
        IOClose(phPort)
    End Sub

    ''' <summary>Hex of the first piCount bytes joined by psSep, e.g. "02 30 41".</summary>
    Public Function HexDumpA(ByVal pbData() As Byte, ByVal piCount As Integer, ByVal psSep As String) As String
        Dim lsOut As String = ""
        Dim i As Integer

        If pbData Is Nothing Then Return ""
        For i = 0 To Math.Min(piCount, pbData.Length) - 1
            If i > 0 Then lsOut = lsOut & psSep
            lsOut = lsOut & pbData(i).ToString("X2")
        Next
        Return lsOut
    End Function

    ''' <summary>
    ''' The check barcode (xxParam PrintCheckBarCode, chars 1-3 = psKind, from char 5 = psData):
    ''' centred CODE39 of psData + check number + "$" + whole amount, text below. Nothing when
    ''' psKind is empty. Example: "SD1:AB", check "0001-05", 350 gives "AB0001-05$350".
    ''' </summary>
    Public Sub EscBarCode(ByVal phPrinter As IntPtr, ByVal psKind As String, ByVal psData As String, ByVal pvAmt As Object, ByVal psCheckNo As String)
        Dim lsCode As String

        If Trim(psKind & "") = "" Then Exit Sub
        lsCode = UCase(psData & psCheckNo) & "$" & Math.Round(Val(pvAmt & ""))
        IOWrite(phPrinter, ESC & "a" & Chr(1) & GS & "h" & Chr(80) & GS & "w" & Chr(2) & GS & "H" & Chr(2) _
                  & GS & "k" & Chr(4) & lsCode & NUL & vbLf & ESC & "a" & Chr(0))
    End Sub

    ''' <summary>Connects pClient within piTimeOutSec; on failure psErrMsg says why.</summary>
    Public Function SockConnect(ByVal pClient As TcpClient, ByVal psHost As String, ByVal pvPort As Object, ByRef psErrMsg As String, ByVal piTimeOutSec As Integer) As Boolean
        On Error GoTo ErrHand
        Dim loAsync As IAsyncResult

        SockConnect = False
        psErrMsg = ""
        loAsync = pClient.BeginConnect(psHost, CInt(Val(pvPort & "")), Nothing, Nothing)
        If Not loAsync.AsyncWaitHandle.WaitOne(piTimeOutSec * 1000) Then
            psErrMsg = _T("連線逾時", "") & ":" & psHost & ":" & pvPort
            pClient.Close()
            GoTo EndFunc
        End If
        pClient.EndConnect(loAsync)
        SockConnect = True
EndFunc:
        Exit Function
ErrHand:
        psErrMsg = Err.Description
        Resume EndFunc
    End Function

    ''' <summary>
    ''' Sends psSend as one frame (see the top of this file) and reads one reply frame into psReply.
    ''' psCheckSum "Y" adds a checksum; a reply carrying one is checked. On failure psReply holds
    ''' the error text.
    ''' </summary>
    Public Function SockSendRecv(ByVal pStream As NetworkStream, ByVal psSend As String, ByRef psReply As String, ByVal psCheckSum As String, ByVal piTimeOutSec As Integer) As Boolean
        On Error GoTo ErrHand
        Dim lbData() As Byte
        Dim lsHead As String
        Dim loFrame As New List(Of Byte)

        SockSendRecv = False
        pStream.ReadTimeout = piTimeOutSec * 1000
        pStream.WriteTimeout = piTimeOutSec * 1000
        lbData = Encoding.UTF8.GetBytes(psSend)
        lsHead = IIf(UCase(psCheckSum) = "Y", "Y", "N") & lbData.Length.ToString("000000")
        loFrame.AddRange(Encoding.ASCII.GetBytes(lsHead))
        loFrame.AddRange(lbData)
        If Left(lsHead, 1) = "Y" Then loFrame.AddRange(Encoding.ASCII.GetBytes(SockSum(lbData)))
        pStream.Write(loFrame.ToArray(), 0, loFrame.Count)

        lsHead = Encoding.ASCII.GetString(SockReadN(pStream, 7))
        lbData = SockReadN(pStream, CInt(Mid(lsHead, 2)))
        If Left(lsHead, 1) = "Y" Then
            If Encoding.ASCII.GetString(SockReadN(pStream, 2)) <> SockSum(lbData) Then
                psReply = _T("檢查碼錯誤", "")
                GoTo EndFunc
            End If
        End If
        psReply = Encoding.UTF8.GetString(lbData)
        SockSendRecv = True
EndFunc:
        Exit Function
ErrHand:
        psReply = Err.Description
        Resume EndFunc
    End Function

    Private Function SockReadN(ByVal pStream As NetworkStream, ByVal piLen As Integer) As Byte()
        Dim lbData(piLen - 1) As Byte
        Dim liGot As Integer, liRead As Integer

        Do While liGot < piLen
            liRead = pStream.Read(lbData, liGot, piLen - liGot)
            If liRead = 0 Then Throw New System.IO.IOException(_T("連線中斷", ""))
            liGot = liGot + liRead
        Loop
        Return lbData
    End Function

    Private Function SockSum(ByVal pbData() As Byte) As String
        Dim liSum As Integer

        For Each lbByte As Byte In pbData
            liSum = liSum Xor lbByte
        Next
        Return liSum.ToString("X2")
    End Function

    Private Function IOOpen(ByVal psName As String, ByRef phPort As IntPtr, ByVal piBaud As Integer, ByVal piParity As Integer, ByVal piTimeOutMs As Integer, ByVal piDataBits As Integer) As Boolean
        On Error GoTo ErrHand
        Dim lsAddr As String
        Dim loPort As Object
        Dim loTcp As TcpClient
        Dim loSerial As SerialPort
        Dim loAsync As IAsyncResult

        IOOpen = False
        phPort = IntPtr.Zero
        lsAddr = Trim(psName & "")
        If UCase(Left(lsAddr, 3)) = "IP\" Then
            lsAddr = Mid(lsAddr, 4)
            If InStr(lsAddr, ":") = 0 Then lsAddr = lsAddr & ":9100"
        ElseIf UCase(lsAddr) Like "COM#*" And IsNumeric(Mid(lsAddr, 4)) Then
            lsAddr = Environment.GetEnvironmentVariable("AP7_COM" & CInt(Mid(lsAddr, 4))) & ""
        ElseIf lsAddr <> "" And Not IOIsHostPort(lsAddr) Then
            lsAddr = Environment.GetEnvironmentVariable("AP7_PRINTER") & ""
            If lsAddr = "" Then lsAddr = "127.0.0.1:9100"
        End If
        If lsAddr = "" Then Throw New System.IO.IOException(_T("沒有此連接埠", ""))

        If IOIsHostPort(lsAddr) Then
            loTcp = New TcpClient
            loAsync = loTcp.BeginConnect(Left(lsAddr, InStrRev(lsAddr, ":") - 1), CInt(Mid(lsAddr, InStrRev(lsAddr, ":") + 1)), Nothing, Nothing)
            If Not loAsync.AsyncWaitHandle.WaitOne(3000) Then
                loTcp.Close()
                Throw New TimeoutException(_T("連線逾時", ""))
            End If
            loTcp.EndConnect(loAsync)
            loTcp.ReceiveTimeout = piTimeOutMs
            loTcp.SendTimeout = 10000
            loPort = loTcp
        Else
            loSerial = New SerialPort(lsAddr, piBaud, CType(piParity, Parity), piDataBits, StopBits.One)
            loSerial.ReadTimeout = piTimeOutMs
            loSerial.WriteTimeout = 10000
            loSerial.Open()
            loPort = loSerial
        End If
        mvIOLastPort = mvIOLastPort + 1
        mvIOPorts(mvIOLastPort) = loPort
        phPort = New IntPtr(mvIOLastPort)
        IOOpen = True
EndFunc:
        Exit Function
ErrHand:
        WriteLog("IOOpen " & psName & " (" & lsAddr & "): " & Err.Description)
        Resume EndFunc
    End Function

    Private Function IOIsHostPort(ByVal psAddr As String) As Boolean
        Dim liPos As Integer = InStrRev(psAddr, ":")
        Return liPos > 1 AndAlso IsNumeric(Mid(psAddr, liPos + 1))
    End Function

    Private Sub IOWrite(ByVal phPort As IntPtr, ByVal pvData As Object)
        Dim loPort As Object = Nothing
        Dim lbData() As Byte

        If Not mvIOPorts.TryGetValue(phPort.ToInt32(), loPort) Then Throw New System.IO.IOException(_T("出單機未開啟", ""))
        lbData = IOBytes(pvData)
        If lbData.Length = 0 Then Exit Sub
        If TypeOf loPort Is SerialPort Then
            CType(loPort, SerialPort).Write(lbData, 0, lbData.Length)
        Else
            CType(loPort, TcpClient).GetStream().Write(lbData, 0, lbData.Length)
        End If
    End Sub

    Private Sub IOClose(ByVal phPort As IntPtr)
        On Error Resume Next
        Dim loPort As Object = Nothing

        If mvIOPorts.TryGetValue(phPort.ToInt32(), loPort) Then
            mvIOPorts.Remove(phPort.ToInt32())
            loPort.Close()
        End If
    End Sub

    ' Text to printer bytes: Big5, except that Chr(128..255) (escape-code parameters) stays one byte.
    Private Function IOBytes(ByVal pvData As Object) As Byte()
        Dim loBytes As New List(Of Byte)
        Dim i As Integer

        If TypeOf pvData Is Byte() Then Return pvData
        If TypeOf pvData Is Byte Then Return New Byte() {pvData}
        If mvIOChrByte Is Nothing Then
            mvIOBig5 = Encoding.GetEncoding(950)
            mvIOChrByte = New Dictionary(Of Char, Byte)
            For i = 128 To 255
                mvIOChrByte(Chr(i)) = i
            Next
        End If
        For Each lcChar As Char In CStr(pvData & "")
            If AscW(lcChar) < 128 Then
                loBytes.Add(AscW(lcChar))
            ElseIf mvIOChrByte.ContainsKey(lcChar) Then
                loBytes.Add(mvIOChrByte(lcChar))
            Else
                loBytes.AddRange(mvIOBig5.GetBytes(lcChar))
            End If
        Next
        Return loBytes.ToArray()
    End Function

End Module
