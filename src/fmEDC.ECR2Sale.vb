' Runs a credit-card sale or a batch settlement through an external card-terminal (EDC) program,
' choosing the program, data files and success test by the terminal-type string. ProcECR2 points
' the shared msECR_PATH at C:\ECR2\, writes the request with WriteEDCData and starts the terminal
' program. It starts the program through CallEDC, a timed wait, ECRCOMM or a prompt, depending on
' the type. It then reads card number, approval and response codes with ReadOutData and fills the
' caller's UDT_EDCData_EXT. On any exit it sets msECR_PATH back to C:\ECR\, so ProcSettlement uses
' that folder unless it runs while a sale is in progress.
Partial Public Class fmEDC
    Inherits System.Windows.Forms.Form

#Region "Attributes"

#End Region

#Region "EDC"
    ''' <summary>
    ''' 信用卡機連線處理(VB6)
    ''' </summary>
    ''' <param name="pvEDCType">卡機類別</param>
    ''' <param name="pvCardAmt">授權金額</param>
    ''' <param name="pvCardNo"></param>
    ''' <param name="pData">回傳結構</param>
    ''' <returns>True/False</returns>
    ''' <remarks>
    ''' Modify History
    ''' 2012-04-16, V6 === Change process time limit from 240 to 700 when processing credit card =====
    ''' </remarks>
    Public Function ProcECR2(ByVal pvEDCType As String, ByVal pvCardAmt As Decimal, ByRef pvCardNo As String, ByRef pData As UDT_EDCData_EXT) As Boolean
        Dim sFileName As String
        Dim sApprCode As String
        Dim sRespCode As String
        Dim sCardNo As String
        Dim sMsg As String
        Dim sEDCType As Object
        Dim sAuthAmt As Object
        Dim sExe As String

        ' The result starts False, and every failure branch jumps to Exit_Function without
        ' changing it; only the ProcOK block sets True.
        ProcECR2 = False

        ' Runtime errors go to ErrHandler, which logs through ErrorProc and then goes to
        ' Exit_Function, so msECR_PATH is restored even after an exception.
        On Error GoTo ErrHandler

        ' This shared path is read by CallEDC and by the file checks below; it must be set before
        ' any of them run and is put back to C:\ECR\ at Exit_Function.
        msECR_PATH = "C:\ECR2\"

        ' The ByRef outputs are cleared first so a failed attempt never leaves card data from an
        ' earlier sale in the caller's variables.
        pvCardNo = ""
        pData.ApprCode = ""
        pData.RespCode = ""
        pData.HappyGO = ""
        pData.ErrorMsg = ""

        ' Each group of terminal types differs in the program started, the reply file checked
        ' (OutData.dat, Out.dat or ecr_Out.dat) and how success is judged; an unlisted type
        ' matches Case Else, falls through to ProcOK with empty codes and returns True.
        Select Case pvEDCType
            Case "合庫UK", "聯信400"

                If WriteEDCData(pvEDCType, CStr(pvCardAmt), "", "") = False Then
                    pData.ErrorMsg = "WriteEDCData發生錯誤"
                    GoTo Exit_Function
                End If

                ' CallEDC fills pData.ErrorMsg itself on timeout or cancel, so this branch only
                ' exits.
                If CallEDC("ECRTool.exe", pData, False) = False Then
                    GoTo Exit_Function
                Else
                    ' When the reply cannot be parsed, the message says whether the reply file
                    ' exists, and the terminal program is force-closed so a later call to CallEDC
                    ' does not find it still running.
                    If ReadOutData(sCardNo, sApprCode, sRespCode, pvEDCType) = False Then
                        If FileExists(msECR_PATH & "OutData.dat") Then
                            sMsg = "EDC刷卡機資料讀取有問題"
                            WriteLog(sMsg, gLOGFile)
                            pData.ErrorMsg = sMsg
                        Else
                            sMsg = "沒有找到" & msECR_PATH & "OutData.dat"
                            WriteLog(sMsg, gLOGFile)
                            pData.ErrorMsg = sMsg
                        End If
                        Shell("taskkill /F /IM ECRTool.EXE", AppWinStyle.Hide)
                        DoEvents()
                        GoTo Exit_Function
                    ElseIf sRespCode <> "0000" Then
                        sMsg = "EDC連線回應錯誤:" & sRespCode
                        WriteLog(sMsg, gLOGFile)
                        If FileExists(msECR_PATH & "OutData.dat") Then
                            FileCopy(msECR_PATH + "OutData.dat", App.Path + "\..\Log\ECROut_" + pvEDCType + "_" + FormatFS(Now, "YYMMDD_HHmm") + ".dat")
                        End If
                        pData.ErrorMsg = sMsg
                        GoTo Exit_Function
                    Else
                        'OK
                        GoTo ProcOK
                    End If
                End If
            Case "國泰世華600", "第一400", "台新400", "永豐400", "聯邦400", "中信400"
                If WriteEDCData(pvEDCType, CStr(pvCardAmt), "", "") = False Then
                    pData.ErrorMsg = "WriteEDCData發生錯誤"
                    GoTo Exit_Function
                End If

                If CallEDC("ecr.exe", pData, False) = False Then
                    GoTo Exit_Function
                Else
                    If ReadOutData(sCardNo, sApprCode, sRespCode, pvEDCType) = False Then
                        If FileExists(msECR_PATH & "Out.dat") Then
                            sMsg = "EDC刷卡機資料讀取有問題"
                            WriteLog(sMsg, gLOGFile)
                            pData.ErrorMsg = sMsg
                        Else
                            sMsg = "沒有找到" & msECR_PATH & "Out.dat"
                            WriteLog(sMsg, gLOGFile)
                            pData.ErrorMsg = sMsg
                        End If
                        Shell("taskkill /F /IM ecr.EXE", AppWinStyle.Hide)
                        DoEvents()
                        GoTo Exit_Function
                    ElseIf sRespCode <> "0000" Then
                        sMsg = "EDC連線回應錯誤"
                        WriteLog(sMsg, gLOGFile)
                        If FileExists(msECR_PATH & "Out.dat") Then
                            FileCopy(msECR_PATH + "Out.dat", App.Path + "\..\Log\ECROut_" + pvEDCType + "_" + FormatFS(Now, "YYMMDD_HHmm") + ".dat")
                        End If
                        pData.ErrorMsg = sMsg
                        GoTo Exit_Function
                    Else
                        'OK
                        GoTo ProcOK
                    End If
                End If
            Case "遠百AS"
                ' This type passes an empty authorization-amount argument, sAuthAmt, to
                ' WriteEDCData; the other types pass a literal empty string there.
                sAuthAmt = "" '授權金額
                sEDCType = pvEDCType
                If WriteEDCData(sEDCType, CStr(pvCardAmt), sAuthAmt, "") = False Then
                    sMsg = "WriteEDCData錯誤"
                    pData.ErrorMsg = sMsg
                    GoTo Exit_Function
                End If
                sExe = "ECR32.exe"
                sFileName = msECR_PATH & sExe
                ' This type does not use CallEDC: it starts ECR32.exe directly and polls for it to
                ' exit, up to 130 checks half a second apart, about 65 seconds, and never prompts
                ' the user.
                StartDoc(sFileName, 0)
                Dim i As Integer
                For i = 1 To 130
                    If IsProcessRunning(GetFileNameNoExt(sExe)) Then
                        Pause(0.5)
                        DoEvents()
                    Else
                        Exit For
                    End If
                Next i
                ' If the process is still alive after the polling loop, the sale is treated as
                ' timed out; unlike CallEDC, the process is not killed here.
                If IsProcessRunning(GetFileNameNoExt(sExe)) = True Then
                    sMsg = "信用卡機連線逾時"
                    WriteLog(gPOSID & "-" & sMsg)
                    pData.ErrorMsg = sMsg
                    GoTo Exit_Function
                End If

                If ReadOutData(sCardNo, sApprCode, sRespCode, sEDCType) = False Then
                    If FileExists(msECR_PATH + "Out.dat") Then
                        sMsg = "EDC刷卡機資料讀取有問題"
                        WriteLog(sMsg, gLOGFile)
                        ' On this path the reply file is copied to the Log folder even when it
                        ' could not be parsed, not only when the response code is bad.
                        FileCopy(msECR_PATH & "Out.dat", App.Path & "\..\Log\ECROut_" & sEDCType & "_" & FormatFS(Now, "YYMMDD_HHmm") & ".dat")
                    Else
                        sMsg = "EDC刷卡機沒有產生Out.Dat"
                        WriteLog(sMsg, gLOGFile)
                    End If
                    pData.ErrorMsg = sMsg
                    GoTo Exit_Function
                End If
                If sRespCode <> "0000" Then
                    sMsg = "EDC連線授權失敗"
                    WriteLog(sMsg, gLOGFile)
                    ' The file copy here has no existence check; ReadOutData has just succeeded.
                    FileCopy(msECR_PATH & "Out.dat", App.Path & "\..\Log\ECROut_" & sEDCType & "_" & FormatFS(Now, "YYMMDD_HHmm") & ".dat")
                    pData.ErrorMsg = sMsg
                    GoTo Exit_Function
                Else
                    GoTo ProcOK
                End If

            Case "中信AS", "中信VF", "合庫VF", "玉山VF", "玉山聯信", "中信聯信", "聯信VF", "聯信VF18"

                Dim sECRfile As String

                ' The two combined types ask the cashier to pick the acquiring bank; the choice
                ' decides which bank-specific ECR file is copied over ECR.DAT and which
                ' single-bank type is used from here on.
                Select Case pvEDCType

                    Case "中信聯信"
                        If frmSure.ShowMsg("請選擇收單銀行", "", "中信", "聯信", "") = True Then
                            sECRfile = msECR_PATH & "ECR中信.DAT"
                            sEDCType = "中信VF"
                        Else
                            sECRfile = msECR_PATH & "ECR聯信.DAT"
                            sEDCType = "聯信VF"
                        End If
                        ' The copy happens only if the bank file exists; otherwise ECR.DAT is left
                        ' as it was.
                        If FileExists(sECRfile) Then FileCopy(sECRfile, msECR_PATH & "ECR.DAT")

                    Case "玉山聯信"
                        If frmSure.ShowMsg("請選擇收單銀行", "", "玉山", "聯信", "") = True Then
                            sECRfile = msECR_PATH & "ECR玉山.DAT"
                            sEDCType = "玉山VF"
                        Else
                            sECRfile = msECR_PATH & "ECR聯信.DAT"
                            sEDCType = "聯信VF"
                        End If
                        If FileExists(sECRfile) Then FileCopy(sECRfile, msECR_PATH & "ECR.DAT")
                    Case Else
                        sEDCType = pvEDCType

                End Select

                ' sEDCType, not pvEDCType, is passed on, so for a combined type the request and
                ' the reply parsing use the chosen bank's VF format.
                If WriteEDCData(sEDCType, CStr(pvCardAmt), "", "") = False Then
                    sMsg = "WriteEDCData錯誤"
                    pData.ErrorMsg = sMsg
                    GoTo Exit_Function
                End If
                Dim s As Object '聯信98,玉山VF
                ' ECRCOMM talks to the terminal without starting a separate program; only a return
                ' of 1 counts as success, and any other value is shown in the error message.
                s = ECRCOMM()
                If s <> 1 Then
                    sMsg = "EDC刷卡機連線失敗,"
                    sMsg = sMsg & "回傳碼: " & s
                    pData.ErrorMsg = sMsg
                    GoTo Exit_Function
                End If
                If ReadOutData(sCardNo, sApprCode, sRespCode, sEDCType) = False Then
                    ' An empty response code means no usable reply; otherwise the code is included
                    ' in the message.
                    If sRespCode = "" Then
                        sMsg = "刷卡機回應訊息錯誤"
                    Else
                        sMsg = "刷卡機連線失敗, 代碼:" & sRespCode
                    End If
                    WriteLog(sMsg, gLOGFile)
                    pData.ErrorMsg = sMsg
                    GoTo Exit_Function
                End If

                ' These types have no response-code check: approval is judged on the first six
                ' characters of the approval code, and six spaces or six zeros mean declined.
                Select Case LeftFS(sApprCode, 6)
                    Case "      ", "000000"
                        sMsg = "EDC連線授權失敗"
                        WriteLog(sMsg, gLOGFile)
                        pData.ErrorMsg = sMsg
                        GoTo Exit_Function
                    Case Else
                        '交易成功
                        GoTo ProcOK
                End Select

            Case "NEXSYS", "經貿GP", "聯信AL", "聯信V1.8", "國泰世華", "台新",
                "聯信V2.2", "永旺AEON", "永豐AS", "中信200", "永豐VF", "經貿2016"
                If WriteEDCData(pvEDCType, CStr(pvCardAmt), "", "") = False Then
                    GoTo Exit_Function
                End If
                ' Types in this group share one flow but differ in program name: ecr200.exe,
                ' ECRTool.exe, or ECR.exe for the rest.
                If pvEDCType = "中信200" Then
                    If CallEDC("ecr200.exe", pData, False) = False Then GoTo Exit_Function
                ElseIf pvEDCType = "NEXSYS" Then
                    If CallEDC("ECRTool.exe", pData, False) = False Then GoTo Exit_Function
                Else
                    If CallEDC("ECR.exe", pData, False) = False Then GoTo Exit_Function
                End If
                If ReadOutData(sCardNo, sApprCode, sRespCode, pvEDCType) = False Then
                    If FileExists(msECR_PATH & "Out.dat") Then
                        sMsg = _T("EDC刷卡機資料讀取有問題", "")
                        WriteLog(sMsg, gLOGFile)
                    Else
                        sMsg = _T("沒有找到", "") & msECR_PATH & "Out.dat"
                        WriteLog(sMsg, gLOGFile)
                    End If
                    ' The taskkill here always targets ecr.EXE, whatever program was started
                    ' above.
                    Shell("taskkill /F /IM ecr.EXE", AppWinStyle.Hide)
                    DoEvents()
                    pData.ErrorMsg = _T("ReadOutData失敗", "")
                    GoTo Exit_Function
                End If
                If sRespCode <> "0000" Then
                    sMsg = _T("EDC通信回應碼異常", "")
                    WriteLog(sMsg, gLOGFile)
                    pData.ErrorMsg = sMsg
                    If FileExists(msECR_PATH & "Out.dat") Then
                        FileCopy(msECR_PATH & "Out.dat", App.Path + "\..\Log\ECROut_" + pvEDCType + "_" + FormatFS(Now, "YYMMDD_HHmm") + ".dat")
                    End If
                    GoTo Exit_Function
                Else
                    'OK
                    GoTo ProcOK
                End If
            Case "中信S200"
                If WriteEDCData(pvEDCType, CStr(pvCardAmt), "", "") = False Then
                    pData.ErrorMsg = _T("WriteEDCData發生錯誤", "")
                    GoTo Exit_Function
                End If
                ' SystexEcr.EXE is started without waiting for it; the cashier confirms the swipe,
                ' and closing the prompt with a False result kills the program and cancels the
                ' sale.
                StartDoc(msECR_PATH & "SystexEcr.EXE", 0)
                '請刷卡取得授權. 確認完成後, 再按[確定]鈕
                sMsg = _T("請刷卡取得授權. 確認完成後, 再按[確定]鈕", "")

                If frmMsg.ShowMsg(sMsg, "", False) = False Then
                    Shell("taskkill /F /IM SystexEcr.EXE", AppWinStyle.Hide)
                    DoEvents()
                    pData.ErrorMsg = _T("取消作業", "")
                    GoTo Exit_Function
                End If
                If ReadOutData(sCardNo, sApprCode, sRespCode, pvEDCType) = False Then
                    If FileExists(msECR_PATH & "ecr_Out.dat") Then
                        sMsg = _T("EDC刷卡機資料讀取有問題", "")
                        WriteLog(sMsg, gLOGFile)
                        pData.ErrorMsg = sMsg
                    Else
                        sMsg = _T("沒有找到", "") & msECR_PATH & "ecr_Out.dat"
                        WriteLog(sMsg, gLOGFile)
                        pData.ErrorMsg = sMsg
                    End If
                    Shell("taskkill /F /IM SystexEcr.EXE", AppWinStyle.Hide)
                    DoEvents()
                    GoTo Exit_Function
                End If
                If sRespCode <> "0000" Then
                    sMsg = _T("EDC連線回應錯誤:", "") & sRespCode
                    WriteLog(sMsg, gLOGFile)
                    If FileExists(msECR_PATH + "ecr_Out.dat") Then
                        FileCopy(msECR_PATH + "ecr_Out.dat", App.Path + "\..\Log\ECROut_" + pvEDCType + "_" + FormatFS(Now, "YYMMDD_HHmm") + ".dat")
                    End If
                    pData.ErrorMsg = sMsg
                    GoTo Exit_Function
                Else
                    GoTo ProcOK
                End If
            Case "上海GP"
                If WriteEDCData(pvEDCType, CStr(pvCardAmt), "", "") = False Then
                    pData.ErrorMsg = _T("WriteEDCData發生錯誤", "")
                    GoTo Exit_Function
                End If
                ' This type follows the same prompt-and-confirm flow as 中信S200 but with ecr.EXE
                ' and Out.dat.
                StartDoc(msECR_PATH & "ecr.EXE", 0)
                '請刷卡取得授權. 確認完成後, 再按[確定]鈕
                sMsg = _T("請刷卡取得授權. 確認完成後, 再按[確定]鈕", "")
                If frmMsg.ShowMsg(sMsg, "", False) = False Then
                    Shell("taskkill /F /IM ecr.EXE", AppWinStyle.Hide)
                    DoEvents()
                    pData.ErrorMsg = _T("取消作業", "")
                    GoTo Exit_Function
                End If
                If ReadOutData(sCardNo, sApprCode, sRespCode, pvEDCType) = False Then
                    If FileExists(msECR_PATH & "Out.dat") Then
                        sMsg = _T("EDC刷卡機資料讀取有問題", "")
                        WriteLog(sMsg, gLOGFile)
                        pData.ErrorMsg = sMsg
                    Else
                        sMsg = "沒有找到" & msECR_PATH & "Out.dat"
                        WriteLog(sMsg, gLOGFile)
                        pData.ErrorMsg = sMsg
                    End If
                    Shell("taskkill /F /IM ecr.EXE", AppWinStyle.Hide)
                    DoEvents()
                    GoTo Exit_Function
                End If

                ' There is no explicit jump to ProcOK on success; a "0000" response falls out of
                ' the Select Case into ProcOK.
                If sRespCode <> "0000" Then
                    sMsg = _T("EDC連線回應錯誤", "")
                    WriteLog(sMsg, gLOGFile)
                    If FileExists(msECR_PATH + "Out.dat") Then
                        FileCopy(msECR_PATH + "Out.dat", App.Path + "\..\Log\ECROut_" + pvEDCType + "_" + FormatFS(Now, "YYMMDD_HHmm") + ".dat")
                    End If
                    pData.ErrorMsg = sMsg
                    GoTo Exit_Function
                End If
            Case Else
        End Select

ProcOK:
        ' Outputs are copied to the caller only here, after a branch has accepted the reply.
        pvCardNo = sCardNo
        pData.ApprCode = sApprCode
        pData.RespCode = sRespCode

        sMsg = _T("取得EDC授權碼:", "") & sApprCode
        WriteLog(sMsg, gLOGFile)
        ProcECR2 = True
Exit_Function:
        On Error Resume Next
        ' The path is restored on every exit, success, failure or error, because the terminal-type
        ' branches share one exit label.
        msECR_PATH = "C:\ECR\"
        Exit Function
ErrHandler:
        ErrorProc("fmEDC_ProcECR2")
        GoTo Exit_Function
        Resume Next

    End Function

    ''' <summary>
    ''' Starts an EDC program from msECR_PATH and waits for it in one of two ways, returning True
    ''' only when the program finished or the user confirmed. If the program file is missing or
    ''' already running, the method shows a message and returns False without setting
    ''' pData.ErrorMsg.
    ''' </summary>
    Private Function CallEDC(ByVal pvEDCProg As String, ByRef pData As UDT_EDCData_EXT, Optional ByVal pbNoPrompt As Boolean = False) As Boolean
        Dim sEDCNoPrompt As String

        CallEDC = False

        On Error GoTo ErrHandler

        ' The EDCNoPrompt parameter is compared after UCase, so "y" and "Y" both turn on
        ' unattended waiting; a missing parameter means prompting.
        If FitsDB.goFC.GetParamValue("EDCNoPrompt", sEDCNoPrompt) = False Then
            sEDCNoPrompt = ""
        Else
            sEDCNoPrompt = UCase(sEDCNoPrompt)
        End If
        ' A True pbNoPrompt forces unattended mode whatever the parameter says.
        If pbNoPrompt Then sEDCNoPrompt = "Y"
        Dim sMsg As String
        If FileExists(msECR_PATH & pvEDCProg) = False Then
            sMsg = "找不到:" & msECR_PATH & pvEDCProg
            frmMsg.ShowMsg(sMsg, "", False)
            WriteLog(sMsg)
        ElseIf IsProcessRunning(GetFileNameNoExt(pvEDCProg)) Then
            sMsg = pvEDCProg & _T("程式處理中, 請確認卡機狀態後再試", "")
            frmMsg.ShowMsg(sMsg, "", False)
            WriteLog(sMsg)
        Else
            'Improve EDC operate speed
            If sEDCNoPrompt = "Y" Then
                StartDoc(msECR_PATH & pvEDCProg, 0)
                DoEvents()
                Dim i As Integer
                ' Polls up to 700 times with a 0.1-second pause, about 70 seconds in total; when
                ' the process exits, one more short pause runs before the loop is left.
                For i = 1 To 700
                    If IsProcessRunning(GetFileNameNoExt(pvEDCProg)) = False Then
                        Pause(0.1)
                        DoEvents()
                        sMsg = "EDC刷卡完成"
                        WriteLog(gPOSID & "-" & sMsg)
                        Exit For
                    Else
                        Pause(0.1)
                        DoEvents()
                    End If
                Next i
                ' A process still alive after the loop is killed, its timeout message is stored in
                ' pData and shown, and the call fails.
                If IsProcessRunning(GetFileNameNoExt(pvEDCProg)) = True Then
                    sMsg = _T("信用卡機連線逾時", "")
                    WriteLog(gPOSID & "-" & sMsg)
                    pData.ErrorMsg = sMsg
                    Shell("taskkill /F /IM " & pvEDCProg, AppWinStyle.Hide)
                    DoEvents()
                    frmMsg.ShowMsg(sMsg, "", False)
                    GoTo Exit_Function
                Else
                    GoTo ExecutCallOK
                End If
            Else

                StartDoc(msECR_PATH & pvEDCProg, 0)
                sMsg = "請刷卡取得授權. 確認完成後, 再按[確定]鈕"
                ' In prompt mode nothing waits for the process: the cashier's confirmation alone
                ' marks the swipe as done, and a cancel kills the program.
                If frmSure.ShowMsg(sMsg, "", True) = False Then
                    Shell("taskkill /F /IM " & pvEDCProg, AppWinStyle.Hide)
                    DoEvents()
                    WriteLog(gPOSID + "-取消刷卡作業")
                    pData.ErrorMsg = "取消作業"
                    GoTo Exit_Function
                Else
                    sMsg = "User按確定刷卡完成"
                    WriteLog(gPOSID + "-" + sMsg)
                End If
            End If
ExecutCallOK:
            CallEDC = True
        End If


Exit_Function:
        On Error Resume Next
        Exit Function
ErrHandler:
        ErrorProc("fmEDC_CallEDC")
        GoTo Exit_Function
        Resume Next
    End Function

    ''' <summary>
    ''' EDC結帳
    ''' </summary>
    ''' <param name="pvEDCType">卡機類別</param>
    ''' <returns>True/False</returns>
    ''' <remarks>	
    ''' Modify History
    ''' 2014-05-02, V11 === Add EDC Reconciliation feature for Taishin EDC =====
    ''' 2016-02-22, V20 === Temp. revert version to Taishin ECR only before new NEXSYS is ready. ====
    ''' </remarks>
    Public Function ProcSettlement(ByVal pvEDCType As String) As Boolean
        ' Sends a settlement (end-of-batch) command to the terminal and checks the reply code;
        ' only the 台新400 type is handled, so every other type returns True without contacting a
        ' terminal.
        Dim INFileName As String
        Dim OutFileName As String
        Dim sCmds As String
        Dim sRespCode As String
        Dim pData As UDT_EDCData_EXT
        ProcSettlement = False
        On Error GoTo ErrHandler

        INFileName = msECR_PATH & "In.dat"
        OutFileName = msECR_PATH & "Out.dat"
        ' Old request and reply files are deleted first so a reply left from an earlier run cannot
        ' be mistaken for this settlement's answer.
        If FileExists(INFileName) Then Kill(INFileName)
        If FileExists(OutFileName) Then Kill(OutFileName)

        sRespCode = ""
        pData = Nothing
        Select Case pvEDCType
            Case "台新400"
                ' The request is two fixed two-character codes followed by 396 spaces, 2 + 2 + 396
                ' = 400 characters.
                sCmds = "50"
                sCmds = sCmds + "03"
                sCmds = sCmds + Space(396)
                WriteStr(sCmds, INFileName, Nothing)
                WriteLog(_T("EDC結帳.", "") & "=>" & sCmds)
                ' pData is a local that was cleared above; CallEDC may write an error message into
                ' it, but the message is not returned to the caller.
                If CallEDC("ecr.exe", pData, False) = False Then GoTo Exit_Function
                If FileExists(OutFileName) = False Then
                    WriteLog(_T("EDC結帳,找不到檔案:", "") & OutFileName)
                    GoTo Exit_Function
                Else
                    'out_data=G1 00 03 20160222160424                                                                                                                                0000
                    Dim out_data As String
                    out_data = GetFileText(OutFileName)
                    ' The response code is taken from characters 79 to 82 of the reply; with the
                    ' sample line above, that slice is the trailing "0000", which is the only
                    ' accepted value.
                    sRespCode = Mid(out_data, 79, 4)
                    Select Case sRespCode
                        Case "0000"


                        Case Else
                            WriteLog("EDC結帳回應錯誤:" & out_data)
                            GoTo Exit_Function
                    End Select
                End If
        End Select
        ProcSettlement = True
Exit_Function:
        On Error Resume Next
        Exit Function
ErrHandler:
        ErrorProc("ProcSettlement")
        GoTo Exit_Function
        Resume Next
    End Function
#End Region

End Class
