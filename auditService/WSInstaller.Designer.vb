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

        Dim oServiceInstaller As New ServiceInstaller()
        oServiceInstaller.Description = "Dienst zum Ausführen des dorvitec auditServers."
        oServiceInstaller.DisplayName = "dorvitec auditService"
        oServiceInstaller.ServiceName = "dorvitecAuditService"
        oServiceInstaller.StartType = ServiceProcess.ServiceStartMode.Automatic
        oServiceInstaller.DelayedAutoStart = True

        Installers.Add(spi)
        Installers.Add(oServiceInstaller)
	End Sub

    'Diese Methode ist für die Designer-Unterstützung erforderlich - Ändern Sie diese nicht
    'mit dem Code-Editor.
	Private Sub InitializeComponent()
	End Sub
End Class
