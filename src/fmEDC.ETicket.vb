' Drives one payment or stored-value transaction on an external card terminal through a file
' exchange. ProcEDC_EXT picks the request file, response file and executable for the chosen
' provider. WriteInData_EXT then writes a fixed-width request record, CallEDC is handed the
' executable name, and ReadOutData_EXT slices the response file into UDT_EDCData_EXT fields by
' provider-specific character positions. The form-level fields msINFile and msOutFile are the
' state the three steps share, so both helpers depend on ProcEDC_EXT having set them first. On
' success the result is written as a VCardLog row and the carrier fields are filled for the
' caller.
Imports ADODB
Partial Public Class fmEDC
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True only when the terminal answered with RespCode "0000" and the card log step was
    ''' reached; failures found here put a message in pExtData.ErrorMsg. A call made while another
    ''' is running returns False at once and leaves mbFlag_RUNNING owned by the running call, which
    ''' is why that exit skips Exit_Handle.
    ''' </summary>
    Public Function ProcEDC_EXT(ByVal pvEDCType As String, _
                                ByVal pTxnType As EXT_TxnType, _
                                ByVal pvTxnAmt As String, _
                                ByRef pExtData As UDT_EDCData_EXT) As Boolean
        'Out檔 RespCode: =0000 為交易成功,Else為失敗
        On Error GoTo errHandle

        Dim msTxnExeName As String
        Dim msMsg As String
        Dim msCardNo As String 'CardLog
        Dim moCardLog As VCardLog
        ' Collects a pipe-separated summary that is stored as the card log remark.
        Dim mvRemark As Object

        ProcEDC_EXT = False
        DoEvents()
        ' The flag is set here and cleared only at Exit_Handle, which the success path, every GoTo
        ' and errHandle all reach.
        If mbFlag_RUNNING = False Then   '防止重複
            mbFlag_RUNNING = True
        Else
            msMsg = "EDC作業進行中, 請稍後再試"
            WriteLog(msMsg)
            frmMsg.ShowMsg(msMsg, "", False)
            Exit Function
        End If

        ' Each recognised provider value picks its own file names and executable; an unrecognised
        ' value falls back to In.dat, Out.dat and ecr.exe, the same as the first two branches.
        If pvEDCType = "聯信電票" Then
            msINFile = "C:\ECR\In.dat"
            msOutFile = "C:\ECR\Out.dat"
            msTxnExeName = "ecr.exe"
            msECR_PATH = "C:\ECR\"
        ElseIf pvEDCType = "玉山電票" Then
            msINFile = "C:\ECR\In.dat"
            msOutFile = "C:\ECR\Out.dat"
            msTxnExeName = "ecr.exe"
            msECR_PATH = "C:\ECR\"
        ElseIf pvEDCType = "土銀電票" Then
            msINFile = "C:\ECR\InData.dat"
            msOutFile = "C:\ECR\OutData.dat"
            msTxnExeName = "ECRTool.exe"
            msECR_PATH = "C:\ECR\"
        ElseIf pvEDCType = "精誠電票" Then
            msINFile = "C:\ECR\ecr_in.dat"
            msOutFile = "C:\ECR\ecr_out.dat"
            msTxnExeName = "ECR.exe"
            msECR_PATH = "C:\ECR\"
        Else
            msINFile = "C:\ECR\In.dat"
            msOutFile = "C:\ECR\Out.dat"
            msTxnExeName = "ecr.exe"
            msECR_PATH = "C:\ECR\"
        End If

        ' Old request and response files are deleted first so a response left over from an earlier
        ' transaction cannot be read back as this one's result, and so ReadOutData_EXT's existence
        ' check reflects only this run.
        If FileExists(msINFile) Then Kill(msINFile)
        If FileExists(msOutFile) Then Kill(msOutFile)
        If WriteInData_EXT(pvEDCType, pTxnType, pvTxnAmt) = False Then
            pExtData.ErrorMsg = "WriteCHTData發生錯誤"
            GoTo Exit_Handle
        End If
        ' A False result from CallEDC aborts without reading the response file, and this function
        ' adds no message of its own.
        If CallEDC(msTxnExeName, pExtData, False) = False Then GoTo Exit_Handle
        ' A read failure is reported two ways: if the response file exists its content was
        ' rejected (empty, too short, or a runtime error while parsing), otherwise the terminal
        ' produced no file at all.
        If ReadOutData_EXT(pvEDCType, pTxnType, pExtData) = False Then
            If FileExists(msOutFile) = True Then
                msMsg = gPOSID & ":刷卡機資料讀取有問題"
                WriteLog(msMsg)
                pExtData.ErrorMsg = msMsg
            Else
                msMsg = gPOSID & ":沒有找到" & msOutFile
                WriteLog(msMsg)
                pExtData.ErrorMsg = msMsg
            End If
            ' The terminal executable is forcibly ended by image name, with a hidden window,
            ' before giving up.
            Call Shell("taskkill /F /IM " & msTxnExeName, AppWinStyle.Hide)
            DoEvents()
            GoTo Exit_Handle
        Else
            ' Only the exact string "0000" counts as success; for the ecr_out.dat provider
            ' ReadOutData_EXT shortens an all-zero eight-character code to four characters so it
            ' can pass this test.
            If pExtData.RespCode <> "0000" Then
                msMsg = "連線回應錯誤:" & pExtData.RespCode
                WriteLog(msMsg)
                If FileExists(msOutFile) Then
                    ' A rejected response is copied to the Log folder beside the application
                    ' folder under a timestamped name, with the same CHTOut_ prefix for every
                    ' provider.
                    FileCopy(msOutFile, App.Path & "\..\Log\CHTOut_" & FormatFS(Now, "YYMMDD_HHmm") & ".dat")
                End If
                pExtData.ErrorMsg = msMsg
                GoTo Exit_Handle
            End If
        End If

        ' The remark starts with pExtData.TxnType, which ReadOutData_EXT does not assign.
        mvRemark = pExtData.TxnType
        ' CarrierType is blanked first, so ECTicket, ECPay, any other type, and a credit card
        ' without a hash all return it empty; CarrierCode is not reset in those cases and keeps
        ' its incoming value.
        pExtData.CarrierType = ""
        Select Case pTxnType
            Case EXT_TxnType.CreditCard
                mvRemark = mvRemark & "|" & pExtData.TxnAmt & "|" & pExtData.ROC & "|" & pExtData.ApprCode
                mvRemark = mvRemark & "|" & pExtData.TK_DeviceID & "|" & pExtData.TxnTime
                msCardNo = pExtData.CardNo
                msMsg = "取得信用卡授權碼:" & pExtData.ApprCode
                ' HasCarrierCode is "1" only when a hash was found; the carrier code joins card
                ' number and hash with a double pipe, so card 1234 and hash abcd give 1234||abcd.
                If pExtData.HasCarrierCode = "1" Then
                    pExtData.CarrierCode = pExtData.CardNo & "||" & pExtData.CardNo_SHA
                    pExtData.CarrierType = "EK0002"
                End If
            ' The three ticket kinds build the same remark,
            ' TxnType|TxnAmt|TxnDate|TxnTime|TK_TransNo, and use the printed card number as
            ' carrier code; they differ only in message text and the fixed CarrierType code.
            Case EXT_TxnType.Ticket_U
                mvRemark = mvRemark & "|" & pExtData.TxnAmt & "|" & pExtData.TxnDate & "|" & pExtData.TxnTime & "|" & pExtData.TK_TransNo
                msCardNo = pExtData.TK_PrintCardNo
                msMsg = "票證交易完成(U):" & pExtData.TK_TransNo
                pExtData.CarrierCode = pExtData.TK_PrintCardNo
                pExtData.CarrierType = "1K0001"
            Case EXT_TxnType.Ticket_Y
                mvRemark = mvRemark & "|" & pExtData.TxnAmt & "|" & pExtData.TxnDate & "|" & pExtData.TxnTime & "|" & pExtData.TK_TransNo
                msCardNo = pExtData.TK_PrintCardNo
                msMsg = "票證交易完成(Y):" & pExtData.TK_TransNo
                pExtData.CarrierCode = pExtData.TK_PrintCardNo
                pExtData.CarrierType = "1H0001"
            Case EXT_TxnType.Ticket_A
                mvRemark = mvRemark & "|" & pExtData.TxnAmt & "|" & pExtData.TxnDate & "|" & pExtData.TxnTime & "|" & pExtData.TK_TransNo
                msCardNo = pExtData.TK_PrintCardNo
                msMsg = "票證交易完成(A):" & pExtData.TK_TransNo
                pExtData.CarrierCode = pExtData.TK_PrintCardNo
                pExtData.CarrierType = "2G0001"
            ' ECTicket and ECPay use OmniID in place of the ticket transaction number and set no
            ' carrier fields.
            Case EXT_TxnType.ECTicket
                mvRemark = mvRemark & "|" & pExtData.TxnAmt & "|" & pExtData.TxnDate & "|" & pExtData.TxnTime & "|" & pExtData.OmniID
                msCardNo = pExtData.CardNo
                msMsg = "票證交易完成:" & pExtData.OmniID
            Case EXT_TxnType.ECPay
                mvRemark = mvRemark & "|" & pExtData.TxnAmt & "|" & pExtData.TxnDate & "|" & pExtData.TxnTime & "|" & pExtData.OmniID
                msCardNo = pExtData.CardNo
                msMsg = "電支交易完成:" & pExtData.OmniID
            Case Else
                msMsg = "ProcEDC_EXT作業完成"
        End Select
        ' The card log uses the requested pvTxnAmt, not the amount the terminal returned; a
        ' non-numeric pvTxnAmt makes CDec raise, which goes to errHandle and returns False after
        ' the terminal has already answered.
        moCardLog = New VCardLog
        moCardLog.TxnType = "銷貨"
        moCardLog.Remark = mvRemark
        moCardLog.CardNo = msCardNo
        moCardLog.POSID = gPOSID
        moCardLog.TxnAmt = CDec(pvTxnAmt)
        moCardLog.RefCheckNo = gPOSID
        moCardLog.TxnDate = gOPDate
        moCardLog.TxnDept = gStoreID
        moCardLog.UserID = gUserID

        ' A failed AddNew is only logged; the function still returns True, and VCardLog_RNo
        ' receives whatever RNo the object holds.
        If moCardLog.AddNew(goFC) = False Then
            msMsg = "EDC作業, " & gPOSID & " : 寫入VCardLog失敗"
            WriteLog(msMsg)
        End If
        pExtData.VCardLog_RNo = moCardLog.RNo

        WriteLog("ProcEDC_EXT:" & msMsg)
        ProcEDC_EXT = True

Exit_Handle:
        ' Errors are ignored from here on so the busy flag is always cleared.
        On Error Resume Next
        mbFlag_RUNNING = False
        Exit Function
errHandle:
        ' Any runtime error above happens before the result is set to True, so this path returns
        ' False.
        Call ErrorProc("fmEDC_ProcEDC_EXT")
        GoTo Exit_Handle
        Resume Next
    End Function

    ''' <summary>
    ''' Builds one fixed-width request record for the provider and writes it to msINFile, returning
    ''' True once WriteStr has run. Amounts go out as the 10-character field from FixLenRightWith0
    ''' plus a literal "00", 12 characters in all.
    ''' </summary>
    Private Function WriteInData_EXT(ByVal pvEDCType As String, ByVal pvtxntype As EXT_TxnType, ByVal pvTxnAmt As String)
        On Error Resume Next
        On Error GoTo errHandle
        Dim ss As String
        Dim ss_busy As String

        WriteInData_EXT = False
        ss_busy = ""
        ss = ""

        ' If the helpers return the stated widths this record is 400 characters: 1 + 7 spaces +
        ' "01" + 1 type letter + 31 spaces = 42, amount at 43-54, date at 55-60, time at 61-66,
        ' then 334 spaces. ReadOutData_EXT reads the amount back from 43 and the date from 55.
        If pvEDCType = "聯信電票" Then
            ss = "E"
            ss = ss & Space(7) & "01"
            ' All three ticket kinds send the same letter E; SmartPAY sends S, and everything
            ' else, credit included, sends N.
            Select Case pvtxntype
                Case EXT_TxnType.CreditCard
                    ss = ss & "N"
                Case EXT_TxnType.Ticket_U
                    ss = ss & "E"
                Case EXT_TxnType.Ticket_Y
                    ss = ss & "E"
                Case EXT_TxnType.Ticket_A
                    ss = ss & "E"
                Case EXT_TxnType.SmartPAY
                    ss = ss & "S"
                Case Else
                    ss = ss & "N"
            End Select
            ss = ss & Space(31)
            ss = ss & FixLenRightWith0(pvTxnAmt, 10) & "00"
            ss = ss & FormatFS(Now, "YYMMDD")
            ss = ss & FormatFS(Now, "hhmmss")
            ss = ss & Space(334)
        ElseIf pvEDCType = "土銀電票" Then
            ss = ""
            Select Case pvtxntype
                Case EXT_TxnType.CreditCard
                    ss = ss & "0102"  'new version EDC 0102
                Case EXT_TxnType.Ticket_U
                    ss = ss & "3151"
                Case EXT_TxnType.Ticket_Y
                    ss = ss & "3152"
                Case EXT_TxnType.Wallet
                    ss = ss & "4806"
                Case Else
                    ss = ss & "0102"  'new version EDC 0102
            End Select
            ss = ss & Space(29)
            ss = ss & FixLenRightWith0(pvTxnAmt, 10) & "00"
            ss = ss & Space(555)
        ElseIf pvEDCType = "玉山電票" Then
            ss = ""
            Select Case pvtxntype
                Case EXT_TxnType.CreditCard
                    ss = ss & "01" '護照+商編
                    ss = ss & "01" '表示要含商編
                Case EXT_TxnType.Ticket_U
                    ss = ss & "3110"
                Case EXT_TxnType.Ticket_A
                    ss = ss & "4111"
                Case EXT_TxnType.Ticket_Y
                    ss = ss & "5112"
                Case Else
                    ss = ss & "0101" '護照+商編
            End Select
            ss = ss & Space(29)
            ss = ss & FixLenRightWith0(pvTxnAmt, 10) & "00"
            ss = ss & Space(555)
        ElseIf pvEDCType = "精誠電票" Then
            ss = ""
            Select Case pvtxntype
                Case EXT_TxnType.CreditCard
                    ss = ss & "1011"
                Case EXT_TxnType.ECTicket
                    ss = ss & "5011"
                Case EXT_TxnType.ECPay
                    ss = ss & "7011"
            End Select

            ss = ss & FixLenRightWith0(pvTxnAmt, 10) & "00"
            ss = ss & Space(584)
        End If

        WriteStr(ss, msINFile, Nothing)
        WriteInData_EXT = True
        WriteLog("EDC刷卡_EXT:" & "[" & pvEDCType & "]" & pvTxnAmt)

Exit_Handle:
        On Error Resume Next
        Exit Function
errHandle:
        Call ErrorProc("fmEDC_WriteInData_EXT")
        GoTo Exit_Handle
        Resume Next
    End Function

    ''' <summary>
    ''' Fills pOutData from msOutFile by fixed 1-based Mid positions that differ per provider,
    ''' returning False for a missing, empty or shorter-than-400 file. An unmatched pvEDCType leaves
    ''' pOutData unchanged yet returns True, so RespCode keeps its incoming value for ProcEDC_EXT's
    ''' check.
    ''' </summary>
    Private Function ReadOutData_EXT(ByVal pvEDCType As String, _
                                     ByVal pvtxntype As EXT_TxnType, _
                                     ByRef pOutData As UDT_EDCData_EXT) As Boolean
        On Error GoTo errHandle
        Dim ss As String

        ReadOutData_EXT = False
        If FileExists(msOutFile) = False Then
            WriteLog("EDC刷卡: ReadOutData找不到檔案:" & msOutFile)
            GoTo Exit_Handle
        End If
        ss = GetFileText(msOutFile)
        If ss = "" Then
            WriteLog("EDC刷卡: Out檔沒有資料:" & msOutFile)
            GoTo Exit_Handle
        End If
        ' One 400-character floor serves every provider; a Mid slice starting past the end of the
        ' text comes back empty rather than raising.
        If Len(ss) < 400 Then
            WriteLog("EDC刷卡: Out檔資料長度錯誤:" & msOutFile)
            GoTo Exit_Handle
        End If
        Select Case pvEDCType
            Case "聯信電票"
                ' Positions mirror the 400-character request: amount at 43-52, skipping the two
                ' trailing 00 characters, and date at 55.
                pOutData.TxnAmt = ValFS(Mid(ss, 43, 10))
                pOutData.TxnDate = Mid(ss, 55, 6) 'YYMMDD 民國年
                pOutData.TxnTime = Mid(ss, 61, 6) '交易時間
                ' Time is cut to hours and minutes: 143015 becomes 14:30.
                pOutData.TxnTime = Mid(pOutData.TxnTime, 1, 2) & ":" & Mid(pOutData.TxnTime, 3, 2)
                pOutData.CardNo = Trim(Mid(ss, 20, 19)) '卡號
                pOutData.TK_ECardType = Mid(ss, 76, 1) '卡別
                pOutData.RespCode = Mid(ss, 77, 4)
                pOutData.TK_DeviceID = Mid(ss, 96, 8) 'EDC機單號
                pOutData.SlipInfo = ""
                ' The 50 characters at 257 decide HasCarrierCode ("0" when blank) and, for ticket
                ' transactions, become the printed card number.
                pOutData.CardNo_SHA = Trim(Mid(ss, 257, 50))
                If Trim(pOutData.CardNo_SHA) = "" Then
                    pOutData.HasCarrierCode = "0"
                Else
                    pOutData.HasCarrierCode = "1"
                End If
                If pvtxntype = EXT_TxnType.CreditCard Then '信用卡交易
                    pOutData.CardNo_SHA = Mid(pOutData.CardNo_SHA, 7) '前6碼以後為SHA雜湊
                    pOutData.ROC = Mid(ss, 14, 6)
                    pOutData.ApprCode = Trim(Mid(ss, 67, 9))
                    ' SlipInfo is one pipe-joined slip line: card, a fixed acquirer tag, card type
                    ' from GetCreditCardType, today's date with the HH:mm time, approval code,
                    ' ROC, terminal number and amount.
                    pOutData.SlipInfo = pOutData.CardNo & "|NCCC|" & GetCreditCardType(pOutData.CardNo) & "|" & _
                        Format(DateTime.Now, "yyyy/MM/dd") & " " & pOutData.TxnTime & "|" & _
                        pOutData.ApprCode & "|" & pOutData.ROC & "|" & pOutData.TK_DeviceID & "|" & pOutData.TxnAmt
                Else '電票交易
                    pOutData.TK_PrintCardNo = pOutData.CardNo_SHA
                    pOutData.TK_TransNo = Trim(Mid(ss, 240, 12)) 'EDC交易序號
                    pOutData.TK_PrevAmt = ValFS(Mid(ss, 177, 10))
                    pOutData.TK_BalanceAmt = ValFS(Mid(ss, 189, 10))
                End If

            ' The InData.dat response keeps the request's amount position 34 and date at 46. A
            ' B00000 match at 145 leaves HasCarrierCode blank rather than "0", which ProcEDC_EXT
            ' treats the same because it only tests for "1".
            Case "土銀電票"
                pOutData.TxnAmt = ValFS(Mid(ss, 34, 10))
                pOutData.TxnDate = Mid(ss, 46, 6) 'YYMMDD 民國年
                pOutData.TxnTime = Mid(ss, 52, 6) '交易時間
                pOutData.CardNo = Trim(Mid(ss, 11, 19)) '卡號
                pOutData.ApprCode = Trim(Mid(ss, 58, 9)) '授權碼
                pOutData.RespCode = Mid(ss, 79, 4)
                If pvtxntype = EXT_TxnType.CreditCard Then
                    If Mid(ss, 145, 6) = "B00000" Then
                        pOutData.HasCarrierCode = ""
                    Else
                        pOutData.HasCarrierCode = "1"
                    End If
                    If pOutData.HasCarrierCode = "1" Then
                        pOutData.CardNo_SHA = Mid(ss, 145, 50) 'SHA256 HASH
                    Else
                        pOutData.CardNo_SHA = ""
                    End If
                    pOutData.ROC = Mid(ss, 5, 6)  'YYMMDD 民國年
                ElseIf pvtxntype = EXT_TxnType.Wallet Then
                    pOutData.TK_TransNo = Trim(Mid(ss, 344, 16)) 'EDC交易序號,第7~10碼和RRN一樣
                Else
                    pOutData.TK_PrintCardNo = Trim(Mid(ss, 338, 19)) '列印卡號
                    pOutData.TK_TransNo = Trim(Mid(ss, 357, 10)) 'EDC交易序號
                    pOutData.TK_PrevAmt = Val(Mid(ss, 377, 10))
                    pOutData.TK_BalanceAmt = Val(Mid(ss, 397, 10))
                End If

            Case "玉山電票"
                ' Val reads the leading digits, so an amount field of 0000012300 gives 12300; the
                ' 00 after it lies outside the slice.
                pOutData.TxnAmt = Val(Mid(ss, 34, 10))
                pOutData.TxnDate = Mid(ss, 46, 6) 'YYMMDD 民國年
                pOutData.TxnTime = Mid(ss, 52, 6) '交易時間
                pOutData.CardNo = Trim(Mid(ss, 11, 19)) '卡號
                pOutData.ApprCode = Trim(Mid(ss, 58, 6)) '授權碼
                pOutData.RespCode = Mid(ss, 64, 4)
                ' Carrier presence here comes from a single flag character at 201, while the hash
                ' is still taken from 145.
                If pvtxntype = EXT_TxnType.CreditCard Then
                    If Mid(ss, 201, 1) = "Y" Then
                        pOutData.HasCarrierCode = "1"
                    Else
                        pOutData.HasCarrierCode = ""
                    End If
                    If pOutData.HasCarrierCode = "1" Then
                        pOutData.CardNo_SHA = Mid(ss, 145, 50) 'SHA256 HASH
                    Else
                        pOutData.CardNo_SHA = ""
                    End If
                    pOutData.ROC = Mid(ss, 5, 6)  'YYMMDD 民國年
                Else
                    pOutData.TK_PrintCardNo = Trim(Mid(ss, 145, 60)) '列印卡號
                    pOutData.TK_TransNo = Trim(Mid(ss, 453, 10)) 'EDC交易序號
                    pOutData.TK_PrevAmt = Val(Mid(ss, 473, 10))
                    pOutData.TK_BalanceAmt = Val(Mid(ss, 493, 10))
                End If

            Case "精誠電票"
                ' An all-zero eight-character code is cut to 0000 so ProcEDC_EXT accepts it; any
                ' other code stays eight characters and can never equal 0000. For example 00000000
                ' becomes 0000, while 00000001 is kept and treated as failure.
                pOutData.RespCode = Mid(ss, 1, 8)
                If pOutData.RespCode = "00000000" Then pOutData.RespCode = Mid(ss, 1, 4)
                pOutData.CardNo = Trim(Mid(ss, 25, 20)) '卡號
                pOutData.TxnAmt = Val(Mid(ss, 45, 10))
                pOutData.TxnDate = Mid(ss, 57, 6) 'YYMMDD 民國年
                pOutData.TxnTime = Mid(ss, 63, 6) '交易時間
                ' ROC and OmniID are taken for every transaction type; ProcEDC_EXT puts OmniID
                ' into the remark for ECTicket and ECPay.
                pOutData.ROC = Trim(Mid(ss, 13, 12)) 'EDC交易序號
                pOutData.OmniID = Trim(Mid(ss, 557, 24)) 'EDC交易序號

                If pvtxntype = EXT_TxnType.CreditCard Then
                    pOutData.ApprCode = Trim(Mid(ss, 116, 9)) '授權碼

                ElseIf pvtxntype = EXT_TxnType.ECPay Then
                    ' ECPay fields come from fixed slices between 95 and 366; other non-credit
                    ' types read previous and remaining balances instead.
                    pOutData.EC_RespCode = Trim(Mid(ss, 95, 5))
                    pOutData.EC_TradNo = Trim(Mid(ss, 100, 25))
                    pOutData.EC_SrvTradNo = Trim(Mid(ss, 125, 25))
                    pOutData.EC_RefQrCode = Trim(Mid(ss, 167, 200))
                Else
                    pOutData.TK_PrevAmt = Val(Mid(ss, 92, 10))
                    pOutData.TK_BalanceAmt = Val(Mid(ss, 102, 10))
                End If
        End Select

        ' The response is logged before returning True; ProcEDC_EXT, not this function, decides
        ' whether RespCode means success.
        WriteLog("EDC回應: " & pOutData.RespCode & "/" & pOutData.ApprCode)
        ReadOutData_EXT = True

Exit_Handle:
        On Error Resume Next
        Exit Function
errHandle:
        Call ErrorProc("fmEDC_ReadOutData_EXT")
        GoTo Exit_Handle
        Resume Next
    End Function

End Class
