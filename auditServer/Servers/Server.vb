Imports auditServer.Listeners
Imports ServiceInterchanger
Imports ServiceInterchanger.Interchangers
Imports ServiceInterchanger.Interchangers.Net.Complex

Namespace Servers
	Public MustInherit Class Server

#Region "Attributes"

		Protected MaxRequestDuration As Double = Nothing
		Protected MaxClSrvTimeDiff As Integer = Nothing

		Protected DefaultAction As Interchanger = Nothing

		Protected moResponses As New Generic.Dictionary(Of String, Interchanger)

		Protected moListener As Listener


		Protected MustOverride ReadOnly Property moLogger As NLog.Logger

#End Region

		''' <summary>
		''' Register the Interchangers-methods that are possibly called externally
		''' </summary>
		''' <param name="poInterchanger"></param>
		''' <remarks></remarks>
		Public Sub RegisterInterchanger(poInterchanger As Interchanger)
			Dim sKey As String
			With poInterchanger
				If (.CanThrowBusyInfo) Then
					moLogger.Trace("RegisterInterchanger.{0}: RequestLoad '{1}' RequestDuration '{2}' ", .GetType.ToString, .RequestLoad.ToString, .RequestDuration.ToString)
				Else
					moLogger.Trace("RegisterInterchanger.{0}", .GetType.ToString)
				End If
			End With
			' Builds the lookup key in the same form that CreateResponse rebuilds from the
			' request, with every part upper-cased, so matching ignores case. For example, request
			' type "a", response type "b", method POST and action "x" give "A_B_POST_X".
			sKey = poInterchanger.RequestContentType.ToString.ToUpper & "_" & poInterchanger.ResponseContentType.ToString.ToUpper & "_" & poInterchanger.RequestMethodType.ToString.ToUpper & "_" & poInterchanger.ActionKey.ToUpper
			' Registering a key a second time replaces the earlier handler, so the last
			' registration wins. Removing the key first keeps Dictionary.Add from throwing on a
			' duplicate key.
			If moResponses.ContainsKey(sKey) Then
				moResponses.Remove(sKey)
			End If

			' Keeps MaxRequestDuration at the largest RequestDuration seen so far. A handler that
			' is later replaced still leaves its duration in the maximum.
			If (MaxRequestDuration < poInterchanger.RequestDuration) Then
				MaxRequestDuration = poInterchanger.RequestDuration
			End If
			moResponses.Add(sKey, poInterchanger)
		End Sub

		''' <summary>
		''' Create the Listener-Object that works the current HttpRequests. To do this, central exception-handling is added.
		''' </summary>
		''' <param name="poContext"></param>
		''' <remarks></remarks>
		Private Sub CreateResponse(poContext As System.Net.HttpListenerContext)
			Dim oInterchanger As Interchanger = Nothing
			Dim oEvent As New Threading.ManualResetEvent(False)

			' Request callback given to the listener. It reads the query string, picks a handler
			' and lets it write the response. Any exception on the way is turned into a 500 reply
			' in the Catch block below.
			Try
				Dim oParams As Collections.Specialized.NameValueCollection
				Dim sActionKey As String
				Dim sFullKey As String
				Dim sReqContentType As String
				Dim sRespContentType As String

				' The action and winuser values come from this parsed query. The "req" and "resp"
				' values are read further down from Request.QueryString instead.
				oParams = Web.HttpUtility.ParseQueryString(poContext.Request.Url.Query)

				sActionKey = Web.HttpUtility.UrlDecode(oParams.Item("action"), System.Text.Encoding.UTF8)
				' When the "action" parameter is absent, UrlDecode yields Nothing, and VB's = ""
				' comparison treats Nothing as empty, so such requests also come here.
				If (sActionKey = "") Then
					moLogger.Debug("CreateResponse: Actionkey is empty")
					If (DefaultAction Is Nothing) Then
						Throw New Exception("No default-command registered")
					End If

					DefaultAction.SendResponse(poContext, MaxRequestDuration)
				Else
					sActionKey = sActionKey.Trim

					' Connectivity probe: it answers 200 with an empty body and needs neither a
					' winuser nor a registered handler. The match is case-sensitive and is done
					' after trimming.
					If (sActionKey = "proxytest") Then
						With poContext.Response
							.StatusCode = 200
							.KeepAlive = False
							.Close()
						End With
					Else
						' Every other action needs a non-empty winuser parameter. The value is
						' pushed into the NLog scope so that later log lines of this request carry
						' it as "WinUser".
						Dim sWinUser As String = Web.HttpUtility.UrlDecode(oParams.Item("winuser"), System.Text.Encoding.UTF8)
						If (String.IsNullOrEmpty(sWinUser)) Then
							Throw New Exception("No WinLogIn provided")
						End If

						NLog.ScopeContext.PushProperty(Of String)("WinUser", sWinUser)

						sReqContentType = poContext.Request.QueryString.Item("req")
						' A missing "req" parameter comes back as Nothing, which also compares
						' equal to "" here.
						If (sReqContentType = "") Then
							Throw New Exception("No Request-Content-Type provided")
						End If

						sRespContentType = poContext.Request.QueryString.Item("resp")
						If (sRespContentType = "") Then
							Throw New Exception("No Response-Content-Type provided")
						End If

						' Must stay in step with the key format in RegisterInterchanger. Because
						' the HTTP method is part of the key, a handler registered for GET does
						' not answer a POST with the same action.
						sFullKey = sReqContentType.ToUpper & "_" & sRespContentType.ToUpper & "_" & poContext.Request.HttpMethod.ToUpper & "_" & sActionKey.ToUpper

						If Not (moResponses.TryGetValue(sFullKey, oInterchanger)) Then
							Throw New Exception(String.Format("Unregistered Interchanger '{0}'", sActionKey))
						End If

						oInterchanger.SendResponse(poContext, MaxRequestDuration)
					End If
				End If

			Catch eEx As Exception
				Dim sEx As String

				' A message shaped like "XXX_text" is treated as coded. Its three-character prefix
				' picks the log level (INF goes to Debug, anything else to Error), and only the
				' text after the underscore is logged. For example, "INF_Busy" logs "Busy" at
				' Debug. Other messages are logged at Error together with the exception.
				If (Mid(eEx.Message, 4, 1) = "_") Then
					sEx = Mid(eEx.Message, 5)
					If (Left(eEx.Message, 3).ToUpper = "INF") Then
						moLogger.Debug(String.Format("CreateResponse: {0}", sEx))
					Else
						moLogger.Error(String.Format("CreateResponse: {0}", sEx))
					End If
				Else
					moLogger.Error(eEx, "CreateResponse: {0}", eEx.Message)
				End If
				Try
					With poContext.Response
						.StatusCode = 500
						' The status description receives the full message, prefix included. Line
						' breaks are turned into "<br>" and the text is HTML-encoded so it fits on
						' the single status line.
						.StatusDescription = System.Net.WebUtility.HtmlEncode(eEx.Message.Replace(vbCrLf, "<br>").Replace(vbCr, "<br>").Replace(vbLf, "<br>"))
						.KeepAlive = False
						.OutputStream.Dispose()
						.Close()
					End With
				Catch eAnswerEx As Exception
					' The response is closed or its headers are sent (the client went away): this request ends here.
					moLogger.Error(eAnswerEx, "CreateResponse: answer could not be written: {0}", eAnswerEx.Message)
				End Try

			Finally
				oInterchanger = Nothing
				poContext = Nothing
				oEvent.Set()
			End Try

		End Sub

		Private Function GetHash(ByVal psInput As String) As String
			Dim result As String

			Using oMD5Hash As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
				result = Convert.ToBase64String(oMD5Hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes(psInput.ToString & "sunuat")))
			End Using

			Return result
		End Function

		''' <summary>
		''' Hands the handler registry to the listener and then starts it. The event-log entry is
		''' written only when an EventLog is passed in; the debug log line is always written.
		''' </summary>
		Public Sub StartListen(Optional poEventlog As EventLog = Nothing)
			moListener.Responses = moResponses
			moListener.StartListen()
			If (poEventlog Is Nothing) = False Then
				poEventlog.WriteEntry("dorvitec auditServer: Listener gestartet", EventLogEntryType.Information)
			End If
			moLogger.Debug("Listener gestartet")
		End Sub

		Public Sub StopListen(Optional poEventlog As EventLog = Nothing)
			' Shuts the listener down first, then reports the stop to the event log if one is
			' given and to the logger.
			moListener.Shutdown()
			If (poEventlog Is Nothing) = False Then
				poEventlog.WriteEntry("dorvitec auditServer: Listener gestoppt", EventLogEntryType.Information)
			End If
			moLogger.Debug("Listener gestoppt")
		End Sub

		Public Shared ReadOnly Property Version As String
			Get
				' Reports the version of the assembly that contains Server, whichever derived
				' class is running.
				Return Reflection.Assembly.GetAssembly(GetType(Server)).GetName.Version.ToString
			End Get
		End Property

		Public Sub New(ByVal psConnectionstring As String, ParamArray psPrefixes() As String)

			' Every server gets a listener on the given URL prefixes with CreateResponse as its
			' callback. Every server also registers CheckServerAvailability here, before any
			' derived constructor code runs. The moLogger override is already called at this
			' point.
			moListener = New Listener(AddressOf CreateResponse, psPrefixes)
			moLogger.Debug("Listener: " & Join(psPrefixes, ", "))

			'Common service responses
			RegisterInterchanger(New Interchangers.Net.Complex.CheckServerAvailability)

        End Sub


	End Class

End Namespace
