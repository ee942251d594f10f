Imports System.Data.SqlClient
Imports auditDAL.Handlers
Imports auditDAO.Queries
Imports auditDAO.Records
Imports Xunit

''' <summary>
''' MSSQLDataHandler against the SQL Server stand-in: each job of the handler, the columns it treats
''' specially (Encrypted, PASSWORT, ReadOnlyCA), the cascading delete and the rollback.
''' </summary>
Public Class DataHandlerTests
    Implements IClassFixture(Of SqlServerStandIn)

    ''' <summary>
    ''' The fixture is shared by every test in the class, so all tests use one database; each test
    ''' works with fresh Guids and its own names instead of expecting empty tables.
    ''' </summary>
    Private ReadOnly moServer As SqlServerStandIn
    ''' <summary>
    ''' A fixed timestamp used for CreatedAt and EntryDate, so a value that is written and read back
    ''' can be checked with Assert.Equal.
    ''' </summary>
    Private Shared ReadOnly mdDay As New DateTime(2026, 12, 15, 10, 30, 0)

    Public Sub New(poServer As SqlServerStandIn)
        moServer = poServer
    End Sub

    ''' <summary>Runs the work in one committed transaction, as the callers do.</summary>
    Private Function Run(Of TRecord As auditDAO.Records.Record, TResult)(poWork As Func(Of MSSQLDataHandler(Of TRecord), TResult), Optional pbSelectPasswordHash As Boolean = False,
                                                                         Optional pbSavePassword As Boolean = False) As TResult
        ' Every call builds a new handler on the fixture's connection string and passes both flags
        ' through, so one test can switch password-hash selection or password saving for a single
        ' call.
        Dim loHandler As New MSSQLDataHandler(Of TRecord)(moServer.ConnectionString) With {.SelectPasswordHash = pbSelectPasswordHash, .SavePassword = pbSavePassword}
        loHandler.BeginTransaction()
        Try
            ' If the work throws, the Catch rolls the transaction back and rethrows, so the test
            ' still fails on the original exception and no partial rows stay behind for later
            ' tests.
            Dim loResult = poWork(loHandler)
            loHandler.CommitTransaction()
            Return loResult
        Catch
            loHandler.RollbackTransaction()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds a query with one equality condition and runs it in its own committed transaction
    ''' through Run, so the asserts read what other calls have already committed.
    ''' </summary>
    Private Function SelectWhere(Of TRecord As auditDAO.Records.Record)(psColumn As String, poValue As Object) As List(Of TRecord)
        Dim loQuery As New Query
        loQuery.OrConditions.Add(New WhereCondition(psColumn, ConditionOperators.Equal, poValue))
        Return Run(Of TRecord, List(Of TRecord))(Function(h) h.SelectObjects(loQuery).ToList())
    End Function

    ''' <summary>
    ''' Reads the stored value straight from the fixture's SQL instead of through the handler, so a
    ''' test sees what was actually written (hash, cipher text) rather than what the handler hands
    ''' back; the table and column names are formatted into the text, while the ID goes in as a
    ''' parameter.
    ''' </summary>
    Private Function RawColumn(psTable As String, psColumn As String, poID As Guid) As Object
        Return moServer.Execute(String.Format("SELECT [{0}] FROM [{1}] WHERE ID = @ID", psColumn, psTable), New SqlParameter("@ID", poID))
    End Function

    ''' <summary>
    ''' Gives each Assessment a fresh ID and SubjectID, statistics 7 and 3, and the fixed day; the
    ''' caller picks the name, template and status that the queries then filter on.
    ''' </summary>
    Private Function NewAssessment(psName As String, poTemplateID As Guid, piStatus As Integer) As Assessment
        Return New Assessment With {.ID = Guid.NewGuid, .Name = psName, .TemplateID = poTemplateID, .SubjectID = Guid.NewGuid,
                                    .Status = piStatus, .StatisticTotal = 7, .StatisticDone = 3, .CreatedAt = mdDay}
    End Function

#Region "Insert, select, update, delete"

    <Fact>
    Public Sub InsertThenSelectByQuery()
        Dim loTemplateID = Guid.NewGuid
        ' The first name contains a single quote, so both the insert and the Name condition must
        ' carry it through unchanged; the third record gets another TemplateID.
        Dim loRecords = {NewAssessment("A ' 1", loTemplateID, Assessment.STATUS_OPEN), NewAssessment("A2", loTemplateID, Assessment.STATUS_CLOSED),
                         NewAssessment("A3", Guid.NewGuid, Assessment.STATUS_ARCHIVED)}
        ' InsertObjects returns the number of rows written: three records give 3.
        Assert.Equal(3L, Run(Of Assessment, Long)(Function(h) h.InsertObjects(loRecords)))

        Dim loQuery As New Query
        ' OrConditions are joined with OR: Name matches record 0 and ID matches record 2, while
        ' record 1 matches neither, so exactly two rows are expected.
        loQuery.OrConditions.Add(New WhereCondition("Name", ConditionOperators.Equal, "A ' 1"))
        loQuery.OrConditions.Add(New WhereCondition("ID", ConditionOperators.Equal, loRecords(2).ID))
        ' Sorting by Status fixes the order of the results; the assert below expects the open
        ' record before the archived one.
        Dim loFound = Run(Of Assessment, List(Of Assessment))(Function(h) h.SelectObjects(loQuery).OrderBy(Function(a) a.Status).ToList())
        Assert.Equal({loRecords(0).ID, loRecords(2).ID}, loFound.Select(Function(a) a.ID))
        With loFound(0)
            Assert.Equal(loTemplateID, .TemplateID)
            Assert.Equal(mdDay, .CreatedAt)
            Assert.Equal(7, .StatisticTotal)
        End With

        ' A query of Nothing selects with no condition, and because the table is shared, only a
        ' lower bound on the count can be checked.
        Dim liAll = Run(Of Assessment, Integer)(Function(h) h.SelectObjects(Nothing).Count)
        Assert.True(liAll >= 3)

        ' An empty list writes nothing
        Assert.Equal(0L, Run(Of Assessment, Long)(Function(h) h.InsertObjects(New List(Of Assessment))))
        Assert.Equal(0L, Run(Of Assessment, Long)(Function(h) h.UpdateObjects(New List(Of Assessment))))
    End Sub

    <Fact>
    Public Sub UpdateByRecordsLeavesPasswortAndReadOnlyColumns()
        Dim loUser As New User With {.ID = Guid.NewGuid, .WinLogin = "DOM\upd", .Name = "Alt", .Roles = "Admin", .Active = True, .Passwort = "pw"}
        Run(Of User, Long)(Function(h) h.InsertObjects({loUser}))
        ' The hash written by the insert is kept so the test can later check that the update left
        ' it alone.
        Dim loHash = RawColumn("Users", "Passwort", loUser.ID)

        ' Name and Active change, while Roles is set to Nothing and Passwort to a new text; with
        ' SavePassword off, the asserts expect Roles to stay "Admin" and the stored hash to stay
        ' unchanged.
        loUser.Name = "Neu" : loUser.Roles = Nothing : loUser.Active = False : loUser.Passwort = "other"
        Assert.Equal(1L, Run(Of User, Long)(Function(h) h.UpdateObjects({loUser})))

        Dim loRead = SelectWhere(Of User)("ID", loUser.ID).Single
        Assert.Equal("Neu", loRead.Name)
        Assert.False(loRead.Active)
        Assert.Equal("Admin", loRead.Roles)
        Assert.Equal(loHash, RawColumn("Users", "Passwort", loUser.ID))
    End Sub

    <Fact>
    Public Sub UpdateByQuerySetsMatchingRows()
        Dim loTemplateID = Guid.NewGuid
        Dim loRecords = {NewAssessment("Q1", loTemplateID, Assessment.STATUS_OPEN), NewAssessment("Q2", loTemplateID, Assessment.STATUS_OPEN),
                         NewAssessment("Q3", Guid.NewGuid, Assessment.STATUS_OPEN)}
        Run(Of Assessment, Long)(Function(h) h.InsertObjects(loRecords))

        Dim loQuery As New Query
        loQuery.OrConditions.Add(New WhereCondition("TemplateID", ConditionOperators.Equal, loTemplateID))
        ' SetValues lists the columns to assign, and the update touches only the rows that match
        ' the OrConditions: the two with loTemplateID, so 2 is returned.
        loQuery.SetValues.Add(New SetValue("Status", Assessment.STATUS_CLOSED))
        loQuery.SetValues.Add(New SetValue("Name", "geschlossen"))
        Assert.Equal(2L, Run(Of Assessment, Long)(Function(h) h.UpdateObjects(loQuery)))

        Assert.Equal(Assessment.STATUS_CLOSED, SelectWhere(Of Assessment)("ID", loRecords(1).ID).Single.Status)
        ' Q3 has another TemplateID, so it keeps its name.
        Assert.Equal("Q3", SelectWhere(Of Assessment)("ID", loRecords(2).ID).Single.Name)
    End Sub

    <Fact>
    Public Sub DeleteByQueryDeletesMatchingRows()
        Dim loRecords = {New Subject With {.ID = Guid.NewGuid, .Name = "del-q"}, New Subject With {.ID = Guid.NewGuid, .Name = "del-q"},
                         New Subject With {.ID = Guid.NewGuid, .Name = "keep-q"}}
        Run(Of Subject, Long)(Function(h) h.InsertObjects(loRecords))

        Dim loQuery As New Query
        ' Like with "del-%" matches both "del-q" rows but not "keep-q", so 2 rows are deleted.
        loQuery.OrConditions.Add(New WhereCondition("Name", ConditionOperators.Like, "del-%"))
        Assert.Equal(2L, Run(Of Subject, Long)(Function(h) h.DeleteObjects(loQuery)))
        Assert.Empty(SelectWhere(Of Subject)("Name", "del-q"))
        Assert.Single(SelectWhere(Of Subject)("Name", "keep-q"))
    End Sub

    <Fact>
    Public Sub DeleteByRecordsDeletesDependentChildren()
        ' loOther joins the same group, so the test can tell that only loUser's membership row is
        ' removed.
        Dim loUser As New User With {.ID = Guid.NewGuid, .WinLogin = "DOM\del", .Active = True}
        Dim loOther As New User With {.ID = Guid.NewGuid, .WinLogin = "DOM\other", .Active = True}
        Dim loGroup As New Usergroup With {.ID = Guid.NewGuid, .Name = "G"}
        Run(Of User, Long)(Function(h) h.InsertObjects({loUser, loOther}))
        Run(Of Usergroup, Long)(Function(h) h.InsertObjects({loGroup}))
        Run(Of UsergroupUser, Long)(Function(h) h.InsertObjects({New UsergroupUser With {.ID = Guid.NewGuid, .UsergroupID = loGroup.ID, .UserID = loUser.ID},
                                                                 New UsergroupUser With {.ID = Guid.NewGuid, .UsergroupID = loGroup.ID, .UserID = loOther.ID}}))
        Run(Of TimeEntry, Long)(Function(h) h.InsertObjects({New TimeEntry With {.ID = Guid.NewGuid, .UserID = loUser.ID, .EntryDate = mdDay, .Duration = 1.5}}))

        ' The count covers only the one User row, yet the asserts expect its TimeEntry and group
        ' membership to be gone as well, while loOther's membership and the group itself remain.
        Assert.Equal(1L, Run(Of User, Long)(Function(h) h.DeleteObjects({loUser})))

        Assert.Empty(SelectWhere(Of User)("ID", loUser.ID))
        Assert.Empty(SelectWhere(Of TimeEntry)("UserID", loUser.ID))
        Assert.Equal({loOther.ID}, SelectWhere(Of UsergroupUser)("UsergroupID", loGroup.ID).Select(Function(u) u.UserID))
        Assert.Single(SelectWhere(Of Usergroup)("ID", loGroup.ID))
    End Sub

#End Region
#Region "Special columns"

    <Fact>
    Public Sub EncryptedColumnIsStoredEncryptedAndReadPlain()
        Dim loRef As New ExternalReference With {.ID = Guid.NewGuid, .Name = "R", .Url = "http://example.invalid", .AccessKey = "geheim"}
        Run(Of ExternalReference, Long)(Function(h) h.InsertObjects({loRef}))

        Dim lsStored As String = RawColumn("ExternalReferences", "AccessKey", loRef.ID)
        Assert.DoesNotContain("geheim", lsStored)
        ' The expected stored value is computed with the same helper encryption, so the column
        ' must hold exactly the cipher text of the plain key, while a select through the handler
        ' returns the plain text.
        Assert.Equal(helper.CryptoHandler.encryptTripleDES("geheim"), lsStored)
        Assert.Equal("geheim", SelectWhere(Of ExternalReference)("ID", loRef.ID).Single.AccessKey)

        loRef.AccessKey = "neu"
        ' The update runs with SavePassword on, and the stored AccessKey is expected to be the
        ' cipher text of the new key.
        Run(Of ExternalReference, Long)(Function(h) h.UpdateObjects({loRef}), pbSavePassword:=True)
        Assert.Equal(helper.CryptoHandler.encryptTripleDES("neu"), RawColumn("ExternalReferences", "AccessKey", loRef.ID))
    End Sub

    <Fact>
    Public Sub PasswortIsHashedAndOnlySelectedOnRequest()
        Dim loUser As New User With {.ID = Guid.NewGuid, .WinLogin = "DOM\pw", .Active = True, .Passwort = "pw"}
        Run(Of User, Long)(Function(h) h.InsertObjects({loUser}))

        ' The raw column must be non-empty and must differ from the plain password, while a normal
        ' select returns Passwort as Nothing.
        Dim lsStored As String = RawColumn("Users", "Passwort", loUser.ID)
        Assert.False(String.IsNullOrEmpty(lsStored))
        Assert.NotEqual("pw", lsStored)
        Assert.Null(SelectWhere(Of User)("ID", loUser.ID).Single.Passwort)

        Dim loQuery As New Query
        loQuery.OrConditions.Add(New WhereCondition("ID", ConditionOperators.Equal, loUser.ID))
        ' Only with SelectPasswordHash on does the selected Passwort come back, and then it equals
        ' the raw stored hash.
        Assert.Equal(lsStored, Run(Of User, String)(Function(h) h.SelectObjects(loQuery).Single.Passwort, pbSelectPasswordHash:=True))

        ' SavePassword: an update stores the new password hashed, as an insert does
        Dim loOther As New User With {.ID = Guid.NewGuid, .WinLogin = "DOM\pw2", .Active = True, .Passwort = "neu"}
        ' A second user inserted with the same password "neu" provides the reference value: equal
        ' raw columns show that the update with SavePassword stored the same hash that an insert
        ' does.
        Run(Of User, Long)(Function(h) h.InsertObjects({loOther}))
        loUser.Passwort = "neu"
        Run(Of User, Long)(Function(h) h.UpdateObjects({loUser}), pbSavePassword:=True)
        Assert.Equal(RawColumn("Users", "Passwort", loOther.ID), RawColumn("Users", "Passwort", loUser.ID))
    End Sub

#End Region
#Region "Transactions"

    <Fact>
    Public Sub RollbackUndoesTheWork()
        Dim loLabel As New AppointmentLabel With {.ID = Guid.NewGuid, .Name = "rollback", .Color = 255}
        ' The handler is used directly rather than through Run, so the test can look inside the
        ' open transaction and then roll back itself.
        Dim loHandler As New MSSQLDataHandler(Of AppointmentLabel)(moServer.ConnectionString)
        loHandler.BeginTransaction()
        loHandler.InsertObjects({loLabel})
        ' Inside its own open transaction the handler already sees the uncommitted row.
        Assert.Single(loHandler.SelectObjects(Nothing).Where(Function(l) l.ID = loLabel.ID))
        loHandler.RollbackTransaction()

        ' SelectWhere uses a new handler and a new transaction, so after the rollback the row must
        ' be absent.
        Assert.Empty(SelectWhere(Of AppointmentLabel)("ID", loLabel.ID))
    End Sub

#End Region

End Class
