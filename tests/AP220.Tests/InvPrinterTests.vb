Imports System.IO
Imports System.Text
Imports AP220

''' <summary>
''' An e-invoice printed by InvPrinter on the T70E2 and on the WP-T810 (the printer
''' stand-in on 127.0.0.1:9100 keeps each job in run/printer), and handed to BKInvoice.exe.
''' </summary>
Public Class InvPrinterTests
    Private Shared ReadOnly mvBig5 As Encoding = Encoding.GetEncoding(950)

    ' Sets registry value BK3\IP\psKey and answers the value it had.
    Private Shared Function SetIP(ByVal psKey As String, ByVal psValue As String) As String
        SetIP = GetSetting("BK3", "IP", psKey, "")
        If psValue = "" Then DeleteSetting("BK3", "IP", psKey) Else SaveSetting("BK3", "IP", psKey, psValue)
    End Function

    ' The printer job (file name without extension) written since pdFrom whose bytes hold psMark.
    Private Shared Function PrinterJob(ByVal pdFrom As Date, ByVal psMark As String) As String
        For liTry As Integer = 1 To 50
            For Each lsFile As String In Directory.GetFiles(Path.Combine(App.Path, "..", "run", "printer"), "*.txt")
                If File.GetLastWriteTime(lsFile) >= pdFrom.AddSeconds(-1) AndAlso
                   mvBig5.GetString(File.ReadAllBytes(Path.ChangeExtension(lsFile, ".bin"))).Contains(psMark) Then
                    Return Path.ChangeExtension(lsFile, Nothing)
                End If
            Next
            Threading.Thread.Sleep(100)
        Next
        Throw New Xunit.Sdk.XunitException("no printer job with " & psMark)
    End Function

    <Fact>
    Public Sub ReprintOnT70E2PrintsTheStoredInvoiceWithBarcodeAndQRCodes()
        TestEnv.Start()
        Dim lsInvNo As String = "TA" & Format(Now, "ddHHmmss")
        Dim lsType As String = SetIP("InvPrintType", "T70E2")
        Dim lsPort As String = SetIP("InvPrintPort", "127.0.0.1:9100")
        Try
            Sql("INSERT INTO xxPARAM (ParamID, ParamValue) VALUES ('InvHead0', '測試門市'), ('InvHead1', '53212539') ON CONFLICT (ParamID) DO UPDATE SET ParamValue = EXCLUDED.ParamValue")
            Sql("INSERT INTO Invoice (OPDate, InvDate, InvNo, CheckNo, BNo, InvAmt, POSID, StoreID, FileDate) VALUES (@p0, @p0, @p1, 'C0520001', '24549210', 315, '01', 'S01', @p2)",
                "2024/05/20", lsInvNo, "2024-05-20 12:34:56")
            Sql("INSERT INTO InvE (InvNo, ListNo, LineType, LineText) VALUES (@p0, 0, 'Random', '7391'), (@p0, 0, 'InvPreTaxAmt', '300'), (@p0, 1, '', '牛肉麵:1:200: :210'), (@p0, 2, '', '紅茶:3:35: :105')", lsInvNo)
            ' as the invoice reprint of fmAP220 does it
            Dim lsFileDate As String = FormatFS(Sql("select filedate from invoice where invno = @p0", lsInvNo)("filedate"), "yyyy/MM/dd HH:mm:ss")
            Dim loInv As New InvPrinter
            Dim lsItems As New List(Of String)
            Dim ldFrom As Date = Now
            Assert.True(getInvData(lsInvNo, loInv, lsItems))
            TestEnv.Answer("frmMsg", "cmdOK")   ' QRDLL.dll, the AES of the QR code, is not to be had: QRCodeAES shows its error
            Assert.True(loInv.PrintInv_T70E2(lsItems, True, lsFileDate))

            Dim lsJob As String = File.ReadAllText(PrinterJob(ldFrom, lsInvNo) & ".txt")
            Assert.Contains("TA-" & Mid(lsInvNo, 3), lsJob)
            Assert.Contains("2024-05-20 12:34:56  格式:25 補印", lsJob)    ' the time it was issued
            Assert.Contains("隨機碼:7391", lsJob)
            Assert.Contains("總計:315", lsJob)
            Assert.Contains("[BAR 69 11306" & lsInvNo & "7391]", lsJob)
            ' invoice no., ROC date, random code, sales and total amount in hex, buyer, seller
            Assert.Contains("[QR " & lsInvNo & "1130520" & "7391" & "0000012C" & "0000013B" & "24549210" & "53212539", lsJob)
            Assert.Contains(":**********:2:2:1:牛肉麵:1:200:紅茶:3:35", lsJob)
            ' the sales detail fills the printer's 32 columns (a Chinese character takes two)
            Dim lsLines() As String = Split(lsJob, vbLf)
            Assert.Equal(32, LenB(lsLines.First(Function(l) l.StartsWith("牛肉麵"))))
            Assert.Equal(32, LenB(lsLines.First(Function(l) l.StartsWith("總計"))))
        Finally
            Sql("DELETE FROM InvE WHERE InvNo = @p0", lsInvNo)
            Sql("DELETE FROM Invoice WHERE InvNo = @p0", lsInvNo)
            Sql("DELETE FROM xxPARAM WHERE ParamID IN ('InvHead0', 'InvHead1')")
            SetIP("InvPrintType", lsType)
            SetIP("InvPrintPort", lsPort)
        End Try
    End Sub

    <Fact>
    Public Sub WPT810PrintsItsSampleInvoiceOnTheSerialPort()
        TestEnv.Start()
        Dim lsPort As String = SetIP("InvPrintPort", "COM7")
        Dim lsKey As String = SetIP("QRCode", "0123456789ABCDEF0123456789ABCDEF")
        Environment.SetEnvironmentVariable("AP7_COM7", "127.0.0.1:9100")
        Try
            Dim ldFrom As Date = Now
            Assert.True(New InvPrinter().PrintByWPT810("B"))    ' the one-letter form prints its sample invoice
            Dim lbJob() As Byte = File.ReadAllBytes(PrinterJob(ldFrom, "AB-12001688") & ".bin")
            Assert.Contains("總計:100", mvBig5.GetString(lbJob))
            Assert.Contains("買方:12345678", mvBig5.GetString(lbJob))
            ' the QR code (UTF-8): invoice no., ROC date, random code, amounts in hex, buyer, seller, AES
            Assert.Matches("AB1200168810609099876" & "00000064" & "00000064" & "12345678" & "12345678" &
                           "[A-Za-z0-9+/]{22}==:\*{10}:1:1:1:餐飲費:1:100:", Encoding.UTF8.GetString(lbJob))
        Finally
            Environment.SetEnvironmentVariable("AP7_COM7", Nothing)
            SetIP("InvPrintPort", lsPort)
            SetIP("QRCode", lsKey)
        End Try
    End Sub

    <Fact>
    Public Sub PrintInvHandsTheInvoiceToBKInvoiceAndTakesItsAnswer()
        TestEnv.Start()
        Dim loInv As New InvPrinter
        loInv.CheckNo = ""
        Assert.False(loInv.PrintInv())
        Assert.Equal("帳單號碼為空值", loInv.ErrorMsg)

        loInv.CheckNo = "T" & Format(Now, "MMddHHmmss")
        loInv.BNo = "24549210"
        loInv.INVE_SetInvAmt = "315"
        loInv.INVE_CarrierCode = "/ABC+123"
        loInv.INVE_CarrierType = "3J0002"
        Assert.True(loInv.PrintInv())
        Assert.Equal("0", loInv.ErrorCode)
        Assert.Equal(loInv.CheckNo & "|24549210|||||315|/ABC+123|3J0002|||||||||",
                     File.ReadAllLines(Path.Combine(gWorkDir, "Inv_IN.txt"), mvBig5)(0))
        Assert.Equal(loInv.CheckNo & "|315|OK", File.ReadAllLines(Path.Combine(gWorkDir, "Inv_Out.txt"))(0))
    End Sub
    ' setInvPrinter: the head skip and the tail jump of the xxPARAM rows each reach their own member.
    <Fact>
    Public Sub SetInvPrinterTakesHeadSkipAndTailJumpApart()
        TestEnv.Start()
        Dim loPrn As New InvPrinter
        goFC.SetParamValue("InvHeadSkip", "2")
        goFC.SetParamValue("InvTailJump", "5")
        setInvPrinter("", "127.0.0.1:9100", loPrn)
        Assert.Equal(2, loPrn.piInvHeadSKip)
        Assert.Equal(5, loPrn.piInvTailJump)
    End Sub
End Class
