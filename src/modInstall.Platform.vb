Imports CylaTia.Installation

Partial Public Module modInstall

    ''' <summary>
    ''' Acts only on IIS 7 or later, read from the InetStp registry key. Each feature is enabled
    ''' through DISM, and an exception anywhere ends the method with a log entry.
    ''' </summary>
    Public Sub EnableASPNET(bForceNet2 As Boolean, ByRef bShowUIAndForceSettings As Boolean)
        Try

            ' MajorVersion under InetStp gives the IIS major version; a server reporting 6, for
            ' example, logs that value and returns without running DISM.
            Dim iIISMajor As Integer = GetRegistryLong("SOFTWARE\Microsoft\InetStp", "MajorVersion", 3)
            If iIISMajor < 7 Then
                LogActivity(0, "Skipping DISM since IIS major version is " & iIISMajor)
                Return
            End If

            ' The older ASP.NET features are handled on IIS 7, or on any later version when
            ' bForceNet2 is set. For example, IIS 10 without the flag skips straight to the 4.5
            ' block below.
            If iIISMajor = 7 Or bForceNet2 Then
                ' A NetFxExtensibility value of 1 is taken as the feature being present; any other
                ' value leads to enabling the whole feature set in this block.
                If GetRegistryLong("SOFTWARE\Microsoft\InetStp\Components", "NetFxExtensibility", 3) <> 1 Then
                    Dim result As Integer = 0
                    Dim dismArguments As String = "/online /NoRestart"
                    ' bShowUIAndForceSettings only decides whether /quiet is appended; although it
                    ' is ByRef, this method never assigns it.
                    If Not bShowUIAndForceSettings Then
                        dismArguments = dismArguments & " /quiet"
                    End If

                    ' On IIS 8 or later /all is added so DISM also enables parent features. IIS 7
                    ' gets only "/online /NoRestart", plus /quiet when the UI flag is off.
                    If iIISMajor >= 8 Then dismArguments = dismArguments & " /all"
                    LogActivity(0, "Enabling NetFxExtensibility for this server")
                    ' A nonzero result from EnableWindowsFeature is only logged, and the next
                    ' feature is still attempted.
                    result = EnableWindowsFeature("IIS-NetFxExtensibility", dismArguments)
                    If result <> 0 Then
                        LogActivity(0, "Attempt to enable NetFxExtensibility feature for this server returned: " & result)
                    End If

                    ' The ISAPI filter and extension features are enabled only on IIS 7, and
                    ' before IIS-ASPNET.
                    If iIISMajor = 7 Then
                        LogActivity(0, "Enabling IIS-ISAPIFilter for this server")
                        result = EnableWindowsFeature("IIS-ISAPIFilter", dismArguments)
                        If result <> 0 Then
                            LogActivity(0, "Attempt to enable IIS-ISAPIFilter feature for this server returned: " & result)
                        End If

                        LogActivity(0, "Enabling IIS-ISAPIExtensions for this server")
                        result = EnableWindowsFeature("IIS-ISAPIExtensions", dismArguments)
                        If result <> 0 Then
                            LogActivity(0, "Attempt to enable IIS-ISAPIExtensions feature for this server returned: " & result)
                        End If
                    End If

                    LogActivity(0, "Enabling IIS-ASPNET for this server")
                    result = EnableWindowsFeature("IIS-ASPNET", dismArguments)
                    If result <> 0 Then
                        LogActivity(0, "Attempt to enable IIS-ASPNET feature for this server returned: " & result)
                    End If
                Else
                    LogActivity(0, "IIS-NetFxExtensibility is enabled for this server")
                End If
            End If

            ' The 4.5 block runs on IIS 8 or later whatever bForceNet2 is. Its arguments always
            ' include /All and never /quiet, so the UI flag has no effect here.
            If iIISMajor >= 8 Then
                If GetRegistryLong("SOFTWARE\Microsoft\InetStp\Components", "NetFxExtensibility45", 3) <> 1 Then
                    Dim result As Integer = 0
                    Dim dismArguments As String = "/online /All /NoRestart"
                    LogActivity(0, "Enabling IIS-ASPNET45 for this server")
                    result = EnableWindowsFeature("IIS-ASPNET45", dismArguments)
                    If result <> 0 Then
                        LogActivity(0, "Attempt to enable IIS-ASPNET45 feature for this server returned: " & result)
                    End If
                Else
                    LogActivity(0, "IIS-NetFxExtensibility45 is enabled for this server.")
                End If
            End If
        Catch e As Exception
            ' Any exception, including one from a registry read, ends the method here with the
            ' full exception text logged.
            LogActivity(0, String.Format("Exception enabling ASP.NET. Detail: {0}", e.ToString))
        End Try
    End Sub
    ''' <summary>
    ''' Runs only when no installed certificate is counted for the machine name. It then creates a
    ''' self-signed certificate, binds it on port 443 to the protocols site, and tries to create the
    ''' DNS zone and autodiscovery records. Each stage has its own Try, so a DNS failure does not
    ''' undo the binding.
    ''' </summary>
    Public Sub ConfigureProtocolPlatform()

        Dim strComputerName As String = Environment.MachineName

        ' The primary domain comes from the SMTP connector's local domain name; it is used for the
        ' DNS zone and autodiscovery, not for the certificate subject.
        Dim strPrimaryDomain As String = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Connectors\SMTP", "Local Domain Name", 0)

        LogActivity(0, "Checking server for SSL certificate (" & strComputerName & ")")
        If CertificateCreator.GetNumberOfInstalledCertificates(strComputerName) = 0 Then
            LogActivity(0, "Creating self signed certificate")

            ' The certificate subject is "CN=" followed by the machine name, matching the name
            ' stored as the default SSL certificate below.
            Dim dn As New Security.Cryptography.X509Certificates.X500DistinguishedName("CN=" & strComputerName)
            If dn IsNot Nothing Then
                Try
                    Dim thisCertificate As Security.Cryptography.X509Certificates.X509Certificate2
                    ' Validity runs from one month before now to five years after now, so the
                    ' certificate is already valid from the moment it is created.
                    thisCertificate = CertificateCreator.CreateSelfSignCertificate(dn, Now.AddMonths(-1), Now.AddYears(5))

                    ' The default certificate value is written only when it is empty, so a name
                    ' that is already configured is kept.
                    Dim strDefaultCert As String = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Security", "Default SSL Certificate", 0)
                    If String.IsNullOrEmpty(strDefaultCert) Then
                        SetRegistryString("SOFTWARE\CylaTia\CylaTia\Security", "Default SSL Certificate", strComputerName, REG_SZ)
                    End If

                    Dim w3sFactory As CylaTia.Administration.Web.Servers.IWebServerManagerFactory

                    w3sFactory = modIISLibrary.GetWebServerManagerFactory()

                    ' The manager is disposed at End Using, and the DNS and autodiscovery steps
                    ' run while it is still open. Autodiscovery receives the factory, not this
                    ' manager.
                    Using w3s As CylaTia.Administration.Web.Servers.IWebServerManager = w3sFactory.InstantiateManager()
                        If w3s.Sites.ContainsKey("CylaTia Protocols") Then
                            Dim website = w3s.Sites("CylaTia Protocols")
                            If website IsNot Nothing Then
                                Try
                                    ' Binds every address on port 443 with a host header, using
                                    ' the new certificate's hash from the "MY" store. Any
                                    ' exception from binding or committing is caught here so that
                                    ' the DNS steps still run.
                                    website.AddBinding("*:443:DradaRel.localhost", thisCertificate.GetCertHash(), "MY", 1)
                                    w3s.CommitChanges()
                                Catch ex As Exception

                                End Try

                            End If
                        End If

                        'Lets now attempt to create the DNS record for our server... we can assume our DNS server is on this server....
                        LogActivity(0, "Attempting to detect any local DNS server responsible for domain: " & strPrimaryDomain)
                        Try
                            Dim DNSManagement As New CylaTia.Platform.DNSManagement

                            'try and connect first....
                            Try
                                ' A failed connection is only logged; IsConnected below then
                                ' decides whether zone creation is attempted.
                                DNSManagement.Connect("")
                            Catch ex3 As Exception
                                LogActivity(0, "Unable to gain administrative access to DNS Server. Result: " & ex3.Message)
                            End Try

                            Try
                                Try
                                    'Create Zone first....
                                    If DNSManagement.IsConnected Then
                                        ' A zone creation failure is logged in its own Catch, and
                                        ' autodiscovery is still attempted afterwards.
                                        DNSManagement.CreateZone(strPrimaryDomain, Nothing)
                                    Else
                                        LogActivity(0, "Could not verify existence or create Zone " & strPrimaryDomain & ". A connection to the responsible DNS server does not exist.")
                                    End If
                                Catch ex10 As Exception
                                    LogActivity(0, "Exception occurred when creating DNSZone for " & strPrimaryDomain & ". Result: " & ex10.Message)
                                End Try

                                LogActivity(0, "Attempting to configure autodiscovery for domain:" & strPrimaryDomain)

                                Dim strNetworkHost As String = Nothing
                                'Update DNS and create TLS service - if a DNS server isn't present or we can't get IP through DNS we need to match the computer name to a real IP...
                                If AutoDiscover.ConfigureAutodiscoveryForDomain(w3sFactory, strPrimaryDomain, DNSManagement, strComputerName, strNetworkHost) = 1 Then
                                    ' Only a reporting mode of 0 is changed: the domain value
                                    ' becomes "activesync." plus the domain (example.com gives
                                    ' activesync.example.com) and the mode is set to 2, so later
                                    ' runs keep that setting.
                                    If GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "AutoDiscover Domain Reporting Mode", 0) = 0 Then
                                        SetRegistryString("SOFTWARE\CylaTia\CylaTia", "AutoDiscover Domain Value", "activesync." & strPrimaryDomain, REG_SZ)
                                        UpdateKey(HKEY_LOCAL_MACHINE, "SOFTWARE\CylaTia\CylaTia", "AutoDiscover Domain Reporting Mode", 2, REG_SZ, 0)
                                    End If
                                Else
                                    LogActivity(0, "Unable to configure autodiscovery for domain " & strComputerName)
                                End If
                            Catch exZoneConfig As Exception
                                LogActivity(0, "An exception occurred when attempting to configure autodiscovery for domain: " & strComputerName)
                            End Try
                        Catch exDNSInit As Exception
                            LogActivity(0, "An exception occurred when initializing CylaTia.Platform.DNSManagement: " & exDNSInit.Message)
                        End Try
                    End Using
                Catch exProtocolConfig As Exception
                    LogActivity(0, "General exception occurred when configuring Protocol Web Site: Domain " & strComputerName)

                End Try
            Else
                LogActivity(0, "Unable to create self signed certificate. Distinguished name is blank")
            End If
        Else
            LogActivity(0, "SSL certificate (" & strComputerName & ") exists")
        End If

    End Sub


    ''' <summary>
    ''' Grants the account read access to the Perflib and SecurePipeServers registry keys, then adds
    ''' it to the Performance Monitor Users group.
    ''' </summary>
    Public Sub ConfigurePerfMonReadPermissions(ByVal sAccountName As String)

        ' Service Account needs to be added to the "Performance Monitor Users" group
        ' Need to have permissions to HKLM\System\CurrentControlSet\Control\SecurePipeServers\winreg\AllowedExactPaths

        modAuto.SetRegistryAccess(sAccountName, "", "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Perflib", "/read")
        modAuto.SetRegistryAccess(sAccountName, "", "SYSTEM\CurrentControlSet\Control\SecurePipeServers", "/read")

        ' The group name is passed already wrapped in double quotes.
        modLogin.AddLogonToGroup(sAccountName, """Performance Monitor Users""")

    End Sub
    ''' <summary>
    ''' Grants sUser owner access to the inetsrv\config folder and to its redirection.config and
    ''' applicationHost.config files. Each grant has its own Try, so failing on one still lets the
    ''' others run.
    ''' </summary>
    Public Sub GrantIISConfigChanges(sUser As String, Optional bForcePermissionReset As Boolean = False)
        LogActivity(0, "Setting IIS (inetsrv\config) permissions for : IME_ADMIN")
        Try
            Dim sConfig As String = GetNativeSystemDirectory()
            ' Adding the trailing backslash only when it is missing yields a single separator
            ' before inetsrv\config whichever form GetNativeSystemDirectory returns.
            If sConfig.EndsWith("\") = False Then sConfig = sConfig & "\"

            sConfig = sConfig & "inetsrv\config"
            If System.IO.Directory.Exists(sConfig) Then
                Try
                    ' The folder grant differs from the two file grants only in its last argument,
                    ' which is True here and False for the files.
                    GrantOwnerAccess(sConfig, sUser, bForcePermissionReset, False, True, True)
                Catch ex As Exception
                    LogActivity(0, "Exception setting permissions on inetsrv\config")
                End Try
                Try
                    Dim sRedirectFile As String = sConfig & "\redirection.config"
                    GrantOwnerAccess(sRedirectFile, sUser, bForcePermissionReset, False, True, False)
                Catch ex As Exception
                    LogActivity(0, "Exception setting permissions on inetsrv\config\redirection.config")
                End Try
                Try
                    Dim sHostConfigFile As String = sConfig & "\applicationHost.config"
                    GrantOwnerAccess(sHostConfigFile, sUser, bForcePermissionReset, False, True, False)
                Catch ex As Exception
                    LogActivity(0, "Exception setting permissions on inetsrv\config\applicationHost.config")
                End Try
            Else
                LogActivity(0, "Unable to find inetsrv\config:" & sConfig)
            End If
        Catch ex As Exception
            LogActivity(0, "Exception setting permissions on inetsrv\config.")
        End Try

    End Sub


End Module
