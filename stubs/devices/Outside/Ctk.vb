' Stands in for C:\CTK\CTK.EXE, the gateway program to the payment and loyalty services (LINE Pay,
' 悠遊付, OCard, Dradavex/HiQ, ...). It reads the one-line request IN.txt in its folder:
'   app id (1-4) + transaction type (5-12) + "0000" + payload (17-, comma fields)
' and writes OUT.txt: app id + type echoed (1-12), "0000" (13-16), then the reply fields the
' caller parses, built from the payload:
'   LPAY REFUND  <txn>,<amt>   -> R<txn>,REFUND:<amt>,,0,0,0,,<txn>
'   CKLP REFUND  <amt>,<txn>   -> R<txn>,REFUND:<amt>
'   UPAY ORREFUND <id>,<amt>,0 -> 0000,OK,<id>,REFUNDED,R<id>
'   OCBS SENDDL                -> OK,<number of trans_serial entries in OCardD.txt>
'   DRAD <type> C,<a>,<b>,<c>  -> OK,<a>,<b>,G<yyMMddHHmmss>,<c>
'   any other                  -> T<yyMMddHHmmss>,<payload>
Module Ctk
    Function CTK_Main() As Integer
        On Error GoTo ErrHand
        Dim lsReq As String, lsApp As String, lsType As String, lsPay As String, lsMsg As String
        Dim laF As String(), lsStamp As String = Format(Now, "yyMMddHHmmss")
        CTK_Main = 1
        lsReq = ReadLine1(FindFile(gsDir, "IN.txt"))
        If Len(lsReq) < 16 Then
            WriteLogLine("bad request [" & lsReq & "]")
            GoTo EndFunc
        End If
        lsApp = Left(lsReq, 4)
        lsType = Trim(Mid(lsReq, 5, 8))
        lsPay = Mid(lsReq, 17)
        laF = Split(lsPay & ",,,,", ",")
        Select Case True
            Case lsApp = "LPAY" And lsType = "REFUND"
                lsMsg = "R" & laF(0) & ",REFUND:" & laF(1) & ",,0,0,0,," & laF(0)
            Case lsApp = "CKLP" And lsType = "REFUND"
                lsMsg = "R" & laF(1) & ",REFUND:" & laF(0)
            Case lsApp = "UPAY" And lsType = "ORREFUND"
                lsMsg = "0000,OK," & laF(0) & ",REFUNDED,R" & laF(0)
            Case lsApp = "OCBS" And lsType = "SENDDL"
                Dim lsFile As String = FindFile(gsDir, "OCardD.txt"), liN As Integer = 0
                If File.Exists(lsFile) Then liN = UBound(Split(File.ReadAllText(lsFile, Encoding.Default), """trans_serial"""))
                lsMsg = "OK," & liN
            Case lsApp = "DRAD"
                lsMsg = "OK," & laF(1) & "," & laF(2) & ",G" & lsStamp & "," & laF(3)
            Case Else
                lsMsg = "T" & lsStamp & "," & lsPay
        End Select
        WriteReply(Path.Combine(gsDir, "OUT.txt"), Left(lsReq, 12) & "0000" & lsMsg)
        WriteLogLine("IN=[" & lsReq & "] OUT=[" & Left(lsReq, 12) & "0000" & lsMsg & "]")
        CTK_Main = 0
EndFunc:
        Exit Function
ErrHand:
        ErrorProc("CTK_Main")
        Resume EndFunc
    End Function
End Module
