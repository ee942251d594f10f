Imports ServiceInterchanger.Interchangers.Net.Complex

Namespace Interchangers.Files.Posts

    ''' <summary>
    ''' Deletes the log files; the files that NLog writes to now stay. Answers how many were deleted.
    ''' </summary>
    Public Class DeleteLogFiles
        Inherits Interchanger

        ''' <summary>
        ''' Only POST is accepted, because files are deleted; the count is answered as XML.
        ''' </summary>
        Public Sub New()
            RequestMethodType = MethodTypes.POST
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            ' The files NLog writes to now are compared as full paths and case-insensitively, so
            ' the current file is kept even when its case differs; with app.log (current) and
            ' app.1.log in the folder, only app.1.log is deleted and 1 is answered.
            Dim loCurrent As List(Of String) = LogFiles.CurrentLogFiles
            Dim liCount As Integer = 0
            ' LogFolder throws when NLog has no file target, and only top-level files are
            ' considered.
            For Each lsFile As String In Directory.GetFiles(LogFiles.LogFolder)
                If Not loCurrent.Contains(Path.GetFullPath(lsFile), StringComparer.OrdinalIgnoreCase) Then
                    File.Delete(lsFile)
                    liCount += 1
                End If
            Next
            moLogger.Trace("Process.EXIT")
            Return liCount
        End Function

    End Class

    ''' <summary>
    ''' Unpacks the posted program package (a zip) into the program folder, then restarts the service.
    ''' Answers the number of files unpacked.
    ''' </summary>
    Public Class UpdateService
        Inherits Interchanger

        ''' <summary>
        ''' The zip package comes as the binary POST body.
        ''' </summary>
        Public Sub New()
            RequestContentType = ContentTypes.BINARY
            RequestMethodType = MethodTypes.POST
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            ' SaveTempFile throws on an empty body; the package's temporary file is deleted in
            ' Finally however the update ends.
            Dim lsPackage As String = AssessmentContainer.SaveTempFile(ReadBytes(poContext))
            Try
                Dim liCount As Integer
                ' Only file entries are counted, not folder entries, and the zip is closed again
                ' before Unzip opens the same file.
                Using loZip As ICSharpCode.SharpZipLib.Zip.ZipFile = dorvitec.SharpZip.LoadFile(lsPackage)
                    For Each loEntry As ICSharpCode.SharpZipLib.Zip.ZipEntry In loZip
                        If loEntry.IsFile Then liCount += 1
                    Next
                End Using
                ' A package without files is refused before anything is written into the program
                ' folder.
                If liCount = 0 Then Throw New ArgumentException("Das Programmpaket enthält keine Dateien")
                dorvitec.SharpZip.Unzip(lsPackage, ServiceRestart.ProgramFolder)
                moLogger.Info("Process: {0} Dateien nach '{1}' entpackt", liCount, ServiceRestart.ProgramFolder)
                ' The restart is arranged only after the unzip has returned, so a failing unzip
                ' throws first and no restart follows.
                ServiceRestart.RunAfterAnswer()
                Return liCount
            Finally
                File.Delete(lsPackage)
                moLogger.Trace("Process.EXIT")
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Writes the body to "filename" in ResourcesFolder and answers its length.
    ''' </summary>
    Public Class UploadResource
        Inherits FolderFileInterchanger
        Public Sub New()
            MyBase.New(Function() ResourcesFolder, FileJobs.Upload)
        End Sub
    End Class

    Public Class UploadOfficeTemplate
        Inherits FolderFileInterchanger
        Public Sub New()
            MyBase.New(Function() OfficeTemplatesFolder, FileJobs.Upload)
        End Sub
    End Class

    ''' <summary>
    ''' Deletes "filename" in OfficeTemplatesFolder and answers whether it existed.
    ''' </summary>
    Public Class DeleteOfficeTemplate
        Inherits FolderFileInterchanger
        Public Sub New()
            MyBase.New(Function() OfficeTemplatesFolder, FileJobs.Delete)
        End Sub
    End Class

    ''' <summary>
    ''' A working copy of "winuser" (posted) into the history of the assessment "id". Answers the history file's name.
    ''' </summary>
    Public Class UploadHistoryWC
        Inherits Interchanger

        Public Sub New()
            RequestContentType = ContentTypes.BINARY
            RequestMethodType = MethodTypes.POST
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            ' Guid.Parse throws on a malformed id, and a missing id throws inside QueryValue.
            Dim loId As Guid = Guid.Parse(QueryValue(poContext, "id", True))
            ' Its result is not used; the call only makes a missing container throw before any
            ' history file is written.
            AssessmentContainer.ExistingContainer(loId)
            Dim lsFile As String = AssessmentContainer.NewHistoryFile(loId, WinUser(poContext))
            ' The history folder does not exist before the first upload.
            Directory.CreateDirectory(Path.GetDirectoryName(lsFile))
            ' The body is read only after id and name have passed, and an empty body writes an
            ' empty file.
            File.WriteAllBytes(lsFile, ReadBytes(poContext))
            moLogger.Trace("Process.EXIT")
            Return Path.GetFileName(lsFile)
        End Function

    End Class

    ''' <summary>
    ''' An additional file ("filename", posted) of the archive of the assessment "id". Answers its length.
    ''' </summary>
    Public Class UploadArchiveFile
        Inherits Interchanger

        Public Sub New()
            RequestContentType = ContentTypes.BINARY
            RequestMethodType = MethodTypes.POST
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loId As Guid = Guid.Parse(QueryValue(poContext, "id", True))
            ' Additional files are accepted only for an assessment whose archive container exists.
            AssessmentContainer.ExistingArchive(loId)
            ' SafeFile refuses names with folder parts, so the file always lands directly in
            ' ArchiveFolder(id).
            Dim lsFile As String = AssessmentContainer.SafeFile(AssessmentContainer.ArchiveFolder(loId), QueryValue(poContext, "filename", True))
            Dim lbyData As Byte() = ReadBytes(poContext)
            ' The folder of additional files is created with the first of them.
            Directory.CreateDirectory(Path.GetDirectoryName(lsFile))
            File.WriteAllBytes(lsFile, lbyData)
            moLogger.Trace("Process.EXIT")
            ' The length is answered as Long and serialized as XML.
            Return CLng(lbyData.Length)
        End Function

    End Class

End Namespace
