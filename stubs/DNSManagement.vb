' Stand-in for the DNS server and its administration library (CylaTia.Platform.DNSManagement):
' keeps zones and their host (A) records in one state file under %Windir%
' (System32\dns\DNSZones.xml), read back on every call, as the DNS server on this machine would.
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.Win32

Namespace Global.CylaTia.Platform

    Public Class DNSManagement

        Private mServerName As String = Nothing

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return mServerName IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Connects to the DNS server of this machine ("" or its name); any other server is not
        ''' reachable from here.
        ''' </summary>
        Public Sub Connect(ByVal ServerName As String)
            If ServerName <> "" AndAlso Not String.Equals(ServerName, Environment.MachineName, StringComparison.OrdinalIgnoreCase) AndAlso ServerName <> "localhost" Then
                Throw New InvalidOperationException("The RPC server is unavailable: " & ServerName)
            End If
            mServerName = If(ServerName = "", Environment.MachineName, ServerName)
        End Sub

        ''' <summary>
        ''' Creates the primary zone, unless it exists. A name that is not a DNS name (e.g. empty)
        ''' is refused.
        ''' </summary>
        Public Sub CreateZone(ByVal ZoneName As String, ByVal Options As Object)
            Dim doc As XDocument = Load()
            If Uri.CheckHostName(ZoneName) <> UriHostNameType.Dns Then
                Throw New ArgumentException("DNS_ERROR_INVALID_NAME: '" & ZoneName & "' is not a valid zone name")
            End If
            If FindZone(doc, ZoneName) IsNot Nothing Then Return
            doc.Root.Add(New XElement("Zone", New XAttribute("Name", ZoneName.ToLowerInvariant())))
            Save(doc)
        End Sub

        Public Function ZoneExists(ByVal ZoneName As String) As Boolean
            Return FindZone(Load(), ZoneName) IsNot Nothing
        End Function

        ''' <summary>
        ''' The addresses of the host's A records in the zone.
        ''' </summary>
        Public Function GetHostRecords(ByVal ZoneName As String, ByVal HostName As String) As String()
            Dim zone As XElement = FindZone(Load(), ZoneName)
            If zone Is Nothing Then Throw New InvalidOperationException("DNS_ERROR_ZONE_DOES_NOT_EXIST: " & ZoneName)
            Return (From record In zone.Elements("Record")
                    Where String.Equals(record.@Name, HostName, StringComparison.OrdinalIgnoreCase) AndAlso record.@Type = "A"
                    Select record.@Data).ToArray()
        End Function

        ''' <summary>
        ''' Adds an A record HostName.ZoneName -> Address to an existing zone.
        ''' </summary>
        Public Sub CreateHostRecord(ByVal ZoneName As String, ByVal HostName As String, ByVal Address As String)
            Dim doc As XDocument = Load()
            Dim zone As XElement = FindZone(doc, ZoneName)
            If zone Is Nothing Then Throw New InvalidOperationException("DNS_ERROR_ZONE_DOES_NOT_EXIST: " & ZoneName)
            zone.Add(New XElement("Record", New XAttribute("Name", HostName.ToLowerInvariant()), New XAttribute("Type", "A"), New XAttribute("Data", Address)))
            Save(doc)
        End Sub

        Private Function FindZone(ByVal doc As XDocument, ByVal ZoneName As String) As XElement
            Return doc.Root.Elements("Zone").FirstOrDefault(Function(z) String.Equals(z.@Name, ZoneName, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Function StateFile() As String
            If mServerName Is Nothing Then Throw New InvalidOperationException("Not connected to a DNS server")
            Return Path.Combine(Environment.GetEnvironmentVariable("Windir"), "System32", "dns", "DNSZones.xml")
        End Function

        Private Function Load() As XDocument
            Dim file As String = StateFile()
            If Not IO.File.Exists(file) Then Return New XDocument(New XElement("DNSServer"))
            Return XDocument.Load(file)
        End Function

        Private Sub Save(ByVal doc As XDocument)
            Dim file As String = StateFile()
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            doc.Save(file)
        End Sub

        ''' <summary>
        ''' The fresh machine: the SMTP connector's local domain, and no certificate for this
        ''' machine's name in the LocalMachine "MY" store.
        ''' </summary>
        Public Shared Sub Seed(ByVal root As String)
            Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(StandInMachine.ProductKey & "\Connectors\SMTP")
                key.SetValue("Local Domain Name", "example.test")
            End Using
            Dim store As New X509Store("MY", StoreLocation.LocalMachine)
            store.Open(OpenFlags.ReadWrite)
            Try
                For Each certificate As X509Certificate2 In store.Certificates.Cast(Of X509Certificate2)().ToList()
                    If String.Equals(certificate.GetNameInfo(X509NameType.SimpleName, False), Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then
                        store.Remove(certificate)
                        RemoveKeyContainer(certificate)
                    End If
                Next
            Finally
                store.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Mono keeps a machine certificate's key in the key container named by the hex SHA-256 hash
        ''' of the certificate's signed part (its first DER element): that key goes with it.
        ''' </summary>
        Private Shared Sub RemoveKeyContainer(ByVal certificate As X509Certificate2)
            Dim raw As Byte() = certificate.RawData
            Dim offset As Integer = If(raw(1) < &H80, 2, 2 + (raw(1) And &H7F))
            Dim length As Integer = raw(offset + 1)
            Dim header As Integer = 2
            If length >= &H80 Then
                header = 2 + (length And &H7F)
                length = 0
                For i As Integer = offset + 2 To offset + header - 1
                    length = length * 256 + raw(i)
                Next
            End If
            Dim hash As Byte() = Security.Cryptography.SHA256.Create().ComputeHash(raw, offset, header + length)
            Dim container As New Security.Cryptography.CspParameters() With {.KeyContainerName = BitConverter.ToString(hash).Replace("-", ""), .Flags = Security.Cryptography.CspProviderFlags.UseMachineKeyStore}
            Using rsa As New Security.Cryptography.RSACryptoServiceProvider(container)
                rsa.PersistKeyInCsp = False
            End Using
        End Sub

    End Class

End Namespace
