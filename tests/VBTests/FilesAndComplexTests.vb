Imports System.IO
Imports Dataset = auditDAO.Records.Dataset
Imports auditDAO.Records
Imports ServiceInterchanger.Interchangers
Imports ServiceInterchanger.Interchangers.Files
Imports ServiceInterchanger.Interchangers.Net.Complex
Imports Xunit

''' <summary>
''' auditSrv over HTTP: the Files actions and the Net.Complex actions for the service, locks, time entries, template
''' containers, data sets and archives (ServiceInterchanger part 2), each group with one harmless mistake.
''' </summary>
<Collection("auditSrv")>
Public Class FilesAndComplexTests

    ''' <summary>
    ''' The collection fixture's host is shared by all tests of the "auditSrv" collection, including
    ''' its data folder, database and server, so each test uses fresh Guids, user names and file
    ''' names.
    ''' </summary>
    Private ReadOnly moHost As AuditSrvHost

    Public Sub New(poHost As AuditSrvHost)
        moHost = poHost
    End Sub

    ''' <summary>The bytes of a zip with the given entries, made through AssessmentContainer.</summary>
    Private Function Zip(ParamArray poEntries() As (Name As String, Data As Byte())) As Byte()
        ' AssessmentContainer.WriteEntry works on a file path, so the zip is built in a uniquely
        ' named file under the data folder, one entry per call; the bytes are then read and the
        ' file is deleted.
        Dim lsFile As String = Path.Combine(moHost.DataFolder, Guid.NewGuid.ToString("N") & ".zip")
        For Each loEntry In poEntries
            AssessmentContainer.WriteEntry(lsFile, loEntry.Name, loEntry.Data)
        Next
        Zip = File.ReadAllBytes(lsFile)
        File.Delete(lsFile)
    End Function

    Private Shared Function Bytes(psText As String) As Byte()
        Return Text.Encoding.UTF8.GetBytes(psText)
    End Function

    ''' <summary>
    ''' Builds one query-string part that Send appends after req and resp; the value is escaped, so
    ''' Q("filename", "..\secret.txt") gives "&amp;filename=..%5Csecret.txt" and the server receives
    ''' the backslash.
    ''' </summary>
    Private Shared Function Q(psName As String, poValue As Object) As String
        Return "&" & psName & "=" & Uri.EscapeDataString(poValue.ToString)
    End Function

    ''' <summary>
    ''' A refused action answers with status 500 and the error text in the status description, which
    ''' Send HTML-decodes; only the containment of the message is checked.
    ''' </summary>
    Private Shared Sub AssertRefused(poAnswer As AuditSrvHost.Answer, psMessage As String)
        Assert.Equal(500, poAnswer.Status)
        Assert.Contains(psMessage, poAnswer.Description)
    End Sub

    <Fact>
    Public Sub ResourcesAndOfficeTemplates_RoundTrip()
        ' 3000 bytes cycling through 0 to 250 give a binary body that is not valid text, so a
        ' correct round trip proves the bytes pass unchanged.
        Dim lbyData As Byte() = Enumerable.Range(0, 3000).Select(Function(i) CByte(i Mod 251)).ToArray
        ' With req=BINARY the body is the raw file, and the answer is the number of bytes stored,
        ' returned as XML.
        Assert.Equal(3000L, moHost.Send("UploadResource", lbyData, psReq:="BINARY", psQuery:=Q("filename", "logo.png")).Xml(Of Long))
        Assert.Equal(lbyData, moHost.Send("DownloadResource", psResp:="BINARY", psQuery:=Q("filename", "logo.png")).Body)

        moHost.Send("UploadOfficeTemplate", lbyData, psReq:="BINARY", psQuery:=Q("filename", "Bericht.docx")).Xml(Of Long)()
        Assert.True(moHost.Send("OfficeTemplateExists", psQuery:=Q("filename", "Bericht.docx")).Xml(Of Boolean))
        Assert.Contains("Bericht.docx", moHost.SendXml(Of List(Of String))("GetOfficeTemplateFilenames"))
        Assert.Equal(lbyData, moHost.Send("DownloadOfficeTemplate", psResp:="BINARY", psQuery:=Q("filename", "Bericht.docx")).Body)
        ' The empty array makes Send use POST, because only a body of Nothing produces a GET.
        Assert.True(moHost.Send("DeleteOfficeTemplate", {}, psQuery:=Q("filename", "Bericht.docx")).Xml(Of Boolean))
        Assert.False(moHost.Send("OfficeTemplateExists", psQuery:=Q("filename", "Bericht.docx")).Xml(Of Boolean))

        ' Without a filename parameter the upload is refused.
        AssertRefused(moHost.Send("UploadResource", lbyData, psReq:="BINARY"), "Parameter 'filename' fehlt")
    End Sub

    <Fact>
    Public Sub FileNameClimbingOutOfItsFolder_IsRefused()
        ' The file sits in the data folder root, which the three requests below try to reach with
        ' a relative path through their filename or winuser.
        File.WriteAllText(Path.Combine(moHost.DataFolder, "secret.txt"), "x")
        AssertRefused(moHost.Send("DownloadResource", psResp:="BINARY", psQuery:=Q("filename", "..\secret.txt")), "Ungültiger Dateiname")
        AssertRefused(moHost.Send("DeleteTempFile", {}, psQuery:=Q("filename", "../secret.txt")), "Ungültiger Dateiname")
        ' The winuser value also becomes part of a file name, so "..\secret" is refused as well.
        AssertRefused(moHost.Send("DownloadAssessmentWC", psResp:="BINARY", psWinUser:="..\secret", psQuery:=Q("id", Guid.NewGuid.ToString)), "Ungültiger Dateiname")
        ' The file still existing shows that the refused DeleteTempFile removed nothing.
        Assert.True(File.Exists(Path.Combine(moHost.DataFolder, "secret.txt")))
    End Sub

    <Fact>
    Public Sub LogFiles_ZipLevelAndDelete()
        ' NLog's configuration is global, so the old one is restored in Finally and the other
        ' tests keep their logging.
        Dim loOldConfig As NLog.Config.LoggingConfiguration = NLog.LogManager.Configuration
        Dim lsLogs As String = Path.Combine(moHost.DataFolder, "logs")
        Dim loConfig As New NLog.Config.LoggingConfiguration
        ' Info and above go to one file per day under DataFolder\logs, named by ${shortdate},
        ' which makes lsToday the name of the file written here.
        loConfig.AddRule(NLog.LogLevel.Info, NLog.LogLevel.Fatal, New NLog.Targets.FileTarget("file") With {.FileName = Path.Combine(lsLogs, "${shortdate}.log")})
        NLog.LogManager.Configuration = loConfig
        Try
            NLog.LogManager.GetLogger("Application.Test").Info("Eintrag für das Zip")
            ' Flush puts the entry on disk before the zip is requested.
            NLog.LogManager.Flush()
            ' An old log file is written by hand so it appears in the zip and can later be removed
            ' by DeleteLogFiles.
            File.WriteAllText(Path.Combine(lsLogs, "2020-01-01.log"), "alt")
            Dim lsToday As String = Today.ToString("yyyy-MM-dd") & ".log"

            Dim lsZip As String = Path.Combine(moHost.DataFolder, "logs.zip")
            ' The BINARY answer is the zip itself, and it is saved to a file because ReadEntry
            ' works on paths.
            File.WriteAllBytes(lsZip, moHost.Send("ReceiveZippedLogFiles", psResp:="BINARY").Body)
            Assert.Contains("Eintrag für das Zip", Text.Encoding.UTF8.GetString(AssessmentContainer.ReadEntry(lsZip, lsToday)))
            Assert.Equal("alt", Text.Encoding.UTF8.GetString(AssessmentContainer.ReadEntry(lsZip, "2020-01-01.log")))

            ' Without level the action reports the current level, Info from the rule above; with
            ' level it sets and returns that level, which then stays; an unknown name is refused
            ' with the name in the message.
            Assert.Equal("Info", moHost.Send("GetSetNLogDebugLevel", psResp:="TEXT").Text)
            Assert.Equal("Trace", moHost.Send("GetSetNLogDebugLevel", psResp:="TEXT", psQuery:=Q("level", "Trace")).Text)
            Assert.Equal("Trace", moHost.Send("GetSetNLogDebugLevel", psResp:="TEXT").Text)
            AssertRefused(moHost.Send("GetSetNLogDebugLevel", psResp:="TEXT", psQuery:=Q("level", "Laut")), "Laut")

            ' One file is expected to be deleted, leaving only today's log, so the file currently
            ' written to is kept.
            Assert.Equal(1, moHost.Send("DeleteLogFiles", {}).Xml(Of Integer))
            Assert.Equal({lsToday}, Directory.GetFiles(lsLogs).Select(Function(f) Path.GetFileName(f)))
        Finally
            NLog.LogManager.Configuration = loOldConfig
        End Try
    End Sub

    <Fact>
    Public Sub LicenceAndUpdate_StoredInProgramFolder()
        ' ProgramFolder is Shared, so it points to a folder under DataFolder during the test and
        ' is restored in Finally.
        Dim lsOldFolder As String = ServiceRestart.ProgramFolder
        ServiceRestart.ProgramFolder = Directory.CreateDirectory(Path.Combine(moHost.DataFolder, "program")).FullName
        Try
            Dim lbyLicence As Byte() = Bytes("Lizenz")
            ' "Lizenz" is 6 bytes in UTF-8, so 6 is returned and the file under LICENSE_FILENAME
            ' must hold exactly those bytes.
            Assert.Equal(6L, moHost.Send("ApplyNewServiceLicense", lbyLicence, psReq:="BINARY").Xml(Of Long))
            Assert.Equal(lbyLicence, File.ReadAllBytes(Path.Combine(ServiceRestart.ProgramFolder, ApplyNewServiceLicense.LICENSE_FILENAME)))
            ' An empty body is refused.
            AssertRefused(moHost.Send("ApplyNewServiceLicense", {}, psReq:="BINARY"), "keine Lizenzdatei")

            ' Both zip entries count, giving 2, and the entry "de/res.dll" lands in a "de"
            ' subfolder of ProgramFolder.
            Assert.Equal(2, moHost.Send("UpdateService", Zip(("auditService.exe.config", Bytes("<c/>")), ("de/res.dll", Bytes("MZ"))), psReq:="BINARY").Xml(Of Integer))
            Assert.Equal("MZ", File.ReadAllText(Path.Combine(ServiceRestart.ProgramFolder, "de", "res.dll")))
        Finally
            ServiceRestart.ProgramFolder = lsOldFolder
        End Try
    End Sub

    <Fact>
    Public Sub Locks_ConflictRefreshRelease()
        ' The two lock names are sent as a serialized List(Of String), and the owner comes from
        ' the winuser argument.
        Dim loNames = AuditSrvHost.ToXml(New List(Of String) From {"Assessment:" & Guid.NewGuid.ToString, "Note:1"})
        Assert.True(moHost.Send("CreateLocks", loNames, "anna").Xml(Of Boolean))
        ' bert cannot take locks that anna holds; CheckLocksAvailable then lists the conflicting
        ' locks, one per name, each owned by anna.
        Assert.False(moHost.Send("CreateLocks", loNames, "bert").Xml(Of Boolean))
        Assert.Equal({"anna", "anna"}, moHost.Send("CheckLocksAvailable", loNames, "bert").Xml(Of List(Of LockInfo)).Select(Function(l) l.WinUser))
        ' A refresh by someone other than the owner counts 0, and a refresh by the owner counts
        ' both locks.
        Assert.Equal(0, moHost.Send("RefreshLocks", loNames, "bert").Xml(Of Integer))
        Assert.Equal(2, moHost.Send("RefreshLocks", loNames, "anna").Xml(Of Integer))
        Assert.Equal(2, moHost.Send("RemoveLocks", loNames, "anna").Xml(Of Integer))
        ' Once anna has released the locks, bert can take them, and he removes them again so no
        ' locks are left for other tests.
        Assert.True(moHost.Send("CreateLocks", loNames, "bert").Xml(Of Boolean))
        Assert.Equal(2, moHost.Send("RemoveLocks", loNames, "bert").Xml(Of Integer))
        ' A body that is not XML is refused with the XmlSerializer's message.
        AssertRefused(moHost.Send("CreateLocks", Bytes("Assessment:1"), "anna"), "error in XML document")
    End Sub

    <Fact>
    Public Sub Locks_Expire()
        ' LockLifetimeSeconds is Shared, so it is shortened to half a second for this test and
        ' restored in Finally.
        Dim ldLifetime As Double = LockInterchanger.LockLifetimeSeconds
        LockInterchanger.LockLifetimeSeconds = 0.5
        Try
            Dim loNames = AuditSrvHost.ToXml(New List(Of String) From {"Expiring:" & Guid.NewGuid.ToString})
            Assert.True(moHost.Send("CreateLocks", loNames, "anna").Xml(Of Boolean))
            ' Sleeping 700 ms is longer than the 0.5 s lifetime, so anna's lock counts as expired:
            ' no conflict is listed and bert can take it.
            Threading.Thread.Sleep(700)
            Assert.Empty(moHost.Send("CheckLocksAvailable", loNames, "bert").Xml(Of List(Of LockInfo)))
            Assert.True(moHost.Send("CreateLocks", loNames, "bert").Xml(Of Boolean))
        Finally
            LockInterchanger.LockLifetimeSeconds = ldLifetime
        End Try
    End Sub

    <Fact>
    Public Sub TimeEntries_WriteAndReadRange()
        ' No action creates users, so the user is inserted directly; eight hex characters of a
        ' Guid make the WinLogin unique in the shared table.
        Dim loUser As New User With {.ID = Guid.NewGuid, .WinLogin = "zeit" & Guid.NewGuid.ToString("N").Substring(0, 8), .Name = "Zeit", .Active = True}
        moHost.Insert(loUser)
        Dim loEntries As New List(Of TimeEntry) From {
            New TimeEntry With {.AssessmentID = Guid.NewGuid, .EntryDate = New DateTime(2026, 12, 14, 9, 0, 0), .Duration = 1.5, .Remark = "Vorbereitung"},
            New TimeEntry With {.AssessmentID = Guid.NewGuid, .EntryDate = New DateTime(2026, 12, 1, 9, 0, 0), .Duration = 2, .Remark = "Alt"}}
        ' The entries carry no UserID, and the read below shows the server filling it in from the
        ' winuser's record.
        Assert.Equal(2L, moHost.SendXml(Of Long)("TimeEntriesWrite", loEntries, loUser.WinLogin))
        ' The from/to range covers the first entry's day but not the second's, so Single finds
        ' only "Vorbereitung".
        Dim loRead = moHost.Send("TimeEntriesRead", psWinUser:=loUser.WinLogin, psQuery:=Q("from", "2026-12-10") & Q("to", "2026-12-14")).Xml(Of List(Of TimeEntry))
        Assert.Equal("Vorbereitung", loRead.Single.Remark)
        Assert.Equal(loUser.ID, loRead.Single.UserID)
        ' An unknown winuser is refused.
        AssertRefused(moHost.Send("TimeEntriesWrite", AuditSrvHost.ToXml(loEntries), "niemand"), "Der Benutzer 'niemand' ist unbekannt")
    End Sub

    <Fact>
    Public Sub TemplateContainer_InstallReadDownloadUninstall()
        Dim loTemplate As New Template With {.ID = Guid.NewGuid, .Name = "ISO 9001", .Version = "2.1"}
        ' The container holds the template record and a ValueSet entry named by SetEntry.
        Dim lbyContainer As Byte() = Zip((AssessmentContainer.TEMPLATE_ENTRY, AssessmentContainer.ToXml(loTemplate)),
                                         (AssessmentContainer.SetEntry(SetKinds.ValueSet), Bytes("<values/>")))
        Assert.Equal("ISO 9001", moHost.Send("InstallTemplateContainer", lbyContainer, psReq:="BINARY").Xml(Of Template).Name)
        ' Installing writes a Templates row, which is checked by counting it with raw SQL.
        Assert.Equal(1, CInt(moHost.Database.Execute("SELECT COUNT(*) FROM [Templates] WHERE [ID] = @ID", New SqlClient.SqlParameter("@ID", loTemplate.ID))))
        Dim lbyDownload As Byte() = moHost.Send("DownloadTemplateContainer", psResp:="BINARY", psQuery:=Q("id", loTemplate.ID)).Body
        ' The downloaded container is read back, and the template ID inside it must match.
        Assert.Equal(loTemplate.ID, moHost.Send("GetTemplateRecordFromAssessmentFile", lbyDownload, psReq:="BINARY").Xml(Of Template).ID)
        ' Uninstalling answers with the template record and removes the template file.
        Assert.Equal("ISO 9001", moHost.Send("UninstallTemplateContainer", {}, psQuery:=Q("id", loTemplate.ID)).Xml(Of Template).Name)
        Assert.False(File.Exists(AssessmentContainer.TemplateFile(loTemplate.ID)))

        ' A zip without the template entry is refused.
        AssertRefused(moHost.Send("InstallTemplateContainer", Zip(("x.txt", Bytes("x"))), psReq:="BINARY"), "keinen Eintrag 'template.xml'")
    End Sub

    <Fact>
    Public Sub Sets_InstallUpdateDownloadUninstall()
        Dim loAssessment As New Assessment With {.ID = Guid.NewGuid, .Name = "Audit Werk 1"}
        ' The assessment exists only as a file where AssessmentFile places it, holding an
        ' AdaptionNodeSet entry and no database row.
        File.WriteAllBytes(AssessmentContainer.AssessmentFile(loAssessment.ID),
                           Zip((AssessmentContainer.ASSESSMENT_ENTRY, AssessmentContainer.ToXml(loAssessment)),
                               (AssessmentContainer.SetEntry(SetKinds.AdaptionNodeSet), Bytes("<nodes/>"))))
        ' One set is taken from the posted body under the name "Werte", and the other is taken out
        ' of the assessment file, with the assessment as its parent.
        Dim loFromFile = moHost.Send("InstallValueSetFromFile", Bytes("<values>1</values>"), psReq:="BINARY", psQuery:=Q("name", "Werte")).Xml(Of Dataset)
        Dim loFromAssessment = moHost.Send("InstallAdaptionNodesSetFromAssessment", {}, psQuery:=Q("id", loAssessment.ID)).Xml(Of Dataset)
        Assert.Equal({"ValueSet", "AdaptionNodeSet"}, {loFromFile.SetKind, loFromAssessment.SetKind})
        Assert.Equal(loAssessment.ID, loFromAssessment.ParentId)
        ' The downloaded data set file must equal the entry bytes taken from the assessment.
        Assert.Equal(Bytes("<nodes/>"), moHost.Send("DownloadDatasetFile", psResp:="BINARY", psQuery:=Q("id", loFromAssessment.ID)).Body)

        moHost.Send("UpdateValueSet", Bytes("<values>2</values>"), psReq:="BINARY", psQuery:=Q("id", loFromFile.ID)).Xml(Of Dataset)()
        Assert.Equal(Bytes("<values>2</values>"), moHost.Send("DownloadDatasetFile", psResp:="BINARY", psQuery:=Q("id", loFromFile.ID)).Body)
        ' The NoteSet uninstall action refuses a set of another kind.
        AssertRefused(moHost.Send("UninstallNoteSetFile", {}, psQuery:=Q("id", loFromFile.ID)), "ist kein NoteSet")

        Assert.Equal("Werte", moHost.Send("UninstallValueSetFile", {}, psQuery:=Q("id", loFromFile.ID)).Xml(Of Dataset).Name)
        ' After the uninstall the set can no longer be found.
        AssertRefused(moHost.Send("DownloadDatasetFile", psResp:="BINARY", psQuery:=Q("id", loFromFile.ID)), "wurde nicht gefunden")
        ' The assessment file has no PermissionSet entry, so installing one from it is refused.
        AssertRefused(moHost.Send("InstallPermissionSetFromAssessment", {}, psQuery:=Q("id", loAssessment.ID)), "enthält kein PermissionSet")
    End Sub

    <Fact>
    Public Sub Archive_AssessmentAndItsFiles()
        Dim loAssessment As New Assessment With {.ID = Guid.NewGuid, .Name = "Audit Lager", .CreatedAt = Today}
        moHost.Insert(loAssessment)
        File.WriteAllBytes(AssessmentContainer.AssessmentFile(loAssessment.ID), Zip((AssessmentContainer.ASSESSMENT_ENTRY, AssessmentContainer.ToXml(loAssessment))))
        ' The positional arguments set winuser "anna" and req "BINARY"; the answer is the name of
        ' the stored history file, which must exist in the assessment's history folder.
        Dim lsHistory As String = moHost.Send("UploadHistoryWC", Zip(("wc.txt", Bytes("wc"))), "anna", "BINARY", psQuery:=Q("id", loAssessment.ID)).Xml(Of String)
        Assert.True(File.Exists(Path.Combine(AssessmentContainer.HistoryFolder(loAssessment.ID), lsHistory)))

        Dim loArchive = moHost.Send("ArchiveAssessment", {}, psQuery:=Q("id", loAssessment.ID)).Xml(Of Archive)
        Assert.Equal("Audit Lager", loArchive.Name)
        ' After archiving, the raw Status column holds STATUS_ARCHIVED and the assessment file is
        ' gone.
        Assert.Equal(Assessment.STATUS_ARCHIVED, CInt(moHost.Database.Execute("SELECT [Status] FROM [Assessments] WHERE [ID] = @ID", New SqlClient.SqlParameter("@ID", loAssessment.ID))))
        Assert.False(File.Exists(AssessmentContainer.AssessmentFile(loAssessment.ID)))

        Dim lsId As String = Q("id", loAssessment.ID)
        moHost.Send("UploadArchiveFile", Bytes("Foto"), psReq:="BINARY", psQuery:=lsId & Q("filename", "Foto.jpg")).Xml(Of Long)()
        Assert.Equal({"Foto.jpg"}, moHost.Send("GetAdditionalArchiveFilenames", psQuery:=lsId).Xml(Of List(Of String)))
        Dim lsArchiveZip As String = Path.Combine(moHost.DataFolder, "archive.zip")
        ' Without a filename the action returns the archive zip, whose assessment entry carries
        ' the ID; with filename and delete=true it returns that file's bytes, after which the list
        ' is empty.
        File.WriteAllBytes(lsArchiveZip, moHost.Send("DownloadOrDeleteArchiveFile", {}, psResp:="BINARY", psQuery:=lsId).Body)
        Assert.Equal(loAssessment.ID, AssessmentContainer.ReadRecord(Of Assessment)(lsArchiveZip, AssessmentContainer.ASSESSMENT_ENTRY).ID)
        Assert.Equal(Bytes("Foto"), moHost.Send("DownloadOrDeleteArchiveFile", {}, psResp:="BINARY", psQuery:=lsId & Q("filename", "Foto.jpg") & Q("delete", "true")).Body)
        Assert.Empty(moHost.Send("GetAdditionalArchiveFilenames", psQuery:=lsId).Xml(Of List(Of String)))

        ' Archiving the same assessment a second time is refused.
        AssertRefused(moHost.Send("ArchiveAssessment", {}, psQuery:=lsId), "ist bereits archiviert")
    End Sub

End Class
