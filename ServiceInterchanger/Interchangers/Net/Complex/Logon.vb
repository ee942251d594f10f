Imports ASCommon

Namespace Interchangers.Net.Complex

    ''' <summary>
    ''' POST of the client's time (XML DateTime): answers the active Users record of winuser. Refuses an unknown or
    ''' inactive user and a client whose time is more than ConfigSettings.MaxClSrvTimeDiff seconds off.
    ''' </summary>
    Public Class Logon
        Inherits Interchanger

#Region "Constructor"

        Public Sub New()
            RequestContentType = ContentTypes.XML
            ResponseContentType = ContentTypes.XML
            RequestMethodType = MethodTypes.POST
        End Sub

#End Region
#Region "Protected Methods"

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim lsWinUser As String = WinUser(poContext)
            ' The client's time is converted to local time before the subtraction, and Abs treats
            ' a fast and a slow clock alike: server 12:00:00 and client 11:58:30 give 90 seconds.
            Dim ldDiff As Double = Math.Abs((Now - ReadXml(Of DateTime)(poContext).ToLocalTime).TotalSeconds)
            ' A difference exactly equal to MaxClSrvTimeDiff still passes. The clock check runs
            ' before the user lookup, so an unknown user with a wrong clock gets the time error.
            If ldDiff > ConfigSettings.MaxClSrvTimeDiff Then
                Throw New Exception(String.Format("Die Uhrzeit des Clients weicht um {0:0} Sekunden von der des Servers ab (erlaubt sind {1} Sekunden).", ldDiff, ConfigSettings.MaxClSrvTimeDiff))
            End If

            Dim loQuery As New Query
            loQuery.OrConditions.Add(New WhereCondition("WinLogin", ConditionOperators.Equal, lsWinUser))
            ' When several records share the WinLogin, the first one returned is used; no match
            ' gives Nothing.
            Dim loUser As User = UseData(Of User, User)(Function(loHandler) loHandler.SelectObjects(loQuery).FirstOrDefault)
            If loUser Is Nothing Then
                Throw New Exception(String.Format("Der Benutzer '{0}' ist nicht bekannt.", lsWinUser))
            End If
            ' A known user is refused here when inactive, so only an active record is ever
            ' answered.
            If Not loUser.Active Then
                Throw New Exception(String.Format("Der Benutzer '{0}' ist nicht aktiv.", lsWinUser))
            End If
            moLogger.Debug("Process: Anmeldung von '{0}'", lsWinUser)
            moLogger.Trace("Process.EXIT")
            Return loUser
        End Function

#End Region

    End Class

End Namespace
