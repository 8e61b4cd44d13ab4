''' <summary>
''' INI files through ConfigHelper and Updater.ReadIniValue, served by the kernel32 stand-in.
''' </summary>
Public Class IniTests
    Inherits TempFolderTest

    ''' <summary>
    ''' The file starts out absent, so the first IniWrite creates it.
    ''' </summary>
    Private ReadOnly ini As String = Path.Combine(folder, "landatia.ini")

    <Fact>
    Public Sub IniWriteAndIniReadKeepValuesBySectionAndKey()
        Assert.True(ConfigHelper.IniWrite(ini, "Setup", "VersioneApp", "01.00.00.0001"))
        Assert.True(ConfigHelper.IniWrite(ini, "Directory", "DirectorySource", "C:\Gamma\"))
        ' Writing an existing key again replaces its value rather than adding a line; the header
        ' count below of 2 shows that no section was repeated.
        Assert.True(ConfigHelper.IniWrite(ini, "Setup", "VersioneApp", "01.02.00.0003"))

        ' The lookup ignores case in both the section name and the key name.
        Assert.Equal("01.02.00.0003", ConfigHelper.IniRead(ini, "setup", "VERSIONEAPP"))
        Assert.Equal("C:\Gamma\", ConfigHelper.IniRead(ini, "Directory", "DirectorySource"))
        ' The fourth argument is what a missing key returns; a missing section with no default
        ' returns "".
        Assert.Equal("nessuno", ConfigHelper.IniRead(ini, "Setup", "Manca", "nessuno"))
        Assert.Equal("", ConfigHelper.IniRead(ini, "Manca", "VersioneApp"))
        Assert.Equal(2, IO.File.ReadAllLines(ini).Count(Function(l) l.StartsWith("[")))
    End Sub

    <Fact>
    Public Sub IniReadRaisesErrorsWhenAsked()
        Dim missing As String = Path.Combine(folder, "manca.ini")
        ' With the last argument True, failures throw: a missing file gives a message starting
        ' "Impossibile trovare il file", and a missing key gives one starting "Impossibile
        ' eseguire".
        Assert.StartsWith("Impossibile trovare il file", Assert.Throws(Of Exception)(Function() ConfigHelper.IniRead(missing, "Setup", "VersioneApp", "", True)).Message)
        ' Spaces around "=" and after the value are trimmed, so the read returns "01.00.00.0001".
        IO.File.WriteAllText(ini, "[Setup]" & vbCrLf & "VersioneApp = 01.00.00.0001 " & vbCrLf)
        Assert.Equal("01.00.00.0001", ConfigHelper.IniRead(ini, "Setup", "VersioneApp", "", True))
        Assert.StartsWith("Impossibile eseguire", Assert.Throws(Of Exception)(Function() ConfigHelper.IniRead(ini, "Setup", "Manca", "", True)).Message)
    End Sub

    <Fact>
    Public Sub UpdateLandaTiaIniWritesExistingFilesOnly()
        Dim missing As String = Path.Combine(folder, "manca.ini")
        ' Both update calls need an existing file and throw FileNotFoundException otherwise.
        Assert.Throws(Of FileNotFoundException)(Sub() ConfigHelper.UpdateLandaTiaIni(missing, "Directory", "DirectorySource", "C:\"))
        Assert.Throws(Of FileNotFoundException)(Sub() ConfigHelper.UpdateLandaTiaIniProgramVersion(missing, "01.00"))
        ' An empty but existing file gets past the file check, so the argument checks are reached:
        ' an empty key or version, or a Nothing value, throws ArgumentNullException with the
        ' parameter's name.
        IO.File.WriteAllText(ini, "")
        Assert.Equal("key", Assert.Throws(Of ArgumentNullException)(Sub() ConfigHelper.UpdateLandaTiaIni(ini, "Directory", "", "C:\")).ParamName)
        Assert.Equal("value", Assert.Throws(Of ArgumentNullException)(Sub() ConfigHelper.UpdateLandaTiaIni(ini, "Directory", "DirectorySource", Nothing)).ParamName)
        Assert.Equal("version", Assert.Throws(Of ArgumentNullException)(Sub() ConfigHelper.UpdateLandaTiaIniProgramVersion(ini, "")).ParamName)

        ConfigHelper.UpdateLandaTiaIni(ini, "Directory", "DirectorySource", "C:\Gamma\")
        ' The version is written to Setup/VersioneApp, as the read below shows.
        ConfigHelper.UpdateLandaTiaIniProgramVersion(ini, "02.00.00.0001")
        Assert.Equal("C:\Gamma\", ConfigHelper.IniRead(ini, "Directory", "DirectorySource"))
        Assert.Equal("02.00.00.0001", ConfigHelper.IniRead(ini, "Setup", "VersioneApp"))
    End Sub

    <Fact>
    Public Sub ReadIniValueReadsCheckSetup()
        Dim checksetup As String = Path.Combine(folder, "CHECKSETUP")
        IO.File.WriteAllText(checksetup, "[CheckProcessiStd]" & vbCrLf & "Process0=gamma.exe" & vbCrLf & "[CheckServiceStd]" & vbCrLf & "Service0=GammaSrv" & vbCrLf)
        Dim up As New Updater.Updater()
        ' Updater.ReadIniValue returns "" for a missing key or a missing file instead of throwing.
        Assert.Equal("gamma.exe", up.ReadIniValue(checksetup, "CheckProcessiStd", "Process0"))
        Assert.Equal("GammaSrv", up.ReadIniValue(checksetup, "CheckServiceStd", "Service0"))
        Assert.Equal("", up.ReadIniValue(checksetup, "CheckServiceStd", "Service1"))
        Assert.Equal("", up.ReadIniValue(Path.Combine(folder, "manca"), "CheckServiceStd", "Service0"))
    End Sub
End Class
