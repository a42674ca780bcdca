Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Asn1
Imports Org.BouncyCastle.Asn1.X509
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Operators
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

Namespace Global.CylaTia.Installation

    ''' <summary>
    ''' Self-signed server certificates in the LocalMachine "MY" store.
    ''' </summary>
    Public Class CertificateCreator

        ''' <summary>
        ''' The number of certificates in the LocalMachine "MY" store whose common name is CommonName.
        ''' </summary>
        Public Shared Function GetNumberOfInstalledCertificates(ByVal CommonName As String) As Integer
            Dim lngCount As Integer = 0
            Dim store As New X509Store("MY", StoreLocation.LocalMachine)
            store.Open(OpenFlags.ReadOnly)
            Try
                For Each certificate As X509Certificate2 In store.Certificates
                    If String.Equals(certificate.GetNameInfo(X509NameType.SimpleName, False), CommonName, StringComparison.OrdinalIgnoreCase) Then
                        lngCount += 1
                    End If
                Next
            Finally
                store.Close()
            End Try
            Return lngCount
        End Function

        ''' <summary>
        ''' Makes a self-signed server authentication certificate (RSA 2048, SHA-256) with its private
        ''' key for the subject, valid from ValidFrom to ValidTo, and adds it to the LocalMachine "MY"
        ''' store.
        ''' </summary>
        Public Shared Function CreateSelfSignCertificate(ByVal SubjectName As X500DistinguishedName, ByVal ValidFrom As Date, ByVal ValidTo As Date) As X509Certificate2
            Dim random As New SecureRandom()
            Dim keyGenerator As New RsaKeyPairGenerator()
            keyGenerator.Init(New KeyGenerationParameters(random, 2048))
            ' Mono's store pads a shorter private part with leading zeros, and its TLS layer then
            ' reads the certificate as having no private key: only keys whose parts fill their
            ' length are used.
            Dim keyPair As AsymmetricCipherKeyPair
            Dim key As Org.BouncyCastle.Crypto.Parameters.RsaPrivateCrtKeyParameters
            Do
                keyPair = keyGenerator.GenerateKeyPair()
                key = CType(keyPair.Private, Org.BouncyCastle.Crypto.Parameters.RsaPrivateCrtKeyParameters)
            Loop Until key.Exponent.BitLength > 2040 AndAlso key.DP.BitLength > 1016 AndAlso key.DQ.BitLength > 1016 AndAlso key.QInv.BitLength > 1016

            Dim subject As X509Name = X509Name.GetInstance(Asn1Object.FromByteArray(SubjectName.RawData))
            Dim generator As New X509V3CertificateGenerator()
            generator.SetSerialNumber(New BigInteger(64, random).Add(BigInteger.One))
            generator.SetIssuerDN(subject)
            generator.SetSubjectDN(subject)
            generator.SetNotBefore(ValidFrom.ToUniversalTime())
            generator.SetNotAfter(ValidTo.ToUniversalTime())
            generator.SetPublicKey(keyPair.Public)
            generator.AddExtension(X509Extensions.KeyUsage, True, New KeyUsage(KeyUsage.DigitalSignature Or KeyUsage.KeyEncipherment))
            generator.AddExtension(X509Extensions.ExtendedKeyUsage, False, New ExtendedKeyUsage(KeyPurposeID.id_kp_serverAuth))
            Dim bcCertificate As Org.BouncyCastle.X509.X509Certificate = generator.Generate(New Asn1SignatureFactory("SHA256WITHRSA", keyPair.Private, random))

            ' The certificate and its key travel to the .NET store as a PKCS#12 blob.
            Dim strPassword As String = Guid.NewGuid().ToString("N")
            Dim pkcs12 As Pkcs12Store = New Pkcs12StoreBuilder().Build()
            Dim strAlias As String = SubjectName.Name
            pkcs12.SetKeyEntry(strAlias, New AsymmetricKeyEntry(keyPair.Private), {New X509CertificateEntry(bcCertificate)})
            Dim certificate As X509Certificate2
            Using stream As New System.IO.MemoryStream()
                pkcs12.Save(stream, strPassword.ToCharArray(), random)
                certificate = New X509Certificate2(stream.ToArray(), strPassword, X509KeyStorageFlags.MachineKeySet Or X509KeyStorageFlags.PersistKeySet Or X509KeyStorageFlags.Exportable)
            End Using

            ' Mono's store keeps the certificate alone; its key goes first to the machine key
            ' container where the store looks for it: named by the SHA-256 hash of the signed part,
            ' in hex.
            Dim strContainer As String = BitConverter.ToString(System.Security.Cryptography.SHA256.Create().ComputeHash(bcCertificate.GetTbsCertificate())).Replace("-", "")
            Dim keyContainer As New System.Security.Cryptography.CspParameters() With {.KeyContainerName = strContainer, .Flags = System.Security.Cryptography.CspProviderFlags.UseMachineKeyStore}
            Using rsa As New System.Security.Cryptography.RSACryptoServiceProvider(keyContainer)
                rsa.ImportParameters(DotNetUtilities.ToRSAParameters(key))
                rsa.PersistKeyInCsp = True
            End Using
            Dim store As New X509Store("MY", StoreLocation.LocalMachine)
            store.Open(OpenFlags.ReadWrite)
            Try
                store.Add(certificate)
            Finally
                store.Close()
            End Try
            Return certificate
        End Function

    End Class

End Namespace
