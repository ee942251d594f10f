Namespace Interchangers.Net.Simple.Posts

    ''' <summary>
    ''' Deletes the users that are not active, with their dependent records; answers how many.
    ''' </summary>
    Public Class DAODeleteInactiveUsers
        Inherits DAOInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.POST)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Process = UseData(Of User, Long)(Function(loHandler) loHandler.DeleteObjects(loHandler.SelectObjects(WhereQuery("Active", False)).ToList))
            moLogger.Trace("Process.EXIT")
        End Function

    End Class

    ''' <summary>
    ''' Sets the posted Query's SetValues on the UserAbsences rows that it selects; answers how many.
    ''' </summary>
    Public Class DAOUpdateUserAbsencesByQuery
        Inherits DAOPostedInterchanger(Of Query, UserAbsence)

        Protected Overrides Function Work(poHandler As MSSQLDataHandler(Of UserAbsence), poPosted As Query) As Long
            Return poHandler.UpdateObjects(poPosted)
        End Function

    End Class

    ''' <summary>
    ''' Deletes the UserAbsences rows that the posted Query selects; answers how many.
    ''' </summary>
    Public Class DAODeleteUserAbsencesByQuery
        Inherits DAOPostedInterchanger(Of Query, UserAbsence)

        Protected Overrides Function Work(poHandler As MSSQLDataHandler(Of UserAbsence), poPosted As Query) As Long
            Return poHandler.DeleteObjects(poPosted)
        End Function

    End Class

End Namespace
