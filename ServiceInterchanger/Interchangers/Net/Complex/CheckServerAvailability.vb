Namespace Interchangers.Net.Complex

    ''' <summary>
    ''' The answer of CheckServerAvailability.
    ''' </summary>
    Public Class ServerAvailability
        Public ServerTime As DateTime
        Public Version As String
    End Class

    ''' <summary>
    ''' GET: tells a client that the server answers, with its time and version.
    ''' </summary>
    Public Class CheckServerAvailability
        Inherits Interchanger

#Region "Constructor"

        Public Sub New()
            RequestContentType = ContentTypes.XML
            ResponseContentType = ContentTypes.XML
            RequestMethodType = MethodTypes.GET
        End Sub

#End Region
#Region "Protected Methods"

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Process = New ServerAvailability With {.ServerTime = Now, .Version = ServiceVersion}
            moLogger.Trace("Process.EXIT")
        End Function

#End Region

    End Class

End Namespace
