' STAND-IN for the vendor's licence library (dorvitecLicense), which cannot be had here, nor its signing key.
' It refuses EVERY licence: VerifySignature and VerifyFileSignatures always answer False, so the licence check
' of auditServiceLicense.Handler stays in force. Only the members that Handler.vb calls are here.
' It reads a plain XML file:
'   <License createdAt="2026-01-31T12:00:00" firstStartup="...">
'     <Key name="License.Version" type="Double">2.0</Key>       (type: a System type name, default String)
'     <Binding name="Company">...</Binding>                      (a String binding)
'   </License>
Imports System.Globalization
Imports System.Xml.Linq

Public Class LicenseFile

    Private ReadOnly moKeys As New Dictionary(Of String, LicenseKey)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly moBindings As New List(Of LicenseBinding)
    Private ReadOnly mdFirstStartup As Date?

    Public ReadOnly Property CreatedAt As Date

    Private Sub New(ByVal poRoot As XElement)
        If poRoot.Name.LocalName <> "License" Then
            Throw New FormatException("Keine Lizenzdatei: Wurzelelement '" & poRoot.Name.LocalName & "'")
        End If
        CreatedAt = ParseDate(poRoot.Attribute("createdAt"))
        If poRoot.Attribute("firstStartup") IsNot Nothing Then mdFirstStartup = ParseDate(poRoot.Attribute("firstStartup"))
        For Each loKey As XElement In poRoot.Elements("Key")
            Dim lsType As String = If(loKey.Attribute("type")?.Value, "String")
            Dim loValue As Object = Convert.ChangeType(loKey.Value, Type.GetType("System." & lsType, True), CultureInfo.InvariantCulture)
            moKeys(loKey.Attribute("name").Value) = New LicenseKey(loKey.Attribute("name").Value, loValue)
        Next
        For Each loBinding As XElement In poRoot.Elements("Binding")
            moBindings.Add(New LicenseBindingString(loBinding.Attribute("name").Value, loBinding.Value))
        Next
    End Sub

    Public Shared Function Load(ByVal psPath As String) As LicenseFile
        Return New LicenseFile(XDocument.Load(psPath).Root)
    End Function

    ''' <summary>Always False: without the vendor's library no signature can be verified, so every licence is refused.</summary>
    Public Function VerifySignature(ByVal psPublicKey As String) As Boolean
        Return False
    End Function

    ''' <summary>Always False, for the same reason as VerifySignature.</summary>
    Public Function VerifyFileSignatures(ByVal psDirectory As String, ByVal psPublicKey As String) As Boolean
        Return False
    End Function

    Public Function LicenseKeyExists(ByVal psName As String) As Boolean
        Return moKeys.ContainsKey(psName)
    End Function

    Public Function GetLicenseKey(ByVal psName As String) As LicenseKey
        Return moKeys(psName)
    End Function

    ''' <summary>The first start recorded in the file; throws when the file records none.</summary>
    Public Function GetFirstStartupDate() As Date
        If Not mdFirstStartup.HasValue Then Throw New InvalidOperationException("Kein Erststartdatum in der Lizenzdatei")
        Return mdFirstStartup.Value
    End Function

    Public ReadOnly Property LicenseBindings As List(Of LicenseBinding)
        Get
            Return moBindings
        End Get
    End Property

    Public Function GetLicenseBinding(ByVal psName As String) As LicenseBinding
        Return moBindings.Find(Function(loBinding) String.Equals(loBinding.Name, psName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>True when every binding holds on this machine (see LicenseBinding.Holds).</summary>
    Public Function CheckBindings() As Boolean
        Return moBindings.TrueForAll(Function(loBinding) loBinding.Holds())
    End Function

    Private Shared Function ParseDate(ByVal poAttribute As XAttribute) As Date
        Return Date.Parse(poAttribute.Value, CultureInfo.InvariantCulture)
    End Function

End Class

Public Class LicenseKey
    Public ReadOnly Property Name As String
    Public ReadOnly Property Value As Object

    Public Sub New(ByVal psName As String, ByVal poValue As Object)
        Name = psName
        Value = poValue
    End Sub
End Class
