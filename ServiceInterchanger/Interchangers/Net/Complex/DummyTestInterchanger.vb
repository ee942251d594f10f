Namespace Interchangers.Net.Complex

    ''' <summary>
    ''' POST: answers the posted text unchanged (a client's test of the connection).
    ''' </summary>
    Public Class DummyTestInterchanger
        Inherits Interchanger

#Region "Constructor"

        ''' <summary>
        ''' Both the posted body and the answer are plain text, so the client gets back exactly the
        ''' text it sent.
        ''' </summary>
        Public Sub New()
            RequestContentType = ContentTypes.TEXT
            ResponseContentType = ContentTypes.TEXT
            RequestMethodType = MethodTypes.POST
        End Sub

#End Region
#Region "Protected Methods"

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            ' The body is decoded as UTF-8 whatever charset the request declares; invalid byte
            ' sequences become replacement characters rather than an error.
            Process = Text.Encoding.UTF8.GetString(ReadBytes(poContext))
            moLogger.Trace("Process.EXIT")
        End Function

#End Region

    End Class

End Namespace
