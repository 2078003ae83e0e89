' Runs an external program, C:\CTK\CTK.EXE, through a file exchange and records the results.
' ProcCTK is the entry point. It resolves TKAPID, has WriteCTK_IN write one request line to
' C:\CTK\IN.txt, deletes any old OUT.txt and starts CTK.EXE. It then polls CheckCTKOUT until
' OUT.txt holds a non-blank line and passes that line to ReadCTK_Out, which splits it into a fixed
' header and a comma-separated payload and fills the UDT_CTK the caller passed by reference. When
' the reply code is "0000", some TKAPID values also add a VCardLog row. The module-level flag
' mbFLAG_CTK_RUNNING keeps ProcCTK from running twice at once. SendCheckINLINE and SendCheckDTF_M
' write item detail to C:\CTK\CheckD.txt before calling ProcCTK, and SendDetail2OCard only writes
' OCardD.txt.
Imports ADODB
Imports AP220.bmBK3
Imports AP220.bmBase
Imports AP220.bmADODB
Imports System.IO

Module bmCTK
    ''' <summary>
    ''' Holds both the request inputs and the parsed reply. ProcCTK takes it ByRef, so one instance
    ''' goes in with TKAPID, TxnType and payload fields and comes back with CTK_RCode, RMSG and the
    ''' fields ReadCTK_Out sets for that TKAPID. Amounts are mostly carried as text.
    ''' </summary>
    Public Structure UDT_CTK
        Public TKAPID As String
        Public StoreNo As String
        Public TxnType As String
        Public TxnAmt As String
        Public TKNo As String
        Public CTK_RCode As String
        Public RMSG As String
        Public CTK_TxnID As String
        Public TKType As String '1:一次性 2:循環
        ''' <summary>
        ''' Used in the DRADAVEX2 request strings, and filled from an EDEN reply when that reply's
        ''' first field is not read as an amount.
        ''' </summary>
        Public Quantity As Integer
        Public StoreID As String
        Public CTK_RData As String
        Public TKPrice As Decimal
        Public CTK_Request As String
        Public ErrorMsg As String
        ''' <summary>
        ''' Receives the RNo of the VCardLog row that ProcCTK adds. It is left unchanged when no row
        ''' is written or AddNew fails.
        ''' </summary>
        Public VCardLog_RNo As Long
        Public LINE_PayInfo As String
        Public LINE_CardNo As String ' M3的VCardLog.RefCheckNO
        Public BalPoint As String

        Public JKOS_PayInfo As String
        Public CarrierCode As String
        Public LINE_PointAmt As String
        Public LINE_OneCardAmt As String
        Public LINE_DiscountAmt As String
        Public CheckNo As String
        ''' <summary>
        ''' Read by ProcCTK as seconds. Polling runs five times a second, so 30 gives 150 checks.
        ''' Zero or a negative value keeps the default of 150 checks, about 30 seconds.
        ''' </summary>
        Public CALL_TIME_OUT As Integer
        Public LINE_ORGTxnID As String '紀錄LINE原結帳單號

        '悠遊付 OtherPay
        Public OtherPay_PayInfo As String
        Public OtherPay_RCode As String
        Public OtherPay_RMsg As String
        Public OtherPay_ROrderNo As String
        Public OtherPay_RStatus As String
        Public OtherPay_RCarrierType As String
        Public OtherPay_RCarrierCode As String
        Public OtherPay_RDntFlag As String
        Public OtherPay_RDntNo As String
    End Structure

    ''' <summary>
    ''' Set by ProcCTK after its re-entry check and cleared in its EXIT_P. This also blocks a nested
    ''' call started from a DoEvents while a run is in progress.
    ''' </summary>
    Private mbFLAG_CTK_RUNNING As Boolean = False


    ''' <summary>
    ''' Receives the structure ByVal, so the TKAPID fallback and the TF_M request built here change
    ''' only a local copy. ProcCTK resolves TKAPID itself for that reason. Returns False after
    ''' ErrorSave when any step raises.
    ''' </summary>
    Public Function WriteCTK_IN(ByVal puData As UDT_CTK) As Boolean
        On Error GoTo ERR_P
        Dim vCmdline As String
        '
        WriteCTK_IN = False
        '
        On Error Resume Next
        ' Deletes both IN.txt and OUT.txt so that neither an old request nor an old reply
        ' survives. Under Resume Next, a missing file is ignored.
        Kill("C:\CTK\IN.txt")
        Kill("C:\CTK\OUT.txt")
        '
        On Error GoTo ERR_P
        If Trim(puData.TKAPID) = "" Then
            ' A blank TKAPID falls back to PARAM/TKAPID in C:\CTK\CTK.ini.
            puData.TKAPID = bmBase.getIni("C:\CTK\CTK.ini", "PARAM", "TKAPID")
        End If
        '
        vCmdline = FixLenLeft(puData.TKAPID, 4)
        vCmdline &= FixLenLeft(puData.TxnType, 8)
        vCmdline &= "0000"

        ' Chooses the payload by TKAPID. Most codes send the caller's prepared CTK_Request, MOHT
        ' and DRADAVEX2 build it from fields, UPAY depends on TxnType, and any unlisted code sends
        ' TKNo.
        Select Case puData.TKAPID
            Case "OCBS"
                Select Case puData.TxnType
                    Case "REDEEM"
                End Select
                vCmdline &= puData.CTK_Request
            Case "TF_M"
                Select Case puData.TxnType
                    Case "REDEEM"
                        ' For REDEEM, the request becomes the ticket number plus ",1". For
                        ' example, TKNo "A123" sends "A123,1".
                        puData.CTK_Request = puData.TKNo & ",1"
                End Select
                vCmdline &= puData.CTK_Request
            Case "VOLK",
                    "LPAY",
                    "TF_M",
                    "JKOS",
                    "FMMT",
                    "EDEN",
                    "CKLP",
                    "SCAN",
                    "HIQT",
                    "INLN",
                    "12CM",
                    "PASS"
                vCmdline &= puData.CTK_Request
            Case "MOHT"
                ' gUserID is appended as a second comma-separated field after the ticket number.
                vCmdline &= puData.TKNo & "," & gUserID
            Case "DRADAVEX2"
                Select Case puData.TxnType
                    Case "VIPQUERY"
                        vCmdline &= puData.TKType & "," & puData.TKNo
                    Case "COUPONQY"
                        vCmdline &= puData.TKType & "," & puData.TKNo & "," & puData.StoreNo
                    Case "COUPSGQY"
                        vCmdline &= puData.TKType & "," & puData.TKNo & "," & puData.LINE_CardNo & "," & puData.Quantity
                    Case "COUPREDM"
                        vCmdline &= puData.TKType & "," & puData.TKNo & "," & puData.LINE_CardNo & "," & puData.Quantity &
                                    "," & puData.LINE_PayInfo & "," & puData.JKOS_PayInfo & "," & puData.LINE_PayInfo

                    ' For these DRADAVEX2 types, TKType and LINE_PayInfo are joined with no comma
                    ' between them, unlike the query types above.
                    Case "POINTRED"
                        vCmdline &= puData.TKType & puData.LINE_PayInfo
                    Case "POINTADD"
                        vCmdline &= puData.TKType & puData.LINE_PayInfo
                    Case "UPLOADTX"
                        vCmdline &= puData.TKType & puData.LINE_PayInfo
                    Case "COUPSEND"
                        vCmdline &= puData.TKType & puData.LINE_PayInfo
                    Case "COUPVOID"
                        vCmdline &= puData.TKType & puData.LINE_PayInfo
                    Case "UPLOADCA"
                        vCmdline &= puData.TKType & puData.LINE_PayInfo
                    Case "COUPMULT"
                        ' COUPMULT sends LINE_PayInfo alone, without TKType.
                        vCmdline &= puData.LINE_PayInfo
                End Select
            Case "UPAY"
                Select Case puData.TxnType
                    Case "ORDERPAY"
                        vCmdline &= puData.OtherPay_PayInfo
                    Case "ORREFUND"
                        ' The refund payload is the provider transaction ID, the amount and a
                        ' trailing literal 0. For example: "T77,150,0".
                        vCmdline &= puData.CTK_TxnID & "," & puData.TxnAmt & ",0"
                End Select
            Case Else
                ' Unlisted codes such as "GOTK" send only the ticket number after the header.
                vCmdline &= puData.TKNo
        End Select
        ' The function reports True only after WriteText returns without raising.
        WriteText(vCmdline, "C:\CTK\IN.txt", Nothing)
        WriteCTK_IN = True
        '
EXIT_P:
        On Error Resume Next
        Exit Function
ERR_P:
        ErrorSave("WriteCTK_IN", "")
        GoTo EXIT_P
        Resume Next
    End Function

    ''' <summary>
    ''' Parses C:\CTK\OUT.txt into puData. It returns False and puts a message in RMSG when the file
    ''' is missing, when the first non-blank line is empty after cleanup, or when that line is
    ''' shorter than the 16-character header.
    ''' </summary>
    Public Function ReadCTK_Out(ByRef puData As UDT_CTK) As Boolean
        On Error GoTo ERR_P
        '
        Dim sInFile, vTemp1, vTemp() As String
        '
        Dim f As StreamReader
        '
        ReadCTK_Out = False
        '
        sInFile = "C:\CTK\OUT.txt"
        vTemp1 = ""
        If Not FileExists(sInFile) Then
            vMsg = gPOSID & " : 找不到檔案" & sInFile
            puData.RMSG = vMsg
            WriteLog(vMsg)
            Exit Function
        End If
        '
        f = New StreamReader(sInFile, System.Text.Encoding.Default)
        ' Only the first non-blank line is used, and anything after it is ignored.
        Do Until f.EndOfStream
            vTemp1 = f.ReadLine
            If vTemp1.Trim <> "" Then Exit Do
        Loop

        ' NUL characters are removed before the empty and length checks, so NUL padding cannot
        ' pass as data.
        vTemp1 = vTemp1.Replace(Chr(0), "")
        '
        WriteLog(gPOSID & " Out.txt:" & vTemp1)

        '
        Select Case vTemp1
            Case ""
                vMsg = gPOSID & " : 讀不到資料"
                puData.RMSG = vMsg
                WriteLog(vMsg)
                GoTo EXIT_P
            Case Else
                ' Sixteen is the header length. A reply of exactly 16 characters passes the check
                ' and leaves RMSG empty.
                If Len(vTemp1) < 16 Then
                    vMsg = gPOSID & " : 資料錯誤長度小於16"
                    puData.RMSG = vMsg
                    WriteLog(vMsg)
                    GoTo EXIT_P
                End If
        End Select

        '
        puData.TKAPID = Mid(vTemp1, 1, 4)
        puData.TxnType = Trim(Mid(vTemp1, 5, 8))
        puData.CTK_RCode = Mid(vTemp1, 13, 4)
        puData.RMSG = Mid(vTemp1, 17)
        puData.CTK_RData = vTemp1
        ' TKPrice is reset so that only a GOTK or MOHT reply leaves a price.
        puData.TKPrice = 0
        '
        Select Case puData.TKAPID
            Case "GOTK"
                Dim vTKPriceA As Decimal
                ' The price is the text after the first colon, taken through Val and made
                ' positive. For example, "OK:-150" gives 150. With no colon, the price stays 0.
                If InStr(1, puData.RMSG, ":") > 0 Then
                    Dim vTKPriceB As String = Mid(puData.RMSG, InStr(1, puData.RMSG, ":") + 1)
                    vTKPriceA = Val(vTKPriceB)
                    puData.TKPrice = Math.Abs(vTKPriceA)
                End If
            Case "MOHT"
                ' Fields are positional: index 1 is TKNo, 2 is the transaction ID and 3 is the
                ' price. Each UBound guard leaves the earlier value in place when the reply is
                ' shorter.
                vTemp = Split(puData.RMSG, ",")
                If UBound(vTemp) > 2 Then puData.TKPrice = Val(vTemp(3))
                If UBound(vTemp) > 1 Then puData.CTK_TxnID = vTemp(2)
                If UBound(vTemp) > 0 Then puData.TKNo = vTemp(1)
            Case "JKOS"
                vTemp = Split(puData.RMSG, ",")
                ' Split on an empty string still returns one empty element, so index 0 exists.
                ' CarrierCode is blanked first so a shorter reply cannot keep an old code.
                puData.CTK_TxnID = vTemp(0)
                If UBound(vTemp) > 0 Then puData.JKOS_PayInfo = vTemp(1)
                puData.CarrierCode = ""
                If UBound(vTemp) > 1 Then puData.CarrierCode = vTemp(2)

            Case "PASS"
                vTemp = Split(puData.RMSG, ",")
                ' Only a PAYMENT reply is read, as transaction ID then carrier code.
                Select Case puData.TxnType
                    Case "PAYMENT"
                        puData.CTK_TxnID = vTemp(0)
                        puData.CarrierCode = vTemp(1)
                End Select

            Case "EDEN"
                vTemp = Split(puData.RMSG, ",")
                ' The first field is a value and the second is the transaction ID. The RightFS
                ' test on the value decides whether it is stored as TxnAmt divided by 100 or as
                ' Quantity.
                If UBound(vTemp) > 0 Then
                    puData.CTK_TxnID = vTemp(1)
                    Dim vData As String = vTemp(0)
                    If RightFS(vData, 2) = "00" Then
                        puData.TxnAmt = ValFS(vTemp(0)) / 100
                    Else
                        puData.Quantity = ValFS(vTemp(0))
                    End If
                Else
                    ' A reply with a single field is only logged, and no fields are taken from it.
                    WriteLog(puData.RMSG)
                End If
            Case "CKLP"
                vTemp = Split(puData.RMSG, ",")
                puData.CTK_TxnID = vTemp(0)
            Case "LPAY"
                ' 回應資料格式: TxnID,PAYInfo,CardNo,PointAmt,OnCardAmt,DiscountAmt,CarrierCode[,ORGTxnID]
                vTemp = Split(puData.RMSG, ",")
                ' Missing trailing fields keep their previous values, except CarrierCode, which is
                ' reset to "" before being read.
                puData.CTK_TxnID = vTemp(0)
                If UBound(vTemp) > 0 Then puData.LINE_PayInfo = vTemp(1)
                If UBound(vTemp) > 1 Then puData.LINE_CardNo = vTemp(2)
                If UBound(vTemp) > 2 Then puData.LINE_PointAmt = vTemp(3)
                If UBound(vTemp) > 3 Then puData.LINE_OneCardAmt = vTemp(4)
                If UBound(vTemp) > 4 Then puData.LINE_DiscountAmt = vTemp(5)
                puData.CarrierCode = ""
                If UBound(vTemp) > 5 Then puData.CarrierCode = vTemp(6)
                If UBound(vTemp) > 6 Then
                    ' The original transaction id is kept only for the DRADAVEX customer app; other
                    ' apps leave LINE_ORGTxnID as it was.
                    If gvCustApp = "DRADAVEX" Then puData.LINE_ORGTxnID = vTemp(7)
                End If
        End Select

        ' UPAY is parsed in a second Select because the first Select has no UPAY case. The first
        ' field is OtherPay_RCode and the second is OtherPay_RMsg; the rest depends on TxnType.
        Select Case puData.TKAPID
            Case "UPAY"
                vTemp = Split(puData.RMSG, ",")
                puData.OtherPay_RCode = vTemp(0)
                If UBound(vTemp) > 0 Then puData.OtherPay_RMsg = vTemp(1)
                '
                If puData.TxnType = "ORDERPAY" Then
                    If UBound(vTemp) > 1 Then puData.OtherPay_ROrderNo = vTemp(2)
                    If UBound(vTemp) > 2 Then puData.OtherPay_RStatus = vTemp(3)
                    If UBound(vTemp) > 3 Then puData.OtherPay_RCarrierType = vTemp(4)
                    If UBound(vTemp) > 4 Then puData.OtherPay_RCarrierCode = vTemp(5)
                    If UBound(vTemp) > 5 Then puData.OtherPay_RDntFlag = vTemp(6)
                    If UBound(vTemp) > 6 Then puData.OtherPay_RDntNo = vTemp(7)

                Else
                    ' For a non-ORDERPAY (refund) reply, the third field goes to TKNo, then
                    ' status, then order number.
                    If UBound(vTemp) > 1 Then puData.TKNo = vTemp(2)
                    If UBound(vTemp) > 2 Then puData.OtherPay_RStatus = vTemp(3)
                    If UBound(vTemp) > 3 Then puData.OtherPay_ROrderNo = vTemp(4)

                End If
        End Select

        '
        ReadCTK_Out = True
        '
EXIT_P:
        On Error Resume Next
        ' Closing in EXIT_P also releases the reader on error paths, before a later run deletes
        ' OUT.txt.
        f.Close()
        Exit Function
ERR_P:
        ErrorSave("ReadCTK_Out", "")
        GoTo EXIT_P
        Resume Next
    End Function

    ''' <summary>
    ''' Returns True once OUT.txt exists and has a non-blank line. It reads a copy, OUT_2.txt. If
    ''' the copy or the read raises, the error is logged and False is returned, so ProcCTK keeps
    ''' polling.
    ''' </summary>
    Public Function CheckCTKOUT() As Boolean
        '
        Dim vTemp1, sFile, sFile2 As String
        '
        Dim f As StreamReader
        '
        On Error GoTo ERR_P
        '
        CheckCTKOUT = False
        '
        sFile = "C:\CTK\OUT.txt"
        If Not FileExists(sFile) Then
            Exit Function
        End If
        '
        sFile2 = "C:\CTK\OUT_2.txt"
        FileCopy(sFile, sFile2)
        '
        vTemp1 = ""
        f = New StreamReader(sFile2, System.Text.Encoding.Default)
        Do Until f.EndOfStream
            vTemp1 = f.ReadLine
            If vTemp1.Trim <> "" Then Exit Do
        Loop
        '
        Select Case vTemp1
            Case ""
            Case Else
                CheckCTKOUT = True
        End Select
        '
EXIT_P:
        On Error Resume Next
        f.Close()
        Exit Function
ERR_P:
        ErrorSave("bmCTK_CheckCTKOUT", "")
        GoTo EXIT_P
        Resume Next
    End Function

    ''' <summary>
    ''' Full round trip with CTK.EXE. It checks the guards, writes the request, launches the
    ''' program, waits for the reply, parses it and then, for successful replies of some TKAPIDs,
    ''' adds a VCardLog row. Returns True only when the reply code is "0000" and every step ran
    ''' without error.
    ''' </summary>
    Public Function ProcCTK(ByRef puData As UDT_CTK, Optional ByVal pbWriteVCardLog As Boolean = False) As Boolean
        On Error GoTo ERR_P
        '
        Dim vLoop1, vLoop_cnt As Integer
        Dim vTemp() As String
        '
        ProcCTK = False
        '
        Dim sMsg As String = ""
        Dim logstr As String = ""

        ' Lets pending UI events run before the re-entry check.
        DoEvents()

        '2020/05/28 增加不可重複跑CTK

        If mbFLAG_CTK_RUNNING = True Then
            sMsg = _T("CTK作業進行中, 稍候再試", "")
            frmMsg.ShowMsg(sMsg, "", False)
            WriteLog(sMsg)
            Exit Function
        End If
        mbFLAG_CTK_RUNNING = True

        ' Refuses to start while another CTK process is running. Exiting through EXIT_P clears the
        ' flag set just above.
        If IsProcessRunning("CTK") Then
            sMsg = _T("CTK程式進行中, 請稍後再試", "")
            frmMsg.ShowMsg(sMsg, "", False)
            WriteLog(sMsg)
            GoTo EXIT_P
        End If

        '2020/10/22 改為寫入
        If Trim(puData.TKAPID) = "" Then
            puData.TKAPID = bmBase.getIni("C:\CTK\CTK.ini", "PARAM", "TKAPID")
        End If

        If Not WriteCTK_IN(puData) Then
            sMsg = _T("寫入IN.txt檔失敗", "")
            frmMsg.ShowMsg(sMsg, "", False)
            WriteLog(sMsg)
            GoTo EXIT_P
        End If
        logstr = "WriteCTK_IN OK"

        ' These reply fields are cleared so that a failed run cannot return values from an earlier
        ' call.
        puData.RMSG = ""
        puData.CTK_TxnID = ""
        puData.CTK_RCode = ""
        ' 150 checks of 0.2 seconds is about 30 seconds. CALL_TIME_OUT 10 gives 50 checks, about
        ' 10 seconds.
        vLoop_cnt = 150
        If Val(puData.CALL_TIME_OUT) > 0 Then
            vLoop_cnt = Val(puData.CALL_TIME_OUT) * 5
        End If

        On Error Resume Next
        ' OUT.txt is deleted again right before the launch, so a reply found later comes from this
        ' launch.
        Kill("C:\CTK\Out.txt")

        On Error GoTo ERR_P
        StartProg("C:\CTK\CTK.EXE", "", 0)
        sMsg = "StartDoc CTK."
        ' logstr marks the last stage reached, so ErrorProc reports how far the call got, such as
        ' "bmCTK_ProcCTK:CheckCTKOUT 2".
        WriteLog(sMsg, gLOGFile)

        logstr = "CheckCTKOUT"
        Dim vionce As Boolean = False

        ' Each pass checks for a reply, pauses 0.2 seconds and runs DoEvents so the UI stays
        ' responsive. The loop exits on the first non-blank reply.
        For vLoop1 = 1 To vLoop_cnt
            If CheckCTKOUT() Then
                vionce = True
                Exit For
            End If
            Pause(0.2)
            DoEvents()
        Next

        logstr = "CheckCTKOUT 2"

        ' On timeout, taskkill /F ends every process named ctk.exe, so a hung instance does not
        ' fail the next call's IsProcessRunning check.
        If Not vionce Then
            If puData.RMSG = "" Then
                sMsg = "呼叫票券系統失敗."
            Else
                sMsg = "呼叫票券系統失敗."
                sMsg &= puData.RMSG
            End If
            Shell("taskkill /F /IM ctk.exe ", AppWinStyle.Hide)
            WriteLog(sMsg, gLOGFile)
            WriteAPLog(App.EXEName, "CTK", sMsg, Nothing)
            frmMsg.ShowMsg(sMsg, "", False)
            GoTo EXIT_P
        End If
        ' A short pause follows detection before OUT.txt is parsed.
        Pause(0.2)
        '
        logstr = "CheckCTKOUT Done"
        '
        If Not ReadCTK_Out(puData) Then
            sMsg = "CTK資料讀取有問題: " & puData.RMSG
            WriteLog(sMsg, gLOGFile)
            WriteAPLog(App.EXEName, "CTK", sMsg, Nothing)
            frmSure.ShowMsg(sMsg, "", "N", "", "")
            GoTo EXIT_P
        End If
        logstr = "CTK_RCode: " & puData.CTK_RCode
        '
        Select Case puData.CTK_RCode
            Case "0000"
                ' An LPAY QRYTXN success needs at least two fields. "T1" becomes code "TERR" and
                ' returns False, while "T1,P1" is relabelled PAYMENT so the row below records a
                ' payment.
                If puData.TKAPID = "LPAY" And puData.TxnType = "QRYTXN" Then
                    vTemp = Split(puData.RMSG, ",")
                    If UBound(vTemp) < 1 Then
                        puData.CTK_RCode = "TERR"
                        puData.ErrorMsg = "遠端主機回傳錯誤:" & puData.RMSG
                        WriteLog(puData.ErrorMsg, gLOGFile)
                        WriteAPLog(App.EXEName, "CTK", puData.ErrorMsg, Nothing)
                        GoTo EXIT_P
                    End If
                    puData.TxnType = "PAYMENT"
                End If
            Case Else
                puData.ErrorMsg = "主機回傳錯誤碼:" & puData.CTK_RCode & "," & puData.RMSG
                WriteLog(puData.ErrorMsg, gLOGFile)
                WriteAPLog(App.EXEName, "CTK", puData.ErrorMsg, Nothing)
                GoTo EXIT_P
        End Select

        '
        Dim v_VCARDLOG As New VCardLog
        Select Case puData.TKAPID

            ' CardNo holds the provider transaction ID, and Remark holds the TKAPID plus
            ' LINE_PayInfo.
            Case "LPAY", "CKLP"
                '2020/12/10
                v_VCARDLOG.TxnType = puData.TxnType
                If puData.TKAPID = "CKLP" Then
                    v_VCARDLOG.Remark = "CKLP" & ":" & puData.LINE_PayInfo
                Else
                    v_VCARDLOG.Remark = "LPAY" & ":" & puData.LINE_PayInfo
                End If
                v_VCARDLOG.CardNo = puData.CTK_TxnID
                v_VCARDLOG.POSID = gPOSID
                v_VCARDLOG.TxnPoint = 0
                v_VCARDLOG.TxnAmt = puData.TxnAmt
                v_VCARDLOG.TxnDate = gOPDate
                v_VCARDLOG.TxnDept = gStoreID
                v_VCARDLOG.UserID = gUserID
                '
                v_VCARDLOG.CardNo = puData.CTK_TxnID
                v_VCARDLOG.POSID = gPOSID
                v_VCARDLOG.TxnAmt = puData.TxnAmt

                ' RefCheckNo defaults to the POS ID. A REFUND uses the caller's CheckNo instead,
                ' linking it to the original check.
                v_VCARDLOG.RefCheckNo = gPOSID
                If puData.TxnType = "REFUND" Then v_VCARDLOG.RefCheckNo = puData.CheckNo

                v_VCARDLOG.TxnDate = gOPDate
                v_VCARDLOG.TxnDept = gStoreID
                v_VCARDLOG.UserID = gUserID
                ' Following DRADAVEX_WriteVcardLog's ADD mapping, the link row stores the new ID
                ' in Remark, the original ID in CardNo and "中介" in TxnDept.
                If gvCustApp = "DRADAVEX" Then
                    ' For DRADAVEX, a link row between the original and the new LINE transaction id is
                    ' also written. Its failure is logged and does not stop the payment row.
                    If Not DRADAVEX_WriteVcardLog("LINE內部編號", puData.CTK_TxnID, puData.LINE_ORGTxnID,
                                         "", "", "中介", "ADD",
                                         "", "", "") Then
                        WriteAPLog(App.EXEName, _T("寫入中介LINE內部編號失敗", ""), puData.LINE_ORGTxnID & "\" & puData.CTK_TxnID, Nothing)
                    End If
                End If
                '
                If Not v_VCARDLOG.AddNew(goFC) Then
                    sMsg = "TK作業, " & gPOSID & " : 寫入VCardLog失敗"
                    WriteLog(sMsg, gLOGFile)
                Else
                    puData.VCardLog_RNo = v_VCARDLOG.RNo
                End If
            Case "JKOS"
                ' For JKOS, CardNo holds the parsed JKOS_PayInfo and Remark carries the
                ' transaction ID.
                v_VCARDLOG.TxnType = puData.TxnType
                v_VCARDLOG.Remark = "JKOS" & ":" & puData.CTK_TxnID
                v_VCARDLOG.CardNo = puData.JKOS_PayInfo
                v_VCARDLOG.POSID = gPOSID
                v_VCARDLOG.TxnAmt = puData.TxnAmt
                v_VCARDLOG.RefCheckNo = gPOSID
                If puData.TxnType = "REFUND" Then v_VCARDLOG.RefCheckNo = puData.CheckNo
                v_VCARDLOG.TxnDate = gOPDate
                v_VCARDLOG.TxnDept = gStoreID
                v_VCARDLOG.UserID = gUserID
                '
                If Not v_VCARDLOG.AddNew(goFC) Then
                    sMsg = "JKOS作業, " & gPOSID & " : 寫入VCardLog失敗"
                    WriteLog(sMsg, gLOGFile)
                Else
                    puData.VCardLog_RNo = v_VCARDLOG.RNo
                End If
            Case "PASS"
                ' Only a PAYMENT is recorded, with the caller's TKNo as CardNo. Other PASS types
                ' return True with no row.
                Select Case puData.TxnType
                    Case "PAYMENT"
                        v_VCARDLOG.TxnType = puData.TxnType
                        v_VCARDLOG.Remark = "PASS" & ":" & puData.CTK_TxnID
                        v_VCARDLOG.CardNo = puData.TKNo
                        v_VCARDLOG.POSID = gPOSID
                        v_VCARDLOG.TxnAmt = puData.TxnAmt
                        v_VCARDLOG.RefCheckNo = gPOSID
                        v_VCARDLOG.TxnDate = gOPDate
                        v_VCARDLOG.TxnDept = gStoreID
                        v_VCARDLOG.UserID = gUserID
                        If Not v_VCARDLOG.AddNew(goFC) Then
                            sMsg = "IPASSMONEY作業, " & gPOSID & " : 寫入VCardLog失敗"
                            WriteLog(sMsg, gLOGFile)
                        Else
                            puData.VCardLog_RNo = v_VCARDLOG.RNo
                        End If

                End Select
            Case "EDEN"
                '2020/07/30 增加電子發票 --詢查與取消時, 不寫入主機資料
                Select Case puData.TxnType
                    ' TKSIGN, QUERY and CANCEL write nothing. The other EDEN types store the
                    ' parsed Quantity as TxnPoint.
                    Case "TKSIGN", "QUERY", "CANCEL"
                    Case Else
                        v_VCARDLOG.TxnType = puData.TxnType
                        v_VCARDLOG.Remark = "EDEN" & ":" & puData.CTK_TxnID
                        v_VCARDLOG.CardNo = puData.TKNo
                        v_VCARDLOG.POSID = gPOSID
                        v_VCARDLOG.TxnAmt = puData.TxnAmt
                        v_VCARDLOG.TxnPoint = puData.Quantity
                        v_VCARDLOG.RefCheckNo = gPOSID
                        '
                        v_VCARDLOG.TxnDate = gOPDate
                        v_VCARDLOG.TxnDept = gStoreID
                        v_VCARDLOG.UserID = gUserID
                        '
                        If Not v_VCARDLOG.AddNew(goFC) Then
                            sMsg = "TK作業, " & gPOSID & " : 寫入VCardLog失敗"
                            WriteLog(sMsg, gLOGFile)
                        Else
                            puData.VCardLog_RNo = v_VCARDLOG.RNo
                        End If
                End Select
            Case "UPAY"
                ' ORDERPAY references the order number the reply returns; a refund references the
                ' caller's CheckNo. CardNo ends up as that order number too.
                If puData.TxnType = "ORDERPAY" Then
                    v_VCARDLOG.TxnType = "悠遊付付款"
                    v_VCARDLOG.RefCheckNo = puData.OtherPay_ROrderNo
                Else
                    v_VCARDLOG.TxnType = "悠遊付退款"
                    v_VCARDLOG.RefCheckNo = puData.CheckNo
                End If
                ' Remark keeps the whole raw reply line, header included.
                v_VCARDLOG.Remark = puData.CTK_RData
                v_VCARDLOG.CardNo = puData.CTK_TxnID
                v_VCARDLOG.POSID = gPOSID
                v_VCARDLOG.TxnPoint = 0
                v_VCARDLOG.TxnAmt = puData.TxnAmt
                v_VCARDLOG.TxnDate = gOPDate
                v_VCARDLOG.TxnDept = gStoreID
                v_VCARDLOG.UserID = gUserID
                v_VCARDLOG.CardNo = puData.OtherPay_ROrderNo
                If Not v_VCARDLOG.AddNew(goFC) Then
                    sMsg = "TK作業, " & gPOSID & " : 寫入VCardLog失敗"
                    WriteLog(sMsg, gLOGFile)
                Else
                    puData.VCardLog_RNo = v_VCARDLOG.RNo
                End If


        End Select

        '
        ProcCTK = True
        '
        WriteLog("ProcCTK Done.", gLOGFile)

' Every path after the flag is set ends here, including error paths, so the flag is always
' cleared.
EXIT_P:
        On Error Resume Next
        mbFLAG_CTK_RUNNING = False
        Exit Function
ERR_P:
        ErrorProc("bmCTK_ProcCTK:" & logstr)
        GoTo EXIT_P
        Resume Next
    End Function


    ''' <summary>
    ''' Sends a check's detail when an order row for it exists with UserID 'InLine'. Without that
    ''' row, it returns False with no message and no CTK call.
    ''' </summary>
    Public Function SendCheckINLINE(ByVal pvCheckNo, ByVal pvVIPNo, ByVal pvCheckAmt) As Boolean
        On Error GoTo ERR_P
        Dim v_VCARDLOG As VCardLog
        '
        Dim v_rs, v_rs2 As FitsRS
        Dim vOrderID, vBNo, vItemName
        Dim vCheckNo, sFile
        Dim vNote, vQTY, vAmt As Object
        '
        SendCheckINLINE = False
        '
        Dim vFile
        vFile = "CheckD.txt"
        sFile = "C:\CTK\" & vFile
        ' The old CheckD.txt is deleted first, so an early exit leaves no detail file from an
        ' earlier check.
        If FileExists(sFile) Then Kill(sFile)

        '
        vSQL = "Select remark from orderh where checkno = " & QuotStr(pvCheckNo, False)
        vSQL = vSQL & " and remark <> '' "
        vSQL = vSQL & "   and UserID = 'InLine' "

        '
        v_rs = goFC.Execute(vSQL, 0)
        '
        If v_rs.EOF Then GoTo EXIT_P
        '
        vOrderID = v_rs("Remark") & ""
        vMsg = "SendCheckINLINE_OrderID:" & vOrderID
        WriteLog(vMsg)

        ' With descending order, the first row is the highest BNo not marked deleted. No invoice
        ' gives an empty BNo.
        vSQL = "Select bno from invoice where checkno = " & QuotStr(pvCheckNo, False)
        vSQL = vSQL & " and delmark  <> 'X' "
        vSQL = vSQL & " order by bno desc "
        v_rs = goFC.Execute(vSQL, 0)
        If v_rs.EOF Then
            vBNo = ""
        Else
            vBNo = v_rs("BNo") & ""
        End If


        Dim Q_dot, vCount, vOrderAmt, vJson As Object
        Q_dot = Chr(34)
        vCount = 0
        vOrderAmt = 0
        vJson = ""
        '
        vCheckNo = pvCheckNo & ""
        vSQL = "select itemname  , remark , sum( qty ) as sumQty , sum( amt ) as sumAmt from orderi "
        vSQL = vSQL & " where refcheckno = " & QuotStr(vCheckNo, False)
        ' Negative-price lines and the '開桌' item are left out. Lines are summed per item name and
        ' remark.
        vSQL = vSQL & "   and price >= 0 "
        '
        vSQL = vSQL & "   and itemname <> '開桌' "
        '
        vSQL = vSQL & "   group by itemname , remark "
        vSQL = vSQL & "   order by itemname , remark "
        v_rs2 = goFC.Execute(vSQL, 0)
        '
        vCount = vCount + 1
        vOrderAmt = 0
        While Not v_rs2.EOF
            vNote = v_rs2("Remark") & ""
            vItemName = v_rs2("ItemName") & ""
            vQTY = ValFS(v_rs2("SumQTy") & "")
            vAmt = ValFS(v_rs2("SumAmt") & "")

            If vCount > 1 Then vJson = vJson & ","
            vJson = vJson & "{"
            vJson = vJson & Q_dot & "name" & Q_dot & " : " & Q_dot & vItemName & Q_dot & ","
            ' Quantity and value are written as bare numbers, while name and note are quoted.
            vJson = vJson & Q_dot & "quantity" & Q_dot & " : " & vQTY & ","
            vJson = vJson & Q_dot & "value" & Q_dot & " : " & vAmt & ","
            vJson = vJson & Q_dot & "note" & Q_dot & " : " & Q_dot & vNote & Q_dot
            vJson = vJson & "}"

            vCount = vCount + 1
            v_rs2.MoveNext()
            '
        End While
        ' The file is written even when no lines matched, in which case it is empty.
        Call WriteText(vJson, sFile, Nothing)

        Dim vData As UDT_CTK
        vData.TKAPID = "INLN"
        vData.TxnType = "SENDDATA"
        ' For example, order "OD1", check "C001", no invoice and amount 500 give "OD1,C001,,500".
        vData.CTK_Request = vOrderID & "," & vCheckNo & "," & vBNo & "," & pvCheckAmt
        If Not ProcCTK(vData, False) Then
            frmMsg.ShowMsg(vData.ErrorMsg, "", False)
        Else
            vMsg = "清桌完成"
            frmMsg.ShowMsg(vMsg, "", False)
            ' The accrual row uses the VIP number as CardNo and the check number as RefCheckNo.
            v_VCARDLOG = New VCardLog
            v_VCARDLOG.TxnType = "消費累點"
            v_VCARDLOG.Remark = vData.TKAPID
            v_VCARDLOG.CardNo = pvVIPNo
            v_VCARDLOG.POSID = gPOSID
            v_VCARDLOG.TxnPoint = 0
            v_VCARDLOG.TxnAmt = pvCheckAmt
            v_VCARDLOG.RefCheckNo = pvCheckNo
            v_VCARDLOG.TxnDate = gOPDate
            v_VCARDLOG.TxnDept = gStoreID
            v_VCARDLOG.UserID = gUserID
            If Not v_VCARDLOG.AddNew(goFC) Then
                vMsg = "TK作業, " & gPOSID & " : 寫入VCardLog失敗"
                WriteLog(vMsg, gLOGFile)
            End If
            SendCheckINLINE = True
        End If
EXIT_P:
        On Error Resume Next
        Exit Function
ERR_P:
        ErrorProc("SendCheckINLINE")
        GoTo EXIT_P
        Resume Next
    End Function


    ''' <summary>
    ''' Reads the check's Service and Discount and writes its item detail with service and discount
    ''' lines. It then sends the check to TF_M and records an accrual row on success. When the check
    ''' has no ocheck row, nothing is written or sent and it returns False.
    ''' </summary>
    Public Function SendCheckDTF_M(ByVal pvCheckNo As String, ByVal pvVIPNo As String, ByVal pdCheckAmt As Decimal) As Boolean
        On Error GoTo ERR_P

        Dim vFile As String

        vFile = "CheckD.txt"
        Dim sFile As String = "C:\CTK\" & vFile
        If FileExists(sFile) Then Kill(sFile)

        Dim logmsg As String = "SendCheckDTF_M:" & pvCheckNo

        WriteLog(logmsg)

        Dim v_VCARDLOG As VCardLog
        Dim v_rs, v_rs2 As FitsRS
        Dim vItemName As String

        Dim vOrderAmt As Decimal
        Dim vService As Decimal

        Dim vDiscount As Decimal
        vService = 0
        vDiscount = 0
        vSQL = "Select Service , Discount from ocheck "
        vSQL = vSQL & " where checkno =  " & QuotStr(pvCheckNo, False)
        v_rs = goFC.Execute(vSQL, 0)

        If v_rs.EOF Then
        Else
            vService = ValFS(v_rs("Service") & "")
            ' The stored discount is negated to make a negative line. A negative pdCheckAmt flips
            ' both values: Service 100 and Discount 50 become -100 and 50.
            vDiscount = ValFS(v_rs("Discount") & "") * -1
            If pdCheckAmt < 0 Then
                vService = vService * -1
                vDiscount = vDiscount * -1
            End If

            Dim Q_dot As String
            Q_dot = Chr(34)
            Dim vJson As String
            Dim vCheckNo As String
            Dim vCount, vCount2 As Integer
            vCount = 0
            vCount2 = 0
            Dim vQty As Decimal
            Dim vPrice As Decimal
            vJson = ""
            '
            vCheckNo = pvCheckNo & ""
            vSQL = "select itemname  , price , sum( qty ) as sumQty , sum( amt ) as sumAmt from orderi "
            vSQL = vSQL & " where refcheckno = " & QuotStr(vCheckNo, False)
            ' Lines with refkptype 'NP' are left out. There is no price filter, so negative-price
            ' lines stay.
            vSQL = vSQL & "   and refkptype <> 'NP'  "
            vSQL = vSQL & "   group by itemname , price "
            vSQL = vSQL & "   order by itemname , price "
            v_rs2 = goFC.Execute(vSQL, 0)
            '
            vCount2 = 0
            While Not v_rs2.EOF
                vItemName = v_rs2("ItemName") & ""
                vQty = ValFS(v_rs2("SumQTy") & "")
                vOrderAmt = ValFS(v_rs2("SumAmt") & "")
                vPrice = ValFS(v_rs2("Price") & "")


                ' For a negative check, quantity and total are negated to match the reversed
                ' service and discount.
                If pdCheckAmt < 0 Then
                    vQty = vQty * -1
                    vOrderAmt = vOrderAmt * -1
                End If

                ' Keys are n, p, q, o and t. p and q are written quoted, t is bare, and o is
                ' always an empty array.
                If vCount > 0 Then vJson = vJson & ","
                vJson = vJson & "{"
                vJson = vJson & Q_dot & "n" & Q_dot & " : " & Q_dot & vItemName & Q_dot & ","
                vJson = vJson & Q_dot & "p" & Q_dot & " : " & Q_dot & vPrice & Q_dot & ","
                vJson = vJson & Q_dot & "q" & Q_dot & " : " & Q_dot & vQty & Q_dot & ","
                vJson = vJson & Q_dot & "o" & Q_dot & " : [],"
                vJson = vJson & Q_dot & "t" & Q_dot & " : " & vOrderAmt
                vJson = vJson & "}"


                vCount = vCount + 1
                ' A '點數抵扣' line is followed by an extra "POINTS" object with the quantity sign
                ' flipped again and price and total 0. For example, a summed quantity of -2 gives
                ' POINTS q 2.
                If vItemName = "點數抵扣" Then
                    vItemName = "POINTS"
                    vQty = vQty * -1
                    vPrice = 0
                    vOrderAmt = 0
                    vJson = vJson & ","
                    vJson = vJson & "{"
                    vJson = vJson & Q_dot & "n" & Q_dot & " : " & Q_dot & vItemName & Q_dot & ","
                    vJson = vJson & Q_dot & "p" & Q_dot & " : " & Q_dot & vPrice & Q_dot & ","
                    vJson = vJson & Q_dot & "q" & Q_dot & " : " & Q_dot & vQty & Q_dot & ","
                    vJson = vJson & Q_dot & "o" & Q_dot & " : [],"
                    vJson = vJson & Q_dot & "t" & Q_dot & " : " & vOrderAmt
                    vJson = vJson & "}"
                End If

                v_rs2.MoveNext()
                '
            End While
            '服務費及折扣A6, A7寫入
            If vService <> 0 Then
                vJson = vJson & ","
                vJson = vJson & "{"
                vJson = vJson & Q_dot & "n" & Q_dot & " : " & Q_dot & "服務費" & Q_dot & ","
                vJson = vJson & Q_dot & "p" & Q_dot & " : " & Q_dot & vService & Q_dot & ","
                vJson = vJson & Q_dot & "q" & Q_dot & " : " & Q_dot & "1" & Q_dot & ","
                vJson = vJson & Q_dot & "o" & Q_dot & " : [],"
                vJson = vJson & Q_dot & "t" & Q_dot & " : " & vService
                vJson = vJson & "}"
            End If
            If vDiscount <> 0 Then
                vJson = vJson & ","
                vJson = vJson & "{"
                vJson = vJson & Q_dot & "n" & Q_dot & " : " & Q_dot & "總價折扣" & Q_dot & ","
                vJson = vJson & Q_dot & "p" & Q_dot & " : " & Q_dot & vDiscount & Q_dot & ","
                vJson = vJson & Q_dot & "q" & Q_dot & " : " & Q_dot & "1" & Q_dot & ","
                vJson = vJson & Q_dot & "o" & Q_dot & " : [],"
                vJson = vJson & Q_dot & "t" & Q_dot & " : " & vDiscount
                vJson = vJson & "}"
            End If
            Call WriteText(vJson, sFile, Nothing)

            '來店禮要把-1去除
            '2020/09/30
            If LeftFS(Right(vCheckNo, 2), 1) = "-" Then
                vCheckNo = LeftFS(vCheckNo, Len(vCheckNo) - 2)
            End If

            Dim vData As UDT_CTK
            vData.TKAPID = "TF_M"
            vData.TxnType = "SENDDATA"
            ' The request is the operating date, the trimmed check number, the current time
            ' formatted by FormatFS and the VIP number.
            vData.CTK_Request = gOPDate & "," & vCheckNo & "," &
                                FormatFS(Now(), "YYYY/MM/DD HH:MM:SS") & "," &
                                pvVIPNo
            If Not ProcCTK(vData, False) Then
                ' Code "9900" gets its own wording. Both failure texts are only written to the log
                ' and not shown.
                If vData.CTK_RCode = "9900" Then
                    logmsg = ("無法連結會員資料" & vbCrLf & "是否要重試?")
                Else
                    logmsg = (vData.ErrorMsg & vbCrLf & "是否要重試?")
                End If
                WriteLog(logmsg)
            Else
                ' A negative amount is reported as an accrual cancellation.
                If (ValFS(pdCheckAmt) < 0) Then
                    logmsg = ("會員累點已取消")
                Else
                    logmsg = ("會員累點完成")
                End If
                '2021/09/06 增加charge 額滿不顯示
                If pvVIPNo = "0900000001" Then
                Else
                    frmMsg.ShowMsg(logmsg, "", False)
                End If
                v_VCARDLOG = New VCardLog
                v_VCARDLOG.TxnType = _T("消費累點", "")

                v_VCARDLOG.Remark = vData.TKAPID
                v_VCARDLOG.CardNo = pvVIPNo
                v_VCARDLOG.POSID = gPOSID
                v_VCARDLOG.TxnPoint = 0
                ' The row records the untrimmed pvCheckNo, suffix included, and the signed amount.
                v_VCARDLOG.TxnAmt = pdCheckAmt
                v_VCARDLOG.RefCheckNo = pvCheckNo
                v_VCARDLOG.TxnDate = gOPDate
                v_VCARDLOG.TxnDept = gStoreID
                v_VCARDLOG.UserID = gUserID
                If Not v_VCARDLOG.AddNew(goFC) Then
                    logmsg = "TK作業, " & gPOSID & " : 寫入VCardLog失敗"
                    WriteLog(logmsg, gLOGFile)
                End If
                SendCheckDTF_M = True
            End If
        End If

EXIT_P:
        On Error Resume Next
        Exit Function
ERR_P:
        ErrorProc("SendCheckDTF_M")
        GoTo EXIT_P
        Resume Next
    End Function

    ''' <summary>
    ''' Writes a JSON array of the check's item lines to C:\CTK\OCardD.txt. Each item gets a code
    ''' looked up by name. With no qualifying lines, the old file stays deleted and no new one is
    ''' written.
    ''' </summary>
    Public Sub SendDetail2OCard(ByVal pvCheckNo As String)

        On Error GoTo ERR_P

        Dim vFile As String
        vFile = "OCardD.txt"
        Dim sFile As String = "C:\CTK\" & vFile
        If FileExists(sFile) Then Kill(sFile)

        Dim Q_dot As String
        Q_dot = Chr(34)

        Dim v_rs2, v_rs3 As FitsRS
        Dim vQty1, vPrice, vOrderAmt As Decimal
        Dim vItemName1 As String
        Dim vItemCode, vJson As String

        vSQL = "select itemname  , price , sum( qty ) as sumQty , sum( amt ) as sumAmt from orderi "
        vSQL = vSQL & " where refcheckno = " & QuotStr(pvCheckNo, False)
        vSQL = vSQL & "   and price >= 0 "
        vSQL = vSQL & "   group by itemname , price "
        ' Items whose net quantity is zero or less are dropped, together with negative-price
        ' lines.
        vSQL = vSQL & " having sum(qty) > 0 "
        vSQL = vSQL & "   order by itemname , price "
        v_rs2 = goFC.Execute(vSQL, 0)
        '
        If v_rs2.EOF Then
            GoTo EXIT_P
        End If
        vJson = "["
        While Not v_rs2.EOF
            vItemName1 = v_rs2("ItemName") & ""
            vQty1 = ValFS(v_rs2("SumQTy") & "")
            vOrderAmt = ValFS(v_rs2("SumAmt") & "")
            vPrice = ValFS(v_rs2("Price") & "")
            vSQL = "select itemcode from menuitem"
            vSQL = vSQL & " where itemname =  " & QuotStr(vItemName1, False)
            vSQL = vSQL & "   and itemcode <> '' "

            ' One lookup per item. The first menuitem row with a non-empty code is used, and ""
            ' when none exists.
            v_rs3 = goFC.Execute(vSQL, 0)
            '
            If v_rs3.EOF Then
                vItemCode = ""
            Else
                vItemCode = v_rs3("ItemCode") & ""
            End If

            vJson = vJson & "{"
            vJson = vJson & Q_dot & "item_id" & Q_dot & " : " & Q_dot & vItemCode & Q_dot & ","
            vJson = vJson & Q_dot & "name" & Q_dot & " : " & Q_dot & vItemName1 & Q_dot & ","
            vJson = vJson & Q_dot & "quantity" & Q_dot & " : " & Q_dot & vQty1 & Q_dot & ","
            vJson = vJson & Q_dot & "unit_price" & Q_dot & " : " & Q_dot & vPrice & Q_dot & ","
            vJson = vJson & Q_dot & "sub_total" & Q_dot & " : " & Q_dot & vOrderAmt & Q_dot
            vJson = vJson & "}"

            v_rs2.MoveNext()
            ' A comma is added only when another row follows, so the array has no trailing comma.
            ' All values are written as quoted strings.
            If Not v_rs2.EOF Then
                vJson = vJson & ","
            End If
        End While
        vJson = vJson & "]"
        '
        WriteText(vJson, sFile, Nothing)

EXIT_P:
        On Error Resume Next
        Exit Sub
ERR_P:
        ErrorProc("SendDetail2OCard")
        GoTo EXIT_P
        Resume Next
    End Sub

    '2020/07/16
    Public Function DRADAVEX_WriteVcardLog(ByVal psTxnType As String, ByVal psCardNo As String,
                                      ByVal psCouponNo As String,
                                      ByRef psTicketQTY As String, ByVal psTxnID As String,
                                      ByVal psTxnDept As String,
                                      ByVal psProType As String,
                                      ByVal psRMTID As String,
                                      ByVal psTxnAmt As String,
                                      ByVal psCheckno As String) As Boolean
        ' With "ADD", inserts one VCardLog row from the parameters: Remark takes psCardNo, CardNo
        ' takes psCouponNo, TxnPoint takes psTicketQTY and RefCheckNo takes psTxnID. With
        ' "UPDATE", rewrites existing rows for the reversal types listed below. Any other
        ' psProType, or an unlisted UPDATE type, changes nothing and returns True.
        On Error GoTo ERR_P
        Dim v_VCARDLOG As VCardLog
        Dim vMsg As String
        DRADAVEX_WriteVcardLog = False
        v_VCARDLOG = New VCardLog
        v_VCARDLOG.TxnType = psTxnType
        v_VCARDLOG.Remark = psCardNo
        v_VCARDLOG.CardNo = psCouponNo
        v_VCARDLOG.POSID = gPOSID
        v_VCARDLOG.TxnPoint = ValFS(psTicketQTY & "")
        v_VCARDLOG.RefCheckNo = psTxnID
        v_VCARDLOG.TxnDate = gOPDate
        v_VCARDLOG.TxnDept = psTxnDept
        v_VCARDLOG.UserID = gUserID
        v_VCARDLOG.TxnAmt = ValFS(psTxnAmt & "")
        '
        Select Case psProType
            Case "ADD"
                ' An ADD failure is logged with the transaction and dept and returns False.
                If Not v_VCARDLOG.AddNew(goFC) Then
                    vMsg = _T("扣抵票券作業, ", "") & psTxnID & ": mmrm_tid:" &
                    psTxnDept & _T(" :寫入 VcardLog失敗", "")
                    WriteLog(vMsg)
                    GoTo EXIT_P
                End If
            ' UPDATE does not save the object built above; only the SQL runs. Single quotes in
            ' psCardNo are doubled because it is placed inline, while the other values go through
            ' QuotStr.
            Case "UPDATE"
                Select Case psTxnType
                    Case "核銷沖正"
                        ' Matches by CardNo and TxnDept whatever the current TxnType, so every
                        ' matching row is marked as reversed.
                        vSQL = "UPDATE VCARDLOG set TxnType = '票券核銷被沖正', Remark = '作廢 :" & Replace(psCardNo, "'", "''") & "'"
                        vSQL = vSQL & " WHERE CardNo =" & QuotStr(psCouponNo, False)
                        vSQL = vSQL & " AND TxnDept = " & QuotStr(psRMTID, False)
                        goFC.Execute(vSQL, 0)
                    Case "健康幣沖正"

                        ' Marks every '健康幣抵扣' row of that TxnDept.
                        vSQL = "UPDATE VCARDLOG set TxnType = '健康幣抵扣被沖正', Remark = '作廢 :" & Replace(psCardNo, "'", "''") & "'"
                        vSQL = vSQL & " WHERE TxnDept =" & QuotStr(psRMTID, False)
                        vSQL = vSQL & " AND TxnType = '健康幣抵扣'"
                        goFC.Execute(vSQL, 0)
                    Case "票券銷售沖正"

                        ' Limited to '票券購買' rows with the given dept and coupon number.
                        vSQL = "UPDATE VCARDLOG set TxnType = '票券購買被沖正', Remark = '作廢 :" & Replace(psCardNo, "'", "''") & "'"
                        vSQL = vSQL & " WHERE TxnDept =" & QuotStr(psRMTID, False)
                        vSQL = vSQL & " AND TxnType = '票券購買'"
                        vSQL = vSQL & " AND CardNO = " & QuotStr(psCouponNo, False)
                        goFC.Execute(vSQL, 0)
                    Case "上傳交易明細取消"
                        ' Remark keeps both the card number and the check number, separated by a
                        ' backslash.
                        vSQL = "UPDATE VCARDLOG set TxnType = '上傳交易明細被取消', Remark = '作廢 :" & Replace(psCardNo, "'", "''") & "\" & Replace(psCheckno, "'", "''") & "'"
                        vSQL = vSQL & " WHERE TxnDept =" & QuotStr(psRMTID, False)
                        vSQL = vSQL & " AND TxnType = '上傳交易明細'"
                        goFC.Execute(vSQL, 0)

                    Case "米哥票券核銷沖正"
                        ' Matched by TxnType and RefCheckNo only, with no TxnDept condition.
                        vSQL = "UPDATE VCARDLOG set TxnType = '快一點票券核銷_作廢', Remark = '作廢 :" & Replace(psCardNo, "'", "''") & "'"
                        vSQL = vSQL & " WHERE TxnType = '快一點票券核銷'"
                        vSQL = vSQL & " AND RefCheckNo = " & QuotStr(psCouponNo, False)
                        goFC.Execute(vSQL, 0)

                End Select
        End Select

        DRADAVEX_WriteVcardLog = True
EXIT_P:
        On Error Resume Next
        Exit Function
' Any raised error is passed to ErrorProc and the function returns False, including after a partly
' run UPDATE.
ERR_P:
        ErrorProc("DRADAVEX_WriteVcardLog")
        GoTo EXIT_P
        Resume Next
    End Function

End Module
