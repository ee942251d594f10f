' Wraps an HttpListener that accepts requests on a background thread and hands each one to a
' caller-supplied delegate on the thread pool. The constructor checks the prefixes and the
' delegate. StartListen creates and starts the listener and then the accept thread. Shutdown stops
' the listener, which ends the accept loop.
Imports System.Collections.Generic
Imports System.Threading
Imports System.Net
Imports ServiceInterchanger.Interchangers
Imports NLog

Namespace Listeners
Public Class Listener
    Private moListenerThread As Thread = Nothing
    Private moListener As HttpListener

    Public Delegate Sub OnRequestMethod(poContext As HttpListenerContext)

    Private moResponseImplementation As OnRequestMethod

    Public Prefixes() As String

    Public Responses As Dictionary(Of String, Interchanger)

    Private moLogger As Logger = LogManager.GetLogger("Application.Listener")

    Public Sub New(poResponseImplementation As OnRequestMethod, ByVal ParamArray psPrefixes() As String)
        moLogger.Trace("New.ENTER")
        If Not HttpListener.IsSupported Then
            Throw New NotSupportedException("HTTP-Listener wird auf diesem Windows nicht unterstützt")
        End If

        ' URI prefixes are required, e.g. "http://localhost:8080/"
        If psPrefixes Is Nothing OrElse psPrefixes.Length = 0 Then
            moLogger.Error("Keine URI-Prefixe angegeben")
            Throw New ArgumentException("Keine URI-Prefixe angegeben!")
        End If

        Me.Prefixes = psPrefixes

        If poResponseImplementation Is Nothing Then
            moLogger.Error("Keine Response-Methode angegeben")
            Throw New ArgumentException("Keine Response-Methode angegeben!")
        End If

        moResponseImplementation = poResponseImplementation

        moLogger.Trace("New.EXIT")
    End Sub

    ''' <summary>
    ''' Thread-pool entry point; the state object is the context queued by StartListenerLoop, which
    ''' is why the cast to HttpListenerContext holds there.
    ''' </summary>
    Public Sub ResponseCallback(poContext As Object)
        moResponseImplementation.Invoke(DirectCast(poContext, HttpListenerContext))

    End Sub

    ''' <summary>
    ''' Blocks in GetContext once per request, so handling runs on pool threads and a slow handler
    ''' does not hold up accepting. When Shutdown stops the listener, the pending GetContext throws
    ''' HttpListenerException, which ends the loop without logging; other exceptions are logged.
    ''' </summary>
    Public Sub StartListenerLoop(poState As Object)
        Try
            While moListener.IsListening
                ThreadPool.QueueUserWorkItem(AddressOf ResponseCallback, moListener.GetContext())
            End While

        Catch ex As Exception
            If Not ex.GetType().Equals(GetType(HttpListenerException)) Then
                moLogger.Error(ex, ex.Message)
            End If
        End Try

    End Sub

    Public Sub StartListen()
        moLogger.Trace("StartListen.ENTER")

        moListener = New HttpListener()
        For Each sPrefix As String In Prefixes
            moListener.Prefixes.Add(sPrefix)
        Next

        ' Start has to come before the loop thread runs, because StartListenerLoop exits at once
        ' unless IsListening is true.
        moListener.Start()

        moListenerThread = New Threading.Thread(AddressOf StartListenerLoop)
        moListenerThread.Start()

        moLogger.Trace("StartListen.EXIT")
    End Sub

    Public Sub Shutdown()
        moLogger.Trace("Shutdown.ENTER")
        ' Stopping a running listener wakes the blocked accept loop. Close is reached only when
        ' the listener exists but is not listening.
        If moListener IsNot Nothing AndAlso moListener.IsListening Then
            moListener.Stop()
        Else
            If moListener IsNot Nothing Then
                moListener.Close()
            End If
        End If
        moListenerThread = Nothing
        moLogger.Trace("Shutdown.EXIT")
    End Sub

End Class
End Namespace
