''' <summary>
''' Start of Configurazione: opens SettingsA on the service's settings file in the program's own
''' folder and saves into it what the dialog's OK hands on.
''' </summary>
Public Module Program
    Public ReadOnly SettingsFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GammaUpdaterService.exe.config")

    Sub Main()
        Application.Run(CreateDialog())
    End Sub

    Public Function CreateDialog() As SettingsA
        Dim dialog As New SettingsA()
        dialog.FileSettings = SettingsFile
        AddHandler dialog.ev, AddressOf Save
        Return dialog
    End Function

    ''' <summary>
    ''' A file that can't be loaded is reported and nothing is written.
    ''' </summary>
    Private Sub Save(e As SettingsA.EventOfAdvancedSettingsArgs)
        Try
            Dim doc As Xml.XmlDocument = ConfigHelper.LoadConfigDocument(SettingsFile)
            ConfigHelper.WriteSetting("IpClient", e.Ip, doc, SettingsFile)
            ConfigHelper.WriteSetting("PortClient", e.Port, doc, SettingsFile)
            ConfigHelper.WriteSetting("RegisterAll", If(e.RegisterAll, "1", "0"), doc, SettingsFile)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Configurazione")
        End Try
    End Sub
End Module
