Imports System.Reflection
Imports auditDAO.Attributes
Imports auditDAO.Queries
Imports auditDAO.Records
Imports TelreVio.Enums
Imports TelreVio.Statements

''' <summary>
''' Basis der Datenzugriffsklassen eines Record-Typs: Tabellen-/Spaltennamen aus den Attributen
''' und die SQL-Anweisungen zu einer Query (über TelreVio)
''' </summary>
Public MustInherit Class DataHandler(Of T As Record)

#Region "Attributes"

    ''' <summary>
    ''' As a Shared field of a generic class it exists once per record type T, yet every copy gets
    ''' the same named logger.
    ''' </summary>
    Private Shared moLogger As NLog.Logger = NLog.LogManager.GetLogger("Application.DataHandler")

#End Region
#Region "MustOverride"

    ''' <summary>
    ''' DataTransaction.Run calls BeginTransaction before the work and then exactly one of
    ''' CommitTransaction or RollbackTransaction.
    ''' </summary>
    Public MustOverride Sub BeginTransaction()
    Public MustOverride Sub CommitTransaction()
    Public MustOverride Sub RollbackTransaction()
    Public MustOverride Sub DisconnectDB()

    ''' <summary>
    ''' The Long results are row counts; the interchangers answer them as they are or add them up,
    ''' as TimeEntriesWrite does with its inserts and updates.
    ''' </summary>
    Public MustOverride Function InsertObjects(poInstances As IEnumerable(Of T)) As Long
    Public MustOverride Function UpdateObjects(poInstances As IEnumerable(Of T)) As Long
    Public MustOverride Function UpdateObjects(poQueryFilter As Query) As Long
    Public MustOverride Function DeleteObjects(poInstances As IEnumerable(Of T)) As Long
    Public MustOverride Function DeleteObjects(poQueryFilter As Query) As Long
    Public MustOverride Function SelectObjects(poQueryFilter As Query) As IEnumerable(Of T)

#End Region
#Region "Public Methods"

    ''' <summary>
    ''' Tabellenname aus dem Table-Attribut des Record-Typs
    ''' </summary>
    Public Function GetTablename() As String
        ' Both this lookup and the Table attribute itself use no inheritance, so a class derived
        ' from a record type needs its own Table attribute or this throws.
        Dim loTable As Table = GetType(T).GetCustomAttribute(GetType(Table), False)
        If loTable Is Nothing Then Throw New Exception(String.Format("GetTablename: {0} hat kein Table-Attribut", GetType(T).Name))
        Return loTable.Name
    End Function

    ''' <summary>
    ''' Spaltenname eines Feldes; "" wenn das Feld keine Spalte ist
    ''' </summary>
    Public Function GetColumnName(poField As FieldInfo) As String
        ' The column name is the field name itself, so renaming a column field changes the column
        ' used in SQL; "" marks a field that is not a column.
        If poField.GetCustomAttribute(GetType(Column), True) Is Nothing Then Return ""
        Return poField.Name
    End Function

    ''' <summary>
    ''' Builds a SELECT over all fields of T's table with one WHERE term per OrCondition, joined by
    ''' Or; two conditions ID = a and ID = b select rows matching either, which is how
    ''' DAOReadRelationInterchanger collects linked rows, while no conditions add no WHERE term.
    ''' </summary>
    Public Function CreateDBSelectStatement(poQuery As Query, poProvider As TelreVio.Provider.BaseProvider) As String
        moLogger.Trace("CreateDBSelectStatement.ENTER")
        ' The provider is set before any statement object is created, and again in each builder,
        ' so every statement follows the provider passed to that call.
        TelreVio.Settings.Provider = poProvider
        Dim loStatement As New SelectStatement
        loStatement.AddAllFields()
        loStatement.AddTable(GetTablename())
        For Each loCondition In poQuery.OrConditions
            loStatement.AddWhere(LogicOperator.Or, New TelreVio.Expressions.Field(loCondition.Column), GetComparisonOperator(loCondition.Operator), GetValue(loCondition.Value))
        Next
        moLogger.Trace("CreateDBSelectStatement.EXIT")
        Return loStatement.Build(poProvider)
    End Function

    ''' <summary>
    ''' SetValues become the SET pairs and OrConditions the WHERE terms joined by Or; this loop adds
    ''' no WHERE term when OrConditions is empty, leaving the update unfiltered.
    ''' </summary>
    Public Function CreateDBUpdateStatement(poQuery As Query, poProvider As TelreVio.Provider.BaseProvider) As String
        moLogger.Trace("CreateDBUpdateStatement.ENTER")
        TelreVio.Settings.Provider = poProvider
        Dim loStatement As New UpdateStatement
        loStatement.AddTable(GetTablename())
        For Each loSetValue In poQuery.SetValues
            loStatement.AddPair(New TelreVio.Expressions.Field(loSetValue.Column), GetValue(loSetValue.Value))
        Next
        For Each loCondition In poQuery.OrConditions
            loStatement.AddWhere(LogicOperator.Or, New TelreVio.Expressions.Field(loCondition.Column), GetComparisonOperator(loCondition.Operator), GetValue(loCondition.Value))
        Next
        moLogger.Trace("CreateDBUpdateStatement.EXIT")
        Return loStatement.Build(poProvider)
    End Function

    ''' <summary>
    ''' Same WHERE construction as the select: one condition such as Kind = "Service" limits the
    ''' delete to those rows, while no condition adds no WHERE term.
    ''' </summary>
    Public Function CreateDBDeleteStatement(poQuery As Query, poProvider As TelreVio.Provider.BaseProvider) As String
        moLogger.Trace("CreateDBDeleteStatement.ENTER")
        TelreVio.Settings.Provider = poProvider
        Dim loStatement As New DeleteStatement
        loStatement.AddTable(GetTablename())
        For Each loCondition In poQuery.OrConditions
            loStatement.AddWhere(LogicOperator.Or, New TelreVio.Expressions.Field(loCondition.Column), GetComparisonOperator(loCondition.Operator), GetValue(loCondition.Value))
        Next
        moLogger.Trace("CreateDBDeleteStatement.EXIT")
        Return loStatement.Build(poProvider)
    End Function

#End Region
#Region "Private Methods"

    ''' <summary>
    ''' Maps each of the seven ConditionOperators to its TelreVio counterpart; a value outside them
    ''' leaves the Select without a Return and reaches the throw.
    ''' </summary>
    Private Shared Function GetComparisonOperator(poOperator As ConditionOperators) As ComparisonOperator
        Select Case poOperator
            Case ConditionOperators.Equal : Return ComparisonOperator.EqualsTo
            Case ConditionOperators.NotEqual : Return ComparisonOperator.NotEquals
            Case ConditionOperators.Less : Return ComparisonOperator.LessThan
            Case ConditionOperators.LessOrEqual : Return ComparisonOperator.LessOrEquals
            Case ConditionOperators.Greater : Return ComparisonOperator.GreaterThan
            Case ConditionOperators.GreaterOrEqual : Return ComparisonOperator.GreaterOrEquals
            Case ConditionOperators.Like : Return ComparisonOperator.Like
        End Select
        Throw New ArgumentException("GetComparisonOperator: unbekannter Vergleich " & poOperator.ToString)
    End Function

    ''' <summary>
    ''' Wert als TelreVio-Wert (quotet und maskiert ihn für den Provider)
    ''' </summary>
    Private Shared Function GetValue(poValue As Object) As TelreVio.Values.BaseValue
        ' Nothing and DBNull.Value both become the TelreVio Null value, so a missing value never
        ' reaches the type checks below, where poValue.GetType would fail on Nothing.
        If poValue Is Nothing OrElse poValue Is DBNull.Value Then Return New TelreVio.Values.Null
        ' Select Case True takes the first Case whose TypeOf holds; a boxed enum, a Byte or any
        ' other type not listed matches none and reaches the throw.
        Select Case True
            Case TypeOf poValue Is String : Return New TelreVio.Values.Text(CStr(poValue))
            Case TypeOf poValue Is Guid : Return New TelreVio.Values.Guid(CType(poValue, Guid))
            Case TypeOf poValue Is Boolean : Return New TelreVio.Values.Boolean(CBool(poValue))
            Case TypeOf poValue Is DateTime : Return New TelreVio.Values.DateAndTime(CDate(poValue))
            ' Short is widened to Integer here and Single to Double below, so every numeric type
            ' ends in one of four conversions.
            Case TypeOf poValue Is Integer, TypeOf poValue Is Short : Return New TelreVio.Values.Numeric(CInt(poValue))
            Case TypeOf poValue Is Long : Return New TelreVio.Values.Numeric(CLng(poValue))
            Case TypeOf poValue Is Double, TypeOf poValue Is Single : Return New TelreVio.Values.Numeric(CDbl(poValue))
            Case TypeOf poValue Is Decimal : Return New TelreVio.Values.Numeric(CDec(poValue))
        End Select
        Throw New ArgumentException("GetValue: Typ wird nicht unterstützt: " & poValue.GetType.FullName)
    End Function

#End Region

End Class
