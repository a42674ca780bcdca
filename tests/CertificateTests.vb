Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.Linq

''' <summary>
''' The self-signed certificate, the protocol platform with its DNS zone and
''' autodiscovery, and the rules they rest on.
''' </summary>
Public Class CertificateTests

    ''' <summary>
    ''' Reads the local machine's personal ("MY") store read-only and keeps only certificates whose
    ''' simple name equals the machine name, so the tests can demand exactly one with Single while
    ''' certificates issued to other names never count.
    ''' </summary>
    Private Shared Function MachineCertificates() As List(Of X509Certificate2)
        Dim store As New X509Store("MY", StoreLocation.LocalMachine)
        store.Open(OpenFlags.ReadOnly)
        Try
            ' ToList runs the filter inside the Try, so the list is complete before the Finally
            ' closes the store, and the store is closed even when enumeration throws.
            Return store.Certificates.Cast(Of X509Certificate2)().Where(Function(c) c.GetNameInfo(X509NameType.SimpleName, False) = Environment.MachineName).ToList()
        Finally
            store.Close()
        End Try
    End Function

    ''' <summary>
    ''' The DNS stand-in's zone element, or Nothing.
    ''' </summary>
    Private Shared Function Zone(ByVal name As String) As XElement
        Dim file As String = Path.Combine(StandInMachine.WindowsFolder(Root), "System32", "dns", "DNSZones.xml")
        If Not System.IO.File.Exists(file) Then Return Nothing
        ' FirstOrDefault gives Nothing when no Zone element carries that Name.
        Return XDocument.Load(file).Root.Elements("Zone").FirstOrDefault(Function(z) z.@Name = name)
    End Function

    ''' <summary>
    ''' Shows frmMain, runs entry 8 ("14. Create self signed certificate") with Execute and returns
    ''' the text of the message box it shows, which is answered with OK.
    ''' </summary>
    Private Shared Function ExecuteCreateCertificate(ByVal f As LanreFen.frmMain) As String
        Dim strMessage As String = Nothing
        ' A Forms timer ticks on the UI thread, and the modal message box keeps pumping messages
        ' while PerformClick is blocked, so Tick still runs every 200 ms and can read and close
        ' the box.
        Dim timer As New Windows.Forms.Timer() With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   ' The loop walks a copy of OpenForms, and strMessage is
                                   ' overwritten on each tick that finds a box with that caption,
                                   ' so it stays Nothing if none ever appears.
                                   For Each form As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().ToList()
                                       If form.Text = "Operation Status" Then
                                           ' Mono's message box draws its text itself: read it from the form's fields.
                                           strMessage = String.Join("|", form.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Where(Function(fi) fi.FieldType Is GetType(String)).Select(Function(fi) CStr(fi.GetValue(form))))
                                           ' Giving the modal box a DialogResult ends it with OK,
                                           ' which lets PerformClick return.
                                           form.DialogResult = Windows.Forms.DialogResult.OK
                                       End If
                                   Next
                               End Sub
        timer.Start()
        f.lstActions.SelectedIndex = 8
        f.CmdExecute.PerformClick()
        ' Stopping after PerformClick returns keeps the timer from answering boxes shown by later
        ' steps.
        timer.Stop()
        Return strMessage
    End Function

    <Fact>
    Public Sub MainWindowCreatesCertificateOnce()
        TestMachine.Fresh()
        Dim f As New LanreFen.frmMain()
        f.Show()
        Try
            Assert.Contains("Operation was completed sucessfully.", ExecuteCreateCertificate(f))
            Dim certificate As X509Certificate2 = MachineCertificates().Single()
            Assert.Equal("CN=" & Environment.MachineName, certificate.Subject)
            Assert.True(certificate.HasPrivateKey)
            ' Validity is expected to start one month back and end five years ahead, each within
            ' five minutes: a run at 12:00 needs NotBefore between 11:55 and 12:05 of the previous
            ' month.
            Assert.InRange(certificate.NotBefore, Now.AddMonths(-1).AddMinutes(-5), Now.AddMonths(-1).AddMinutes(5))
            Assert.InRange(certificate.NotAfter, Now.AddYears(5).AddMinutes(-5), Now.AddYears(5).AddMinutes(5))
            Assert.Equal(Environment.MachineName, ProductValue("Security", "Default SSL Certificate"))

            ' The second run must report the existing certificate and leave the store with one, so
            ' the action checks before creating.
            Assert.Contains("Self signed certificate already exists.", ExecuteCreateCertificate(f))
            Assert.Single(MachineCertificates())
        Finally
            f.Hide()
            f.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub CreateCertCommandMakesOneCertificate()
        TestMachine.Fresh()
        RunProgram("/CREATECERT")
        Dim certificate As X509Certificate2 = MachineCertificates().Single()
        Assert.True(certificate.HasPrivateKey)
        Assert.Equal(Environment.MachineName, ProductValue("Security", "Default SSL Certificate"))
        Assert.Contains("Creating self signed certificate for " & Environment.MachineName, ReadLog())

        RunProgram("/CREATECERT")
        ' An equal thumbprint shows that the second /CREATECERT kept the first certificate instead
        ' of replacing it.
        Assert.Equal(certificate.Thumbprint, MachineCertificates().Single().Thumbprint)
        Assert.Contains("SSL certificate (" & Environment.MachineName & ") exists, no change made.", ReadLog())
    End Sub

    <Fact>
    Public Sub ExistingDefaultCertificateIsKept()
        TestMachine.Fresh()
        SetRegistryString(StandInMachine.ProductKey & "\Security", "Default SSL Certificate", "mail.example.test", 1)
        RunProgram("/CREATECERT")
        ' A machine-name certificate is still made, but a Default SSL Certificate already set to
        ' another name is not overwritten.
        Assert.Single(MachineCertificates())
        Assert.Equal("mail.example.test", ProductValue("Security", "Default SSL Certificate"))
    End Sub

    <Fact>
    Public Sub NetProtocolConfiguresCertificateBindingZoneAndAutodiscovery()
        TestMachine.Fresh()
        ' The arguments are the password, the install type and /S.
        RunProgram("secret123", "NETPROTOCOL", "/S")
        Dim certificate As X509Certificate2 = MachineCertificates().Single()
        ' Record data is checked against every address the machine name resolves to, so the test
        ' holds whichever address the program picks.
        Dim addresses = Net.Dns.GetHostAddresses(Environment.MachineName).Select(Function(a) a.ToString())

        Dim config As XDocument = XDocument.Load(Path.Combine(StandInMachine.WindowsFolder(Root), "System32", "inetsrv", "config", "applicationHost.config"))
        Dim site As XElement = config.Descendants("site").Single(Function(s) s.@name = "CylaTia Protocols")
        Dim https As XElement = site.Descendants("binding").Single(Function(b) b.@protocol = "https")
        ' The https binding must carry the new certificate's hash; case is ignored because hex
        ' text may be upper or lower case.
        Assert.Equal(certificate.GetCertHashString(), https.@certificateHash, ignoreCase:=True)
        ' Autodiscovery is bound on port 80 for all addresses ("*") with the host name
        ' autodiscover under the mail domain.
        Assert.Contains(site.Descendants("binding"), Function(b) b.@bindingInformation = "*:80:autodiscover.example.test")
        Assert.Contains(config.Descendants("applicationPools").Elements("add"), Function(p) p.@name = "CylaTiaEASPool")
        ' Element takes the site's first application element, which must run in the new pool.
        Assert.Equal("CylaTiaEASPool", site.Element("application").@applicationPool)

        Dim records = Zone("example.test").Elements("Record")
        Assert.Contains(records.Single(Function(r) r.@Name = "autodiscover").@Data, addresses)
        Assert.Contains(records.Single(Function(r) r.@Name = "activesync").@Data, addresses)
        ' With no mode chosen beforehand, the program sets reporting mode 2 and points the domain
        ' value at the activesync host.
        Assert.Equal("activesync.example.test", ProductValue("", "AutoDiscover Domain Value"))
        Assert.Equal("2", CStr(ProductValue("", "AutoDiscover Domain Reporting Mode")))
    End Sub

    <Fact>
    Public Sub ReportingModeAlreadyChosenIsKept()
        TestMachine.Fresh()
        SetRegistryString(StandInMachine.ProductKey, "AutoDiscover Domain Reporting Mode", "1", 4)
        ' ConfigureProtocolPlatform is called directly here, without the rest of the install that
        ' RunProgram would do.
        LanreFen.modInstall.ConfigureProtocolPlatform()
        ' The zone still gets its two records, but the existing mode "1" is kept and no domain
        ' value is written.
        Assert.Equal(2, Zone("example.test").Elements("Record").Count())
        Assert.Equal("1", CStr(ProductValue("", "AutoDiscover Domain Reporting Mode")))
        Assert.Null(ProductValue("", "AutoDiscover Domain Value"))
    End Sub

    <Fact>
    Public Sub NoLocalDomainMakesNoZone()
        TestMachine.Fresh()
        DeleteRegistryValue(StandInMachine.ProductKey & "\Connectors\SMTP", "Local Domain Name", 0)
        LanreFen.modInstall.ConfigureProtocolPlatform()
        Dim log As String = ReadLog()
        ' With the SMTP connector's Local Domain Name gone, the zone is attempted for an empty
        ' name and fails, and autodiscovery is then reported as failing for the machine name.
        Assert.Contains("Exception occurred when creating DNSZone for . Result: DNS_ERROR_INVALID_NAME", log)
        Assert.Contains("Unable to configure autodiscovery for domain " & Environment.MachineName, log)
        Assert.Null(ProductValue("", "AutoDiscover Domain Value"))
        ' The certificate is still made exactly once, so a failed zone does not stop certificate
        ' creation.
        Assert.Single(MachineCertificates())
    End Sub

End Class
