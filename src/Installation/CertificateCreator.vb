Imports System.Security.Cryptography.X509Certificates

Namespace Global.CylaTia.Installation

    Public Class CertificateCreator

        Public Shared Function GetNumberOfInstalledCertificates(ByVal CommonName As String) As Integer
            Throw New NotImplementedException("issue 6")
        End Function

        Public Shared Function CreateSelfSignCertificate(ByVal SubjectName As X500DistinguishedName, ByVal ValidFrom As Date, ByVal ValidTo As Date) As X509Certificate2
            Throw New NotImplementedException("issue 6")
        End Function

    End Class

End Namespace
