' Stands in for the bank card terminal bridge programs in C:\ECR\ (and C:\ECR2\): ecr.exe,
' ECR.exe, ECRTool.exe, ecr200.exe, vti.exe, SystexEcr.EXE, ECR32.exe, and for the stored-value card
' terminal program C:\ECR\ECR.EXE. It answers the newest request file in its own folder (names in
' any letter case):
'   In.dat -> Out.dat, InData.dat -> OutData.dat, ecr_in.dat -> ecr_out.dat
' (ecr_in.dat of 180 characters is a stored-value request, see SVC_Reply, answered in ecr_out.dat
' and, until the program has copied it to out.txt, ECR_Out.dat). The terminal layout is
' told by the request (its first characters and length, as fmEDC writes them). The reply holds
' the card (card.txt in the folder, else a test card: credit 4311950000001234, e-ticket
' 1040000000000001, stored value 8800000000000001), the amount sent, an approval "A" + the last
' five whole digits of the amount, and response 0000; an amount whose whole units end in 51 is
' declined with 0051 and no approval. A request starting "50" is a settlement and completes.
Imports System.Threading

Module EcrBridge
    Const CREDIT_CARD As String = "4311950000001234"
    Const VALUE_CARD As String = "8800000000000001"
    Const TICKET_CARD As String = "1040000000000001"

    Function ECR_Main() As Integer
        On Error GoTo ErrHand
        Dim lsIn As String = "", lsOut As String, lsReq As String, lsReply As String, lbSVC As Boolean
        Dim loEnc As Encoding
        ECR_Main = 1
        For Each lsName As String In New String() {"In.dat", "InData.dat", "ecr_in.dat"}
            Dim lsFile As String = FindFile(gsDir, lsName)
            If File.Exists(lsFile) Then
                If lsIn = "" OrElse File.GetLastWriteTime(lsFile) > File.GetLastWriteTime(lsIn) Then lsIn = lsFile
            End If
        Next
        If lsIn = "" Then
            WriteLogLine("no request file in " & gsDir)
            GoTo EndFunc
        End If
        lsReq = ReadLine1(lsIn)
        Select Case LCase(Path.GetFileName(lsIn))
            Case "in.dat" : lsOut = "Out.dat"
            Case "indata.dat" : lsOut = "OutData.dat"
            Case Else : lsOut = "ecr_out.dat"
        End Select
        lbSVC = (lsOut = "ecr_out.dat" And Len(lsReq) = 180)
        If lbSVC Then lsReply = SVC_Reply(lsReq) Else lsReply = EDC_Reply(lsReq, lsOut = "ecr_out.dat")
        ' fmEDC reads the replies as Big5 (GetFileText), bmSVC and the vti reader as UTF-8
        loEnc = If(lbSVC Or lsReply Like "Z*", Encoding.Default, Encoding.GetEncoding(950))
        ' bmSVC polls ECR_Out.dat (copying it to out.txt), then reads ecr_out.dat: that one last
        If lbSVC Then WriteReply(Path.Combine(gsDir, "ECR_Out.dat"), lsReply)
        WriteReply(Path.Combine(gsDir, lsOut), lsReply, loEnc)
        WriteLogLine(Path.GetFileName(lsIn) & "=[" & lsReq & "] " & lsOut & "=[" & lsReply & "]")
        If lbSVC Then
            ' bmSVC deletes only ecr_out.dat: once the copy has been taken, ECR_Out.dat goes, so
            ' that it is not taken for the next reply
            Dim lsCopy As String = Path.Combine(gsDir, "out.txt")
            For liWait As Integer = 1 To 500
                If File.Exists(lsCopy) AndAlso File.ReadAllText(lsCopy) = lsReply & vbCrLf Then
                    Thread.Sleep(150)                   ' it checks twice in a row
                    Exit For
                End If
                Thread.Sleep(20)
            Next
            File.Delete(Path.Combine(gsDir, "ECR_Out.dat"))
        End If
        ECR_Main = 0
EndFunc:
        Exit Function
ErrHand:
        ErrorProc("ECR_Main")
        Resume EndFunc
    End Function

    ''' <summary>The reply of a card terminal to a sale, e-ticket or settlement request.</summary>
    Private Function EDC_Reply(ByVal psReq As String, ByVal pbEcrIn As Boolean) As String
        Dim lsReply As String = psReq, lsPre As String = Left(psReq, 4), lsKind As String
        Dim liAmtPos As Integer = 34, liAmtLen As Integer = 12
        Dim liCard As Integer = 11, liCardLen As Integer = 19, liAppr As Integer = 58, liApprLen As Integer = 9
        Dim liResp As Integer = 79, lsOK As String = "0000"
        Dim ldAmt As Decimal, lbOK As Boolean, lbValue As Boolean, lsCard As String, lsAppr As String
        Dim ldBal As Decimal, ldDelta As Decimal, lsBal As String

        If Left(psReq, 2) = "50" And Not pbEcrIn Then      ' settlement: the batch closes
            PutFld(lsReply, 5, " " & Format(Now, "yyyyMMddHHmmss"))
            PutFld(lsReply, 79, "0000")
            Return lsReply
        End If
        Select Case True
            Case Len(psReq) = 48 : lsKind = "VTI" : liAmtPos = 3
            Case Len(psReq) = 14 : lsKind = "2016" : liAmtPos = 3 : liApprLen = 6 : liResp = 1
            Case lsPre Like "[IE]*" : lsKind = Left(lsPre, 1) : liAmtPos = 43 : liCard = 20 : liAppr = 67 : liResp = 77
            Case pbEcrIn And Len(psReq) = 80 : lsKind = "80" : liAmtPos = 5 : liCard = 17 : liCardLen = 20 : liAppr = 61 : liResp = 82
            Case pbEcrIn And Len(psReq) = 600 : lsKind = "SYSTEX" : liAmtPos = 5 : liCard = 25 : liCardLen = 20 : liAppr = 116 : liResp = 1 : lsOK = "00000000"
            Case lsPre = "01  " And IsNumeric(Mid(psReq, 30, 1)) : lsKind = "UB400" : liAmtPos = 30 : liAmtLen = 10 : liAppr = 52 : liApprLen = 6 : liResp = 58
            Case Len(psReq) = 600 And (lsPre = "0101" Or lsPre = "3110" Or lsPre = "4111" Or lsPre = "5112") : lsKind = "ESUN" : liApprLen = 6 : liResp = 64
            Case Len(psReq) = 252 : lsKind = "STD" : liApprLen = 6 : liResp = 76      ' ECR32 (遠百AS)
            Case Else : lsKind = "STD"
        End Select
        ldAmt = Val(Mid(psReq, liAmtPos, liAmtLen)) / IIf(liAmtLen = 12, 100, 1)
        lbOK = (Fix(ldAmt) Mod 100 <> 51)
        lbValue = lsKind = "E" And Mid(psReq, 11, 1) = "E" Or lsPre Like "315[12]" Or lsPre = "4806" _
            Or lsKind = "ESUN" And lsPre <> "0101" Or lsKind = "SYSTEX" And lsPre <> "1011"
        lsCard = CardAtTerminal(IIf(lbValue, TICKET_CARD, CREDIT_CARD))
        lsAppr = IIf(lbOK, ApprCode(ldAmt), "").PadRight(liApprLen)
        If Not lbOK Then lsOK = "0051".PadRight(Len(lsOK))
        If lsKind = "VTI" Then Return "Z" & IIf(lbOK, "00", "51") & vbCrLf & "L" & Trim(lsAppr) & vbCrLf & "E" & lsCard

        ' an e-ticket or e-wallet payment takes the amount off the card (a top-up, 4111, adds it)
        Dim lsTxnNo As String = Format(Now, "yyMMddHHmmss")
        If lbValue And lbOK Then
            ldDelta = IIf(lsPre = "4111", ldAmt, -ldAmt)
            ldBal = CardBalance(lsCard, ldDelta, lsTxnNo, lsPre)
        End If
        lsBal = Format(ldBal - ldDelta, "0000000000;-000000000") & Format(ldBal, "0000000000;-000000000")
        Select Case lsKind
            Case "E"             ' 聯信電票: ROC, card type, ticket number, balances, printed card no.
                PutFld(lsReply, 14, Right(lsTxnNo, 6))
                PutFld(lsReply, 76, IIf(Mid(psReq, 11, 1) = "E", "E", "V"))
                If Mid(psReq, 11, 1) = "E" Then
                    PutFld(lsReply, 177, Left(lsBal, 10))
                    PutFld(lsReply, 189, Right(lsBal, 10))
                    PutFld(lsReply, 240, lsTxnNo)
                    PutFld(lsReply, 257, lsCard.PadRight(50))
                End If
            Case "SYSTEX"        ' 精誠電票: ROC, amount, date, time, balances, order ID
                PutFld(lsReply, 13, lsTxnNo)
                PutFld(lsReply, 45, Format(Fix(ldAmt), "0000000000"))
                PutFld(lsReply, 57, Format(Now, "yyMMddHHmmss"))
                If lsPre = "5011" Then PutFld(lsReply, 92, lsBal)
                PutFld(lsReply, 557, ("OMNI" & lsTxnNo).PadRight(24))
            Case "ESUN"          ' 玉山電票: date, time; credit ROC; ticket card, number, balances
                PutFld(lsReply, 46, Format(Now, "yyMMddHHmmss"))
                If lsPre = "0101" Then
                    PutFld(lsReply, 5, Right(lsTxnNo, 6))
                    PutFld(lsReply, 201, "N")
                Else
                    PutFld(lsReply, 145, lsCard.PadRight(60))
                    PutFld(lsReply, 453, Right(lsTxnNo, 10))
                    PutFld(lsReply, 473, Left(lsBal, 10))
                    PutFld(lsReply, 493, Right(lsBal, 10))
                End If
            Case "STD"           ' the 400/600/144-byte layouts; 土銀電票 also reads these extras
                PutFld(lsReply, 5, Right(lsTxnNo, 6))
                PutFld(lsReply, 46, Format(Now, "yyMMddHHmmss"))
                If Len(psReq) >= 150 Then PutFld(lsReply, 145, "B00000")
                If lsPre = "4806" Then PutFld(lsReply, 344, ("W" & lsTxnNo).PadRight(16))
                If lsPre Like "315[12]" Then
                    PutFld(lsReply, 338, lsCard.PadRight(19) & Right(lsTxnNo, 10))
                    PutFld(lsReply, 377, Left(lsBal, 10))
                    PutFld(lsReply, 397, Right(lsBal, 10))
                End If
        End Select
        PutFld(lsReply, liCard, lsCard.PadRight(liCardLen))
        PutFld(lsReply, liAppr, lsAppr)
        PutFld(lsReply, liResp, lsOK)
        Return lsReply
    End Function

    ''' <summary>The stored-value terminal's reply to a 180-character ecr_in.dat request (bmSVC):
    ''' 81 pays from the card, 86/87 top it up, 82/85 reverse the transaction whose ROC they name
    ''' (restoring the balance), 50 settles; others leave the balance. Balances and transactions are
    ''' kept in cards.dat and journal.dat in the terminal's folder.</summary>
    Private Function SVC_Reply(ByVal psReq As String) As String
        Dim lsType As String = Mid(psReq, 3, 2), lsROC As String = Trim(Mid(psReq, 17, 12))
        Dim ldAmt As Decimal = Val(Mid(psReq, 5, 12)) / 100, ldDelta As Decimal
        Dim lsCard As String = CardAtTerminal(VALUE_CARD), lsResp As String = "0000", ldBal As Decimal
        Dim lsJournal As String = Path.Combine(gsDir, "journal.dat"), lsReply As String

        If lsType = "50" Then Return Left(psReq, 4).PadRight(81) & "0000"
        Select Case lsType
            Case "81" : ldDelta = -ldAmt
            Case "86", "87" : ldDelta = ldAmt
            Case "82", "85"
                ' the original of this ROC (card, amount) unless it was reversed already
                lsResp = "ER12"
                If File.Exists(lsJournal) Then
                    For Each lsLine As String In File.ReadAllLines(lsJournal)
                        Dim laF As String() = Split(lsLine, ",")
                        If laF(0) = lsROC Then
                            If laF(2) = "82" Or laF(2) = "85" Then
                                lsResp = "ER12" : ldAmt = 0 : ldDelta = 0
                            Else
                                lsResp = "0000" : lsCard = laF(1) : ldDelta = -Val(laF(3)) : ldAmt = Math.Abs(ldDelta)
                            End If
                        End If
                    Next
                End If
        End Select
        If lsROC = "" Then lsROC = Format(If(File.Exists(lsJournal), File.ReadAllLines(lsJournal).Length, 0) + 1, "000000000000")
        If lsResp = "0000" Then ldBal = CardBalance(lsCard, ldDelta, lsROC, lsType) Else ldBal = CardBalance(lsCard, 0, "", "")

        lsReply = Left(psReq, 4) & lsROC.PadRight(12) & lsCard.PadRight(20)
        lsReply &= Format(ldAmt * 100, "000000000000") & Format(Now, "yyMMddHHmmss")
        lsReply &= IIf(lsResp = "0000", ApprCode(ldAmt), "").PadRight(9) & lsROC.PadRight(12) & lsResp
        lsReply &= Space(8) & lsROC.PadRight(12) & Mid(psReq, 49, 18) & Format(ldBal, "0000000000;-000000000")
        Return lsReply.PadRight(237)
    End Function

    ''' <summary>Adds pdDelta to the balance of a card in cards.dat ("card,balance" lines) and
    ''' records the transaction in journal.dat ("ROC,card,type,delta"); returns the new balance.</summary>
    Public Function CardBalance(ByVal psCard As String, ByVal pdDelta As Decimal, ByVal psROC As String, ByVal psType As String) As Decimal
        Dim lsFile As String = Path.Combine(gsDir, "cards.dat"), loLines As New List(Of String)
        Dim ldBal As Decimal = 0
        If File.Exists(lsFile) Then loLines.AddRange(File.ReadAllLines(lsFile))
        Dim liAt As Integer = loLines.FindIndex(Function(s) Split(s, ",")(0) = psCard)
        If liAt >= 0 Then ldBal = Val(Split(loLines(liAt), ",")(1)) Else liAt = loLines.Count : loLines.Add("")
        ldBal += pdDelta
        loLines(liAt) = psCard & "," & ldBal
        File.WriteAllLines(lsFile, loLines)
        If psROC <> "" Then File.AppendAllText(Path.Combine(gsDir, "journal.dat"), psROC & "," & psCard & "," & psType & "," & pdDelta & vbCrLf)
        Return ldBal
    End Function
End Module
