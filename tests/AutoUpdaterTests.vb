''' <summary>
''' AutoUpdater started as a user starts it, from the install folder under the display, against
''' the service on 127.0.0.1:8000.
''' </summary>
Public Class AutoUpdaterTests
    <Fact>
    Public Sub AfterTheSelfUpdateItStartsGammaUpdaterAndCloses()
        Using inst As New InstallFolder(fixedPort:=8000)
            inst.AddNewerUpdates()
            inst.StartService()
            Dim psi As New ProcessStartInfo("mono", "AutoUpdater.exe") With {.UseShellExecute = False, .WorkingDirectory = inst.Install, .RedirectStandardOutput = True}
            Using autoUpdater As Process = Process.Start(psi)
                Dim output As Threading.Tasks.Task(Of String) = autoUpdater.StandardOutput.ReadToEndAsync()
                Dim ended As Boolean = autoUpdater.WaitForExit(30000)
                If Not ended Then autoUpdater.Kill()
                Assert.True(ended)
                Assert.Contains("GammaUpdater started in " & inst.Install, output.Result)
            End Using
        End Using
    End Sub
End Class
