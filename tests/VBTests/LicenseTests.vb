Imports System.IO
Imports Xunit

' The licence handler refuses what the stand-in cannot verify.
Public Class LicenseTests

    <Fact>
    Public Sub Handler_RefusesAnExistingLicenceFile()
        ' A GUID-named temp folder keeps runs apart; the Finally deletes it recursively even when
        ' an assert fails.
        Dim lsDir As String = Path.Combine(Path.GetTempPath(), "lic_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(lsDir)
        Try
            File.WriteAllText(Path.Combine(lsDir, "audit.lic"),
                "<License createdAt=""2026-12-01T10:00:00""><Key name=""License.Scope"">dorvitec auditService</Key></License>")
            ' ThrowsAny accepts any exception type, so the message alone shows which refusal
            ' fired: the file exists, so the invalid-file text is expected.
            Dim loEx = Assert.ThrowsAny(Of Exception)(Function() New auditServiceLicense.Handler(lsDir, "audit.lic"))
            Assert.Equal("Invalid license file 'audit.lic'!", loEx.Message)
        Finally
            Directory.Delete(lsDir, True)
        End Try
    End Sub

    <Fact>
    Public Sub Handler_RefusesAMissingLicenceFile()
        ' This folder is never created, so the handler reports the missing file together with its
        ' full combined path.
        Dim lsDir As String = Path.Combine(Path.GetTempPath(), "lic_" & Guid.NewGuid().ToString("N"))
        Dim loEx = Assert.ThrowsAny(Of Exception)(Function() New auditServiceLicense.Handler(lsDir, "audit.lic"))
        Assert.Equal("Lizenzdatei '" & Path.Combine(lsDir, "audit.lic") & "' nicht gefunden!", loEx.Message)
    End Sub

End Class
