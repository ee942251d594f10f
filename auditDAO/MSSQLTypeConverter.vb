''' <summary>
''' Ordnet .NET-Typen den SQL Server-Typen zu
''' </summary>
Public Class MSSQLTypeConverter

    Public Shared Function GetMSSQLType(poType As Type) As SqlDbType
        ' Matches only the exact type: a Nullable(Of Integer), an enum or a subclass finds no
        ' Case, so GetType(Integer?) falls through to the Throw below.
        Select Case poType
            Case GetType(Guid) : Return SqlDbType.UniqueIdentifier
            Case GetType(String) : Return SqlDbType.NVarChar
            Case GetType(Integer) : Return SqlDbType.Int
            Case GetType(Long) : Return SqlDbType.BigInt
            Case GetType(Boolean) : Return SqlDbType.Bit
            Case GetType(Double) : Return SqlDbType.Float
            Case GetType(Decimal) : Return SqlDbType.Decimal
            Case GetType(DateTime) : Return SqlDbType.DateTime
            Case GetType(Byte()) : Return SqlDbType.VarBinary
        End Select
        ' Any type without a Case ends here, so callers get an ArgumentException naming the type
        ' instead of a default SqlDbType.
        Throw New ArgumentException("GetMSSQLType: Typ wird nicht unterstützt: " & poType.FullName)
    End Function

End Class
