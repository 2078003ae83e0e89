' Stands in for the e-invoice programs:
' - InvPost.exe, the upload and number-batch program of the invoice folder (setting BK3\IP\InvE_Dir;
'   without it, it only records its arguments):
'     GetNext <year>,<term> -> InvNoBENext.txt  = <first>,<last>,<ApplyNumber>,<year>,<term>
'     GetTerm <year>,<term> -> InvNextTerm.txt  (same line)
'   (the arguments may come in either order: the one with "-" is the term). The batch is the 50
'   numbers after the last number of InvNoBE.txt, on its track (two letters, "AA" when there is no
'   InvNoBE.txt); GetTerm opens the next track (AA -> AB) from 00000001. Any other command (DU, or
'   none) takes the files put in the folder's subfolders (ADD\, Void\, DISC\, ...): it records each
'   (name and first line) and moves it to SENT\<subfolder>\.
' - BKInvoice.exe, the invoice print module: reads Inv_IN.txt in the work folder (setting
'   SYS\AP7\WorkDir, else C:\APClient) = CheckNo|BNo|...|INVE_UCARDMSG_5 (18 fields); writes
'   Inv_Out.txt = <CheckNo>|<SetInvAmt>|OK, or Inv_ERR.txt whose first line is the error when the
'   request has no check number or not 18 fields.
Module Invoice
    Function InvPost_Main() As Integer
        On Error GoTo ErrHand
        Dim lsDir As String = MapPath(GetSetting("BK3", "IP", "InvE_Dir", ""))
        Dim lsCmd As String = UCase(gsArgs.FirstOrDefault() & "")
        InvPost_Main = 1
        If lsDir = "" Then
            WriteLogLine(Join(gsArgs, " ") & " -> no InvE_Dir setting")
        ElseIf lsCmd = "GETNEXT" Or lsCmd = "GETTERM" Then
            Dim laYT As String() = Split(Join(gsArgs.Skip(1).ToArray(), "") & ",", ",")
            Dim lsTerm As String = IIf(laYT(0) Like "*-*", laYT(0), laYT(1))
            Dim lsYear As String = IIf(laYT(0) Like "*-*", laYT(1), laYT(0))
            Dim laBE As String() = Split(ReadLine1(FindFile(lsDir, "InvNoBE.txt")) & ",,,", ",")
            Dim lsTrack As String = IIf(Len(laBE(1)) = 10, Left(laBE(1), 2), "AA")
            Dim llFirst As Long = Val(Mid(laBE(1), 3)) + 1
            If lsCmd = "GETTERM" Then
                lsTrack = Left(lsTrack, 1) & Chr(Asc(Right(lsTrack, 1)) + 1)
                llFirst = 1
            End If
            Dim lsLine As String = lsTrack & Format(llFirst, "00000000") & "," & lsTrack & Format(llFirst + 49, "00000000") _
                & "," & IIf(laBE(2) = "", "0", laBE(2)) & "," & lsYear & "," & lsTerm
            Dim lsFile As String = IIf(lsCmd = "GETNEXT", "InvNoBENext.txt", "InvNextTerm.txt")
            WriteReply(Path.Combine(lsDir, lsFile), lsLine)
            WriteLogLine(Join(gsArgs, " ") & " -> " & lsFile & "=" & lsLine)
        Else
            WriteLogLine(Join(gsArgs, " "))
            For Each lsSubDir As String In Directory.GetDirectories(lsDir)
                Dim lsSub As String = Path.GetFileName(lsSubDir)
                If UCase(lsSub) <> "SENT" Then
                    Dim lsSent As String = Path.Combine(lsDir, "SENT", lsSub)
                    Directory.CreateDirectory(lsSent)
                    For Each lsFile As String In Directory.GetFiles(lsSubDir)
                        Dim lsTo As String = Path.Combine(lsSent, Path.GetFileName(lsFile))
                        WriteLogLine("sent " & lsSub & "/" & Path.GetFileName(lsFile) & " " & ReadLine1(lsFile))
                        If File.Exists(lsTo) Then File.Delete(lsTo)
                        File.Move(lsFile, lsTo)
                    Next
                End If
            Next
        End If
        InvPost_Main = 0
EndFunc:
        Exit Function
ErrHand:
        ErrorProc("InvPost_Main")
        Resume EndFunc
    End Function

    Function BKInvoice_Main() As Integer
        On Error GoTo ErrHand
        Dim lsDir As String = MapPath(GetSetting("SYS", "AP7", "WorkDir", ""))
        Dim lsReq As String, laF As String()
        BKInvoice_Main = 1
        If lsDir = "" Then lsDir = "C:/APClient"
        lsReq = ReadLine1(FindFile(lsDir, "Inv_IN.txt"))
        laF = Split(lsReq, "|")
        If laF.Length <> 18 OrElse Trim(laF(0)) = "" Then
            WriteReply(Path.Combine(lsDir, "Inv_ERR.txt"), "發票列印資料錯誤:" & lsReq)
            WriteLogLine("Inv_IN=[" & lsReq & "] -> Inv_ERR.txt")
        Else
            WriteReply(Path.Combine(lsDir, "Inv_Out.txt"), laF(0) & "|" & laF(6) & "|OK")
            WriteLogLine("Inv_IN=[" & lsReq & "] -> Inv_Out.txt")
            BKInvoice_Main = 0
        End If
EndFunc:
        Exit Function
ErrHand:
        ErrorProc("BKInvoice_Main")
        Resume EndFunc
    End Function
End Module
