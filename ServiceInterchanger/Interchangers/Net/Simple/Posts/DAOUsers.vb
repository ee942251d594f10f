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
        Inherits DAOInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.POST)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loQuery As Query = ReadXml(Of Query)(poContext)
            Process = UseData(Of UserAbsence, Long)(Function(loHandler) loHandler.UpdateObjects(loQuery))
            moLogger.Trace("Process.EXIT")
        End Function

    End Class

    ''' <summary>
    ''' Deletes the UserAbsences rows that the posted Query selects; answers how many.
    ''' </summary>
    Public Class DAODeleteUserAbsencesByQuery
        Inherits DAOInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.POST)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loQuery As Query = ReadXml(Of Query)(poContext)
            Process = UseData(Of UserAbsence, Long)(Function(loHandler) loHandler.DeleteObjects(loQuery))
            moLogger.Trace("Process.EXIT")
        End Function

    End Class

End Namespace
