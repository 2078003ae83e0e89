Imports AP220

''' <summary>The framework rules the jobs rest on: data layer and text helpers.</summary>
Public Class FrameworkTests

    <Fact>
    Public Sub QueriesGiveTextAndRaiseSqlErrorsToOnErrorHandlers()
        TestEnv.Start()
        Dim loRS As FitsRS = goFC.Execute("SELECT NULL::text AS a, DATE '2024-05-01' AS d, TIMESTAMP '2024-05-01 13:05:09' AS t, 12.5000::numeric(15,4) AS n")
        Assert.Equal("", loRS("a"))
        Assert.Equal("2024/05/01", loRS("D"))
        Assert.Equal("2024/05/01 13:05:09", loRS(2))
        Assert.Equal("12.5", loRS("n"))

        Dim liErr As Integer
        Dim lsDesc As String
        On Error Resume Next
        goFC.Execute("SELECT NoSuchColumn FROM xxPARAM")
        liErr = Err.Number
        lsDesc = Err.Description
        On Error GoTo 0
        Assert.NotEqual(0, liErr)
        Assert.Contains("nosuchcolumn", lsDesc)
    End Sub

    <Fact>
    Public Sub AddNewGivesTheRowItsRNoAndAnEmptyDateGoesAsNull()
        TestEnv.Start()
        Dim loInv As New INVOICE(goFC)
        Dim lsInvNo As String = "FW" & Format(Now, "ddHHmmss")
        loInv("InvNo") = lsInvNo
        loInv("InvAmt") = 315
        loInv("InvDate") = "2024/05/01"
        loInv("OPDate") = ""
        Try
            Assert.True(loInv.AddNew(goFC))
            Dim loRS As FitsRS = Sql("SELECT InvNo, InvAmt, InvDate, OPDate FROM Invoice WHERE RNo = @p0", loInv.RNo)
            Assert.Equal(lsInvNo, loRS("InvNo"))
            Assert.Equal("315", loRS("InvAmt"))
            Assert.Equal("2024/05/01", loRS("InvDate"))
            Assert.Equal("", loRS("OPDate"))
        Finally
            Sql("DELETE FROM Invoice WHERE InvNo = @p0", lsInvNo)
        End Try
    End Sub

    <Fact>
    Public Sub ParametersAreReadAndWrittenWhateverTheLetterCase()
        TestEnv.Start()
        Dim lsID As String = "FwTest" & Format(Now, "ddHHmmss")
        Dim lsValue As String = "x"
        Try
            Assert.False(goFC.GetParamValue(lsID, lsValue))
            Assert.Equal("", lsValue)
            Assert.True(goFC.SetParamValue(lsID, "A1"))
            Assert.True(goFC.SetParamValue(UCase(lsID), "B2"))
            Assert.True(goFC.GetParamValue(LCase(lsID), lsValue))
            Assert.Equal("B2", lsValue)
            Assert.Equal("1", Sql("SELECT count(*) FROM xxPARAM WHERE ParamID = @p0", lsID)(0))
        Finally
            Sql("DELETE FROM xxPARAM WHERE ParamID = @p0", lsID)
        End Try
    End Sub

    <Fact>
    Public Sub FormatFSTakesVB6TokensAndValFSReadsItsNumbersBack()
        Dim ldDate As New Date(2024, 5, 1, 13, 5, 9)
        Assert.Equal("20240501", FormatFS(ldDate, "YYYYMMDD"))
        Assert.Equal("240501_1305", FormatFS("2024/05/01 13:05:09", "YYMMDD_HHmm"))
        Assert.Equal("0501130509", FormatFS(ldDate, "MMDDhhmmss"))
        Assert.Equal("", FormatFS(DBNull.Value, "YYYYMMDD"))
        Assert.Equal("", FormatFS("", "#,##0"))
        Assert.Equal("07", FormatFS("7", "00"))
        Assert.Equal("1,234,568", FormatFS("1234567.5", "#,##0"))
        Assert.Equal("1,234,567.50", FormatFS(1234567.5D, "#,##0.00"))
        Assert.Equal("1234.5", FormatFS(1234.5D, "General Number"))
        Assert.Equal(1234567.5D, ValFS("1,234,567.50"))
        Assert.Equal(0D, ValFS(DBNull.Value))
    End Sub

    <Fact>
    Public Sub ChineseTakesTwoColumnsAndQuotStrDoublesQuotes()
        TestEnv.Start()
        Assert.Equal(7, LenB("牛肉麵A"))
        Assert.Equal("牛肉 ", FixLenLeft("牛肉麵", 5))
        Assert.Equal(" 肉麵", FixLenRight("牛肉麵", 5))
        Assert.Equal("   12", FixLenRight("12", 5))
        Assert.Equal("'O''Brien'", QuotStr("O'Brien"))
        Assert.Equal("O'Brien", goFC.Execute("SELECT " & QuotStr("O'Brien"))(0))
    End Sub
End Class
