Public Class RegCOMServerTests

    <Fact>
    Public Sub MapHKCLasses2HKCUSetsPerUserFlagAndFailsWithoutWindows()
        Environment.SetEnvironmentVariable("OAPERUSERTLIBREG", Nothing)

        Assert.False(New RegCOMServer().MapHKCLasses2HKCU())
        Assert.Equal("1", Environment.GetEnvironmentVariable("OAPERUSERTLIBREG"))
    End Sub

End Class
