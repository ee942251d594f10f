''' <summary>
''' Das Datenbankschema (Schema.sql, eingebettete Ressource)
''' </summary>
Public Class Schema

    ''' <summary>
    ''' Liefert das SQL-Skript mit allen CREATE TABLE-Anweisungen
    ''' </summary>
    Public Shared Function Script() As String
        Using loStream = GetType(Schema).Assembly.GetManifestResourceStream("auditDAO.Schema.sql")
            Using loReader As New IO.StreamReader(loStream, Text.Encoding.UTF8)
                Return loReader.ReadToEnd()
            End Using
        End Using
    End Function

End Class
