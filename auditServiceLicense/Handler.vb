' Loads a signed license file and exposes its keys and bindings. It also checks the license
' against values kept in the local machine registry. The constructor verifies the signature, file
' signatures, scope and bindings, then copies each key into a private field through GetKey, so the
' read-only properties only return cached values. Callers then run the Check functions, which
' compare the license's creation date, vendor and customer with encrypted registry values, and
' create or replace those values. All three Check functions share one registry subkey under HKLM,
' so the process needs write access there.
Imports dorvitecLicense

Imports System.IO

Public Class Handler

#Region "Members"
    Private _mohfpLicenseFile As dorvitecLicense.LicenseFile
    ''' <summary>
    ''' The logger name is "Application." followed by this class's full type name, taken by
    ''' reflection from the current method.
    ''' </summary>
    Private Shared ReadOnly moLogger As NLog.ILogger = NLog.LogManager.GetLogger("Application." & System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType.ToString())

    ''' <summary>
    ''' Set to 1 Jan 1900 when the license library cannot return a first startup date, so this field
    ''' is never left at its default after construction.
    ''' </summary>
    Private _FirstStartDate As Date = Nothing
    Private _TrialPeriod As Long = 0
    Private _ExpiryDate As Date = Nothing
    Private _CreateDate As Date = Nothing
    Private _Description As String = ""
    Private _Edition As String = ""
    Private _Scope As String = ""

    Private _EnableDemo As Boolean = False

    Private _BindingCustomer As String = ""
    Private _BindingCustomerReplace As Boolean
    ''' <summary>
    ''' Version 1 files copy the WinUsers list unchanged. Version 2 files rebuild it as "USER|flags"
    ''' entries in SetLicenseBindings.
    ''' </summary>
    Private _BindingCustomerWinUsers() As String

    Private _BindingVendorTemplates() As String
    Private _BindingVendor As String
    Private _BindingVendorReplace As Boolean

    Private _Filepath As String
    Private _Filename As String
    Private _LicenseVersion As Double

    ''' <summary>
    ''' Public key that every signature check in the constructor verifies against; a file signed
    ''' with any other key is rejected.
    ''' </summary>
    Private Const PublicVendorKey As String = "<RSAKeyValue><Modulus>oaumWDVr2qzX2Ln0SP13zL/1HkD27D4kiI7b2IDhIwod1GLbALzalFdXurV3OsdikcN6t0dHVd3LeTcBqHPx9OtSbF73saGklYwiAbgjpW+eQ6oJw4l/deRKR15ZmDyEbV07E1ud/SoBp5G06oGi5VEozJsj02YnwQgBkOiS55eGJXnpi7DHbPgiRDuj406SATOXuTUH029nM3TfzshjnVR+5IuM8aEgv4Ged1lgsE1aXThm8J4/kcjjamHM62CTosLBorob0RTZXbT0SE/r9x87Li3JkIzQElv/JncLkBChY5shyXWlOq9I7lPkd9LNn0ygOBqrGLCdB7gTGoEWDDPG2pnjC5Z6SHrssE/MXo+6atVs8vwgy3oO0nf8rb6w04iNP8lTBmnOOb8kQz1KO4tdr4PY7wecfECPgicTseJdQXKS1tWNDM2+VPXhFGDyrp5q8uRUqfe8ne9A3CaZZtA4bedtFlOQEOw1KQThrfck8MBFdWBgndWexdZkEMx4/XwNfJ+7N13sCBALi4aWnf+1LQHQ6Cdosqzu+vcrJMxCUcqkBJ/4cLAvYQNipa3EwtimnwhWMAdF7mxuUPiPK0JJu+YaQj5senrdqT2uMxnnrw19Dna2oMVP3ThZViBNLBiiGoGDAgUc/X52oMJri4LsR2ccpS4o0OOx0V8sKP0=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Throws on the first failed check, so a constructed Handler always holds a verified license
    ''' with the expected scope and matching bindings. The checks run in order: file exists, license
    ''' signature, file signatures, scope key present, scope value, version, bindings.
    ''' </summary>
    Public Sub New(ByVal psLicenseDir As String, ByVal psLicenseFile As String)

        _Filepath = psLicenseDir
        _Filename = psLicenseFile

        Dim lsLicensePath As String = Path.Combine(psLicenseDir, psLicenseFile)

        If Not File.Exists(lsLicensePath) Then
            Throw New Exception("Lizenzdatei '" & lsLicensePath & "' nicht gefunden!")
        End If

        ' Everything below reads from this loaded file, so the signature checks that follow must
        ' stay ahead of any key reads.
        _mohfpLicenseFile = dorvitecLicense.LicenseFile.Load(lsLicensePath)

        If Not _mohfpLicenseFile.VerifySignature(PublicVendorKey) Then
            Throw New Exception("Invalid license file '" & psLicenseFile & "'!")
        End If

        ' The directory gets a trailing backslash appended before it is passed on, so psLicenseDir
        ' should not already end with one.
        If Not _mohfpLicenseFile.VerifyFileSignatures(psLicenseDir & "\", PublicVendorKey) Then
            Throw New Exception("Invalid file signature in '" & psLicenseFile & "'!")
        End If

        If Not _mohfpLicenseFile.LicenseKeyExists("License.Scope") Then
            Throw New Exception("Lizenzschlüssel 'License.Scope' fehlt!")
        End If

        ' Only the exact scope string is accepted; a comparison with different case or extra
        ' whitespace fails.
        If _mohfpLicenseFile.GetLicenseKey("License.Scope").Value.ToString <> "dorvitec auditService" Then
            Throw New Exception("Invalid license scope!")
        End If

        ' If the version key is missing or empty, GetKey returns 1, so older files without a
        ' version follow the version 1 path.
        _LicenseVersion = GetKey("License.Version", 1)

        If _LicenseVersion = 1I Then
            _BindingCustomerWinUsers = Split(GetKey("Binding.Customer.WinUsers", "").ToString, ",")
        Else
            ' Any version other than 1 must be handled by SetLicenseBindings, which supports only
            ' 2. A version such as 3 therefore stops construction here.
            If Not SetLicenseBindings() Then
                Throw New Exception("Invalid license version!")
            End If
        End If

        _BindingVendorTemplates = Split(GetKey("Binding.Vendor.Templates", "").ToString, ",")
        _BindingVendor = GetKey("Binding.Vendor", "").ToString

        ' These short key names hold the replace flags that callers pass to CheckBinding_Customer
        ' and CheckBinding_Vendor to let a differing license overwrite the stored registry value.
        _BindingCustomerReplace = GetKey("B.C.R", False)
        _BindingVendorReplace = GetKey("B.V.R", False)

        Try
            _FirstStartDate = _mohfpLicenseFile.GetFirstStartupDate()
        Catch ex As Exception
            _FirstStartDate = DateSerial(1900, 1, 1)
        End Try
        _TrialPeriod = GetKey("License.TrialPeriod", 0)
        ' When the key is absent, Nothing converts to Date.MinValue.
        _ExpiryDate = GetKey("License.ExpiryDate", Nothing)
        _Description = GetKey("License.Description", "")
        _Edition = GetKey("License.Edition", "")

        _EnableDemo = GetKey("Application.EnableDemo", False)

        _Scope = GetKey("License.Scope", "")

        ' If the library's binding check fails, the exception message lists every binding as
        ' Name=Value, so the log shows which binding differs from this machine.
        If Not _mohfpLicenseFile.CheckBindings Then
            ' build info string about the license bindinngs
            Dim lsLicenseBindings As New List(Of String)

            For Each lpBinding As LicenseBinding In _mohfpLicenseFile.LicenseBindings
                lsLicenseBindings.Add(lpBinding.Name & "=" & lpBinding.Value.ToString)
            Next

            Throw New Exception("Invalid bindings (" & String.Join(", ", lsLicenseBindings.ToArray) & ") in file '" & psLicenseFile & "'")
        End If

        ' The customer name comes from the "Company" binding, not from a key, and is read only
        ' after CheckBindings has passed.
        _BindingCustomer = CType(_mohfpLicenseFile.GetLicenseBinding("Company"), LicenseBindingString).TypedValue

    End Sub
#End Region

#Region "Private methods"
    ''' <summary>
    ''' Builds the version 2 user list by merging the WinUsers key with the role lists, all
    ''' uppercased so that matching ignores case. Returns False for any version other than 2, and
    ''' the constructor then throws.
    ''' </summary>
    Private Function SetLicenseBindings() As Boolean
        Dim lbSuccess As Boolean = True
        If _LicenseVersion = 2.0 Then
            Dim i As Object
            Dim lsWinUser As Object
            Dim lsWinLogins() As String = Split(GetKey("Binding.Customer.WinUsers", ""), ",")
            For i = 0 To lsWinLogins.Count - 1
                lsWinLogins(i) = lsWinLogins(i).ToUpper
            Next i
            Dim lsAMLogins() As String = Split(GetKey("License.Client.AM_Users", ""), ",")
            For i = 0 To lsAMLogins.Count - 1
                lsAMLogins(i) = lsAMLogins(i).ToUpper
            Next i
            Dim lsAEDLogins() As String = Split(GetKey("License.Client.AE_DeveloperUsers", ""), ",")
            For i = 0 To lsAEDLogins.Count - 1
                lsAEDLogins(i) = lsAEDLogins(i).ToUpper
            Next i
            Dim lsAEMLogins() As String = Split(GetKey("License.Client.AE_ManagerUsers", ""), ",")
            For i = 0 To lsAEMLogins.Count - 1
                lsAEMLogins(i) = lsAEMLogins(i).ToUpper
            Next i
            Dim lsAERLogins() As String = Split(GetKey("License.Client.AE_ReporterUsers", ""), ",")
            For i = 0 To lsAERLogins.Count - 1
                lsAERLogins(i) = lsAERLogins(i).ToUpper
            Next i

            ' Each user gets "|", then "m" if listed in AM_Users, then at most one of e3, e2 or
            ' e1. Developer outranks manager, which outranks reporter. Example: WinUsers "u1,u2",
            ' AM_Users "U1", AE_DeveloperUsers "u2", AE_ReporterUsers "u2" gives "U1|m,U2|e3".
            Dim lsNewFormat As String = ""
            For Each lsWinUser In lsWinLogins
                lsNewFormat = lsNewFormat + lsWinUser + "|"
                If lsAMLogins.Contains(lsWinUser) Then lsNewFormat = lsNewFormat + "m"
                If lsAEDLogins.Contains(lsWinUser) Then
                    lsNewFormat = lsNewFormat + "e3"
                ElseIf lsAEMLogins.Contains(lsWinUser) Then
                    lsNewFormat = lsNewFormat + "e2"
                ElseIf lsAERLogins.Contains(lsWinUser) Then
                    lsNewFormat = lsNewFormat + "e1"
                End If
                lsNewFormat = lsNewFormat + ","
            Next lsWinUser
            ' Drops the comma appended after the last user before the string is split back into an
            ' array.
            lsNewFormat = Left(lsNewFormat, Len(lsNewFormat) - 1)

            _BindingCustomerWinUsers = Split(lsNewFormat, ",")
        Else
            lbSuccess = False
        End If
        Return lbSuccess
    End Function
    ''' <summary>
    ''' Returns the key's value as an untyped Object, or DefaultValue when the key is absent or its
    ''' value is Nothing. Callers rely on implicit conversion to the field's type.
    ''' </summary>
    Private Function GetKey(ByVal psName As String, ByVal DefaultValue As Object) As Object
        Dim loReturn As Object
        loReturn = DefaultValue


        If _mohfpLicenseFile.LicenseKeyExists(psName) Then
            loReturn = CType(_mohfpLicenseFile.GetLicenseKey(psName).Value, Object)
            If loReturn Is Nothing Then
                loReturn = DefaultValue
            End If
        Else
            loReturn = DefaultValue
        End If

        Return loReturn
    End Function
#End Region

#Region "Properties"
    Public ReadOnly Property BindingCustomerReplace() As Boolean
        Get
            Return _BindingCustomerReplace
        End Get
    End Property

    Public ReadOnly Property BindingVendorReplace() As Boolean
        Get
            Return _BindingVendorReplace
        End Get
    End Property

    Public ReadOnly Property BindingCustomerWinUsers() As String()
        Get
            Return _BindingCustomerWinUsers
        End Get
    End Property

    Public ReadOnly Property BindingVendorTemplates() As String()
        Get
            Return _BindingVendorTemplates
        End Get
    End Property

    Public ReadOnly Property BindingVendor() As String
        Get
            Return _BindingVendor
        End Get
    End Property

    ''' <summary>
    ''' Unlike the properties, this reads the license file on each call. The key name embeds the
    ''' argument, so "X" reads "Binding.Vendor.Template.X.Customer.WinUsers", split on commas.
    ''' </summary>
    Public Function BindingVendorTemplateCustomerWinLogins(psTemplateBinding As String) As String()
        Dim lsTemplateWinUsers() As String = Split(GetKey("Binding.Vendor.Template." & psTemplateBinding & ".Customer.WinUsers", ""), ",")

        Return lsTemplateWinUsers
    End Function

    Public ReadOnly Property Description() As String
        Get
            Return _Description
        End Get
    End Property

    Public ReadOnly Property Edition() As String
        Get
            Return _Edition
        End Get
    End Property

    Public ReadOnly Property ExpiryDate() As Date
        Get
            Return _ExpiryDate
        End Get
    End Property

    ''' <summary>
    ''' Read directly from the license file rather than from a cached field. The Check functions use
    ''' it as the license's date.
    ''' </summary>
    Public ReadOnly Property CreatedAt() As Date
        Get
            Return _mohfpLicenseFile.CreatedAt
        End Get
    End Property

    Public ReadOnly Property Scope() As String
        Get
            Return _Scope
        End Get
    End Property

    Public ReadOnly Property TrialPeriod() As Long
        Get
            Return _TrialPeriod
        End Get
    End Property

    Public ReadOnly Property BindingCustomer() As String
        Get
            Return _BindingCustomer
        End Get
    End Property
    Public ReadOnly Property Filepath() As String
        Get
            Return _Filepath
        End Get
    End Property

    Public ReadOnly Property Filename() As String
        Get
            Return _Filename
        End Get
    End Property

#End Region

#Region "Checks"

    ''' <summary>
    ''' Compares the license creation date with the date stored in the registry. Returns False when
    ''' the license is older than the stored one and puts the stored date and time in
    ''' psLicenseCreatedAtInReg. Otherwise returns True, and a newer license replaces the stored
    ''' date and sets the new-license marker.
    ''' </summary>
    Public Function CheckLicenseCreateDate(ByRef psLicenseCreatedAtInReg As String, ByVal pbLogEvent As Boolean) As Boolean
        moLogger.Trace("CheckLicenseCreateDate.ENTER")
        Dim lbReturn As Boolean = True
        Dim lsDefaultCulture As IFormatProvider = Globalization.CultureInfo.InvariantCulture

        Using licRegObj As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.CreateSubKey("Software\VB and VBA Program Settings\7624C35B-0ED3-44C0-8811-0EE653E40FDC\")
            Dim licReg As Microsoft.Win32.RegistryKey = licRegObj
            Dim lsRegistryDateTime As String = licReg.GetValue("2EBC6CF2-0D6B-4CA0-9C67-E05A75EC6D7C", "").ToString
            ' On the first run, no date is stored yet. The license's own date is saved encrypted
            ' and the new-license marker is set, so the comparison below finds the two equal.
            If String.IsNullOrWhiteSpace(lsRegistryDateTime) Then
                lsRegistryDateTime = CreatedAt.ToString("dd.MM.yyyy HH:mm:ss")
                moLogger.Debug("CheckLicenseCreateDate:lsNewRegestryDate: {0}", lsRegistryDateTime)
                licReg.SetValue("2EBC6CF2-0D6B-4CA0-9C67-E05A75EC6D7C", helper.CryptoHandler.encryptTripleDES(lsRegistryDateTime))
                licReg.SetValue("9C7C8E57-EA10-4754-9C29-847E51737A94", "1")    ' merker für neue lizenz!
            Else
                lsRegistryDateTime = helper.CryptoHandler.decryptTripleDES(lsRegistryDateTime)
                Dim lsVerifyDateTime As Date
                ' A stored value that is not in the exact format is parsed by the
                ' culture-dependent Date conversion and written back in canonical form. If that
                ' parsing fails too, the license date is used instead, and the comparison treats
                ' them as equal.
                If Not DateTime.TryParseExact(lsRegistryDateTime, "dd.MM.yyyy HH:mm:ss", lsDefaultCulture, Globalization.DateTimeStyles.None, lsVerifyDateTime) Then
                    Try
                        lsVerifyDateTime = lsRegistryDateTime
                        lsRegistryDateTime = lsVerifyDateTime.ToString("dd.MM.yyyy HH:mm:ss")
                        licReg.SetValue("2EBC6CF2-0D6B-4CA0-9C67-E05A75EC6D7C", helper.CryptoHandler.encryptTripleDES(lsRegistryDateTime))
                    Catch ex As Exception
                        lsRegistryDateTime = CreatedAt.ToString("dd.MM.yyyy HH:mm:ss")
                    End Try
                End If
            End If
            moLogger.Debug("CheckLicenseCreateDate:lsRegistryDateTime: {0}", lsRegistryDateTime)
            Dim lsDateConvertToDatetime As Date = Date.ParseExact(lsRegistryDateTime, "dd.MM.yyyy HH:mm:ss", lsDefaultCulture)
            moLogger.Debug("CheckLicenseCreateDate:lsLicenseDateTime: " & CreatedAt.ToString("dd.MM.yyyy HH:mm:ss"))
            ' CreatedAt is formatted and parsed again so that it is cut to whole seconds, like the
            ' stored string. Without that step, milliseconds would make an unchanged license
            ' compare as newer.
            Dim liDateCompare As Integer = Date.Compare(Date.ParseExact(CreatedAt.ToString("dd.MM.yyyy HH:mm:ss"), "dd.MM.yyyy HH:mm:ss", lsDefaultCulture), lsDateConvertToDatetime)
            moLogger.Debug("CheckLicenseCreateDate:liDateCompare: " & liDateCompare.ToString)
            Dim lsDisplayDate As String = CreatedAt.ToString("dd.MM.yyyy")
            ' A negative value means the license was created before the stored date. Example: a
            ' license from 01.03 against a stored 05.03 returns False, and the out value reads
            ' "05.03.… um …".
            If liDateCompare < 0 Then
                psLicenseCreatedAtInReg = lsDateConvertToDatetime.ToString("dd.MM.yyyy") & " um " & lsDateConvertToDatetime.ToString("HH:mm:ss")
                lbReturn = False
            ElseIf liDateCompare > 0 Then
                licReg.SetValue("2EBC6CF2-0D6B-4CA0-9C67-E05A75EC6D7C", helper.CryptoHandler.encryptTripleDES(CreatedAt.ToString("dd.MM.yyyy HH:mm:ss")))
                licReg.SetValue("9C7C8E57-EA10-4754-9C29-847E51737A94", "1")    ' merker für neue lizenz!
                If pbLogEvent Then
                    LogEvent("Neue Lizenz vom " & lsDisplayDate & " gefunden.", EventLogEntryType.SuccessAudit)
                End If
                moLogger.Debug("CheckLicenseCreateDate: Neue Lizenz vom {0} gefunden", lsDisplayDate)
            Else
                moLogger.Debug("CheckLicenseCreateDate: Lizenz vom {0} gefunden", lsDisplayDate)
            End If

            licReg.Flush()
            licReg.Close()
            licReg = Nothing
        End Using
        moLogger.Trace("CheckLicenseCreateDate.EXIT")
        Return lbReturn

    End Function

    ''' <summary>
    ''' Stores the vendor encrypted and then string-reversed, so reading it back reverses before
    ''' decrypting. A missing value is created and passes, and a case-insensitive match passes. On a
    ''' mismatch, pbBVR overwrites the stored value and passes; without it, the stored vendor goes
    ''' to psLicenseVendorInReg and False is returned.
    ''' </summary>
    Public Function CheckBinding_Vendor(ByRef psLicenseVendorInReg As String, ByVal pbBVR As Boolean) As Boolean
        moLogger.Trace("CheckBinding_Vendor.ENTER")
        Dim lbReturn As Boolean = False

        Using licRegObj As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.CreateSubKey("Software\VB and VBA Program Settings\7624C35B-0ED3-44C0-8811-0EE653E40FDC\")
            Dim licReg As Microsoft.Win32.RegistryKey = licRegObj

            If licReg.GetValue("9E3F9B02-EAD7-4DC8-977E-B6BDE7228679") Is Nothing Then
                ' Kein Schlüssel, daher anlegen
                licReg.SetValue("9E3F9B02-EAD7-4DC8-977E-B6BDE7228679", StrReverse(helper.CryptoHandler.encryptTripleDES(Me.BindingVendor)))
                lbReturn = True
            Else
                If Me.BindingVendor.ToUpper = helper.CryptoHandler.decryptTripleDES(StrReverse(licReg.GetValue("9E3F9B02-EAD7-4DC8-977E-B6BDE7228679").ToString)).ToUpper Then
                    lbReturn = True
                Else
                    If pbBVR Then
                        licReg.SetValue("9E3F9B02-EAD7-4DC8-977E-B6BDE7228679", StrReverse(helper.CryptoHandler.encryptTripleDES(Me.BindingVendor)))
                        lbReturn = True
                    Else
                        psLicenseVendorInReg = helper.CryptoHandler.decryptTripleDES(StrReverse(licReg.GetValue("9E3F9B02-EAD7-4DC8-977E-B6BDE7228679").ToString))
                    End If
                End If
            End If

            licReg.Flush()
            licReg.Close()
            licReg = Nothing
        End Using
        moLogger.Trace("CheckBinding_Vendor.EXIT")
        Return lbReturn

    End Function

    ''' <summary>
    ''' Same scheme as CheckBinding_Vendor, with its own registry value, for the customer taken from
    ''' the Company binding. The out parameter is written only when the names differ and no replace
    ''' is allowed.
    ''' </summary>
    Public Function CheckBinding_Customer(ByRef prLicenseCustomerInReg As String, ByVal pbBCR As Boolean) As Boolean
        moLogger.Trace("CheckBinding_Customer.ENTER")
        Dim lbReturn As Boolean = False
        Using licRegObj As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.CreateSubKey("Software\VB and VBA Program Settings\7624C35B-0ED3-44C0-8811-0EE653E40FDC\")
            Dim licReg As Microsoft.Win32.RegistryKey = licRegObj

            If licReg.GetValue("EFC720F9-9D8E-4439-959C-C2E89C6B1CEE") Is Nothing Then
                ' Kein Schlüssel, daher anlegen
                licReg.SetValue("EFC720F9-9D8E-4439-959C-C2E89C6B1CEE", StrReverse(helper.CryptoHandler.encryptTripleDES(Me.BindingCustomer)))
                lbReturn = True
            Else
                If Me.BindingCustomer.ToUpper = helper.CryptoHandler.decryptTripleDES(StrReverse(licReg.GetValue("EFC720F9-9D8E-4439-959C-C2E89C6B1CEE").ToString)).ToUpper Then
                    lbReturn = True
                Else
                    If pbBCR Then
                        licReg.SetValue("EFC720F9-9D8E-4439-959C-C2E89C6B1CEE", StrReverse(helper.CryptoHandler.encryptTripleDES(Me.BindingCustomer)))
                        lbReturn = True
                    Else
                        prLicenseCustomerInReg = helper.CryptoHandler.decryptTripleDES(StrReverse(licReg.GetValue("EFC720F9-9D8E-4439-959C-C2E89C6B1CEE").ToString))
                    End If
                End If
            End If

            licReg.Flush()
            licReg.Close()
            licReg = Nothing
        End Using
        moLogger.Trace("CheckBinding_Customer.EXIT")
        Return lbReturn
    End Function
    ''' <summary>
    ''' Opens the machine's Application event log on each call, so it needs the rights to write
    ''' there under the given source.
    ''' </summary>
    Private Shared Sub LogEvent(psLogEntry As String, pi As EventLogEntryType)
        Const lsApplication As String = "Application"
        ' Entries go to the local Application log under the source "dorvitecAuditService".
        Dim loLog = New EventLog(lsApplication, System.Environment.MachineName, "dorvitecAuditService")
        loLog.WriteEntry(psLogEntry, pi)
    End Sub
#End Region

End Class
