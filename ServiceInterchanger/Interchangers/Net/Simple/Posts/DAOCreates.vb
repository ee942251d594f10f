Namespace Interchangers.Net.Simple.Posts

    ''' <summary>
    ''' Each class here inserts every record of the posted list as a new row; a posted empty list
    ''' skips UseData and answers 0 without opening a transaction.
    ''' </summary>
    Public Class DAOCreateSubjects
        Inherits DAOCreateInterchanger(Of Subject)
    End Class

    Public Class DAOCreateAppointments
        Inherits DAOCreateInterchanger(Of Appointment)
    End Class

    Public Class DAOCreateUsergroups
        Inherits DAOCreateInterchanger(Of Usergroup)
    End Class

    Public Class DAOCreateUsergroupUsers
        Inherits DAOCreateInterchanger(Of UsergroupUser)
    End Class

    Public Class DAOCreateUserAbsences
        Inherits DAOCreateInterchanger(Of UserAbsence)
    End Class

    Public Class DAOCreateAbsenceReasons
        Inherits DAOCreateInterchanger(Of AbsenceReason)
    End Class

    Public Class DAOCreateDatasets
        Inherits DAOCreateInterchanger(Of Records.Dataset)
    End Class

    ''' <summary>
    ''' Inserts one posted Archives record.
    ''' </summary>
    Public Class DAOCreateArchiveRecord
        Inherits DAOPostedInterchanger(Of Archive, Archive)

        ''' <summary>
        ''' Gets one posted Archive rather than a list, so it wraps it in a one-element list for
        ''' InsertObjects and answers that call's count.
        ''' </summary>
        Protected Overrides Function Work(poHandler As MSSQLDataHandler(Of Archive), poPosted As Archive) As Long
            Return poHandler.InsertObjects(New List(Of Archive) From {poPosted})
        End Function

    End Class

End Namespace
