''' <summary>
''' CheckUpdate on a client and server tree named by the settings file beside the test assembly.
''' Paths are written as on Windows, folders ending in a backslash.
''' </summary>
Public Class CheckUpdateTests
    Implements IDisposable

    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "gu_check_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' CheckUpdate reads its paths from exactly this file name in the base folder, so each test
    ''' rewrites it in the constructor and deletes it in Dispose.
    ''' </summary>
    Private ReadOnly settingsFile As String = AppDomain.CurrentDomain.BaseDirectory & "GammaUpdaterService.exe.config"
    Private ReadOnly client As String = root & "\client\"
    Private ReadOnly server As String = root & "\server\"

    Public Sub New()
        ' LoadConfigSettings drops the first character of LandaTiaFileIniPath, so the leading
        ' backslash leaves FRAMEWORK\EXE\landatia.ini to append to the client and server paths.
        ConfigHelper.WriteSetting(New Dictionary(Of String, String) From {
            {"GammaClientPath", client}, {"GammaServerPath", server}, {"CrystalPathClient", root & "\crystal\"},
            {"LandaTiaFileIniPath", "\FRAMEWORK\EXE\landatia.ini"}}, settingsFile)
        ' The module methods enumerate the server's EXE folder, so it must exist. The client
        ' folder is left to SetVersion or to CheckUpdate's first-install branch.
        Directory.CreateDirectory(server & "FRAMEWORK\EXE")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(settingsFile)
        Directory.Delete(root, True)
    End Sub

    ''' <summary>
    ''' Creating the EXE folder keeps CheckUpdate from treating the client as a first install.
    ''' Without a build argument, any VERSIONESETUP written earlier stays in place.
    ''' </summary>
    Private Sub SetVersion(folder As String, version As String, Optional build As String = Nothing)
        Directory.CreateDirectory(folder & "FRAMEWORK\EXE")
        ConfigHelper.IniWrite(folder & "FRAMEWORK\EXE\landatia.ini", "Setup", "VersioneApp", version)
        If build IsNot Nothing Then ConfigHelper.IniWrite(folder & "FRAMEWORK\EXE\VERSIONESETUP", "Setup", "BuildSetup", build)
    End Sub

    Private Sub WriteModules(file As String, ParamArray rows() As String)
        IO.File.WriteAllLines(server & "FRAMEWORK\EXE\" & file, rows)
    End Sub

    <Fact>
    Public Sub VersionsDecideWhetherTheClientIsUpToDate()
        ' Client 01.00.00.0001 sorts before server 01.01.00.0002, so IsUpdate is False. Part
        ' "0001" is below "0002", so IsUpdatePers is False.
        SetVersion(server, "01.01.00.0002", "12")
        SetVersion(client, "01.00.00.0001")
        Using check As New CheckUpdate()
            Assert.False(check.IsUpdate)
            Assert.False(check.IsUpdatePers)
            Assert.Equal("01.01.00.0002", check.ServerVersion)
        End Using

        ' Equal versions fall through to the builds, and "0000000005" is below "0000000012". Equal
        ' fourth parts make IsUpdatePers True.
        SetVersion(client, "01.01.00.0002", "5")
        Using check As New CheckUpdate()
            Assert.False(check.IsUpdate)
            Assert.True(check.IsUpdatePers)
        End Using

        SetVersion(client, "01.01.00.0002", "12")
        Assert.True(New CheckUpdate().IsUpdate)

        ' A newer client gives IsUpdate True, but its fourth part "0001" is still below "0002".
        SetVersion(client, "02.00.00.0001", "1")
        Using check As New CheckUpdate()
            Assert.True(check.IsUpdate)
            Assert.False(check.IsUpdatePers)
        End Using
    End Sub

    <Fact>
    Public Sub AClientWithoutFrameworkExeIsNewAndGetsTheFolder()
        SetVersion(server, "01.01.00.0002")
        Using check As New CheckUpdate()
            Assert.True(check.IsUpdate)
            ' The client ini is absent, so ReadVersion returns the fallback version.
            Assert.Equal("00.00.00.0000", check.ClientVersion)
        End Using
        Assert.True(Directory.Exists(client & "FRAMEWORK\EXE"))
    End Sub

    <Fact>
    Public Sub ModuleListsFollowTheVersionsAndTheFirstNameWins()
        SetVersion(server, "01.01.00.0002")
        SetVersion(client, "01.00.00.0001")
        WriteModules("Moduli.csv", "Contabilita;CONTAB", "Magazzino;MAGAZ")
        WriteModules("Moduli_extra.csv", "Extra;EXTRA", "Contabilita;ALTRO")
        WriteModules("Moduli_pers.csv", "Pers;PERS")

        ' Both flags are False and both files exist. Moduli.csv and Moduli_pers.csv are read, then
        ' Moduli_extra.csv, with the pers file skipped in the loop.
        Using behind As New CheckUpdate()
            Assert.Equal({"ALTRO", "CONTAB", "EXTRA", "MAGAZ", "PERS"}, behind.CreateModuleList().OrderBy(Function(m) m))
            ' Column 0 lists Contabilita twice, so the five names hold four distinct values.
            Assert.Equal(4, behind.CreateModuleList(0).Distinct().Count())
            Dim dictionary = behind.CreateModuleDictionary(False)
            Assert.Equal("CONTAB", dictionary("Contabilita"))
            Assert.Equal({"Contabilita", "Extra", "Magazzino", "Pers"}, dictionary.Keys.OrderBy(Function(m) m))
        End Using

        ' Version 01.00.00.0002 keeps IsUpdate False but makes IsUpdatePers True, so PERS is left
        ' out.
        SetVersion(client, "01.00.00.0002")
        Using persCurrent As New CheckUpdate()
            Assert.Equal({"CONTAB", "EXTRA", "MAGAZ", "ALTRO"}.OrderBy(Function(m) m), persCurrent.CreateModuleList().OrderBy(Function(m) m))
        End Using

        ' IsUpdate is True and IsUpdatePers False, so only the pers file is read. The dictionary
        ' is empty unless install is True.
        SetVersion(client, "01.02.00.0001")
        Using ahead As New CheckUpdate()
            Assert.Equal({"PERS"}, ahead.CreateModuleList())
            Assert.Empty(ahead.CreateModuleDictionary(False))
            Assert.Equal(4, ahead.CreateModuleDictionary(True).Count)
        End Using

        SetVersion(client, "01.02.00.0002")
        Assert.Empty(New CheckUpdate().CreateModuleList())
    End Sub

    <Fact>
    Public Sub AClientIniThatCannotBeWrittenIsReported()
        SetVersion(server, "01.01.00.0002")
        SetVersion(client, "01.00.00.0001")
        Dim ini As String = client & "FRAMEWORK\EXE\landatia.ini"
        Dim immutable As Action(Of String) = Sub(flag) Process.Start("chattr", flag & " " & ini.Replace("\", "/")).WaitForExit()
        immutable("+i")
        Try
            ' Assert.Throws matches the exact type, so both calls must raise a plain Exception.
            Assert.Throws(Of Exception)(Sub() ConfigHelper.UpdateLandaTiaIni(ini, "Directory", "DirectorySource", client))
            Using check As New CheckUpdate()
                Assert.Throws(Of Exception)(Sub() check.UpdateLandaTiaIni())
            End Using
        Finally
            ' This runs in Finally, so the flag is always cleared and Dispose can delete the tree.
            immutable("-i")
        End Try
        Assert.Equal("01.00.00.0001", ConfigHelper.IniRead(ini, "Setup", "VersioneApp"))
    End Sub
End Class
