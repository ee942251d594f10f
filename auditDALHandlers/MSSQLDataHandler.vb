Imports auditDAO
Imports auditDAO.Records
Imports auditDAO.Attributes
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Reflection

''' <summary>
''' Generic handler that maps Record subclasses to SQL Server tables through reflection. Each public
''' field for which the base class's GetColumnName returns a non-empty name is a column, and a field
''' marked KeyColumn identifies the row. Instance-based insert, update and delete build one
''' parameterized command from the first instance and reuse it for every instance. Select and
''' query-based update and delete use statements generated by the base class. DBConnection must be
''' set and open before any data method runs; BeginTransaction does this, or a caller assigns both
''' public fields, as DeleteChilds does.
''' </summary>
Public Class MSSQLDataHandler(Of T As Record)
    Inherits DataHandler(Of T)

#Region "Attributes"

    ''' <summary>
    ''' Public so that a handler for a child type can share this connection and transaction (see
    ''' DeleteChilds). BeginTransaction creates it lazily, and DisconnectDB releases it when no
    ''' transaction is pending.
    ''' </summary>
    Public DBConnection As SqlConnection = Nothing
    ''' <summary>
    ''' Nothing means no transaction is pending. Commit and rollback both reset it to Nothing, and
    ''' every command copies the current value before executing.
    ''' </summary>
    Public Transaction As SqlTransaction = Nothing

    ''' <summary>
    ''' Set only by the constructor. BeginTransaction uses it to create the connection, and
    ''' DeleteChilds passes it on to each child handler.
    ''' </summary>
    Private msConnectionString As String = ""
    Private Shared moLogger As NLog.Logger = NLog.LogManager.GetLogger("Application.MSSQLDataHandler")

#End Region
#Region "Properties"

    ''' <summary>
    ''' When False, SelectObjects sets any PASSWORT column to Nothing, so loaded objects never carry
    ''' the stored hash.
    ''' </summary>
    Public Property SelectPasswordHash As Boolean = False
    ''' <summary>
    ''' Affects updates only. True puts PASSWORT (hashed) and read-only fields into the SET list.
    ''' False leaves both out, so their stored values stay unchanged.
    ''' </summary>
    Public Property SavePassword As Boolean = False

#End Region
#Region "Public Methods"


    ''' <summary>
    ''' Keeps an existing connection object and only logs that fact. It reopens the connection if it
    ''' is closed and starts a transaction only when none is pending, so repeated calls join the one
    ''' transaction.
    ''' </summary>
    Public Overrides Sub BeginTransaction()
        If DBConnection Is Nothing Then
            DBConnection = New SqlConnection(msConnectionString)
        Else
            moLogger.Info("BeginTransaction: DBConnection is not Nothing")
        End If
        ' Needed because commit and rollback close the connection but keep the object.
        If DBConnection.State <> ConnectionState.Open Then DBConnection.Open()

        If Transaction Is Nothing Then
            Transaction = DBConnection.BeginTransaction("SampleTransaction")
        End If
    End Sub

    Public Overrides Sub CommitTransaction()
        ' Serializes threads that share this handler's transaction. Transaction must not be
        ' Nothing here, because SyncLock on Nothing throws.
        SyncLock (Transaction) 'absichern, falls mehre Threads eine TA benützen
            Try
                Transaction.Commit()
                ' The connection is closed after the commit but not disposed, so the next
                ' BeginTransaction can reopen the same object.
                With DBConnection
                    If .State = ConnectionState.Open Then .Close()
                End With
            Finally
                ' Cleared in Finally, so even a failed commit leaves Transaction at Nothing and
                ' lets BeginTransaction start a fresh one.
                Transaction = Nothing
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Unlike CommitTransaction, the close happens in Finally, so the connection is closed even
    ''' when Rollback throws.
    ''' </summary>
    Public Overrides Sub RollbackTransaction()
        Try
            SyncLock (Transaction) 'absichern, falls mehre Threads eine TA benützen
                Transaction.Rollback()
            End SyncLock
        Finally
            Transaction = Nothing
            With DBConnection
                If .State = ConnectionState.Open Then .Close()
            End With
        End Try
    End Sub

    ''' <summary>
    ''' Requires DBConnection to be set, and does nothing if it is already closed. With a pending
    ''' transaction it rolls back, which closes but keeps the connection object; without one it
    ''' closes, disposes and clears it.
    ''' </summary>
    Public Overrides Sub DisconnectDB()
        If DBConnection.State = ConnectionState.Open Then
            If Transaction IsNot Nothing Then
                moLogger.Info("DisconnectDB: Transaction-Rollback")
                RollbackTransaction()
            Else
                DBConnection.Close()
                DBConnection.Dispose()
                DBConnection = Nothing
                moLogger.Info("DisconnectDB: DBConnection disposed")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends a constant suffix to the input, encodes it as UTF-8, hashes it with MD5 and returns
    ''' the Base64 form. The 16-byte digest always becomes a 24-character string ending in "==". The
    ''' result is deterministic, so a stored value can be compared with the hash of a new input.
    ''' </summary>
    Private Function GetHash(psInput As String) As String
        Using hash = System.Security.Cryptography.MD5.Create()
            GetHash = System.Convert.ToBase64String(hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes(psInput.ToString() & "<PASSWORD_SALT>")))
        End Using
    End Function

    ''' <summary>
    ''' Cascading delete driven by attributes. The parent type's DependentChilds attribute lists the
    ''' child types. For each child type, the field whose DependentParent points back at the
    ''' parent's type names the foreign-key column. The children with that column equal to the
    ''' parent's ID are selected and deleted through a handler for the child type, whose
    ''' DeleteObjects in turn removes its own children first.
    ''' </summary>
    Private Sub DeleteChilds(poParent As T)

        Dim oChildDependencies() As DependentChilds = poParent.GetType.GetCustomAttributes(GetType(DependentChilds), True)

        If oChildDependencies.Length > 0 Then
            ' Only the first DependentChilds attribute is used when a type carries several.
            For Each oType In oChildDependencies(0).TableTypes
                Dim oColumnIDName As String = ""

                ' If several fields reference the parent type, the last one found wins. A child
                ' type with no such field leaves the name empty and is skipped.
                For Each oField In oType.GetFields
                    Dim oFKAttributes() As DependentParent = oField.GetCustomAttributes(GetType(DependentParent), True)
                    If oFKAttributes.Length > 0 Then
                        If oFKAttributes(0).ParentType Is poParent.GetType Then
                            oColumnIDName = GetColumnName(oField)
                        End If
                    End If
                Next

                If Not String.IsNullOrEmpty(oColumnIDName) Then

                    ' Builds MSSQLDataHandler(Of childType) at run time with the same connection
                    ' string. The variable is typed Object, so the member calls below are resolved
                    ' late.
                    Dim oDataHandler = Activator.CreateInstance(GetType(MSSQLDataHandler(Of )).MakeGenericType(oType), msConnectionString)

                    ' Sharing the connection and transaction keeps the child deletes inside the
                    ' parent's transaction; the child handler never opens its own connection.
                    oDataHandler.DBConnection = DBConnection
                    oDataHandler.Transaction = Transaction

                    Dim oQuery As New auditDAO.Queries.Query
                    ' A single condition, so the query amounts to "foreign-key column = parent
                    ' ID".
                    oQuery.OrConditions.Add(New auditDAO.Queries.WhereCondition(oColumnIDName, auditDAO.Queries.ConditionOperators.Equal, poParent.ID))

                    Dim oChildObjects = oDataHandler.SelectObjects(oQuery)

                    If oChildObjects.Count > 0 Then
                        oDataHandler.DeleteObjects(oChildObjects)
                    End If

                    oDataHandler = Nothing

                End If

            Next
        End If

    End Sub


    ''' <summary>
    ''' Löscht einzelne Objekte
    ''' </summary>
    ''' <param name="poInstances"></param>
    Public Overrides Function DeleteObjects(poInstances As IEnumerable(Of T)) As Long
        ' Instance-based delete. Each object is removed by its key value, after its dependent
        ' children.
        Dim oTemplate As SqlCommand = Nothing
        Dim nrDeleted As Long = 0

        'template-Object erzeugen
        If poInstances.Count Then
            ' The template takes its key column and parameter type from the first instance only.
            ' Each instance later just supplies a new parameter value.
            oTemplate = BuildMSSQLDeleteCommand(GetTablename(), poInstances(0))
            '...und in Schleife zum Einsatz bringen
            Try
                With oTemplate
                    .Connection = DBConnection
                    .Transaction = Transaction

                    ' Children are deleted before each parent, so child rows are gone before the
                    ' parent row's delete runs.
                    For Each oInstance In poInstances
                        'erst die Childs löschen
                        DeleteChilds(oInstance)
                        'das Object selbst löschen
                        For Each oField As FieldInfo In oInstance.GetType.GetFields
                            Dim oColumnName As String = GetColumnName(oField)
                            If Not String.IsNullOrEmpty(oColumnName) Then
                                Dim oKeyColumn As KeyColumn = oField.GetCustomAttribute(GetType(KeyColumn))
                                'Schlüssel gefunden
                                If oKeyColumn IsNot Nothing Then
                                    ' The search matches the one in BuildMSSQLDeleteCommand: the
                                    ' first mapped KeyColumn field, whose parameter the template
                                    ' holds.
                                    .Parameters("@" & oColumnName).Value = oField.GetValue(oInstance)
                                    Exit For
                                End If
                            End If
                        Next
                        .ExecuteNonQuery()
                        ' Counts instances processed, not rows affected. An instance whose row no
                        ' longer exists still adds one.
                        nrDeleted += 1
                    Next
                End With
            Finally
                If Not oTemplate Is Nothing Then oTemplate.Dispose()
            End Try
        End If
        Return nrDeleted
    End Function

    Private Function BuildMSSQLDeleteCommand(psTablename As String, poObject As Object) As SqlCommand
        Dim oTemplate As SqlCommand = Nothing
        Dim oColumnNames As New List(Of String)
        Dim oColumnDBTypes As New List(Of SqlDbType)
        Dim sCondition As String = ""

        'Prüfen ob Object befüllt ist um aus den gefüllten SpaltenNamen die SQL-Parameternamen generieren
        For Each oField As FieldInfo In poObject.GetType.GetFields
            Dim oColumnName As String = GetColumnName(oField)
            If Not String.IsNullOrEmpty(oColumnName) Then
                Dim oKeyColumn As KeyColumn = oField.GetCustomAttribute(GetType(KeyColumn))
                'Schlüssel gefunden
                If oKeyColumn IsNot Nothing Then
                    sCondition = oColumnName & " = @" & oColumnName
                    oColumnNames.Add("@" & oColumnName)
                    oColumnDBTypes.Add(MSSQLTypeConverter.GetMSSQLType(oField.GetValue(poObject).GetType))
                    Exit For
                End If
            End If
        Next

        ' A type with no KeyColumn field cannot be deleted by instance; this throws before any
        ' command is created.
        If sCondition = "" Then
            Throw New Exception("BuildMSSQLDeleteCommand: Kein Schlüsselfeld im Object vorhanden")
        Else
            oTemplate = New SqlCommand(String.Format("DELETE FROM [{0}] WHERE {1}", psTablename, sCondition))
        End If

        For nCnt As Integer = 0 To (oColumnNames.Count - 1)
            oTemplate.Parameters.Add(oColumnNames(nCnt), oColumnDBTypes(nCnt))
        Next

        Return oTemplate
    End Function

    ''' <summary>
    ''' Löschen aufgrund einer Query
    ''' </summary>
    ''' <param name="poQueryFilter"></param>
    Public Overrides Function DeleteObjects(poQueryFilter As auditDAO.Queries.Query) As Long
        ' Query-based delete, returning the row count reported by ExecuteNonQuery. A Nothing
        ' filter is replaced by a new, empty Query before the statement is generated.
        Dim nrDeleted As Long = 0

        Try
            Using oCMD = DBConnection.CreateCommand
                oCMD.Transaction = Transaction
                If poQueryFilter Is Nothing Then
                    oCMD.CommandText = CreateDBDeleteStatement(New auditDAO.Queries.Query, New TelreVio.Provider.MSSQLProvider)
                Else
                    oCMD.CommandText = CreateDBDeleteStatement(poQueryFilter, New TelreVio.Provider.MSSQLProvider)
                End If
                moLogger.Trace("DeleteObjects-Query: {0}", oCMD.CommandText)
                nrDeleted = oCMD.ExecuteNonQuery
            End Using
        Catch ex As Exception
            Throw
        Finally
        End Try

        Return nrDeleted
    End Function

    ''' <summary>
    ''' Update einzelner Objekte
    ''' </summary>
    ''' <param name="poInstances"></param>
    Public Overrides Function UpdateObjects(poInstances As IEnumerable(Of T)) As Long
        'template-Object erzeugen
        Dim nrUpdated As Long = 0
        Dim oTemplate As SqlCommand = Nothing
        ' Returns 0 for empty input before building the template, which would otherwise index the
        ' first element.
        If Not poInstances.Any Then Return nrUpdated

        Try
            ' Parameters are defined from the first instance; every instance only fills in values.
            oTemplate = BuildMSSQLUpdateCommand(GetTablename(), poInstances(0))
            '...und in Schleife zum Einsatz bringen
            With oTemplate
                .Connection = DBConnection
                .Transaction = Transaction
                For Each oInstance In poInstances
                    'Update-Condition zuweisen
                    For Each oField As FieldInfo In oInstance.GetType.GetFields
                        Dim oColumnName As String = GetColumnName(oField)
                        If Not String.IsNullOrEmpty(oColumnName) Then
                            ' Both branches must match the column set built by
                            ' BuildMSSQLUpdateCommand. With SavePassword every mapped column has a
                            ' parameter. Without it, PASSWORT and read-only columns have none, so
                            ' assignments to them are skipped.
                            If SavePassword Then
                                If oField.GetValue(oInstance) Is Nothing Then
                                    .Parameters("@" & oColumnName).Value = DBNull.Value
                                ElseIf oColumnName.ToUpper = "PASSWORT" Then
                                    ' The password is never written in clear; it is stored as
                                    ' GetHash of the field's value.
                                    .Parameters("@" & oColumnName).Value = GetHash(oField.GetValue(oInstance))
                                Else
                                    Dim oEncrypted As Encrypted = oField.GetCustomAttribute(GetType(Encrypted))
                                    If oEncrypted Is Nothing OrElse Not oEncrypted.Encrypted Then
                                        .Parameters("@" & oColumnName).Value = oField.GetValue(oInstance)
                                    Else
                                        .Parameters("@" & oColumnName).Value = CryptoHandler.encryptTripleDES(oField.GetValue(oInstance))
                                    End If
                                End If
                            Else
                                If oColumnName.ToUpper <> "PASSWORT" Then
                                    ' The Contains check means a Nothing read-only field, which
                                    ' has no parameter, falls through to the read-only test below
                                    ' and is only logged.
                                    If oField.GetValue(oInstance) Is Nothing AndAlso .Parameters.Contains("@" & oColumnName) Then
                                        .Parameters("@" & oColumnName).Value = DBNull.Value
                                    Else
                                        Dim oEncrypted As Encrypted = oField.GetCustomAttribute(GetType(Encrypted))
                                        If oEncrypted Is Nothing OrElse Not oEncrypted.Encrypted Then
                                            Dim oRoCA As ReadOnlyCA = oField.GetCustomAttribute(GetType(ReadOnlyCA))
                                            If oRoCA Is Nothing OrElse Not oRoCA.ReadOnlyCA Then
                                                .Parameters("@" & oColumnName).Value = oField.GetValue(oInstance)
                                            Else
                                                moLogger.Debug("UpdateObjects.ReadOnlyCA[true]: {0}", oColumnName)
                                            End If
                                        Else
                                            .Parameters("@" & oColumnName).Value = CryptoHandler.encryptTripleDES(oField.GetValue(oInstance))
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next

                    .ExecuteNonQuery()
                    ' Counts instances, not affected rows, as in DeleteObjects.
                    nrUpdated += 1
                Next
            End With
        Catch ex As Exception
            ' Logs the message and rethrows unchanged; the Finally still disposes the template.
            moLogger.Error(ex.Message)
            Throw
        Finally
            If oTemplate IsNot Nothing Then oTemplate.Dispose()
        End Try
        Return nrUpdated
    End Function

    Private Function BuildMSSQLUpdateCommand(psTablename As String, poObject As Object) As SqlCommand
        Dim oTemplate As SqlCommand = Nothing
        Dim oColumnNames As New List(Of String)
        Dim oParameterNames As New List(Of String)
        Dim oColumnDBTypes As New List(Of SqlDbType)
        Dim sCondition As String = ""

        'Prüfen ob Object befüllt ist um aus den gefüllten SpaltenNamen die SQL-Parameternamen generieren
        For Each oField As FieldInfo In poObject.GetType.GetFields
            Dim oColumnName As String = GetColumnName(oField)
            If Not String.IsNullOrEmpty(oColumnName) Then

                Dim oKeyColumn As KeyColumn = oField.GetCustomAttribute(GetType(KeyColumn))
                'Schlüssel gefunden
                If oKeyColumn IsNot Nothing Then
                    sCondition = oColumnName & " = @" & oColumnName
                End If

                If SavePassword Then
                    oColumnNames.Add(oColumnName & " = @" & oColumnName)
                    oParameterNames.Add("@" & oColumnName)
                    oColumnDBTypes.Add(MSSQLTypeConverter.GetMSSQLType(oField.FieldType))
                Else
                    If oColumnName.ToUpper <> "PASSWORT" Then
                        Dim oRoCA As ReadOnlyCA = oField.GetCustomAttribute(GetType(ReadOnlyCA))
                        If oRoCA Is Nothing OrElse Not oRoCA.ReadOnlyCA Then
                            oColumnNames.Add(oColumnName & " = @" & oColumnName)
                            oParameterNames.Add("@" & oColumnName)
                            oColumnDBTypes.Add(MSSQLTypeConverter.GetMSSQLType(oField.FieldType))
                        End If
                    End If
                End If
            End If
        Next

        ' Throws when no KeyColumn field exists, so an update can never run without a WHERE
        ' clause.
        If sCondition = "" Then
            Throw New Exception("BuildMSSQLUpdateCommand: Kein Schlüsselfeld im Object vorhanden")
        Else
            oTemplate = New SqlCommand(String.Format("Update  [{0}] SET {1} WHERE {2}", psTablename, String.Join(",", oColumnNames), sCondition))
        End If

        For nCnt As Integer = 0 To (oParameterNames.Count - 1)
            oTemplate.Parameters.Add(oParameterNames(nCnt), oColumnDBTypes(nCnt))
        Next

        Return oTemplate

    End Function

    ''' <summary>
    ''' Update aufgrund einer Query
    ''' </summary>
    ''' <param name="poQueryFilter"></param>
    Public Overrides Function UpdateObjects(poQueryFilter As auditDAO.Queries.Query) As Long

        ' Query-based update, returning the rows affected reported by ExecuteNonQuery. The
        ' statement text is generated only when a filter is given.
        Dim nrUpdated As Long = 0

        Try
            Using oCMD = DBConnection.CreateCommand
                oCMD.Transaction = Transaction

                If poQueryFilter IsNot Nothing Then
                    oCMD.CommandText = CreateDBUpdateStatement(poQueryFilter, New TelreVio.Provider.MSSQLProvider)
                End If
                moLogger.Trace("UpdateObjects-Query: {0}", oCMD.CommandText)
                nrUpdated = oCMD.ExecuteNonQuery
            End Using
        Catch ex As Exception
            Throw
        Finally
        End Try

        Return nrUpdated

    End Function

    ''' <summary>
    ''' Insert einzelner Objekte
    ''' </summary>
    ''' <param name="poInstances"></param>
    Public Overrides Function InsertObjects(poInstances As IEnumerable(Of T)) As Long

        'template-Object erzeugen
        Dim nrInserted As Long = 0
        ' Empty input returns 0 before the template is built from the first element.
        If Not poInstances.Any Then Return nrInserted
        ' Built outside the Try, so a failure while building leaves nothing to dispose and
        ' propagates directly.
        Dim oTemplate As SqlCommand = BuildMSSQLInsertCommand(GetTablename(), poInstances(0))
        '...und in Schleife zum Einsatz bringen
        Try
            With oTemplate
                .Connection = DBConnection
                .Transaction = Transaction
                For Each oInstance In poInstances
                    'Parameterwerte zuweisen
                    For Each oField As FieldInfo In oInstance.GetType.GetFields
                        Dim oColumnName As String = GetColumnName(oField)

                        If Not String.IsNullOrEmpty(oColumnName) Then
                            ' Inserts write every mapped column, including PASSWORT and read-only
                            ' fields, whatever SavePassword is. Nothing becomes DBNull, and a
                            ' password is always hashed.
                            If oField.GetValue(oInstance) Is Nothing Then
                                .Parameters("@" & oColumnName).Value = DBNull.Value
                            Else
                                If oColumnName.ToUpper = "PASSWORT" Then
                                    .Parameters("@" & oColumnName).Value = GetHash(oField.GetValue(oInstance))
                                Else
                                    Dim oEncrypted As Encrypted = oField.GetCustomAttribute(GetType(Encrypted))
                                    If oEncrypted Is Nothing OrElse Not oEncrypted.Encrypted Then
                                        .Parameters("@" & oColumnName).Value = oField.GetValue(oInstance)
                                    Else
                                        .Parameters("@" & oColumnName).Value = CryptoHandler.encryptTripleDES(oField.GetValue(oInstance))
                                    End If
                                End If
                            End If
                        End If
                    Next

                    .ExecuteNonQuery()
                    nrInserted += 1
                Next
            End With
        Catch ex As Exception
            Throw
        Finally
            If oTemplate IsNot Nothing Then oTemplate.Dispose()
        End Try
        Return nrInserted
    End Function

    Private Function BuildMSSQLInsertCommand(psTablename As String, poObject As Object) As SqlCommand
        Dim oTemplate As SqlCommand = Nothing
        Dim oColumnNames As New List(Of String)
        Dim oParameterNames As New List(Of String)
        Dim oColumnDBTypes As New List(Of SqlDbType)

        'Prüfen ob Object befüllt ist um aus den gefüllten SpaltenNamen die SQL-Parameternamen generieren
        For Each oField As FieldInfo In poObject.GetType.GetFields
            Dim oColumnName As String = GetColumnName(oField)
            If Not String.IsNullOrEmpty(oColumnName) Then
                oColumnNames.Add(oColumnName)
                oParameterNames.Add("@" & oColumnName)
                oColumnDBTypes.Add(MSSQLTypeConverter.GetMSSQLType(oField.FieldType))
            End If
        Next

        oTemplate = New SqlCommand(String.Format("INSERT INTO  [{0}] ({1}) VALUES ({2})", psTablename, String.Join(",", oColumnNames), String.Join(",", oParameterNames)))

        For nCnt As Integer = 0 To (oColumnNames.Count - 1)
            oTemplate.Parameters.Add(oParameterNames(nCnt), oColumnDBTypes(nCnt))
        Next

        Return oTemplate
    End Function

    ''' <summary>
    ''' Builds one new T per result row through its parameterless constructor and fills every mapped
    ''' field from the column of the same name. Every mapped column must therefore appear in the
    ''' result set.
    ''' </summary>
    Public Overrides Function SelectObjects(poQueryFilter As auditDAO.Queries.Query) As IEnumerable(Of T)
        Dim oCMD As SqlCommand = Nothing
        Dim oDR As SqlDataReader = Nothing
        Dim oObjects As List(Of T) = Nothing

        Try
            oCMD = DBConnection.CreateCommand
            oCMD.Transaction = Transaction

            If poQueryFilter Is Nothing Then
                oCMD.CommandText = CreateDBSelectStatement(New auditDAO.Queries.Query, New TelreVio.Provider.MSSQLProvider)
            Else
                oCMD.CommandText = CreateDBSelectStatement(poQueryFilter, New TelreVio.Provider.MSSQLProvider)
            End If
            moLogger.Trace("SelectObjects: {0}", oCMD.CommandText)

            oDR = oCMD.ExecuteReader
            Try
                oObjects = New List(Of T)
                While oDR.Read
                    Dim oObject As T = Activator.CreateInstance(GetType(T))
                    For Each oField As FieldInfo In oObject.GetType.GetFields
                        Dim oColumnName As String = GetColumnName(oField)
                        If Not String.IsNullOrWhiteSpace(oColumnName) Then
                            ' Indexing a SqlDataReader by a name not in the result set throws
                            ' IndexOutOfRangeException, which is rethrown to the caller.
                            Dim oValue As Object = oDR(oColumnName)
                            ' if DBNull => Nothing 
                            ' only if DB can not deliver some expected values!
                            If oValue Is DBNull.Value Then oValue = Nothing
                            ' When SelectPasswordHash is False, the password field is set to
                            ' Nothing instead of the stored hash.
                            If oColumnName.ToUpper = "PASSWORT" Then
                                If Not SelectPasswordHash Then oValue = Nothing
                                oField.SetValue(oObject, oValue)
                            Else
                                'wenn verschlüsselt, dann entschlüsseln
                                Dim oEncrypted As Encrypted = oField.GetCustomAttribute(GetType(Encrypted))
                                If oEncrypted Is Nothing OrElse Not oEncrypted.Encrypted Then
                                    oField.SetValue(oObject, oValue)
                                Else
                                    ' Encrypted columns are decrypted on load. DBNull has already
                                    ' become Nothing before the decrypt call.
                                    oField.SetValue(oObject, CryptoHandler.decryptTripleDES(oValue))
                                End If
                            End If
                        End If
                    Next
                    oObjects.Add(oObject)
                End While

            Catch ex As Exception
                Throw
            Finally
                ' The reader is closed in Finally, so the connection is free for the next command
                ' even when mapping fails midway.
                oDR.Close()
            End Try
        Catch ex As Exception
            Throw
        Finally
            If Not oCMD Is Nothing Then oCMD.Dispose()
        End Try

        ' Returns a fully loaded list, which is empty when no row matched.
        Return oObjects
    End Function

#End Region
#Region "Constructor"

    ''' <summary>
    ''' Only stores the connection string; no connection exists until BeginTransaction or a caller
    ''' assigns DBConnection.
    ''' </summary>
    Public Sub New(psConnectionString As String)
        MyBase.New()

        msConnectionString = psConnectionString

    End Sub

#End Region

End Class
