Imports ServiceInterchanger.Interchangers.Net.Complex

Namespace Interchangers.Files.Gets

    ''' <summary>
    ''' The log folder zipped. The files are copied first (NLog keeps the current one open for writing).
    ''' </summary>
    Public Class ReceiveZippedLogFiles
        Inherits Interchanger

        ''' <summary>
        ''' The answer is binary, so WriteAnswer casts Process's result to Byte() and sends it as
        ''' application/octet-stream, while the request stays a GET.
        ''' </summary>
        Public Sub New()
            ResponseContentType = ContentTypes.BINARY
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            ' Each request gets its own copy folder, named with a GUID of 32 hex digits and no
            ' hyphens, so parallel downloads never share files and CreateNew below cannot meet a
            ' leftover copy.
            Dim lsCopy As String = Path.Combine(TempFolder, "logs_" & Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(lsCopy)
            Try
                ' LogFolder throws when NLog has no file target, and GetFiles lists only the
                ' folder's top level, so subfolders are not zipped.
                For Each lsFile As String In Directory.GetFiles(LogFiles.LogFolder)
                    ' FileShare.ReadWrite Or FileShare.Delete lets this open a file that NLog
                    ' still holds open for writing, and the copy takes what was written up to that
                    ' moment.
                    Using loIn As New FileStream(lsFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete),
                          loOut As New FileStream(Path.Combine(lsCopy, Path.GetFileName(lsFile)), FileMode.CreateNew)
                        loIn.CopyTo(loOut)
                    End Using
                Next
                Using loStream As New MemoryStream
                    ' The zip is built into the memory stream, and ToArray is taken before Using
                    ' disposes it.
                    dorvitec.SharpZip.GetZippedMemoryStream(lsCopy, loStream, dorvitec.SharpZip.CreateOutputStream(loStream, "", False))
                    Return loStream.ToArray
                End Using
            Finally
                ' The copy folder is removed recursively whether zipping succeeded or threw, so
                ' nothing stays behind in TempFolder.
                Directory.Delete(lsCopy, True)
                moLogger.Trace("Process.EXIT")
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Answers the lowest level that NLog's rules log; with a query value "level" (Trace … Fatal, Off) the rules
    ''' log from that level on first.
    ''' </summary>
    Public Class GetSetNLogDebugLevel
        Inherits Interchanger

        ''' <summary>
        ''' The level name is answered as text/plain in UTF-8.
        ''' </summary>
        Public Sub New()
            ResponseContentType = ContentTypes.TEXT
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loConfig As NLog.Config.LoggingConfiguration = NLog.LogManager.Configuration
            If loConfig Is Nothing Then Throw New InvalidOperationException("NLog ist nicht konfiguriert")
            ' Without "level" the action only reads; nothing is changed.
            Dim lsLevel As String = QueryValue(poContext, "level")
            If Not String.IsNullOrEmpty(lsLevel) Then
                Dim loLevel As NLog.LogLevel = NLog.LogLevel.FromString(lsLevel)
                For Each loRule As NLog.Config.LoggingRule In loConfig.LoggingRules
                    ' "Off" disables Trace through Fatal on every rule; any other level enables
                    ' that level through Fatal, so "Warn" gives Warn, Error and Fatal.
                    If loLevel = NLog.LogLevel.Off Then
                        loRule.DisableLoggingForLevels(NLog.LogLevel.Trace, NLog.LogLevel.Fatal)
                    Else
                        loRule.SetLoggingLevels(loLevel, NLog.LogLevel.Fatal)
                    End If
                Next
                ' Loggers that already exist keep their old levels until they are reconfigured
                ' from the changed rules.
                NLog.LogManager.ReconfigExistingLoggers()
                moLogger.Info("Process: NLog-Level auf '{0}' gesetzt", loLevel)
            End If
            ' The search starts at Off, the highest level, so any enabled level lowers it; with
            ' Info..Fatal on one rule and Warn..Fatal on another the answer is "Info", and with
            ' nothing enabled it stays "Off".
            Dim loMin As NLog.LogLevel = NLog.LogLevel.Off
            For Each loRule As NLog.Config.LoggingRule In loConfig.LoggingRules
                For Each loEnabled As NLog.LogLevel In loRule.Levels
                    If loEnabled < loMin Then loMin = loEnabled
                Next
            Next
            moLogger.Trace("Process.EXIT")
            Return loMin.Name
        End Function

    End Class

    ''' <summary>
    ''' The folder is read through a lambda each time a request comes in, so ResourcesFolder counts
    ''' as it is then, not as it was at construction.
    ''' </summary>
    Public Class DownloadResource
        Inherits FolderFileInterchanger
        Public Sub New()
            MyBase.New(Function() ResourcesFolder, FileJobs.Download)
        End Sub
    End Class

    ''' <summary>
    ''' Downloads "filename" from OfficeTemplatesFolder.
    ''' </summary>
    Public Class DownloadOfficeTemplate
        Inherits FolderFileInterchanger
        Public Sub New()
            MyBase.New(Function() OfficeTemplatesFolder, FileJobs.Download)
        End Sub
    End Class

    ''' <summary>
    ''' Answers True or False, serialized as XML, for "filename" in OfficeTemplatesFolder.
    ''' </summary>
    Public Class OfficeTemplateExists
        Inherits FolderFileInterchanger
        Public Sub New()
            MyBase.New(Function() OfficeTemplatesFolder, FileJobs.Exists)
        End Sub
    End Class

End Namespace
