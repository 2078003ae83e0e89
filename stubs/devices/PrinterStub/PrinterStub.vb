' Stands in for a network ESC/POS receipt printer (Epson TM-88 class on its raw TCP port), which
' the program reaches through bmBase EP_Open/EscP_Open/PortOpen (rule in src/bmBase.IO.vb).
' Each connection is one job. Its bytes are kept as <folder>/<yyyyMMdd-HHmmss-fff>-<n>.bin, and a
' readable copy is written beside it as .txt (UTF-8): the text decoded as Big5, the commands as
' tags such as [ESC a 1], [FS ! 12], [CUT], [QR <data>], [BAR 69 <data>].
' Command line: mono PrinterStub.exe [port, default 9100] [folder, default PrintJobs]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module PrinterStub

    Private mvFolder As String = "PrintJobs"
    Private mvJobNo As Integer
    Private mvBig5 As Encoding = Encoding.GetEncoding(950)

    Sub Main(ByVal args() As String)
        Dim liPort As Integer = 9100
        Dim loListener As TcpListener

        If args.Length > 0 Then liPort = CInt(args(0))
        If args.Length > 1 Then mvFolder = args(1)
        Directory.CreateDirectory(mvFolder)
        loListener = New TcpListener(IPAddress.Loopback, liPort)
        loListener.Start()
        Console.WriteLine("PrinterStub: 127.0.0.1:" & liPort & " -> " & Path.GetFullPath(mvFolder))
        Do
            Dim loThread As New Thread(AddressOf TakeJob)
            loThread.Start(loListener.AcceptTcpClient())
        Loop
    End Sub

    ' Reads one job until the sender closes the connection, then stores it.
    Private Sub TakeJob(ByVal poClient As Object)
        Dim loData As New MemoryStream
        Dim lsName As String

        Try
            Using loClient As TcpClient = CType(poClient, TcpClient)
                loClient.GetStream().CopyTo(loData)
            End Using
            If loData.Length = 0 Then Exit Sub
            lsName = Path.Combine(mvFolder, Now.ToString("yyyyMMdd-HHmmss-fff") & "-" & Interlocked.Increment(mvJobNo).ToString("0000"))
            File.WriteAllBytes(lsName & ".bin", loData.ToArray())
            File.WriteAllText(lsName & ".tmp", Render(loData.ToArray()), New UTF8Encoding(False))
            File.Move(lsName & ".tmp", lsName & ".txt")
            Console.WriteLine("job " & lsName & ".bin, " & loData.Length & " bytes")
        Catch ex As Exception
            Console.Error.WriteLine("job failed: " & ex.Message)
        End Try
    End Sub

    ' The job as text: bytes from 32 up are Big5 text, LF ends a line, CR is dropped, the rest
    ' are commands shown as tags.
    Function Render(ByVal pbData() As Byte) As String
        Dim loOut As New StringBuilder
        Dim loText As New List(Of Byte)
        Dim i As Integer, liPrefix As Integer, liCmd As Integer, liLen As Integer

        Do While i < pbData.Length
            If pbData(i) >= 32 Then
                loText.Add(pbData(i))
                i += 1
                Continue Do
            End If
            loOut.Append(mvBig5.GetString(loText.ToArray()))
            loText.Clear()
            liPrefix = pbData(i)
            i += 1
            Select Case liPrefix
                Case 10
                    loOut.Append(vbLf)
                    Continue Do
                Case 13
                    Continue Do
                Case 12
                    loOut.Append("[FF]" & vbLf)
                    Continue Do
                Case 27, 28, 29
                Case Else
                    loOut.Append("[" & Name(liPrefix) & "]")
                    Continue Do
            End Select
            If i >= pbData.Length Then Exit Do
            liCmd = pbData(i)
            i += 1
            Select Case Name(liPrefix) & " " & ChrW(liCmd)
                Case "ESC i", "ESC m"
                    loOut.Append("[CUT]")
                Case "GS V"
                    i += If(i < pbData.Length AndAlso pbData(i) >= 65, 2, 1)
                    loOut.Append("[CUT]")
                Case "GS k"
                    liLen = 0
                    If i < pbData.Length Then
                        If pbData(i) <= 6 Then
                            Do While i + 1 + liLen < pbData.Length AndAlso pbData(i + 1 + liLen) <> 0
                                liLen += 1
                            Loop
                            loOut.Append("[BAR " & pbData(i) & " " & Part(pbData, i + 1, liLen) & "]")
                            i += liLen + 2
                        Else
                            liLen = If(i + 1 < pbData.Length, pbData(i + 1), 0)
                            loOut.Append("[BAR " & pbData(i) & " " & Part(pbData, i + 2, liLen) & "]")
                            i += liLen + 2
                        End If
                    End If
                Case "GS ("
                    ' GS ( fn pL pH then pL + 256 pH bytes; GS ( k 49 80 48 = QR data
                    If i + 2 < pbData.Length Then
                        liLen = pbData(i + 1) + 256 * pbData(i + 2)
                        If ChrW(pbData(i)) = "k" AndAlso liLen >= 3 AndAlso i + 4 < pbData.Length AndAlso pbData(i + 4) = 80 Then
                            loOut.Append("[QR " & Part(pbData, i + 6, liLen - 3) & "]")
                        Else
                            loOut.Append("[GS ( " & ChrW(pbData(i)) & Numbers(pbData, i + 3, liLen) & "]")
                        End If
                        i += 3 + liLen
                    End If
                Case Else
                    liLen = ParamCount(liPrefix, ChrW(liCmd))
                    ' a page-mode vertical position starts a new line
                    If liPrefix = 29 AndAlso liCmd = AscW("$") AndAlso loOut.Length > 0 AndAlso loOut(loOut.Length - 1) <> vbLf Then
                        loOut.Append(vbLf)
                    End If
                    loOut.Append("[" & Name(liPrefix) & " " & If(liCmd > 32 AndAlso liCmd < 127, ChrW(liCmd), CStr(liCmd)) & Numbers(pbData, i, liLen) & "]")
                    i += liLen
            End Select
        Loop
        loOut.Append(mvBig5.GetString(loText.ToArray()))
        Return loOut.ToString()
    End Function

    ' Parameter bytes after ESC / FS / GS and the command letter (the ones the program sends).
    Private Function ParamCount(ByVal piPrefix As Integer, ByVal pcCmd As Char) As Integer
        Select Case piPrefix
            Case 27
                If "!-3adEGJKMRtTUV{er ".Contains(pcCmd) Then Return 1
                If "$\c".Contains(pcCmd) Then Return 2
                If pcCmd = "p" Then Return 3
                If pcCmd = "W" Then Return 8
            Case 28
                If "!-CW".Contains(pcCmd) Then Return 1
                If "pS".Contains(pcCmd) Then Return 2
            Case 29
                If "!BHfhwarI/".Contains(pcCmd) Then Return 1
                If "LW$\P".Contains(pcCmd) Then Return 2
        End Select
        Return 0
    End Function

    Private Function Name(ByVal piByte As Integer) As String
        Select Case piByte
            Case 27 : Return "ESC"
            Case 28 : Return "FS"
            Case 29 : Return "GS"
            Case 7 : Return "BEL"
            Case 9 : Return "HT"
            Case 16 : Return "DLE"
            Case Else : Return piByte.ToString("X2")
        End Select
    End Function

    ' piLen bytes from piStart as Big5 text (cut at the end of the data)
    Private Function Part(ByVal pbData() As Byte, ByVal piStart As Integer, ByVal piLen As Integer) As String
        piLen = Math.Max(0, Math.Min(piLen, pbData.Length - piStart))
        Return mvBig5.GetString(pbData, Math.Min(piStart, pbData.Length), piLen)
    End Function

    ' piLen bytes from piStart as " n n n"
    Private Function Numbers(ByVal pbData() As Byte, ByVal piStart As Integer, ByVal piLen As Integer) As String
        Dim loOut As New StringBuilder
        Dim k As Integer

        For k = piStart To Math.Min(piStart + piLen, pbData.Length) - 1
            loOut.Append(" " & pbData(k))
        Next
        Return loOut.ToString()
    End Function

End Module
