''' <summary>
''' Settings of the running service that the actions read. auditService.OnStart sets them from SystemConfig.xml.
''' </summary>
Public NotInheritable Class ConfigSettings

#Region "Shared Members"

    ''' <summary>
    ''' When set, every action logs its ENTER and EXIT with its duration.
    ''' </summary>
    Public Shared ActivateMethodTrace As Boolean = False

    ''' <summary>
    ''' Seconds that the time a client sends may differ from the server's time at logon.
    ''' </summary>
    Public Shared MaxClSrvTimeDiff As Integer = 30

#End Region

End Class
