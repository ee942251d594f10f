Imports auditDAO.Records

''' <summary>
''' One unit of work of a data handler in one transaction, and handlers of other record types that join it.
''' </summary>
Public NotInheritable Class DataTransaction

#Region "Constructor"

    Private Sub New()
    End Sub

#End Region
#Region "Public Methods"

    ''' <summary>
    ''' Runs pfWork with a data handler of T in one transaction: committed when it returns, rolled back and
    ''' rethrown when it throws.
    ''' </summary>
    Public Shared Function Run(Of T As Record, TResult)(psConnectionString As String, pfWork As Func(Of MSSQLDataHandler(Of T), TResult)) As TResult
        Dim loHandler As New MSSQLDataHandler(Of T)(psConnectionString)
        loHandler.BeginTransaction()
        Try
            Run = pfWork(loHandler)
            loHandler.CommitTransaction()
        Catch
            loHandler.RollbackTransaction()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' As Run, for a unit of work that gives no result.
    ''' </summary>
    Public Shared Sub Run(Of T As Record)(psConnectionString As String, paWork As Action(Of MSSQLDataHandler(Of T)))
        Run(Of T, Object)(psConnectionString, Function(loHandler)
                                                   paWork(loHandler)
                                                   Return Nothing
                                               End Function)
    End Sub

    ''' <summary>
    ''' A data handler of T that works in the connection and transaction of poHandler (a handler of any record type).
    ''' </summary>
    Public Shared Function Join(Of T As Record)(psConnectionString As String, poHandler As Object) As MSSQLDataHandler(Of T)
        Dim loHandler As New MSSQLDataHandler(Of T)(psConnectionString)
        loHandler.DBConnection = poHandler.DBConnection
        loHandler.Transaction = poHandler.Transaction
        Return loHandler
    End Function

#End Region

End Class
