Option Strict Off
Option Explicit On
Imports Microsoft.Win32
Imports System
Imports System.IO
Imports System.IO.File
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Principal
Imports System.Security.Permissions

Imports CylaTia.Installation
Imports CylaTia.Installation.modUsefulAPI
Imports CylaTia.Installation.modLogging
Imports CylaTia.Installation.modHotFix
Imports CylaTia.Installation.modPermissions
Imports CylaTia.Administration.Web.Servers
Imports CylaTia.Installation.modIISLibrary


Partial Public Module modInstall

  Public Sub InstallWebAdmin(ByVal bSilentInstall As Boolean, ByRef InstallAction As String, ByRef bDebug As Boolean, ByRef InstallPassword As String, ByRef bForcePermissionReset As Boolean, Optional ByVal InstallLegacy As Boolean = True, Optional ByVal NETVersion As String = "")

    If ConfigurableWebServerIsAvailable() = False Then
      Return
    End If

    Try
      'Set common parameters.
      bSilentInstall = (UCase(InstallAction) = "/S") Or bSilentInstall

      LogActivity(0, "BEGIN INSTALLATION - WEBADMIN")
      LogActivity(0, "Agent: .Net Installer")

      ' ---------------------------------------------------------------------
      ' load the web.config for webadmin
      ' ---------------------------------------------------------------------
      Dim sWebConfigWebAdmin_Config As String = GetWebConfigPath("MEAdmin")
      SetWebConfigIdentity(sWebConfigWebAdmin_Config, "WebAdmin")

      Dim aspNetEnvironment As ASPNetEnvironment
      If NETVersion = "" Then
        ' An empty NETVersion means the framework version is detected. Otherwise the global
        ' defaults for the given version are loaded from the pool.
        aspNetEnvironment = DetectASPNetEnvironment("CylaTiaAppPool", NETVersion, Nothing)
      Else
        aspNetEnvironment = LoadASPNetGlobalDefaultsFromAppPool("CylaTiaAppPool", NETVersion, "")
      End If

      ConfigurePerfMonReadPermissions(gcs_NETServiceAccount)

      'As this version is new we now always add in full permissions to IIS Config
      GrantIISConfigChanges(gcs_NETServiceAccount, bForcePermissionReset)

      ' ---------------------------------------------------------------------
      ' If strict security mode is enabled
      ' then add anonymous system admin to have registry permisisons.
      ' ---------------------------------------------------------------------
      If RegistryKeyValueExists("SOFTWARE\CylaTia\CylaTia\Services\WebAdmin\Options", "System Admin Enabled", REG_DWORD, 0) Then
        SetRegistryAccess(gcs_NETServiceAccount, "", "SOFTWARE\CylaTia\CylaTia", "/full")
      End If

      If UpgradeMode = True Then

        ' Set current ASP.NET version on application, then ensure that any upgrades to settings are reflected in web-site maps
        Using webManager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
          For Each application As IApplication In FindApplications(webManager, "MEAdmin", True)
            ' Site maps are refreshed for every MEAdmin application before deciding whether
            ' upgrade mode applies.
            ConfigureVirtualDirectoryFrameworkSiteMaps(webManager, application, aspNetEnvironment.ASPNetSiteFrameworkVersion)
          Next
        End Using

        If SiteAliasExists("MEAdmin") = False Then
          ' If upgrade mode, but the application does not exist, then disable upgrade mode
          LogActivity(0, "Upgrade mode was specified, but the web application (MEAdmin) did not exist. Upgrade Mode was ignored")
          ' This clears the module-wide flag, not a local copy. Later calls in this process also
          ' see non-upgrade mode.
          UpgradeMode = False
        Else
          LogActivity(0, "Installation is in Upgrade Mode. IIS integration will not be updated (Framework Min Version indicates that .NET applications were already installed)")
          ' This returns before BeginActivity has opened any window, so no EndActivity is needed.
          ' The IIS steps below are skipped entirely in upgrade mode.
          Return
        End If

      End If

      Dim WebsiteRoot As String
      Dim WebAdminPath As String = "\NetWebAdmin"

      Dim os As clsOSDetails = New clsOSDetails
      Dim IsWin2K8 As Boolean = os.IsWin2K8
      Dim IsWin2kOrLater As Boolean = os.IsWin2KOrLater
      os = Nothing

      WebsiteRoot = GetApplicationDirectory("")

      If bSilentInstall = False Then
        modActivity.BeginActivity("Installing WebAdmin")
        modActivity.ShowActivity("CylaTia setup is now installing webadmin.", "Please Wait ...")
      End If

      Dim dotNETWebAdminOwnerAccount As String = GetASPNETIdentity(aspNetEnvironment.ASPNetSiteFrameworkVersion, aspNetEnvironment.ASPNetSiteFrameworkPlatform, gcs_NETServiceAccount)

      ConfigureEvaluationPeriod(False)

      LogActivity(0, "Installing CylaTia WebAdmin starting on " & FormatDateTime(Now, DateFormat.LongDate) & " at " & FormatDateTime(Now, DateFormat.LongTime))

      ' End terminates the whole process at once. With /SC, only the evaluation-period setup above
      ' runs, and the END log line is never written.
      If UCase(InstallAction) = "/SC" Then
        End
      End If

      'Load the current ME Settings.

      If Not RegistryKeyValueExists("SOFTWARE\CylaTia\CylaTia\Services\WebAdmin", "Virtual Directory", REG_DWORD, 0) Then
        ' When the registry value is missing, the default is to configure webadmin as a virtual
        ' directory.
        glngVDConfig = 1
      Else
        glngVDConfig = GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WebAdmin", "Virtual Directory", 0)
      End If

      If bSilentInstall Then
        Try
          Using webServerManager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
            gCurrentWebSiteIdentifier = webServerManager.DefaultSite.Identifier
          End Using
        Catch ex As Exception
          ' An empty identifier skips the account and permission block below unless
          ' bForcePermissionReset is set.
          gCurrentWebSiteIdentifier = ""
        End Try
      Else
        'Get the current Web ID
        Try
          gCurrentWebSiteIdentifier = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\WebAdmin", "SiteId", 0)
          If Not WebSiteIdentifierIsSet(gCurrentWebSiteIdentifier) Or Not WebSiteExists(gCurrentWebSiteIdentifier) Or Not RegistryKeyValueExists("SOFTWARE\CylaTia\CylaTia\Services\WebAdmin", "Virtual Directory", REG_DWORD, 0) Then

            frmSelectWeb.Text = "Select Web Admininistration Web Root"
            frmSelectWeb.chkConfigureVD.Text = "Configure web admin as an IIS Virtual Directory"
            frmSelectWeb.lblWebApplication.Text = "MEAdmin"
            frmSelectWeb.ShowDialog()

            ' Save the VD preferences to the registry
            SetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\WebAdmin", _
              "Virtual Directory", _
              CStr(glngVDConfig), REG_DWORD)

          End If
        Catch eWebSettings As Exception
          LogActivity(0, String.Format("Exception reading the WebAdmin web site settings. Detail: {0}", eWebSettings.ToString))
        End Try
      End If

      '--------------------------------------------------------------------
      ' Validate the identity
      'Ensure the basic accounts are added to to the directories...
      '--------------------------------------------------------------------
      If WebSiteIdentifierIsSet(gCurrentWebSiteIdentifier) Or bForcePermissionReset Then
        Dim proxyPassword As String

        'Get the Password (either from the installation form, or from IIS)
        proxyPassword = GetProxyPassword("")

        'Set the IME_ACCOUNT Settings.
        If Not bSilentInstall Then
          modActivity.ShowActivity("CylaTia setup is now setting account credentials for services.", "Please Wait ...")
        End If

        'Get the password. If the password has not been defined (upgrade path) then
        'set it to use the password provided.
        If Len(proxyPassword) <= 0 Then
          ' This is stored before the accounts are created, so every step below uses the same
          ' password as the one saved.
          SetProxyPassword(InstallPassword, "")
          proxyPassword = InstallPassword
        End If

        Dim ret_AddUser As Integer

        ret_AddUser = AddUserAccount(Environment.MachineName, "IME_USER", proxyPassword, "CylaTia Internet User", "CylaTia IIS Service Account")

        Select Case ret_AddUser
          ' Only results 0 and NERR_UserExists add the account to Users. With any other
          ' result the group step is skipped, but privileges and the password are still applied below.
          Case 0, NetUserError.NERR_UserExists
            'Add to the users group.
            AddLogonToGroup("IME_USER", "Users")
        End Select

        'Set info for User.
        SetUserPrivileges("IME_USER")

        'Check that the IME Admin is added.
        Dim ret_AddUserAdmin As Integer

        ret_AddUserAdmin = AddUserAccount(Environment.MachineName, gcs_NETServiceAccount, proxyPassword, "CylaTia Internet User", "CylaTia Component Services Account")

        Select Case ret_AddUserAdmin
          Case 0, NetUserError.NERR_UserExists
            'Add to the users group.
            AddLogonToGroup(gcs_NETServiceAccount, "Users")
        End Select

        'Set info for Administrator (Local Admin).
        SetAdminPrivileges(gcs_NETServiceAccount)

        'Set the passwords for these accounts.
        ChangePassword("IME_USER", Environment.MachineName, "", proxyPassword, False)
        ' Both passwords are reset even when the accounts already existed, so they always match
        ' proxyPassword, which the IIS proxy settings below also use.
        ChangePassword(gcs_NETServiceAccount, Environment.MachineName, "", proxyPassword, False)

        LogActivity(0, "Creating web directory for WebAdmin as " & WebsiteRoot & WebAdminPath)

        ' Ensure that the user is added to the appropriate web group (for RPC - actually only required with IIS6...)
        If IIS_6_Installed() Then
          AddUserToIIS_WPG(gcs_NETServiceAccount)
        End If

        ' If the web.config exists, then grant current account access (SYSTEM/ASPNet) and the IME_ADMIN account
        If System.IO.File.Exists(WebsiteRoot & "\NetWebAdmin\web.config") = True Then
          ' The file may not exist yet, so grants are applied only when it does. The owner
          ' identity and IME_ADMIN are granted separately.
          GrantOwnerAccess(WebsiteRoot & "\NetWebAdmin\web.config", dotNETWebAdminOwnerAccount, bForcePermissionReset, False, True, False)
          GrantOwnerAccess(WebsiteRoot & "\NetWebAdmin\web.config", gcs_NETServiceAccount, bForcePermissionReset, False, True, False)
        End If

        'The webadmin needs read access to the registry.
        SetRegistryAccess(gcs_NETServiceAccount, "", "SOFTWARE\CylaTia\CylaTia", "/read")

        'Change the identity of the app pools.
        SetASPNetIdentity("WebAdmin", gcs_NETServiceAccount, proxyPassword, dotNETWebAdminOwnerAccount, True, bSilentInstall)

        If IIS_6_Installed() Then

          'Register AppPool
          CreateNewAppPool("CylaTiaAppPool", gcs_NETServiceAccount, proxyPassword, aspNetEnvironment.ASPNetSiteFrameworkVersion)

          ' With Option Strict Off, the Boolean converts to -1 (True) or 0 before the bitwise And,
          ' so this is true only when glngVDConfig is nonzero and an identifier is set. For
          ' example, 1 And -1 = 1 is true, and 1 And 0 = 0 is false.
          If CBool(glngVDConfig And WebSiteIdentifierIsSet(gCurrentWebSiteIdentifier)) = True Then
            If WebSiteExists(gCurrentWebSiteIdentifier) Then
              CreateWebDirectory(gCurrentWebSiteIdentifier, "MEAdmin", WebsiteRoot & WebAdminPath, 1, "CylaTiaAppPool")
              SetWebSiteDirectoryAccess(gCurrentWebSiteIdentifier, gcs_NETServiceAccount)
            End If
          End If

        Else

          If CBool(glngVDConfig And WebSiteIdentifierIsSet(gCurrentWebSiteIdentifier)) = True Then
            If WebSiteExists(gCurrentWebSiteIdentifier) Then
              ' No application pool is named on this path, unlike the IIS 6 branch.
              CreateWebDirectory(gCurrentWebSiteIdentifier, "MEAdmin", WebsiteRoot & WebAdminPath, 0, "")
              SetWebSiteDirectoryAccess(gCurrentWebSiteIdentifier, gcs_NETServiceAccount)
            End If
          End If

        End If

        'Enable new user access.
        If IsNTFS(Left(GetApplicationDirectory(""), 1) & ":\") Then

          'Change the Web Application Type
          SetWebApplicationType("ASPX")

          LogActivity(0, "Granting access to .NET webadmin for IME_ADMIN")
          GrantDirectoryOwnerReadAccess(WebsiteRoot & WebAdminPath, gcs_NETServiceAccount, bForcePermissionReset)

          LogActivity(0, "Granting access to .NET webadmin for IME_USER")
          GrantDirectoryOwnerReadAccess(WebsiteRoot & WebAdminPath, "IME_USER", bForcePermissionReset)

          GrantFullAccessToSkins(WebsiteRoot & WebAdminPath, gcs_NETServiceAccount, bForcePermissionReset)
          ' This is a case-insensitive containment test. It avoids a second grant when the owner
          ' identity already names IME_ADMIN, for example "MACHINE\ime_admin".
          If InStr(1, dotNETWebAdminOwnerAccount, gcs_NETServiceAccount, CompareMethod.Text) <= 0 Then GrantFullAccessToSkins(WebsiteRoot & WebAdminPath, dotNETWebAdminOwnerAccount, bForcePermissionReset)

          'Without access to the .Net Framework Directory WebAdmin will fail under .Net.
          If Not IsWin2K8 Then
            LogActivity(0, "Granting access to .NET Framework for IME_ADMIN")
            ' The Windows directory can be on a different drive from the application, so its
            ' volume is checked separately.
            If IsNTFS(Left(GetWindowsDir(), 1) & ":\") Then GrantOwnerAccess(System.Environment.GetEnvironmentVariable("Windir") & "\Microsoft.Net\Framework", gcs_NETServiceAccount, bForcePermissionReset, False, True, True)
          End If

        Else

          LogActivity(0, "Error: could not set permissions for WebAdmin service account. " & GetApplicationDirectory("") & " is either a network drive or is a non NTFS volume")

        End If

        LogActivity(0, "Setting proxy account and session state")
        SetAllWebSiteProxyAccounts("MEAdmin", proxyPassword, True, IIS_6_Installed(), "IME_USER", proxyPassword, True)
        SetAllWebSiteProxyAccounts("MEWebMail", proxyPassword, True, IIS_6_Installed(), "IME_USER", proxyPassword, True)

        SetAllWebSiteProxyAccounts(gcs_Autodiscover, proxyPassword, True, IIS_6_Installed(), "IME_USER", proxyPassword, True)
        SetAllWebSiteProxyAccounts(gcs_ActiveSync, proxyPassword, True, IIS_6_Installed(), "IME_USER", proxyPassword, True)

        LogActivity(0, "Ensuring webadmin site exists")
        EnsureWebSiteExists("MEAdmin", proxyPassword, True)

        SetWebAllowSessionState(gCurrentWebSiteIdentifier, "MEAdmin")

        ' If the WebApplication was already set to the .NET version that we are specifiying to use, then do not modify it.
        If ASPNetMajorVersionsMatch(GetCurrentASPNETVersion("MEAdmin"), aspNetEnvironment.ASPNetSiteFrameworkVersion) = False Then
          ' This runs only when the major versions differ, so an application already on the target
          ' major version is left alone.
          UpdateAllVirtualDirectoryNetVersion("MEAdmin", aspNetEnvironment.ASPNetSiteFrameworkVersion)
        End If

        'Set the default document
        LogActivity(0, "Setting default document (WebAdmin) to ASPX")
        SetDefaultDocument(gCurrentWebSiteIdentifier, "MEAdmin", "default.aspx")

        LogActivity(0, "Updating registry")

        ' Saving SiteId lets the next non-silent run read it back and skip the site selection
        ' dialog when the site still exists.
        UpdateKey(HKEY_LOCAL_MACHINE, "SOFTWARE\CylaTia\CylaTia\Services\WebAdmin", "SiteId", gCurrentWebSiteIdentifier, REG_SZ, 0)

      End If

      If bSilentInstall = False Then
        modActivity.EndActivity()
      End If

      LogActivity(0, "END INSTALLATION - WEBADMIN")
    Catch ex As COMException
      ' Only a COMException carrying this message text is logged and swallowed. Every other
      ' COMException propagates to the caller.
      If ex.Message.Contains("The service has not been started.") Then
        LogActivity(0, String.Format("IIS is not running; it cannot be configured. Detail: {0}", ex.ToString))
      Else
        Throw
      End If
    End Try

  End Sub

  Public Function GetProductMajorVersionNumber() As Integer

    Try

      GetProductMajorVersionNumber = GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Registration", "Product Version", 0)

    Catch vEx As Exception

      ' Any failure reading the registry yields 0 rather than an exception.
      GetProductMajorVersionNumber = 0

    End Try

  End Function

  Public Function GetProductEditionNumber() As Integer

    Dim lProductCode As Integer = 0

    Try

      lProductCode = GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Registration", "Product Code", 0)

      ' Integer division drops the last two digits. For example, a Product Code of 1234 gives
      ' edition 12.
      lProductCode \= 100

    Catch vEx As Exception

      ' A read failure gives edition 0.
      lProductCode = 0

    End Try

    GetProductEditionNumber = lProductCode

  End Function

  Public Sub HardenServer(ByRef InstallAction As String, ByRef InstallPassword As String, ByRef bForcePermissionReset As Boolean)

    Dim account As String

    LogActivity(0, "BEGIN INSTALLATION - HARDEN")
    LogActivity(0, "Agent: .Net Installer")

    ' A non-empty policy value means the strict policy is in place. This branch clears the value
    ' and uses LOCALSYSTEM.
    If Trim(GetRegistryString("SOFTWARE\CylaTia\CylaTia\Security", "Service Policy", 0)) <> "" Then
      account = "LOCALSYSTEM"

      SetRegistryString("SOFTWARE\CylaTia\CylaTia\Security", _
                        "Service Policy", _
                        "", REG_SZ)

      If bDebug Then
        ' The list entry is relabelled to show the opposite action for the next run.
        frmMain.lstActions.Items(frmMain.lstActions.SelectedIndex) = "11. Apply Strict Server Security Policy (Advanced Configuration Only)"
      End If
    Else
      frmMain.lstActions.Items(frmMain.lstActions.SelectedIndex) = "10. Remove Strict Server Security Policy"
      account = "IME_SYSTEM"
    End If

    HardenServerObjects(account, InstallPassword, bForcePermissionReset)

    modActivity.EndActivity()

    LogActivity(0, "END INSTALLATION - HARDEN")

  End Sub


  ''' <summary>
  ''' Grants the owner account read access to core existing registry objects
  ''' </summary>
  Public Sub GrantSystemRegistryAccess(ByVal OwnerAccount As String, ByVal bForcePermissionReset As Boolean)

    ShowActivity("CylaTia setup is now setting read permissions on System Registry Resources (HKLM\SOFTWARE\Classes).", "Please Wait ...")

    Dim l_Return As Integer = SetRegistryAccess(OwnerAccount, "", "SOFTWARE\Classes", "/read")
    ' Microsoft and SYSTEM are attempted only when the Classes grant returns 1.
    If l_Return = 1 Then
      ShowActivity("CylaTia setup is now setting read permissions on System Registry Resources (HKLM\SOFTWARE\Microsoft).", "Please Wait ...")
      SetRegistryAccess(OwnerAccount, "", "SOFTWARE\Microsoft", "/read")

      ShowActivity("CylaTia setup is now setting read permissions on System Registry Resources (HKLM\SYSTEM).", "Please Wait ...")
      SetRegistryAccess(OwnerAccount, "", "SYSTEM", "/read")
    End If

    'These keys must be writeable.
    l_Return = SetRegistryAccess(OwnerAccount, "", "SOFTWARE\Microsoft\SystemCertificates", "/full")

  End Sub

End Module
