Imports ServiceInterchanger.Interchangers.Files

Namespace Interchangers.Net.Complex

    ''' <summary>
    ''' Installs the posted template container: its template.xml gives the Templates record (a record without ID gets
    ''' one, written back into the container), the container goes to TemplatesFolder\&lt;id&gt;.zip. An installed template
    ''' of that ID is replaced. Answers the record.
    ''' </summary>
    Public Class InstallTemplateContainer
        Inherits Interchanger

        Public Sub New()
            RequestContentType = ContentTypes.BINARY
            RequestMethodType = MethodTypes.POST
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            ' The body is saved to a temp file so the container's entries can be read and
            ' rewritten in place; the Finally below deletes it on every path, success or failure.
            Dim lsTemp As String = AssessmentContainer.SaveTempFile(ReadBytes(poContext))
            Try
                Dim loTemplate As Template = AssessmentContainer.RequiredRecord(Of Template)(lsTemp, AssessmentContainer.TEMPLATE_ENTRY, "Der Vorlagencontainer")
                ' A container that already carries an ID keeps it, so reinstalling it replaces the
                ' earlier template instead of adding a second one.
                If loTemplate.ID = Guid.Empty Then loTemplate.ID = Guid.NewGuid
                loTemplate.InstalledAt = Now
                ' Writing the record back before the copy makes the installed container carry the
                ' same ID and InstalledAt as the database record.
                AssessmentContainer.WriteRecord(lsTemp, AssessmentContainer.TEMPLATE_ENTRY, loTemplate)
                UseData(Of Template, Long)(
                    Function(poHandler)
                        Dim loRecords As New List(Of Template) From {loTemplate}
                        ' The ID alone decides between update and insert.
                        If poHandler.SelectObjects(AssessmentContainer.QueryBy("ID", loTemplate.ID)).Any Then
                            poHandler.UpdateObjects(loRecords)
                        Else
                            poHandler.InsertObjects(loRecords)
                        End If
                        ' The copy runs inside the data call, after the record has been written;
                        ' overwrite True replaces an earlier container of that ID. The 1 only
                        ' fills UseData's Long result.
                        File.Copy(lsTemp, AssessmentContainer.TemplateFile(loTemplate.ID), True)
                        Return 1
                    End Function)
                moLogger.Info("Process: Vorlage '{0}' ({1}) installiert", loTemplate.Name, loTemplate.ID)
                Return loTemplate
            Finally
                ' Only the temp copy is deleted; the installed container is a separate file.
                File.Delete(lsTemp)
                moLogger.Trace("Process.EXIT")
            End Try
        End Function

    End Class

    ''' <summary>Removes the Templates record "id" and its container; answers the removed record.</summary>
    Public Class UninstallTemplateContainer
        Inherits Interchanger

        Public Sub New()
            RequestMethodType = MethodTypes.POST
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            ' The id is parsed before the database is opened, so a malformed value fails without
            ' touching anything.
            Dim loId As Guid = Guid.Parse(QueryValue(poContext, "id", True))
            Dim loTemplate As Template = UseData(Of Template, Template)(
                Function(poHandler) AssessmentContainer.DeleteRecord(poHandler, AssessmentContainer.RecordById(poHandler, loId, "Die Vorlage")))
            ' The container file is removed only after the record delete has returned, with the
            ' path rebuilt from the query's ID.
            File.Delete(AssessmentContainer.TemplateFile(loId))
            moLogger.Trace("Process.EXIT")
            Return loTemplate
        End Function

    End Class

    ''' <summary>The template container "id".</summary>
    Public Class DownloadTemplateContainer
        Inherits Interchanger

        Public Sub New()
            ResponseContentType = ContentTypes.BINARY
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            ' No record is looked up: the path is derived from "id" alone.
            Return FolderFileInterchanger.ReadExistingFile(AssessmentContainer.TemplateFile(Guid.Parse(QueryValue(poContext, "id", True))))
        End Function

    End Class

    ''' <summary>The Templates record inside the posted assessment container.</summary>
    Public Class GetTemplateRecordFromAssessmentFile
        Inherits Interchanger

        Public Sub New()
            RequestContentType = ContentTypes.BINARY
            RequestMethodType = MethodTypes.POST
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            Dim lsTemp As String = AssessmentContainer.SaveTempFile(ReadBytes(poContext))
            Try
                ' Only the temp file is written and nothing reaches the database; the Finally
                ' deletes the temp file after the record has been read.
                Return AssessmentContainer.RequiredRecord(Of Template)(lsTemp, AssessmentContainer.TEMPLATE_ENTRY, "Der Prüfungscontainer")
            Finally
                File.Delete(lsTemp)
            End Try
        End Function

    End Class

End Namespace
