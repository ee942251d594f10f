Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Xml.Serialization
Imports auditDAL.Handlers
Imports auditServer.Servers
Imports Xunit

''' <summary>
''' Test host of the auditSrv tests: the SQL Server stand-in with auditDAO's schema and one auditSrv on a temp
''' data folder and a free loopback prefix, listening. The actions share the Interchanger's Shared settings, so
''' a test class that uses it joins the collection: &lt;Collection("auditSrv")&gt; and takes an AuditSrvHost in New.
''' </summary>
Public Class AuditSrvHost
    Implements IDisposable

    ''' <summary>A server's answer: status, status description (the error text of a 500) and body.</summary>
    Public Class Answer
        Public Status As Integer
        Public Description As String
        Public Body As Byte()

        Public ReadOnly Property Text As String
            Get
                Return System.Text.Encoding.UTF8.GetString(Body)
            End Get
        End Property

        Public Function Xml(Of T)() As T
            Assert.True(Status = 200, String.Format("{0} {1}", Status, Description))
            Using loStream As New MemoryStream(Body)
                Return DirectCast(New XmlSerializer(GetType(T)).Deserialize(loStream), T)
            End Using
        End Function
    End Class

    Public ReadOnly Database As New SqlServerStandIn
    Public ReadOnly DataFolder As String = Path.Combine(Path.GetTempPath, "auditSrvTests-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Prefix As String = String.Format("http://127.0.0.1:{0}/auditService/", FreePort())
    Public ReadOnly Server As TestSrv

    ''' <summary>auditSrv whose MaxRequestDuration a test may shorten (the busy rule waits 4 x that long).</summary>
    Public Class TestSrv
        Inherits auditSrv

        Public Sub New(psRootPath As String, psConnectionString As String, psPrefix As String)
            MyBase.New(psRootPath, psConnectionString, {psPrefix}, 1)
        End Sub

        Public Property RequestDurationLimit As Double
            Get
                Return MaxRequestDuration
            End Get
            Set(pdValue As Double)
                MaxRequestDuration = pdValue
            End Set
        End Property
    End Class

    Public Sub New()
        Server = New TestSrv(DataFolder, Database.ConnectionString, Prefix)
        Server.StartListen()
    End Sub

    Public Shared Function FreePort() As Integer
        Dim loListener As New TcpListener(IPAddress.Loopback, 0)
        loListener.Start()
        FreePort = CType(loListener.LocalEndpoint, IPEndPoint).Port
        loListener.Stop()
    End Function

    Public Shared Function ToXml(poObject As Object) As Byte()
        Using loStream As New MemoryStream
            Dim loSerializer As New XmlSerializer(poObject.GetType)
            loSerializer.Serialize(loStream, poObject)
            Return loStream.ToArray
        End Using
    End Function

    ''' <summary>Inserts records straight through the data handler (e.g. Users, which no action creates).</summary>
    Public Sub Insert(Of T As auditDAO.Records.Record)(ParamArray poRecords() As T)
        Dim loHandler As New MSSQLDataHandler(Of T)(Database.ConnectionString)
        loHandler.BeginTransaction()
        loHandler.InsertObjects(poRecords)
        loHandler.CommitTransaction()
    End Sub

    ''' <summary>
    ''' Sends a request: GET when pbyBody is Nothing, else POST with that body. psAction or psWinUser Nothing leaves
    ''' the value out; psQuery adds "&amp;name=value" parts.
    ''' </summary>
    Public Function Send(psAction As String, Optional pbyBody As Byte() = Nothing, Optional psWinUser As String = "tester",
                         Optional psReq As String = "XML", Optional psResp As String = "XML", Optional psQuery As String = "") As Answer
        Dim lsUrl As String = Prefix & "?req=" & psReq & "&resp=" & psResp & psQuery
        If psAction IsNot Nothing Then lsUrl &= "&action=" & Uri.EscapeDataString(psAction)
        If psWinUser IsNot Nothing Then lsUrl &= "&winuser=" & Uri.EscapeDataString(psWinUser)
        Dim loRequest As HttpWebRequest = WebRequest.Create(lsUrl)
        loRequest.KeepAlive = False
        loRequest.Timeout = 120000
        If pbyBody IsNot Nothing Then
            loRequest.Method = "POST"
            loRequest.ContentLength = pbyBody.Length
            Using loStream As Stream = loRequest.GetRequestStream
                loStream.Write(pbyBody, 0, pbyBody.Length)
            End Using
        End If
        Dim loResponse As HttpWebResponse
        Try
            loResponse = loRequest.GetResponse
        Catch ex As WebException When ex.Response IsNot Nothing
            loResponse = ex.Response
        End Try
        Using loResponse
            Using loStream As New MemoryStream
                loResponse.GetResponseStream.CopyTo(loStream)
                Return New Answer With {.Status = loResponse.StatusCode, .Description = WebUtility.HtmlDecode(loResponse.StatusDescription), .Body = loStream.ToArray}
            End Using
        End Using
    End Function

    ''' <summary>An XML action: posts poBody as XML (GET when Nothing) and reads the answer as T.</summary>
    Public Function SendXml(Of T)(psAction As String, Optional poBody As Object = Nothing, Optional psWinUser As String = "tester") As T
        Return Send(psAction, If(poBody Is Nothing, Nothing, ToXml(poBody)), psWinUser).Xml(Of T)()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.StopListen()
        Database.Dispose()
        Directory.Delete(DataFolder, True)
    End Sub

End Class

<CollectionDefinition("auditSrv")>
Public Class AuditSrvCollection
    Implements ICollectionFixture(Of AuditSrvHost)
End Class
