''' <summary>
''' Holds the service's fixed name, display name, description and config file name, visible only
''' inside this assembly; the installer message title is a Shared field that can be changed at
''' runtime.
''' </summary>
Public Class clsSharedServiceConstants
  Friend Const SERVICE_NAME As String = "dorvitecAuditService"
  Friend Const SERVICE_DISPLAYNAME As String = "dorvitec auditService"
  Friend Const SERVICE_DESCRIPTION As String = "Dienst zum Ausführen des dorvitec auditServers."
  Friend Const SERVICE_CONFIGFILENAME As String = "SystemConfig.xml"
  Friend Shared INSTALLER_MSG_TITLE As String = "dorvitec Service-Installer für Windows V.1.5"
End Class
