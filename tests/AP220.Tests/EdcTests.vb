Imports AP220

''' <summary>
''' The card terminal component fmEDC, as callers reach it (New fmEDC and its public Proc*), against
''' the stand-ins: the bridge programs in C:\ECR\ and C:\ECR2\, the serial terminal on COM3
''' (registry AP7\EDC\*, DAT/registry.sh). They approve with "A" + the last five whole digits of
''' the amount and decline an amount ending in 51.
''' </summary>
Public Class EdcTests

    <Fact>
    Public Sub SerialCardSaleReturnsTheApprovalOfTheAmountAndADeclineItsCode()
        TestEnv.Start()
        Dim loEDC As New fmEDC, lsCard As String = "", lsAppr As String = "", lsResp As String = ""
        TestEnv.Answer("frmMsg", "cmdOK")
        Assert.True(loEDC.ProcCardPay("DIRECT", 1234, lsCard, lsAppr, lsResp))
        Assert.Equal({"4311950000001234", "A01234", "0000"}, {lsCard, lsAppr, lsResp})
        lsResp = ""
        Assert.False(loEDC.ProcCardPay("DIRECT", 1251, lsCard, lsAppr, lsResp))
        Assert.Equal("0051", lsResp)
        ' each sale starts with a fresh request file
        Assert.Equal(1, Split(GetFileText("C:\ECR\in.dat").TrimEnd(), vbCrLf).Length)
        Assert.Contains("000000125100", GetFileText("C:\ECR\in.dat"))
        ' without the amount's place in the request nothing is sent, and no sale is approved
        Dim lsPos As String = GetSetting("AP7", "EDC", "EDCAmountPos", "")
        SaveSetting("AP7", "EDC", "EDCAmountPos", "")
        Try
            Assert.False(New fmEDC().ProcCardPay("DIRECT", 1234, lsCard, lsAppr, lsResp))
        Finally
            SaveSetting("AP7", "EDC", "EDCAmountPos", lsPos)
        End Try
    End Sub

    <Fact>
    Public Sub CardSaleThroughEachBankProgramReturnsTheApprovalOfTheAmount()
        TestEnv.Start()
        Dim loEDC As New fmEDC, loData As fmEDC.UDT_EDCData_EXT, lsCard As String = ""
        ' ecr.exe, ECRTool.exe, vti.exe, ECR32.exe
        For Each lsType As String In {"台新400", "合庫UK", "聯邦VTI", "遠百AS"}
            Assert.True(loEDC.ProcEDC(lsType, 2345, lsCard, loData), lsType & ": " & loData.ErrorMsg)
            Assert.Equal({"4311950000001234", "A02345"}, {lsCard, Trim(loData.ApprCode)})
        Next
        Assert.True(loEDC.ProcECR2("中信400", 2346, lsCard, loData), loData.ErrorMsg)
        Assert.Equal("A02346", Trim(loData.ApprCode))
        ' a declined reply fails the code's read of the reply
        Assert.False(loEDC.ProcEDC("台新400", 2351, lsCard, loData))
        Assert.Equal("EDC刷卡機資料讀取有問題", loData.ErrorMsg)
        ' the types of ECRCOMM.dll (a Windows DLL) end in the error handler
        TestEnv.Answer("frmMsg", "cmdOK")
        Assert.False(loEDC.ProcEDC("中信VF", 2345, lsCard, loData))
        ' 玉山聯信 with the second bank chosen writes 聯信's request (ECRCOMM.dll then fails)
        For Each lbECR2 In {False, True}
            TestEnv.Answer("frmSure", "cmdNo")
            TestEnv.Answer("frmMsg", "cmdOK")
            Assert.False(If(lbECR2, loEDC.ProcECR2("玉山聯信", 2345, lsCard, loData), loEDC.ProcEDC("玉山聯信", 2345, lsCard, loData)))
            Assert.StartsWith("0103", GetFileText(If(lbECR2, "C:\ECR2\in.dat", "C:\ECR\in.dat")))
        Next
    End Sub

    <Fact>
    Public Sub ETicketTerminalCreditSaleIsLoggedAndItsSlipPrints()
        TestEnv.Start()
        Dim loEDC As New fmEDC, loData As fmEDC.UDT_EDCData_EXT
        Assert.True(loEDC.ProcEDC_EXT("聯信電票", fmEDC.EXT_TxnType.CreditCard, "3456", loData), loData.ErrorMsg)
        Try
            Assert.Equal({"0000", "A03456"}, {loData.RespCode, loData.ApprCode})
            Dim loRS As FitsRS = Sql("SELECT TxnType, CardNo, TxnAmt FROM VCardLog WHERE RNo = @p0", loData.VCardLog_RNo)
            Assert.Equal({"銷貨", "4311950000001234", "3456"}, {loRS(0) & "", loRS(1) & "", CDec(loRS(2)).ToString("0")})
            Assert.True(New frmTM88().PrintEDCSlip("127.0.0.1:9100", loData.SlipInfo), loData.SlipInfo)
        Finally
            Sql("DELETE FROM VCardLog WHERE RNo = @p0", loData.VCardLog_RNo)
        End Try
        ' a declined sale: the terminal's code, its reply kept in LOG
        Dim ldStart As Date = Now.AddSeconds(-1)
        Assert.False(loEDC.ProcEDC_EXT("聯信電票", fmEDC.EXT_TxnType.CreditCard, "3451", loData))
        Assert.Equal("連線回應錯誤:0051", loData.ErrorMsg)
        Assert.Contains(IO.Directory.GetFiles(App.Path & "/../LOG", "CHTOut_*.dat"), Function(f) IO.File.GetLastWriteTime(f) >= ldStart)
    End Sub

    <Fact>
    Public Sub SettlementOfTaishin400Completes()
        TestEnv.Start()
        Assert.True(New fmEDC().ProcSettlement("台新400"))
    End Sub

    <Fact>
    Public Sub InterfaceFileCheckPassesThePresentBridgeAndStopsAtAMissingFile()
        TestEnv.Start()
        Dim loEDC As New fmEDC
        Assert.True(loEDC.Check_EDC_LIB("台新400"))
        TestEnv.Answer("frmMsg", "cmdOK")
        Assert.False(loEDC.Check_EDC_LIB("國泰世華"))            ' no C:\ECR\ECR.DAT
    End Sub

    <Fact>
    Public Sub LeavingTheWaitWindowAsksFirstAndEndsTheSaleUnread()
        TestEnv.Start()
        Dim loEDC As New fmEDC, lsCard As String = "", lsAppr As String = "", lsResp As String = ""
        ' not confirmed: the wait goes on and takes the terminal's (declining) reply
        TestEnv.Answer("fmEDC", "cmdExit")
        TestEnv.Answer("frmSure", "cmdNo")
        Assert.False(loEDC.ProcCardPay("DIRECT", 1251, lsCard, lsAppr, lsResp))
        Assert.Equal("0051", lsResp)
        TestEnv.Answer("fmEDC", "cmdExit")
        TestEnv.Answer("frmSure", "cmdYes")
        Assert.False(loEDC.ProcCardPay("DIRECT", 1251, lsCard, lsAppr, lsResp))
        Assert.Equal("", lsResp)
    End Sub
End Class
