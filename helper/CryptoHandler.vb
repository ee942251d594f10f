Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Two-way encoding of values that are stored (SystemConfig.xml, the registry, columns marked Encrypted):
''' TripleDES over the UTF-8 bytes of the text, the result as Base64. Nothing stays Nothing.
''' </summary>
Public Class CryptoHandler

#Region "Members"
    Private Shared ReadOnly moLogger As NLog.ILogger = NLog.LogManager.GetLogger("Application.CryptoHandler")

    ''' <summary>
    ''' Both methods share this 24-byte key and the IV below, so text encrypted by encryptTripleDES
    ''' can be read back only with these same bytes; changing either leaves every value already
    ''' stored unreadable.
    ''' </summary>
    Private Shared ReadOnly mbKey As Byte() = {&H3A, &H91, &H5C, &HE2, &H17, &HB8, &H6D, &H40,
                                               &HF3, &H28, &H9E, &H71, &HC4, &H0B, &H5F, &HA6,
                                               &H83, &HD9, &H2E, &H67, &H1C, &HB5, &H70, &H4D}
    ''' <summary>
    ''' Eight bytes, which is the TripleDES block size of 64 bits, as CreateEncryptor and
    ''' CreateDecryptor require.
    ''' </summary>
    Private Shared ReadOnly mbIV As Byte() = {&H62, &HE7, &H19, &HA3, &H5D, &HC0, &H84, &H2B}
#End Region

#Region "Public methods"
    Public Shared Function encryptTripleDES(ByVal psText As String) As String
        moLogger.Trace("encryptTripleDES.ENTER")
        ' Nothing is passed through before any bytes are made, so the EXIT trace is not written
        ' for it; an empty string still encrypts to one padded block.
        If psText Is Nothing Then Return Nothing
        Dim lbPlain As Byte() = Encoding.UTF8.GetBytes(psText)
        Dim lsReturn As String
        Using loDES As TripleDES = TripleDES.Create()
            Using loEncryptor As ICryptoTransform = loDES.CreateEncryptor(mbKey, mbIV)
                ' TransformFinalBlock pads to whole 8-byte blocks, so 10 UTF-8 bytes become 16
                ' cipher bytes and 24 Base64 characters.
                lsReturn = Convert.ToBase64String(loEncryptor.TransformFinalBlock(lbPlain, 0, lbPlain.Length))
            End Using
        End Using
        moLogger.Trace("encryptTripleDES.EXIT")
        Return lsReturn
    End Function

    Public Shared Function decryptTripleDES(ByVal psText As String) As String
        moLogger.Trace("decryptTripleDES.ENTER")
        If psText Is Nothing Then Return Nothing
        ' Text that is not Base64 makes FromBase64String throw; bytes made with another key or IV
        ' fail when the padding is checked.
        Dim lbCipher As Byte() = Convert.FromBase64String(psText)
        Dim lsReturn As String
        Using loDES As TripleDES = TripleDES.Create()
            Using loDecryptor As ICryptoTransform = loDES.CreateDecryptor(mbKey, mbIV)
                ' Decoding as UTF-8 mirrors encryptTripleDES, so the original text comes back
                ' exactly.
                lsReturn = Encoding.UTF8.GetString(loDecryptor.TransformFinalBlock(lbCipher, 0, lbCipher.Length))
            End Using
        End Using
        moLogger.Trace("decryptTripleDES.EXIT")
        Return lsReturn
    End Function
#End Region

End Class
