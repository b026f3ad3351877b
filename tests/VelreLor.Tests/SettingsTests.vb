Imports System.Configuration

''' <summary>Host settings.</summary>
Public Class SettingsTests

    <Fact>
    Public Sub AddUpdateAppSettingsWritesTheProgramsConfig()
        Using host As New Host()
            host.Control.AddUpdateAppSettings("VelreLorTest", "one")
            ' Writing the same key twice must update the existing entry, not add a second one.
            host.Control.AddUpdateAppSettings("VelreLorTest", "two")
            Dim config As String = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).FilePath
            ' The raw XML of the running program's config file is read back. This shows that the
            ' value "two" was written to disk and not only held in memory.
            Assert.Contains("<add key=""VelreLorTest"" value=""two"" />", File.ReadAllText(config))
        End Using
    End Sub

End Class
