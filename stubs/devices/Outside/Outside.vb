' Stands in for the outside programs, devices and vendor cloud the suite starts or calls. One
' console program acts as the program whose file name it is started under (scripts/standins.sh
' copies it to C:\CTK\CTK.EXE, C:\ECR\ecr.exe, C:\GoBK\notify.exe, ...), or as `--as NAME`:
'   CTK                                      the payment gateway (Ctk.vb)
'   ECR, ecr, ECRTool, ecr200, vti, SystexEcr, ECR32 the card terminal bridges and the stored-value
'                                            terminal (EcrBridge.vb)
'   InvPost, BKInvoice                       the e-invoice programs (Invoice.vb)
'   EDCTerm <port>                           the card terminal on a serial line (EdcTerm.vb)
'   AP7Cloud <port>...                       the vendor cloud (AP7Cloud.vb)
'   any other name (notify, ddpost, APSendHQ, taskkill, xdg-open, BKPrintInv): records its arguments.
' Every run appends a line to <name>.log in the working folder.
Module Outside
    Public gsName As String       ' the name it runs as, without extension
    Public gsDir As String        ' the folder it was started from: its exchange folder
    Public gsArgs As String()     ' the arguments after the name

    Function Main(ByVal psArgs As String()) As Integer
        On Error GoTo ErrHand
        Dim lsExe As String = Reflection.Assembly.GetEntryAssembly().Location
        Main = 0
        gsDir = Path.GetDirectoryName(lsExe)
        gsName = Path.GetFileNameWithoutExtension(lsExe)
        gsArgs = psArgs
        If psArgs.Length >= 2 AndAlso psArgs(0) = "--as" Then
            gsName = psArgs(1)
            gsArgs = psArgs.Skip(2).ToArray()
        End If
        Select Case LCase(gsName)
            Case "ctk" : Main = CTK_Main()
            Case "ecr", "ecrtool", "ecr200", "vti", "systexecr", "ecr32" : Main = ECR_Main()
            Case "invpost" : Main = InvPost_Main()
            Case "bkinvoice" : Main = BKInvoice_Main()
            Case "edcterm" : Main = EDCTerm_Main()
            Case "ap7cloud" : Main = AP7Cloud_Main()
            Case Else
                WriteLogLine(Join(gsArgs, " "))
        End Select
EndFunc:
        Exit Function
ErrHand:
        ErrorProc("Main")
        Main = 1
        Resume EndFunc
    End Function

    ''' <summary>Appends "yyyy/MM/dd HH:mm:ss TAB text" to &lt;name&gt;.log in the working folder;
    ''' line ends inside the text are written as "\n".</summary>
    Public Sub WriteLogLine(ByVal psText As String)
        Dim lsText As String = Replace(Replace(psText, vbCrLf, "\n"), vbLf, "\n")
        SyncLock gsArgs
            File.AppendAllText(gsName & ".log", Format(Now, "yyyy/MM/dd HH:mm:ss") & vbTab & lsText & vbCrLf)
        End SyncLock
    End Sub

    Public Sub ErrorProc(ByVal psProc As String)
        WriteLogLine("ERROR " & psProc & ": " & Err.Description)
    End Sub

    ''' <summary>First non-blank line of a file ("" when it is missing), read as Big5: the
    ''' program writes the files it hands to outside programs in Big5.</summary>
    Public Function ReadLine1(ByVal psFile As String) As String
        ReadLine1 = ""
        If Not File.Exists(psFile) Then Exit Function
        For Each lsLine As String In File.ReadAllLines(psFile, Encoding.GetEncoding(950))
            If Trim(lsLine) <> "" Then Return lsLine
        Next
    End Function

    ''' <summary>The file of that name in the folder in whatever letter case it has there (the
    ''' program's own file helpers do not mind the case); psName itself when there is none.</summary>
    Public Function FindFile(ByVal psDir As String, ByVal psName As String) As String
        FindFile = Path.Combine(psDir, psName)
        If Directory.Exists(psDir) Then
            For Each lsFile As String In Directory.GetFiles(psDir)
                If String.Compare(Path.GetFileName(lsFile), psName, True) = 0 Then Return lsFile
            Next
        End If
    End Function

    ''' <summary>Writes a reply line whole (temp file, then rename), so a caller polling for it never
    ''' reads half of it; in UTF-8 (Encoding.Default here), or in the encoding the reader uses.</summary>
    Public Sub WriteReply(ByVal psFile As String, ByVal psText As String, Optional ByVal poEncoding As Encoding = Nothing)
        File.WriteAllBytes(psFile & ".tmp", If(poEncoding, Encoding.Default).GetBytes(psText & vbCrLf))   ' no BOM
        If File.Exists(psFile) Then File.Delete(psFile)
        File.Move(psFile & ".tmp", psFile)
    End Sub

    ''' <summary>Puts psValue into psText at 1-based position piPos, padding psText with spaces.</summary>
    Public Sub PutFld(ByRef psText As String, ByVal piPos As Integer, ByVal psValue As String)
        If Len(psText) < piPos - 1 + Len(psValue) Then psText = psText.PadRight(piPos - 1 + Len(psValue))
        Mid(psText, piPos, Len(psValue)) = psValue
    End Sub

    ''' <summary>An approval code built from the amount: "A" and its last five whole digits.</summary>
    Public Function ApprCode(ByVal pdAmt As Decimal) As String
        Return "A" & Format(Fix(pdAmt) Mod 100000, "00000")
    End Function

    ''' <summary>The card held to the terminal: the first line of card.txt in its folder, else psDefault.</summary>
    Public Function CardAtTerminal(ByVal psDefault As String) As String
        Dim lsCard As String = Trim(ReadLine1(FindFile(gsDir, "card.txt")))
        If lsCard = "" Then lsCard = psDefault
        Return lsCard
    End Function

    ''' <summary>A path from a setting: "X:\a\b" becomes "X:/a/b" under the working folder, as the
    ''' program's own file helpers read it.</summary>
    Public Function MapPath(ByVal psPath As String) As String
        Return Replace(psPath, "\", "/")
    End Function
End Module
