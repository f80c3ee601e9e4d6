' Checks server certificates for web requests: both methods accept one only when the problem code
' is 0 and reject any nonzero code. Only the second method is bound to ICertificatePolicy, so the
' framework calls that one.
Imports System.Net
Imports System.Security.Cryptography.X509Certificates

Namespace wa_bo_sender
    Public Class TrustAllCertificatePolicy
        Implements ICertificatePolicy
        Public Function CheckValidationResult(ByVal sp As ServicePoint, _
                ByVal cert As X509Certificate, ByVal req As WebRequest, _
                ByVal problem As Integer) As Boolean
            Return problem = 0
        End Function

        Public Function ICertificatePolicy_CheckValidationResult(ByVal srvPoint As System.Net.ServicePoint, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal request As System.Net.WebRequest, ByVal certificateProblem As Integer) As Boolean Implements System.Net.ICertificatePolicy.CheckValidationResult
            Return certificateProblem = 0
        End Function
    End Class
End Namespace
