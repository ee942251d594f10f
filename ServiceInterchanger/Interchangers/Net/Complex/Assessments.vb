Imports System.Xml

Namespace Interchangers.Net.Complex

    ''' <summary>
    ''' What the assessment actions share: the assessment "id" of the query string, its container and working copies
    ''' (paths from AssessmentContainer), its users, history and backups, and the statistics read from a container.
    ''' </summary>
    Public MustInherit Class AssessmentInterchanger
        Inherits Interchanger

#Region "Constructor"

        Protected Sub New(peMethodType As MethodTypes, Optional peRequestType As ContentTypes = ContentTypes.XML,
                          Optional peResponseType As ContentTypes = ContentTypes.XML)
            RequestMethodType = peMethodType
            RequestContentType = peRequestType
            ResponseContentType = peResponseType
        End Sub

#End Region
#Region "Protected Methods"

        Protected Shared Function AssessmentId(poContext As HttpListenerContext) As Guid
            Return Guid.Parse(QueryValue(poContext, "id", True))
        End Function

        ''' <summary>The working copy of psWinUser; a missing one throws.</summary>
        Protected Shared Function ExistingWorkingCopy(poId As Guid, psWinUser As String) As String
            Return AssessmentContainer.ExistingFile(AssessmentContainer.WorkingCopyFile(poId, psWinUser), "'{0}' hat zur Prüfung '{1}' keine Arbeitskopie", psWinUser, poId)
        End Function

        ''' <summary>Copies psSource to the working copy of psWinUser (replacing it) and answers the working copy's name.</summary>
        Protected Shared Function CopyToWorkingCopy(psSource As String, poId As Guid, psWinUser As String) As String
            Dim lsFile As String = AssessmentContainer.WorkingCopyFile(poId, psWinUser)
            Directory.CreateDirectory(AssessmentContainer.WorkingCopyFolder(poId))
            File.Copy(psSource, lsFile, True)
            Return lsFile
        End Function

        ''' <summary>Refuses a file that is not a container of the assessment poId (its assessment entry names another).</summary>
        Protected Shared Sub CheckContainer(psFile As String, poId As Guid)
            Dim loAssessment As Assessment = AssessmentContainer.ReadRecord(Of Assessment)(psFile, AssessmentContainer.ASSESSMENT_ENTRY)
            If loAssessment Is Nothing OrElse loAssessment.ID <> poId Then
                Throw New ArgumentException(String.Format("Die Datei ist kein Container der Prüfung '{0}'", poId))
            End If
        End Sub

        ''' <summary>A backup of the container as it is now; answers its name.</summary>
        Protected Shared Function BackupContainer(poId As Guid, psContainer As String) As String
            Dim lsBackup As String = AssessmentContainer.NewBackupFile(poId)
            File.Copy(psContainer, lsBackup)
            Return lsBackup
        End Function

        ''' <summary>
        ''' The statistics of a container (an assessment's or a working copy): the values are the elements below the root
        ''' of its ValueSet entry, done are those that hold a value. Answers {total, done}; no ValueSet counts nothing.
        ''' </summary>
        Protected Shared Function CountValues(psZipFile As String) As Integer()
            Dim lbyData As Byte() = AssessmentContainer.ReadEntry(psZipFile, AssessmentContainer.SetEntry(SetKinds.ValueSet))
            Dim liTotal As Integer = 0
            Dim liDone As Integer = 0
            If lbyData IsNot Nothing Then
                Dim loDocument As New XmlDocument
                Using loStream As New MemoryStream(lbyData)
                    loDocument.Load(loStream)
                End Using
                For Each loNode As XmlNode In loDocument.DocumentElement.ChildNodes
                    If loNode.NodeType = XmlNodeType.Element Then
                        liTotal += 1
                        If loNode.InnerText.Trim <> "" Then liDone += 1
                    End If
                Next
            End If
            Return {liTotal, liDone}
        End Function

        Protected Shared Function UsersOf(poHandler As Object, poId As Guid) As List(Of AssessmentUser)
            Return JoinData(Of AssessmentUser)(poHandler).SelectObjects(AssessmentContainer.QueryBy("AssessmentID", poId)).ToList
        End Function

        ''' <summary>The records of T whose ID is one of poIds (none for none).</summary>
        Protected Shared Function RecordsByIds(Of T As Record)(poHandler As Object, poIds As IEnumerable(Of Guid)) As List(Of T)
            If Not poIds.Any Then Return New List(Of T)
            Dim loQuery As New Query
            For Each loId As Guid In poIds
                loQuery.OrConditions.Add(New WhereCondition("ID", ConditionOperators.Equal, loId))
            Next
            Return JoinData(Of T)(poHandler).SelectObjects(loQuery).ToList
        End Function

        ''' <summary>The users behind AssessmentUsers: the users named and the members of the user groups named.</summary>
        Protected Shared Function MembersOf(poHandler As Object, poLinks As IEnumerable(Of AssessmentUser)) As List(Of User)
            Dim loIds As New HashSet(Of Guid)
            Dim loGroupUsers As MSSQLDataHandler(Of UsergroupUser) = JoinData(Of UsergroupUser)(poHandler)
            For Each loLink As AssessmentUser In poLinks
                If loLink.UserID <> Guid.Empty Then loIds.Add(loLink.UserID)
                If loLink.UsergroupID <> Guid.Empty Then
                    For Each loMember As UsergroupUser In loGroupUsers.SelectObjects(AssessmentContainer.QueryBy("UsergroupID", loLink.UsergroupID))
                        loIds.Add(loMember.UserID)
                    Next
                End If
            Next
            Return RecordsByIds(Of User)(poHandler, loIds)
        End Function

        ''' <summary>
        ''' Stores a new assessment whose container starts as a copy of psSource (which holds the template's entries): the
        ''' record and its users get their keys, the statistics of the container, the container their entries; one
        ''' transaction. When that fails the container is deleted again.
        ''' </summary>
        Protected Shared Function SaveNewAssessment(poAssessment As Assessment, poUsers As List(Of AssessmentUser), psSource As String) As Assessment
            Dim lsContainer As String = AssessmentContainer.AssessmentFile(poAssessment.ID)
            File.Copy(psSource, lsContainer)
            Try
                Dim liCounts As Integer() = CountValues(lsContainer)
                poAssessment.Status = Assessment.STATUS_OPEN
                poAssessment.CreatedAt = Now
                poAssessment.StatisticTotal = liCounts(0)
                poAssessment.StatisticDone = liCounts(1)
                For Each loUser As AssessmentUser In poUsers
                    loUser.ID = Guid.NewGuid
                    loUser.AssessmentID = poAssessment.ID
                    loUser.StatisticTotal = liCounts(0)
                    loUser.StatisticDone = liCounts(1)
                Next
                AssessmentContainer.WriteRecord(lsContainer, AssessmentContainer.ASSESSMENT_ENTRY, poAssessment)
                AssessmentContainer.WriteRecord(lsContainer, AssessmentContainer.PERMISSIONS_ENTRY, poUsers)
                UseData(Of Assessment, Long)(
                    Function(poHandler)
                        poHandler.InsertObjects(New List(Of Assessment) From {poAssessment})
                        If poUsers.Count > 0 Then JoinData(Of AssessmentUser)(poHandler).InsertObjects(poUsers)
                        Return 1
                    End Function)
            Catch
                File.Delete(lsContainer)
                Throw
            End Try
            Return poAssessment
        End Function

#End Region

    End Class

    ''' <summary>What CreateAssessment is posted: the new Assessments record and its AssessmentUsers.</summary>
    Public Class AssessmentDefinition
        Public Assessment As Assessment
        Public Users As New List(Of AssessmentUser)
    End Class

    ''' <summary>
    ''' Creates the posted assessment (AssessmentDefinition; a record without ID gets one) from the installed template
    ''' TemplateID: its container starts as a copy of the template container. Answers the stored record.
    ''' </summary>
    Public Class CreateAssessment
        Inherits AssessmentInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.POST)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loDefinition As AssessmentDefinition = ReadXml(Of AssessmentDefinition)(poContext)
            Dim loAssessment As Assessment = loDefinition.Assessment
            If loAssessment Is Nothing Then Throw New ArgumentException("Es wurde keine Prüfung übermittelt")
            Dim lsTemplate As String = AssessmentContainer.ExistingFile(AssessmentContainer.TemplateFile(loAssessment.TemplateID), "Die Vorlage '{0}' ist nicht installiert", loAssessment.TemplateID)
            If loAssessment.ID = Guid.Empty Then loAssessment.ID = Guid.NewGuid
            If File.Exists(AssessmentContainer.AssessmentFile(loAssessment.ID)) Then
                Throw New InvalidOperationException(String.Format("Die Prüfung '{0}' gibt es bereits", loAssessment.ID))
            End If
            SaveNewAssessment(loAssessment, loDefinition.Users, lsTemplate)
            moLogger.Info("Process: Prüfung '{0}' ({1}) angelegt", loAssessment.Name, loAssessment.ID)
            moLogger.Trace("Process.EXIT")
            Return loAssessment
        End Function

    End Class

    ''' <summary>
    ''' A new assessment as a copy of the assessment "id" (record, users and container; name "name" when given).
    ''' Answers the new record.
    ''' </summary>
    Public Class CopyAsNewAssessment
        Inherits AssessmentInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.POST)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loId As Guid = AssessmentId(poContext)
            Dim lsSource As String = AssessmentContainer.ExistingContainer(loId)
            Dim loUsers As List(Of AssessmentUser) = Nothing
            Dim loAssessment As Assessment = UseData(Of Assessment, Assessment)(
                Function(poHandler)
                    loUsers = UsersOf(poHandler, loId)
                    Return AssessmentContainer.RecordById(poHandler, loId, "Die Prüfung")
                End Function)
            loAssessment.ID = Guid.NewGuid
            Dim lsName As String = QueryValue(poContext, "name")
            If Not String.IsNullOrEmpty(lsName) Then loAssessment.Name = lsName
            SaveNewAssessment(loAssessment, loUsers, lsSource)
            moLogger.Info("Process: Prüfung '{0}' als '{1}' ({2}) kopiert", loId, loAssessment.Name, loAssessment.ID)
            moLogger.Trace("Process.EXIT")
            Return loAssessment
        End Function

    End Class

    ''' <summary>
    ''' Deletes the assessment "id": the record with its users and time entries, the container, the working copies and
    ''' the history (backups stay). Answers the deleted record.
    ''' </summary>
    Public Class DeleteAssessment
        Inherits AssessmentInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.POST)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loId As Guid = AssessmentId(poContext)
            Dim loAssessment As Assessment = UseData(Of Assessment, Assessment)(
                Function(poHandler) AssessmentContainer.DeleteRecord(poHandler, AssessmentContainer.RecordById(poHandler, loId, "Die Prüfung")))
            File.Delete(AssessmentContainer.AssessmentFile(loId))
            If Directory.Exists(AssessmentContainer.WorkingCopyFolder(loId)) Then
                Directory.Delete(AssessmentContainer.WorkingCopyFolder(loId), True)
            End If
            moLogger.Info("Process: Prüfung '{0}' ({1}) gelöscht", loAssessment.Name, loId)
            moLogger.Trace("Process.EXIT")
            Return loAssessment
        End Function

    End Class

    ''' <summary>The open assessments of the caller ("winuser"): his own and those of his user groups.</summary>
    Public Class GetActiveAssessmentsByWinlogin
        Inherits AssessmentInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.GET)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim lsWinUser As String = WinUser(poContext)
            Process = UseData(Of User, List(Of Assessment))(
                Function(poHandler)
                    Dim loQuery As New Query
                    For Each loUser As User In poHandler.SelectObjects(AssessmentContainer.QueryBy("WinLogin", lsWinUser))
                        loQuery.OrConditions.Add(New WhereCondition("UserID", ConditionOperators.Equal, loUser.ID))
                        For Each loMember As UsergroupUser In JoinData(Of UsergroupUser)(poHandler).SelectObjects(AssessmentContainer.QueryBy("UserID", loUser.ID))
                            loQuery.OrConditions.Add(New WhereCondition("UsergroupID", ConditionOperators.Equal, loMember.UsergroupID))
                        Next
                    Next
                    If loQuery.OrConditions.Count = 0 Then Return New List(Of Assessment)
                    Dim loIds = JoinData(Of AssessmentUser)(poHandler).SelectObjects(loQuery).Select(Function(loLink) loLink.AssessmentID).Distinct
                    Return RecordsByIds(Of Assessment)(poHandler, loIds).Where(Function(loA) loA.Status = Assessment.STATUS_OPEN).ToList
                End Function)
            moLogger.Trace("Process.EXIT")
        End Function

    End Class

    ''' <summary>The statistics of the container of the assessment "id" stored on its record; answers the record.</summary>
    Public Class RecalcAssessmentStatistics
        Inherits AssessmentInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.POST)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loId As Guid = AssessmentId(poContext)
            Dim liCounts As Integer() = CountValues(AssessmentContainer.ExistingContainer(loId))
            Process = UseData(Of Assessment, Assessment)(
                Function(poHandler)
                    Dim loAssessment As Assessment = AssessmentContainer.RecordById(poHandler, loId, "Die Prüfung")
                    loAssessment.StatisticTotal = liCounts(0)
                    loAssessment.StatisticDone = liCounts(1)
                    poHandler.UpdateObjects(New List(Of Assessment) From {loAssessment})
                    Return loAssessment
                End Function)
            moLogger.Trace("Process.EXIT")
        End Function

    End Class

    ''' <summary>
    ''' The statistics of each AssessmentUser of the assessment "id": a user's from his working copy (the container
    ''' while he has none), a user group's from the container. Answers the updated records.
    ''' </summary>
    Public Class RecalcAssessmentUserStatistics
        Inherits AssessmentInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.POST)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loId As Guid = AssessmentId(poContext)
            Dim lsContainer As String = AssessmentContainer.ExistingContainer(loId)
            Process = UseData(Of AssessmentUser, List(Of AssessmentUser))(
                Function(poHandler)
                    Dim loLinks As List(Of AssessmentUser) = UsersOf(poHandler, loId)
                    Dim loUsers As List(Of User) = RecordsByIds(Of User)(poHandler, loLinks.Select(Function(loL) loL.UserID).Where(Function(loU) loU <> Guid.Empty).Distinct)
                    For Each loLink As AssessmentUser In loLinks
                        Dim lsFile As String = lsContainer
                        Dim loUser As User = loUsers.FirstOrDefault(Function(loU) loU.ID = loLink.UserID)
                        If loUser IsNot Nothing AndAlso File.Exists(AssessmentContainer.WorkingCopyFile(loId, loUser.WinLogin)) Then
                            lsFile = AssessmentContainer.WorkingCopyFile(loId, loUser.WinLogin)
                        End If
                        Dim liCounts As Integer() = CountValues(lsFile)
                        loLink.StatisticTotal = liCounts(0)
                        loLink.StatisticDone = liCounts(1)
                    Next
                    If loLinks.Count > 0 Then poHandler.UpdateObjects(loLinks)
                    Return loLinks
                End Function)
            moLogger.Trace("Process.EXIT")
        End Function

    End Class

    ''' <summary>The AssessmentUsers of the assessment "id" written to its container's permission entry; answers them.</summary>
    Public Class UpdateContainerPermissions
        Inherits AssessmentInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.POST)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loId As Guid = AssessmentId(poContext)
            Dim lsContainer As String = AssessmentContainer.ExistingContainer(loId)
            Dim loUsers As List(Of AssessmentUser) = UseData(Of AssessmentUser, List(Of AssessmentUser))(Function(poHandler) UsersOf(poHandler, loId))
            AssessmentContainer.WriteRecord(lsContainer, AssessmentContainer.PERMISSIONS_ENTRY, loUsers)
            moLogger.Trace("Process.EXIT")
            Return loUsers
        End Function

    End Class

End Namespace
