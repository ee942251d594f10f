Namespace Interchangers.Net.Simple.Posts

    ''' <summary>
    ''' Each class here deletes the posted records by key and answers the count DeleteObjects
    ''' reports; an empty list answers 0 without touching the database.
    ''' </summary>
    Public Class DAODeleteSysteminfos
        Inherits DAODeleteInterchanger(Of SystemInfo)
    End Class

    Public Class DAODeleteArchives
        Inherits DAODeleteInterchanger(Of Archive)
    End Class

    Public Class DAODeleteSubjects
        Inherits DAODeleteInterchanger(Of Subject)
    End Class

    Public Class DAODeleteAppointments
        Inherits DAODeleteInterchanger(Of Appointment)
    End Class

    Public Class DAODeleteUsergroups
        Inherits DAODeleteInterchanger(Of Usergroup)
    End Class

    Public Class DAODeleteUsergroupUsers
        Inherits DAODeleteInterchanger(Of UsergroupUser)
    End Class

    ''' <summary>
    ''' Deletes the posted UserAbsence records themselves, whereas DAODeleteUserAbsencesByQuery
    ''' deletes whatever rows a posted Query selects.
    ''' </summary>
    Public Class DAODeleteUserAbsencesByRecords
        Inherits DAODeleteInterchanger(Of UserAbsence)
    End Class

    Public Class DAODeleteAbsenceReasons
        Inherits DAODeleteInterchanger(Of AbsenceReason)
    End Class

    Public Class DAODeleteDatasets
        Inherits DAODeleteInterchanger(Of Records.Dataset)
    End Class

End Namespace
