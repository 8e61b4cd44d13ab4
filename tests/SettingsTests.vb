''' <summary>
''' The settings job (MySettigns) and ConfigHelper's appSettings calls with their error paths.
''' </summary>
Public Class SettingsTests
    Inherits TempFolderTest

    ''' <summary>
    ''' A path in the test folder; each test writes it afresh.
    ''' </summary>
    Private ReadOnly file As String = Path.Combine(folder, "GammaUpdaterService.exe.config")

    <Fact>
    Public Sub WriteConfigCreatesTheFileAndReadConfigGetsTheValuesBack()
        Dim written As New MySettigns(file)
        written.GammaClientPath = "C:\Gamma\Client\"
        written.PortClient = "8123"
        written.IsConfigured = True
        written.DiffUpdate = False
        ' WriteConfig creates the file with a key for every property; properties left unset are
        ' saved as "", as GammaServerPath shows below.
        written.WriteConfig()

        Dim read As New MySettigns(file)
        read.ReadConfig()
        Assert.Equal("C:\Gamma\Client\", read.GammaClientPath)
        Assert.Equal("8123", read.PortClient)
        ' Boolean properties round-trip through the file.
        Assert.True(read.IsConfigured)
        Assert.False(read.DiffUpdate)
        Assert.Equal("", read.GammaServerPath)
        ' ReadConfigFormFile reads the same value as MySettigns.ReadConfig.
        Assert.Equal("8123", ConfigHelper.ReadConfigFormFile(file, "PortClient"))
    End Sub

    <Fact>
    Public Sub ReadConfigOfAFileWithoutAKeyFails()
        Dim written As New MySettigns(file)
        written.WriteConfig()
        ' Removing one key makes ReadConfig throw an Exception whose message starts with that
        ' key's name.
        ConfigHelper.RemoveSetting("LogFilePath", ConfigHelper.LoadConfigDocument(file), file)

        Dim ex = Assert.Throws(Of Exception)(Sub() Call New MySettigns(file).ReadConfig())
        Assert.StartsWith("LogFilePath", ex.Message)
    End Sub

    <Fact>
    Public Sub AppSettingsCallsWriteReadAndRemoveKeys()
        ConfigHelper.CreateConfigFile(file)
        Dim doc As XmlDocument = ConfigHelper.LoadConfigDocument(file)
        ConfigHelper.WriteSetting("IpClient", "127.0.0.1", doc, file)
        ' Writing an existing key replaces its value; the dictionary overload then writes several
        ' keys at once and loads the file itself.
        ConfigHelper.WriteSetting("IpClient", "10.0.0.1", doc, file)
        ConfigHelper.WriteSetting(New Dictionary(Of String, String) From {{"PortClient", "9000"}, {"IpClient", "0.0.0.0"}}, file)

        Assert.Equal("0.0.0.0", ConfigHelper.ReadConfigFormFile(file, "IpClient"))
        ' The list overload returns a dictionary keyed by the names asked for, while the
        ' dictionary overload fills the values of the dictionary it is given.
        Dim values = ConfigHelper.ReadConfigFormFile(file, New List(Of String) From {"PortClient", "IpClient"})
        Assert.Equal("9000", values("PortClient"))
        Dim keys As New Dictionary(Of String, String) From {{"PortClient", ""}}
        ConfigHelper.ReadConfigFormFile(keys, file)
        Assert.Equal("9000", keys("PortClient"))

        ConfigHelper.RemoveSetting("IpClient", ConfigHelper.LoadConfigDocument(file), file)
        ' ReadConfigFromFile returns "" for a missing key, whereas the list overload of
        ' ReadConfigFormFile throws.
        Assert.Equal("", ConfigHelper.ReadConfigFromFile(file, "IpClient"))
        ' Only the PortClient element is left after IpClient is removed.
        Assert.Equal(1, ConfigHelper.LoadConfigDocument(file).SelectNodes("//add").Count)

        IO.File.WriteAllText(file, "<configuration><connectionStrings><add name=""Gamma"" connectionString=""x"" /></connectionStrings>" &
            "<appSettings><add key=""IpClient"" value=""127.0.0.1"" /></appSettings></configuration>")
        ' Add elements outside appSettings are ignored when a key is read.
        Assert.Equal("127.0.0.1", ConfigHelper.ReadConfigFromFile(file, "IpClient"))
    End Sub

    <Fact>
    Public Sub AppSettingsCallsReportMissingFileSectionAndKey()
        Dim missing As String = Path.Combine(folder, "none.config")
        ' Every call that opens a missing file throws.
        Assert.Equal("No configuration file found.", Assert.Throws(Of Exception)(Function() ConfigHelper.LoadConfigDocument(missing)).Message)
        Assert.Throws(Of Exception)(Function() ConfigHelper.ReadConfigFormFile(missing, "PortClient"))
        Assert.Throws(Of Exception)(Function() ConfigHelper.ReadConfigFromFile(missing, "PortClient"))

        IO.File.WriteAllText(file, "<configuration><other/></configuration>")
        Dim doc As XmlDocument = ConfigHelper.LoadConfigDocument(file)
        ' Without an appSettings section, WriteSetting throws an Exception with this message,
        ' while RemoveSetting throws InvalidOperationException.
        Assert.Equal("appSettings section not found in config file.", Assert.Throws(Of Exception)(Sub() ConfigHelper.WriteSetting("k", "v", doc, file)).Message)
        Assert.Throws(Of InvalidOperationException)(Sub() ConfigHelper.RemoveSetting("k", doc, file))
        Assert.Throws(Of Exception)(Function() ConfigHelper.ReadConfigFormFile(file, "k"))

        ' After CreateConfigFile the section exists, so the errors below are about missing keys.
        ConfigHelper.CreateConfigFile(file)
        Assert.Equal("The key Nessuna does not exist.", Assert.Throws(Of Exception)(Sub() ConfigHelper.RemoveSetting("Nessuna", ConfigHelper.LoadConfigDocument(file), file)).Message)
        ' The message starts with the missing key's name followed by a space.
        Assert.StartsWith("PortClient ", Assert.Throws(Of Exception)(Function() ConfigHelper.ReadConfigFormFile(file, New List(Of String) From {"PortClient"})).Message)
    End Sub
End Class
