Namespace Interchangers.Net.Simple.Gets

    ''' <summary>
    ''' GET answer with the SystemInfo rows whose Kind column equals "Database";
    ''' DAOUpdateDatabaseinfos writes its rows under the same Kind, so the two strings must stay
    ''' equal or reads and writes part ways.
    ''' </summary>
    Public Class DAOReadDatabaseInfo
        Inherits DAOReadSystemInfoInterchanger
        Public Sub New()
            MyBase.New("Database")
        End Sub
    End Class

    ''' <summary>
    ''' Same as DAOReadDatabaseInfo for Kind "Service", paired with DAOUpdateServiceinfos.
    ''' </summary>
    Public Class DAOReadServiceInfo
        Inherits DAOReadSystemInfoInterchanger
        Public Sub New()
            MyBase.New("Service")
        End Sub
    End Class

    ''' <summary>
    ''' Unlike the two readers above, this one passes an empty Query, so it answers SystemInfo rows
    ''' of every Kind in one list.
    ''' </summary>
    Public Class DAOReadAllSystemInfos
        Inherits DAOReadAllInterchanger(Of SystemInfo)
    End Class

    Public Class DAOReadAllArchives
        Inherits DAOReadAllInterchanger(Of Archive)
    End Class

    Public Class DAOReadAllTemplates
        Inherits DAOReadAllInterchanger(Of Template)
    End Class

    Public Class DAOReadAllAssessments
        Inherits DAOReadAllInterchanger(Of Assessment)
    End Class

    Public Class DAOReadAllAbsenceReasons
        Inherits DAOReadAllInterchanger(Of AbsenceReason)
    End Class

    Public Class DAOReadAllSubjects
        Inherits DAOReadAllInterchanger(Of Subject)
    End Class

    Public Class DAOReadAllAppointments
        Inherits DAOReadAllInterchanger(Of Appointment)
    End Class

    Public Class DAOReadAllAppointmentLabels
        Inherits DAOReadAllInterchanger(Of AppointmentLabel)
    End Class

    ''' <summary>
    ''' No condition is added, so inactive users come back as well; DAODeleteInactiveUsers is what
    ''' removes rows whose Active is False.
    ''' </summary>
    Public Class DAOReadAllUsers
        Inherits DAOReadAllInterchanger(Of User)
    End Class

    Public Class DAOReadAllUsergroups
        Inherits DAOReadAllInterchanger(Of Usergroup)
    End Class

    Public Class DAOReadAllDatasets
        Inherits DAOReadAllInterchanger(Of Records.Dataset)
    End Class

    Public Class DAOReadAllVendortemplates
        Inherits DAOReadAllInterchanger(Of Vendortemplate)
    End Class

End Namespace
