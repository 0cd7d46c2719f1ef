Public Class StartTests
    <Fact>
    Public Sub StartUpReadsTheConfigurationFile()
        UseOwnConfigFolder()
        Dim written As frmMain.configstruc = Nothing
        frmMain.init_config()
        written = config
        written.Projectinfo = Projectinfo
        written.Port = 8099
        written.HostName = "cam.test"
        written.Commands = New String() {"'list','/ls','ls','-l','Text'"}
        SaveConfig(written, configdir() & "\config.xml", False)

        StartUpSteps()

        Assert.Equal(8099, config.Port)
        Assert.Equal("cam.test", config.HostName)
        Assert.Equal("/ls", CurrentCommands(0).address)
        Assert.Equal("ls", CurrentCommands(0).command)
    End Sub
End Class
