Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

''' <summary>
''' Installs PSBSrv.exe as the "Ralvavan Backup Service" (InstallUtil PSBSrv.exe), started automatically.
''' </summary>
<RunInstaller(True)> _
Public Class ProjectInstaller
    Inherits Installer

    Public Sub New()
        Dim spi As New ServiceProcessInstaller
        spi.Account = ServiceAccount.LocalSystem
        Dim si As New ServiceInstaller
        si.ServiceName = BackupService.sServiceName
        si.StartType = ServiceStartMode.Automatic
        Installers.Add(spi)
        Installers.Add(si)
    End Sub
End Class
