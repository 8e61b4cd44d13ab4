''' <summary>
''' Proxy.Proxy running Updater.Updater from Updater.dll of an install folder copy.
''' </summary>
Public Class ProxyTests
    <Fact>
    Public Sub RunsTheUpdateInItsOwnDomainAndPassesTheMessagesOn()
        Using inst As New InstallFolder()
            Dim settings As String = inst.Install & "GammaUpdaterService.exe.config"
            ' RegisterAll is set to 1 before the run, and the assertion below shows that the run
            ' writes it back to 0.
            ConfigHelper.WriteSetting("RegisterAll", "1", ConfigHelper.LoadConfigDocument(settings), settings)
            ' A file in the server's crystal folder, which the run copies to the client's crystal
            ' folder.
            InstallFolder.WriteFile(inst.Root & "/crystal\Server\CRUFLgamma.dll", "crystal")
            ' The arguments are the library path, the domain name and the type name.
            Dim proxy As New Proxy.Proxy(inst.Install & "Updater.dll", "Dom1", "Updater.Updater")
            Dim messages As New List(Of String)
            AddHandler proxy.OnUpdate, Sub(m) messages.Add(m)
            proxy.ManageMessage("A")
            ' The first message lists every module from Moduli.csv, in file order, each followed
            ' by ":".
            Assert.Equal("5Contabilita:Magazzino:", messages(0))
            Assert.StartsWith("2Magazzino:", messages.Last(Function(m) m.StartsWith("2")))
            Assert.False(proxy.CanInterrupt)
            Assert.Equal("0", ConfigHelper.ReadConfigFromFile(settings, "RegisterAll"))
            Assert.Equal("crystal", IO.File.ReadAllText(inst.Root & "/crystal\Client\CRUFLgamma.dll"))
            Assert.EndsWith("Aggiornamento Gamma terminato" & Environment.NewLine, inst.LastLog())
            ' Updater.dll is loaded only in Dom1, so it is absent from the test's own domain after
            ' the run.
            Assert.DoesNotContain(AppDomain.CurrentDomain.GetAssemblies(), Function(a) a.Location = inst.Install & "Updater.dll")
        End Using
    End Sub

    <Fact>
    Public Sub InterruptStopsTheRunningUpdateOnly()
        Using inst As New InstallFolder()
            inst.AddSlowFile(2)
            Dim proxy As New Proxy.Proxy(inst.Install & "Updater.dll", "Dom1", "Updater.Updater")
            ' ManageMessage blocks until the update ends, so it runs on a separate thread;
            ' CanInterrupt turns true once the update has started, and the extra 500 ms lets it
            ' reach the slow script.
            Dim run As New Threading.Thread(Sub() proxy.ManageMessage("A"))
            run.Start()
            While Not proxy.CanInterrupt
                Threading.Thread.Sleep(50)
            End While
            Threading.Thread.Sleep(500)
            proxy.Interrupt()
            run.Join()
            Assert.EndsWith("Aggiornamento Gamma interrotto dall' utente" & Environment.NewLine, inst.LastLog())

            ' After an interrupt the same proxy can run a new update to the end.
            proxy.ManageMessage("A")
            Assert.EndsWith("Aggiornamento Gamma terminato" & Environment.NewLine, inst.LastLog())
        End Using
    End Sub

    <Fact>
    Public Sub ATypeThatCannotBeLoadedThrows()
        Using inst As New InstallFolder()
            ' A type name that cannot be found and a missing library both throw, whether from the
            ' constructor or from ManageMessage; ThrowsAny accepts either.
            Assert.ThrowsAny(Of Exception)(Sub() Call New Proxy.Proxy(inst.Install & "Updater.dll", "Dom1", "Updater.Nessuno").ManageMessage("A"))
            Assert.ThrowsAny(Of Exception)(Sub() Call New Proxy.Proxy(inst.Install & "Manca.dll", "Dom1", "Updater.Updater").ManageMessage("A"))
        End Using
    End Sub
End Class
