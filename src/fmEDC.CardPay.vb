' Runs one card payment and returns the card number, approval code and response code. A type other
' than "DIRECT" is handed to ProcEDC. For "DIRECT", WriteIN_Dat builds a fixed-width request into
' msSendCmd and in.dat, and ProcCardPay sends it over the serial port framed as 2, data, 3 and an
' XOR byte. The form is then shown modally while Timer1_Tick polls EDC_Read, or the user presses
' cmdReadPort, until ReadOut_Dat parses msOutData at the offsets initForm loaded from the
' settings. The handlers report back through the shared msCardNo, msApprCode, msRespCode and mbOK,
' and ProcCardPay reads these after ShowDialog returns.
Option Explicit On
Partial Public Class fmEDC
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Folder holding in.dat and out.dat; initForm creates it if it is missing.
    ''' </summary>
    Private msECR_PATH As String = "C:\ECR\"

    Private msINFile As String = ""
    Private msOutFile As String = ""
    ''' <summary>
    ''' Request text set by WriteIN_Dat and sent by ProcCardPay between the framing bytes.
    ''' </summary>
    Private msSendCmd As String = ""
    ''' <summary>
    ''' Raw response text; ProcCardPay clears it before the dialog, Timer1_Tick fills it through
    ''' EDC_Read, and ReadOut_Dat parses it.
    ''' </summary>
    Private msOutData As String = ""
    ''' <summary>
    ''' Leading request field; initForm replaces a blank value with two spaces so the prefix width
    ''' stays fixed.
    ''' </summary>
    Private msTransType As String = ""
    Private msHostID As String = ""
    'Data Interface

    Public Function ProcCardPay(psEDCType As String, pdAmt As Decimal, ByRef psCardNo As String, ByRef psApprCode As String, ByRef psRespCode As String) As Boolean
        On Error GoTo ErrorHandler
        Dim lsMSG As String
        Dim llOK As Boolean

        Dim lbPacket1 As Byte()
        Dim lbPacket2 As Byte()
        Dim lbPacket3 As Byte()
        Dim lbInData As Byte()
        Dim lsTemp As String

        Dim li As Integer
        Dim liBaudRate As Integer
        Dim liDataBit As Integer
        Dim liParity As Integer
        Dim lo As UDT_EDCData_EXT

        llOK = False
        lsMSG = ""
        ' Shared result fields are cleared so that values from an earlier call cannot come back as
        ' this call's result.
        msEDCType = psEDCType
        msCardNo = ""
        msApprCode = ""
        msRespCode = ""
        If msEDCType = "" Then
            lsMSG = "EDC型別設定錯誤"
            WriteLog(lsMSG)
            GoTo ExitProc
        ElseIf msEDCType <> "DIRECT" Then
            llOK = ProcEDC(msEDCType, pdAmt, msCardNo, lo)
            If Not llOK Then
                lsMSG = "EDC刷卡機連線失敗" + vbCrLf
                lsMSG += "訊息: " + lo.ErrorMsg + vbCrLf
                lsMSG += "是否要繼續作業? "
                ' If the user chooses to go on, execution falls through and the call returns True
                ' with whatever ApprCode and RespCode lo holds.
                If Not frmSure.ShowMsg(lsMSG, "", True) Then GoTo ExitProc
            End If
            msApprCode = lo.ApprCode
            msRespCode = lo.RespCode
        Else
            msINFile = msECR_PATH + "in.dat"
            msOutFile = msECR_PATH + "out.dat"
            miTimeCount = 0
            'Initial la File & Log Grid
            GridFunc.writeFGLog(fgLog, "", "")
            ' Old exchange files are removed so that in.dat and out.dat hold only this
            ' transaction.
            If FileExists(msINFile) Then Kill(msINFile)
            If FileExists(msOutFile) Then Kill(msOutFile)
            'write file "IN.DAT" 
            If Not WriteIN_Dat(psEDCType, pdAmt) Then GoTo ExitProc
            '=================================
            'send to port
            '=================================
            ReDim lbPacket1(0)
            ReDim lbPacket2(0)
            ReDim lbPacket3(0)
            ' The frame is STX (2), the request bytes, ETX (3) and a check byte.
            lbPacket1(0) = 2
            lbPacket2(0) = 3
            lbInData = System.Text.Encoding.Default.GetBytes(msSendCmd)
            '--------------------
            ' Get XOR
            '--------------------
            lbPacket3(0) = 0
            ' The check byte is the XOR of every request byte and then ETX; STX is left out. For
            ' the data "AB": 0x41 Xor 0x42 = 0x03, and 0x03 Xor 0x03 = 0x00.
            For li = 0 To lbInData.Length - 1
                lbPacket3(0) = CByte(lbPacket3(0) Xor lbInData(li))
            Next
            lbPacket3(0) = CByte(lbPacket3(0) Xor lbPacket2(0))
            '--------------------
            ' 開啟PORT
            '--------------------
            Select Case msPortSetting
                Case "7E0", "7E1"
                    liDataBit = 7
                    liParity = 2 'Even
                Case "8N1"
                    liDataBit = 8
                    liParity = 0 'None
                Case Else
                    liDataBit = System.Convert.ToInt32(valFS(Mid(msPortSetting, 1, 1)))
                    Select Case Mid(msPortSetting, 2, 1)
                        Case "E"
                            liParity = 2 'Even
                        Case "N"
                            liParity = 0 'None
                        Case "O"
                            liParity = 1 'Odd
                    End Select
            End Select
            ' initForm already puts "9600" in an empty msBaudRate, so this branch matches that
            ' same default.
            If msBaudRate = "" Then
                liBaudRate = 9600
            Else
                liBaudRate = System.Convert.ToInt32(valFS(msBaudRate))
            End If
            If Not PortOpen(msPort, miPtr, liBaudRate, liParity, 500, liDataBit) Then
                lsMSG = _T("連接EDC埠失敗:", "") & msPort & ", " & liBaudRate & " " & msPortSetting
                WriteLog(lsMSG)
                frmMsg.ShowMsg(lsMSG, "", False)
                GoTo ExitProc
            End If

            ' The writes must keep this order to form STX, data, ETX, check byte.
            PortPut(miPtr, lbPacket1)
            PortPut(miPtr, lbInData)
            PortPut(miPtr, lbPacket2)
            PortPut(miPtr, lbPacket3)
            GridFunc.writeFGLog(fgLog, "傳送訊息", msSendCmd)

            Pause(0.1)
            '--------------------
            ' Read Data
            '--------------------
            lbInData = New Byte(1) {}
            ' The first two reply bytes are only logged as hex; a failed read does not stop the
            ' flow, and polling still starts.
            If Not PortRead(miPtr, lbInData, 2, 0) Then
                GridFunc.writeFGLog(fgLog, _T("EDC回應", ""), _T("讀取錯誤", ""))
            Else
                lsTemp = bmBase.HexDumpA(lbInData, 10, " ")
                GridFunc.writeFGLog(fgLog, _T("EDC處理中", ""), lsTemp)
            End If

            ' 60 ticks at 500 ms give about 30 seconds of polling before Timer1_Tick hides the
            ' form.
            miTimeOut = 60
            miTimeCount = 0
            Timer1.Interval = 500
            Timer1.Enabled = True

            msOutData = ""
            ' mbOK is cleared so that only this dialog's outcome can mark success.
            mbOK = False

            ' Blocks until Timer1_Tick, cmdExit or cmdReadPort hides the form. Only Timer1_Tick
            ' and cmdReadPort set mbOK, and only for response code "0000".
            ShowDialog()
            If Not mbOK Then
                psRespCode = msRespCode
                GoTo ExitProc
            End If
        End If
        psCardNo = msCardNo
        psApprCode = msApprCode
        psRespCode = msRespCode
        llOK = True
' Every path, the error path included, ends here, so the timer is stopped and an open port is
' closed before returning.
ExitProc:
        On Error Resume Next
        Timer1.Enabled = False
        If miPtr <> CType(0, IntPtr) Then PortClose(miPtr)
        Return llOK

ErrorHandler:
        ErrorProc("ProcCardPay")
        Resume ExitProc
        Resume Next
    End Function
    'Direct
    Private Function ReadOut_Dat(psEDCType As String, ByRef pvCardNo As String, ByRef pvApprovalCode As String, ByRef pvResponseCode As String) As Boolean
        On Error GoTo ErrorHandler
        Dim lsData As String
        Dim llOK As Boolean
        llOK = False
        ' The outputs are cleared first, so on failure the caller's shared fields are left empty.
        pvCardNo = ""
        pvApprovalCode = ""
        pvResponseCode = ""

        lsData = msOutData
        If lsData = "" Then
            WriteLog(_T("EDC刷卡: 沒有收到回傳資料", ""))
            GoTo ExitProc
        ElseIf Len(lsData) < 11 Then
            WriteLog(_T("EDC刷卡: 回傳資料長度錯誤", ""))
            GoTo ExitProc
        End If

        Select Case psEDCType
            Case "DIRECT"
                ' Mid returns a shorter or empty string when the response ends before a field, so
                ' a short reply gives short codes without raising an error.
                pvCardNo = Trim(Mid(lsData, 11, 19))
                pvApprovalCode = Mid(lsData, miApprCodePos, miApprCodeLen)
                pvResponseCode = Mid(lsData, miRespCodePos, miRespCodeLen)
            Case Else
                pvCardNo = Trim(Mid(lsData, 11, 19))
        End Select

        WriteLog("EDC刷卡: Out檔資料讀取OK")
        llOK = True
ExitProc:
        On Error Resume Next
        Return llOK

ErrorHandler:
        ErrorProc("ReadOut_Dat")
        Resume ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' Builds a fixed-width request, writes it to in.dat and keeps it in msSendCmd for ProcCardPay
    ''' to send.
    ''' </summary>
    Private Function WriteIN_Dat(psEDCType As String, pdAmt As Decimal, Optional psRtnApprCode As String = "") As Boolean
        On Error GoTo ErrorHandler
        Dim lsData As String
        Dim liLen As Integer
        Dim lsValue As String
        Dim llOK As Boolean
        Dim lsStoreNo As Object
        llOK = False
        lsStoreNo = GetSetting("AP7", "IP", "StoreNo", "")

        ' The first layout is a 10-character sequence, a 3-character code, a 29-space card field,
        ' a 12-digit amount, yyMMdd, HHmmss and 334 spaces: 10+3+29+12+6+6+334 = 400 characters.
        Select Case msDirectType
            Case "聯信400X"
                lsData = "I000000001" '電文序號
                lsData += "N03" '交易代號
                liLen = 29 '卡號欄
                lsData += Space(liLen)
                ' The format rounds the Decimal to whole units before "00" is appended; 123.45
                ' gives "0000000123" and then "000000012300".
                lsValue = pdAmt.ToString("0000000000") & "00"
                lsData += lsValue
                lsData += Format(Now(), "yyMMdd") '交易日期
                lsData += Format(Now(), "HHmmss") '交易時間
                liLen = 334 '查詢時使用的欄位
                lsData += Space(liLen)
            Case Else
                ' The other layout pads after the prefix so the amount starts at the 1-based
                ' miEDCAmountPos, then pads to miMsgLen. With a 4-character prefix, position 20,
                ' length 12 and 144: 15 spaces, amount in 20 to 31, then 113 spaces, for 144 in
                ' total.
                lsData = msTransType
                lsData += msHostID
                ' If miEDCAmountPos is not greater than the prefix length, Space gets a negative
                ' count and raises an error, and the function returns False.
                liLen = miEDCAmountPos - 1 - msTransType.Length - msHostID.Length
                lsData += Space(liLen)
                ' Only amount lengths 12 and 10 produce an amount field.
                If miEDCAmountLen = 12 Then
                    lsValue = pdAmt.ToString("0000000000") & "00"
                ElseIf miEDCAmountLen = 10 Then
                    lsValue = pdAmt.ToString("0000000000")
                End If
                lsData += lsValue
                liLen = miMsgLen - miEDCAmountPos - miEDCAmountLen + 1
                lsData += Space(liLen)
        End Select

        WriteText(lsData, msINFile, Nothing)
        msSendCmd = lsData
        llOK = True
ExitProc:
        On Error Resume Next
        Return llOK

ErrorHandler:
        ErrorSave("WriteIN_Dat", "")
        Resume ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' XORs the bytes of the input in the system default encoding; an empty input returns 0.
    ''' </summary>
    Private Function XorString(psInputStr As String) As Byte
        On Error Resume Next
        Dim lUniBytes As Byte()
        Dim lbXor As Byte
        Dim liPtr As Integer
        XorString = ""

        If psInputStr = "" Then Exit Function
        lUniBytes = System.Text.Encoding.Default.GetBytes(psInputStr)

        lbXor = 0
        For liPtr = 0 To (lUniBytes.Length - 1)
            lbXor = lbXor Xor lUniBytes(liPtr)
        Next
        XorString = lbXor
    End Function

    ''' <summary>
    ''' Reads the port and layout settings once. Numeric values go through valFS, and non-positive
    ''' ones fall back to 144, 58, 6, 76 and 4. EDCAmountPos and EDCAmountLen have no fallback, so
    ''' WriteIN_Dat depends on them being set.
    ''' </summary>
    Private Sub initForm()
        On Error GoTo ErrorHandler
        Dim lsEDCType As String
        Dim lsTemp As String

        lsEDCType = GetSetting("AP7", "IP", "EDC_Type", "")
        msPort = GetSetting("AP7", "EDC", "Port", "")
        msPortSetting = GetSetting("AP7", "EDC", "PortSetting", "")
        msTransType = GetSetting("AP7", "EDC", "TransType", "")
        If Trim(msTransType) = "" Then msTransType = Space(2)
        msHostID = GetSetting("AP7", "EDC", "HostID", "")
        If Trim(msHostID) = "" Then msHostID = Space(2)
        msBaudRate = GetSetting("AP7", "EDC", "BaudRate", "")
        If msBaudRate = "" Then msBaudRate = "9600"
        miMsgLen = System.Convert.ToInt32(valFS(GetSetting("AP7", "EDC", "MsgLen", "")))
        miEDCAmountPos = System.Convert.ToInt32(valFS(GetSetting("AP7", "EDC", "EDCAmountPos", "")))
        miEDCAmountLen = System.Convert.ToInt32(valFS(GetSetting("AP7", "EDC", "EDCAmountLen", "")))
        miApprCodePos = System.Convert.ToInt32(valFS(GetSetting("AP7", "EDC", "ApprCodePos", "")))
        miApprCodeLen = System.Convert.ToInt32(valFS(GetSetting("AP7", "EDC", "ApprCodeLen", "")))
        miRespCodePos = System.Convert.ToInt32(valFS(GetSetting("AP7", "EDC", "RespCodePos", "")))
        miRespCodeLen = System.Convert.ToInt32(valFS(GetSetting("AP7", "EDC", "RespCodeLen", "")))
        msDirectType = GetSetting("AP7", "IP", "DirectType", "")
        If miMsgLen <= 0 Then miMsgLen = 144
        If miApprCodePos <= 0 Then miApprCodePos = 58
        If miApprCodeLen <= 0 Then miApprCodeLen = 6
        If miRespCodePos <= 0 Then miRespCodePos = 76
        If miRespCodeLen <= 0 Then miRespCodeLen = 4
        ' The configuration is logged only when the stored EDC type is "DIRECT".
        If lsEDCType = "DIRECT" Then
            lsTemp = "EDC Port:" & msPort & ", Setting:" & msBaudRate & " " & msPortSetting
            lsTemp += ", MsgLen:" & miMsgLen
            lsTemp += ", TransType:" & msTransType
            lsTemp += ", HostID:" & msHostID

            lsTemp += ", EDCAmountPosLen:" & miEDCAmountPos & "/" & miEDCAmountLen
            lsTemp += ", ApprCodePosLen:" & miApprCodePos & "/" & miApprCodeLen
            lsTemp += ", RespCodePosLen:" & miRespCodePos & "/" & miRespCodeLen
            WriteLog(lsTemp)
        End If

        ' The folder must exist before WriteText creates in.dat or out.dat.
        If Not DirExists(msECR_PATH) Then MkDir(msECR_PATH)
        initCaption(Me, False)
        lblMode.Text = ""
        bmBase.DoEvents()
        Me.Cursor = Cursors.Default
ExitProc:
        On Error Resume Next
        Exit Sub

ErrorHandler:
        ErrorProc("InitForm:")
        Resume ExitProc
        Resume Next
    End Sub

    ''' <summary>
    ''' The timer is disabled during each tick so a slow read or the modal message box cannot
    ''' re-enter. It is re-enabled only while nothing has been read; after the form hides,
    ''' ProcCardPay's exit path turns it off.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As System.EventArgs) Handles Timer1.Tick
        On Error GoTo ErrorHandler
        Dim lsMSG As String

        miTimeCount += 1
        ' Shows the ticks left, e.g. "=> 50" after 10 ticks.
        lblMode.Text = "=> " & CStr(miTimeOut - miTimeCount)
        Timer1.Enabled = False

        ' Once any data arrives, the form hides on every outcome, but mbOK becomes True only for
        ' response code "0000".
        If EDC_Read(miPtr, msOutData) Then
            If Not ReadOut_Dat(msEDCType, msCardNo, msApprCode, msRespCode) Then
                lsMSG = _T("資料欄位讀取錯誤", "")
                WriteLog(lsMSG)
                Me.Hide()
            Else
                ' The raw response goes to out.dat before the code is checked, so rejected replies
                ' are kept too.
                WriteText(msOutData, msOutFile, Nothing)
                If msRespCode <> "0000" Then
                    Me.Hide()
                Else
                    lsMSG = _T("卡號", "") & ":" & msCardNo
                    lsMSG += vbCrLf & _T("回應碼", "") & ":" & msRespCode
                    lsMSG += vbCrLf & _T("授權碼", "") & ":" & msApprCode
                    frmMsg.ShowMsg(lsMSG, "", False)

                    mbOK = True
                    Me.Hide()
                End If
            End If
        Else
            If miTimeCount >= miTimeOut Then
                Me.Hide()
            End If
            Timer1.Enabled = True
        End If
ExitProc:
        On Error Resume Next
        Exit Sub

ErrorHandler:
        ErrorProc("Timer1_Tick")
        Resume ExitProc
        Resume Next
    End Sub

    ''' <summary>
    ''' After confirmation the form hides with mbOK still False, so ProcCardPay returns False.
    ''' </summary>
    Private Sub cmdExit_Click(sender As System.Object, e As System.EventArgs) Handles cmdExit.Click
        On Error GoTo ErrorHandler
        Dim lsMsg As String
        lsMsg = "連線作業中, 是否確定要離開?"
        If Not frmSure.ShowMsg(lsMsg, "", True) Then
            Exit Sub
        End If
        WriteLog("強制結束EDC連線")
        Me.Hide()
ExitProc:
        On Error Resume Next
        Exit Sub

ErrorHandler:
        ErrorProc("cmdExit_Click")
        Resume ExitProc
        Resume Next
    End Sub


    Private Sub fmEDC_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown

    End Sub

    ''' <summary>
    ''' Settings are loaded here, before ProcCardPay can use them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Call initForm()
    End Sub
    ''' <summary>
    ''' Manual read: on success it does what Timer1_Tick does, but a code other than "0000" leaves
    ''' the form open so the user can try again or exit.
    ''' </summary>
    Private Sub cmdReadPort_Click(sender As Object, e As EventArgs) Handles cmdReadPort.Click
        On Error GoTo ErrorHandler
        Dim lsMsg As String
        If Not ECR_Comm(miPtr) Then
            lsMsg = _T("ECR_Comm錯誤", "")
            GridFunc.writeFGLog(fgLog, "", lsMsg)
        ElseIf msOutData = "" Then
            lsMsg = _T("沒有回傳資料", "")
            GridFunc.writeFGLog(fgLog, "", lsMsg)
        ElseIf Not ReadOut_Dat(msEDCType, msCardNo, msApprCode, msRespCode) Then
            lsMsg = _T("資料欄位讀取錯誤", "")
            GridFunc.writeFGLog(fgLog, "", lsMsg)
        Else
            WriteText(msOutData, msOutFile, Nothing)
            If msRespCode <> "0000" Then
                GoTo ExitProc
            End If
            lsMsg = _T("卡號", "") & ":" & msCardNo
            lsMsg += vbCrLf & _T("回應碼", "") & ":" & msRespCode
            lsMsg += vbCrLf & _T("授權碼", "") & ":" & msApprCode
            frmMsg.ShowMsg(lsMsg, "", False)
            mbOK = True
            Me.Hide()
        End If

ExitProc:
        On Error Resume Next
        Exit Sub

ErrorHandler:
        ErrorProc("cmdReadPort_Click")
        Resume ExitProc
        Resume Next
    End Sub

    'New Interface
    Public Structure UDT_EDCData_EXT
        Dim ApprCode As String ' 信用卡交易用 授權碼|悠遊卡交易用 
        Dim HappyGO As String ' 刷卡機若有自製會員, 也可嵌入此欄位
        Dim RespCode As String ' 0000: OK, 其它: NG
        Dim ErrorMsg As String
        Dim TxnType As EXT_TxnType
        Dim TxnMode As EXT_TxnMode
        Dim TxnAmt As String
        Dim CardNo As String ' 信用卡交易用 由刷卡取得或交易序號 | 悠遊卡交易用 卡號
        Dim CarrierCode As String
        Dim CardNo_SHA As String
        Dim HasCarrierCode As String
        Dim CarrierType As String
        Dim TK_ECardType As String
        Dim ROC As String
        Dim TK_PrevAmt As String
        Dim TK_BalanceAmt As String
        Dim TK_PrintCardNo As String
        Dim TK_TransNo As String
        Dim TK_MerchantID As String
        Dim TK_StoreID As String
        Dim TK_DeviceID As String
        Dim TxnDate As String
        Dim TxnTime As String
        Dim OmniID As String
        Dim EC_RespCode As String
        Dim EC_TradNo As String
        Dim EC_SrvTradNo As String
        Dim EC_RefQrCode As String
        Dim VCardLog_RNo As Integer
        Dim SlipInfo As String
    End Structure
    Public Enum EXT_TxnType
        CreditCard = 1 '信用卡
        Ticket_U = 21 '悠遊卡(優惠+儲值)
        Ticket_Y = 23 '悠遊卡(儲值餘額異動)
        Ticket_A = 25 '悠遊卡儲值
        SmartPAY = 2 ' 店頭行動支付
        Wallet = 3 ' 電子錢包
        ECTicket = 50 'EC票證
        ECPay = 70     'EC支付
    End Enum
    Public Enum EXT_TxnMode
        Sale = 1
        Refund = 2
    End Enum


End Class
