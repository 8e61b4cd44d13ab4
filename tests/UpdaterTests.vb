''' <summary>
''' One Updater.Updater instance in an AppDomain based on an install folder copy, as Proxy runs it.
''' </summary>
Public Class UpdaterTests
    <Fact>
    Public Sub AnInterruptedInstanceUpdatesInFullNextTime()
        Using inst As New InstallFolder()
            inst.AddSlowFile(2)
            ' The updater runs in its own AppDomain based on the install folder, so its assembly
            ' loads from that copy.
            Dim domain As AppDomain = AppDomain.CreateDomain("Dom1", Nothing, New AppDomainSetup() With {.ApplicationBase = inst.Install})
            Try
                Dim up As Proxy.IBaseInterface = CType(domain.CreateInstanceFromAndUnwrap(inst.Install & "Updater.dll", "Updater.Updater"), Proxy.IBaseInterface)
                Dim run As New Threading.Thread(Sub() up.ManageMessage("A"))
                run.Start()
                ' The one-second wait lets the background run start before Interrupt is sent.
                Threading.Thread.Sleep(1000)
                up.Interrupt()
                ' Join waits for ManageMessage to return, so the interruption message is logged
                ' before LastLog is read.
                run.Join()
                Assert.EndsWith("Aggiornamento Gamma interrotto dall' utente" & Environment.NewLine, inst.LastLog())

                ' A second call on the same instance must now run to completion.
                up.ManageMessage("A")
                Assert.EndsWith("Aggiornamento Gamma terminato" & Environment.NewLine, inst.LastLog())
            Finally
                ' The domain is unloaded in Finally, so it is released even when an assertion
                ' fails.
                AppDomain.Unload(domain)
            End Try
        End Using
    End Sub
End Class
