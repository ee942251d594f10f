Namespace Attributes

    ''' <summary>
    ''' Tabellenname einer Record-Klasse
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class, Inherited:=False)>
    Public Class Table
        Inherits Attribute

        Public ReadOnly Property Name As String

        Public Sub New(psName As String)
            Name = psName
        End Sub
    End Class

    ''' <summary>
    ''' Feld ist eine Spalte der Tabelle (Spaltenname = Feldname)
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field)>
    Public Class Column
        Inherits Attribute
    End Class

    ''' <summary>
    ''' Feld ist der Schlüssel der Tabelle
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field)>
    Public Class KeyColumn
        Inherits Attribute
    End Class

    ''' <summary>
    ''' Spalte wird verschlüsselt gespeichert
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field)>
    Public Class Encrypted
        Inherits Attribute

        Public ReadOnly Property Encrypted As Boolean

        Public Sub New(pbEncrypted As Boolean)
            Encrypted = pbEncrypted
        End Sub
    End Class

    ''' <summary>
    ''' Spalte wird vom Client nicht geändert (Update lässt sie aus)
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field)>
    Public Class ReadOnlyCA
        Inherits Attribute

        Public ReadOnly Property ReadOnlyCA As Boolean

        Public Sub New(pbReadOnlyCA As Boolean)
            ReadOnlyCA = pbReadOnlyCA
        End Sub
    End Class

    ''' <summary>
    ''' Tabellen, deren Zeilen beim Löschen eines Datensatzes mit gelöscht werden
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class, Inherited:=False)>
    Public Class DependentChilds
        Inherits Attribute

        Public ReadOnly Property TableTypes As Type()

        Public Sub New(ParamArray poTableTypes As Type())
            TableTypes = poTableTypes
        End Sub
    End Class

    ''' <summary>
    ''' Fremdschlüssel auf die Eltern-Tabelle
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field)>
    Public Class DependentParent
        Inherits Attribute

        Public ReadOnly Property ParentType As Type

        Public Sub New(poParentType As Type)
            ParentType = poParentType
        End Sub
    End Class

End Namespace
