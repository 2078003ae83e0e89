' Runs one card sale through an external card terminal (EDC) and returns the outcome to the
' caller. ProcEDC picks a path by exact match on the EDC type string. Each path writes the request
' with WriteEDCData, then reaches the terminal through a helper program or ECRCOMM in the folder
' held by msECR_PATH, and parses the reply with ReadOutData or ReadOutData_VTI. The card number
' goes back through pvCardNo and the codes through pData; failures return False with
' pData.ErrorMsg describing the cause. Paths differ in how they wait for the terminal: CallEDC,
' polling the process, a cashier confirmation dialog, or a direct ECRCOMM call.
Partial Public Class fmEDC
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True once the chosen path has written the request, received a reply and accepted it.
    ''' Only then are pvCardNo, pData.ApprCode and pData.RespCode filled. Early exits leave them as
    ''' cleared at the start.
    ''' </summary>
    Public Function ProcEDC(ByVal pvEDCType As String, ByVal pvCardAmt As Decimal, ByRef pvCardNo As String, ByRef pData As UDT_EDCData_EXT) As Boolean

        ' strCardNo, strApprCode and strRespCode hold the parsed reply and are copied to the
        ' outputs only after every check of the chosen path has passed.
        Dim strMsg As String, strApprCode As String, strCardNo As String, strRespCode As String, cFile As String, sEDCType As Object
        Dim i As Integer, RetCode As Object

        ' A runtime error anywhere below jumps to ErrHandle, which reports it and leaves the
        ' function with its False result.
        On Error GoTo ErrHandle
        '-----------------------------------------------------------------------------------------------------------------
        ProcEDC = False
        ' msECR_PATH is reset on every call and is the base of every request, reply and settings
        ' file path built below.
        msECR_PATH = "C:\ECR\"
        ' Outputs are cleared so a caller never sees the card number or codes of a previous sale
        ' after an early exit.
        pvCardNo = ""
        pData.ApprCode = ""
        pData.RespCode = ""
        pData.HappyGO = ""
        pData.ErrorMsg = ""

        Select Case pvEDCType
            ' These types run ECRTool.exe through CallEDC and read the reply from OutData.dat.
            Case "合庫UK", "聯信400", "第一S920", "合庫600"
                If WriteEDCData(pvEDCType, pvCardAmt) = False Then
                    pData.ErrorMsg = "WriteEDCData發生錯誤"
                    Exit Function
                Else
                    ' No message is set here when CallEDC fails; whatever pData holds at that
                    ' point is what the caller gets.
                    If Not CallEDC("ECRTool.exe", pData) Then Exit Function
                    If Not ReadOutData(strCardNo, strApprCode, strRespCode, pvEDCType) Then
                        ' The message separates a reply file that exists but could not be parsed
                        ' from one that was never written.
                        If FileExists(msECR_PATH & "OutData.dat") Then
                            strMsg = "EDC刷卡機資料讀取有問題"
                            WriteLog(strMsg, gLOGFile)
                            pData.ErrorMsg = strMsg
                        Else
                            strMsg = "沒有找到" & msECR_PATH & "OutData.dat"
                            WriteLog(strMsg, gLOGFile)
                            pData.ErrorMsg = strMsg
                        End If
                        ' The helper is ended by image name so no instance is left running after a
                        ' failed read; DoEvents lets the form process pending messages before
                        ' returning.
                        Shell("taskkill /F /IM ECRTool.EXE", vbHide)
                        DoEvents()
                        Exit Function
                    End If
                    ' Only the exact text "0000" counts as approval: a code such as "0001" or "00"
                    ' goes to the else branch.
                    If strRespCode = "0000" Then
                    Else
                        strMsg = "EDC連線回應錯誤:" & strRespCode
                        WriteLog(strMsg, gLOGFile)
                        If FileExists(msECR_PATH & "OutData.dat") Then
                            ' The raw reply is kept in the Log folder next to the application
                            ' folder, named from the EDC type and the current time formatted by
                            ' FormatFS, so it can be inspected after a rejected sale.
                            FileCopy(msECR_PATH & "OutData.dat", "" & App.Path & "\..\Log\ECROut_" & pvEDCType & "_" & FormatFS(Now, "YYMMDD_HHmm") & ".dat")
                        End If
                        pData.ErrorMsg = strMsg
                        Exit Function
                    End If
                End If


            ' Same flow as the group above, but with ecr.exe and Out.dat, and the response-error
            ' message does not include the code.
            Case "國泰世華600", "第一400", "台新400", "永豐400", "聯邦400", "中信400", "雷門600"
                If WriteEDCData(pvEDCType, pvCardAmt) = False Then
                    pData.ErrorMsg = "WriteEDCData發生錯誤"
                    Exit Function
                Else
                    If Not CallEDC("ecr.exe", pData) Then Exit Function
                    If Not ReadOutData(strCardNo, strApprCode, strRespCode, pvEDCType) Then
                        If FileExists(msECR_PATH & "Out.dat") Then
                            strMsg = "EDC刷卡機資料讀取有問題"
                            WriteLog(strMsg, gLOGFile)
                            pData.ErrorMsg = strMsg
                        Else
                            strMsg = "沒有找到" & msECR_PATH & "Out.dat"
                            WriteLog(strMsg, gLOGFile)
                            pData.ErrorMsg = strMsg
                        End If
                        Shell("taskkill /F /IM ecr.EXE", vbHide)
                        DoEvents()
                        Exit Function
                    End If
                    If strRespCode = "0000" Then
                    Else
                        strMsg = "EDC連線回應錯誤"
                        WriteLog(strMsg, gLOGFile)
                        If FileExists(msECR_PATH & "Out.dat") Then
                            FileCopy(msECR_PATH & "Out.dat", "" & App.Path & "\..\Log\ECROut_" & pvEDCType & "_" & FormatFS(Now, "YYMMDD_HHmm") & ".dat")
                        End If
                        pData.ErrorMsg = strMsg
                        Exit Function
                    End If
                End If


            ' This type starts ECR32.exe itself and waits for it to exit instead of going through
            ' CallEDC; tmClassName is passed to WriteEDCData as an extra argument.
            Case "遠百AS"
                Dim tmClassName As Object = ""

                sEDCType = pvEDCType
                If WriteEDCData(sEDCType, pvCardAmt, tmClassName) = False Then
                    strMsg = "WriteEDCData錯誤"
                    pData.ErrorMsg = strMsg
                    Exit Function
                Else
                    cFile = "ECR32.exe"
                    StartDoc(msECR_PATH & cFile)
                    ' The loop stops as soon as the process is gone; otherwise it makes 130 rounds
                    ' of Pause(0.5!) plus DoEvents, keeping the form responsive while waiting.
                    For i = 1 To 130
                        If Not IsProcessRunning(GetFileNameNoExt(cFile)) Then Exit For
                        Pause(0.5!)
                        DoEvents()
                    Next
                    ' A helper still running after all rounds is treated as a terminal timeout; no
                    ' reply is read in that case.
                    If IsProcessRunning(GetFileNameNoExt(cFile)) Then
                        strMsg = "信用卡機連線逾時"
                        ' Unlike the other log calls, this one prefixes the POS id and passes no
                        ' log file argument.
                        WriteLog(gPOSID & "-" & strMsg)
                        pData.ErrorMsg = strMsg
                        Exit Function
                    End If

                    ' This branch passes sEDCType rather than pvEDCType, and an unreadable output
                    ' file is also copied into the Log folder.
                    If Not ReadOutData(strCardNo, strApprCode, strRespCode, sEDCType) Then 'Out.dat resp. code = 0000 or 0
                        If FileExists(msECR_PATH & "Out.dat") Then
                            strMsg = "EDC刷卡機資料讀取有問題"
                            WriteLog(strMsg, gLOGFile)
                            FileCopy(msECR_PATH & "Out.dat", "" & App.Path & "\..\Log\ECROut_" & sEDCType & "_" & FormatFS(Now, "YYMMDD_HHmm") & ".dat")
                        Else
                            strMsg = "EDC刷卡機沒有產生Out.Dat"
                            WriteLog(strMsg, gLOGFile)
                        End If
                        pData.ErrorMsg = strMsg
                        Exit Function
                    End If

                    ' Approval needs the exact text "0000" here as well; any other code gets the
                    ' authorization-failure message.
                    If strRespCode = "0000" Then      'Out.dat resp. code = 0000 or 0
                    Else
                        strMsg = "EDC連線授權失敗"
                        WriteLog(strMsg, gLOGFile)
                        ' The raw reply is copied to the Log folder under the EDC type and time
                        ' for later inspection.
                        FileCopy(msECR_PATH & "Out.dat", "" & App.Path & "\..\Log\ECROut_" & sEDCType & "_" & FormatFS(Now, "YYMMDD_HHmm") & ".dat")
                        pData.ErrorMsg = strMsg
                        Exit Function
                    End If
                End If

            ' These types call ECRCOMM directly instead of starting a helper program, and judge
            ' the result mainly by the approval code.
            Case "中信AS", "中信VF", "合庫VF", "玉山VF", "玉山聯信", "中信聯信", "聯信VF", "聯信VF18"
                Dim cSourceFile As String

                ' The combined types ask the cashier which acquiring bank to use. The chosen
                ' bank's settings file is copied over ECR.DAT, and sEDCType carries the single-bank
                ' type into WriteEDCData and ReadOutData. If that source file is missing, the
                ' ECR.DAT already in the folder is used as it is.
                Select Case pvEDCType
                    Case "中信聯信"
                        ' A True result from frmSure.ShowMsg picks the first bank offered and its
                        ' settings file; any other result picks the second.
                        If frmSure.ShowMsg("請選擇收單銀行", , "中信", "聯信") Then
                            cSourceFile = msECR_PATH & "ECR中信.DAT"
                            sEDCType = "中信VF"
                        Else
                            cSourceFile = msECR_PATH & "ECR聯信.DAT"
                            sEDCType = "聯信VF"
                        End If
                        If FileExists(cSourceFile) Then FileCopy(cSourceFile, msECR_PATH & "ECR.DAT")
                    Case "玉山聯信"
                        If frmSure.ShowMsg("請選擇收單銀行", , "玉山", "聯信") Then
                            cSourceFile = msECR_PATH & "ECR玉山.DAT"
                            sEDCType = "玉山VF"
                        Else
                            cSourceFile = msECR_PATH & "ECR聯信.DAT"
                            sEDCType = "聯信VF"
                        End If
                        If FileExists(cSourceFile) Then FileCopy(cSourceFile, msECR_PATH & "ECR.DAT")
                    ' Single-bank types keep their own type name, and the current ECR.DAT is used
                    ' as it is.
                    Case Else
                        sEDCType = pvEDCType
                End Select

                If WriteEDCData(sEDCType, pvCardAmt) = False Then
                    strMsg = "WriteEDCData錯誤"
                    pData.ErrorMsg = strMsg
                    Exit Function
                Else
                    ' --- A300 has it own return sEDCType ---
                    RetCode = ECRCOMM()
                    ' Only a return of 1 counts as a completed exchange; any other value, for
                    ' example 0, is reported with the value appended to the message.
                    If RetCode <> 1 Then
                        strMsg = "EDC刷卡機連線失敗,"
                        strMsg = strMsg & "回傳碼: " & RetCode
                        pData.ErrorMsg = strMsg
                        Exit Function
                    End If

                    If Not ReadOutData(strCardNo, strApprCode, strRespCode, sEDCType) Then 'Out.dat resp. code = 0000 or 0
                        ' An empty response code after a failed parse means no usable reply came
                        ' back; otherwise the code is shown to the cashier.
                        If strRespCode = "" Then
                            strMsg = "刷卡機回應訊息錯誤"
                        Else
                            strMsg = "刷卡機連線失敗, 代碼:" & strRespCode
                        End If
                        WriteLog(strMsg, gLOGFile)
                        pData.ErrorMsg = strMsg
                        Exit Function
                    Else
                        ' Here approval is judged by the approval code, not the response code: six
                        ' spaces or "000000" as the first six characters mean a decline, while a
                        ' code such as "A12345" passes.
                        Select Case LeftFS(strApprCode, 6)
                            Case "      ", "000000"
                                strMsg = "EDC連線授權失敗"
                                WriteLog(strMsg, gLOGFile)
                                pData.ErrorMsg = strMsg
                                Exit Function
                        End Select
                    End If
                End If

            ' The helper program depends on the type: ecr200.exe for one listed type, ECRTool.exe
            ' for another, and ECR.exe for the rest. The taskkill below mirrors the same choice so
            ' the program that was started is the one ended.
            Case "NEXSYS", "經貿GP", "聯信AL", "聯信V1.8", "國泰世華", "台新", "聯信V2.2", "永旺AEON", "永豐AS", "中信200", "永豐VF", "經貿2016"

                ' This path exits without setting pData.ErrorMsg when writing the request fails.
                If WriteEDCData(pvEDCType, pvCardAmt) = False Then Exit Function
                If pvEDCType = "中信200" Then
                    If Not CallEDC("ecr200.exe", pData) Then Exit Function
                ElseIf pvEDCType = "NEXSYS" Then
                    If Not CallEDC("ECRTool.exe", pData) Then Exit Function
                Else
                    If Not CallEDC("ECR.exe", pData) Then Exit Function
                End If

                If Not ReadOutData(strCardNo, strApprCode, strRespCode, pvEDCType) Then
                    If FileExists(msECR_PATH & "Out.dat") Then
                        strMsg = _T("EDC刷卡機資料讀取有問題")
                        WriteLog(strMsg, gLOGFile)
                    Else
                        strMsg = _T("沒有找到") & msECR_PATH & "Out.dat"
                        WriteLog(strMsg, gLOGFile)
                    End If
                    If pvEDCType = "中信200" Then
                        Shell("taskkill /F /IM ecr200.exe", vbHide)
                    ElseIf pvEDCType = "NEXSYS" Then
                        Shell("taskkill /F /IM ecrtool.exe", vbHide)
                    Else
                        Shell("taskkill /F /IM ecr.EXE", vbHide)
                    End If
                    DoEvents()
                    ' The cashier gets a general failure message, while the log keeps the more
                    ' specific one set above.
                    pData.ErrorMsg = _T("ReadOutData失敗")
                    Exit Function
                End If
                If strRespCode = "0000" Then      'Out.dat resp. code = 0000 or 0
                Else
                    strMsg = _T("EDC通信回應碼異常")
                    WriteLog(strMsg, gLOGFile)
                    pData.ErrorMsg = strMsg
                    If FileExists(msECR_PATH & "Out.dat") Then
                        FileCopy(msECR_PATH & "Out.dat", "" & App.Path & "\..\Log\ECROut_" & pvEDCType & "_" & FormatFS(Now, "YYMMDD_HHmm") & ".dat")
                    End If
                    Exit Function
                End If

            ' This type uses vti.exe and its own reply parser, ReadOutData_VTI, but still reads
            ' Out.dat and checks for "0000".
            Case "聯邦VTI"
                sEDCType = pvEDCType

                If WriteEDCData(sEDCType, pvCardAmt) = False Then
                    strMsg = "WriteCTIData錯誤"
                    pData.ErrorMsg = strMsg
                    Exit Function
                End If

                If Not CallEDC("vti.exe", pData) Then
                    Exit Function
                End If

                If Not ReadOutData_VTI(strCardNo, strApprCode, strRespCode, pvEDCType) Then
                    If FileExists(msECR_PATH & "Out.dat") Then
                        strMsg = "EDC刷卡機資料讀取有問題"
                        WriteLog(strMsg, gLOGFile)
                        pData.ErrorMsg = strMsg
                    Else
                        strMsg = "沒有找到" & msECR_PATH & "Out.dat"
                        WriteLog(strMsg, gLOGFile)
                        pData.ErrorMsg = strMsg
                    End If
                    Shell("taskkill /F /IM vti.EXE", vbHide)
                    DoEvents()
                    Exit Function
                End If

                If strRespCode = "0000" Then      'Out.dat resp. code = 0000 or 0
                Else
                    strMsg = "EDC連線回應錯誤"
                    WriteLog(strMsg, gLOGFile)
                    If FileExists(msECR_PATH & "Out.dat") Then
                        FileCopy(msECR_PATH & "Out.dat", "" & App.Path & "\..\Log\ECROut_" & pvEDCType & "_" & FormatFS(Now, "YYMMDD_HHmm") & ".dat")
                    End If
                    pData.ErrorMsg = strMsg
                    Exit Function
                End If


            ' The helper is started without waiting. The cashier confirms on frmMsg once the card
            ' has been processed, and only then is ecr_Out.dat read, so the reply is read only
            ' after that confirmation.
            Case "中信S200", "精誠80"
                If WriteEDCData(pvEDCType, pvCardAmt) = False Then
                    pData.ErrorMsg = _T("WriteEDCData發生錯誤")
                    Exit Function
                Else
                    StartDoc(msECR_PATH & "SystexEcr.EXE")
                    strMsg = _T("請刷卡取得授權. 確認完成後, 再按[確定]鈕")
                    ' Cancelling the dialog ends the helper and returns a cancel message without
                    ' reading any reply.
                    If Not frmMsg.ShowMsg(strMsg) Then
                        Shell("taskkill /F /IM SystexEcr.EXE", vbHide)
                        DoEvents()
                        pData.ErrorMsg = _T("取消作業")
                        Exit Function
                    End If
                    If Not ReadOutData(strCardNo, strApprCode, strRespCode, pvEDCType) Then
                        If FileExists(msECR_PATH & "ecr_Out.dat") Then
                            strMsg = _T("EDC刷卡機資料讀取有問題")
                            WriteLog(strMsg, gLOGFile)
                            pData.ErrorMsg = strMsg
                        Else
                            strMsg = _T("沒有找到") & msECR_PATH & "ecr_Out.dat"
                            WriteLog(strMsg, gLOGFile)
                            pData.ErrorMsg = strMsg
                        End If
                        Shell("taskkill /F /IM SystexEcr.EXE", vbHide)
                        DoEvents()
                        Exit Function
                    End If
                    If strRespCode = "0000" Then      'Out.dat resp. code = 0000 or 0
                    Else
                        strMsg = _T("EDC連線回應錯誤:") & strRespCode
                        WriteLog(strMsg, gLOGFile)
                        If FileExists(msECR_PATH & "ecr_Out.dat") Then
                            FileCopy(msECR_PATH & "ecr_Out.dat", "" & App.Path & "\..\Log\ECROut_" & pvEDCType & "_" & FormatFS(Now, "YYMMDD_HHmm") & ".dat")
                        End If
                        pData.ErrorMsg = strMsg
                        Exit Function
                    End If
                End If

            ' Same confirm-then-read flow as the group above, but with ecr.EXE and Out.dat.
            Case "上海GP"
                If WriteEDCData(pvEDCType, pvCardAmt) = False Then
                    pData.ErrorMsg = _T("WriteEDCData發生錯誤")
                    Exit Function
                Else
                    StartDoc(msECR_PATH & "ecr.EXE")
                    strMsg = _T("請刷卡取得授權. 確認完成後, 再按[確定]鈕")
                    If Not frmMsg.ShowMsg(strMsg) Then
                        Shell("taskkill /F /IM ecr.EXE", vbHide)
                        DoEvents()
                        pData.ErrorMsg = _T("取消作業")
                        Exit Function
                    End If
                    If Not ReadOutData(strCardNo, strApprCode, strRespCode, pvEDCType) Then
                        If FileExists(msECR_PATH & "Out.dat") Then
                            strMsg = _T("EDC刷卡機資料讀取有問題")
                            WriteLog(strMsg, gLOGFile)
                            pData.ErrorMsg = strMsg
                        Else
                            strMsg = "沒有找到" & msECR_PATH & "Out.dat"
                            WriteLog(strMsg, gLOGFile)
                            pData.ErrorMsg = strMsg
                        End If
                        Shell("taskkill /F /IM ecr.EXE", vbHide)
                        DoEvents()
                        Exit Function
                    End If
                    If strRespCode = "0000" Then      'Out.dat resp. code = 0000 or 0
                    Else
                        strMsg = _T("EDC連線回應錯誤")
                        WriteLog(strMsg, gLOGFile)
                        If FileExists(msECR_PATH & "Out.dat") Then
                            FileCopy(msECR_PATH & "Out.dat", "" & App.Path & "\..\Log\ECROut_" & pvEDCType & "_" & FormatFS(Now, "YYMMDD_HHmm") & ".dat")
                        End If
                        pData.ErrorMsg = strMsg
                        Exit Function
                    End If
                End If
        End Select

        ' Reached only when the chosen path passed all its checks; the three outputs are filled
        ' together here.
        pvCardNo = strCardNo
        pData.ApprCode = strApprCode
        pData.RespCode = strRespCode

        ' The approval code is logged for every successful sale.
        strMsg = _T("取得EDC授權碼:") & strApprCode
        WriteLog(strMsg, gLOGFile)

        '---------------------------------------------------------------------------------------------------------------------
        ProcEDC = True
        On Error Resume Next
        Exit Function

' ErrorProc receives the routine name for its report; the function result stays False because it
' was set at the start.
ErrHandle:
        ErrorProc("fmEDC_ProcEDC")
        Exit Function
        Resume Next
    End Function

End Class
