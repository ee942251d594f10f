Namespace Interchangers.Net.Simple.Posts

    ''' <summary>
    ''' Each class here answers a POST with the rows of its record type that the posted Query
    ''' selects; a Query without conditions selects the whole table like the full-table GET readers,
    ''' but without their busy check and load weighting.
    ''' </summary>
    Public Class DAOReadArchives
        Inherits DAOReadInterchanger(Of Archive)
    End Class

    Public Class DAOReadTemplates
        Inherits DAOReadInterchanger(Of Template)
    End Class

    Public Class DAOReadAssessments
        Inherits DAOReadInterchanger(Of Assessment)
    End Class

    Public Class DAOReadExternalReferences
        Inherits DAOReadInterchanger(Of ExternalReference)
    End Class

    Public Class DAOReadSubjects
        Inherits DAOReadInterchanger(Of Subject)
    End Class

    Public Class DAOReadAppointments
        Inherits DAOReadInterchanger(Of Appointment)
    End Class

    Public Class DAOReadAppointmentLabels
        Inherits DAOReadInterchanger(Of AppointmentLabel)
    End Class

    ''' <summary>
    ''' Reads the TimeEntries of any user the posted Query matches; TimeEntriesRead, by contrast,
    ''' always restricts to the caller's own entries and filters by day.
    ''' </summary>
    Public Class DAOReadTimeEntries
        Inherits DAOReadInterchanger(Of TimeEntry)
    End Class

    Public Class DAOReadUsers
        Inherits DAOReadInterchanger(Of User)
    End Class

    Public Class DAOReadUsergroups
        Inherits DAOReadInterchanger(Of Usergroup)
    End Class

    Public Class DAOReadUserAbsences
        Inherits DAOReadInterchanger(Of UserAbsence)
    End Class

    Public Class DAOReadAbsenceReasons
        Inherits DAOReadInterchanger(Of AbsenceReason)
    End Class

    Public Class DAOReadDatasets
        Inherits DAOReadInterchanger(Of Records.Dataset)
    End Class

    Public Class DAOReadVendortemplates
        Inherits DAOReadInterchanger(Of Vendortemplate)
    End Class

End Namespace
