Namespace Interchangers.Html.Gets

    ''' <summary>
    ''' The service's own page (name, version, server time); the answer to a request without action.
    ''' </summary>
    Public Class DefaultWebsiteInterchanger
        Inherits Interchanger

#Region "Constructor"

        ''' <summary>
        ''' The page is answered as HTML to a GET.
        ''' </summary>
        Public Sub New()
            RequestContentType = ContentTypes.HTML
            ResponseContentType = ContentTypes.HTML
            RequestMethodType = MethodTypes.GET
        End Sub

#End Region
#Region "Protected Methods"

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            ' Assigning to Process sets the return value. The version comes from
            ' InitInterchangers; both values are HTML-encoded, and the time is the server's local
            ' time as day.month.year hours:minutes:seconds.
            Process = String.Format("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>dorvitec auditServer</title></head>" &
                                    "<body><h1>dorvitec auditServer</h1><p>Version: {0}</p><p>Serverzeit: {1}</p></body></html>",
                                    WebUtility.HtmlEncode(ServiceVersion), WebUtility.HtmlEncode(Now.ToString("dd.MM.yyyy HH:mm:ss")))
            moLogger.Trace("Process.EXIT")
        End Function

#End Region

    End Class

End Namespace
