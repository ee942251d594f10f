Namespace Interchangers.Net.Simple

    ''' <summary>
    ''' What the Net.Simple actions share: XML in, XML out, database work through MSSQLDataHandler.
    ''' </summary>
    Public MustInherit Class DAOInterchanger
        Inherits Interchanger

#Region "Constructor"

        Public Sub New(peMethodType As MethodTypes)
            RequestContentType = ContentTypes.XML
            ResponseContentType = ContentTypes.XML
            RequestMethodType = peMethodType
        End Sub

#End Region
#Region "Protected Methods"

        ''' <summary>
        ''' A query for the rows whose column psColumn equals poValue.
        ''' </summary>
        Protected Shared Function WhereQuery(psColumn As String, poValue As Object) As Query
            Dim loQuery As New Query
            loQuery.OrConditions.Add(New WhereCondition(psColumn, ConditionOperators.Equal, poValue))
            Return loQuery
        End Function

        Protected Shared Function ReadRecords(Of T As Record)(poQuery As Query) As List(Of T)
            Return UseData(Of T, List(Of T))(Function(loHandler) loHandler.SelectObjects(poQuery).ToList)
        End Function

#End Region

    End Class

    ''' <summary>
    ''' GET: all records of T. Reading whole tables counts towards the server's load.
    ''' </summary>
    Public MustInherit Class DAOReadAllInterchanger(Of T As Record)
        Inherits DAOInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.GET)
            CanThrowBusyInfo = True
            RequestLoad = 10
            RequestDuration = 10
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Process = ReadRecords(Of T)(New Query)
            moLogger.Trace("Process.EXIT")
        End Function

    End Class

    ''' <summary>
    ''' POST: the records of T that a posted Query selects.
    ''' </summary>
    Public MustInherit Class DAOReadInterchanger(Of T As Record)
        Inherits DAOInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.POST)
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Process = ReadRecords(Of T)(ReadXml(Of Query)(poContext))
            moLogger.Trace("Process.EXIT")
        End Function

    End Class

    ''' <summary>
    ''' POST: does Work with the posted TPosted and a data handler of T in one transaction; answers how many rows.
    ''' </summary>
    Public MustInherit Class DAOPostedInterchanger(Of TPosted, T As Record)
        Inherits DAOInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.POST)
        End Sub

        Protected MustOverride Function Work(poHandler As MSSQLDataHandler(Of T), poPosted As TPosted) As Long

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loPosted As TPosted = ReadXml(Of TPosted)(poContext)
            Process = UseData(Of T, Long)(Function(loHandler) Work(loHandler, loPosted))
            moLogger.Trace("Process.EXIT")
        End Function

    End Class

    ''' <summary>
    ''' POST: writes the posted records of T in one transaction and answers how many were written.
    ''' </summary>
    Public MustInherit Class DAOWriteInterchanger(Of T As Record)
        Inherits DAOInterchanger

        Public Sub New()
            MyBase.New(MethodTypes.POST)
        End Sub

        Protected MustOverride Function Write(poHandler As MSSQLDataHandler(Of T), poRecords As List(Of T)) As Long

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Dim loRecords As List(Of T) = ReadXml(Of List(Of T))(poContext)
            Dim llCount As Long = 0
            If loRecords.Count > 0 Then llCount = UseData(Of T, Long)(Function(loHandler) Write(loHandler, loRecords))
            moLogger.Debug("Process: {0} Datensätze", llCount)
            moLogger.Trace("Process.EXIT")
            Return llCount
        End Function

    End Class

    Public MustInherit Class DAOCreateInterchanger(Of T As Record)
        Inherits DAOWriteInterchanger(Of T)

        Protected Overrides Function Write(poHandler As MSSQLDataHandler(Of T), poRecords As List(Of T)) As Long
            Return poHandler.InsertObjects(poRecords)
        End Function

    End Class

    ''' <summary>
    ''' Updates by key.
    ''' </summary>
    Public MustInherit Class DAOUpdateInterchanger(Of T As Record)
        Inherits DAOWriteInterchanger(Of T)

        Protected Overrides Function Write(poHandler As MSSQLDataHandler(Of T), poRecords As List(Of T)) As Long
            Return poHandler.UpdateObjects(poRecords)
        End Function

    End Class

    ''' <summary>
    ''' Deletes by key, with the records' dependent children.
    ''' </summary>
    Public MustInherit Class DAODeleteInterchanger(Of T As Record)
        Inherits DAOWriteInterchanger(Of T)

        Protected Overrides Function Write(poHandler As MSSQLDataHandler(Of T), poRecords As List(Of T)) As Long
            Return poHandler.DeleteObjects(poRecords)
        End Function

    End Class

    ''' <summary>
    ''' POST: the records of TTo that the relation table TLink links to a posted record of TFrom
    ''' (TLink.psFromColumn = the posted ID, TTo.ID = TLink.psToColumn).
    ''' </summary>
    Public MustInherit Class DAOReadRelationInterchanger(Of TFrom As Record, TLink As Record, TTo As Record)
        Inherits DAOInterchanger

        Private msFromColumn As String
        Private msToColumn As String

        Public Sub New(psFromColumn As String, psToColumn As String)
            MyBase.New(MethodTypes.POST)
            msFromColumn = psFromColumn
            msToColumn = psToColumn
        End Sub

        ''' <summary>
        ''' The ID of the record whose relations are read: the posted one.
        ''' </summary>
        Protected Overridable Function FromID(poContext As HttpListenerContext, poHandler As MSSQLDataHandler(Of TLink)) As Guid
            Return ReadXml(Of TFrom)(poContext).ID
        End Function

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Process = UseData(Of TLink, List(Of TTo))(
                Function(loLinks)
                    Dim lgFromID As Guid = FromID(poContext, loLinks)
                    Dim loToField As Reflection.FieldInfo = GetType(TLink).GetField(msToColumn)
                    Dim loQuery As New Query
                    If lgFromID <> Guid.Empty Then
                        For Each loLink As TLink In loLinks.SelectObjects(WhereQuery(msFromColumn, lgFromID))
                            Dim lgToID As Guid = loToField.GetValue(loLink)
                            If lgToID <> Guid.Empty Then loQuery.OrConditions.Add(New WhereCondition("ID", ConditionOperators.Equal, lgToID))
                        Next
                    End If
                    ' a query without conditions would select every row
                    If loQuery.OrConditions.Count = 0 Then Return New List(Of TTo)
                    Return JoinData(Of TTo)(loLinks).SelectObjects(loQuery).ToList
                End Function)
            moLogger.Trace("Process.EXIT")
        End Function

    End Class

    ''' <summary>
    ''' GET: the SystemInfos rows of one kind ("Database", "Service").
    ''' </summary>
    Public MustInherit Class DAOReadSystemInfoInterchanger
        Inherits DAOInterchanger

        Private msKind As String

        Public Sub New(psKind As String)
            MyBase.New(MethodTypes.GET)
            msKind = psKind
        End Sub

        Protected Overrides Function Process(poContext As HttpListenerContext) As Object
            moLogger.Trace("Process.ENTER")
            Process = ReadRecords(Of SystemInfo)(WhereQuery("Kind", msKind))
            moLogger.Trace("Process.EXIT")
        End Function

    End Class

    ''' <summary>
    ''' POST: the posted SystemInfos rows become the rows of one kind.
    ''' </summary>
    Public MustInherit Class DAOUpdateSystemInfoInterchanger
        Inherits DAOWriteInterchanger(Of SystemInfo)

        Private msKind As String

        Public Sub New(psKind As String)
            msKind = psKind
        End Sub

        Protected Overrides Function Write(poHandler As MSSQLDataHandler(Of SystemInfo), poRecords As List(Of SystemInfo)) As Long
            For Each loInfo As SystemInfo In poRecords
                loInfo.Kind = msKind
            Next
            poHandler.DeleteObjects(WhereQuery("Kind", msKind))
            Return poHandler.InsertObjects(poRecords)
        End Function

    End Class

End Namespace
