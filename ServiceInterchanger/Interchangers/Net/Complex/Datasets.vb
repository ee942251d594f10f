Imports Dataset = auditDAO.Records.Dataset
Imports ServiceInterchanger.Interchangers.Files

Namespace Interchangers.Net.Complex

    ''' <summary>
    ''' The jobs on the data sets of one set kind: a Datasets record (SetKind = the kind's name) and its file
    ''' DatasetsFolder\&lt;datasetid&gt; (Filename = that name). The classes of auditSrv only name their kind.
    ''' </summary>
    Public MustInherit Class SetInterchanger
        Inherits Interchanger

        ''' <summary>
        ''' The set kind this job works on. Its enum name (Kind.ToString, e.g. "ValueSet") is what
        ''' Install writes into SetKind and what KindRecord compares, so renaming a SetKinds member
        ''' leaves records stored under the old name out of reach of these jobs.
        ''' </summary>
        Protected ReadOnly Kind As SetKinds

        Protected Sub New(peKind As SetKinds)
            Kind = peKind
            ' Every set job derived from this class is a POST; the subclasses that read a posted
            ' file also set a binary request content type.
            RequestMethodType = MethodTypes.POST
        End Sub

        ''' <summary>Adds a data set of this kind with the given file and answers its record.</summary>
        Protected Function Install(pbyData As Byte(), psName As String, poParentId As Guid) As Dataset
            ' Null and zero-length data are refused before any file or record exists, so nothing
            ' has to be undone.
            If pbyData Is Nothing OrElse pbyData.Length = 0 Then Throw New ArgumentException("Es wurde keine Datei übermittelt")
            ' Each install gets a fresh ID, so installing the same file twice gives two data sets.
            ' A null or empty name falls back to the kind's name: a ValueSet posted without "name"
            ' is stored with Name "ValueSet".
            Dim loDataset As New Dataset With {.ID = Guid.NewGuid, .ParentId = poParentId, .SetKind = Kind.ToString,
                                               .Name = If(String.IsNullOrEmpty(psName), Kind.ToString, psName), .ChangedAt = Now}
            ' The file path is derived from the new ID alone; the record keeps only the file name,
            ' without the folder.
            Dim lsFile As String = AssessmentContainer.DatasetFile(loDataset.ID)
            loDataset.Filename = Path.GetFileName(lsFile)
            ' The file is written before the record is inserted; if writing throws, no record has
            ' been added.
            File.WriteAllBytes(lsFile, pbyData)
            Try
                ' The count that InsertObjects answers is discarded; the call matters for its
                ' effect and its exceptions.
                UseData(Of Dataset, Long)(Function(poHandler) poHandler.InsertObjects(New List(Of Dataset) From {loDataset}))
            Catch
                ' A failed insert removes the file just written and rethrows the original
                ' exception, so no file stays behind without its record.
                File.Delete(lsFile)
                Throw
            End Try
            moLogger.Info("Install: {0} '{1}' ({2}) installiert", Kind, loDataset.Name, loDataset.ID)
            Return loDataset
        End Function

        ''' <summary>The Datasets record "id", which must be of this kind.</summary>
        Protected Function KindRecord(poHandler As MSSQLDataHandler(Of Dataset), poContext As HttpListenerContext) As Dataset
            ' The "id" query value is required; a value that is not a GUID makes Guid.Parse throw
            ' a FormatException before the record is looked up.
            Dim loDataset As Dataset = AssessmentContainer.RecordById(poHandler, Guid.Parse(QueryValue(poContext, "id", True)), "Der Datensatz")
            ' The kind check keeps a job of one kind from changing or removing a data set of
            ' another kind, even when its ID is known.
            If loDataset.SetKind <> Kind.ToString Then
                Throw New ArgumentException(String.Format("Der Datensatz '{0}' ist kein {1}, sondern ein {2}", loDataset.ID, Kind, loDataset.SetKind))
            End If
            Return loDataset
        End Function

    End Class

    ''' <summary>The posted file as a new data set (query values "name", "parentid"); answers the record.</summary>
    Public MustInherit Class InstallSetFromFile
        Inherits SetInterchanger

        Protected Sub New(peKind As SetKinds)
            MyBase.New(peKind)
            RequestContentType = ContentTypes.BINARY
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            ' "parentid" is optional: absent or empty gives Guid.Empty as ParentId, and a value
            ' that is not a GUID throws.
            Dim lsParent As String = QueryValue(poContext, "parentid")
            ' The name is passed on as given; Install applies the kind-name fallback when it is
            ' empty and refuses an empty body.
            Return Install(ReadBytes(poContext), QueryValue(poContext, "name"),
                           If(String.IsNullOrEmpty(lsParent), Guid.Empty, Guid.Parse(lsParent)))
        End Function

    End Class

    ''' <summary>
    ''' The set entry of this kind in the container of the assessment "id" as a new data set whose ParentId is the
    ''' assessment (query value "name", else the assessment's name); answers the record.
    ''' </summary>
    Public MustInherit Class InstallSetFromAssessment
        Inherits SetInterchanger

        Protected Sub New(peKind As SetKinds)
            MyBase.New(peKind)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            ' The assessment ID both locates the container and becomes the new data set's ParentId
            ' in Install.
            Dim loId As Guid = Guid.Parse(QueryValue(poContext, "id", True))
            Dim lsContainer As String = AssessmentContainer.ExistingContainer(loId)
            ' Each kind has its own entry in the container; Nothing means the assessment holds no
            ' set of this kind, which is refused below instead of being stored as an empty file.
            Dim lbyData As Byte() = AssessmentContainer.ReadEntry(lsContainer, AssessmentContainer.SetEntry(Kind))
            If lbyData Is Nothing Then
                Throw New ArgumentException(String.Format("Die Prüfung '{0}' enthält kein {1}", loId, Kind))
            End If
            ' The name falls back in three steps: the "name" query value, then the Name of the
            ' container's assessment record, then (in Install) the kind's name when the record is
            ' missing or its Name is empty.
            Dim lsName As String = QueryValue(poContext, "name")
            If String.IsNullOrEmpty(lsName) Then
                Dim loAssessment As Assessment = AssessmentContainer.ReadRecord(Of Assessment)(lsContainer, AssessmentContainer.ASSESSMENT_ENTRY)
                If loAssessment IsNot Nothing Then lsName = loAssessment.Name
            End If
            Return Install(lbyData, lsName, loId)
        End Function

    End Class

    ''' <summary>The posted file replaces the file of the data set "id" (and its Name when "name" is given); answers the record.</summary>
    Public MustInherit Class UpdateSet
        Inherits SetInterchanger

        Protected Sub New(peKind As SetKinds)
            MyBase.New(peKind)
            RequestContentType = ContentTypes.BINARY
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            Dim lbyData As Byte() = ReadBytes(poContext)
            ' An empty body is refused before the database is opened, so record and file stay
            ' untouched.
            If lbyData.Length = 0 Then Throw New ArgumentException("Es wurde keine Datei übermittelt")
            ' Lookup, kind check and update share one handler from a single UseData call, and the
            ' lambda's result, the updated record, is the answer.
            Return UseData(Of Dataset, Dataset)(
                Function(poHandler)
                    Dim loDataset As Dataset = KindRecord(poHandler, poContext)
                    Dim lsName As String = QueryValue(poContext, "name")
                    ' Without "name" the stored Name is kept, while ChangedAt is renewed on every
                    ' update.
                    If Not String.IsNullOrEmpty(lsName) Then loDataset.Name = lsName
                    loDataset.ChangedAt = Now
                    ' The record is updated first and the file written after it. The path is
                    ' rebuilt from the ID through the same derivation Install used, not read from
                    ' Filename.
                    poHandler.UpdateObjects(New List(Of Dataset) From {loDataset})
                    File.WriteAllBytes(AssessmentContainer.DatasetFile(loDataset.ID), lbyData)
                    Return loDataset
                End Function)
        End Function

    End Class

    ''' <summary>Removes the data set "id": record and file; answers the removed record.</summary>
    Public MustInherit Class UninstallSetFile
        Inherits SetInterchanger

        Protected Sub New(peKind As SetKinds)
            MyBase.New(peKind)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            ' KindRecord runs inside the delete call, so a data set of another kind is refused
            ' before anything is removed; DeleteRecord's result is the removed record that is
            ' answered.
            Dim loDataset As Dataset = UseData(Of Dataset, Dataset)(
                Function(poHandler) AssessmentContainer.DeleteRecord(poHandler, KindRecord(poHandler, poContext)))
            ' The file is deleted only after the record delete has returned; File.Delete does not
            ' throw when the file itself is already missing.
            File.Delete(AssessmentContainer.DatasetFile(loDataset.ID))
            moLogger.Info("Process: {0} '{1}' ({2}) entfernt", Kind, loDataset.Name, loDataset.ID)
            Return loDataset
        End Function

    End Class

    ''' <summary>The file of the data set "id".</summary>
    Public Class DownloadDatasetFile
        Inherits Interchanger

        Public Sub New()
            ResponseContentType = ContentTypes.BINARY
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            ' The download looks up no record and checks no kind: the path comes from "id" alone,
            ' through the same derivation the set jobs use.
            Return FolderFileInterchanger.ReadExistingFile(AssessmentContainer.DatasetFile(Guid.Parse(QueryValue(poContext, "id", True))))
        End Function

    End Class

#Region "One class per set kind, as auditSrv names them"

    ''' <summary>
    ''' Each class below only binds its base job to one SetKinds value, following auditSrv's class
    ''' names, which do not always match the kind's name.
    ''' </summary>
    Public Class InstallValueSetFromFile : Inherits InstallSetFromFile
        Public Sub New()
            MyBase.New(SetKinds.ValueSet)
        End Sub
    End Class
    Public Class InstallNoteSetFromFile : Inherits InstallSetFromFile
        Public Sub New()
            MyBase.New(SetKinds.NoteSet)
        End Sub
    End Class
    Public Class InstallAdaptionNodeSetFromFile : Inherits InstallSetFromFile
        Public Sub New()
            MyBase.New(SetKinds.AdaptionNodeSet)
        End Sub
    End Class
    Public Class InstallAdaptionFlagSetFromFile : Inherits InstallSetFromFile
        Public Sub New()
            MyBase.New(SetKinds.AdaptionFlagSet)
        End Sub
    End Class
    Public Class InstallPredictedEffortSetFromFile : Inherits InstallSetFromFile
        Public Sub New()
            MyBase.New(SetKinds.PredictedEffortSet)
        End Sub
    End Class
    Public Class InstallExternalReferenceSetFromFile : Inherits InstallSetFromFile
        Public Sub New()
            MyBase.New(SetKinds.ExternalReferenceSet)
        End Sub
    End Class
    Public Class InstallPermissionSetFromFile : Inherits InstallSetFromFile
        Public Sub New()
            MyBase.New(SetKinds.PermissionSet)
        End Sub
    End Class

    ''' <summary>
    ''' Install jobs that take the set out of an assessment container, one per kind.
    ''' </summary>
    Public Class InstallValueSetFromAssessment : Inherits InstallSetFromAssessment
        Public Sub New()
            MyBase.New(SetKinds.ValueSet)
        End Sub
    End Class
    Public Class InstallNoteSetFromAssessment : Inherits InstallSetFromAssessment
        Public Sub New()
            MyBase.New(SetKinds.NoteSet)
        End Sub
    End Class
    ''' <summary>
    ''' InstallAdaptionNodesSetFromAssessment binds AdaptionNodeSet.
    ''' </summary>
    Public Class InstallAdaptionNodesSetFromAssessment : Inherits InstallSetFromAssessment
        Public Sub New()
            MyBase.New(SetKinds.AdaptionNodeSet)
        End Sub
    End Class
    Public Class InstallAdaptionFlagSetFromAssessment : Inherits InstallSetFromAssessment
        Public Sub New()
            MyBase.New(SetKinds.AdaptionFlagSet)
        End Sub
    End Class
    Public Class InstallPredictedEffortSetFromAssessment : Inherits InstallSetFromAssessment
        Public Sub New()
            MyBase.New(SetKinds.PredictedEffortSet)
        End Sub
    End Class
    Public Class InstallExternalReferenceSetFromAssessment : Inherits InstallSetFromAssessment
        Public Sub New()
            MyBase.New(SetKinds.ExternalReferenceSet)
        End Sub
    End Class
    Public Class InstallPermissionSetFromAssessment : Inherits InstallSetFromAssessment
        Public Sub New()
            MyBase.New(SetKinds.PermissionSet)
        End Sub
    End Class

    ''' <summary>
    ''' Update jobs, one per kind; their order here differs from the install groups, which changes
    ''' nothing because each class names its kind.
    ''' </summary>
    Public Class UpdateValueSet : Inherits UpdateSet
        Public Sub New()
            MyBase.New(SetKinds.ValueSet)
        End Sub
    End Class
    Public Class UpdateNoteSet : Inherits UpdateSet
        Public Sub New()
            MyBase.New(SetKinds.NoteSet)
        End Sub
    End Class
    ''' <summary>
    ''' UpdateIndividualizationSet binds AdaptionNodeSet, the same kind as
    ''' InstallAdaptionNodeSetFromFile and UninstallAdaptionNodeSetFile.
    ''' </summary>
    Public Class UpdateIndividualizationSet : Inherits UpdateSet
        Public Sub New()
            MyBase.New(SetKinds.AdaptionNodeSet)
        End Sub
    End Class
    Public Class UpdateAdaptionFlagSet : Inherits UpdateSet
        Public Sub New()
            MyBase.New(SetKinds.AdaptionFlagSet)
        End Sub
    End Class
    Public Class UpdateExternalRefrenceSet : Inherits UpdateSet
        Public Sub New()
            MyBase.New(SetKinds.ExternalReferenceSet)
        End Sub
    End Class
    Public Class UpdatePermissionSet : Inherits UpdateSet
        Public Sub New()
            MyBase.New(SetKinds.PermissionSet)
        End Sub
    End Class
    Public Class UpdatePredictedEffortSet : Inherits UpdateSet
        Public Sub New()
            MyBase.New(SetKinds.PredictedEffortSet)
        End Sub
    End Class

    ''' <summary>
    ''' Uninstall jobs, one per kind.
    ''' </summary>
    Public Class UninstallValueSetFile : Inherits UninstallSetFile
        Public Sub New()
            MyBase.New(SetKinds.ValueSet)
        End Sub
    End Class
    Public Class UninstallNoteSetFile : Inherits UninstallSetFile
        Public Sub New()
            MyBase.New(SetKinds.NoteSet)
        End Sub
    End Class
    Public Class UninstallAdaptionNodeSetFile : Inherits UninstallSetFile
        Public Sub New()
            MyBase.New(SetKinds.AdaptionNodeSet)
        End Sub
    End Class
    Public Class UninstallExternalRefrenceSetFile : Inherits UninstallSetFile
        Public Sub New()
            MyBase.New(SetKinds.ExternalReferenceSet)
        End Sub
    End Class
    Public Class UninstallPermissionSetFile : Inherits UninstallSetFile
        Public Sub New()
            MyBase.New(SetKinds.PermissionSet)
        End Sub
    End Class
    Public Class UninstallAdaptionFlagSetFile : Inherits UninstallSetFile
        Public Sub New()
            MyBase.New(SetKinds.AdaptionFlagSet)
        End Sub
    End Class
    ''' <summary>
    ''' UninstallPredictionEffortSetFile binds PredictedEffortSet.
    ''' </summary>
    Public Class UninstallPredictionEffortSetFile : Inherits UninstallSetFile
        Public Sub New()
            MyBase.New(SetKinds.PredictedEffortSet)
        End Sub
    End Class

#End Region

End Namespace
