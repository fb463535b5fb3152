Imports System.Net
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Certificate policy that accepts a server certificate only when validation reported no problem,
''' so any nonzero problem code makes the connection fail.
''' </summary>
Public Class SureTrustedPolicy
    Implements ICertificatePolicy

    Public Function CheckValidationResult(ByVal srvPoint As ServicePoint, ByVal cert As X509Certificate, ByVal request As WebRequest, ByVal problem As Integer) As Boolean Implements ICertificatePolicy.CheckValidationResult
        'Only a certificate with no problem (0) is accepted
        Return problem = 0
    End Function
End Class
