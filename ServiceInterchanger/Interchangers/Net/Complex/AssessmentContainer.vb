Imports System.Xml.Serialization

Namespace Interchangers.Net.Complex

    ''' <summary>
    ''' The kinds of data sets. Datasets.SetKind holds the name; the classes of auditSrv also use the
    ''' other names (IndividualizationSet, PredictionEffortSet, ExternalRefrenceSet), which mean the same kinds.
    ''' </summary>
    Public Enum SetKinds
        ValueSet
        NoteSet
        AdaptionNodeSet
        AdaptionFlagSet
        PredictedEffortSet
        ExternalReferenceSet
        PermissionSet
    End Enum

    ''' <summary>
    ''' The zip containers on disk and the places of the files around them.
    ''' An assessment container (AssessmentsFolder\&lt;id&gt;.zip) holds the entries
    '''   assessment.xml   the Assessments record (XmlSerializer of auditDAO.Records.Assessment)
    '''   template.xml     the Templates record of the template it was made from
    '''   permissions.xml  the assessment's users (XmlSerializer of List(Of AssessmentUser))
    '''   sets/&lt;Kind&gt;.xml one entry per set kind (SetEntry), the set's file as it was installed.
    ''' A template container (TemplatesFolder\&lt;id&gt;.zip) holds template.xml and the set entries that
    ''' assessments made from it start with. Working copies are assessment containers too.
    ''' </summary>
    Public NotInheritable Class AssessmentContainer

#Region "Entry names"

        Public Const ASSESSMENT_ENTRY As String = "assessment.xml"
        Public Const TEMPLATE_ENTRY As String = "template.xml"
        Public Const PERMISSIONS_ENTRY As String = "permissions.xml"
        Public Const SETS_FOLDER As String = "sets/"
        ''' <summary>Stands for the "\" of a login DOMAIN\user in file names (LoginFileName).</summary>
        Public Const DOMAIN_SEPARATOR As String = ","

        Public Shared Function SetEntry(peKind As SetKinds) As String
            Return SETS_FOLDER & peKind.ToString & ".xml"
        End Function

#End Region
#Region "Paths"

        ''' <summary>AssessmentsFolder\&lt;id&gt;.zip</summary>
        Public Shared Function AssessmentFile(poId As Guid) As String
            Return Path.Combine(Interchanger.AssessmentsFolder, poId.ToString & ".zip")
        End Function

        ''' <summary>AssessmentsFolder\&lt;id&gt;: the working copies of the assessment</summary>
        Public Shared Function WorkingCopyFolder(poId As Guid) As String
            Return Path.Combine(Interchanger.AssessmentsFolder, poId.ToString)
        End Function

        ''' <summary>AssessmentsFolder\&lt;id&gt;\&lt;winuser as LoginFileName&gt;.zip</summary>
        Public Shared Function WorkingCopyFile(poId As Guid, psWinUser As String) As String
            Return SafeFile(WorkingCopyFolder(poId), LoginFileName(psWinUser) & ".zip")
        End Function

        ''' <summary>
        ''' A login as part of a file name: DOMAIN\user is written DOMAIN,user (DOMAIN_SEPARATOR), so that users of the
        ''' same name in different domains get files of their own. Any other "\" is kept, so SafeFile refuses e.g. "..\x".
        ''' </summary>
        Public Shared Function LoginFileName(psWinUser As String) As String
            Dim lsParts As String() = Split(psWinUser, "\")
            If lsParts.Length <> 2 OrElse lsParts(0).Trim("."c, " "c) = "" Then Return psWinUser
            Return lsParts(0) & DOMAIN_SEPARATOR & lsParts(1)
        End Function

        ''' <summary>AssessmentsFolder\&lt;id&gt;\history</summary>
        Public Shared Function HistoryFolder(poId As Guid) As String
            Return Path.Combine(WorkingCopyFolder(poId), "history")
        End Function

        ''' <summary>
        ''' A new file of the history: HistoryFolder\&lt;yyyyMMddHHmmssfff&gt;_&lt;name&gt;.zip, name being the winuser
        ''' (as LoginFileName) of a working copy (or e.g. "container" for a replaced container). Sorting by name sorts by time.
        ''' </summary>
        Public Shared Function NewHistoryFile(poId As Guid, psName As String) As String
            Return SafeFile(HistoryFolder(poId), Now.ToString("yyyyMMddHHmmssfff") & "_" & LoginFileName(psName) & ".zip")
        End Function

        ''' <summary>A new backup of a container: BackupsFolder\&lt;id&gt;_&lt;yyyyMMddHHmmssfff&gt;.zip</summary>
        Public Shared Function NewBackupFile(poId As Guid) As String
            Return Path.Combine(Interchanger.BackupsFolder, poId.ToString & "_" & Now.ToString("yyyyMMddHHmmssfff") & ".zip")
        End Function

        ''' <summary>The container of the assessment; a missing one throws.</summary>
        Public Shared Function ExistingContainer(poId As Guid) As String
            Return ExistingFile(AssessmentFile(poId), "Zur Prüfung '{0}' gibt es keinen Container", poId)
        End Function

        ''' <summary>TemplatesFolder\&lt;id&gt;.zip</summary>
        Public Shared Function TemplateFile(poId As Guid) As String
            Return Path.Combine(Interchanger.TemplatesFolder, poId.ToString & ".zip")
        End Function

        ''' <summary>DatasetsFolder\&lt;datasetid&gt;</summary>
        Public Shared Function DatasetFile(poDatasetId As Guid) As String
            Return Path.Combine(Interchanger.DatasetsFolder, poDatasetId.ToString)
        End Function

        ''' <summary>ArchivesFolder\&lt;assessmentid&gt;.zip</summary>
        Public Shared Function ArchiveFile(poAssessmentId As Guid) As String
            Return Path.Combine(Interchanger.ArchivesFolder, poAssessmentId.ToString & ".zip")
        End Function

        ''' <summary>The archive container of the assessment; a missing one throws.</summary>
        Public Shared Function ExistingArchive(poAssessmentId As Guid) As String
            Return ExistingFile(ArchiveFile(poAssessmentId), "Zur Prüfung '{0}' gibt es kein Archiv", poAssessmentId)
        End Function

        ''' <summary>psFile; a missing one throws a FileNotFoundException with the message psFormat filled with paArgs.</summary>
        Public Shared Function ExistingFile(psFile As String, psFormat As String, ParamArray paArgs As Object()) As String
            If Not File.Exists(psFile) Then Throw New FileNotFoundException(String.Format(psFormat, paArgs))
            Return psFile
        End Function

        ''' <summary>ArchivesFolder\&lt;assessmentid&gt;: the additional files of the archive</summary>
        Public Shared Function ArchiveFolder(poAssessmentId As Guid) As String
            Return Path.Combine(Interchanger.ArchivesFolder, poAssessmentId.ToString)
        End Function

        ''' <summary>
        ''' psFolder\psFilename, refused when the name is empty, holds a folder part or would land outside psFolder.
        ''' </summary>
        Public Shared Function SafeFile(psFolder As String, psFilename As String) As String
            If String.IsNullOrWhiteSpace(psFilename) OrElse psFilename.IndexOfAny({"/"c, "\"c, ":"c}) >= 0 _
                OrElse psFilename.IndexOfAny(Path.GetInvalidFileNameChars) >= 0 OrElse psFilename.Trim("."c, " "c) = "" Then
                Throw New ArgumentException(String.Format("Ungültiger Dateiname '{0}'", psFilename))
            End If
            Dim lsFolder As String = Path.GetFullPath(psFolder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim lsFile As String = Path.GetFullPath(Path.Combine(lsFolder, psFilename))
            If Not lsFile.StartsWith(lsFolder, StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException(String.Format("Ungültiger Dateiname '{0}'", psFilename))
            End If
            Return lsFile
        End Function

#End Region
#Region "Entries"

        ''' <summary>The bytes of an entry, Nothing when the container has no such entry.</summary>
        Public Shared Function ReadEntry(psZipFile As String, psEntry As String) As Byte()
            Using loZip As ICSharpCode.SharpZipLib.Zip.ZipFile = dorvitec.SharpZip.LoadFile(psZipFile)
                If dorvitec.SharpZip.GetEntry(loZip, psEntry) Is Nothing Then Return Nothing
                Return dorvitec.SharpZip.ExtractEntryBytes(loZip, psEntry)
            End Using
        End Function

        ''' <summary>Writes (or replaces) an entry; the container is created when it does not exist.</summary>
        Public Shared Sub WriteEntry(psZipFile As String, psEntry As String, pbyContent As Byte())
            Using loZip As ICSharpCode.SharpZipLib.Zip.ZipFile = dorvitec.SharpZip.CreateAndLoad(psZipFile)
                dorvitec.SharpZip.AddEntryBytes(loZip, psEntry, pbyContent)
            End Using
        End Sub

        ''' <summary>The object of an XML entry, Nothing when the container has no such entry.</summary>
        Public Shared Function ReadRecord(Of T)(psZipFile As String, psEntry As String) As T
            Dim lbyData As Byte() = ReadEntry(psZipFile, psEntry)
            If lbyData Is Nothing Then Return Nothing
            Return FromXml(Of T)(lbyData)
        End Function

        Public Shared Sub WriteRecord(Of T)(psZipFile As String, psEntry As String, poRecord As T)
            WriteEntry(psZipFile, psEntry, ToXml(poRecord))
        End Sub

        Public Shared Function ToXml(Of T)(poObject As T) As Byte()
            Using loStream As New MemoryStream
                Dim loSerializer As New XmlSerializer(GetType(T))
                loSerializer.Serialize(loStream, poObject)
                Return loStream.ToArray
            End Using
        End Function

        Public Shared Function FromXml(Of T)(pbyData As Byte()) As T
            Using loStream As New MemoryStream(pbyData)
                Return DirectCast(New XmlSerializer(GetType(T)).Deserialize(loStream), T)
            End Using
        End Function

#End Region
#Region "Records and temporary files"

        ''' <summary>A query for the rows whose psColumn equals poValue.</summary>
        Public Shared Function QueryBy(psColumn As String, poValue As Object) As Query
            Dim loQuery As New Query
            loQuery.OrConditions.Add(New WhereCondition(psColumn, ConditionOperators.Equal, poValue))
            Return loQuery
        End Function

        ''' <summary>The record with the key poId; an unknown key throws, naming psWhat.</summary>
        Public Shared Function RecordById(Of T As Record)(poHandler As MSSQLDataHandler(Of T), poId As Guid, psWhat As String) As T
            Dim loRecord As T = poHandler.SelectObjects(QueryBy("ID", poId)).FirstOrDefault
            If loRecord Is Nothing Then Throw New ArgumentException(String.Format("{0} '{1}' wurde nicht gefunden", psWhat, poId))
            Return loRecord
        End Function

        ''' <summary>Deletes poRecord and answers it.</summary>
        Public Shared Function DeleteRecord(Of T As Record)(poHandler As MSSQLDataHandler(Of T), poRecord As T) As T
            poHandler.DeleteObjects(New List(Of T) From {poRecord})
            Return poRecord
        End Function

        ''' <summary>The record inside the container psZipFile at psEntry; a missing entry throws, naming psWhat.</summary>
        Public Shared Function RequiredRecord(Of T As Class)(psZipFile As String, psEntry As String, psWhat As String) As T
            Dim loRecord As T = ReadRecord(Of T)(psZipFile, psEntry)
            If loRecord Is Nothing Then Throw New ArgumentException(String.Format("{0} enthält keinen Eintrag '{1}'", psWhat, psEntry))
            Return loRecord
        End Function

        ''' <summary>Writes posted bytes to a new file TempFolder\&lt;guid&gt;.zip and answers its name; the caller deletes it.</summary>
        Public Shared Function SaveTempFile(pbyData As Byte()) As String
            If pbyData Is Nothing OrElse pbyData.Length = 0 Then Throw New ArgumentException("Es wurde keine Datei übermittelt")
            Dim lsFile As String = Path.Combine(Interchanger.TempFolder, Guid.NewGuid.ToString("N") & ".zip")
            File.WriteAllBytes(lsFile, pbyData)
            Return lsFile
        End Function

#End Region

    End Class

End Namespace
