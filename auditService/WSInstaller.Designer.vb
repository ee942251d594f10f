Imports System.ComponentModel
Imports System.ServiceProcess

<RunInstaller(True)> Public Class WSInstaller
    Inherits Configuration.Install.Installer

    Public Sub New()
        Using oSC As New ServiceController("dorvitecAuditService")
            Try
                oSC.Stop()
            Catch ex As Exception

            End Try
        End Using

        Dim spi As New ServiceProcessInstaller
        spi.Account = System.ServiceProcess.ServiceAccount.LocalSystem

        Dim sWSInstaller As New ServiceInstaller()
        sWSInstaller.Description = "Dienst zum Ausführen des dorvitec auditServers."
        sWSInstaller.DisplayName = "dorvitec auditService"
        sWSInstaller.ServiceName = "dorvitecAuditService"
        sWSInstaller.StartType = ServiceProcess.ServiceStartMode.Automatic
        sWSInstaller.DelayedAutoStart = True

        Installers.Add(spi)
        Installers.Add(sWSInstaller)
	End Sub

    'Diese Methode ist für die Designer-Unterstützung erforderlich - Ändern Sie diese nicht
    'mit dem Code-Editor.
	Private Sub InitializeComponent()
	End Sub
End Class
