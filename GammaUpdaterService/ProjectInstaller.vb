Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

''' <summary>
''' Installs GammaUpdaterService: the process installer comes first, the service installer second.
''' </summary>
<RunInstaller(True)>
Public Class ProjectInstaller
    Inherits Installer

    Public Sub New()
        Dim processInstaller As New ServiceProcessInstaller()
        processInstaller.Account = ServiceAccount.LocalSystem
        Dim serviceInstaller As New ServiceInstaller()
        serviceInstaller.ServiceName = "GammaUpdaterService"
        Installers.Add(processInstaller)
        Installers.Add(serviceInstaller)
    End Sub
End Class
