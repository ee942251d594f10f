Imports System.IO
Imports auditDAL.Handlers
Imports auditDAO.Records
Imports ServiceInterchanger.Interchangers
Imports ServiceInterchanger.Interchangers.Net.Complex
Imports Xunit

''' <summary>
''' auditSrv over HTTP: the assessment actions (Net.Complex) on an assessment made from an installed template,
''' with one user named directly and one through a user group.
''' </summary>
<Collection("auditSrv")>
Public Class AssessmentTests

    ''' <summary>
    ''' Every test's constructor installs the template under this fixed ID, and Create makes its
    ''' assessments from it.
    ''' </summary>
    Private Shared ReadOnly moTemplateId As New Guid("a55e55e0-0000-4000-8000-000000000001")
    ''' <summary>
    ''' The collection fixture is shared by all tests, while xUnit builds a new instance of this
    ''' class, and so new users and a new group, for each test.
    ''' </summary>
    Private ReadOnly moHost As AuditSrvHost
    Private ReadOnly moUser As User
    Private ReadOnly moMember As User
    Private ReadOnly moGroup As Usergroup

    Public Sub New(poHost As AuditSrvHost)
        moHost = poHost
        Dim loTemplate As New Template With {.ID = moTemplateId, .Name = "Vorlage", .Version = "1"}
        ' The template's ValueSet of 4 values with 2 filled is where the statistics {4, 2} checked
        ' by the tests come from.
        Assert.Equal(200, moHost.Send("InstallTemplateContainer", Container(loTemplate, ValueSet(4, 2)), psReq:="BINARY").Status)
        ' Logins as the licence lists them (DOMAIN\user); the member has the same user name in another domain.
        Dim lsName As String = "a" & Guid.NewGuid.ToString("N").Substring(0, 12)
        ' A random name keeps the users of one test apart from those of other tests in the shared
        ' database.
        moUser = NewUser("DOM\" & lsName)
        moMember = NewUser("OTHER\" & lsName)
        moGroup = New Usergroup With {.ID = Guid.NewGuid, .Name = "Prüfer"}
        ' moMember is tied to the assessment only through this group, because Create names moUser
        ' and the group but never moMember.
        moHost.Insert(moGroup)
        moHost.Insert(New UsergroupUser With {.ID = Guid.NewGuid, .UsergroupID = moGroup.ID, .UserID = moMember.ID})
    End Sub

#Region "Helpers"

    Private Function NewUser(psWinLogin As String) As User
        Dim loUser As New User With {.ID = Guid.NewGuid, .Name = "Test", .Roles = "user", .Active = True, .WinLogin = psWinLogin}
        moHost.Insert(loUser)
        Return loUser
    End Function

    ''' <summary>A ValueSet entry of piTotal values of which the first piDone hold a value.</summary>
    Private Shared Function ValueSet(piTotal As Integer, piDone As Integer) As Byte()
        ' For example, ValueSet(4, 2) gives
        ' <ValueSet><Value>ja</Value><Value>ja</Value><Value/><Value/></ValueSet>.
        Dim lsValues As String = String.Concat(Enumerable.Range(1, piTotal).Select(Function(i) If(i <= piDone, "<Value>ja</Value>", "<Value/>")))
        Return Text.Encoding.UTF8.GetBytes("<ValueSet>" & lsValues & "</ValueSet>")
    End Function

    ''' <summary>A container with the record's entry (template.xml or assessment.xml) and a ValueSet.</summary>
    Private Shared Function Container(poRecord As Object, pbyValueSet As Byte()) As Byte()
        ' A temporary file under a random name holds the zip, because WriteEntry works on a path;
        ' its bytes are read back and the file is always deleted in Finally.
        Dim lsFile As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N") & ".zip")
        Try
            ' A Template goes in the template entry and any other record in the assessment entry,
            ' so the same helper builds both template containers and assessment containers.
            Dim lsEntry As String = If(TypeOf poRecord Is Template, AssessmentContainer.TEMPLATE_ENTRY, AssessmentContainer.ASSESSMENT_ENTRY)
            AssessmentContainer.WriteEntry(lsFile, lsEntry, AuditSrvHost.ToXml(poRecord))
            AssessmentContainer.WriteEntry(lsFile, AssessmentContainer.SetEntry(SetKinds.ValueSet), pbyValueSet)
            Return File.ReadAllBytes(lsFile)
        Finally
            File.Delete(lsFile)
        End Try
    End Function

    Private Function Create() As Assessment
        ' The definition lists one user row for moUser and one for moGroup, so each assessment
        ' starts with exactly two AssessmentUser rows.
        Dim loDefinition As New AssessmentDefinition With {.Assessment = New Assessment With {.Name = "Prüfung", .TemplateID = moTemplateId}}
        loDefinition.Users.Add(New AssessmentUser With {.UserID = moUser.ID})
        loDefinition.Users.Add(New AssessmentUser With {.UsergroupID = moGroup.ID})
        Return moHost.SendXml(Of Assessment)("CreateAssessment", loDefinition)
    End Function

    ''' <summary>A POST of the action on the assessment poId (an empty body unless given).</summary>
    Private Function Post(psAction As String, poId As Guid, Optional pbyBody As Byte() = Nothing, Optional psWinUser As String = Nothing,
                          Optional psReq As String = "XML", Optional psQuery As String = "") As AuditSrvHost.Answer
        ' By default the body is empty rather than Nothing, the call runs as moUser and the answer
        ' is XML; psQuery must begin with "&", since "&name=Kopie" is appended after "&id=<guid>".
        Return moHost.Send(psAction, If(pbyBody, New Byte() {}), If(psWinUser, moUser.WinLogin), psReq, "XML", "&id=" & poId.ToString & psQuery)
    End Function

    Private Function [Get](psAction As String, poId As Guid, Optional psResp As String = "BINARY", Optional psWinUser As String = Nothing) As AuditSrvHost.Answer
        ' GET sends no body and expects BINARY unless told otherwise; the tests pass "XML" where
        ' they parse a list.
        Return moHost.Send(psAction, Nothing, If(psWinUser, moUser.WinLogin), "XML", psResp, "&id=" & poId.ToString)
    End Function

    Private Function UsersOf(poId As Guid) As List(Of AssessmentUser)
        ' Reads the rows straight from the database rather than through the service, so the tests
        ' see what the server actually stored.
        Dim loHandler As New MSSQLDataHandler(Of AssessmentUser)(moHost.Database.ConnectionString)
        loHandler.BeginTransaction()
        ' Assigning to the function name makes this list the result once the transaction is
        ' committed.
        UsersOf = loHandler.SelectObjects(AssessmentContainer.QueryBy("AssessmentID", poId)).ToList
        loHandler.CommitTransaction()
    End Function

    Private Function WorkingCopy(poId As Guid, poUser As User) As String
        Return AssessmentContainer.WorkingCopyFile(poId, poUser.WinLogin)
    End Function

    ''' <summary>A changed copy of the assessment's container: its record and a ValueSet of piTotal / piDone.</summary>
    Private Shared Function Changed(poAssessment As Assessment, piTotal As Integer, piDone As Integer) As Byte()
        Return Container(poAssessment, ValueSet(piTotal, piDone))
    End Function

#End Region
#Region "Record and container"

    <Fact>
    Public Sub CreateAssessment_RecordUsersAndContainerFromTemplate()
        Dim loAssessment = Create()
        ' The new assessment takes its statistics from the template's ValueSet of 4 and 2.
        Assert.Equal({4, 2}, {loAssessment.StatisticTotal, loAssessment.StatisticDone})
        Dim lsFile As String = AssessmentContainer.AssessmentFile(loAssessment.ID)
        Assert.Equal(loAssessment.ID, AssessmentContainer.ReadRecord(Of Assessment)(lsFile, AssessmentContainer.ASSESSMENT_ENTRY).ID)
        Assert.Equal(moTemplateId, AssessmentContainer.ReadRecord(Of Template)(lsFile, AssessmentContainer.TEMPLATE_ENTRY).ID)
        ' Both ID lists are sorted, so the comparison does not depend on the order of the rows or
        ' of the permissions entry.
        Dim loStored = UsersOf(loAssessment.ID).Select(Function(u) u.ID).OrderBy(Function(g) g)
        Dim loEntry = AssessmentContainer.ReadRecord(Of List(Of AssessmentUser))(lsFile, AssessmentContainer.PERMISSIONS_ENTRY)
        Assert.Equal(2, loStored.Count)
        Assert.Equal(loStored, loEntry.Select(Function(u) u.ID).OrderBy(Function(g) g))
    End Sub

    <Theory>
    <InlineData("CheckOutAssessmentContainer", "gibt es keinen Container")>
    <InlineData("DeleteAssessment", "wurde nicht gefunden")>
    Public Sub UnknownAssessment_Refused(psAction As String, psMessage As String)
        ' DeleteAssessment is reached by POST and CheckOutAssessmentContainer by GET; a random ID
        ' names no assessment, so each answers 500 with its own message.
        Dim loAnswer = If(psAction = "DeleteAssessment", Post(psAction, Guid.NewGuid), [Get](psAction, Guid.NewGuid))
        Assert.Equal(500, loAnswer.Status)
        Assert.Contains(psMessage, loAnswer.Description)
    End Sub

    <Fact>
    Public Sub CopyAsNewAssessment_NewRecordUsersAndContainer()
        Dim loSource = Create()
        ' The new name travels in the query, and the copy must get its own ID, its own two user
        ' rows and a container record that carries the name.
        Dim loCopy = Post("CopyAsNewAssessment", loSource.ID, psQuery:="&name=Kopie").Xml(Of Assessment)
        Assert.NotEqual(loSource.ID, loCopy.ID)
        Assert.Equal("Kopie", loCopy.Name)
        Assert.Equal(2, UsersOf(loCopy.ID).Count)
        Assert.Equal("Kopie", AssessmentContainer.ReadRecord(Of Assessment)(AssessmentContainer.AssessmentFile(loCopy.ID), AssessmentContainer.ASSESSMENT_ENTRY).Name)
    End Sub

    <Fact>
    Public Sub DeleteAssessment_RecordUsersContainerAndWorkingCopies()
        Dim loAssessment = Create()
        ' Working copies are made first so that the delete can be shown to remove their folder as
        ' well.
        Assert.Equal(200, Post("CreateAssessmentWorkingCopies", loAssessment.ID).Status)
        Assert.Equal(loAssessment.ID, Post("DeleteAssessment", loAssessment.ID).Xml(Of Assessment).ID)
        Assert.Empty(UsersOf(loAssessment.ID))
        Assert.False(File.Exists(AssessmentContainer.AssessmentFile(loAssessment.ID)))
        Assert.False(Directory.Exists(AssessmentContainer.WorkingCopyFolder(loAssessment.ID)))
    End Sub

    <Fact>
    Public Sub GetActiveAssessmentsByWinlogin_OwnAndGroupsOpenOnes()
        Dim loAssessment = Create()
        ' The directly named user and the group member must both see the open assessment.
        For Each loUser In {moUser, moMember}
            Assert.Contains(loAssessment.ID, moHost.SendXml(Of List(Of Assessment))("GetActiveAssessmentsByWinlogin", psWinUser:=loUser.WinLogin).Select(Function(a) a.ID))
        Next
        ' After the status is closed, moUser's list must be empty; it can be, because a user made
        ' in this test is part of no other assessment.
        loAssessment.Status = Assessment.STATUS_CLOSED
        moHost.SendXml(Of Long)("DAOUpdateAssessments", New List(Of Assessment) From {loAssessment})
        Assert.Empty(moHost.SendXml(Of List(Of Assessment))("GetActiveAssessmentsByWinlogin", psWinUser:=moUser.WinLogin))
    End Sub

    <Fact>
    Public Sub UpdateContainerPermissions_WritesTheAssessmentUsers()
        Dim loAssessment = Create()
        Dim loUsers = UsersOf(loAssessment.ID)
        Dim loOther = NewUser("DOM\andere")
        ' Only the database rows are changed here; UpdateContainerPermissions must then copy them
        ' into the container's permissions entry.
        loUsers.First(Function(u) u.UserID = moUser.ID).UserID = loOther.ID
        moHost.SendXml(Of Long)("DAOUpdateAssessmentUsers", loUsers)
        Assert.Equal(2, Post("UpdateContainerPermissions", loAssessment.ID).Xml(Of List(Of AssessmentUser)).Count)
        Dim loEntry = AssessmentContainer.ReadRecord(Of List(Of AssessmentUser))(AssessmentContainer.AssessmentFile(loAssessment.ID), AssessmentContainer.PERMISSIONS_ENTRY)
        Assert.Contains(loEntry, Function(u) u.UserID = loOther.ID)
        Assert.DoesNotContain(loEntry, Function(u) u.UserID = moUser.ID)
    End Sub

#End Region
#Region "Statistics"

    <Fact>
    Public Sub RecalcAssessmentStatistics_CountsOfTheContainer()
        Dim loAssessment = Create()
        ' Writing the container file directly, with 5 and 3, shows that the recalculation reads
        ' the container and not the stored record.
        File.WriteAllBytes(AssessmentContainer.AssessmentFile(loAssessment.ID), Changed(loAssessment, 5, 3))
        Post("RecalcAssessmentStatistics", loAssessment.ID).Xml(Of Assessment)()
        Dim loStored = moHost.SendXml(Of List(Of Assessment))("DAOReadAllAssessments").Single(Function(a) a.ID = loAssessment.ID)
        Assert.Equal({5, 3}, {loStored.StatisticTotal, loStored.StatisticDone})
    End Sub

    <Fact>
    Public Sub RecalcAssessmentUserStatistics_WorkingCopyOrContainer()
        Dim loAssessment = Create()
        ' Only moUser gets a working copy, with 6 of 6 values filled.
        Assert.Equal(200, Post("UploadAssessmentWC", loAssessment.ID, Changed(loAssessment, 6, 6), psReq:="BINARY").Status)
        Post("RecalcAssessmentUserStatistics", loAssessment.ID).Xml(Of List(Of AssessmentUser))()
        Dim loUsers = UsersOf(loAssessment.ID)
        Dim loOwn = loUsers.Single(Function(u) u.UserID = moUser.ID), loGroup = loUsers.Single(Function(u) u.UsergroupID = moGroup.ID)
        ' moUser's row is counted from his working copy (6, 6), while the group's row, with no
        ' working copy, is counted from the container (4, 2).
        Assert.Equal({6, 6}, {loOwn.StatisticTotal, loOwn.StatisticDone})
        Assert.Equal({4, 2}, {loGroup.StatisticTotal, loGroup.StatisticDone})
    End Sub

#End Region
#Region "Working copies"

    <Fact>
    Public Sub CheckOutAssessmentContainer_AnswersContainerAndMakesWorkingCopy()
        Dim loAssessment = Create()
        Dim loAnswer = [Get]("CheckOutAssessmentContainer", loAssessment.ID)
        ' The checked-out bytes must equal the container, and the same bytes must land in moUser's
        ' working copy.
        Assert.Equal(File.ReadAllBytes(AssessmentContainer.AssessmentFile(loAssessment.ID)), loAnswer.Body)
        Assert.Equal(loAnswer.Body, File.ReadAllBytes(WorkingCopy(loAssessment.ID, moUser)))
    End Sub

    <Fact>
    Public Sub UploadAndDownloadAssessmentWC_RoundTrip()
        Dim loAssessment = Create()
        Dim lbyWC As Byte() = Changed(loAssessment, 3, 1)
        ' The upload answers the number of bytes it received.
        Assert.Equal(CLng(lbyWC.Length), Post("UploadAssessmentWC", loAssessment.ID, lbyWC, psReq:="BINARY").Xml(Of Long))
        Assert.Equal(lbyWC, [Get]("DownloadAssessmentWC", loAssessment.ID).Body)
    End Sub

    <Fact>
    Public Sub UploadAssessmentWC_RefusesAnotherAssessmentsContainer()
        Dim loAssessment = Create()
        ' The posted container's record carries a different random ID, so it must be refused and
        ' no working copy written.
        Dim loAnswer = Post("UploadAssessmentWC", loAssessment.ID, Changed(New Assessment With {.ID = Guid.NewGuid}, 1, 1), psReq:="BINARY")
        Assert.Equal(500, loAnswer.Status)
        Assert.Contains("kein Container der Prüfung", loAnswer.Description)
        Assert.False(File.Exists(WorkingCopy(loAssessment.ID, moUser)))
    End Sub

    <Fact>
    Public Sub CreateAssessmentWorkingCopies_ForUsersAndGroupMembersWithoutOne()
        Dim loAssessment = Create()
        ' The first call makes copies for moUser and for moMember through the group; a second call
        ' finds that both already have one and so returns an empty list.
        Dim loCreated = Post("CreateAssessmentWorkingCopies", loAssessment.ID).Xml(Of List(Of String))
        Assert.Equal({moUser.WinLogin, moMember.WinLogin}.OrderBy(Function(s) s), loCreated.OrderBy(Function(s) s))
        Assert.True(File.Exists(WorkingCopy(loAssessment.ID, moMember)))
        Assert.Empty(Post("CreateAssessmentWorkingCopies", loAssessment.ID).Xml(Of List(Of String)))
    End Sub

    <Fact>
    Public Sub GetMergeTargetInfosFromAssessmentWC_TheOtherWorkingCopies()
        Dim loAssessment = Create()
        Post("CreateAssessmentWorkingCopies", loAssessment.ID).Xml(Of List(Of String))()
        ' Seen as moUser, only the other working copy, moMember's, is a merge target, and its size
        ' is the file's length.
        Dim loInfos = [Get]("GetMergeTargetInfosFromAssessmentWC", loAssessment.ID, "XML").Xml(Of List(Of MergeTargetInfo))
        Assert.Equal(moMember.WinLogin, loInfos.Single.WinLogin)
        Assert.Equal(New FileInfo(WorkingCopy(loAssessment.ID, moMember)).Length, loInfos.Single.Size)
    End Sub

    <Fact>
    Public Sub ReplaceAssessmentContainerWC_OldContainerToHistoryAndBackup()
        Dim loAssessment = Create()
        Dim lsContainer As String = AssessmentContainer.AssessmentFile(loAssessment.ID)
        Dim lbyOld As Byte() = File.ReadAllBytes(lsContainer), lbyWC As Byte() = Changed(loAssessment, 2, 2)
        ' The working copy is uploaded first, because ReplaceAssessmentContainerWC takes moUser's
        ' working copy as the new container.
        Post("UploadAssessmentWC", loAssessment.ID, lbyWC, psReq:="BINARY").Xml(Of Long)()
        Dim lsHistory = Post("ReplaceAssessmentContainerWC", loAssessment.ID).Xml(Of String)
        Assert.Equal(lbyWC, File.ReadAllBytes(lsContainer))
        ' The answered name is the history file that holds the old container.
        Assert.Equal(lbyOld, File.ReadAllBytes(Path.Combine(AssessmentContainer.HistoryFolder(loAssessment.ID), lsHistory)))
        ' Exactly one backup matches, because the assessment's ID is new in every test.
        Assert.Single(Directory.GetFiles(Interchanger.BackupsFolder, loAssessment.ID.ToString & "_*.zip"))
    End Sub

    <Fact>
    Public Sub ReplaceAssessmentContainerSync_PostedContainerAfterBackup()
        Dim loAssessment = Create()
        Dim lsContainer As String = AssessmentContainer.AssessmentFile(loAssessment.ID)
        Dim lbyOld As Byte() = File.ReadAllBytes(lsContainer), lbyNew As Byte() = Changed(loAssessment, 1, 0)
        ' The new container is posted directly, and the answer names the backup of the old one in
        ' BackupsFolder.
        Dim lsBackup = Post("ReplaceAssessmentContainerSync", loAssessment.ID, lbyNew, psReq:="BINARY").Xml(Of String)
        Assert.Equal(lbyNew, File.ReadAllBytes(lsContainer))
        Assert.Equal(lbyOld, File.ReadAllBytes(Path.Combine(Interchanger.BackupsFolder, lsBackup)))
    End Sub

    <Fact>
    Public Sub DownloadAssessmentHistory_ZipOfTheHistoryFiles()
        Dim loAssessment = Create()
        Dim lbyWC As Byte() = Changed(loAssessment, 2, 1)
        ' UploadHistoryWC answers the name of the history file, which the downloaded zip must hold
        ' as an entry with the same bytes.
        Dim lsName = moHost.Send("UploadHistoryWC", lbyWC, moUser.WinLogin, "BINARY", "XML", "&id=" & loAssessment.ID.ToString).Xml(Of String)
        Dim lsZip As String = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N") & ".zip")
        File.WriteAllBytes(lsZip, [Get]("DownloadAssessmentHistory", loAssessment.ID).Body)
        Try
            Assert.Equal(lbyWC, AssessmentContainer.ReadEntry(lsZip, lsName))
        Finally
            File.Delete(lsZip)
        End Try
    End Sub

    <Fact>
    Public Sub RestoreAssessmentWorkingCopy_FromHistoryFile()
        Dim loAssessment = Create()
        Dim lbyWC As Byte() = Changed(loAssessment, 2, 1)
        Dim lsName = moHost.Send("UploadHistoryWC", lbyWC, moUser.WinLogin, "BINARY", "XML", "&id=" & loAssessment.ID.ToString).Xml(Of String)
        ' A history file uploaded as moUser is restored into moMember's working copy, so the file
        ' can be used by another user.
        Post("RestoreAssessmentWorkingCopy", loAssessment.ID, psWinUser:=moMember.WinLogin, psQuery:="&filename=" & lsName).Xml(Of Long)()
        Assert.Equal(lbyWC, File.ReadAllBytes(WorkingCopy(loAssessment.ID, moMember)))
    End Sub

#End Region

End Class
