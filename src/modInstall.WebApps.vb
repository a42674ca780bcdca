' Installs, reconfigures and removes the product's ASP.NET web applications on the local web
' server, keeping the chosen site in the registry. DoWebmail takes the webmail virtual directory
' off its recorded or default site and clears the stored site id. The SelectAndInstall routines
' pick a web platform, either by dialog or from a given default, and hand off to the install
' routine with a silent flag taken from the command line. InstallWebApp looks up folder and
' web-root names through GetWebAppData, then sets up registration values, service accounts, NTFS
' permissions, web.config identity, the app pool and virtual directory, proxy accounts and the
' default document. gCurrentWebSiteIdentifier, glngVDConfig and gNetWebmail are module-wide state,
' shared with the selection forms.
Imports CylaTia.Installation
#If Not win32 Then
Imports CylaTia.Administration.Web.Servers
Imports System.Runtime.InteropServices
#End If
Partial Public Module modInstall

   ''' <summary>
   ''' Undoes the webmail web setup. Every failure is swallowed so that removal can never stop the
   ''' caller.
   ''' </summary>
   Public Sub DoWebmail()

      If ConfigurableWebServerIsAvailable() Then
         Try

            ' Uses the site recorded by an earlier install first, so the directory comes off the
            ' same site it was added to.
            gCurrentWebSiteIdentifier = modRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\WebMail", "SiteId", 0)
            ' When no site was recorded, falls back to the web server's default site through a
            ' manager that is disposed straight after the lookup.
            If WebSiteIdentifierIsSet(gCurrentWebSiteIdentifier) = False Then
               Try
                  Using WebServerManager As IWebServerManager = GetWebServerManagerFactory.InstantiateManager
                     gCurrentWebSiteIdentifier = WebServerManager.DefaultSite.Identifier
                  End Using
               Catch ex As Exception
                  ' If the manager can't be created, the identifier is left empty and
                  ' RemoveWebDirectory is still called with it.
                  gCurrentWebSiteIdentifier = ""
               End Try
            End If

            RemoveWebDirectory(gCurrentWebSiteIdentifier, "MEWebMail")
            ' Clearing SiteId means a later interactive InstallWebApp finds no stored site and
            ' shows the site-selection dialog again.
            modRegistry.DeleteRegistryValue("SOFTWARE\CylaTia\CylaTia\Services\WebMail", "SiteId", 0)

         Catch ex As Exception
         End Try
      End If


   End Sub

   Public Sub SelectAndInstallWebMail(ByRef InstallAction As String, ByRef bDebug As Boolean, ByRef InstallPassword As String, ByRef bForcePermissionReset As Boolean, ByRef DefaultOne As Integer, ByRef Prompt As Boolean, Optional ByVal InstallLegacy As Boolean = True, Optional ByVal NETVersion As String = "")

      ' When prompting, the platform choice is left to the modal frmSelectWebPlatform; otherwise
      ' DefaultOne is stored directly in gNetWebmail.
      If Prompt = True Then
         frmSelectWebPlatform.ShowDialog()
      Else
         gNetWebmail = DefaultOne
      End If

      ' Silent mode is chosen when the last two characters of the command line, upper-cased, are
      ' "/S". For example, "setup.exe /s" runs silently, but "setup.exe /s /x" does not.
      If UCase(Microsoft.VisualBasic.Right(modCommandLine.CommandLine(), 2)) = "/S" Then
         InstallWebMail(True, bDebug, InstallPassword, bForcePermissionReset, InstallLegacy, NETVersion)
      Else
         InstallWebMail(False, bDebug, InstallPassword, bForcePermissionReset, InstallLegacy, NETVersion)
      End If


   End Sub

   ''' <summary>
   ''' Follows the same selection steps as SelectAndInstallWebMail, and also forwards the caller's
   ''' InstallAction to InstallWebAdmin.
   ''' </summary>
   Public Sub SelectAndInstallWebAdmin(ByRef InstallAction As String, ByRef bDebug As Boolean, ByRef InstallPassword As String, ByRef bForcePermissionReset As Boolean, ByRef DefaultOne As Integer, ByRef Prompt As Boolean, Optional ByVal InstallLegacy As Boolean = True, Optional ByVal NETVersion As String = "")

      If Prompt = True Then
         frmSelectWebPlatform.ShowDialog()
      Else
         gNetWebmail = DefaultOne
      End If

      If UCase(Microsoft.VisualBasic.Right(modCommandLine.CommandLine(), 2)) = "/S" Then
         InstallWebAdmin(True, InstallAction, bDebug, InstallPassword, bForcePermissionReset, InstallLegacy, NETVersion)
      Else
         InstallWebAdmin(False, InstallAction, bDebug, InstallPassword, bForcePermissionReset, InstallLegacy, NETVersion)
      End If

   End Sub

   ''' <summary>
   '''   Provides detail about a web application.
   ''' </summary>
   ''' <param name="WebApp"></param>
   ''' <param name="appData"></param>
   ''' <returns>An application identifier, otherwise 0.</returns>
   Public Function GetWebAppData(ByVal WebApp As String, ByRef appData As WebAppData) As Integer

      ' Because appData is ByRef, a caller that passes Nothing gets back the new instance made
      ' here.
      If appData Is Nothing Then
         appData = New WebAppData()
      End If

      ' Returns 1 for any of the four known codes. For any other code it returns 0 and leaves
      ' appData's fields as they were.
      Dim lngResult As Integer = 1
      ' The match ignores case through UCase, so "webmail", "WebMail" and "WEBMAIL" all pick this
      ' branch.
      If UCase(WebApp) = "WEBMAIL" Then
         appData.Name = "WebMail"
         appData.Folder = "WebMail"
         appData.DotNetFolder = "NetWebMail"
         appData.WebRoot = "MEWebMail"
      ElseIf UCase(WebApp) = "WEBADMIN" Then
         appData.Name = "WebAdmin"
         appData.Folder = "WebAdmin"
         appData.DotNetFolder = "NetWebAdmin"
         appData.WebRoot = "MEAdmin"
      ElseIf UCase(WebApp) = "WEBMOBILE" Then
         appData.Name = "Mobile"
         appData.Folder = "Mobile"
         appData.DotNetFolder = "NetMobile"
         ' Mobile and protocols take their web roots from shared constants. InstallWebApp compares
         ' WebRoot with these same constants to decide which proxy-account calls apply to the app
         ' being installed.
         appData.WebRoot = gcs_NetWebMobile
      ElseIf UCase(WebApp) = "PROTOCOLS" Then
         appData.Name = "Protocol"
         appData.Folder = "Protocols"
         appData.DotNetFolder = "NetProtocol"
         appData.WebRoot = gcs_NetProtocol
      Else
         lngResult = 0
      End If

      Return lngResult

   End Function

   ''' <summary>
   ''' Returns whole seconds since 1970-01-01 UTC, or 0 if anything fails.
   ''' </summary>
   Public Function GetSecondsSinceEpoc() As Integer

      Dim secs As Integer = 0
      Try
         Dim span As TimeSpan
         Dim epoc As DateTime
         epoc = New DateTime(1970, 1, 1)
         ' The current local time is converted to UTC before subtracting, so the result doesn't
         ' depend on the machine's time zone.
         span = DateTime.Now.ToUniversalTime().Subtract(epoc)
         ' TotalSeconds is a Double, and the implicit conversion to Integer rounds to nearest with
         ' ties to even: 10.5 becomes 10 and 11.5 becomes 12. A value beyond the Integer range
         ' raises an exception, and the catch below turns it into 0.
         secs = span.TotalSeconds
      Catch ex As Exception
         secs = 0
      End Try

      Return secs

   End Function

   ''' <summary>
   ''' Records the evaluation start as "RAW:" plus the epoch seconds, for example "RAW:120" for 120
   ''' seconds. It then makes sure an installation identity exists.
   ''' </summary>
   Private Sub ConfigureEvaluationPeriod(Optional ByVal ForceResetEval As Boolean = False)

      ' Add configuration for evaluation period
      If Len(modRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Registration", "Install Key", 0)) <= 0 Or ForceResetEval = True Then
         ' Written only when no Install Key exists yet or a reset is forced, so repeat installs
         ' keep the original start value. The condition uses Or, so both sides are always
         ' evaluated.
         modRegistry.SetRegistryString("SOFTWARE\CylaTia\CylaTia\Registration", "Install Key", "RAW:" & CStr(GetSecondsSinceEpoc()), 1)
      End If

      ConfigureInstance()

   End Sub
   Private Sub ConfigureInstance()

      ' The identity GUID is created only once, in "D" format (32 hex digits with hyphens), so
      ' reinstalls keep the same identity.
      If Len(modRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Registration", "Identity", 0)) <= 0 Then
         modRegistry.SetRegistryString("SOFTWARE\CylaTia\CylaTia\Registration", "Identity", System.Guid.NewGuid().ToString("D"), 1)
      End If

   End Sub

   ''' <summary>
   ''' Installs a Web Application, such as WebMail, Mobile, Protocols, WebAdmin
   ''' </summary>
   ''' <param name="WebApp">WebApp - application code such as WebMail, Mobile, Protocols, WebAdmin</param>
   ''' <param name="InstallAction"></param>
   ''' <param name="bDebug"></param>
   ''' <param name="InstallPassword"></param>
   ''' <param name="bForcePermissionReset"></param>
   ''' <param name="bAllowVirtualDirectoryOption"></param>
   ''' <param name="InstallLegacy">Install for Legacy ASP</param>
   ''' <param name="NETVersion">The version of .NET</param>
   ''' <param name="AppPoolName">The name of the app pool to operate against</param>
   ''' <remarks></remarks>
   Public Sub InstallWebApp(ByVal WebApp As String, ByVal InstallAction As String, ByVal bDebug As Boolean, ByVal InstallPassword As String, ByVal bForcePermissionReset As Boolean, ByVal bAllowVirtualDirectoryOption As Boolean, Optional ByVal InstallLegacy As Boolean = True, Optional ByVal NETVersion As String = "", Optional ByVal AppPoolName As String = "CylaTiaAppPool")

      ' Does nothing at all when no configurable web server is present, so no accounts,
      ' permissions or registry values are touched.
      If ConfigurableWebServerIsAvailable() = False Then
         Exit Sub
      End If

      Dim strWebConfigFile As String
      Dim ApplicationDir As String
      Dim DotNetFolder As String
      Dim bSilentInstall As Boolean
      Dim appData As WebAppData
      Dim osDetails As clsOSDetails
      Dim bIsWin2K8 As Boolean
      Dim rValue As Long
      Dim strASPNETIdentity As String
      Dim strPW As String
      Dim AspNetEnv As ASPNetEnvironment
      Try

         ' The install is silent when either the InstallAction argument or the end of the process
         ' command line is "/S".
         bSilentInstall = UCase(InstallAction) = "/S" Or UCase(Microsoft.VisualBasic.Right(CommandLine(), 2)) = "/S"

         appData = Nothing
         ' The return code is not checked, so WebApp must be one of the codes GetWebAppData knows,
         ' because the steps below read the fields it fills.
         GetWebAppData(WebApp, appData)

         LogActivity(0, "BEGIN INSTALLATION - " & UCase(appData.Name))
         LogActivity(0, "Agent: .Net Installer")

         ' Only file-system paths use this backslash form. IIS directory calls below take the
         ' unconverted appData.DotNetFolder.
         DotNetFolder = appData.DotNetFolder.Replace("/", "\")

         osDetails = New clsOSDetails()
         ' The OS check is made once and cached, and decides below whether the ISAPI access and
         ' .NET Framework folder grants run.
         bIsWin2K8 = osDetails.IsWin2K8
         osDetails = Nothing

         If bSilentInstall = False Then
            BeginActivity("Installing " & appData.Name)
            ShowActivity("MailEnable setup is now installing " & appData.Name & ".", "Please Wait ...")
         End If

         ' Run before any web setup, so the registration values exist even if a later step throws.
         ConfigureEvaluationPeriod()

         LogActivity(0, "Installing MailEnable " & appData.Name & " starting on " & FormatDateTime(Now, DateFormat.LongDate) & " at " & FormatDateTime(Now, DateFormat.LongTime))
         LogActivity(0, "Setting access to existing ISAPI Filters/Extensions")
         If bIsWin2K8 = False Then
            CheckISAPIAccess(True)
         End If

         If NETVersion = "" Then
            ' With no version given, the ASP.NET environment is detected from the app pool.
            ' Otherwise, defaults for the requested version are loaded from that pool.
            AspNetEnv = DetectASPNetEnvironment(AppPoolName, NETVersion, Nothing)
         Else
            AspNetEnv = LoadASPNetGlobalDefaultsFromAppPool(AppPoolName, NETVersion, "")
         End If
         strASPNETIdentity = GetASPNETIdentity(AspNetEnv.ASPNetSiteFrameworkVersion, AspNetEnv.ASPNetSiteFrameworkPlatform, gcs_NETServiceAccount)

         If Len(strASPNETIdentity) = 0 Then
            LogActivity(0, ".NET ASP Worker Process (aspnet_wp) account for framework " & AspNetEnv.ASPNetSiteFrameworkVersion & " is: " & strASPNETIdentity)
         Else
            LogActivity(0, ".NET ASP Worker Process (aspnet_wp) account for framework " & AspNetEnv.ASPNetSiteFrameworkVersion & " is: " & strASPNETIdentity)
         End If

         '\ Get web site, if any
         gCurrentWebSiteIdentifier = modRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\" & appData.Name, "SiteId", 0)

         If bAllowVirtualDirectoryOption = True Then

            ' \ Virtual Directory
            If RegistryKeyValueExists("SOFTWARE\CylaTia\CylaTia\Services\" & appData.Name, "Virtual Directory", REG_DWORD, 0) = False Then
               ' \ Default - VD on for server
               glngVDConfig = 1
            Else
               glngVDConfig = modRegistry.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\" & appData.Name, "Virtual Directory", 0)
            End If

            ' In silent mode the default site always wins, replacing any SiteId read above. If it
            ' can't be found, the identifier becomes empty.
            If bSilentInstall Then
               Try
                  ' \\ Try to find site if silent
                  Using WebServerManager As IWebServerManager = GetWebServerManagerFactory.InstantiateManager
                     gCurrentWebSiteIdentifier = WebServerManager.DefaultSite.Identifier
                  End Using
               Catch ex As Exception
                  gCurrentWebSiteIdentifier = ""
               End Try
            Else
               Try
                  ' \ Grab if required
                  gCurrentWebSiteIdentifier = modRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\" & appData.Name, "SiteId", 0)

                  ' Shows the site dialog when the stored site id is unset, when the site no
                  ' longer exists, or when the VD value was never written. Or evaluates all three
                  ' checks every time.
                  If WebSiteIdentifierIsSet(gCurrentWebSiteIdentifier) = False _
                       Or WebSiteExists(gCurrentWebSiteIdentifier) = False _
                       Or RegistryKeyValueExists("SOFTWARE\CylaTia\CylaTia\Services\" & appData.Name, "Virtual Directory", REG_DWORD, 0) = False Then

                     frmSelectWeb.Text = "Select " & appData.Name & " Web Root"
                     frmSelectWeb.chkConfigureVD.Text = "Configure " & appData.Name & " as an IIS Virtual Directory"
                     frmSelectWeb.lblWebApplication.Text = appData.Name
                     frmSelectWeb.ShowDialog()
                     ' Saves the VD choice as a REG_DWORD so later interactive runs skip the
                     ' dialog, as long as the stored site still exists.
                     modRegistry.SetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\" & appData.Name, "Virtual Directory", CStr(glngVDConfig), REG_DWORD)
                  End If

               Catch ex As Exception
               End Try

            End If
         Else
            ' Callers that don't allow the virtual-directory option never get a directory created,
            ' whatever the registry holds.
            glngVDConfig = 0
         End If

         If bSilentInstall = False Then
            ShowActivity("MailEnable setup is now setting account credentials for services.", "Please Wait ...")
         End If

         ' An existing proxy password is reused. Only on first install is InstallPassword stored
         ' and used, so reinstalls keep the account passwords unchanged.
         strPW = GetProxyPassword("")
         If Len(strPW) <= 0 Then
            SetProxyPassword(InstallPassword, "")
            strPW = InstallPassword
         End If

         ' Both success and "user exists" count as success and lead to the Users group being
         ' added. Other error codes skip the group, but privileges and the password reset below
         ' still run.
         Select Case AddUserAccount(GetNodeName(), "IME_USER", strPW, "MailEnable Internet User", "MailEnable IIS Service Account")
            Case 0, NetUserError.NERR_UserExists
               LogActivity(0, "Successfully added user IME_USER")
               rValue = AddLogonToGroup("IME_USER", "Users")
         End Select

         SetUserPrivileges("IME_USER")

         ' Resets the password even for an existing account, so the account matches strPW, which
         ' is what the app pool and proxy settings use.
         rValue = ChangePassword("IME_USER", GetNodeName(), "", strPW, False)

         Select Case AddUserAccount(GetNodeName(), gcs_NETServiceAccount, strPW, "MailEnable Internet User", "MailEnable Component Services Account")
            Case 0, NetUserError.NERR_UserExists
               LogActivity(0, "Successfully added user " & "IME_ADMIN")
               SetAdminPrivileges(gcs_NETServiceAccount)
               rValue = AddLogonToGroup(gcs_NETServiceAccount, "Users")
         End Select

         If bDebug Then
            LogActivity(0, "ProgIDs in Mail Enable COM package")
            ShowDLLsInPackage("CylaTia")
         End If

         ' With no application directory the End statement stops the whole process at once, and
         ' the Try/Catch and EndActivity below are skipped.
         ApplicationDir = GetApplicationDirectory("")
         If Len(Trim(ApplicationDir)) = 0 Then
            LogActivity(0, "Could not retrieve MailEnable application directory from registry.")
            End
         End If

         rValue = ChangePassword(gcs_NETServiceAccount, GetNodeName(), "", strPW, False)

         LogActivity(0, "Checking application directory permissions")
         ' NTFS is checked on the drive letter taken from the first character. For example,
         ' "D:\Apps\" checks "D:\".
         If IsNTFS(Left(ApplicationDir, 1) & ":\") Then

            LogActivity(0, "Granting access to " & ApplicationDir & " for " & "IME_ADMIN")
            rValue = GrantDirectoryOwnerReadAccess(ApplicationDir, gcs_NETServiceAccount, bForcePermissionReset)

            ' The 64-bit folder is the path formed by adding "64" to the application directory,
            ' and it gets the same grant only if it exists.
            If FolderExists(ApplicationDir & "64") Then
               LogActivity(0, "Granting access to bin64 for " & "IME_ADMIN")
               rValue = GrantDirectoryOwnerReadAccess(ApplicationDir & "64", gcs_NETServiceAccount, bForcePermissionReset)
            End If

            LogActivity(0, "Granting access to " & appData.Name & " for " & "IME_ADMIN")
            ' InStr looks for the service account name inside the literal "IME_USER", ignoring
            ' case. The user account gets its own grant only when the name isn't found there.
            If InStr(1, "IME_USER", gcs_NETServiceAccount, CompareMethod.Text) <= 0 Then
               rValue = GrantDirectoryOwnerReadAccess(ApplicationDir & DotNetFolder, "IME_USER", bForcePermissionReset)
            End If


            GrantFullAccessToSkins(ApplicationDir & DotNetFolder, gcs_NETServiceAccount, bForcePermissionReset)
            ' InStr returning 0 means the ASP.NET identity doesn't contain the service account
            ' name, ignoring case, so the skins folders get a second, separate grant.
            If InStr(1, strASPNETIdentity, gcs_NETServiceAccount, CompareMethod.Text) = 0 Then
               GrantFullAccessToSkins(ApplicationDir & DotNetFolder, strASPNETIdentity, bForcePermissionReset)
            End If
         Else
            LogActivity(0, "Unable to grant " & "IME_ADMIN" & " access to " & ApplicationDir & ". The volume does not seem to be NTFS or a local drive.")
         End If

         If bSilentInstall = False Then
            ShowActivity("MailEnable setup is now installing " & appData.Name & ".", "Please Wait ...")
         End If

         strWebConfigFile = GetWebConfigPath(appData.Name)
         SetWebConfigIdentity(strWebConfigFile, appData.Name)

         If FileExists(ApplicationDir & DotNetFolder & "\web.config") Then
            ' The worker identity is granted access only when web.config already exists. The
            ' service account grant below is attempted either way.
            rValue = GrantOwnerAccess(ApplicationDir & DotNetFolder & "\web.config", strASPNETIdentity, bForcePermissionReset, False, True, False)
         End If
         rValue = GrantOwnerAccess(ApplicationDir & DotNetFolder & "\web.config", gcs_NETServiceAccount, bForcePermissionReset, False, True, False)


         ' \\ Set the config.....
         SetASPNetIdentity(appData.Name, gcs_NETServiceAccount, strPW, strASPNETIdentity, True, bSilentInstall)
         ' Marks the installed application type as ASPX after the identity has been written into
         ' web.config.
         SetWebApplicationType("ASPX")

         If bIsWin2K8 = False Then
            '\\  Grant access on the framework.
            LogActivity(0, "Granting access to .NET Framework for " & "IME_ADMIN")
            ' The Framework folder grant uses the drive of the Windows directory and is skipped on
            ' non-NTFS volumes.
            If IsNTFS(Microsoft.VisualBasic.Left(GetWindowsDir(), 1) & ":\") Then
               rValue = GrantOwnerAccess(GetWindowsDir() & "\Microsoft.Net\Framework", gcs_NETServiceAccount, bForcePermissionReset, False, True, True)
            End If
         End If

         '\\  Add to group to provide access to users
         If IIS_6_Installed() Then
            AddUserToIIS_WPG(gcs_NETServiceAccount)
         End If

         If IIS_7_Installed() Then
            AddUserToIIS_IUSRS(gcs_NETServiceAccount)
         End If

         '\\ Configure ASP.NET (Win2k3/IIS6)
         If IIS_6_Installed Then

            ' The IIS 6 path runs the application in its own pool under the service account with
            ' strPW.
            CreateNewAppPool(AppPoolName, gcs_NETServiceAccount, strPW, "")

            '\\  Add sub application as required
            If (glngVDConfig = 1 And WebSiteIdentifierIsSet(gCurrentWebSiteIdentifier)) _
                  AndAlso ((UCase(WebApp) <> "WEBMOBILE") _
                  And (UCase(WebApp) <> "PROTOCOLS")) _
                  Then
               '\\ Failure may occur if application already exists.....OK, ignore.
               CreateWebDirectory(gCurrentWebSiteIdentifier, appData.DotNetFolder, ApplicationDir & DotNetFolder, 1, AppPoolName)
               SetWebSiteDirectoryAccess(gCurrentWebSiteIdentifier, gcs_NETServiceAccount)
            End If

         ElseIf glngVDConfig And (WebSiteIdentifierIsSet(gCurrentWebSiteIdentifier)) Then

            '\\  Virtual directories configured in same way for Win2k and IIS5

            '\\  Check composite key - comprised of gCurrentWebSiteIdentifier
            '     Default behaviour - re-install all directories for which
            '     SiteId is set
            CreateWebDirectory(gCurrentWebSiteIdentifier, appData.Folder, ApplicationDir & DotNetFolder, False, "")

            '\\  Grant application user access to manage site
            SetWebSiteDirectoryAccess(gCurrentWebSiteIdentifier, "IME_USER")
            SetWebSiteDirectoryAccess(gCurrentWebSiteIdentifier, gcs_NETServiceAccount)

         End If

         LogActivity(0, "Setting Proxy Accounts")

         LogActivity(0, "Setting proxy account for all mewebmail virtual directories")
         ' Every webmail and admin directory gets the proxy account. The final flag is True only
         ' for the web root of the app now being installed.
         SetAllWebSiteProxyAccounts("MEWebMail", strPW, True, IIS_6_Installed, "IME_USER", strPW, "MEWebMail" = appData.WebRoot)

         LogActivity(0, "Setting proxy account for all meadmin virtual directories")
         SetAllWebSiteProxyAccounts("MEAdmin", strPW, True, IIS_6_Installed, "IME_USER", strPW, "MEAdmin" = appData.WebRoot)

         '\\ Automatically update autodiscover site and Mobile Sync sites.
         SetAllWebSiteProxyAccounts(gcs_Autodiscover, strPW, True, IIS_6_Installed, "IME_USER", strPW, True)
         ' Autodiscover and ActiveSync sites are always updated, whichever app is being installed.
         SetAllWebSiteProxyAccounts(gcs_ActiveSync, strPW, True, IIS_6_Installed, "IME_USER", strPW, True)

         LogActivity(0, "Setting proxy account for mobile site")
         SetApplicationWebSiteProxyAccount(gcs_NetWebMobile, strPW, True, IIS_6_Installed, "IME_USER", strPW, gcs_NetWebMobile = appData.WebRoot)

         ' The protocol site's proxy account is set only when protocols is the app being
         ' installed.
         If gcs_NetProtocol = appData.WebRoot Then
            '\\ Protocol needs to connect to web config service.
            SetApplicationWebSiteProxyAccount(gcs_NetProtocol, strPW, True, IIS_6_Installed, "IME_USER", strPW, gcs_NetProtocol = appData.WebRoot)
         End If

         If String.IsNullOrEmpty(AspNetEnv.ASPNetSiteFrameworkVersion) Then
            ' If no framework version is known yet, detection runs again without a version hint,
            ' so the version check below has a value to compare.
            AspNetEnv = DetectASPNetEnvironment(AppPoolName, Nothing, Nothing)
         End If


         rValue = SetWebAllowSessionState(gCurrentWebSiteIdentifier, appData.DotNetFolder)


         '// Ensure that pipeline (below) works properly for all virtual directories.
         If Not ASPNetMajorVersionsMatch(GetCurrentASPNETVersion(appData.WebRoot), AspNetEnv.ASPNetSiteFrameworkVersion) Then
            UpdateAllVirtualDirectoryNetVersion(appData.WebRoot, AspNetEnv.ASPNetSiteFrameworkVersion)
         End If

         If UCase(WebApp) = "PROTOCOLS" Then
            ' // Support mapping of IIS global 404 handler to protocol handler for pickup of .pro file extensions.
            SetFrameworkVersionForProtocolsHandler(strWebConfigFile, AspNetEnv.ASPNetSiteFrameworkVersion)
         End If

         '\\  Set default document to default.aspx.
         LogActivity(0, "Setting default document to default.aspx")
         rValue = SetDefaultDocument(gCurrentWebSiteIdentifier, appData.DotNetFolder, "default.aspx")

         LogActivity(0, "Updating registry")
         ' Writes the final site id back as REG_SZ. Both DoWebmail and later installs read this
         ' value to find the same site.
         rValue = UpdateKey(HKEY_LOCAL_MACHINE, "SOFTWARE\CylaTia\CylaTia\Services\" & appData.Name, "SiteId", gCurrentWebSiteIdentifier, REG_SZ, 0)

         LogActivity(0, "END INSTALLATION - " & UCase(appData.Name))
         If bSilentInstall = False Then
            EndActivity()
         End If

      Catch ex As COMException
         ' Only a COMException saying the service hasn't started is logged and treated as IIS
         ' being stopped. Any other COMException is rethrown, and other exception types are not
         ' caught here.
         If ex.Message.Contains("The service has not been started.") Then
            ' // OK, IIS not running.
            LogActivity(0, String.Format("IIS is not running; it cannot be configured. Detail: {0}", ex.ToString()))
         Else
            Throw
         End If
      End Try

   End Sub

End Module
