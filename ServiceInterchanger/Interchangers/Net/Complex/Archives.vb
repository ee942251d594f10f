Imports ServiceInterchanger.Interchangers.Files

Namespace Interchangers.Net.Complex

    ''' <summary>
    ''' Archives the assessment "id": its container moves to ArchivesFolder\&lt;id&gt;.zip, an Archives record is added and
    ''' the assessment gets STATUS_ARCHIVED. Answers the Archives record.
    ''' </summary>
    Public Class ArchiveAssessment
        Inherits Interchanger

        ''' <summary>
        ''' Only POST is accepted, since a container moves and records change; the Archive record is
        ''' answered as XML.
        ''' </summary>
        Public Sub New()
            RequestMethodType = MethodTypes.POST
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loId As Guid = Guid.Parse(QueryValue(poContext, "id", True))
            ' Both paths are worked out before the transaction, so the Catch below can still name
            ' the archive file.
            Dim lsContainer As String = AssessmentContainer.AssessmentFile(loId)
            Dim lsArchive As String = AssessmentContainer.ArchiveFile(loId)
            ' Set only once File.Copy has succeeded, so the Catch deletes the archive file only if
            ' this request wrote it.
            Dim lbCopied As Boolean = False
            Try
                ' The status update and the Archive insert share one transaction through JoinData,
                ' so either both are stored or neither is.
                Dim loArchive As Archive = UseData(Of Assessment, Archive)(
                    Function(poHandler)
                        Dim loAssessment As Assessment = AssessmentContainer.RecordById(poHandler, loId, "Die Prüfung")
                        ' An assessment that is already archived is refused before any file is
                        ' touched.
                        If loAssessment.Status = Assessment.STATUS_ARCHIVED Then
                            Throw New InvalidOperationException(String.Format("Die Prüfung '{0}' ist bereits archiviert", loAssessment.Name))
                        End If
                        AssessmentContainer.ExistingFile(lsContainer, "Zur Prüfung '{0}' gibt es keinen Container", loAssessment.Name)
                        ' The container is copied, not moved; it stays until the transaction has
                        ' committed, and True overwrites an archive file that is already there.
                        File.Copy(lsContainer, lsArchive, True)
                        lbCopied = True
                        loAssessment.Status = Assessment.STATUS_ARCHIVED
                        poHandler.UpdateObjects(New List(Of Assessment) From {loAssessment})
                        Dim loRecord As New Archive With {.ID = Guid.NewGuid, .AssessmentID = loId, .Name = loAssessment.Name,
                                                          .Filename = Path.GetFileName(lsArchive), .ArchivedAt = Now}
                        JoinData(Of Archive)(poHandler).InsertObjects(New List(Of Archive) From {loRecord})
                        Return loRecord
                    End Function)
                ' The container is deleted only after the commit has returned.
                File.Delete(lsContainer)
                moLogger.Info("Process: Prüfung '{0}' archiviert", loArchive.Name)
                Return loArchive
            Catch
                ' When anything after the copy throws, such as a failed insert that rolls back the
                ' transaction, the copy is removed and the exception goes on to the server.
                If lbCopied Then File.Delete(lsArchive)
                Throw
            Finally
                moLogger.Trace("Process.EXIT")
            End Try
        End Function

    End Class

    ''' <summary>
    ''' A file of the archive of the assessment "id": "filename" names an additional file, or is left out for the
    ''' archive container itself. Answers the file's bytes; with "delete=true" the file is deleted after reading.
    ''' </summary>
    Public Class DownloadOrDeleteArchiveFile
        Inherits Interchanger

        ''' <summary>
        ''' POST because the request may delete the file; the bytes are answered as binary.
        ''' </summary>
        Public Sub New()
            RequestMethodType = MethodTypes.POST
            ResponseContentType = ContentTypes.BINARY
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loId As Guid = Guid.Parse(QueryValue(poContext, "id", True))
            Dim lsName As String = QueryValue(poContext, "filename")
            Dim lsFile As String
            ' Without "filename" the archive container itself is meant; a given name goes through
            ' SafeFile, so it stays inside ArchiveFolder(id).
            If String.IsNullOrEmpty(lsName) Then
                lsFile = AssessmentContainer.ArchiveFile(loId)
            Else
                lsFile = AssessmentContainer.SafeFile(AssessmentContainer.ArchiveFolder(loId), lsName)
            End If
            ' A missing file throws a FileNotFoundException that names only the file, not its
            ' folder.
            Dim lbyData As Byte() = FolderFileInterchanger.ReadExistingFile(lsFile)
            ' Only "true", in any case, deletes the file; any other value or none keeps it. The
            ' bytes were already read, so they are answered even after the deletion.
            If String.Equals(QueryValue(poContext, "delete"), "true", StringComparison.OrdinalIgnoreCase) Then
                File.Delete(lsFile)
                moLogger.Info("Process: Archivdatei '{0}' gelöscht", lsFile)
            End If
            moLogger.Trace("Process.EXIT")
            Return lbyData
        End Function

    End Class

    ''' <summary>The names of the additional files of the archive of the assessment "id".</summary>
    Public Class GetAdditionalArchiveFilenames
        Inherits Interchanger

        ''' <summary>
        ''' With the defaults this is a GET, and the List(Of String) is answered as XML.
        ''' </summary>
        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            Dim loId As Guid = Guid.Parse(QueryValue(poContext, "id", True))
            Dim loNames As New List(Of String)
            ' An existing folder lists its top-level files; without one, the archive container is
            ' checked instead, so an unknown id throws while a known archive without additional
            ' files answers an empty list.
            If Directory.Exists(AssessmentContainer.ArchiveFolder(loId)) Then
                For Each lsFile As String In Directory.GetFiles(AssessmentContainer.ArchiveFolder(loId))
                    loNames.Add(Path.GetFileName(lsFile))
                Next
            Else
                AssessmentContainer.ExistingArchive(loId)
            End If
            ' The sort ignores case, so the order does not depend on the order of the file system.
            loNames.Sort(StringComparer.OrdinalIgnoreCase)
            Return loNames
        End Function

    End Class

End Namespace
