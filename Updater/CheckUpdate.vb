' Decides whether a client installation is behind a server copy and gathers the module entries
' that should be brought over. The constructor loads the client, server and a third folder from
' the service's config file. It then reads each side's application version and zero-padded setup
' build, and sets IsUpdate through CheckVersion and IsUpdatePers through CheckVersionPers. Those
' two flags, where True means the client is current, decide which module CSV files
' CreateModuleList and CreateModuleDictionary read from the server folder, so those methods depend
' on construction having run. UpdateLandaTiaIni and SetUninstalGammaEntry then record the server
' version in the client ini and in the registry.
Imports System.IO
Imports Proxy

Public Class CheckUpdate
    Implements IDisposable
    ''' <summary>
    ''' Root folders used as bare prefixes for every path built here, so they are expected to end
    ''' with a separator.
    ''' </summary>
    Dim clientPath As String
    Dim serverPath As String
    Dim gammaFileIni As String
    Dim crystalClientPath As String
    Dim isUp As Boolean
    Dim isUpPers As Boolean
    Dim cliVer As String
    Dim serVer As String
    ''' <summary>
    ''' Either empty or a build number padded to ten digits.
    ''' </summary>
    Dim cliBuild As String
    Dim serBuild As String
    Private disposedValue As Boolean = False
    Dim MySett As MySettigns


    ''' <summary>
    ''' A missing client FRAMEWORK\EXE folder counts as a first install: the folder is created and
    ''' IsUpdate is forced True without consulting versions. If creation fails, the error is
    ''' swallowed and the versions decide.
    ''' </summary>
    Sub New()
        Dim IsFirstInstall As Boolean = False

        LoadConfigSettings()

        Try
            If Not IO.Directory.Exists(clientPath & "FRAMEWORK\EXE\") Then
                IO.Directory.CreateDirectory(clientPath & "FRAMEWORK\EXE\")
                IsFirstInstall = True
            End If
        Catch
            ' permessi errati
        End Try

        cliVer = ReadVersion(clientPath & gammaFileIni)

        cliBuild = ""

        Try
            ' The build is reformatted to ten digits, e.g. 42 becomes 0000000042, so the string
            ' comparison in CheckVersion orders builds numerically. A missing file or a
            ' non-numeric value leaves it empty.
            If File.Exists(clientPath & "FRAMEWORK\EXE\VERSIONESETUP") Then cliBuild = Long.Parse(ConfigHelper.IniRead(clientPath & "FRAMEWORK\EXE\VERSIONESETUP", "Setup", "BuildSetup", "", False)).ToString("0000000000")
        Catch
            'version setup non trovata/vecchia
        End Try

        serVer = ReadVersion(serverPath & gammaFileIni)

        serBuild = ""

        Try
            If File.Exists(serverPath & "FRAMEWORK\EXE\VERSIONESETUP") Then serBuild = Long.Parse(ConfigHelper.IniRead(serverPath & "FRAMEWORK\EXE\VERSIONESETUP", "Setup", "BuildSetup", "", False)).ToString("0000000000")
        Catch
            'version setup non trovata/vecchia
        End Try

        ' CheckVersionPers throws on a version with fewer than four dot-separated parts, which
        ' makes construction itself fail.
        IsUpdate = IsFirstInstall OrElse CheckVersion()
        IsUpdatePers = CheckVersionPers()

    End Sub
    ''' <summary>
    ''' True means the client is not behind the server; the module lists below read the core files
    ''' only when this is False.
    ''' </summary>
    Public Property IsUpdate As Boolean
        Get
            Return isUp
        End Get
        Set(value As Boolean)
            isUp = value
        End Set
    End Property

    Public Property IsUpdatePers As Boolean
        Get
            Return isUpPers
        End Get
        Set(value As Boolean)
            isUpPers = value
        End Set
    End Property

    Public Property ClientVersion As String
        Get
            Return cliVer
        End Get
        Set(value As String)
            cliVer = value
        End Set
    End Property

    Public Property ServerVersion As String
        Get
            Return serVer
        End Get
        Set(value As String)
            serVer = value
        End Set
    End Property

    ''' <summary>
    ''' Without the config file every path field stays unset, and later concatenations work with
    ''' those unset values.
    ''' </summary>
    Private Sub LoadConfigSettings()
        Dim path As String = AppDomain.CurrentDomain.BaseDirectory
        Dim configPath As String = path & "GammaUpdaterService.exe.config"
        If File.Exists(configPath) Then
            clientPath = ConfigHelper.ReadConfigFromFile(configPath, "GammaClientPath")
            serverPath = ConfigHelper.ReadConfigFromFile(configPath, "GammaServerPath")
            crystalClientPath = ConfigHelper.ReadConfigFromFile(configPath, "CrystalPathClient")
            ' Drops the first character of the configured value before it is appended to both
            ' folder paths; an empty value makes Substring throw.
            gammaFileIni = ConfigHelper.ReadConfigFromFile(configPath, "LandaTiaFileIniPath").Substring(1)
        Else
            ' file di configurazione non trovato
        End If

    End Sub

    Private Function ReadVersion(filename As String) As String
        Dim version As String = ""
        Try
            version = ConfigHelper.IniRead(filename, "Setup", "VersioneApp", "", False)
        Catch ex As Exception
            ' Any read failure becomes a generic Exception that carries only the original message,
            ' not the original exception.
            Throw New Exception("Errore durante la lettura,o landatia.ini mancante, versione 00.00.00.00 " & ex.Message)
        End Try

        ' A missing key yields 00.00.00.0000, which sorts below any real version, so a client
        ' without it looks outdated.
        If String.IsNullOrEmpty(version) Then version = "00.00.00.0000"

        Return version

    End Function
    ''' <summary>
    ''' Returns False when the client needs updating. That happens when the client version is lower,
    ''' e.g. 01.02.03.0004 against 01.02.04.0000, or when the versions are equal and the client
    ''' build is lower; an empty client build sorts below any padded server build. The comparison is
    ''' textual, so version parts order numerically only at fixed width. If either version is empty,
    ''' the flag stays False.
    ''' </summary>
    Public Function CheckVersion() As Boolean
        Dim flag As Boolean
        If (Not String.IsNullOrEmpty(cliVer) And Not String.IsNullOrEmpty(serVer)) Then

            If String.Compare(cliVer, serVer) < 0 Then
                flag = False
            Else
                flag = Not (String.Compare(cliVer, serVer) = 0 And String.Compare(cliBuild, serBuild) < 0)
            End If
        Else
            ' una delle versioni non è valorizzata
        End If
        Return flag
    End Function

    Public Function CheckVersionPers() As Boolean
        Dim flag As Boolean
        If (Not String.IsNullOrEmpty(cliVer) And Not String.IsNullOrEmpty(serVer)) Then
            Try
                ' Only the fourth dot-separated part is compared; a version with fewer parts
                ' raises IndexOutOfRangeException, which is rethrown as a generic Exception.
                Dim cliPersVer As String = cliVer.Split("."c)(3)
                Dim serPersVer As String = serVer.Split("."c)(3)
                ' Compares text, not numbers: 0004 against 0007 gives False, and only parts of
                ' equal width order numerically.
                If cliPersVer < serPersVer Then
                    flag = False
                    Exit Function
                End If
                flag = True
            Catch ex As Exception
                Throw New Exception("formato versione errato :" & ex.Message)
            End Try

        Else
            ' una delle versioni non è valorizzata
        End If
        Return flag
    End Function

    ''' <summary>
    ''' Chooses among three cases. When both flags are False and both core files exist, it reads
    ''' Moduli.csv, then Moduli_pers.csv, then every other Moduli_*.csv. Otherwise, when IsUpdate is
    ''' False and Moduli.csv exists, it reads the same list without the pers file; this also covers
    ''' both flags False with no pers file. Otherwise, when IsUpdatePers is False, it reads
    ''' Moduli_pers.csv alone. If no case applies, the list comes back empty.
    ''' </summary>
    Public Function CreateModuleList() As List(Of String)
        Dim data As String
        Dim md As List(Of String) = New List(Of String)
        Dim DirectoryFramework As String = "FRAMEWORK\EXE\"
        Dim fileModuli As String = "Moduli.csv"
        Dim fileModuliPers As String = "Moduli_pers.csv"
        ' Moduli.csv does not match this pattern but Moduli_pers.csv does, which is why each loop
        ' skips it with a case-insensitive name check.
        Dim moduleFiles As IEnumerable(Of String) = Directory.EnumerateFiles(serverPath & DirectoryFramework, "Moduli_*.csv")


        If Not IsUpdate AndAlso Not IsUpdatePers AndAlso File.Exists(serverPath & DirectoryFramework & fileModuli) AndAlso File.Exists(serverPath & DirectoryFramework & fileModuliPers) Then
            ''copia tutti e due file
            md.AddRange(ConfigHelper.ReadFromGammaModuleFile(serverPath & DirectoryFramework & fileModuli))
            md.AddRange(ConfigHelper.ReadFromGammaModuleFile(serverPath & DirectoryFramework & fileModuliPers))
            For Each data In moduleFiles
                If Not String.Equals(Path.GetFileName(data), fileModuliPers, StringComparison.OrdinalIgnoreCase) Then md.AddRange(ConfigHelper.ReadFromGammaModuleFile(data))
            Next
        Else
            If Not IsUpdate AndAlso File.Exists(serverPath & DirectoryFramework & fileModuli) Then
                ''copia file moduli no pers
                md.AddRange(ConfigHelper.ReadFromGammaModuleFile(serverPath & DirectoryFramework & fileModuli))
                For Each data In moduleFiles
                    If Not String.Equals(Path.GetFileName(data), fileModuliPers, StringComparison.OrdinalIgnoreCase) Then md.AddRange(ConfigHelper.ReadFromGammaModuleFile(data))
                Next
            Else
                If Not IsUpdatePers AndAlso File.Exists(serverPath & DirectoryFramework & fileModuliPers) Then ' copia file moduli solo pers
                    md.AddRange(ConfigHelper.ReadFromGammaModuleFile(serverPath & DirectoryFramework & fileModuliPers))
                End If
            End If
        End If

        Return md
    End Function

    ''' <summary>
    ''' Uses the same case selection as the parameterless overload, but passes column through so
    ''' each row contributes only that field.
    ''' </summary>
    Public Function CreateModuleList(column As Integer) As List(Of String)
        Dim data As String
        Dim md As List(Of String) = New List(Of String)
        Dim DirectoryFramework As String = "FRAMEWORK\EXE\"
        Dim fileModuli As String = "Moduli.csv"
        Dim fileModuliPers As String = "Moduli_pers.csv"
        Dim moduleFiles As IEnumerable(Of String) = Directory.EnumerateFiles(serverPath & DirectoryFramework, "Moduli_*.csv")


        If Not IsUpdate AndAlso Not IsUpdatePers AndAlso File.Exists(serverPath & DirectoryFramework & fileModuli) AndAlso File.Exists(serverPath & DirectoryFramework & fileModuliPers) Then
            ''copia tutti e due file
            md.AddRange(ConfigHelper.ReadFromGammaModuleFile(serverPath & DirectoryFramework & fileModuli, column))
            md.AddRange(ConfigHelper.ReadFromGammaModuleFile(serverPath & DirectoryFramework & fileModuliPers, column))
            For Each data In moduleFiles
                If Not String.Equals(Path.GetFileName(data), fileModuliPers, StringComparison.OrdinalIgnoreCase) Then md.AddRange(ConfigHelper.ReadFromGammaModuleFile(data, column))
            Next
        Else
            If Not IsUpdate AndAlso File.Exists(serverPath & DirectoryFramework & fileModuli) Then
                ''copia file moduli no pers
                md.AddRange(ConfigHelper.ReadFromGammaModuleFile(serverPath & DirectoryFramework & fileModuli, column))
                For Each data In moduleFiles
                    If Not String.Equals(Path.GetFileName(data), fileModuliPers, StringComparison.OrdinalIgnoreCase) Then md.AddRange(ConfigHelper.ReadFromGammaModuleFile(data, column))
                Next
            Else
                If Not IsUpdatePers AndAlso File.Exists(serverPath & DirectoryFramework & fileModuliPers) Then ' copia file moduli solo pers
                    md.AddRange(ConfigHelper.ReadFromGammaModuleFile(serverPath & DirectoryFramework & fileModuliPers, column))
                End If
            End If
        End If

        Return md
    End Function

    ''' <summary>
    ''' Crea un dizionario contenente nome modulo e Folders da rinominare
    ''' </summary>
    Public Function CreateModuleDictionary(install As Boolean) As Dictionary(Of String, String)

        Dim data As String
        Dim mdSource As List(Of String) = New List(Of String)
        Dim mdDest As List(Of String) = New List(Of String)
        Dim md As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim DirectoryFramework As String = "FRAMEWORK\EXE\"
        Dim fileModuli As String = "Moduli.csv"
        Dim fileModuliPers As String = "Moduli_pers.csv"
        Dim moduleFiles As IEnumerable(Of String) = Directory.EnumerateFiles(serverPath & DirectoryFramework, "Moduli_*.csv")

        ' In install mode the files are read regardless of the flags; otherwise they are read only
        ' when the client is behind and Moduli.csv exists. Here the pers file is read last, after
        ' the other Moduli_*.csv files, and it is read even when IsUpdatePers is True.
        If install Or (Not IsUpdate AndAlso File.Exists(serverPath & DirectoryFramework & fileModuli)) Then

            ''copia file moduli no pers
            mdSource.AddRange(ConfigHelper.ReadFromGammaModuleFile(serverPath & DirectoryFramework & fileModuli, 1))
            ' Columns 1 and 0 of the same rows are read in separate passes and later paired by
            ' position, so both lists must come out in the same order and length.
            mdDest.AddRange(ConfigHelper.ReadFromGammaModuleFile(serverPath & DirectoryFramework & fileModuli, 0))
            For Each data In moduleFiles
                If Not String.Equals(Path.GetFileName(data), fileModuliPers, StringComparison.OrdinalIgnoreCase) Then
                    mdSource.AddRange(ConfigHelper.ReadFromGammaModuleFile(data, 1))
                    mdDest.AddRange(ConfigHelper.ReadFromGammaModuleFile(data, 0))
                End If
            Next

            If File.Exists(serverPath & DirectoryFramework & fileModuliPers) Then
                'carica pers file moduli no pers
                mdSource.AddRange(ConfigHelper.ReadFromGammaModuleFile(serverPath & DirectoryFramework & fileModuliPers, 1))
                mdDest.AddRange(ConfigHelper.ReadFromGammaModuleFile(serverPath & DirectoryFramework & fileModuliPers, 0))
            End If
        End If

        ' Column 0 becomes the key and column 1 the value. A duplicate key throws and is
        ' swallowed, so the first occurrence wins: if Moduli.csv and Moduli_pers.csv list the same
        ' key, the Moduli.csv value is kept. An index past the end of mdSource is swallowed the
        ' same way.
        For index = 0 To mdDest.Count - 1
            Try
                md.Add(mdDest.Item(index), mdSource.Item(index))
            Catch ex As Exception
            End Try
        Next

        Return md
    End Function

    ''' <summary>
    ''' aggiorna il file landatia.ini del client
    ''' </summary>
    Public Sub UpdateLandaTiaIni()
        Try
            ' Reloads settings from the config file, then writes the server version read at
            ' construction into the client ini.
            LoadConfigSettings()
            ConfigHelper.UpdateLandaTiaIniProgramVersion(clientPath + gammaFileIni, serVer)

        Catch ex As System.IO.FileNotFoundException
            ' copia il landatia.ini dal server
            If System.IO.File.Exists(serverPath + gammaFileIni) AndAlso Not System.IO.File.Exists(clientPath + gammaFileIni) Then
                IO.File.Copy(serverPath + gammaFileIni, clientPath + gammaFileIni)
                ConfigHelper.UpdateLandaTiaIni(clientPath + gammaFileIni, "Directory", "DirectoryDestination", clientPath)
                ConfigHelper.UpdateLandaTiaIni(clientPath + gammaFileIni, "Directory", "DirectorySource", clientPath)
                ConfigHelper.UpdateLandaTiaIni(clientPath + gammaFileIni, "Directory", "DirectoryCrystal", crystalClientPath)
                ' The new exception wraps the original and names both paths, so the caller learns
                ' a copy happened. The server version is not written into the copied file in this
                ' branch.
                Throw New System.IO.FileNotFoundException("Copiato " + serverPath + gammaFileIni + " in " + clientPath + gammaFileIni, ex)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes an uninstall entry under HKEY_LOCAL_MACHINE keyed by name, which needs rights to
    ''' write that hive. SetValue creates the key when it is absent and overwrites existing values,
    ''' so repeated installs refresh the same entry.
    ''' </summary>
    Public Sub SetUninstalGammaEntry(name As String, destinationDirectory As String, version As String)
        Dim uinstallRegistryPath As String = "HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall\SolraDex " + name
        My.Computer.Registry.SetValue(uinstallRegistryPath, "DisplayName", "SolraDex " + name)
        My.Computer.Registry.SetValue(uinstallRegistryPath, "DisplayIcon", destinationDirectory + "\Framework\exe\Startup.exe, -1")
        My.Computer.Registry.SetValue(uinstallRegistryPath, "UninstallString", destinationDirectory + "\Framework\exe\" + name + " Setup.exe -u " + destinationDirectory)
        My.Computer.Registry.SetValue(uinstallRegistryPath, "DisplayVersion", version)
        ' The date is written as yyyyMMdd, the form the program list reads.
        My.Computer.Registry.SetValue(uinstallRegistryPath, "InstallDate", DateTime.Now.ToString("yyyyMMdd"))
        My.Computer.Registry.SetValue(uinstallRegistryPath, "InstallLocation", destinationDirectory)
    End Sub

    ''' <summary>
    ''' The class holds no resources, so disposing only sets the flag.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
