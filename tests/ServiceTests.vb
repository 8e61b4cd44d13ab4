Imports Microsoft.Win32

''' <summary>
''' GammaUpdaterService run by mono-service from a copy of the install folder, one test a command.
''' </summary>
Public Class ServiceTests
    <Fact>
    Public Sub FirstStartWritesTheDefaultSettingsAndListensUntilStopped()
        Using inst As New InstallFolder(configure:=False)
            ' With no settings file the service writes its defaults and listens on 8000, the same
            ' default port the configuration dialog shows.
            inst.StartService(8000)
            Dim settings As XmlDocument = ConfigHelper.LoadConfigDocument(inst.Install & "GammaUpdaterService.exe.config")
            ' Every public property of MySettigns must have an add element with its name as the
            ' key.
            For Each p In GetType(MySettigns).GetProperties()
                Assert.NotNull(settings.SelectSingleNode(String.Format("//add[@key='{0}']", p.Name)))
            Next
            ' The default LandaTiaFileIniPath differs from the one that InstallFolder writes when
            ' it configures.
            Assert.Equal("\FRAMEWORK\EXE\teamsys.ini", ConfigHelper.ReadConfigFromFile(inst.Install & "GammaUpdaterService.exe.config", "LandaTiaFileIniPath"))
            inst.StopService()
            Assert.False(InstallFolder.Listening(8000))
        End Using
    End Sub

    <Fact>
    Public Sub CommandAUpdatesTheClientAndClosesTheConnection()
        Using inst As New InstallFolder()
            inst.StartService()
            Dim reply As String = inst.Send("A")
            ' Replies arrive joined into one string with "-" between messages; the module list
            ' follows in Moduli.csv order.
            Assert.StartsWith("91.0.0.0:0-5Contabilita:Magazzino:-1Contabilita:", reply)
            Assert.Contains("-0..\EXE\conta.exe:100-", reply)
            Assert.Contains("-2Magazzino:", reply)
            ' Module files are copied from the server to the client under the same relative paths.
            Assert.Equal("exe", IO.File.ReadAllText(inst.Client & "CONTAB\EXE\conta.exe"))
            Assert.True(IO.File.Exists(inst.Client & "CONTAB\RPT\SUB\conta.rpt"))
            Assert.True(IO.File.Exists(inst.Client & "MAGAZ\mag.txt"))
            Assert.True(Directory.Exists(inst.Client & "Userfile\WorkFiles"))
            Assert.False(IO.File.Exists(inst.Client & "FRAMEWORK\EXE\setupincorso"))
            ' The copied landatia.ini gets DirectorySource rewritten to the client path.
            Assert.Equal(inst.Client, ConfigHelper.IniRead(inst.Client & "FRAMEWORK\EXE\landatia.ini", "Directory", "DirectorySource"))
            Dim key As String = "HKEY_LOCAL_MACHINE\Software\Microsoft\Windows\CurrentVersion\Uninstall\SolraDex Client"
            ' InstallLocation holds the client path without its trailing backslash.
            Assert.Equal(inst.Client.TrimEnd("\"c), Registry.GetValue(key, "InstallLocation", ""))
            Assert.EndsWith("Aggiornamento Gamma terminato" & Environment.NewLine, inst.LastLog())

            ' A second A on a new connection runs to the end as well.
            Assert.Contains("-2Magazzino:", inst.Send("A"))
            Assert.EndsWith("Aggiornamento Gamma terminato" & Environment.NewLine, inst.LastLog())
        End Using
    End Sub

    <Fact>
    Public Sub CommandAWithoutModuleListReportsTheError()
        Using inst As New InstallFolder()
            IO.File.Delete(inst.Server & "FRAMEWORK\EXE\Moduli.csv")
            inst.StartService()
            ' Without Moduli.csv, the reply after its fixed start holds only "7:-", and the cause
            ' goes to the log.
            Assert.Equal("91.0.0.0:0-7:-", inst.Send("A"))
            Assert.Contains("Errore lettura lista moduli", inst.LastLog())
        End Using
    End Sub

    <Fact>
    Public Sub CommandBReplacesNewerFilesOrReportsAMissingOne()
        Using inst As New InstallFolder()
            ' The newer copies must be in place before the service starts.
            inst.AddNewerUpdates()
            inst.StartService()
            ' A client that resets its connection leaves the service listening.
            Using reset As New Net.Sockets.TcpClient("127.0.0.1", inst.Port)
                ' LingerOption(True, 0) makes the close a reset rather than a normal shutdown.
                reset.LingerState = New Net.Sockets.LingerOption(True, 0)
            End Using
            ' A wait of 3 s is enough because B sends a short reply.
            Assert.Equal("91.0.0.0:0-OK-", inst.Send("B", 3))
            For Each name As String In InstallFolder.SelfUpdateFiles
                ' Each installed self-update file now carries the Newer time, which shows it was
                ' replaced by the copy from Updates.
                Assert.Equal(InstallFolder.Newer, IO.File.GetLastWriteTimeUtc(inst.Install & name))
            Next

            IO.File.Delete(inst.Updates & "Updater.dll")
            ' A file missing from Updates makes B reply with "Errore: ".
            Assert.StartsWith("91.0.0.0:0-Errore: ", inst.Send("B", 3))

            IO.File.Delete(inst.Install & "Configurazione.exe")
            ' Here the installed Configurazione.exe is missing while its update copy is a day
            ' newer, which still makes B reply with "Errore: ".
            IO.File.SetLastWriteTimeUtc(inst.Updates & "Configurazione.exe", InstallFolder.Newer.AddDays(1))
            Assert.StartsWith("91.0.0.0:0-Errore: ", inst.Send("B", 3))
        End Using
    End Sub

    <Fact>
    Public Sub AnotherConnectionDuringAnUpdateGetsOnlyItsOwnReply()
        Using inst As New InstallFolder()
            inst.AddSlowFile(3)
            inst.StartService()
            Dim reply As String = Nothing
            Dim selfUpdate As Action = Sub()
                                           ' The B connection opens 1.5 s into A, while the 3 s
                                           ' script is running.
                                           Threading.Thread.Sleep(1500)
                                           reply = inst.Send("B", 5)
                                       End Sub
            Dim update As String = inst.Send("A", 20, selfUpdate)
            ' The B connection gets only its own error and none of A's module messages, while A's
            ' connection still receives the end of the Magazzino module.
            Assert.StartsWith("91.0.0.0:0-Errore: ", reply)
            Assert.DoesNotContain("Magazzino", reply)
            Assert.Contains("-2Magazzino:", update)
        End Using
    End Sub

    <Fact>
    Public Sub CommandXInterruptsARunningUpdate()
        Using inst As New InstallFolder()
            inst.AddSlowFile(4)
            inst.StartService()
            Dim interrupt As Action = Sub()
                                          ' X is sent on its own connection 2 s into the 4 s
                                          ' script.
                                          Threading.Thread.Sleep(2000)
                                          inst.Send("X", 5)
                                      End Sub
            inst.Send("A", 10, interrupt)
            ' The interruption is logged after Send may already have returned, so the log is
            ' polled; MAGAZ comes after CONTAB, where the script sits, so mag.txt was never
            ' copied.
            Assert.True(InstallFolder.WaitFor(Function() inst.AllLogs().Contains("Aggiornamento Gamma interrotto dall' utente")))
            Assert.False(IO.File.Exists(inst.Client & "MAGAZ\mag.txt"))
            ' The interrupted run ends only after its log line, when its domain is unloaded.
            Threading.Thread.Sleep(3000)

            ' A new A after the interruption runs to the end and copies mag.txt.
            inst.Send("A", 20)
            Assert.True(InstallFolder.WaitFor(Function() inst.LastLog().EndsWith("Aggiornamento Gamma terminato" & Environment.NewLine)))
            Assert.True(IO.File.Exists(inst.Client & "MAGAZ\mag.txt"))
        End Using
    End Sub
End Class
