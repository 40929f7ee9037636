Imports System.Net
Imports System.Security.Cryptography.X509Certificates
''' <summary>
''' The accept or reject decision rests only on the problem code passed in, ignoring the service
''' point, certificate and request.
''' </summary>
Public Class SSLCertPolicy
    Implements ICertificatePolicy
    ' This method accepts certificates that pass the platform's validation
    Public Function CheckValidationResult(ByVal srvPoint As System.Net.ServicePoint, ByVal cert As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal request As System.Net.WebRequest, ByVal certificateProblem As Integer) As Boolean Implements System.Net.ICertificatePolicy.CheckValidationResult
        ' Any nonzero problem code causes rejection.
        Return certificateProblem = 0
    End Function
End Class
