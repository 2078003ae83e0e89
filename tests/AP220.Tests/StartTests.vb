Imports AP220

Public Class StartTests
    <Fact>
    Public Sub StartConnectsAndTakesTheBusinessDateFromXXPARAM()
        TestEnv.Start()
        Assert.True(goFC.IsOpen)
        Assert.Equal(Sql("SELECT ParamValue FROM xxPARAM WHERE ParamID = @p0", "OPDate")(0), gOPDate)
    End Sub

    <Fact>
    Public Sub RightsCheckRefusesAGroupWithoutTheProgram()
        TestEnv.Start()
        Dim lsErr As String = ""
        Sql("INSERT INTO ID_USER (UserID, UserName, UserPwd, GrpID) VALUES (@p0, @p1, '', @p2) ON CONFLICT DO NOTHING", "guest", "guest", "GUEST")
        SaveSetting("SYS", "ID", "UserID", "guest")
        Try
            Assert.False(SetRight("AP220", lsErr, Nothing))
            Assert.NotEqual("", lsErr)
        Finally
            SaveSetting("SYS", "ID", "UserID", "admin")
            SetRight("AP220", lsErr, Nothing)
        End Try
    End Sub
End Class
