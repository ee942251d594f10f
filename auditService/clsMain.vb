' Serves as the entry point both for an interactive installer and for the service process itself.
' Main looks for the service among the installed services. If its status is StartPending, it
' treats the run as a service start: it loads the startup values, checks prerequisites and runs
' auditService. Otherwise it asks whether to install or uninstall, or opens the configuration
' dialog when the service is installed and uninstalling is declined. SetStartupValues must run
' before CheckPrerequisites and SystemConfigDialog.ShowDialogEdit, because it fills the shared
' path fields passed to them.
Imports auditService.clsSharedFunctions
Imports NLog
Imports System.ServiceProcess

Friend NotInheritable Class clsMain

#Region "Private Shared Members"
    Private Shared ReadOnly moLogger As Logger = LogManager.GetLogger("Application.clsMain")
    Private Shared _msExecutionPath As String = ""
    Private Shared _msConfigFilename As String = ""
    ''' <summary>
    ''' Starts empty and is never assigned in this class; it is passed to CheckPrerequisites and
    ''' ShowDialogEdit together with the path and file name.
    ''' </summary>
    Private Shared _msServerFolder As String = ""
    ''' <summary>
    ''' Execution path joined with the config file name, e.g. a startup path C:\Svc gives
    ''' C:\Svc\SystemConfig.xml.
    ''' </summary>
    Private Shared _msFQConfigFile As String = ""
#End Region 'Private Shared Members

#Region "Public Shared Module Functions"
    ''' <summary>
    ''' Needs write access to HKEY_LOCAL_MACHINE, since CreateSubKey opens or creates the key. Any
    ''' exception propagates, which is why callers mark the call as critical.
    ''' </summary>
    Public Shared Sub SetStartupValues()
        moLogger.Trace("SetStartupValues.ENTER")

        ' Einen Schlüssel für die Stufe der Serverdiagnose erstellen
        Using oKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.CreateSubKey("Software\VB and VBA Program Settings\7624C35B-0ED3-44C0-8811-0EE653E40FDC\")
            Dim oExpKey As Microsoft.Win32.RegistryKey = oKey

            ' Seeds "0" only when the value is absent, so a setting that already exists is kept
            ' across reinstalls and configuration runs.
            If oKey.GetValue("9C7C8E57-EA10-4754-9C29-847E51737A94") Is Nothing Then
                oKey.SetValue("9C7C8E57-EA10-4754-9C29-847E51737A94", "0", Microsoft.Win32.RegistryValueKind.String)
            End If
            oExpKey.Flush()
            oExpKey.Close()        'Release the handle of the key

            ' Standardwerte ermitteln
            _msExecutionPath = Application.StartupPath
            _msConfigFilename = "SystemConfig.xml"
            ' Only _msFQConfigFile combines the two parts; the other callers receive the folder
            ' and the file name separately.
            _msFQConfigFile = IO.Path.Combine(_msExecutionPath, _msConfigFilename)
        End Using

        moLogger.Trace("SetStartupValues.EXIT")
    End Sub

    ''' <summary>
    ''' Runs three stages in order: configuration, installer registration and service start. A stage
    ''' runs only while the result is still True.
    ''' </summary>
    Public Shared Function InstallMe(psServiceName As String) As Boolean
        moLogger.Trace("InstallMe.ENTER")

        ' If the dialog returns Cancel, End stops the whole process at once, so InstallMe returns
        ' nothing and no later message appears.
        Try
            'SystemConfiguration bearbeiten
            InstallMe = True
            SetStartupValues() ' Kritische Fehler
            ' Kritischer Fehler wenn Exception
            CheckPrerequisites(_msExecutionPath, _msConfigFilename, _msServerFolder, Nothing, checkScope.INSTALLSCOPE)
            ' Kein kritischer Fehler --> weiter machen
            If SystemConfigDialog.ShowDialogEdit(_msExecutionPath, _msConfigFilename, _msServerFolder, False) = windows.forms.DialogResult.Cancel Then End
        Catch ex As Exception
            moLogger.Error(ex, ex.Message)
            ' The bracketed prefixes tell the stages apart: [1] configuration, [2] registration,
            ' [3] start, [4] interactive menu, [5] service-start checks.
            MessageBox.Show("[1] " & ex.Message, clsSharedServiceConstants.INSTALLER_MSG_TITLE & Application.ProductVersion, windows.forms.MessageBoxButtons.OK, windows.forms.MessageBoxIcon.Error)
            InstallMe = False
        End Try

        If InstallMe Then
            ' InstallHelper is given this executable's own path, so it runs the installers
            ' contained in this assembly.
            Try
                'Dienst installieren
                Configuration.Install.ManagedInstallerClass.InstallHelper(New String() {Reflection.Assembly.GetExecutingAssembly().Location})
            Catch ex As Exception
                moLogger.Error(ex, ex.Message)
                MessageBox.Show("[2] " & ex.Message, clsSharedServiceConstants.INSTALLER_MSG_TITLE & Application.ProductVersion, windows.forms.MessageBoxButtons.OK, windows.forms.MessageBoxIcon.Error)
                ' When Err.Number is 5, UnInstallMe is called. Its result is ignored and InstallMe
                ' still returns False.
                If Err.Number = 5 Then
                    UnInstallMe()
                End If
                InstallMe = False
            End Try
        End If

        If InstallMe Then
            ' A failed start does not undo the registration, so the service stays installed while
            ' False is returned.
            Using loSC As New System.ServiceProcess.ServiceController(psServiceName)
                Try
                    loSC.Start()
                Catch ex As Exception
                    moLogger.Error(ex, ex.Message)
                    MessageBox.Show("[3] " & ex.Message, clsSharedServiceConstants.INSTALLER_MSG_TITLE, windows.forms.MessageBoxButtons.OK, windows.forms.MessageBoxIcon.Error)
                    InstallMe = False
                End Try
            End Using
        End If

        If InstallMe Then
            moLogger.Debug("Der Dienst wurde installiert und gestartet")
        End If

        moLogger.Trace("InstallMe.EXIT")
    End Function

    Public Shared Function UnInstallMe() As Boolean
        moLogger.Trace("UnInstallMe.ENTER")

        Try
            ' Starts True and becomes False only if an exception is caught in this block.
            UnInstallMe = True
            'Dienst deinstallieren
            Configuration.Install.ManagedInstallerClass.InstallHelper(New String() {"/u", Reflection.Assembly.GetExecutingAssembly().Location})

            ' The event source has the same name as the service and is used by the EventLog in
            ' Main.
            If EventLog.SourceExists("dorvitecAuditService") Then EventLog.DeleteEventSource("dorvitecAuditService")
            If "Application".ToLower() <> "application" AndAlso EventLog.Exists("Application") Then EventLog.Delete("Application")
        Catch ex As Exception
            moLogger.Error(ex, ex.Message)
            MessageBox.Show(ex.Message, clsSharedServiceConstants.INSTALLER_MSG_TITLE, windows.forms.MessageBoxButtons.OK, windows.forms.MessageBoxIcon.Error)
            UnInstallMe = False
        End Try

        moLogger.Debug("Der Dienst wurde deinstalliert")
        moLogger.Trace("UnInstallMe.EXIT")
    End Function

    ''' <summary>
    ''' Decides between service mode and interactive mode from the service's current status.
    ''' </summary>
    Public Shared Sub Main()
        moLogger.Trace("Main.ENTER")
        Dim loServiceControllers As ServiceController() = ServiceController.GetServices
        Dim lbInstalled As Boolean = False
        Dim lbStartProcess As Boolean = False

        For Each sc As ServiceController In loServiceControllers
            If sc.ServiceName.Equals("dorvitecAuditService") Then
                lbInstalled = True
                moLogger.Info("ServiceStatus: {0}", sc.Status.ToString)
                ' StartPending is the only status that selects service mode; every other status,
                ' or a service that is not found, selects interactive mode.
                If Not (sc.Status = ServiceControllerStatus.StartPending) Then
                    Exit For
                Else
                    lbStartProcess = True
                    Exit For
                End If
            End If
        Next

        ' Writes to the Application log with the service name as the source. Both branches report
        ' exceptions here rather than in a message box.
        Dim oEvtLog As New EventLog("Application", System.Environment.MachineName, "dorvitecAuditService")

        If Not lbStartProcess Then
            Try
                If lbInstalled Then
                    If MessageBox.Show("Den dorvitec auditService deinstallieren?", clsSharedServiceConstants.INSTALLER_MSG_TITLE, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        If UnInstallMe() Then
                            MessageBox.Show("Der dorvitec auditService wurde erfolgreich gestoppt und deinstalliert.", clsSharedServiceConstants.INSTALLER_MSG_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                        Else
                            MessageBox.Show("Während der Deinstallation des dorvitec auditService ist ein Fehler aufgetreten.", clsSharedServiceConstants.INSTALLER_MSG_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Else
                        ' Declining the uninstall opens the configuration dialog in
                        ' change-settings mode, then End terminates the process.
                        SetStartupValues() ' Kritische Fehler
                        CheckPrerequisites(_msExecutionPath, _msConfigFilename, _msServerFolder, Nothing, checkScope.CHANGESETTINGS)
                        SystemConfigDialog.ShowDialogEdit(_msExecutionPath, _msConfigFilename, _msServerFolder, True)
                        End
                    End If
                Else
                    If MessageBox.Show("Den dorvitec auditService installieren?", clsSharedServiceConstants.INSTALLER_MSG_TITLE, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        If InstallMe("dorvitecAuditService") Then
                            MessageBox.Show("Der dorvitec auditService wurde erfolgreich installiert und gestartet.", clsSharedServiceConstants.INSTALLER_MSG_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                        Else
                            MessageBox.Show("Während der Installation des dorvitec auditService ist ein Fehler aufgetreten.", clsSharedServiceConstants.INSTALLER_MSG_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    End If
                End If
            Catch ex As Exception
                moLogger.Error(ex, ex.Message)
                ' Errors from the install, uninstall or configuration paths end up here and are
                ' not shown to the user.
                oEvtLog.WriteEntry("[4] " & ex.Message, EventLogEntryType.Error)
            End Try
        Else
            ' Set only when setup fails, so the service is never handed to ServiceBase.Run with
            ' missing startup values.
            Dim bInitError As Boolean = False
            Try
                SetStartupValues() ' Kritische Fehler
                CheckPrerequisites(_msExecutionPath, _msConfigFilename, _msServerFolder, Nothing, checkScope.SCMSCOPE)
            Catch ex As Exception
                moLogger.Error(ex)
                oEvtLog.WriteEntry("[5] " & ex.Message, EventLogEntryType.Error)
                bInitError = True
            End Try

            If Not bInitError Then
                Dim loServicesToRun As ServiceBase() = New ServiceBase() {New auditService()}
                moLogger.Info("SCM: Der Dienst wurde gestartet.")
                ' ServiceBase.Run blocks until the service stops, which is why the next log line
                ' marks the stop.
                ServiceBase.Run(loServicesToRun)
                moLogger.Info("SCM: Der Dienst wurde gestoppt.")
            End If
        End If
        moLogger.Trace("Main.EXIT")
    End Sub

#End Region 'Public Shared Module Functions

End Class
