Imports System.Threading.Tasks
Imports ServiceInterchanger.Interchangers.Files

Namespace Interchangers.Net.Complex

    ''' <summary>
    ''' The restart of the service, the same command that auditService.ServiceRestartHandler runs (it needs the
    ''' Windows service manager). It runs a moment after the answer has gone out, so the client still gets it.
    ''' </summary>
    Public NotInheritable Class ServiceRestart

        Public Const RESTART_FILENAME As String = "cmd.exe"
        Public Const RESTART_ARGUMENTS As String = "/C net stop dorvitecAuditService && net start dorvitecAuditService"

        ''' <summary>The folder of the program, where UpdateService unpacks and the licence file lies.</summary>
        Public Shared ProgramFolder As String = AppDomain.CurrentDomain.BaseDirectory

        Private Shared ReadOnly moLogger As NLog.Logger = NLog.LogManager.GetLogger("Application.ServiceRestart")

        Public Shared Sub RunAfterAnswer()
            Task.Delay(1000).ContinueWith(Sub(poTask) Run())
        End Sub

        Public Shared Sub Run()
            moLogger.Trace("Run.ENTER")
            Try
                Dim loProcess As New ProcessStartInfo(RESTART_FILENAME, RESTART_ARGUMENTS)
                loProcess.CreateNoWindow = True
                loProcess.LoadUserProfile = False
                loProcess.UseShellExecute = False
                loProcess.WindowStyle = ProcessWindowStyle.Hidden
                loProcess.ErrorDialog = False
                Diagnostics.Process.Start(loProcess)
                moLogger.Info("Run: Neustart des Dienstes angestoßen")
            Catch ex As Exception
                moLogger.Error(ex, "Run: Neustart des Dienstes fehlgeschlagen: {0}", ex.Message)
            End Try
        End Sub

    End Class

    ''' <summary>Restarts the service; answers True once the restart is on its way.</summary>
    Public Class RestartService
        Inherits Interchanger

        Public Sub New()
            RequestMethodType = MethodTypes.POST
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Info("Process: Neustart angefordert von '{0}'", QueryValue(poContext, "winuser"))
            ServiceRestart.RunAfterAnswer()
            Return True
        End Function

    End Class

    ''' <summary>
    ''' Stores the posted licence file in the program folder, where the service loads it, then restarts the service.
    ''' Answers the stored file's length.
    ''' </summary>
    Public Class ApplyNewServiceLicense
        Inherits Interchanger

        Public Const LICENSE_FILENAME As String = "auditService.lic"

        Public Sub New()
            RequestContentType = ContentTypes.BINARY
            RequestMethodType = MethodTypes.POST
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim lbyData As Byte() = ReadBytes(poContext)
            If lbyData.Length = 0 Then Throw New ArgumentException("Es wurde keine Lizenzdatei übermittelt")
            Dim lsFile As String = Path.Combine(ServiceRestart.ProgramFolder, LICENSE_FILENAME)
            File.WriteAllBytes(lsFile, lbyData)
            moLogger.Info("Process: neue Lizenzdatei '{0}' gespeichert", lsFile)
            ServiceRestart.RunAfterAnswer()
            moLogger.Trace("Process.EXIT")
            Return CLng(lbyData.Length)
        End Function

    End Class

    Public Class DeleteTempFile
        Inherits FolderFileInterchanger
        Public Sub New()
            MyBase.New(Function() TempFolder, FileJobs.Delete)
        End Sub
    End Class

    ''' <summary>The names of the files in the office templates folder.</summary>
    Public Class GetOfficeTemplateFilenames
        Inherits Interchanger

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            Dim loNames As New List(Of String)
            For Each lsFile As String In Directory.GetFiles(OfficeTemplatesFolder)
                loNames.Add(Path.GetFileName(lsFile))
            Next
            loNames.Sort(StringComparer.OrdinalIgnoreCase)
            Return loNames
        End Function

    End Class

End Namespace
