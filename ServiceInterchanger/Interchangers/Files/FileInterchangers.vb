Imports ServiceInterchanger.Interchangers.Net.Complex

Namespace Interchangers.Files

    ''' <summary>
    ''' Download, upload, existence check or deletion of one file (query value "filename") in one folder of the server.
    ''' A class of this kind only names its folder and its job.
    ''' </summary>
    Public MustInherit Class FolderFileInterchanger
        Inherits Interchanger

        Public Enum FileJobs
            Download
            Upload
            Exists
            Delete
        End Enum

        Private ReadOnly mfFolder As Func(Of String)
        Private ReadOnly meJob As FileJobs

        Protected Sub New(pfFolder As Func(Of String), peJob As FileJobs)
            mfFolder = pfFolder
            meJob = peJob
            Select Case peJob
                Case FileJobs.Download
                    ResponseContentType = ContentTypes.BINARY
                Case FileJobs.Upload
                    RequestContentType = ContentTypes.BINARY
                    RequestMethodType = MethodTypes.POST
                Case FileJobs.Delete
                    RequestMethodType = MethodTypes.POST
            End Select
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim lsFile As String = AssessmentContainer.SafeFile(mfFolder(), QueryValue(poContext, "filename", True))
            Select Case meJob
                Case FileJobs.Download
                    Return ReadExistingFile(lsFile)
                Case FileJobs.Upload
                    Dim lbyData As Byte() = ReadBytes(poContext)
                    File.WriteAllBytes(lsFile, lbyData)
                    moLogger.Debug("Process: '{0}' gespeichert ({1} Bytes)", lsFile, lbyData.Length)
                    Return CLng(lbyData.Length)
                Case FileJobs.Exists
                    Return File.Exists(lsFile)
                Case Else
                    Dim lbExists As Boolean = File.Exists(lsFile)
                    If lbExists Then File.Delete(lsFile)
                    Return lbExists
            End Select
        End Function

        ''' <summary>The bytes of a file; a missing file throws with its name (not its folder).</summary>
        Public Shared Function ReadExistingFile(psFile As String) As Byte()
            If Not File.Exists(psFile) Then
                Throw New FileNotFoundException(String.Format("Die Datei '{0}' wurde nicht gefunden", Path.GetFileName(psFile)))
            End If
            Return File.ReadAllBytes(psFile)
        End Function

    End Class

    ''' <summary>
    ''' The log files of the program. Their folder is the one that NLog's configuration writes to: the folder of the
    ''' first file target (also inside a wrapper) of NLog.config; every file in that folder counts as a log file.
    ''' </summary>
    Public NotInheritable Class LogFiles

        Public Shared Function LogFolder() As String
            Dim lsFiles As List(Of String) = CurrentLogFiles()
            If lsFiles.Count = 0 Then
                Throw New InvalidOperationException("Die NLog-Konfiguration enthält kein Dateiziel")
            End If
            Return Path.GetDirectoryName(lsFiles(0))
        End Function

        ''' <summary>The files that NLog's file targets write to now (full paths).</summary>
        Public Shared Function CurrentLogFiles() As List(Of String)
            Dim loFiles As New List(Of String)
            Dim loConfig As NLog.Config.LoggingConfiguration = NLog.LogManager.Configuration
            If loConfig Is Nothing Then Return loFiles
            For Each loTarget As NLog.Targets.Target In loConfig.AllTargets
                While TypeOf loTarget Is NLog.Targets.Wrappers.WrapperTargetBase
                    loTarget = DirectCast(loTarget, NLog.Targets.Wrappers.WrapperTargetBase).WrappedTarget
                End While
                If TypeOf loTarget Is NLog.Targets.FileTarget Then
                    Dim lsFile As String = DirectCast(loTarget, NLog.Targets.FileTarget).FileName.Render(NLog.LogEventInfo.CreateNullEvent)
                    loFiles.Add(Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, lsFile)))
                End If
            Next
            Return loFiles
        End Function

    End Class

End Namespace
