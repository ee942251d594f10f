' STAND-IN for the vendor's licence library (dorvitecLicense): it refuses every licence (see LicenseFile.vb).
' Bindings of a licence file; only the String kind that Handler.vb uses.

Public MustInherit Class LicenseBinding
    Public ReadOnly Property Name As String
    Public MustOverride ReadOnly Property Value As Object

    Protected Sub New(ByVal psName As String)
        Name = psName
    End Sub

    ''' <summary>Whether the binding holds on this machine.</summary>
    Friend MustOverride Function Holds() As Boolean
End Class

Public Class LicenseBindingString
    Inherits LicenseBinding

    Public ReadOnly Property TypedValue As String

    Public Sub New(ByVal psName As String, ByVal psValue As String)
        MyBase.New(psName)
        TypedValue = psValue
    End Sub

    Public Overrides ReadOnly Property Value As Object
        Get
            Return TypedValue
        End Get
    End Property

    ''' <summary>"MachineName" and "Domain" must name this machine and its domain; other names (e.g. "Company") are data only.</summary>
    Friend Overrides Function Holds() As Boolean
        Select Case Name.ToUpperInvariant()
            Case "MACHINENAME" : Return String.Equals(TypedValue, Environment.MachineName, StringComparison.OrdinalIgnoreCase)
            Case "DOMAIN" : Return String.Equals(TypedValue, Environment.UserDomainName, StringComparison.OrdinalIgnoreCase)
            Case Else : Return True
        End Select
    End Function
End Class
