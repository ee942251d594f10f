Imports auditServer.Listeners
Imports ServiceInterchanger
Imports ServiceInterchanger.Interchangers
Imports ServiceInterchanger.Interchangers.Net.Complex

Namespace Servers

	''' <summary>
	''' Concrete server. It builds the folder tree under a root path, clears old temp files, sets
	''' the shared Interchanger settings and registers its handlers. It then scales
	''' MaxRequestDuration by the performance factor. Listening starts only when StartListen is
	''' called.
	''' </summary>
	Public Class auditSrv
		Inherits Server

		''' <summary>
		''' Shared and initialised with the type, so the logger already exists when the base
		''' constructor calls the moLogger override. At that point the instance fields of this class
		''' are not yet set.
		''' </summary>
		Private Shared _moLogger As NLog.Logger = NLog.LogManager.GetLogger("Application.auditServer")
		Protected Overrides ReadOnly Property moLogger As NLog.Logger
			Get
				Return _moLogger
			End Get
		End Property

		''' <summary>
		''' Absolute form of the root path. Every folder below, and every folder handed to
		''' Interchanger, is built from it.
		''' </summary>
		Private msFilesRootDir As String

		Public MSSQLConnectionString As String
		Public ArchivesDir As String


	''' <summary>
	''' psPräfixes must hold at least one prefix, because element 0 is passed to InitInterchangers;
	''' an empty array fails there. pdPerformanceFactor is stored for the Interchangers and can also
	''' scale MaxRequestDuration at the end.
	''' </summary>
	Public Sub New(ByVal psRootPath As String, ByVal psConnectionString As String,
				   ByVal psPräfixes() As String, ByVal pdPerformanceFactor As Double)

			' Runs before anything else here. It creates the listener and registers
			' CheckServerAvailability, so that handler's duration is already part of
			' MaxRequestDuration.
			MyBase.New(psConnectionString, psPräfixes)

			moLogger.Trace("New.ENTER")

			MSSQLConnectionString = psConnectionString

			'Define Directories
			msFilesRootDir = System.IO.Path.GetFullPath(psRootPath)
			moLogger.Debug("New.RootDir: {0}", msFilesRootDir)

			' Each folder is created only if it is missing, so restarts keep existing content.
			' Parents are checked before their children (root, then assessments, then archives and
			' backups; templates before templates\office). The paths are joined with a literal
			' backslash after the full root path.
			If (Not System.IO.Directory.Exists(msFilesRootDir)) Then
				System.IO.Directory.CreateDirectory(msFilesRootDir)
			End If
			If (Not System.IO.Directory.Exists(msFilesRootDir & "\assessments")) Then
				System.IO.Directory.CreateDirectory(msFilesRootDir & "\assessments")
			End If
			If (Not System.IO.Directory.Exists(msFilesRootDir & "\assessments\archives")) Then
				System.IO.Directory.CreateDirectory(msFilesRootDir & "\assessments\archives")
			End If
			' Public copy of the archives path. The same path is also given to
			' Interchanger.ArchivesFolder below.
			ArchivesDir = msFilesRootDir & "\assessments\archives"
			If (Not System.IO.Directory.Exists(msFilesRootDir & "\templates")) Then
				System.IO.Directory.CreateDirectory(msFilesRootDir & "\templates")
			End If
			If (Not System.IO.Directory.Exists(msFilesRootDir & "\actionsets")) Then
				System.IO.Directory.CreateDirectory(msFilesRootDir & "\actionsets")
			End If
			If (Not System.IO.Directory.Exists(msFilesRootDir & "\temp")) Then
				System.IO.Directory.CreateDirectory(msFilesRootDir & "\temp")
			End If
			If (Not System.IO.Directory.Exists(msFilesRootDir & "\assessments\backups")) Then
				System.IO.Directory.CreateDirectory(msFilesRootDir & "\assessments\backups")
			End If
			If (Not System.IO.Directory.Exists(msFilesRootDir & "\resources")) Then
				System.IO.Directory.CreateDirectory(msFilesRootDir & "\resources")
			End If
			If (Not System.IO.Directory.Exists(msFilesRootDir & "\templates\office")) Then
				System.IO.Directory.CreateDirectory(msFilesRootDir & "\templates\office")
			End If

			'delete all files in temp-folder that are older than 1 day
			Try
				' Runs on every start. A temp file is deleted once at least one whole day has
				' passed since its creation time, measured in local time. For example, a file
				' created 23 hours ago is kept and one created 25 hours ago is deleted. Only files
				' directly in temp are checked; subfolders are left alone.
				Dim oDI As New System.IO.DirectoryInfo(msFilesRootDir & "\temp")
				Dim aryFi As IO.FileInfo() = oDI.GetFiles()
				Dim fi As IO.FileInfo
				For Each fi In aryFi
					If (Now - fi.CreationTime).Days >= 1 Then
						fi.Delete()
					End If
				Next
			Catch ex As Exception
				' Only FileNotFoundException, such as a file that vanished between listing and
				' deleting, is swallowed, and it still ends the loop for the remaining files. Any
				' other error, such as a file in use, is rethrown and aborts construction.
				If (Not ex.GetType().Equals(GetType(System.IO.FileNotFoundException))) Then
					Throw
				End If
			End Try

		' Initialises the shared Interchanger state using the first URL prefix only. It runs after
		' the folders exist and before the shared folder settings below are assigned.
		Interchanger.InitInterchangers(Interchanger.ClientTypes.AuditSrv, "1.0", psPräfixes(0), 90, "unknown")

		' The factor is stored as given, even when it is 1 or less; only the scaling of
		' MaxRequestDuration at the end checks for values above 1.
		Interchanger.PerformanceFactor = pdPerformanceFactor
		' Shared settings that all Interchangers see. They are assigned before any of this
		' server's handlers are created, and each folder matches one created above.
		Interchanger.MSSQLConnectionString = MSSQLConnectionString
		Interchanger.ResourcesFolder = msFilesRootDir & "\resources"
		Interchanger.OfficeTemplatesFolder = msFilesRootDir & "\templates\office"
		Interchanger.ArchivesFolder = msFilesRootDir & "\assessments\archives"
		Interchanger.DatasetsFolder = msFilesRootDir & "\actionsets"
		Interchanger.TempFolder = msFilesRootDir & "\temp"
		Interchanger.TemplatesFolder = msFilesRootDir & "\templates"
		Interchanger.AssessmentsFolder = msFilesRootDir & "\assessments"
		Interchanger.BackupsFolder = msFilesRootDir & "\assessments\backups"

		'Define AuditSrv-Responses
		RegisterInterchanger(New Interchangers.Net.Complex.DummyTestInterchanger)


			'Abläufe registrieren
			RegisterInterchanger(New Interchangers.Net.Simple.Gets.DAOReadDatabaseInfo)
			' Every handler goes through RegisterInterchanger. The key comes from each handler's
			' own content types, RequestMethodType and ActionKey, not from the Gets or Posts
			' namespace it lives in. A later handler with an equal key silently replaces an
			' earlier one, so registration order matters only for such duplicates.
			RegisterInterchanger(New Interchangers.Net.Simple.Gets.DAOReadServiceInfo)
			RegisterInterchanger(New Interchangers.Net.Simple.Gets.DAOReadAllSystemInfos)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAODeleteSysteminfos)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOUpdateServiceinfos)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOUpdateDatabaseinfos)
			RegisterInterchanger(New Interchangers.Net.Simple.Gets.DAOReadAllArchives)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOCreateArchiveRecord)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadArchives)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOUpdateArchives)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAODeleteArchives)
			RegisterInterchanger(New Interchangers.Net.Simple.Gets.DAOReadAllTemplates)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadTemplates)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOUpdateTemplates)
			RegisterInterchanger(New Interchangers.Net.Simple.Gets.DAOReadAllAssessments)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadAssessments)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOUpdateAssessments)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadAssessmentUsers)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadUserAssessments)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOUpdateAssessmentUsers)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadUsergroupAssessments)
			RegisterInterchanger(New Interchangers.Net.Simple.Gets.DAOReadAllAbsenceReasons)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadExternalReferences)
			RegisterInterchanger(New Interchangers.Net.Simple.Gets.DAOReadAllSubjects)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOCreateSubjects)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadSubjects)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOUpdateSubjects)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAODeleteSubjects)
			RegisterInterchanger(New Interchangers.Net.Simple.Gets.DAOReadAllAppointments)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOCreateAppointments)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadAppointments)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOUpdateAppointments)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAODeleteAppointments)
			RegisterInterchanger(New Interchangers.Net.Simple.Gets.DAOReadAllAppointmentLabels)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOUpdateAppointmentLabels)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadAppointmentLabels)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadTimeEntries)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOUpdateTimeEntries)
			RegisterInterchanger(New Interchangers.Net.Simple.Gets.DAOReadAllUsers)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadUsers)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOUpdateUsers)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAODeleteInactiveUsers)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadUserVendortemplates)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadUserUserGroups)
			RegisterInterchanger(New Interchangers.Net.Simple.Gets.DAOReadAllUsergroups)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOCreateUsergroups)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadUsergroups)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOUpdateUsergroups)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAODeleteUsergroups)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOCreateUsergroupUsers)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadUsergroupUsers)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAODeleteUsergroupUsers)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOCreateUserAbsences)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadUserAbsences)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOUpdateUserAbsencesByQuery)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAODeleteUserAbsencesByRecords)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAODeleteUserAbsencesByQuery)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadAbsenceReasons)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOCreateAbsenceReasons)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOUpdateAbsenceReasons)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAODeleteAbsenceReasons)
			RegisterInterchanger(New Interchangers.Net.Simple.Gets.DAOReadAllDatasets)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOCreateDatasets)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadDatasets)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOUpdateDatasets)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAODeleteDatasets)
			RegisterInterchanger(New Interchangers.Net.Simple.Gets.DAOReadAllVendortemplates)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadVendortemplates)
			RegisterInterchanger(New Interchangers.Net.Simple.Posts.DAOReadVendortemplateUsers)

			'File-Stram-Abläufe registrieren
			RegisterInterchanger(New Interchangers.Files.Gets.ReceiveZippedLogFiles)
			' File handlers are registered the same way as the database handlers, into the same
			' registry and under the same key rules. Their RequestDuration values also feed
			' MaxRequestDuration.
			RegisterInterchanger(New Interchangers.Files.Posts.DeleteLogFiles)
			RegisterInterchanger(New Interchangers.Files.Gets.GetSetNLogDebugLevel)
			RegisterInterchanger(New Interchangers.Files.Posts.UpdateService)
			RegisterInterchanger(New Interchangers.Files.Posts.UploadResource)
			RegisterInterchanger(New Interchangers.Files.Gets.DownloadResource)
			RegisterInterchanger(New Interchangers.Files.Gets.DownloadOfficeTemplate)
			RegisterInterchanger(New Interchangers.Files.Gets.OfficeTemplateExists)
			RegisterInterchanger(New Interchangers.Files.Posts.UploadOfficeTemplate)
			RegisterInterchanger(New Interchangers.Files.Posts.DeleteOfficeTemplate)
			RegisterInterchanger(New Interchangers.Files.Posts.UploadHistoryWC)
			RegisterInterchanger(New Interchangers.Files.Posts.UploadArchiveFile)

			' Abläufe registrieren
				RegisterInterchanger(New Interchangers.Net.Complex.Logon)
				' Whichever handler has the longest RequestDuration across all these groups sets
				' MaxRequestDuration. That value is handed to every SendResponse call, including
				' the quick ones.
				RegisterInterchanger(New Interchangers.Net.Complex.UploadAssessmentWC)
				RegisterInterchanger(New Interchangers.Net.Complex.DownloadTemplateContainer)
				RegisterInterchanger(New Interchangers.Net.Complex.DownloadDatasetFile)
				RegisterInterchanger(New Interchangers.Net.Complex.CheckOutAssessmentContainer)
				RegisterInterchanger(New Interchangers.Net.Complex.DownloadAssessmentWC)
				RegisterInterchanger(New Interchangers.Net.Complex.DownloadAssessmentHistory)
				RegisterInterchanger(New Interchangers.Net.Complex.GetAdditionalArchiveFilenames)
				RegisterInterchanger(New Interchangers.Net.Complex.GetOfficeTemplateFilenames)
				RegisterInterchanger(New Interchangers.Net.Complex.GetMergeTargetInfosFromAssessmentWC)
				RegisterInterchanger(New Interchangers.Net.Complex.GetTemplateRecordFromAssessmentFile)
				RegisterInterchanger(New Interchangers.Net.Complex.CopyAsNewAssessment)
				RegisterInterchanger(New Interchangers.Net.Complex.UninstallValueSetFile)
				RegisterInterchanger(New Interchangers.Net.Complex.UninstallNoteSetFile)
				RegisterInterchanger(New Interchangers.Net.Complex.UninstallAdaptionNodeSetFile)
				RegisterInterchanger(New Interchangers.Net.Complex.UninstallExternalRefrenceSetFile)
				RegisterInterchanger(New Interchangers.Net.Complex.UninstallPermissionSetFile)
				RegisterInterchanger(New Interchangers.Net.Complex.UninstallAdaptionFlagSetFile)
				RegisterInterchanger(New Interchangers.Net.Complex.UninstallPredictionEffortSetFile)
				RegisterInterchanger(New Interchangers.Net.Complex.DeleteAssessment)
				RegisterInterchanger(New Interchangers.Net.Complex.GetActiveAssessmentsByWinlogin)
				RegisterInterchanger(New Interchangers.Net.Complex.RestartService)
				RegisterInterchanger(New Interchangers.Net.Complex.ApplyNewServiceLicense)
				RegisterInterchanger(New Interchangers.Net.Complex.CreateLocks)
				RegisterInterchanger(New Interchangers.Net.Complex.RemoveLocks)
				RegisterInterchanger(New Interchangers.Net.Complex.RefreshLocks)
				RegisterInterchanger(New Interchangers.Net.Complex.CheckLocksAvailable)
				RegisterInterchanger(New Interchangers.Net.Complex.ReplaceAssessmentContainerSync)
				RegisterInterchanger(New Interchangers.Net.Complex.ReplaceAssessmentContainerWC)
				RegisterInterchanger(New Interchangers.Net.Complex.RecalcAssessmentStatistics)
				RegisterInterchanger(New Interchangers.Net.Complex.RecalcAssessmentUserStatistics)
				RegisterInterchanger(New Interchangers.Net.Complex.InstallTemplateContainer)
				RegisterInterchanger(New Interchangers.Net.Complex.UninstallTemplateContainer)
				RegisterInterchanger(New Interchangers.Net.Complex.CreateAssessment)
				RegisterInterchanger(New Interchangers.Net.Complex.ArchiveAssessment)
				RegisterInterchanger(New Interchangers.Net.Complex.DownloadOrDeleteArchiveFile)
				RegisterInterchanger(New Interchangers.Net.Complex.UpdateValueSet)
				RegisterInterchanger(New Interchangers.Net.Complex.UpdateNoteSet)
				RegisterInterchanger(New Interchangers.Net.Complex.UpdateIndividualizationSet)
				RegisterInterchanger(New Interchangers.Net.Complex.UpdateAdaptionFlagSet)
				RegisterInterchanger(New Interchangers.Net.Complex.UpdateExternalRefrenceSet)
				RegisterInterchanger(New Interchangers.Net.Complex.UpdatePermissionSet)
				RegisterInterchanger(New Interchangers.Net.Complex.UpdatePredictedEffortSet)
				RegisterInterchanger(New Interchangers.Net.Complex.InstallValueSetFromFile)
				RegisterInterchanger(New Interchangers.Net.Complex.InstallValueSetFromAssessment)
				RegisterInterchanger(New Interchangers.Net.Complex.InstallNoteSetFromFile)
				RegisterInterchanger(New Interchangers.Net.Complex.InstallNoteSetFromAssessment)
				RegisterInterchanger(New Interchangers.Net.Complex.InstallAdaptionNodeSetFromFile)
				RegisterInterchanger(New Interchangers.Net.Complex.InstallAdaptionNodesSetFromAssessment)
				RegisterInterchanger(New Interchangers.Net.Complex.InstallAdaptionFlagSetFromFile)
				RegisterInterchanger(New Interchangers.Net.Complex.InstallAdaptionFlagSetFromAssessment)
				RegisterInterchanger(New Interchangers.Net.Complex.InstallPredictedEffortSetFromFile)
				RegisterInterchanger(New Interchangers.Net.Complex.InstallPredictedEffortSetFromAssessment)
				RegisterInterchanger(New Interchangers.Net.Complex.InstallExternalReferenceSetFromFile)
				RegisterInterchanger(New Interchangers.Net.Complex.InstallExternalReferenceSetFromAssessment)
				RegisterInterchanger(New Interchangers.Net.Complex.InstallPermissionSetFromFile)
				RegisterInterchanger(New Interchangers.Net.Complex.InstallPermissionSetFromAssessment)
				RegisterInterchanger(New Interchangers.Net.Complex.CreateAssessmentWorkingCopies)
				RegisterInterchanger(New Interchangers.Net.Complex.RestoreAssessmentWorkingCopy)
				RegisterInterchanger(New Interchangers.Net.Complex.DeleteTempFile)
				RegisterInterchanger(New Interchangers.Net.Complex.TimeEntriesWrite)
				RegisterInterchanger(New Interchangers.Net.Complex.TimeEntriesRead)
				RegisterInterchanger(New Interchangers.Net.Complex.UpdateContainerPermissions)

			'Default-html-Response registrieren
			DefaultAction = New Interchangers.Html.Gets.DefaultWebsiteInterchanger
			' DefaultAction is assigned before it is registered. It answers requests without an
			' action, and it can also be reached through its own key in the normal lookup. Its
			' duration counts toward MaxRequestDuration like any other handler.
			RegisterInterchanger(DefaultAction)

			' Scaling happens only for factors above 1 and only after all registrations. For
			' example, a maximum of 30 with factor 1.5 becomes 45, while a factor of 0.5 leaves it
			' at 30. A handler registered later through the public RegisterInterchanger can still
			' raise the value, unscaled.
			If (pdPerformanceFactor > 1) Then
				MaxRequestDuration *= pdPerformanceFactor
			End If
			' Logs the final maximum duration, four times that value as the duration before busy,
			' and the factor. The four-times figure is computed only for this log line.
			moLogger.Debug("New: MaxRequestDuration '{0}' DurationBeforeBusy '{1}' PerfomanceFactor '{2}'", MaxRequestDuration.ToString, (MaxRequestDuration * 4).ToString(), pdPerformanceFactor.ToString)
			moLogger.Trace("New.EXIT")

		End Sub

	End Class

End Namespace
