Imports CylaTia.Administration.Web.Servers

Namespace Global.CylaTia.Installation

    ''' <summary>
    ''' Holds a single shared function; no state is kept between calls.
    ''' </summary>
    Public Class AutoDiscover

        ''' <summary>
        ''' Points the autodiscover and activesync host records of the domain's zone at this machine
        ''' (its address found by resolving ComputerName, returned in NetworkHost) and adds their host
        ''' header bindings to the protocol site. Returns 1 when both records point at this machine.
        ''' </summary>
        Public Shared Function ConfigureAutodiscoveryForDomain(ByVal Factory As IWebServerManagerFactory, ByVal DomainName As String, ByVal DNS As CylaTia.Platform.DNSManagement, ByVal ComputerName As String, ByRef NetworkHost As String) As Integer
            ' Only IPv4 addresses of the name are considered; with none, the call returns 0 before
            ' touching DNS or IIS.
            Dim addresses = Net.Dns.GetHostAddresses(ComputerName).Where(Function(a) a.AddressFamily = Net.Sockets.AddressFamily.InterNetwork).ToList()
            If addresses.Count = 0 Then
                LogActivity(0, "No IPv4 address found for " & ComputerName)
                Return 0
            End If
            Dim address As Net.IPAddress = If(addresses.FirstOrDefault(Function(a) Not Net.IPAddress.IsLoopback(a)), addresses(0))
            ' Set before the zone check, so the caller receives the address even when a missing
            ' zone makes the call return 0.
            NetworkHost = address.ToString()

            If Not DNS.IsConnected OrElse Not DNS.ZoneExists(DomainName) Then
                LogActivity(0, "The DNS zone " & DomainName & " is not available on this server")
                Return 0
            End If

            ' Starts at success; a host whose records lack this address drops it to 0, but the
            ' loop goes on so both hosts still get their bindings.
            Dim lngResult As Integer = 1
            Using w3s As IWebServerManager = Factory.InstantiateManager()
                Dim website As IWebSite = Nothing
                If w3s.Sites.ContainsKey("CylaTia Protocols") Then website = w3s.Sites("CylaTia Protocols")
                For Each strHost As String In {Global.LanreFen.modInstall.gcs_Autodiscover, "activesync"}
                    ' A record is created only when the name has none; an existing one pointing
                    ' elsewhere is kept and caught by the check below.
                    If DNS.GetHostRecords(DomainName, strHost).Length = 0 Then
                        DNS.CreateHostRecord(DomainName, strHost, NetworkHost)
                        LogActivity(0, "Created DNS host record " & strHost & "." & DomainName & " (" & NetworkHost & ")")
                    End If
                    ' The records are read again after any creation, so the result reflects what
                    ' the zone holds.
                    If Not DNS.GetHostRecords(DomainName, strHost).Contains(NetworkHost) Then
                        LogActivity(0, "DNS host record " & strHost & "." & DomainName & " does not point at this server (" & NetworkHost & ")")
                        lngResult = 0
                    End If
                    If website IsNot Nothing AndAlso website.GetHttpBinding("http", 80, "*", strHost & "." & DomainName) Is Nothing Then
                        website.AddBinding("http", 80, "*", strHost & "." & DomainName)
                        LogActivity(0, "Added host header " & strHost & "." & DomainName & " to " & website.Name)
                    End If
                Next
                ' One commit covers both hosts and runs even when no binding was added.
                w3s.CommitChanges()
            End Using
            Return lngResult
        End Function

    End Class

End Namespace
