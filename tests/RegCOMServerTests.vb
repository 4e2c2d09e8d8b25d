Public Class RegCOMServerTests

    <Fact>
    Public Sub PerUserRegistrationSetsTheFlagAndFailsWithoutWindows()
        Environment.SetEnvironmentVariable("OAPERUSERTLIBREG", Nothing)

        Assert.False(New RegCOMServer().MapHKCLasses2HKCU())
        Assert.Equal("1", Environment.GetEnvironmentVariable("OAPERUSERTLIBREG"))
        ' oleaut32 cannot be loaded here, so nothing was enabled.
        Assert.False(New RegCOMServer().OaEnablePerUserRegistration())
    End Sub

End Class
