Imports System.ServiceProcess
Imports System.Data.SqlClient
Imports System.Timers
Imports auditServer.Servers
Imports auditService.clsSharedFunctions
Imports ASCommon
Imports NLog

''' <summary>
''' One listener prefix; OnStart collects the Prefix of every entry in SystemSettings.Listeners into
''' the string array given to auditSrv. The default uses a wildcard host on port 7771.
''' </summary>
<System.Serializable> Public Class Listener
	Private _Prefix As String = "http://*:7771/auditService/"
	Public Property Prefix() As String
		Get
			Return _Prefix
		End Get
		Set(ByVal value As String)
			_Prefix = value
		End Set
	End Property
End Class
''' <summary>
''' Configuration object read by OnStart; every field starts with a default that applies unless the
''' loaded configuration replaces it.
''' </summary>
<System.Serializable> Public Class SystemSettings
	''' <summary>
	''' Starts empty, so auditSrv gets no prefixes unless the configuration supplies Listener
	''' entries.
	''' </summary>
	Private _Listeners As New List(Of Listener)
	Private _DataSource As String = Environment.MachineName
	Private _InitialCatalog As String = "dorvitecAuditDB"
	Private _Encrypt As Boolean = False
	Private _IntegratedSecurity As Boolean = False
	Private _ConnectTimeout As Int32 = 10
	Private _UserID As String = "dorvitec_audituser"
	Private _Password As String = "default"
	Private _NetworkLibrary As String = "dbmssocn"
	''' <summary>
	''' Expanded once here, and OnStart expands DataFolder again, so a configured value that still
	''' holds %VARIABLES% is resolved too.
	''' </summary>
	Private _DataFolder As String = Environment.ExpandEnvironmentVariables("%ProgramData%\dorvitec\auditserviceData")
	''' <summary>
	''' Passed unchanged as the last argument of the auditSrv constructor.
	''' </summary>
	Private _Performancefactor As Decimal = 1
	Private _ActivateMethodTrace As Boolean = False
	''' <summary>
	''' Copied into ConfigSettings.MaxClSrvTimeDiff during OnStart.
	''' </summary>
	Private _MaxClSrvTimeDiff As Int32 = 30
	''' <summary>
	''' OnStart passes this to CheckServiceRestartHour; only a value above -1 after that call
	''' creates the restart timer.
	''' </summary>
	Private _ServiceRestartHour As Integer = 2
	''' <summary>
	''' Minutes between restart checks; OnStart multiplies by 60000, so the default 20 becomes a
	''' 1,200,000 ms interval.
	''' </summary>
	Private _ServiceRestartTimer As Integer = 20

	'Listeneradressen für auditServer IIS
	Public Property Listeners() As List(Of Listener)
		Get
			Return _Listeners
		End Get
		Set(ByVal value As List(Of Listener))
			_Listeners = value
		End Set
	End Property

	Public Property DataSource() As String
		Get
			Return _DataSource
		End Get
		Set(ByVal value As String)
			_DataSource = value
		End Set
	End Property

	'Methode des Netzwerkprotokolls
	Public Property NetworkLibrary() As String
		Get
			Return _NetworkLibrary
		End Get
		Set(ByVal value As String)
			_NetworkLibrary = value
		End Set
	End Property

	'Verzeichnis für Datenablage, Standard = dorvitec\auditserviceData in ProgramData
	Public Property DataFolder() As String
		Get
			Return _DataFolder
		End Get
		Set(ByVal value As String)
			_DataFolder = value
		End Set
	End Property

	Public Property InitialCatalog() As String
		Get
			Return _InitialCatalog
		End Get
		Set(ByVal value As String)
			_InitialCatalog = value
		End Set
	End Property

	Public Property IntegratedSecurity() As Boolean
		Get
			Return _IntegratedSecurity
		End Get
		Set(ByVal value As Boolean)
			_IntegratedSecurity = value
		End Set
	End Property

	''' <summary>
	''' Reads and writes the _Encrypt field despite the different property name.
	''' </summary>
	Public Property EncryptAndTrust() As Boolean
		Get
			Return _Encrypt
		End Get
		Set(ByVal value As Boolean)
			_Encrypt = value
		End Set
	End Property

	'In Sekunden
	Public Property ConnectTimeout() As Int32
		Get
			Return _ConnectTimeout
		End Get
		Set(ByVal value As Int32)
			_ConnectTimeout = value
		End Set
	End Property

	Public Property UserID() As String
		Get
			Return _UserID
		End Get
		Set(ByVal value As String)
			_UserID = value
		End Set
	End Property

	Public Property Password() As String
		Get
			Return _Password
		End Get
		Set(ByVal value As String)
			_Password = value
		End Set
	End Property

	'Faktor für Performanceoptimierung
	Public Property Performancefactor() As Decimal
		Get
			Return _Performancefactor
		End Get
		Set(ByVal value As Decimal)
			_Performancefactor = value
		End Set
	End Property

	Public Property ActivateMethodTrace() As Boolean
		Get
			Return _ActivateMethodTrace
		End Get
		Set(ByVal value As Boolean)
			_ActivateMethodTrace = value
		End Set
	End Property

	Public Property MaxClSrvTimeDiff() As Int32
		Get
			Return _MaxClSrvTimeDiff
		End Get
		Set(ByVal value As Int32)
			_MaxClSrvTimeDiff = value
		End Set
	End Property

	Public Property ServiceRestartHour() As Integer
		Get
			Return _ServiceRestartHour
		End Get
		Set(ByVal value As Integer)
			_ServiceRestartHour = value
		End Set
	End Property

	Public Property ServiceRestartTimer() As Integer
		Get
			Return _ServiceRestartTimer
		End Get
		Set(ByVal value As Integer)
			_ServiceRestartTimer = value
		End Set
	End Property
End Class

Public Class auditService
	Inherits ServiceBase

	''' <summary>
	''' Created in OnStart and set back to Nothing by OnStop and by the database-error path in
	''' OnStart.
	''' </summary>
	Private moAuditserver As auditSrv
	Private Shared ReadOnly moLogger As Logger = LogManager.GetLogger("Application.auditService")
	Private miServiceRestartHour As Integer
	Private miServiceRestartTimer As Integer
	''' <summary>
	''' This first instance is never enabled; OnStart replaces it only when a restart hour is
	''' active, so the handler can only be attached to the replacement.
	''' </summary>
	Private moRestartTimer As New Timers.Timer


	''' <summary>
	''' Startup order matters: settings, server construction, database test, listening, then license
	''' or version work, then the restart timer. Any exception lands in the outer Catch, which
	''' decides whether to stop the service again.
	''' </summary>
	Protected Overrides Sub OnStart(ByVal args() As String)
		moLogger.Trace("OnStart.ENTER")

		'<9C7C8E57-EA10-4754-9C29-847E51737A94>
		' Wenn dieser Identifier im Windows-Registry vorhanden und gesetzt ist, so wird die neue Lizenz eingespielt.

		Dim loItem As Object
		Dim loTimeFormatInfo As Globalization.DateTimeFormatInfo
		loTimeFormatInfo = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat
		moLogger.Info("OnStart.DateTime.Now: {0}", Now.ToString)
		moLogger.Info("OnStart.CurrentCulture - DateTimePattern: ""{0}"" - ""{1} {2}""", System.Globalization.CultureInfo.CurrentCulture.Name, loTimeFormatInfo.ShortDatePattern, loTimeFormatInfo.LongTimePattern)
		loTimeFormatInfo = Nothing

		Dim loAppRoot As Microsoft.Win32.RegistryKey
		' CreateSubKey opens the key or creates it, so the later GetValue and SetValue calls
		' always have a key.
		loAppRoot = My.Computer.Registry.LocalMachine.CreateSubKey("Software\VB and VBA Program Settings\7624C35B-0ED3-44C0-8811-0EE653E40FDC\")

		Dim lsProgramFolder As String = System.Windows.Forms.Application.StartupPath
		Dim lsFileName As String = "SystemConfig.xml"

		' True only when the stored value is the string "1"; a missing value falls back to "0" and
		' means no license import.
		Dim lbLicense As Boolean = loAppRoot.GetValue("9C7C8E57-EA10-4754-9C29-847E51737A94", "0").ToString = "1"

		' lbGo becomes True once listening has started, lbDbConnect turns False if the test
		' connection fails, and lbUnderDbInfoVersion is True only around
		' PRG19_UpdateDatasetsParentId so the Catch can tell an update failure apart.
		Dim lbGo As Boolean = False
		Dim lbDbConnect As Boolean = True
		Dim lbUnderDbInfoVersion As Boolean = False

		LogEvent(Me.EventLog, [String].Format("{0} und dorvitec auditServer werden gestartet...", "dorvitec auditService"), EventLogEntryType.Information)

		Try
			'Systemconfig laden
			Dim loSystemSettings As SystemSettings = LoadSystemConfig(System.IO.Path.Combine(lsProgramFolder, lsFileName), checkScope.SCMSCOPE)

			Dim lsConnectionstring As String = Connectionstring(loSystemSettings)

			Dim lsProgramData As String = loSystemSettings.DataFolder
			' Drops one trailing backslash, e.g. "C:\Data\" becomes "C:\Data", before the path is
			' expanded and handed on.
			If Right(lsProgramData, 1) = "\" Then
				lsProgramData = Left(lsProgramData, Len(lsProgramData) - 1)
			End If

			Dim loListeners As New List(Of String)
			' loItem is declared As Object, so Prefix is resolved late-bound at run time.
			For Each loItem In loSystemSettings.Listeners
				loListeners.Add(loItem.Prefix)
			Next
			lsProgramData = Environment.ExpandEnvironmentVariables(lsProgramData)
			moAuditserver = New auditSrv(lsProgramData, lsConnectionstring, loListeners.ToArray, loSystemSettings.Performancefactor)

			ConfigSettings.ActivateMethodTrace = loSystemSettings.ActivateMethodTrace
			moLogger.Debug("OnStart: ActivateMethodTrace = {0}", ConfigSettings.ActivateMethodTrace.ToString)

			ConfigSettings.MaxClSrvTimeDiff = loSystemSettings.MaxClSrvTimeDiff
			moLogger.Debug("OnStart: MaxClSrvTimeDiff = {0}", ConfigSettings.MaxClSrvTimeDiff.ToString)

			moLogger.Debug("OnStart: auditServer gestartet")

			miServiceRestartHour = loSystemSettings.ServiceRestartHour

			Try
				' Test connection only: it is opened and closed at once, and a failure is logged
				' without aborting the start.
				Using loConnection As New SqlConnection(lsConnectionstring)
					loConnection.Open()
					moLogger.Debug("OnStart: Datenbank verbunden")
				End Using
			Catch ex As Exception
				lbDbConnect = False
				moLogger.Error("OnStart: Datenbank nicht ereichbar [siehe->EventLog]")

				' The event-log text shows the connection string with the password replaced by
				' ReplacePasswordInConnectionstring.
				Dim lsMsg As String = "[SVC] " & ex.Message _
									& vbCrLf & "MSSQLServer: " & loSystemSettings.DataSource _
									& vbCrLf & "ConnectionString: " & ReplacePasswordInConnectionstring(lsConnectionstring, _msPassword)

				If loSystemSettings.IntegratedSecurity Then
					lsMsg &= vbCrLf & "Der Dienst muss unter dem Konto für die Windows-Authentifikation laufen."
				End If

				LogEvent(Me.EventLog, lsMsg, EventLogEntryType.Error)
			End Try

			' Listening starts whether or not the database test succeeded; only the later license
			' and update steps depend on lbDbConnect.
			moAuditserver.StartListen(Me.EventLog)
			lbGo = True

			' License branch: customer users and vendor templates are processed first, and only
			' then is the flag reset and the update routines run.
			If lbLicense Then 'neue Lizenz einspielen

				If lbDbConnect Then
					Dim liVersion As Integer = 0
					ProcessDBInfo(liVersion)
					ProcessCustomerUsers()
					ProcessVendorTemplates()
					Dim loErrors As List(Of String) = ProcessVendorTemplatesCustomerUsers()
					For Each loItem In loErrors
						moLogger.Warn("OnStart: {0}", loItem)
						LogEvent(Me.EventLog, loItem, EventLogEntryType.Warning)
					Next
					loErrors = ProcessAssessmentCustomerUsers(lsProgramData)
					For Each loItem In loErrors
						moLogger.Warn("OnStart: {0}", loItem)
						LogEvent(Me.EventLog, loItem, EventLogEntryType.Warning)
					Next

					' Reached only if every step above finished without an exception, so a failed
					' import leaves the flag at "1" and the next start tries again.
					loAppRoot.SetValue("9C7C8E57-EA10-4754-9C29-847E51737A94", "0")
					LogEvent(Me.EventLog, "Die neue Lizenz wurde eingespielt.", EventLogEntryType.SuccessAudit)
					moLogger.Info("OnStart: Die neue Lizenz wurde eingespielt")

					SetServiceVersion()
					DB144_UpdateAssessmentSubjects()
					PRG17_UpdateAssessmentStatuus()
					PRG17_UpdateValueDatasetFilenames(lsProgramData)
					PRG17_RestoreArchivedAssessments(moAuditserver)
					' Set so that an exception inside PRG19_UpdateDatasetsParentId stops the
					' service even when its message lacks "[DB".
					lbUnderDbInfoVersion = True
					moLogger.Debug("clsSharedFunctions.PRG19_UpdateDatasetsParentId")
					PRG19_UpdateDatasetsParentId()
					lbUnderDbInfoVersion = False
				Else
					LogEvent(Me.EventLog, [String].Format("[SVC] Der dorvitec auditServer wurde gestartet. Allerdings war der MSSQLServer '{0}' beim Start des Dienstes NICHT verfügbar/erreichbar. Die Lizenzänderungen konnten daher nicht eingespielt werden; auch eine Versionskontrolle der Datenbank konnte nicht durchgeführt werden. Falls erforderlich starten Sie bitte den MS SQL-Server manuell und ggf. den dorvitec auditService neu.", loSystemSettings.DataSource), EventLogEntryType.Warning)
					moLogger.Warn("OnStart: MsSql-License-Error [siehe->Eventlog]")
				End If

			Else ' ============================== nur Datenbankversion prüfen
				' Version-only branch: same update sequence as the license branch, but
				' ProcessAssessmentCustomerUsers runs after the updates instead of before.
				If lbDbConnect Then
					Dim liVersion As Integer = -1

					ProcessDBVersionInfo(liVersion)
					SetServiceVersion()
					moLogger.Debug("clsSharedFunctions.DB144_UpdateAssessmentSubjects")
					DB144_UpdateAssessmentSubjects()
					moLogger.Debug("clsSharedFunctions.PRG17_UpdateAssessmentStatuus")
					PRG17_UpdateAssessmentStatuus()
					moLogger.Debug("clsSharedFunctions.PRG17_UpdateValueDatasetFilenames")
					PRG17_UpdateValueDatasetFilenames(lsProgramData)
					moLogger.Debug("clsSharedFunctions.PRG17_RestoreArchivedAssessments")
					PRG17_RestoreArchivedAssessments(moAuditserver)
					lbUnderDbInfoVersion = True
					moLogger.Debug("clsSharedFunctions.PRG19_UpdateDatasetsParentId")
					PRG19_UpdateDatasetsParentId()
					lbUnderDbInfoVersion = False

					Dim loErrors As List(Of String) = ProcessAssessmentCustomerUsers(lsProgramData)
					For Each loItem In loErrors
						moLogger.Warn("OnStart: {0}", loItem)
						LogEvent(Me.EventLog, loItem, EventLogEntryType.Warning)
					Next

				Else
					LogEvent(Me.EventLog, [String].Format("[SVC] Der dorvitec auditServer wurde gestartet. Allerdings war der MSSQLServer '{0}' beim Start des Dienstes NICHT verfügbar/erreichbar. Eine Versionskontrolle der Datenbank konnte nicht durchgeführt werden. Falls erforderlich starten Sie bitte den MS SQL-Server manuell und ggf. den dorvitec auditService neu.", loSystemSettings.DataSource), EventLogEntryType.Warning)
					moLogger.Warn("OnStart: MsSql-Error [siehe->Eventlog]")
				End If
			End If

			' Only a value above -1 after this call enables the repeating restart timer.
			clsSharedFunctions.CheckServiceRestartHour(miServiceRestartHour)
			If miServiceRestartHour > -1 Then
				moLogger.Debug("ServiceRestartHour: {0}", miServiceRestartHour.ToString)
				miServiceRestartTimer = loSystemSettings.ServiceRestartTimer * 60000
				moLogger.Debug("ServcieRestartTimer: {0} Min.", loSystemSettings.ServiceRestartTimer.ToString)
				' AutoReset keeps the timer firing at every interval; each tick lets
				' DoServiceRestart decide whether this is the moment to restart.
				moRestartTimer = New Timers.Timer(miServiceRestartTimer)
				With moRestartTimer
					.AutoReset = True
					.Enabled = True
					AddHandler .Elapsed, AddressOf Me.ServiceRestartHandler
				End With
			End If

		Catch eEx As Exception
			Dim lsEx As String = eEx.Message
			LogEvent(Me.EventLog, lsEx, EventLogEntryType.Error)
			moLogger.Error(eEx, eEx.Message)

			' Stops the service when the message contains "[DB" or the failure came from the PRG19
			' update; otherwise it only reports a failed start if listening never began, and the
			' service keeps running.
			If InStr(lsEx, "[DB") > 0 OrElse lbUnderDbInfoVersion Then 'DBError -> Service wieder stoppen

				If moAuditserver IsNot Nothing Then
					moAuditserver.StopListen(Nothing)
					moAuditserver = Nothing
				End If

				' moAuditserver is already Nothing here, so the OnStop that this stop request
				' triggers skips StopListen.
				Me.Stop()

				If InStr(lsEx, "[DB") > 0 Then
					LogEvent(Me.EventLog, "Der dorvitec auditServer wurde aufgrund eines Datenbankfehlers wieder gestoppt!", EventLogEntryType.Error)
					moLogger.Error("OnStart: MsSql-Error [siehe->Eventlog]")
				Else
					LogEvent(Me.EventLog, "Der dorvitec auditServer wurde aufgrund eines Updatefehlers wieder gestoppt!", EventLogEntryType.Error)
					moLogger.Error("OnStart: Update-Error [siehe->Eventlog]")
				End If
			ElseIf Not lbGo Then
				LogEvent(Me.EventLog, "[SVC] Der dorvitec auditServer wurde NICHT gestartet!", EventLogEntryType.Error)
				moLogger.Error("OnStart: auditServer-Error [siehe->Eventlog]")
			End If
		End Try

		moLogger.Trace("OnStart.EXIT")
	End Sub

	''' <summary>
	''' Runs on a timer thread at each interval. The restart goes through a separate cmd.exe process
	''' so the start command can still run after this service process has stopped.
	''' </summary>
	Public Sub ServiceRestartHandler(sender As Object, e As System.EventArgs)
		moLogger.Trace("RestartServiceHandler.ENTER")
		Try
			If DoServiceRestart(miServiceRestartHour) Then

				Dim loProcess As New ProcessStartInfo
				loProcess.CreateNoWindow = True
				loProcess.FileName = "cmd.exe"
				' "&&" runs the start command only if the stop command succeeded; the name must
				' match the ServiceName set in New.
				loProcess.Arguments = "/C net stop dorvitecAuditService && net start dorvitecAuditService"
				loProcess.LoadUserProfile = False
				loProcess.UseShellExecute = False
				loProcess.WindowStyle = ProcessWindowStyle.Hidden
				loProcess.ErrorDialog = False
				Dim loExec As System.Diagnostics.Process
				loExec = New System.Diagnostics.Process
				loExec.StartInfo = loProcess
				loExec.Start()
			End If
		Catch ex As Exception
			' On any error the timer is detached and disposed, so no further restart attempts
			' happen during this run, and CheckServiceRestartHour is called with 0.
			moLogger.Error(ex, "ServiceRestartHandler: {0}", ex.Message)
			RemoveHandler moRestartTimer.Elapsed, AddressOf Me.ServiceRestartHandler
			With moRestartTimer
				.Enabled = False
				.Dispose()
			End With
			moLogger.Info("ServiceRestartHandler: ServiceRestartTimer cancelled")
			clsSharedFunctions.CheckServiceRestartHour(0)
		End Try
		moLogger.Trace("RestartServiceHandler.EXIT")
	End Sub

	''' <summary>
	''' The Finally clears the server reference even when StopListen throws, so a later stop never
	''' reuses a half-stopped server.
	''' </summary>
	Protected Overrides Sub OnStop()
		moLogger.Trace("OnStop.ENTER")
		Try
			If moAuditserver IsNot Nothing Then moAuditserver.StopListen(Me.EventLog)
		Catch e As Exception
			LogEvent(Me.EventLog, e.Message, EventLogEntryType.Error)
		Finally
			moAuditserver = Nothing
		End Try
		moLogger.Trace("OnStop.EXIT")
	End Sub

	''' <summary>
	''' Event log settings are changed between BeginInit and EndInit; AutoLog also writes the
	''' standard service start and stop entries under the same source.
	''' </summary>
	Public Sub New()
		moLogger.Trace("New.ENTER")
		Me.AutoLog = True
		Me.EventLog.BeginInit()
		Me.ServiceName = "dorvitecAuditService"

		With Me.EventLog
			.Log = "Application"
			.Source = "dorvitecAuditService"
			.MachineName = Environment.MachineName
		End With

		Me.EventLog.EndInit()
		moLogger.Trace("New.EXIT")
	End Sub

	''' <summary>
	''' Every event-log message in this class goes through here, so each one uses the Application
	''' log and source set up in New.
	''' </summary>
	Private Sub LogEvent(ByVal poEventLog As System.Diagnostics.EventLog, ByVal psMessage As String, ByVal piType As System.Diagnostics.EventLogEntryType)
		poEventLog.WriteEntry(psMessage, piType)
	End Sub

End Class
