Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Test helper: starts the SQL Server stand-in (stubs/MSSQLServer) on a free loopback port with a temp
''' SQLite file, applies auditDAO's schema, gives the connection string; Dispose stops it and deletes the file.
''' Use as xunit class fixture: Implements IClassFixture(Of SqlServerStandIn).
''' </summary>
Public Class SqlServerStandIn
    Implements IDisposable

    Public ReadOnly ConnectionString As String
    Private ReadOnly moProcess As Process
    Private ReadOnly msDbFile As String

    Public Sub New()
        Dim loPortFinder As New TcpListener(IPAddress.Loopback, 0)
        loPortFinder.Start()
        Dim liPort As Integer = CType(loPortFinder.LocalEndpoint, IPEndPoint).Port
        loPortFinder.Stop()
        msDbFile = Path.GetTempFileName()
        moProcess = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}""", FindExe(), liPort, msDbFile)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim lsLine As String = moProcess.StandardOutput.ReadLine()
        Do Until lsLine Is Nothing OrElse lsLine.Contains("listening on")
            lsLine = moProcess.StandardOutput.ReadLine()
        Loop
        If lsLine Is Nothing Then Throw New Exception("SQL Server stand-in did not start")
        Threading.Tasks.Task.Run(Function() moProcess.StandardOutput.ReadToEnd()) 'keeps its output from filling the pipe
        ConnectionString = String.Format("Data Source=127.0.0.1,{0};Initial Catalog=auditDB;User ID=sa;Password=x;Connect Timeout=10", liPort)
        Execute(auditDAO.Schema.Script())
    End Sub

    ''' <summary>Runs a statement outside the data handler; answers the first column of the first row.</summary>
    Public Function Execute(psSql As String, ParamArray poParameters() As SqlParameter) As Object
        Using loConnection As New SqlConnection(ConnectionString)
            loConnection.Open()
            Using loCommand As New SqlCommand(psSql, loConnection)
                loCommand.Parameters.AddRange(poParameters)
                Return loCommand.ExecuteScalar()
            End Using
        End Using
    End Function

    Private Shared Function FindExe() As String
        Dim loDir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until loDir Is Nothing OrElse Directory.Exists(Path.Combine(loDir.FullName, "stubs", "MSSQLServer"))
            loDir = loDir.Parent
        Loop
        If loDir Is Nothing Then Throw New FileNotFoundException("stubs/MSSQLServer not found above " & AppDomain.CurrentDomain.BaseDirectory)
        Return Path.Combine(loDir.FullName, "stubs", "MSSQLServer", "bin", "Release", "net48", "MSSQLServer.exe")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not moProcess.HasExited Then moProcess.Kill()
        moProcess.WaitForExit()
        File.Delete(msDbFile)
    End Sub

End Class
