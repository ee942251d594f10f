Namespace Interchangers.Net.Simple.Posts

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
        Inherits DAOInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.POST)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loArchive As Archive = ReadXml(Of Archive)(poContext)
            Process = UseData(Of Archive, Long)(Function(loHandler) loHandler.InsertObjects(New List(Of Archive) From {loArchive}))
            moLogger.Trace("Process.EXIT")
        End Function

    End Class

End Namespace
