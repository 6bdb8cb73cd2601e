''' <summary>
''' The machine-wide settings, in Mono's registry (kept in a temporary folder by the test command).
''' </summary>
<Collection("Registry")>
Public Class MachineSettingsTests

    <Fact>
    Public Sub MachineSettingsReadsBackWhatItSaved()
        MachineSettings.SaveSetting("InstallFolder", "/opt/mivolor")
        Assert.Equal("/opt/mivolor", MachineSettings.ReadSetting("InstallFolder"))
        Assert.Equal(String.Empty, MachineSettings.ReadSetting("NoSuchValue"))
    End Sub

End Class
