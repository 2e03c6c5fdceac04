' Checks that licenseKey, a Base64 RSA signature, matches the UTF-8 bytes of license under
' SHA-256, using the public key of a certificate loaded from a path or passed in directly.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Public Class SecurityHelper

    Public Function verifyLicenseKey(certPath As String, licenseKey As String, license As String) As Boolean

        Dim cert As New X509Certificate2(certPath)
        Return verifyLicenseKey(cert, licenseKey, license)

    End Function

    Public Function verifyLicenseKey(cert As X509Certificate2, licenseKey As String, license As String) As Boolean

        Dim encoder As New UTF8Encoding

        ' Throws if the key is not an RSACryptoServiceProvider or if licenseKey is not valid
        ' Base64.
        Return DirectCast(cert.PublicKey.Key, RSACryptoServiceProvider).VerifyData(encoder.GetBytes(license), "SHA256", Convert.FromBase64String(licenseKey))

    End Function

End Class
