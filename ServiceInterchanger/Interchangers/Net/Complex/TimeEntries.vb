Namespace Interchangers.Net.Complex

    ''' <summary>The TimeEntries of the caller ("winuser", a Users record's WinLogin).</summary>
    Public MustInherit Class TimeEntryInterchanger
        Inherits Interchanger

        Protected Shared Function CallerId(poHandler As Object, psWinUser As String) As Guid
            Dim loUser As User = JoinData(Of User)(poHandler).SelectObjects(AssessmentContainer.QueryBy("WinLogin", psWinUser)).FirstOrDefault
            If loUser Is Nothing Then Throw New ArgumentException(String.Format("Der Benutzer '{0}' ist unbekannt", psWinUser))
            Return loUser.ID
        End Function

        Protected Shared Function CallerEntries(poHandler As MSSQLDataHandler(Of TimeEntry), poUserId As Guid) As List(Of TimeEntry)
            Return poHandler.SelectObjects(AssessmentContainer.QueryBy("UserID", poUserId)).ToList
        End Function

    End Class

    ''' <summary>
    ''' Writes the posted List(Of TimeEntry) as the caller's: an entry without ID is added, one of the caller's is
    ''' updated. Answers how many were written.
    ''' </summary>
    Public Class TimeEntriesWrite
        Inherits TimeEntryInterchanger

        Public Sub New()
            RequestMethodType = MethodTypes.POST
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim lsWinUser As String = WinUser(poContext)
            Dim loEntries As List(Of TimeEntry) = ReadXml(Of List(Of TimeEntry))(poContext)
            Return UseData(Of TimeEntry, Long)(
                Function(poHandler)
                    Dim loUserId As Guid = CallerId(poHandler, lsWinUser)
                    Dim loOwn As HashSet(Of Guid) = New HashSet(Of Guid)(CallerEntries(poHandler, loUserId).Select(Function(e) e.ID))
                    Dim loNew As New List(Of TimeEntry)
                    Dim loChanged As New List(Of TimeEntry)
                    For Each loEntry As TimeEntry In loEntries
                        loEntry.UserID = loUserId
                        If loEntry.ID = Guid.Empty Then
                            loEntry.ID = Guid.NewGuid
                            loNew.Add(loEntry)
                        ElseIf loOwn.Contains(loEntry.ID) Then
                            loChanged.Add(loEntry)
                        Else
                            Throw New ArgumentException(String.Format("Der Zeiteintrag '{0}' gehört nicht '{1}'", loEntry.ID, lsWinUser))
                        End If
                    Next
                    Dim llCount As Long = 0
                    If loNew.Count > 0 Then llCount += poHandler.InsertObjects(loNew)
                    If loChanged.Count > 0 Then llCount += poHandler.UpdateObjects(loChanged)
                    moLogger.Trace("Process.EXIT")
                    Return llCount
                End Function)
        End Function

    End Class

    ''' <summary>
    ''' The caller's TimeEntries whose EntryDate lies from the day "from" through the day "to" (yyyy-MM-dd; each one
    ''' left out leaves that side open), by date.
    ''' </summary>
    Public Class TimeEntriesRead
        Inherits TimeEntryInterchanger

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim lsWinUser As String = WinUser(poContext)
            Dim ldFrom As DateTime = ParseDay(QueryValue(poContext, "from"), 0)
            Dim ldBefore As DateTime = ParseDay(QueryValue(poContext, "to"), 1)
            Return UseData(Of TimeEntry, List(Of TimeEntry))(
                Function(poHandler)
                    moLogger.Trace("Process.EXIT")
                    Return CallerEntries(poHandler, CallerId(poHandler, lsWinUser)) _
                        .Where(Function(e) e.EntryDate >= ldFrom AndAlso e.EntryDate < ldBefore) _
                        .OrderBy(Function(e) e.EntryDate).ToList
                End Function)
        End Function

        ''' <summary>The start of the day psValue plus piDays days; an empty value is open (the first or last date).</summary>
        Private Shared Function ParseDay(psValue As String, piDays As Integer) As DateTime
            If String.IsNullOrEmpty(psValue) Then Return If(piDays = 0, DateTime.MinValue, DateTime.MaxValue)
            Return DateTime.ParseExact(psValue, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture).AddDays(piDays)
        End Function

    End Class

End Namespace
