Namespace Queries

    Public Enum ConditionOperators
        Equal
        NotEqual
        Less
        LessOrEqual
        Greater
        GreaterOrEqual
        [Like]
    End Enum

    ''' <summary>
    ''' Eine Bedingung: Spalte, Vergleich, Wert
    ''' </summary>
    Public Class WhereCondition
        Public Column As String
        Public [Operator] As ConditionOperators = ConditionOperators.Equal
        Public Value As Object

        Public Sub New()
        End Sub

        Public Sub New(psColumn As String, poOperator As ConditionOperators, poValue As Object)
            Column = psColumn
            [Operator] = poOperator
            Value = poValue
        End Sub
    End Class

    ''' <summary>
    ''' Ein zu setzender Wert beim Update über eine Query
    ''' </summary>
    Public Class SetValue
        Public Column As String
        Public Value As Object

        Public Sub New()
        End Sub

        Public Sub New(psColumn As String, poValue As Object)
            Column = psColumn
            Value = poValue
        End Sub
    End Class

    ''' <summary>
    ''' Zeilen, die irgendeine der Bedingungen erfüllen; ohne Bedingung alle Zeilen
    ''' </summary>
    Public Class Query
        Public OrConditions As New List(Of WhereCondition)
        Public SetValues As New List(Of SetValue)
    End Class

End Namespace
