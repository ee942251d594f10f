Namespace Interchangers.Net.Complex

    ''' <summary>A named object locked by a winuser until ExpiresAt.</summary>
    Public Class LockInfo
        Public ObjectName As String
        Public WinUser As String
        Public ExpiresAt As DateTime
    End Class

    ''' <summary>
    ''' The lock actions: the posted object names (List(Of String)) for the caller ("winuser"). The locks are shared
    ''' by all requests, live in memory and expire LockLifetimeSeconds after they were made or refreshed.
    ''' </summary>
    Public MustInherit Class LockInterchanger
        Inherits Interchanger

        Public Shared LockLifetimeSeconds As Double = 300
        Private Shared ReadOnly moLocks As New Dictionary(Of String, LockInfo)(StringComparer.OrdinalIgnoreCase)

        Public Sub New()
            RequestMethodType = MethodTypes.POST
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim lsWinUser As String = WinUser(poContext)
            Dim loNames As List(Of String) = ReadXml(Of List(Of String))(poContext)
            SyncLock moLocks
                For Each lsExpired As String In moLocks.Where(Function(p) p.Value.ExpiresAt <= Now).Select(Function(p) p.Key).ToList
                    moLocks.Remove(lsExpired)
                Next
                Process = Work(moLocks, loNames, lsWinUser)
            End SyncLock
            moLogger.Trace("Process.EXIT")
        End Function

        ''' <summary>The job on the locks that have not expired; called under the lock of poLocks.</summary>
        Protected MustOverride Function Work(poLocks As Dictionary(Of String, LockInfo), poNames As List(Of String), psWinUser As String) As Object

        ''' <summary>The locks on the named objects: the caller's own (pbOwn) or those that other users hold.</summary>
        Protected Shared Function LocksOf(poLocks As Dictionary(Of String, LockInfo), poNames As List(Of String), psWinUser As String, pbOwn As Boolean) As List(Of LockInfo)
            Dim loFound As New List(Of LockInfo)
            Dim loLock As LockInfo = Nothing
            For Each lsName As String In poNames
                If poLocks.TryGetValue(lsName, loLock) AndAlso String.Equals(loLock.WinUser, psWinUser, StringComparison.OrdinalIgnoreCase) = pbOwn Then
                    loFound.Add(loLock)
                End If
            Next
            Return loFound
        End Function

    End Class

    ''' <summary>Locks all named objects for the caller, or none when another user holds one of them; answers whether it locked.</summary>
    Public Class CreateLocks
        Inherits LockInterchanger

        Protected Overrides Function Work(poLocks As Dictionary(Of String, LockInfo), poNames As List(Of String), psWinUser As String) As Object
            Dim loHeld As List(Of LockInfo) = LocksOf(poLocks, poNames, psWinUser, False)
            If loHeld.Count > 0 Then
                moLogger.Debug("Work: '{0}' ist von '{1}' gesperrt", loHeld(0).ObjectName, loHeld(0).WinUser)
                Return False
            End If
            For Each lsName As String In poNames
                poLocks(lsName) = New LockInfo With {.ObjectName = lsName, .WinUser = psWinUser, .ExpiresAt = Now.AddSeconds(LockLifetimeSeconds)}
            Next
            Return True
        End Function

    End Class

    ''' <summary>Releases the caller's locks on the named objects; answers how many were released.</summary>
    Public Class RemoveLocks
        Inherits LockInterchanger

        Protected Overrides Function Work(poLocks As Dictionary(Of String, LockInfo), poNames As List(Of String), psWinUser As String) As Object
            Dim loOwn As List(Of LockInfo) = LocksOf(poLocks, poNames, psWinUser, True)
            For Each loLock As LockInfo In loOwn
                poLocks.Remove(loLock.ObjectName)
            Next
            Return loOwn.Count
        End Function

    End Class

    ''' <summary>Gives the caller's locks on the named objects a new lifetime; answers how many were refreshed.</summary>
    Public Class RefreshLocks
        Inherits LockInterchanger

        Protected Overrides Function Work(poLocks As Dictionary(Of String, LockInfo), poNames As List(Of String), psWinUser As String) As Object
            Dim loOwn As List(Of LockInfo) = LocksOf(poLocks, poNames, psWinUser, True)
            For Each loLock As LockInfo In loOwn
                loLock.ExpiresAt = Now.AddSeconds(LockLifetimeSeconds)
            Next
            Return loOwn.Count
        End Function

    End Class

    ''' <summary>Answers the locks that other users hold on the named objects (none: all are available to the caller).</summary>
    Public Class CheckLocksAvailable
        Inherits LockInterchanger

        Protected Overrides Function Work(poLocks As Dictionary(Of String, LockInfo), poNames As List(Of String), psWinUser As String) As Object
            Return LocksOf(poLocks, poNames, psWinUser, False)
        End Function

    End Class

End Namespace
