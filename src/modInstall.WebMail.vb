' Installs or upgrades the webmail web application on a machine that has a configurable web
' server. InstallWebMail detects the ASP.NET environment first. In upgrade mode it remaps
' framework site maps on the existing MEWebMail applications and skips IIS integration. Otherwise
' it picks a web site, creates the two local accounts, grants file permissions, creates the
' virtual directory, sets proxy accounts and stores the site id. Both paths then configure the
' http-bind handler and register its URL through netsh via AddHTTPBindAddress. The globals
' UpgradeMode, glngVDConfig and gCurrentWebSiteIdentifier carry state between these steps, and
' ASPNetMajorVersionsMatch decides whether virtual directories need a .NET version update.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices

Imports CylaTia.Installation
Imports CylaTia.Administration.Web.Servers

Partial Module modInstall
    ' Global to indicate whether running install or upgrade

    Public Function ASPNetMajorVersionsMatch(ByVal sVersion1 As String, ByVal sVersion2 As String) As Boolean
        ' Only the text before the first dot is compared, case-insensitively, so "v4.0.30319" and
        ' "V4.0" both reduce to "V4" and match, while "v2.0.50727" against "v4.0" gives "V2"
        ' against "V4" and fails.
        Dim bMatch As Boolean = False

        ' Any exception from splitting or comparing yields False, which makes the caller treat the
        ' versions as different and rewrite the virtual directory version.
        Try
            ' Compare just the major version numbers.
            bMatch = (UCase(Split(sVersion1, ".")(0)) = UCase(Split(sVersion2, ".")(0)))
        Catch ex As Exception
            ' Problem. Assume no match and return false
            bMatch = False
        End Try

        ASPNetMajorVersionsMatch = bMatch
    End Function

    ''' <summary>
    ''' With bSilentInstall the UI is suppressed and the web server's default site is used.
    ''' bForcePermissionReset is passed to every grant, and it also runs the account and permission
    ''' block when no site identifier is set. An empty NETVersion means the framework is detected
    ''' rather than loaded from the app pool.
    ''' </summary>
    Public Sub InstallWebMail(ByVal bSilentInstall As Boolean, ByVal bDebug As Boolean, ByVal InstallPassword As String, ByVal bForcePermissionReset As Boolean, _
                              Optional ByVal InstallLegacy As Boolean = True, Optional ByVal NETVersion As String = "")
        Dim bIsWin2K8 As Boolean
        Dim bIsWin2KOrLater As Boolean
        Dim mailUserPassword As String
        Dim strInstallDir As String
        Dim strWebMailFolder As String
        Dim lngRetVal As Integer
        ' Holds the account ASP.NET runs as, which is compared with the service account below so
        ' the same folder is not granted twice.
        Dim strAspNetIdentity As String

        Dim ASPNET As ASPNetEnvironment
        Dim bSetASPNetInIIS As Boolean
        ' Used twice: for the identity settings right away, and later for the http-bind handler,
        ' which runs even when IIS integration is skipped.
        Dim WebMailConfigFile As String

        Dim sites As List(Of IApplication)
        Dim application As IApplication

        ' Prevent installation on systems without IIS
        If ConfigurableWebServerIsAvailable() Then
            ' Only COMException is caught here. A stopped IIS service is logged and swallowed, any
            ' other COM error is logged and rethrown, and all other exception types propagate to
            ' the caller unlogged.
            Try
                LogActivity(0, "BEGIN INSTALLATION - WEBMAIL")
                LogActivity(0, "Agent: .Net Installer")

                ConfigureEvaluationPeriod(False)

                ' Configure the web.config identity information
                WebMailConfigFile = GetWebConfigPath("MEWebMail")
                ' Runs before the upgrade check, so web.config identity is written in both install
                ' and upgrade mode.
                SetWebConfigIdentity(WebMailConfigFile, "WebMail")

                ' Retrieve the ASP.Net environment details
                If NETVersion = "" Then
                    ' The returned ASPNET supplies the framework version and platform used by
                    ' every later step, including the http-bind configuration.
                    ASPNET = DetectASPNetEnvironment("CylaTiaAppPool", NETVersion, Nothing)
                Else
                    ASPNET = LoadASPNetGlobalDefaultsFromAppPool("CylaTiaAppPool", NETVersion, "")
                End If

                ' Presume we'll set the ASP.Net identity on websites.
                ' (unless we are in Upgrade Mode and Frameworks were already set)
                bSetASPNetInIIS = True

                ' If we are in Upgrade Mode, and the Framework version is set, then don't change the ASP.Net identities,
                ' however we *will* need to update the application protection levels for this version of .Net
                ' to avoid "AspNetSeparateAppDomain" style error messages which otherwise cause problems with some vers of .Net
                If UpgradeMode Then
                    ' Site maps are remapped before the alias check, so a missing application
                    ' simply yields no iterations; the Using block disposes the manager once the
                    ' loop ends.
                    Using webManager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                        sites = FindApplications(webManager, "MEWebMail", True)
                        For Each application In sites
                            ConfigureVirtualDirectoryFrameworkSiteMaps(webManager, application, ASPNET.ASPNetSiteFrameworkVersion)
                        Next
                    End Using

                    ' Check if webmail application is installed
                    If SiteAliasExists("MEWebMail") = False Then
                        LogActivity(0, "Upgrade mode was specified, but the web application (MEWebMail) did not exist. Upgrade Mode was ignored")
                        ' Clearing the global turns the run into a normal install, so
                        ' bSetASPNetInIIS stays True and the full IIS setup below runs.
                        UpgradeMode = False
                    Else
                        LogActivity(0, "Installation is in Upgrade Mode. IIS integration will not be updated (Framework Min Version indicates that .NET applications were already installed)")
                        ' Only the IIS integration is skipped; the http-bind handler step after
                        ' this block still runs.
                        bSetASPNetInIIS = False
                    End If
                End If

                If bSetASPNetInIIS Then
                    strWebMailFolder = "\NetWebMail"

                    Dim osInfo As clsOSDetails = New clsOSDetails

                    ' bIsWin2K8 later decides whether the .NET Framework folder under the Windows
                    ' directory is granted to the service account.
                    bIsWin2K8 = osInfo.IsWin2K8
                    bIsWin2KOrLater = osInfo.IsWin2KOrLater
                    osInfo = Nothing

                    If Not bSilentInstall Then
                        ' Show the Activity Indicator
                        BeginActivity("Installing WebMail")
                        ShowActivity("CylaTia setup is now installing webmail.", "Please Wait ...")
                    End If

                    LogActivity(0, "Installing CylaTia webmail starting on " & FormatDateTime(Now(), DateFormat.LongDate) & " at " & FormatDateTime(Now(), DateFormat.LongTime))

                    LogActivity(0, "Setting access to existing ISAPI Filters/Extensions")
                    CheckISAPIAccess(True)

                    ' This identity is reused for the web.config grant, the skins grant and
                    ' SetASPNetIdentity, so it must be computed before any of them.
                    strAspNetIdentity = GetASPNETIdentity(ASPNET.ASPNetSiteFrameworkVersion, ASPNET.ASPNetSiteFrameworkPlatform, gcs_NETServiceAccount)

                    ' A missing DWORD value defaults glngVDConfig to 1, which the IIS 6 branch
                    ' below requires for creating the virtual directory.
                    If Not RegistryKeyValueExists("SOFTWARE\CylaTia\CylaTia\Services\WebMail", "Virtual Directory", REG_DWORD, 0) Then
                        glngVDConfig = 1
                    Else
                        glngVDConfig = GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WebMail", "Virtual Directory", 0)
                    End If

                    If bSilentInstall Then
                        Try
                            Using webManager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                                ' The silent path never reads the stored SiteId and always takes
                                ' the default site; any failure is swallowed and the identifier
                                ' cleared.
                                gCurrentWebSiteIdentifier = webManager.DefaultSite.Identifier
                            End Using
                        Catch ex As Exception
                            ' No IIS/No DefaultSite/DefaultSite is not WebSite type, etc
                            gCurrentWebSiteIdentifier = ""
                        End Try

                    Else
                        ' Silent install is set to no, identify the webhost.
                        Try
                            ' SiteId is the value written at the end of a previous run. The
                            ' selection dialog only appears when that site is unset or gone, or
                            ' when the virtual directory setting has never been stored.
                            gCurrentWebSiteIdentifier = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\WebMail", "SiteId", 0)
                            If ((Not WebSiteIdentifierIsSet(gCurrentWebSiteIdentifier)) Or Not WebSiteExists(gCurrentWebSiteIdentifier) Or Not RegistryKeyValueExists("SOFTWARE\CylaTia\CylaTia\Services\WebMail", "Virtual Directory", REG_DWORD, 0)) AndAlso Err.Number = 0 Then
                                frmSelectWeb.Text = "Select WebMail Web Root"
                                frmSelectWeb.chkConfigureVD.Text = "Configure web mail as an IIS Virtual Directory"
                                frmSelectWeb.lblWebApplication.Text = gCurrentWebSiteIdentifier
                                frmSelectWeb.ShowDialog()
                                ' Only set the registry if we attempted to change it (ie selected something)
                                SetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\WebMail", "Virtual Directory", CStr(glngVDConfig), REG_DWORD)
                            End If
                        Catch ex As Exception
                            ' Normal results if key doesn't exist
                        End Try
                    End If

                    If (WebSiteIdentifierIsSet(gCurrentWebSiteIdentifier) Or bForcePermissionReset) Then
                        If Not bSilentInstall Then
                            ShowActivity("CylaTia setup is now setting account credentials for services.", "Please Wait ...")
                        End If

                        ' An existing stored proxy password is reused. Only when it is empty does
                        ' the install password become both the stored proxy password and the
                        ' password of both accounts, so IIS and the accounts always share one
                        ' password.
                        mailUserPassword = GetProxyPassword("")

                        If Len(mailUserPassword) <= 0 Then
                            ' Use the install password for our user account (least effort)
                            SetProxyPassword(InstallPassword, "")
                            mailUserPassword = InstallPassword
                        End If

                        ' NERR_UserExists counts as success, so a rerun on a machine that already
                        ' has the account still logs success and adds it to Users.
                        lngRetVal = AddUserAccount(Environment.MachineName, "IME_USER", mailUserPassword, "CylaTia Internet User", "CylaTia IIS Service Account")

                        ' NERR_UserExists is accepted as well as 0, so the log and group membership also
                        ' follow that result.
                        If lngRetVal = 0 Or lngRetVal = NetUserError.NERR_UserExists Then
                            LogActivity(0, "Successfully added user IME_USER")
                            AddLogonToGroup("IME_USER", "Users")
                        End If

                        ' Runs whatever AddUserAccount returned, so privileges are applied even
                        ' when account creation failed.
                        SetUserPrivileges("IME_USER")

                        ' Keeps IME_USER's password in step with mailUserPassword, which is also
                        ' handed to IIS as the proxy and app pool password below.
                        ChangePassword("IME_USER", Environment.MachineName, "", mailUserPassword, False)

                        lngRetVal = AddUserAccount(Environment.MachineName, gcs_NETServiceAccount, mailUserPassword, "CylaTia Internet User", "CylaTia Component Services Account")

                        If lngRetVal = 0 Or lngRetVal = NetUserError.NERR_UserExists Then
                            LogActivity(0, "Successfully added user " & gcs_NETServiceAccount)
                            ' Admin privileges and group membership follow only a created or
                            ' already existing service account.
                            SetAdminPrivileges(gcs_NETServiceAccount)
                            AddLogonToGroup(gcs_NETServiceAccount, "Users")
                        End If

                        If bDebug Then
                            'DLLs in the package...
                            LogActivity(0, "ProgIDs in CylaTia COM package")
                            ShowDLLsInPackage("CylaTia")
                        End If

                        strInstallDir = GetApplicationDirectory("")
                        If Len(Trim(strInstallDir)) = 0 Then
                            LogActivity(0, "Could not retrieve CylaTia application directory from registry.")
                            End
                        End If

                        ChangePassword(gcs_NETServiceAccount, Environment.MachineName, "", mailUserPassword, False)

                        LogActivity(0, "Checking application directory permissions")

                        ' The drive root is built from the first character, e.g. "D:\App" gives
                        ' "D:\". On a non-NTFS volume every directory grant in this branch is
                        ' skipped.
                        If IsNTFS(Left(strInstallDir, 1) & ":\") Then
                            LogActivity(0, "Granting access to " & strInstallDir & " for " & gcs_NETServiceAccount)
                            GrantDirectoryOwnerReadAccess(strInstallDir, gcs_NETServiceAccount, bForcePermissionReset)

                            ' If 64-bit, give IME_Admin read access to bin64 as well.
                            If FolderExists(strInstallDir & "64") Then
                                LogActivity(0, "Granting access to bin64 for " & gcs_NETServiceAccount)
                                GrantDirectoryOwnerReadAccess(strInstallDir & "64", gcs_NETServiceAccount, bForcePermissionReset)
                            End If

                            LogActivity(0, "Granting access to webmail for " & gcs_NETServiceAccount)

                            ' If worker account is different from service account, give it read access
                            If InStr(1, "IME_USER", gcs_NETServiceAccount, CompareMethod.Text) <= 0 Then
                                GrantDirectoryOwnerReadAccess(strInstallDir & strWebMailFolder, "IME_USER", bForcePermissionReset)
                            End If

                            GrantFullAccessToSkins(strInstallDir & strWebMailFolder, gcs_NETServiceAccount, bForcePermissionReset)
                            ' The ASP.NET identity gets its own skins grant only when its name
                            ' does not contain the service account name (case-insensitive).
                            If InStr(1, strAspNetIdentity, gcs_NETServiceAccount, CompareMethod.Text) = 0 Then
                                GrantFullAccessToSkins(strInstallDir & strWebMailFolder, strAspNetIdentity, bForcePermissionReset)
                            End If
                        Else
                            LogActivity(0, "Unable to grant " & gcs_NETServiceAccount & " access to " & strInstallDir & ". The volume does not seem to be NTFS or a local drive.")
                        End If

                        ShowActivity("CylaTia setup is now installing webmail.", "Please Wait ...")

                        ' Grant ONLY worker a write access to web.config so that DataVirtualDirectory can be configured
                        If File.Exists(strInstallDir & strWebMailFolder & "\web.config") Then
                            ' The ASP.NET identity is granted only when web.config exists, while
                            ' the service account grant on the next line is made unconditionally.
                            GrantOwnerAccess(strInstallDir & strWebMailFolder & "\web.config", strAspNetIdentity, bForcePermissionReset, False, True, False)
                        End If
                        GrantOwnerAccess(strInstallDir & strWebMailFolder & "\web.config", gcs_NETServiceAccount, bForcePermissionReset, False, True, False)

                        ' Do this early - if it fails we can quit.
                        SetASPNetIdentity("WebMail", gcs_NETServiceAccount, mailUserPassword, strAspNetIdentity, True, bSilentInstall)

                        ' Do not set file type (this should be handled by the IIS installer)

                        ' .Net stuff (this doesn't really necessarily belong here, and later files.dat should simply include all .Net runs)
                        SetWebApplicationType("ASPX")
                        ' The Framework folder grant is skipped on Windows Server 2008 and when
                        ' the Windows drive is not NTFS.
                        If Not bIsWin2K8 Then
                            LogActivity(0, "Granting access to .NET Framework for " & gcs_NETServiceAccount)
                            If IsNTFS(Left(GetWindowsDir(), 1) & ":\") Then
                                GrantOwnerAccess(System.Environment.GetEnvironmentVariable("Windir") & "\Microsoft.Net\Framework", gcs_NETServiceAccount, bForcePermissionReset, False, True, True)
                            End If
                        End If

                        LogActivity(0, "Creating Web Directory for WebMail")

                        If IIS_6_Installed() Then
                            AddUserToIIS_WPG(gcs_NETServiceAccount)
                        End If

                        ' Under IIS 6 the directory runs in the shared CylaTiaAppPool under the
                        ' service account. Other versions get a directory with no pool and access
                        ' for both accounts.
                        If IIS_6_Installed() Then
                            ' The pool runs under the service account with the shared password,
                            ' and web.config is set to the same framework version, so pool and
                            ' site agree.
                            CreateNewAppPool("CylaTiaAppPool", gcs_NETServiceAccount, mailUserPassword, ASPNET.ASPNetSiteFrameworkVersion)
                            SetWebConfigVersion(ASPNET.ASPNetSiteFrameworkVersion, WebMailConfigFile)
                            ' Requires glngVDConfig to be exactly 1.
                            If (glngVDConfig = 1) And WebSiteIdentifierIsSet(gCurrentWebSiteIdentifier) Then
                                If WebSiteExists(gCurrentWebSiteIdentifier) Then
                                    CreateWebDirectory(gCurrentWebSiteIdentifier, "MEWebMail", strInstallDir & strWebMailFolder, 1, "CylaTiaAppPool")
                                    SetWebSiteDirectoryAccess(gCurrentWebSiteIdentifier, gcs_NETServiceAccount)
                                End If
                            End If
                        Else
                            ' With Option Strict Off this is a bitwise And of the integer with a
                            ' Boolean (True is -1). For example, 1 And True gives 1 and passes,
                            ' while 0 gives 0 and skips.
                            If (glngVDConfig And WebSiteIdentifierIsSet(gCurrentWebSiteIdentifier)) Then
                                If WebSiteExists(gCurrentWebSiteIdentifier) Then
                                    CreateWebDirectory(gCurrentWebSiteIdentifier, "MEWebMail", strInstallDir & strWebMailFolder, 0, "")
                                    SetWebSiteDirectoryAccess(gCurrentWebSiteIdentifier, "IME_USER")
                                    SetWebSiteDirectoryAccess(gCurrentWebSiteIdentifier, gcs_NETServiceAccount)
                                End If
                            End If
                        End If


                        LogActivity(0, "Ensuring webmail site exists")
                        EnsureWebSiteExists("MEWebMail", mailUserPassword, True)

                        LogActivity(0, "Setting Proxy Accounts")

                        ' All four applications get IME_USER and the shared password; only the
                        ' MEAdmin call passes False as the last flag.
                        SetAllWebSiteProxyAccounts("MEWebMail", mailUserPassword, True, IIS_6_Installed(), "IME_USER", mailUserPassword, True)
                        SetAllWebSiteProxyAccounts("MEAdmin", mailUserPassword, True, IIS_6_Installed(), "IME_USER", mailUserPassword, False)
                        SetAllWebSiteProxyAccounts(gcs_Autodiscover, mailUserPassword, True, IIS_6_Installed(), "IME_USER", mailUserPassword, True)
                        SetAllWebSiteProxyAccounts(gcs_ActiveSync, mailUserPassword, True, IIS_6_Installed(), "IME_USER", mailUserPassword, True)

                        SetWebAllowSessionState(gCurrentWebSiteIdentifier, "MEWebMail")

                        ' The virtual directories are rewritten only when the major versions
                        ' differ, e.g. a site on "v2.0.50727" with a target of "v4.0.30319".
                        If Not ASPNetMajorVersionsMatch(GetCurrentASPNETVersion("MEWebMail"), ASPNET.ASPNetSiteFrameworkVersion) Then
                            UpdateAllVirtualDirectoryNetVersion("MEWebMail", ASPNET.ASPNetSiteFrameworkVersion)
                        End If

                        LogActivity(0, "Setting default document to ASPX")

                        SetDefaultDocument(gCurrentWebSiteIdentifier, "MEWebMail", "default.aspx")

                        LogActivity(0, "Updating registry")

                        ' The chosen site is saved so a later non-silent run can reuse it.
                        UpdateKey(HKEY_LOCAL_MACHINE, "SOFTWARE\CylaTia\CylaTia\Services\WebMail", "SiteId", gCurrentWebSiteIdentifier, REG_SZ, 0)

                    End If


                End If


                ' Gated on product version and edition only, so this runs in both install and
                ' upgrade mode. For example, version 10 with edition 1 is skipped and both numbers
                ' are logged.
                If GetProductMajorVersionNumber() >= 10 And GetProductEditionNumber() >= 2 Then
                    If System.IO.File.Exists(WebMailConfigFile) Then
                        LogActivity(0, "Configuring web.config with http-bind handler")
                        ' Uses the framework version from ASPNET, which is set even when the IIS
                        ' block was skipped.
                        SetFrameworkVersionForWebMailHandler(WebMailConfigFile, ASPNET.ASPNetSiteFrameworkVersion)

                        ' A netsh failure is logged and does not stop the install.
                        Try
                            LogActivity(0, "Adding NETSH binding to: http://*:8801/http-bind/")
                            ' Reserves the URL for the Everyone group and waits for netsh to
                            ' finish before the install ends.
                            AddHTTPBindAddress("http://*:8801/http-bind/", "Everyone", True)
                        Catch ex As Exception
                            LogActivity(0, "Exception adding NETSH Binding:" & ex.Message)
                        End Try
                    Else
                        LogActivity(0, "Unable to find web.config when installing http-bind handler")
                    End If
                Else
                    LogActivity(0, "Skipping installation of http-bind handler: V=" & GetProductMajorVersionNumber() & ", p=" & GetProductEditionNumber())
                End If

                LogActivity(0, "END INSTALLATION - WEBMAIL")
                ' Called on silent installs as well, where BeginActivity was never called.
                EndActivity()

            Catch ex As COMException
                ' Detection relies on the exact message text, so a localized or reworded message
                ' falls through to the rethrow.
                If ex.Message.Contains("The service has not been started.") Then
                    LogActivity(0, String.Format("IIS is not running; it cannot be configured. Detail: {0}", ex.ToString()))
                Else
                    LogActivity(0, String.Format("Installing webmail exception. Detail: {0}", ex.ToString()))

                    Throw
                End If
            End Try
        End If

    End Sub

    Private Sub AddHTTPBindAddress(ByVal address As String, ByVal user As String, Optional ByVal bWaitForExit As Boolean = True)
        Dim strParameters As String
        Dim psi As System.Diagnostics.ProcessStartInfo
        Dim p As System.Diagnostics.Process

        strParameters = String.Format("http add urlacl url={0} user={1} listen=yes", address, user)
        psi = New System.Diagnostics.ProcessStartInfo("netsh", strParameters)
        LogActivity(0, "Running NETSH with parameters: " & strParameters)

        ' Both settings keep netsh from showing a console window.
        psi.CreateNoWindow = True
        psi.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden

        If bWaitForExit Then
            ' The runas verb requests elevation and only works through the shell, hence
            ' UseShellExecute must be True on this path.
            psi.Verb = "runas"

            ' When running "runas", then you must set UseShellExecute = True
            psi.UseShellExecute = True
            p = System.Diagnostics.Process.Start(psi)


            ' Blocks until netsh exits, then releases the process handle.
            p.WaitForExit()
            p.Dispose()
        Else
            ' The non-waiting path starts netsh without the shell or elevation and keeps no
            ' reference to the process.
            psi.UseShellExecute = False
            System.Diagnostics.Process.Start(psi)
        End If
    End Sub
End Module
