Imports System.Data.SqlClient
Imports auditDAO.Queries
Imports auditDAO.Records
Imports ServiceInterchanger.Interchangers
Imports ServiceInterchanger.Interchangers.Net.Complex
Imports Xunit

''' <summary>
''' auditSrv over HTTP: the server's own answers (default page, proxytest, errors, busy rule), CheckServerAvailability,
''' DummyTestInterchanger, Logon and each group of the Net.Simple DAO actions against the SQL Server stand-in.
''' </summary>
<Collection("auditSrv")>
Public Class ServerTests

    Private ReadOnly moHost As AuditSrvHost

    ''' <summary>
    ''' The class declares no IClassFixture, so xUnit supplies this AuditSrvHost from the auditSrv
    ''' collection, and every test here shares one server and one database. That is why tests create
    ''' their own rows with fresh GUIDs and assert only on those rows.
    ''' </summary>
    Public Sub New(poHost As AuditSrvHost)
        moHost = poHost
    End Sub

    ''' <summary>
    ''' Inserts straight through the host rather than over HTTP and returns the record. WinLogin is
    ''' "u" plus the first 12 hex digits of the ID: an ID starting 0123456789abcd gives
    ''' "u0123456789ab". Logon and the winuser-based actions can then find exactly this user.
    ''' </summary>
    Private Function NewUser(Optional pbActive As Boolean = True, Optional psName As String = "Test") As User
        Dim loUser As New User With {.ID = Guid.NewGuid, .Name = psName, .Roles = "user", .Active = pbActive}
        loUser.WinLogin = "u" & loUser.ID.ToString("N").Substring(0, 12)
        moHost.Insert(loUser)
        Return loUser
    End Function

    ''' <summary>
    ''' The conditions go into OrConditions, so the query matches rows meeting any one of them.
    ''' Where(IdIs(a), IdIs(b)) selects both a and b, and a single condition works as a plain
    ''' filter.
    ''' </summary>
    Private Shared Function Where(ParamArray poConditions() As WhereCondition) As Query
        Dim loQuery As New Query
        loQuery.OrConditions.AddRange(poConditions)
        Return loQuery
    End Function

    ''' <summary>
    ''' ID equality, the usual condition for picking test rows by key.
    ''' </summary>
    Private Shared Function IdIs(pgID As Guid) As WhereCondition
        Return New WhereCondition("ID", ConditionOperators.Equal, pgID)
    End Function

#Region "The server's own answers"

    <Fact>
    Public Sub DefaultPage_WithoutAction()
        ' With no action and no winuser, the server answers its default HTML page, so this page
        ' needs no login.
        Dim loAnswer = moHost.Send(Nothing, psWinUser:=Nothing)
        Assert.Equal(200, loAnswer.Status)
        Assert.Contains("<h1>dorvitec auditServer</h1>", loAnswer.Text)
        Assert.Contains("Version: 1.0", loAnswer.Text)
    End Sub

    <Fact>
    Public Sub Proxytest_AnswersEmpty200()
        ' proxytest gets an empty body with status 200.
        Dim loAnswer = moHost.Send("proxytest", psWinUser:=Nothing)
        Assert.Equal(200, loAnswer.Status)
        Assert.Empty(loAnswer.Body)
    End Sub

    <Theory>
    <InlineData("DAOReadAllUsers", Nothing, "No WinLogIn provided")>
    <InlineData("NoSuchAction", "tester", "Unregistered Interchanger 'NoSuchAction'")>
    Public Sub Error_Answers500(psAction As String, psWinUser As String, psMessage As String)
        Dim loAnswer = moHost.Send(psAction, psWinUser:=psWinUser)
        Assert.Equal(500, loAnswer.Status)
        Assert.Equal(psMessage, loAnswer.Description)
    End Sub

    <Fact>
    Public Sub BusyRule_AnswersINF()
        ' PerformanceFactor and the limit are global to the server, and the tests in the
        ' collection share it. The old limit is kept so the Finally can restore both, or later
        ' tests would be refused as busy.
        Dim ldLimit As Double = moHost.Server.RequestDurationLimit
        Interchanger.PerformanceFactor = 0.05   ' room for a load of 5; DAOReadAll needs 10
        moHost.Server.RequestDurationLimit = 0.25
        Try
            ' The busy refusal is still a 500, and its description starts with INF_ and the
            ' action's name.
            Dim loAnswer = moHost.Send("DAOReadAllUsers")
            Assert.Equal(500, loAnswer.Status)
            Assert.StartsWith("INF_Der Server ist ausgelastet (DAOReadAllUsers)", loAnswer.Description)
        Finally
            Interchanger.PerformanceFactor = 1
            moHost.Server.RequestDurationLimit = ldLimit
        End Try
        ' After the restore the same action succeeds, so the refusal came from the two settings
        ' and not from a broken server.
        Assert.Equal(200, moHost.Send("DAOReadAllUsers").Status)
    End Sub

    ' Mono answers a POST without Content-Length with 411 itself and closes the response, yet hands the request on:
    ' its answer can no longer be written, and that request alone ends.
    <Fact>
    Public Sub AnswerNoLongerWritable_ServerGoesOn()
        ' A raw socket is used because an HTTP client library would send a Content-Length header,
        ' and this request must have none.
        Dim loUri As New Uri(moHost.Prefix)
        Using loClient As New System.Net.Sockets.TcpClient(loUri.Host, loUri.Port)
            ' The headers end with the blank line after Host, and no body or Content-Length
            ' follows.
            Dim lbyRequest = Text.Encoding.ASCII.GetBytes("POST " & loUri.AbsolutePath & "?req=TEXT&resp=TEXT&action=DummyTestInterchanger&winuser=x HTTP/1.1" &
                                                          vbCrLf & "Host: " & loUri.Authority & vbCrLf & vbCrLf)
            loClient.GetStream.Write(lbyRequest, 0, lbyRequest.Length)
            ' Only the status line is read; the 411 is written by the HTTP layer, not by the
            ' action.
            Assert.StartsWith("HTTP/1.1 411", New IO.StreamReader(loClient.GetStream).ReadLine)
        End Using
        ' Gives the handed-on request time to fail on its closed response before the server is
        ' checked.
        Threading.Thread.Sleep(500)
        ' A normal answer here shows the listener kept running after that request ended.
        Assert.Equal(200, moHost.Send("CheckServerAvailability").Status)
    End Sub

    <Fact>
    Public Sub CheckServerAvailability_TimeAndVersion()
        ' SendXml deserialises the answer into ServerAvailability.
        Dim loInfo = moHost.SendXml(Of ServerAvailability)("CheckServerAvailability")
        Assert.Equal("1.0", loInfo.Version)
        ' Now minus ServerTime allows the server clock up to 5 seconds ahead and up to 60 seconds
        ' behind, since both run on this machine.
        Assert.InRange((Now - loInfo.ServerTime).TotalSeconds, -5, 60)
    End Sub

    <Fact>
    Public Sub DummyTestInterchanger_Echoes()
        ' The umlaut and the angle brackets check that the TEXT request and response path
        ' round-trips UTF-8 unchanged and leaves markup unescaped.
        Dim loAnswer = moHost.Send("DummyTestInterchanger", Text.Encoding.UTF8.GetBytes("Prüfung <1>"), psReq:="TEXT", psResp:="TEXT")
        Assert.Equal("Prüfung <1>", loAnswer.Text)
    End Sub

#End Region
#Region "Logon"

    <Fact>
    Public Sub Logon_AnswersActiveUser()
        Dim loUser = NewUser()
        ' The body is the client's current time, and the user is named by WinLogin; the answer is
        ' that user's record.
        Assert.Equal(loUser.ID, moHost.SendXml(Of User)("Logon", Now, loUser.WinLogin).ID)
    End Sub

    <Theory>
    <InlineData(False, True, 0, "nicht bekannt")>
    <InlineData(True, False, 0, "ist nicht aktiv")>
    <InlineData(True, True, -300, "Die Uhrzeit des Clients weicht um")>
    Public Sub Logon_Refuses(pbKnown As Boolean, pbActive As Boolean, piSecondsOff As Integer, psMessage As String)
        ' "nobody" is never inserted, so the first row reaches the unknown-user refusal, while
        ' known users get a fresh WinLogin with the requested Active flag.
        Dim lsWinLogin As String = If(pbKnown, NewUser(pbActive).WinLogin, "nobody")
        ' The body is the client time shifted by piSecondsOff. At 0 the time check passes, so the
        ' first two rows fail on the user; at -300 the client is five minutes behind, and the
        ' clock-drift text is expected.
        Dim loAnswer = moHost.Send("Logon", AuditSrvHost.ToXml(Now.AddSeconds(piSecondsOff)), lsWinLogin)
        Assert.Equal(500, loAnswer.Status)
        Assert.Contains(psMessage, loAnswer.Description)
    End Sub

#End Region
#Region "Net.Simple"

    <Fact>
    Public Sub ReadAll_ListsEveryRecord()
        Dim loA = NewUser(), loB = NewUser(False)
        ' Contains rather than Equal because the shared database also holds other tests' users.
        ' The inactive loB must appear too, so ReadAll does not filter on Active.
        Dim loIDs = moHost.SendXml(Of List(Of User))("DAOReadAllUsers").Select(Function(u) u.ID).ToList
        Assert.Contains(loA.ID, loIDs)
        Assert.Contains(loB.ID, loIDs)
    End Sub

    <Fact>
    Public Sub Read_ByQuery()
        Dim loA = NewUser(), loB = NewUser(psName:="Zander Query"), loC = NewUser()
        Dim loQuery = Where(New WhereCondition("WinLogin", ConditionOperators.Equal, loA.WinLogin),
                            New WhereCondition("Name", ConditionOperators.Like, "Zander Q%"))
        Dim loUsers = moHost.SendXml(Of List(Of User))("DAOReadUsers", loQuery)
        ' Both sides are ordered, so the check does not depend on the order the server returns
        ' rows.
        Assert.Equal({loA.ID, loB.ID}.OrderBy(Function(g) g), loUsers.Select(Function(u) u.ID).OrderBy(Function(g) g))
    End Sub

    <Fact>
    Public Sub Create_InsertsAndCounts()
        Dim loSubjects As New List(Of Subject) From {New Subject With {.ID = Guid.NewGuid, .Name = "Kasse"}, New Subject With {.ID = Guid.NewGuid, .Name = "Lager"}}
        ' The create action answers the number of inserted rows as a Long: 2 for the two subjects
        ' sent.
        Assert.Equal(2L, moHost.SendXml(Of Long)("DAOCreateSubjects", loSubjects))
        Dim loRead = moHost.SendXml(Of List(Of Subject))("DAOReadSubjects", Where(IdIs(loSubjects(0).ID), IdIs(loSubjects(1).ID)))
        Assert.Equal({"Kasse", "Lager"}, loRead.Select(Function(s) s.Name).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub Update_ByKey()
        Dim loUser = NewUser()
        loUser.Name = "Neuer Name"
        ' Update finds the row by its ID and answers 1 changed row; the read below shows the new
        ' name was stored.
        Assert.Equal(1L, moHost.SendXml(Of Long)("DAOUpdateUsers", New List(Of User) From {loUser}))
        Assert.Equal("Neuer Name", moHost.SendXml(Of List(Of User))("DAOReadUsers", Where(IdIs(loUser.ID))).Single.Name)
    End Sub

    <Fact>
    Public Sub Delete_WithDependentChildren()
        Dim loUser = NewUser()
        Dim loGroup As New Usergroup With {.ID = Guid.NewGuid, .Name = "Gruppe"}
        moHost.Insert(loGroup)
        moHost.Insert(New UsergroupUser With {.ID = Guid.NewGuid, .UsergroupID = loGroup.ID, .UserID = loUser.ID})
        ' The group still has a UsergroupUsers row pointing at it, yet the delete succeeds and
        ' counts only the group itself.
        Assert.Equal(1L, moHost.SendXml(Of Long)("DAODeleteUsergroups", New List(Of Usergroup) From {loGroup}))
        Assert.Empty(moHost.SendXml(Of List(Of Usergroup))("DAOReadUsergroups", Where(IdIs(loGroup.ID))))
        Dim lsCount As String = "SELECT COUNT(*) FROM [UsergroupUsers] WHERE [UsergroupID] = @ID"
        ' A parameterised count straight on the database: 0 shows the dependent link row was
        ' removed with the group.
        Assert.Equal(0, CInt(moHost.Database.Execute(lsCount, New SqlParameter("@ID", loGroup.ID))))
    End Sub

    <Fact>
    Public Sub RelationRead_UsersOfGroup()
        Dim loA = NewUser(), loB = NewUser(), loOther = NewUser()
        Dim loGroup As New Usergroup With {.ID = Guid.NewGuid, .Name = "Prüfer"}
        moHost.Insert(loGroup)
        moHost.Insert(New UsergroupUser With {.ID = Guid.NewGuid, .UsergroupID = loGroup.ID, .UserID = loA.ID},
                      New UsergroupUser With {.ID = Guid.NewGuid, .UsergroupID = loGroup.ID, .UserID = loB.ID})
        ' The group itself is the request body, and the answer is the users linked to it through
        ' UsergroupUsers, so the unlinked loOther must not appear.
        Dim loUsers = moHost.SendXml(Of List(Of User))("DAOReadUsergroupUsers", loGroup)
        Assert.Equal({loA.ID, loB.ID}.OrderBy(Function(g) g), loUsers.Select(Function(u) u.ID).OrderBy(Function(g) g))
    End Sub

    <Fact>
    Public Sub UserAssessments_OfWinUserWithoutBody()
        Dim loUser = NewUser()
        Dim loAssessment As New Assessment With {.ID = Guid.NewGuid, .Name = "Prüfung", .CreatedAt = Today}
        moHost.Insert(loAssessment, New Assessment With {.ID = Guid.NewGuid, .Name = "Andere", .CreatedAt = Today})
        moHost.Insert(New AssessmentUser With {.ID = Guid.NewGuid, .AssessmentID = loAssessment.ID, .UserID = loUser.ID})
        ' The body is empty, so the user comes from the winuser parameter alone; only the
        ' assessment linked to that user is expected, not "Andere".
        Dim loAnswer = moHost.Send("DAOReadUserAssessments", New Byte() {}, loUser.WinLogin)
        Assert.Equal(loAssessment.ID, loAnswer.Xml(Of List(Of Assessment)).Single.ID)
    End Sub

    <Fact>
    Public Sub SystemInfos_UpdateReplacesTheKindsRow()
        ' Each pass sends a new ID and version, and each answers 1.
        For Each lsVersion In {"1.0.0", "1.1.0"}
            Dim loInfo As New SystemInfo With {.ID = Guid.NewGuid, .Version = lsVersion, .ChangedAt = Today}
            Assert.Equal(1L, moHost.SendXml(Of Long)("DAOUpdateDatabaseinfos", New List(Of SystemInfo) From {loInfo}))
        Next
        Dim loInfos = moHost.SendXml(Of List(Of SystemInfo))("DAOReadDatabaseInfo")
        ' Afterwards only one Database-kind row exists, holding the later version, so the update
        ' replaces the kind's row instead of adding a row per ID.
        Assert.Equal("Database", loInfos.Single.Kind)
        Assert.Equal("1.1.0", loInfos.Single.Version)
        ' The Database-kind row is absent from the service-info read, so the two kinds are kept
        ' apart.
        Assert.DoesNotContain(moHost.SendXml(Of List(Of SystemInfo))("DAOReadServiceInfo"), Function(i) i.ID = loInfos.Single.ID)
    End Sub

    <Fact>
    Public Sub UserAbsences_UpdateAndDeleteByQuery()
        Dim loUser = NewUser()
        ' Three one-day absences on consecutive days for the same user.
        Dim loAbsences = Enumerable.Range(1, 3).Select(Function(i) New UserAbsence With {.ID = Guid.NewGuid, .UserID = loUser.ID,
            .DateFrom = New DateTime(2026, 12, i), .DateTo = New DateTime(2026, 12, i)}).ToArray
        moHost.Insert(loAbsences)
        Dim loUpdate = Where(IdIs(loAbsences(0).ID))
        ' SetValues names the columns to change, and the Where picks the single row they apply to.
        loUpdate.SetValues.Add(New SetValue("DateTo", New DateTime(2026, 12, 24)))
        Assert.Equal(1L, moHost.SendXml(Of Long)("DAOUpdateUserAbsencesByQuery", loUpdate))
        Dim loByUser = Where(New WhereCondition("UserID", ConditionOperators.Equal, loUser.ID))
        Assert.Equal(New DateTime(2026, 12, 24), moHost.SendXml(Of List(Of UserAbsence))("DAOReadUserAbsences", loByUser).Single(Function(a) a.ID = loAbsences(0).ID).DateTo)
        ' The delete by UserID removes all three absences and answers their count, 3.
        Assert.Equal(3L, moHost.SendXml(Of Long)("DAODeleteUserAbsencesByQuery", loByUser))
        Assert.Empty(moHost.SendXml(Of List(Of UserAbsence))("DAOReadUserAbsences", loByUser))
    End Sub

    <Fact>
    Public Sub DeleteInactiveUsers_KeepsActiveOnes()
        Dim loActive = NewUser(), loInactive = NewUser(False)
        moHost.Insert(New UserAbsence With {.ID = Guid.NewGuid, .UserID = loInactive.ID, .DateFrom = Today, .DateTo = Today})
        ' At least 1 rather than exactly 1, because inactive users left by other tests in the
        ' shared database may be deleted as well.
        Assert.InRange(moHost.Send("DAODeleteInactiveUsers", New Byte() {}).Xml(Of Long), 1L, Long.MaxValue)
        Dim loLeft = moHost.SendXml(Of List(Of User))("DAOReadUsers", Where(IdIs(loActive.ID), IdIs(loInactive.ID)))
        ' Of the two users only the active one remains.
        Assert.Equal(loActive.ID, loLeft.Single.ID)
        ' The inactive user's absence went with the user.
        Assert.Empty(moHost.SendXml(Of List(Of UserAbsence))("DAOReadUserAbsences", Where(New WhereCondition("UserID", ConditionOperators.Equal, loInactive.ID))))
    End Sub

#End Region

End Class
