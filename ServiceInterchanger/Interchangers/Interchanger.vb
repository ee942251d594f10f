Imports System.Threading
Imports System.Xml.Serialization
Imports ASCommon

Namespace Interchangers

    ''' <summary>
    ''' One action of the server. The server registers it under
    ''' RequestContentType_ResponseContentType_RequestMethodType_ActionKey and calls SendResponse for each request;
    ''' the action's work is Process, whose answer is written as the ResponseContentType says.
    ''' </summary>
    Public MustInherit Class Interchanger

#Region "Enums"

        ''' <summary>
        ''' The values that clients send as req= and resp=.
        ''' </summary>
        Public Enum ContentTypes
            XML
            TEXT
            HTML
            BINARY
        End Enum

        Public Enum MethodTypes
            [GET]
            POST
        End Enum

        Public Enum ClientTypes
            AuditSrv
        End Enum

#End Region
#Region "Shared Members"

        Public Shared ClientType As ClientTypes = ClientTypes.AuditSrv
        Public Shared ServiceVersion As String = ""
        Public Shared ServicePrefix As String = ""
        Public Shared Timeout As Integer = 90
        Public Shared DefaultWinUser As String = ""

        Public Shared PerformanceFactor As Double = 1
        Public Shared MSSQLConnectionString As String = ""
        Public Shared ResourcesFolder As String = ""
        Public Shared OfficeTemplatesFolder As String = ""
        Public Shared ArchivesFolder As String = ""
        Public Shared DatasetsFolder As String = ""
        Public Shared TempFolder As String = ""
        Public Shared TemplatesFolder As String = ""
        Public Shared AssessmentsFolder As String = ""
        Public Shared BackupsFolder As String = ""

        ''' <summary>
        ''' Sum of the RequestLoad of the busy-aware actions that run now.
        ''' </summary>
        Private Shared miCurrentLoad As Integer = 0
        Private Shared ReadOnly moLoadLock As New Object

#End Region
#Region "Attributes"

        Public ActionKey As String
        Public RequestContentType As ContentTypes = ContentTypes.XML
        Public ResponseContentType As ContentTypes = ContentTypes.XML
        Public RequestMethodType As MethodTypes = MethodTypes.GET
        Public CanThrowBusyInfo As Boolean = False
        Public RequestLoad As Integer = 0
        ''' <summary>
        ''' Seconds that a request of this action may take; the server keeps the largest.
        ''' </summary>
        Public RequestDuration As Double = 0

        Protected moLogger As NLog.Logger

#End Region
#Region "Constructor"

        Public Sub New()
            ActionKey = Me.GetType.Name
            moLogger = NLog.LogManager.GetLogger("Application." & ActionKey)
        End Sub

#End Region
#Region "Public Methods"

        Public Shared Sub InitInterchangers(peClientType As ClientTypes, psVersion As String, psPrefix As String, piTimeout As Integer, psWinUser As String)
            ClientType = peClientType
            ServiceVersion = psVersion
            ServicePrefix = psPrefix
            Timeout = piTimeout
            DefaultWinUser = psWinUser
        End Sub

        ''' <summary>
        ''' Does the action's work and writes its answer with status 200. Exceptions go up to the server, which answers 500.
        ''' </summary>
        Public Sub SendResponse(poContext As HttpListenerContext, pdMaxRequestDuration As Double)
            Dim loWatch As Stopwatch = Stopwatch.StartNew
            If ConfigSettings.ActivateMethodTrace Then moLogger.Info("{0}.ENTER", ActionKey)
            If CanThrowBusyInfo Then EnterLoad(pdMaxRequestDuration)
            Try
                WriteAnswer(poContext, Process(poContext))
            Finally
                If CanThrowBusyInfo Then LeaveLoad()
                If ConfigSettings.ActivateMethodTrace Then moLogger.Info("{0}.EXIT ({1} ms)", ActionKey, loWatch.ElapsedMilliseconds)
            End Try
        End Sub

#End Region
#Region "Protected Methods"

        ''' <summary>
        ''' The action's work. The answer is an object for XmlSerializer (XML), a String (TEXT, HTML) or a Byte() (BINARY).
        ''' </summary>
        Protected MustOverride Function Process(poContext As HttpListenerContext) As Object

        ''' <summary>
        ''' A value of the query string; an empty one throws when pbRequired is set.
        ''' </summary>
        Protected Shared Function QueryValue(poContext As HttpListenerContext, psName As String, Optional pbRequired As Boolean = False) As String
            Dim lsValue As String = Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query).Item(psName)
            If pbRequired AndAlso String.IsNullOrEmpty(lsValue) Then
                Throw New ArgumentException(String.Format("Parameter '{0}' fehlt", psName))
            End If
            Return lsValue
        End Function

        Protected Shared Function WinUser(poContext As HttpListenerContext) As String
            Return QueryValue(poContext, "winuser", True)
        End Function

        Protected Shared Function ReadXml(Of T)(poContext As HttpListenerContext) As T
            Return DirectCast(New XmlSerializer(GetType(T)).Deserialize(poContext.Request.InputStream), T)
        End Function

        Protected Shared Function ReadBytes(poContext As HttpListenerContext) As Byte()
            Using loStream As New MemoryStream
                poContext.Request.InputStream.CopyTo(loStream)
                Return loStream.ToArray
            End Using
        End Function

        ''' <summary>
        ''' Runs pfWork with a data handler of T in one transaction: committed when it returns, rolled back when it throws.
        ''' </summary>
        Protected Shared Function UseData(Of T As Record, TResult)(pfWork As Func(Of MSSQLDataHandler(Of T), TResult)) As TResult
            Return DataTransaction.Run(Of T, TResult)(MSSQLConnectionString, pfWork)
        End Function

        ''' <summary>
        ''' A data handler of T that works in the connection and transaction of poHandler.
        ''' </summary>
        Protected Shared Function JoinData(Of T As Record)(poHandler As Object) As MSSQLDataHandler(Of T)
            Return DataTransaction.Join(Of T)(MSSQLConnectionString, poHandler)
        End Function

#End Region
#Region "Private Methods"

        ''' <summary>
        ''' Waits until the shared load leaves room for this action's RequestLoad (100 x PerformanceFactor in all);
        ''' after pdMaxRequestDuration * 4 seconds without room the server answers busy.
        ''' </summary>
        Private Sub EnterLoad(pdMaxRequestDuration As Double)
            Dim ldDeadline As DateTime = Now.AddSeconds(pdMaxRequestDuration * 4)
            SyncLock moLoadLock
                While miCurrentLoad + RequestLoad > 100 * PerformanceFactor
                    Dim ldWait As Double = (ldDeadline - Now).TotalMilliseconds
                    If ldWait <= 0 Then
                        Throw New Exception(String.Format("INF_Der Server ist ausgelastet ({0}), bitte später erneut versuchen.", ActionKey))
                    End If
                    Monitor.Wait(moLoadLock, CInt(Math.Min(ldWait, Integer.MaxValue)))
                End While
                miCurrentLoad += RequestLoad
            End SyncLock
        End Sub

        Private Sub LeaveLoad()
            SyncLock moLoadLock
                miCurrentLoad -= RequestLoad
                Monitor.PulseAll(moLoadLock)
            End SyncLock
        End Sub

        Private Sub WriteAnswer(poContext As HttpListenerContext, poAnswer As Object)
            Dim lbyData As Byte()
            Dim lsContentType As String
            Select Case ResponseContentType
                Case ContentTypes.XML
                    Using loStream As New MemoryStream
                        Dim loSerializer As New XmlSerializer(poAnswer.GetType)
                        loSerializer.Serialize(loStream, poAnswer)
                        lbyData = loStream.ToArray
                    End Using
                    lsContentType = "text/xml; charset=utf-8"
                Case ContentTypes.BINARY
                    lbyData = DirectCast(poAnswer, Byte())
                    lsContentType = "application/octet-stream"
                Case ContentTypes.HTML
                    lbyData = Text.Encoding.UTF8.GetBytes(CStr(poAnswer))
                    lsContentType = "text/html; charset=utf-8"
                Case Else
                    lbyData = Text.Encoding.UTF8.GetBytes(CStr(poAnswer))
                    lsContentType = "text/plain; charset=utf-8"
            End Select
            With poContext.Response
                .StatusCode = 200
                .ContentType = lsContentType
                .ContentLength64 = lbyData.Length
                .OutputStream.Write(lbyData, 0, lbyData.Length)
                .Close()
            End With
        End Sub

#End Region

    End Class

End Namespace
