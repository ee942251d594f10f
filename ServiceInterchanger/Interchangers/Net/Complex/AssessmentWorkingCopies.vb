Namespace Interchangers.Net.Complex

    ''' <summary>
    ''' Checks out the assessment "id": the caller's working copy is made from the container (replacing his old one);
    ''' answers the container.
    ''' </summary>
    Public Class CheckOutAssessmentContainer
        Inherits AssessmentInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.GET, peResponseType:=ContentTypes.BINARY)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loId As Guid = AssessmentId(poContext)
            Dim lsContainer As String = AssessmentContainer.ExistingContainer(loId)
            CopyToWorkingCopy(lsContainer, loId, WinUser(poContext))
            moLogger.Trace("Process.EXIT")
            Return File.ReadAllBytes(lsContainer)
        End Function

    End Class

    ''' <summary>The posted container becomes the caller's working copy of the assessment "id"; answers its length.</summary>
    Public Class UploadAssessmentWC
        Inherits AssessmentInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.POST, peRequestType:=ContentTypes.BINARY)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loId As Guid = AssessmentId(poContext)
            AssessmentContainer.ExistingContainer(loId)
            Dim lsTemp As String = AssessmentContainer.SaveTempFile(ReadBytes(poContext))
            Try
                CheckContainer(lsTemp, loId)
                CopyToWorkingCopy(lsTemp, loId, WinUser(poContext))
                moLogger.Trace("Process.EXIT")
                Return New FileInfo(lsTemp).Length
            Finally
                File.Delete(lsTemp)
            End Try
        End Function

    End Class

    ''' <summary>The caller's working copy of the assessment "id".</summary>
    Public Class DownloadAssessmentWC
        Inherits AssessmentInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.GET, peResponseType:=ContentTypes.BINARY)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            Dim loId As Guid = AssessmentId(poContext)
            Return File.ReadAllBytes(ExistingWorkingCopy(loId, WinUser(poContext)))
        End Function

    End Class

    ''' <summary>
    ''' A working copy from the container for every user of the assessment "id" (named or member of a named user
    ''' group) who has none; answers the WinLogins that got one.
    ''' </summary>
    Public Class CreateAssessmentWorkingCopies
        Inherits AssessmentInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.POST)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loId As Guid = AssessmentId(poContext)
            Dim lsContainer As String = AssessmentContainer.ExistingContainer(loId)
            Dim loUsers As List(Of User) = UseData(Of AssessmentUser, List(Of User))(Function(poHandler) MembersOf(poHandler, UsersOf(poHandler, loId)))
            Dim loCreated As New List(Of String)
            For Each loUser As User In loUsers
                If Not File.Exists(AssessmentContainer.WorkingCopyFile(loId, loUser.WinLogin)) Then
                    CopyToWorkingCopy(lsContainer, loId, loUser.WinLogin)
                    loCreated.Add(loUser.WinLogin)
                End If
            Next
            moLogger.Debug("Process: {0} Arbeitskopien angelegt", loCreated.Count)
            moLogger.Trace("Process.EXIT")
            Return loCreated
        End Function

    End Class

    ''' <summary>The history file "filename" of the assessment "id" becomes the caller's working copy; answers its length.</summary>
    Public Class RestoreAssessmentWorkingCopy
        Inherits AssessmentInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.POST)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loId As Guid = AssessmentId(poContext)
            Dim lsHistory As String = AssessmentContainer.SafeFile(AssessmentContainer.HistoryFolder(loId), QueryValue(poContext, "filename", True))
            AssessmentContainer.ExistingFile(lsHistory, "Die Datei '{0}' ist nicht in der Historie der Prüfung '{1}'", Path.GetFileName(lsHistory), loId)
            CopyToWorkingCopy(lsHistory, loId, WinUser(poContext))
            moLogger.Info("Process: Arbeitskopie aus '{0}' wiederhergestellt", Path.GetFileName(lsHistory))
            moLogger.Trace("Process.EXIT")
            Return New FileInfo(lsHistory).Length
        End Function

    End Class

    ''' <summary>
    ''' Check-in: the caller's working copy replaces the container of the assessment "id"; the old container goes to
    ''' the history (as "container") and to the backups. Answers the name of the history file.
    ''' </summary>
    Public Class ReplaceAssessmentContainerWC
        Inherits AssessmentInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.POST)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loId As Guid = AssessmentId(poContext)
            Dim lsContainer As String = AssessmentContainer.ExistingContainer(loId)
            Dim lsWorkingCopy As String = ExistingWorkingCopy(loId, WinUser(poContext))
            Dim lsHistory As String = AssessmentContainer.NewHistoryFile(loId, "container")
            Directory.CreateDirectory(AssessmentContainer.HistoryFolder(loId))
            File.Copy(lsContainer, lsHistory)
            BackupContainer(loId, lsContainer)
            File.Copy(lsWorkingCopy, lsContainer, True)
            moLogger.Info("Process: Container der Prüfung '{0}' durch die Arbeitskopie ersetzt", loId)
            moLogger.Trace("Process.EXIT")
            Return Path.GetFileName(lsHistory)
        End Function

    End Class

    ''' <summary>The posted container replaces the container of the assessment "id" after a backup; answers the backup's name.</summary>
    Public Class ReplaceAssessmentContainerSync
        Inherits AssessmentInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.POST, peRequestType:=ContentTypes.BINARY)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loId As Guid = AssessmentId(poContext)
            Dim lsContainer As String = AssessmentContainer.ExistingContainer(loId)
            Dim lsTemp As String = AssessmentContainer.SaveTempFile(ReadBytes(poContext))
            Try
                CheckContainer(lsTemp, loId)
                Dim lsBackup As String = BackupContainer(loId, lsContainer)
                File.Copy(lsTemp, lsContainer, True)
                moLogger.Info("Process: Container der Prüfung '{0}' ersetzt", loId)
                moLogger.Trace("Process.EXIT")
                Return Path.GetFileName(lsBackup)
            Finally
                File.Delete(lsTemp)
            End Try
        End Function

    End Class

    ''' <summary>The history of the assessment "id" as one zip (an entry per history file).</summary>
    Public Class DownloadAssessmentHistory
        Inherits AssessmentInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.GET, peResponseType:=ContentTypes.BINARY)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            Dim loId As Guid = AssessmentId(poContext)
            Dim lsFolder As String = AssessmentContainer.HistoryFolder(loId)
            If Not Directory.Exists(lsFolder) Then
                Throw New FileNotFoundException(String.Format("Zur Prüfung '{0}' gibt es keine Historie", loId))
            End If
            Using loStream As New MemoryStream
                dorvitec.SharpZip.GetZippedMemoryStream(lsFolder, loStream, dorvitec.SharpZip.CreateOutputStream(loStream, "", False))
                Return loStream.ToArray
            End Using
        End Function

    End Class

    ''' <summary>One working copy of an assessment: whose it is, when it was last written, its size.</summary>
    Public Class MergeTargetInfo
        Public WinLogin As String
        Public ChangedAt As DateTime
        Public Size As Long
    End Class

    ''' <summary>The other working copies of the assessment "id" that the caller's working copy can be merged with.</summary>
    Public Class GetMergeTargetInfosFromAssessmentWC
        Inherits AssessmentInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.GET)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            Dim loId As Guid = AssessmentId(poContext)
            Dim lsOwn As String = ExistingWorkingCopy(loId, WinUser(poContext))
            Dim loInfos As New List(Of MergeTargetInfo)
            For Each lsFile As String In Directory.GetFiles(AssessmentContainer.WorkingCopyFolder(loId), "*.zip")
                If Path.GetFileName(lsFile).Equals(Path.GetFileName(lsOwn), StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim loFile As New FileInfo(lsFile)
                loInfos.Add(New MergeTargetInfo With {.WinLogin = Path.GetFileNameWithoutExtension(lsFile).Replace(AssessmentContainer.DOMAIN_SEPARATOR, "\"), .ChangedAt = loFile.LastWriteTime, .Size = loFile.Length})
            Next
            Return loInfos.OrderBy(Function(loInfo) loInfo.WinLogin, StringComparer.OrdinalIgnoreCase).ToList
        End Function

    End Class

End Namespace
