Namespace Interchangers.Net.Simple.Posts

    ''' <summary>
    ''' The posted rows replace every "Database" row; an empty post deletes nothing, since Write
    ''' then never runs.
    ''' </summary>
    Public Class DAOUpdateDatabaseinfos
        Inherits DAOUpdateSystemInfoInterchanger
        Public Sub New()
            MyBase.New("Database")
        End Sub
    End Class

    Public Class DAOUpdateServiceinfos
        Inherits DAOUpdateSystemInfoInterchanger
        Public Sub New()
            MyBase.New("Service")
        End Sub
    End Class

End Namespace
