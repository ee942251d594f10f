Imports System.IO
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports auditDAO
Imports auditDAO.Records
Imports auditDAO.Queries
Imports auditDAL.Handlers
Imports auditServer.Servers
Imports NLog

''' <summary>
''' What clsMain, auditService and SystemConfigDialog share: SystemConfig.xml, the connection string, the licence
''' check before any start, the database steps of OnStart and the rule of the daily restart.
''' </summary>
Public NotInheritable Class clsSharedFunctions

#Region "Enums and Constants"
    ''' <summary>
    ''' Who asks: the service manager (SCMSCOPE), the installer, the settings of an installed service, or the
    ''' connection test of the settings screen.
    ''' </summary>
    Public Enum checkScope
        SCMSCOPE
        INSTALLSCOPE
        CHANGESETTINGS
        TESTSCOPE
    End Enum

    ''' <summary>
    ''' The licence file in the program folder, the name under which ApplyNewServiceLicense stores a new one.
    ''' </summary>
    Public Const LICENSE_FILENAME As String = ServiceInterchanger.Interchangers.Net.Complex.ApplyNewServiceLicense.LICENSE_FILENAME

    ''' <summary>
    ''' Version of the tables that this program works on (SystemInfos, Kind "Database").
    ''' </summary>
    Public Const DATABASE_VERSION As Integer = 144

    Public Const SYSTEMINFO_DATABASE As String = "Database"
    Public Const SYSTEMINFO_SERVICE As String = "Service"
#End Region

#Region "Members"
    Private Shared ReadOnly moLogger As Logger = LogManager.GetLogger("Application.clsSharedFunctions")

    ''' <summary>
    ''' The plain password of the last connection string, to mask it in messages.
    ''' </summary>
    Public Shared _msPassword As String = ""
    ''' <summary>
    ''' The last connection string; the database steps work on it.
    ''' </summary>
    Private Shared msConnectionstring As String = ""
    ''' <summary>
    ''' The day on which the daily restart is done (or no longer due).
    ''' </summary>
    Private Shared mdRestartDoneOn As Date = Date.MinValue

    ''' <summary>
    ''' The licence, set once it is loaded and all its checks have passed.
    ''' </summary>
    Public Shared License As auditServiceLicense.Handler = Nothing
#End Region

#Region "SystemConfig"
    Public Shared Function LoadSystemConfig(psFilename As String, piScope As checkScope) As SystemSettings
        moLogger.Trace("LoadSystemConfig.ENTER")
        ' The service starts only with a licence, whoever starts it.
        If piScope = checkScope.SCMSCOPE AndAlso License Is Nothing Then
            CheckLicense(Path.GetDirectoryName(psFilename), piScope)
        End If

        Dim loSettings As SystemSettings
        If File.Exists(psFilename) Then
            Using loStream As New FileStream(psFilename, FileMode.Open, FileAccess.Read)
                loSettings = CType(New XmlSerializer(GetType(SystemSettings)).Deserialize(loStream), SystemSettings)
            End Using
        ElseIf piScope = checkScope.SCMSCOPE Then
            Throw New Exception("Die Konfigurationsdatei '" & psFilename & "' wurde nicht gefunden!")
        Else
            moLogger.Info("LoadSystemConfig: '{0}' nicht vorhanden, Voreinstellungen", psFilename)
            loSettings = New SystemSettings
        End If
        moLogger.Trace("LoadSystemConfig.EXIT")
        Return loSettings
    End Function

    Public Shared Sub SaveSystemConfig(poSettings As SystemSettings, psFilename As String)
        moLogger.Trace("SaveSystemConfig.ENTER")
        Using loStream As New FileStream(psFilename, FileMode.Create, FileAccess.Write)
            Call New XmlSerializer(GetType(SystemSettings)).Serialize(loStream, poSettings)
        End Using
        moLogger.Info("SaveSystemConfig: '{0}' gespeichert", psFilename)
        moLogger.Trace("SaveSystemConfig.EXIT")
    End Sub

    ''' <summary>
    ''' The connection string of the settings; the stored password is decrypted unless it is "default".
    ''' NetworkLibrary is left out: Mono's SqlClient refuses the keyword, and its default "dbmssocn" (TCP/IP)
    ''' is what SqlClient uses for "host,port" anyway.
    ''' </summary>
    Public Shared Function Connectionstring(poSettings As SystemSettings) As String
        moLogger.Trace("Connectionstring.ENTER")
        If poSettings.Password.ToLower = "default" Then
            _msPassword = poSettings.Password
        Else
            _msPassword = DecryptTripleDES(poSettings.Password)
        End If
        Dim loBuilder As New SqlConnectionStringBuilder
        With loBuilder
            .DataSource = poSettings.DataSource
            .InitialCatalog = poSettings.InitialCatalog
            .Encrypt = poSettings.EncryptAndTrust
            .TrustServerCertificate = poSettings.EncryptAndTrust
            .IntegratedSecurity = poSettings.IntegratedSecurity
            .ConnectTimeout = poSettings.ConnectTimeout
            .UserID = poSettings.UserID
            .Password = _msPassword
        End With
        msConnectionstring = loBuilder.ConnectionString
        moLogger.Trace("Connectionstring.EXIT")
        Return msConnectionstring
    End Function

    Public Shared Function ReplacePasswordInConnectionstring(psText As String, psPassword As String) As String
        If String.IsNullOrEmpty(psText) OrElse String.IsNullOrEmpty(psPassword) Then Return psText
        Return psText.Replace(psPassword, "*****")
    End Function
#End Region

#Region "Paths"
    ''' <summary>
    ''' True when the path lies on a drive letter that is a connected network drive.
    ''' </summary>
    Public Shared Function IsMappedNetworkDrive(psPath As String) As Boolean
        If String.IsNullOrEmpty(psPath) OrElse psPath.Length < 2 OrElse psPath(1) <> ":"c Then Return False
        Try
            Return New DriveInfo(psPath.Substring(0, 1)).DriveType = DriveType.Network
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' As shlwapi's PathIsUNCServerShareW: True only for "\\server\share" (no further path part).
    ''' </summary>
    Public Shared Function PathIsUNCServerShareW(psPath As String) As Boolean
        If psPath Is Nothing OrElse Not psPath.StartsWith("\\") Then Return False
        Return psPath.Substring(2).Split("\"c).Length = 2
    End Function
#End Region

#Region "Prerequisites and licence"
    ''' <summary>
    ''' TESTSCOPE only tests the connection of the given settings. INSTALLSCOPE and CHANGESETTINGS load and check
    ''' the licence and log a failure. SCMSCOPE refuses (throws) without a valid licence or SystemConfig.xml.
    ''' </summary>
    Public Shared Sub CheckPrerequisites(psExecutionPath As String, psConfigFilename As String, psServerFolder As String,
                                         poSettings As SystemSettings, piScope As checkScope)
        moLogger.Trace("CheckPrerequisites.ENTER")
        moLogger.Debug("CheckPrerequisites: {0} '{1}' '{2}' '{3}'", piScope.ToString, psExecutionPath, psConfigFilename, psServerFolder)
        Select Case piScope
            Case checkScope.TESTSCOPE
                Dim lsConnectionstring As String = Connectionstring(poSettings)
                Try
                    Using loConnection As New SqlConnection(lsConnectionstring)
                        loConnection.Open()
                    End Using
                Catch ex As Exception
                    Throw New Exception(ex.Message & vbCrLf & "ConnectionString: " & lsConnectionstring, ex)
                End Try
            Case checkScope.SCMSCOPE
                CheckLicense(psExecutionPath, piScope)
                If poSettings Is Nothing Then LoadSystemConfig(Path.Combine(psExecutionPath, psConfigFilename), piScope)
            Case Else
                Try
                    CheckLicense(psExecutionPath, piScope)
                Catch ex As Exception
                    moLogger.Error(ex, "CheckPrerequisites: {0}", ex.Message)
                End Try
        End Select
        moLogger.Trace("CheckPrerequisites.EXIT")
    End Sub

    ''' <summary>
    ''' Loads the licence file of the folder and checks it; License is set only when every check passes.
    ''' </summary>
    Private Shared Sub CheckLicense(psFolder As String, piScope As checkScope)
        moLogger.Trace("CheckLicense.ENTER")
        License = Nothing
        Dim loLicense As New auditServiceLicense.Handler(psFolder, LICENSE_FILENAME)
        Dim lsInRegistry As String = ""
        If Not loLicense.CheckLicenseCreateDate(lsInRegistry, piScope = checkScope.SCMSCOPE) Then
            Throw New Exception("Die Lizenz ist älter als die bereits eingespielte Lizenz vom " & lsInRegistry & "!")
        End If
        If Not loLicense.CheckBinding_Vendor(lsInRegistry, loLicense.BindingVendorReplace) Then
            Throw New Exception("Die Lizenz gehört nicht zum Hersteller '" & lsInRegistry & "'!")
        End If
        If Not loLicense.CheckBinding_Customer(lsInRegistry, loLicense.BindingCustomerReplace) Then
            Throw New Exception("Die Lizenz gehört nicht zum Lizenznehmer '" & lsInRegistry & "'!")
        End If
        If loLicense.ExpiryDate <> Nothing AndAlso loLicense.ExpiryDate < Today Then
            Throw New Exception("Die Lizenz ist am " & loLicense.ExpiryDate.ToString("dd.MM.yyyy") & " abgelaufen!")
        End If
        License = loLicense
        moLogger.Info("CheckLicense: Lizenz von '{0}' gültig", License.BindingCustomer)
        moLogger.Trace("CheckLicense.EXIT")
    End Sub
#End Region

#Region "Database steps"
    ''' <summary>
    ''' Creates the tables when the database has none, records the database version and compares it with
    ''' DATABASE_VERSION: an older one is raised to it, a newer one stops the service ("[DB").
    ''' </summary>
    Public Shared Sub ProcessDBVersionInfo(ByRef piVersion As Integer)
        moLogger.Trace("ProcessDBVersionInfo.ENTER")
        ' A ByRef parameter cannot be set inside the unit of work: it gets the version when the step ends, thrown or not.
        Dim liVersion As Integer = piVersion
        Try
            If Not DatabaseHasTables() Then
                Using loConnection As New SqlConnection(msConnectionstring)
                    loConnection.Open()
                    Using loCommand As New SqlCommand(Schema.Script(), loConnection)
                        loCommand.ExecuteNonQuery()
                    End Using
                End Using
                moLogger.Info("ProcessDBVersionInfo: Tabellen angelegt")
            End If
            DataTransaction.Run(Of SystemInfo)(msConnectionstring, Sub(loHandler)
                Dim loInfo As SystemInfo = loHandler.SelectObjects(KindQuery(SYSTEMINFO_DATABASE)).FirstOrDefault
                If loInfo Is Nothing Then
                    loInfo = New SystemInfo With {.ID = Guid.NewGuid, .Kind = SYSTEMINFO_DATABASE, .Version = DATABASE_VERSION.ToString, .ChangedAt = Now}
                    loHandler.InsertObjects({loInfo})
                End If
                liVersion = CInt(loInfo.Version)
                If liVersion > DATABASE_VERSION Then
                    Throw New Exception(String.Format("Die Datenbankversion {0} ist neuer als die Version {1} des Dienstes.", liVersion, DATABASE_VERSION))
                ElseIf liVersion < DATABASE_VERSION Then
                    moLogger.Info("ProcessDBVersionInfo: Datenbankversion {0} -> {1}", liVersion, DATABASE_VERSION)
                    loInfo.Version = DATABASE_VERSION.ToString
                    loInfo.ChangedAt = Now
                    loHandler.UpdateObjects({loInfo})
                    liVersion = DATABASE_VERSION
                End If
            End Sub)
        Catch ex As Exception
            Throw New Exception("[DB] " & ex.Message, ex)
        Finally
            piVersion = liVersion
        End Try
        moLogger.Trace("ProcessDBVersionInfo.EXIT")
    End Sub

    ''' <summary>
    ''' The database step of the licence path: as ProcessDBVersionInfo.
    ''' </summary>
    Public Shared Sub ProcessDBInfo(ByRef piVersion As Integer)
        moLogger.Trace("ProcessDBInfo.ENTER")
        ProcessDBVersionInfo(piVersion)
        moLogger.Info("ProcessDBInfo: Datenbankversion {0}", piVersion)
        moLogger.Trace("ProcessDBInfo.EXIT")
    End Sub

    ''' <summary>
    ''' Records the version of this program (SystemInfos, Kind "Service") when it differs.
    ''' </summary>
    Public Shared Sub SetServiceVersion()
        moLogger.Trace("SetServiceVersion.ENTER")
        Dim lsVersion As String = GetType(clsSharedFunctions).Assembly.GetName.Version.ToString
        DataTransaction.Run(Of SystemInfo)(msConnectionstring, Sub(loHandler)
            Dim loInfo As SystemInfo = loHandler.SelectObjects(KindQuery(SYSTEMINFO_SERVICE)).FirstOrDefault
            If loInfo Is Nothing Then
                loHandler.InsertObjects({New SystemInfo With {.ID = Guid.NewGuid, .Kind = SYSTEMINFO_SERVICE, .Version = lsVersion, .ChangedAt = Now}})
            ElseIf loInfo.Version <> lsVersion Then
                loInfo.Version = lsVersion
                loInfo.ChangedAt = Now
                loHandler.UpdateObjects({loInfo})
            End If
        End Sub)
        moLogger.Trace("SetServiceVersion.EXIT")
    End Sub

    ''' <summary>
    ''' Users from the licence: each licensed login is an active user with the licence's roles, every other user
    ''' is set inactive.
    ''' </summary>
    Public Shared Sub ProcessCustomerUsers()
        moLogger.Trace("ProcessCustomerUsers.ENTER")
        ' Entries: "DOMAIN\winuser" or "DOMAIN\winuser|roles"
        Dim loLicensed As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each lsEntry As String In License.BindingCustomerWinUsers
            Dim lsParts() As String = lsEntry.Split("|"c)
            If lsParts(0).Trim <> "" Then loLicensed(lsParts(0).Trim) = If(lsParts.Length > 1, lsEntry.Substring(lsEntry.IndexOf("|"c) + 1), "")
        Next

        DataTransaction.Run(Of User)(msConnectionstring, Sub(loHandler)
            Dim loUsers As List(Of User) = loHandler.SelectObjects(New Query).ToList
            For Each loUser As User In loUsers
                Dim lsLogin As String = If(loUser.WinLogin, "")
                Dim lbActive As Boolean = loLicensed.ContainsKey(lsLogin)
                Dim lsRoles As String = If(lbActive, loLicensed(lsLogin), loUser.Roles)
                If loUser.Active <> lbActive OrElse loUser.Roles <> lsRoles Then
                    ' Roles is read-only for the record update: set it through the query update.
                    Dim loQuery As New Query
                    loQuery.SetValues.Add(New SetValue("Active", lbActive))
                    loQuery.SetValues.Add(New SetValue("Roles", lsRoles))
                    loQuery.OrConditions.Add(New WhereCondition("ID", ConditionOperators.Equal, loUser.ID))
                    loHandler.UpdateObjects(loQuery)
                    moLogger.Info("ProcessCustomerUsers: '{0}' aktiv={1} Rollen='{2}'", loUser.WinLogin, lbActive, lsRoles)
                End If
                loLicensed.Remove(lsLogin)
            Next
            For Each loNew In loLicensed
                loHandler.InsertObjects({New User With {.ID = Guid.NewGuid, .WinLogin = loNew.Key, .Name = loNew.Key, .Roles = loNew.Value, .Active = True}})
                moLogger.Info("ProcessCustomerUsers: '{0}' angelegt", loNew.Key)
            Next
        End Sub)
        moLogger.Trace("ProcessCustomerUsers.EXIT")
    End Sub

    ''' <summary>
    ''' Vendortemplates from the licence: licensed names are added, the others deleted (with their user links).
    ''' </summary>
    Public Shared Sub ProcessVendorTemplates()
        moLogger.Trace("ProcessVendorTemplates.ENTER")
        Dim loNames As List(Of String) = LicensedVendorTemplates()
        DataTransaction.Run(Of Vendortemplate)(msConnectionstring, Sub(loHandler)
            Dim loTemplates As List(Of Vendortemplate) = loHandler.SelectObjects(New Query).ToList
            Dim loRemoved As List(Of Vendortemplate) = loTemplates.Where(Function(t) Not loNames.Contains(t.Name, StringComparer.OrdinalIgnoreCase)).ToList
            If loRemoved.Count > 0 Then loHandler.DeleteObjects(loRemoved)
            For Each lsName As String In loNames
                If Not loTemplates.Any(Function(t) String.Equals(t.Name, lsName, StringComparison.OrdinalIgnoreCase)) Then
                    loHandler.InsertObjects({New Vendortemplate With {.ID = Guid.NewGuid, .Name = lsName}})
                End If
            Next
        End Sub)
        moLogger.Trace("ProcessVendorTemplates.EXIT")
    End Sub

    ''' <summary>
    ''' VendortemplateUsers from the licence's logins per vendor template. A login without a user is a warning.
    ''' </summary>
    Public Shared Function ProcessVendorTemplatesCustomerUsers() As List(Of String)
        moLogger.Trace("ProcessVendorTemplatesCustomerUsers.ENTER")
        Dim loWarnings As New List(Of String)
        DataTransaction.Run(Of Vendortemplate)(msConnectionstring, Sub(loTemplateHandler)
            Dim loUserHandler As MSSQLDataHandler(Of User) = DataTransaction.Join(Of User)(msConnectionstring, loTemplateHandler)
            Dim loLinkHandler As MSSQLDataHandler(Of VendortemplateUser) = DataTransaction.Join(Of VendortemplateUser)(msConnectionstring, loTemplateHandler)
            Dim loUsers As List(Of User) = loUserHandler.SelectObjects(New Query).ToList
            For Each loTemplate As Vendortemplate In loTemplateHandler.SelectObjects(New Query)
                Dim loWanted As New List(Of Guid)
                For Each lsLogin As String In License.BindingVendorTemplateCustomerWinLogins(loTemplate.Name)
                    If lsLogin.Trim = "" Then Continue For
                    Dim loUser As User = loUsers.FirstOrDefault(Function(u) String.Equals(u.WinLogin, lsLogin.Trim, StringComparison.OrdinalIgnoreCase))
                    If loUser Is Nothing Then
                        loWarnings.Add(String.Format("Der Benutzer '{0}' der Vorlage '{1}' ist kein Benutzer des auditService.", lsLogin.Trim, loTemplate.Name))
                    Else
                        loWanted.Add(loUser.ID)
                    End If
                Next
                Dim loQuery As New Query
                loQuery.OrConditions.Add(New WhereCondition("VendortemplateID", ConditionOperators.Equal, loTemplate.ID))
                Dim loLinks As List(Of VendortemplateUser) = loLinkHandler.SelectObjects(loQuery).ToList
                Dim loRemoved As List(Of VendortemplateUser) = loLinks.Where(Function(l) Not loWanted.Contains(l.UserID)).ToList
                If loRemoved.Count > 0 Then loLinkHandler.DeleteObjects(loRemoved)
                For Each loUserID As Guid In loWanted.Distinct
                    If Not loLinks.Any(Function(l) l.UserID = loUserID) Then
                        loLinkHandler.InsertObjects({New VendortemplateUser With {.ID = Guid.NewGuid, .VendortemplateID = loTemplate.ID, .UserID = loUserID}})
                    End If
                Next
            Next
        End Sub)
        moLogger.Trace("ProcessVendorTemplatesCustomerUsers.EXIT")
        Return loWarnings
    End Function

    ''' <summary>
    ''' Warnings for the assessments' users that are unknown or no longer active, naming a working copy that
    ''' such a user still has in the data folder.
    ''' </summary>
    Public Shared Function ProcessAssessmentCustomerUsers(psProgramData As String) As List(Of String)
        moLogger.Trace("ProcessAssessmentCustomerUsers.ENTER")
        Dim loWarnings As New List(Of String)
        DataTransaction.Run(Of AssessmentUser)(msConnectionstring, Sub(loHandler)
            Dim loUsers As Dictionary(Of Guid, User) = DataTransaction.Join(Of User)(msConnectionstring, loHandler).SelectObjects(New Query).ToDictionary(Function(u) u.ID)
            Dim loAssessments As Dictionary(Of Guid, Assessment) = DataTransaction.Join(Of Assessment)(msConnectionstring, loHandler).SelectObjects(New Query).ToDictionary(Function(a) a.ID)
            For Each loLink As AssessmentUser In loHandler.SelectObjects(New Query)
                If loLink.UserID = Guid.Empty OrElse Not loAssessments.ContainsKey(loLink.AssessmentID) Then Continue For
                Dim lsAssessment As String = loAssessments(loLink.AssessmentID).Name
                If Not loUsers.ContainsKey(loLink.UserID) Then
                    loWarnings.Add(String.Format("Der Bewertung '{0}' ist ein unbekannter Benutzer ({1}) zugeordnet.", lsAssessment, loLink.UserID))
                ElseIf Not loUsers(loLink.UserID).Active Then
                    Dim lsWinLogin As String = loUsers(loLink.UserID).WinLogin
                    Dim lsMsg As String = String.Format("Der Benutzer '{0}' der Bewertung '{1}' ist nicht mehr lizenziert.", lsWinLogin, lsAssessment)
                    Dim lsWorkingCopy As String = psProgramData & "\assessments\" & loLink.AssessmentID.ToString & "\" & ServiceInterchanger.Interchangers.Net.Complex.AssessmentContainer.LoginFileName(lsWinLogin) & ".zip"
                    If File.Exists(lsWorkingCopy) Then lsMsg &= String.Format(" Seine Arbeitskopie '{0}' ist noch vorhanden.", lsWorkingCopy)
                    loWarnings.Add(lsMsg)
                End If
            Next
        End Sub)
        moLogger.Trace("ProcessAssessmentCustomerUsers.EXIT")
        Return loWarnings
    End Function

    ''' <summary>
    ''' Each assessment without a subject gets a subject of its own name.
    ''' </summary>
    Public Shared Sub DB144_UpdateAssessmentSubjects()
        moLogger.Trace("DB144_UpdateAssessmentSubjects.ENTER")
        DataTransaction.Run(Of Assessment)(msConnectionstring, Sub(loHandler)
            Dim loSubjects As MSSQLDataHandler(Of Subject) = DataTransaction.Join(Of Subject)(msConnectionstring, loHandler)
            Dim loQuery As New Query
            loQuery.OrConditions.Add(New WhereCondition("SubjectID", ConditionOperators.Equal, Guid.Empty))
            For Each loAssessment As Assessment In loHandler.SelectObjects(loQuery).ToList
                Dim loSubject As New Subject With {.ID = Guid.NewGuid, .Name = loAssessment.Name, .Description = ""}
                loSubjects.InsertObjects({loSubject})
                loAssessment.SubjectID = loSubject.ID
                loHandler.UpdateObjects({loAssessment})
                moLogger.Info("DB144_UpdateAssessmentSubjects: Bewertung '{0}' -> Subject {1}", loAssessment.Name, loSubject.ID)
            Next
        End Sub)
        moLogger.Trace("DB144_UpdateAssessmentSubjects.EXIT")
    End Sub

    ''' <summary>
    ''' An assessment that has an Archives record has the status archived.
    ''' </summary>
    Public Shared Sub PRG17_UpdateAssessmentStatuus()
        moLogger.Trace("PRG17_UpdateAssessmentStatuus.ENTER")
        DataTransaction.Run(Of Assessment)(msConnectionstring, Sub(loHandler)
            Dim loArchived As New HashSet(Of Guid)(DataTransaction.Join(Of Archive)(msConnectionstring, loHandler).SelectObjects(New Query).Select(Function(a) a.AssessmentID))
            Dim loQuery As New Query
            loQuery.OrConditions.Add(New WhereCondition("Status", ConditionOperators.NotEqual, Assessment.STATUS_ARCHIVED))
            Dim loChanged As List(Of Assessment) = loHandler.SelectObjects(loQuery).Where(Function(a) loArchived.Contains(a.ID)).ToList
            For Each loAssessment As Assessment In loChanged
                loAssessment.Status = Assessment.STATUS_ARCHIVED
            Next
            If loChanged.Count > 0 Then
                loHandler.UpdateObjects(loChanged)
                moLogger.Info("PRG17_UpdateAssessmentStatuus: {0} Bewertung(en) archiviert", loChanged.Count)
            End If
        End Sub)
        moLogger.Trace("PRG17_UpdateAssessmentStatuus.EXIT")
    End Sub

    ''' <summary>
    ''' The file of a value set is named by the data set's ID (actionsets\&lt;id&gt;): an older name is renamed.
    ''' </summary>
    Public Shared Sub PRG17_UpdateValueDatasetFilenames(psProgramData As String)
        moLogger.Trace("PRG17_UpdateValueDatasetFilenames.ENTER")
        Dim lsFolder As String = psProgramData & "\actionsets"
        DataTransaction.Run(Of Dataset)(msConnectionstring, Sub(loHandler)
            Dim loQuery As New Query
            loQuery.OrConditions.Add(New WhereCondition("SetKind", ConditionOperators.Equal, "ValueSet"))
            For Each loDataset As Dataset In loHandler.SelectObjects(loQuery).ToList
                Dim lsName As String = loDataset.ID.ToString
                If loDataset.Filename = lsName Then Continue For
                Dim lsOld As String = lsFolder & "\" & loDataset.Filename
                If Not String.IsNullOrEmpty(loDataset.Filename) AndAlso File.Exists(lsOld) AndAlso Not File.Exists(lsFolder & "\" & lsName) Then
                    File.Move(lsOld, lsFolder & "\" & lsName)
                End If
                loDataset.Filename = lsName
                loHandler.UpdateObjects({loDataset})
                moLogger.Info("PRG17_UpdateValueDatasetFilenames: Datensatz {0}", lsName)
            Next
        End Sub)
        moLogger.Trace("PRG17_UpdateValueDatasetFilenames.EXIT")
    End Sub

    ''' <summary>
    ''' An archived assessment whose Assessments record is gone while its archive file is there gets the record
    ''' back (from the archive's assessment entry, else from the Archives record), status archived.
    ''' </summary>
    Public Shared Sub PRG17_RestoreArchivedAssessments(poServer As auditSrv)
        moLogger.Trace("PRG17_RestoreArchivedAssessments.ENTER")
        DataTransaction.Run(Of Assessment)(msConnectionstring, Sub(loHandler)
            Dim loIDs As New HashSet(Of Guid)(loHandler.SelectObjects(New Query).Select(Function(a) a.ID))
            For Each loArchive As Archive In DataTransaction.Join(Of Archive)(msConnectionstring, loHandler).SelectObjects(New Query)
                Dim lsFile As String = poServer.ArchivesDir & "\" & loArchive.AssessmentID.ToString & ".zip"
                If loIDs.Contains(loArchive.AssessmentID) OrElse Not File.Exists(lsFile) Then Continue For
                Dim loAssessment As Assessment = ServiceInterchanger.Interchangers.Net.Complex.AssessmentContainer.ReadRecord(Of Assessment)(lsFile, ServiceInterchanger.Interchangers.Net.Complex.AssessmentContainer.ASSESSMENT_ENTRY)
                If loAssessment Is Nothing Then
                    loAssessment = New Assessment With {.Name = loArchive.Name, .CreatedAt = loArchive.ArchivedAt}
                End If
                loAssessment.ID = loArchive.AssessmentID
                loAssessment.Status = Assessment.STATUS_ARCHIVED
                loHandler.InsertObjects({loAssessment})
                loIDs.Add(loAssessment.ID)
                moLogger.Info("PRG17_RestoreArchivedAssessments: Bewertung '{0}' wiederhergestellt", loAssessment.Name)
            Next
        End Sub)
        moLogger.Trace("PRG17_RestoreArchivedAssessments.EXIT")
    End Sub

    ''' <summary>
    ''' A data set's ParentId names the assessment or template it came from; one that names neither any more is
    ''' cleared (Guid.Empty, as for a set installed from a file).
    ''' </summary>
    Public Shared Sub PRG19_UpdateDatasetsParentId()
        moLogger.Trace("PRG19_UpdateDatasetsParentId.ENTER")
        DataTransaction.Run(Of Dataset)(msConnectionstring, Sub(loHandler)
            Dim loParents As New HashSet(Of Guid)(DataTransaction.Join(Of Assessment)(msConnectionstring, loHandler).SelectObjects(New Query).Select(Function(a) a.ID))
            loParents.UnionWith(DataTransaction.Join(Of Template)(msConnectionstring, loHandler).SelectObjects(New Query).Select(Function(t) t.ID))
            Dim loQuery As New Query
            loQuery.OrConditions.Add(New WhereCondition("ParentId", ConditionOperators.NotEqual, Guid.Empty))
            Dim loChanged As List(Of Dataset) = loHandler.SelectObjects(loQuery).Where(Function(d) Not loParents.Contains(d.ParentId)).ToList
            For Each loDataset As Dataset In loChanged
                loDataset.ParentId = Guid.Empty
            Next
            If loChanged.Count > 0 Then
                loHandler.UpdateObjects(loChanged)
                moLogger.Info("PRG19_UpdateDatasetsParentId: {0} Datensatz/-sätze ohne Eltern", loChanged.Count)
            End If
        End Sub)
        moLogger.Trace("PRG19_UpdateDatasetsParentId.EXIT")
    End Sub
#End Region

#Region "Daily restart"
    ''' <summary>
    ''' True once a day, at the first check within the configured hour; never for an hour below 0.
    ''' </summary>
    Public Shared Function DoServiceRestart(piHour As Integer) As Boolean
        moLogger.Trace("DoServiceRestart.ENTER")
        Dim lbRestart As Boolean = False
        If piHour > -1 AndAlso Now.Hour = piHour AndAlso mdRestartDoneOn <> Today Then
            mdRestartDoneOn = Today
            lbRestart = True
            moLogger.Info("DoServiceRestart: Neustart um {0} Uhr", piHour)
        End If
        moLogger.Trace("DoServiceRestart.EXIT")
        Return lbRestart
    End Function

    ''' <summary>
    ''' Closes the restart of the day once its hour is reached or past (a start within the restart hour does not
    ''' restart again, a cancelled timer none today); an hour beyond 23 never comes and becomes -1 (no timer).
    ''' </summary>
    Public Shared Sub CheckServiceRestartHour(ByRef piHour As Integer)
        moLogger.Trace("CheckServiceRestartHour.ENTER")
        If piHour > 23 Then
            moLogger.Warn("CheckServiceRestartHour: ServiceRestartHour {0} ungültig, kein Neustart", piHour)
            piHour = -1
        End If
        If piHour > -1 AndAlso Now.Hour >= piHour Then mdRestartDoneOn = Today
        moLogger.Trace("CheckServiceRestartHour.EXIT")
    End Sub
#End Region

#Region "Private helpers"
    Private Shared Function DatabaseHasTables() As Boolean
        Using loConnection As New SqlConnection(msConnectionstring)
            loConnection.Open()
            Using loCommand As New SqlCommand("SELECT COUNT(*) FROM [SystemInfos]", loConnection)
                Try
                    loCommand.ExecuteScalar()
                    Return True
                Catch ex As SqlException
                    moLogger.Info("DatabaseHasTables: {0}", ex.Message)
                    Return False
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The names of the licence's vendor templates ("Name" or "Name|...").
    ''' </summary>
    Private Shared Function LicensedVendorTemplates() As List(Of String)
        Return License.BindingVendorTemplates.Select(Function(s) s.Split("|"c)(0).Trim).Where(Function(s) s <> "").Distinct(StringComparer.OrdinalIgnoreCase).ToList
    End Function

    Private Shared Function KindQuery(psKind As String) As Query
        Dim loQuery As New Query
        loQuery.OrConditions.Add(New WhereCondition("Kind", ConditionOperators.Equal, psKind))
        Return loQuery
    End Function
#End Region

End Class
