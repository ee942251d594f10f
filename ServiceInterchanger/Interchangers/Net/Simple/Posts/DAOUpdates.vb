Namespace Interchangers.Net.Simple.Posts

    ''' <summary>
    ''' Each class here updates the posted records by key in one transaction; an empty list answers
    ''' 0 without a database call.
    ''' </summary>
    Public Class DAOUpdateArchives
        Inherits DAOUpdateInterchanger(Of Archive)
    End Class

    Public Class DAOUpdateTemplates
        Inherits DAOUpdateInterchanger(Of Template)
    End Class

    Public Class DAOUpdateAssessments
        Inherits DAOUpdateInterchanger(Of Assessment)
    End Class

    ''' <summary>
    ''' AssessmentUser rows are the links the relation readers walk, so updating one changes which
    ''' assessments or users those readers return.
    ''' </summary>
    Public Class DAOUpdateAssessmentUsers
        Inherits DAOUpdateInterchanger(Of AssessmentUser)
    End Class

    Public Class DAOUpdateSubjects
        Inherits DAOUpdateInterchanger(Of Subject)
    End Class

    Public Class DAOUpdateAppointments
        Inherits DAOUpdateInterchanger(Of Appointment)
    End Class

    Public Class DAOUpdateAppointmentLabels
        Inherits DAOUpdateInterchanger(Of AppointmentLabel)
    End Class

    ''' <summary>
    ''' Any TimeEntry can be updated here by key with no ownership check, while TimeEntriesWrite
    ''' rejects entries that are not the caller's.
    ''' </summary>
    Public Class DAOUpdateTimeEntries
        Inherits DAOUpdateInterchanger(Of TimeEntry)
    End Class

    Public Class DAOUpdateUsers
        Inherits DAOUpdateInterchanger(Of User)
    End Class

    Public Class DAOUpdateUsergroups
        Inherits DAOUpdateInterchanger(Of Usergroup)
    End Class

    Public Class DAOUpdateAbsenceReasons
        Inherits DAOUpdateInterchanger(Of AbsenceReason)
    End Class

    Public Class DAOUpdateDatasets
        Inherits DAOUpdateInterchanger(Of Records.Dataset)
    End Class

End Namespace
