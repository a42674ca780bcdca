' Locks down the mail server's Windows accounts, registry and folder permissions, installs the web
' statistics application, and supplies helpers to find the native system folder and enable a
' Windows feature through DISM. HardenServerObjects prepares the service account and store group.
' It then grants them registry, queue, log, store and program folder rights, and only at the end
' records the Hard policy and switches the services to that account. InstallWebStats picks a web
' site, creates the IME_USER and IME_STATS accounts with one shared proxy password and publishes
' the statistics folder. EnableWindowsFeature depends on GetNativeSystemDirectory, which depends
' on GetSystemDirectory. Progress, logging and the chosen site identifier in
' gCurrentWebSiteIdentifier are shared module state used across these routines.
Option Strict Off
Option Explicit On

Imports Microsoft.Win32
Imports System.Diagnostics
Imports CylaTia.Installation
Imports CylaTia.Installation.modRegistry
Imports CylaTia.Installation.Constants
Imports CylaTia.Installation.modConfig
Imports CylaTia.Administration.Web.Servers
Imports CylaTia.Installation.modLogging
Imports System.IO
Imports System.Security
Imports System.Security.AccessControl
Imports System.Runtime.InteropServices

Partial Public Module modInstall

    ''' <summary>
    ''' Returns 100 when the user declines the cluster warning and 1 on every other exit, including
    ''' the early exits for a LOCALSYSTEM owner and for a registry-access failure.
    ''' bForcePermissionReset is passed through to the grants and also makes the registry deny/grant
    ''' block and the full store grant run again.
    ''' </summary>
    Public Function HardenServerObjects(ByVal OwnerAccount As String, ByVal InstallPassword As String, ByVal bForcePermissionReset As Boolean) As Integer
            ' With On Error Resume Next, a runtime error in any step, such as a missing folder or
            ' a failing account call, is skipped and the next statement runs, so one failed grant
            ' does not stop the remaining ones.
            On Error Resume Next

        Dim ServicePolicy As String
        Dim ServicePolicyWasSoft As Boolean = False
        Dim DataDirectory As String
        Dim WC3LogDirectory As String
        Dim serviceLogDirectory As String
        Dim bIntegrated As Boolean
        Dim ldapDirectory As String
        Dim volumeRoot As String
        Dim rootDirectory As String

        ' Every exit path below writes the END line and then calls SetLogFileName(""), so the
        ' lockdown log is closed on cancel, abort and completion alike.
        SetLogFileName("MELockdown.log")
        LogActivity(0, "Locking down MailEnable permissions and access rights on " + FormatDateTime(Now, DateFormat.LongDate) + " at " + FormatDateTime(Now, DateFormat.LongTime))

        LogActivity(0, "BEGIN INSTALLATION - LOCKDOWN")
        LogActivity(0, "Agent: .Net Installer")

        ServicePolicy = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Security", "Service Policy", 0)

        Dim DataDirectoryInfo As DirectoryInfo
        Dim bClusterConfigured As Boolean
        Dim sWarning As String
        Dim strServerName As String
        strServerName = System.Environment.MachineName
        ' The cluster probe targets a share on this very machine; for a machine named SRV1 the
        ' path is \\SRV1\ followed by the share name in the literal.
        DataDirectoryInfo = New DirectoryInfo("\\" & strServerName & "\MAILENABLE$")
        bClusterConfigured = False
        If DataDirectoryInfo.Exists Then
            ' Or is not short-circuiting, so both listings are read; the share counts as in use
            ' only if it exists and holds at least one file or folder, so an empty share does not
            ' trigger the warning.
            bClusterConfigured = (DataDirectoryInfo.GetFiles.Length > 0 Or DataDirectoryInfo.GetDirectories.Length > 0)
        End If

        sWarning = ""
        ' The warning also appears when the configured data directory path itself contains the
        ' share name, even if the probe above found nothing.
        If InStr(1, modConfig.GetDataDirectory(), "MAILENABLE$") >= 1 Or bClusterConfigured Then
            sWarning = sWarning + "Your system is configured to operate in a MailEnable cluster." + vbCrLf + vbCrLf
            sWarning = sWarning + "There may be problems applying this update because of the security implications associated with MailEnable clustering." + vbCrLf + vbCrLf
            sWarning = sWarning + "If you apply this patch to a member in a MailEnable cluster, you will need to make sure that the passwords for IME_SYSTEM are synchronized on all cluster members and that the passwords are correctly entered against the identity of MailEnable Services in the Windows Service Control Manager." + vbCrLf + vbCrLf
            sWarning = sWarning + "Alternatively, instead of running this patch it is recommended that you manually review the access afforded to the IME_ADMIN cluster account, and exclude any rights or permissions that are not required." + vbCrLf + vbCrLf
            sWarning = sWarning + "Do you still wish to run this update?"
            HideActivity()

            ' Answering No returns 100 before any account, registry or file change is made; Yes
            ' continues along the same path as a non-cluster server.
            If MsgBox(sWarning, MsgBoxStyle.YesNo + MsgBoxStyle.Critical, "Update Warning") = MsgBoxResult.No Then
                HardenServerObjects = 100
                LogActivity(0, "END INSTALLATION - LOCKDOWN")
                SetLogFileName("")
                Exit Function
            End If
        End If

        BeginActivity("Hardening Server")
        ShowActivity("MailEnable setup is now hardening server...", "Please Wait ...")
        ' From here on the result is 1; nothing below assigns it again.
        HardenServerObjects = 1


        ' The test is a case-insensitive substring match, so an owner such as NT
        ' AUTHORITY\LocalSystem takes the Else branch, which skips account creation and every file
        ' permission step.
        If InStr(1, OwnerAccount, "LOCALSYSTEM", CompareMethod.Text) <= 0 Then

            ' The store group must exist before the two AddLogonToGroup_Ex calls below add
            ' accounts to it.
            CreateWindowsGroup(StoreGroupName)

            ' For result NERR_UserExists the existing account gets InstallPassword. Any other
            ' nonzero result is ignored and the steps below still run.
            Select Case AddUserAccount(System.Environment.MachineName, OwnerAccount, InstallPassword, "MailEnable Windows Service Account", "MailEnable Windows Service Account")


                Case 0
                Case NetUserError.NERR_UserExists
                    ' The existing account's password becomes InstallPassword, the same password
                    ' the services are given when they are switched to this account at the end.
                    ChangePassword(OwnerAccount, Environment.MachineName, "", InstallPassword, False)

            End Select

            ' Both the service account constant and the owner join the store group, the principal
            ' that later receives Modify rights on the mail root.
            AddLogonToGroup_Ex(gcs_NETServiceAccount, StoreGroupName)
            AddLogonToGroup_Ex(OwnerAccount, StoreGroupName)


            SetServicePrivileges(OwnerAccount, 0)

            ' Database user creation happens only for the SQL Server provider with a trusted
            ' connection; any other provider or SQL authentication skips this block.
            If GetCurrentProvider() = "SQL Server" Then
                bIntegrated = GetCurrentTrustedConnection("SQL Server")

                If bIntegrated Then
                    ShowActivity("Setup detected that you are running SQL Server in integrated mode. IME_ADMIN and IME_SYSTEM have been granted access to the MailEnable Database.", "Please Wait ...")
                    Call CreateIntegratedUser(GetCurrentHost("SQL Server"), GetCurrentDatabase("SQL Server"), GetCurrentUserName("SQL Server"), True, "IME_SYSTEM")
                    MsgBox("Note: Because you are using Integrated SQL Server authentication, in order to harden this installation, you will need to ensure that you have created a USER called IME_SYSTEM and have given it access to the MailEnable Database", MsgBoxStyle.Information)
                End If
            End If

            ' Any result other than 1 aborts here, after the accounts and group are set up but
            ' before ServicePolicyWasSoft is set, so the stored policy and the service logon
            ' accounts stay as they were.
            If SetRegistryAccess(OwnerAccount, "", "SOFTWARE\CylaTia\CylaTia", "/full") <> 1 Then
                HideActivity()
                MsgBox("Warning: Unable to configure registry access permissions. MailEnable services may have issues accessing the registry. You should undo/soften the server and resolve this issue")
                LogActivity(0, "END INSTALLATION - LOCKDOWN")
                SetLogFileName("")
                Exit Function
            End If

            ' From here on ServicePolicy is always "Hard". The stored policy changes only at the
            ' end, so the registry deny and grant block further down reads that instead.
            ServicePolicyWasSoft = True
            ServicePolicy = "Hard"

        Else
            ' An empty policy value differs from Hard, so a later hardening run treats this server
            ' as not yet hardened and runs the registry deny/grant block.
            SetRegistryString("SOFTWARE\CylaTia\CylaTia\Security", "Service Policy", "", REG_SZ)
            ' Services outside the comma-separated exclusion list are moved to OwnerAccount with
            ' an empty password; the hardened path at the end uses the same exclusion list.
            ChangeUsernameofServicesWithExclusion(OwnerAccount, "", "MEMTAS,MELCS,MEPOPCS,MEPTRCS,MEPOCS,MESMSCS,MERADMS")
            LogActivity(0, "END INSTALLATION - LOCKDOWN")
            SetLogFileName("")
            Exit Function
        End If

        rootDirectory = GetConnectorRootDirectory()
        DataDirectory = GetDataDirectory()


        ' All queue, log, configuration and BadMail grants are nested in this check, so when the
        ' connector root is empty or not on NTFS none of them run, even if those folders exist.
        If Len(rootDirectory) > 0 Then
            ' The volume comes from the path's first character; for a root of D:\Srv\Queues,
            ' volumeRoot becomes D:\.
            volumeRoot = Left(rootDirectory, 1) & ":\"
            If IsNTFS(volumeRoot) Then
                BeginActivity("Setting NTFS file permissions")
                ShowActivity("MailEnable setup is now setting file and directory permissions on your message queues.", "Please Wait ...")
                GrantOwnerAccess(rootDirectory, OwnerAccount, bForcePermissionReset, False, True, True)
                EndActivity()
                ShowActivity("MailEnable setup is now setting file and directory permissions on your logging directories.", "Please Wait ...")
                GrantOwnerAccess(DataDirectory & "\Logging", OwnerAccount, bForcePermissionReset, False, True, True)
                EndActivity()

                ' Grant access to the W3C log directory
                WC3LogDirectory = GetWC3LogDirectory()


                ' An empty W3C directory is skipped here; the registry-sourced service log paths
                ' below are granted without such a check, and any error they raise is passed over
                ' by On Error Resume Next.
                If Len(WC3LogDirectory) = 0 Then

                Else
                    GrantOwnerAccess(WC3LogDirectory, OwnerAccount, bForcePermissionReset, False, True, True)
                End If

                ' set SMTP logging permissions
                serviceLogDirectory = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Connectors\SMTP", "Activity Log Directory", 0)
                ' Four services each contribute three paths (activity, debug and W3C), twelve
                ' grants in all, each read fresh from the registry into the same variable.
                GrantOwnerAccess(serviceLogDirectory, OwnerAccount, bForcePermissionReset, False, True, True)

                serviceLogDirectory = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Connectors\SMTP", "Debug Log File Directory", 0)
                GrantOwnerAccess(serviceLogDirectory, OwnerAccount, bForcePermissionReset, False, True, True)

                serviceLogDirectory = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Connectors\SMTP", "W3C Logging Directory", 0)
                GrantOwnerAccess(serviceLogDirectory, OwnerAccount, bForcePermissionReset, False, True, True)

                ' set HTTPMail logging permissions
                serviceLogDirectory = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\HTTPMail", "Activity Log Directory", 0)
                GrantOwnerAccess(serviceLogDirectory, OwnerAccount, bForcePermissionReset, False, True, True)

                serviceLogDirectory = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\HTTPMail", "Debug Log File Directory", 0)
                GrantOwnerAccess(serviceLogDirectory, OwnerAccount, bForcePermissionReset, False, True, True)

                serviceLogDirectory = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\HTTPMail", "W3C Logging Directory", 0)
                GrantOwnerAccess(serviceLogDirectory, OwnerAccount, bForcePermissionReset, False, True, True)

                ' set IMAP logging permissions
                serviceLogDirectory = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\IMAP", "Activity Log Directory", 0)
                GrantOwnerAccess(serviceLogDirectory, OwnerAccount, bForcePermissionReset, False, True, True)

                serviceLogDirectory = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\IMAP", "Debug Log File Directory", 0)
                GrantOwnerAccess(serviceLogDirectory, OwnerAccount, bForcePermissionReset, False, True, True)

                serviceLogDirectory = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\IMAP", "W3C Logging Directory", 0)
                GrantOwnerAccess(serviceLogDirectory, OwnerAccount, bForcePermissionReset, False, True, True)

                ' set POP logging permissions
                serviceLogDirectory = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\POP", "Activity Log Directory", 0)
                GrantOwnerAccess(serviceLogDirectory, OwnerAccount, bForcePermissionReset, False, True, True)

                serviceLogDirectory = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\POP", "Debug Log File Directory", 0)
                GrantOwnerAccess(serviceLogDirectory, OwnerAccount, bForcePermissionReset, False, True, True)

                serviceLogDirectory = GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\POP", "W3C Logging Directory", 0)
                GrantOwnerAccess(serviceLogDirectory, OwnerAccount, bForcePermissionReset, False, True, True)

                ShowActivity("MailEnable setup is now setting file and directory permissions on your configuration directory.", "Please Wait ...")
                GrantOwnerAccess(GetMailConfigDirectory(), OwnerAccount, bForcePermissionReset, False, True, True)
                EndActivity()

                ' Bad Mail
                ShowActivity("MailEnable setup is now setting file and directory permissions on your BadMail directory.", "Please Wait ...")
                GrantOwnerAccess(GetBadMailDirectory(), OwnerAccount, bForcePermissionReset, False, True, True)
                EndActivity()
            End If
        End If

        ' Runs while the stored policy is not yet Hard, or when bForcePermissionReset is set.
        If GetRegistryString("SOFTWARE\CylaTia\CylaTia\Security", "Service Policy", 0) <> "Hard" Or bForcePermissionReset Then

            ' ServicePolicy is written as Hard only at the very end, so a first hardening always
            ' reaches this block, and a rerun after success reaches it only with
            ' bForcePermissionReset.
            BeginActivity("Setting registry deny permissions for: " + OwnerAccount)
            DenyAccessToResources(OwnerAccount)

            BeginActivity("Setting registry allowed permissions for: " + OwnerAccount)
            ' This allows proxy services to start when hardened etc.
            GrantSystemReadAccess(OwnerAccount, bForcePermissionReset)
            GrantSystemRegistryAccess(OwnerAccount, bForcePermissionReset)
        End If

        ' Store permissions are decided by the data directory's own volume, which can differ from
        ' the connector root's volume checked earlier.
        If Len(DataDirectory) > 0 Then

            volumeRoot = Left(DataDirectory, 1) & ":\"
            If IsNTFS(volumeRoot) Then
                BeginActivity("Setting NTFS file permissions")

                ' A forced reset grants on the mail root unconditionally, to the store group when
                ' the owner name contains IME_SYSTEM (case-insensitive) and to the owner
                ' otherwise, passing False as the reset argument in both calls.
                If bForcePermissionReset Then
                    ShowActivity("MailEnable setup is now setting file and directory permissions on the MailEnable Message Store.", "Please Wait ...")

                    If InStr(1, OwnerAccount, "IME_SYSTEM", CompareMethod.Text) > 0 Then
                        GrantOwnerAccess(GetMailRootDirectory(), StoreGroupName, False, False, True, True)
                    Else
                        GrantOwnerAccess(GetMailRootDirectory(), OwnerAccount, False, False, True, True)
                    End If
                Else
                    ' Without a forced reset the grant runs only while the store group lacks
                    ' Modify on the mail root, so repeated runs skip it once that right is
                    ' present.
                    If Not HasAccessToDirectory(StoreGroupName, GetMailRootDirectory(), FileSystemRights.Modify, True) Then
                        ShowActivity("MailEnable setup is now setting file and directory permissions on your Postoffice.", "Please Wait ...")
                        GrantOwnerAccess(GetMailRootDirectory(), StoreGroupName, bForcePermissionReset, False, True, True)
                        EndActivity()
                    End If
                End If
            End If
        End If

        ' Program folders are checked on the application directory's own volume; read access goes
        ' to the application folder, the LDAP folder under the Program Directory setting when
        ' present, and the sibling 64 folder when present.
        volumeRoot = Left(GetApplicationDirectory(""), 1) & ":\"

        If IsNTFS(volumeRoot) Then
            ShowActivity("MailEnable setup is now setting file and directory permissions on your MailEnable BIN directory.", "Please Wait ...")
            GrantDirectoryOwnerReadAccess(GetApplicationDirectory(""), OwnerAccount, bForcePermissionReset)

            ldapDirectory = GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Program Directory", 0) + "\LDAP"
            If System.IO.Directory.Exists(ldapDirectory) Then
                GrantDirectoryOwnerReadAccess(ldapDirectory, OwnerAccount, bForcePermissionReset)
            End If

            ' The suffix is appended to the folder string; for an application directory of
            ' C:\Srv\Bin this checks C:\Srv\Bin64. A missing folder is only logged.
            If System.IO.Directory.Exists(GetApplicationDirectory("") + "64") Then
                ShowActivity("MailEnable setup is now setting file and directory permissions on your MailEnable BIN64 directory.", "Please Wait ...")
                GrantDirectoryOwnerReadAccess(GetApplicationDirectory("") + "64", OwnerAccount, bForcePermissionReset)
            Else
                LogActivity(0, GetApplicationDirectory("") + "64 path does not exist. Could not set " + OwnerAccount + " permissions")
            End If
        End If

        ' True only on the dedicated-account path that passed the registry check; the non-excluded
        ' services are then moved to OwnerAccount with InstallPassword, the password set on that
        ' account earlier.
        If ServicePolicyWasSoft Then
            SetRegistryString("SOFTWARE\CylaTia\CylaTia\Security", "Service Policy", "Hard", REG_SZ)
            ChangeUsernameofServicesWithExclusion(OwnerAccount, InstallPassword, "MEMTAS,MELCS,MEPOPCS,MEPTRCS,MEPOCS,MESMSCS,MERADMS")
        End If


        LogActivity(0, "END INSTALLATION - LOCKDOWN")
        SetLogFileName("")
    End Function
    ''' <summary>
    ''' Does nothing when no configurable web server is available. Only a COMException whose message
    ''' contains the not-started text is caught and logged; any other COMException is rethrown and
    ''' other exceptions are not caught.
    ''' </summary>
    Public Sub InstallWebStats(ByRef InstallAction As String, ByRef bDebug As Boolean, ByRef InstallPassword As String, ByRef bForcePermissionReset As Boolean)

        Dim WebServerManager As IWebServerManager

        If (ConfigurableWebServerIsAvailable()) Then
            Try
                Dim webPassword As String
                Dim webUserError As Integer
                Dim statsError As Integer

                LogActivity(0, "BEGIN INSTALLATION - WEBSTATS")
                LogActivity(0, "Agent: .Net Installer")

                BeginActivity("Installing WebStats")

                ShowActivity("MailEnable setup is now installing webstats.", "Please Wait ...")
                ConfigureEvaluationPeriod(False)

                LogActivity(0, "Installing MailEnable WebStats starting on " + FormatDateTime(Now, DateFormat.LongDate) + " at " + FormatDateTime(Now, DateFormat.LongTime))


                ' UCase makes the comparison case-insensitive; End stops the whole process
                ' immediately, after the BEGIN log lines and before any account or web change.
                If UCase(InstallAction) = "/SC" Then End

                ' In /S mode the web server manager's default site is used, and any failure
                ' creating the manager or reading the site leaves an empty identifier instead of
                ' an error.
                If UCase(InstallAction) = "/S" Then
                    Try
                        WebServerManager = GetWebServerManagerFactory().InstantiateManager()
                        ' Using disposes the manager as soon as the identifier has been read.
                        Using WebServerManager
                            gCurrentWebSiteIdentifier = WebServerManager.DefaultSite.Identifier
                        End Using

                    Catch ex As Exception
                        gCurrentWebSiteIdentifier = ""
                    End Try
                Else
                    ' Other actions reuse the SiteId stored by an earlier run through the
                    ' UpdateKey call below.
                    gCurrentWebSiteIdentifier = GetRegistryString("SOFTWARE\CylaTia\Stats Enable\Services\WebStats", "SiteId", 0)

                    ' Both calls are evaluated; the form is shown modally when the stored
                    ' identifier is unset or names a missing site, and whatever
                    ' gCurrentWebSiteIdentifier holds after it closes decides the next step.
                    If Not WebSiteIdentifierIsSet(gCurrentWebSiteIdentifier) Or Not WebSiteExists(gCurrentWebSiteIdentifier) Then
                        With frmSelectWeb
                            .Text = "Select Web Statistics Web Root"
                            .lblWebApplication.Text = "MEStats"
                            frmSelectWeb.ShowDialog()
                        End With
                    End If
                End If


                ' With bForcePermissionReset the accounts and web settings are applied even when
                ' no site identifier is set.
                If WebSiteIdentifierIsSet(gCurrentWebSiteIdentifier) Or bForcePermissionReset Then
                    webPassword = GetProxyPassword("")


                    ShowActivity("MailEnable setup is now setting account credentials for services.", "Please Wait ...")


                    ' With no stored proxy password, InstallPassword is saved and used; with a
                    ' stored one, InstallPassword is ignored, so later runs keep the first
                    ' password.
                    If Len(webPassword) <= 0 Then
                        SetProxyPassword(InstallPassword, "")
                        webPassword = InstallPassword
                    End If

                    webUserError = AddUserAccount(System.Environment.MachineName, "IME_USER", webPassword, "MailEnable Internet User", "MailEnable IIS Service Account")

                    ' Group membership is added only for a new account or result NERR_UserExists.
                    ' Privileges are set whatever the result.
                    Select Case webUserError
                        Case 0, NetUserError.NERR_UserExists
                            AddLogonToGroup("IME_USER", "Users")
                    End Select
                    SetUserPrivileges("IME_USER")


                    ' IME_STATS shares webPassword with IME_USER but gets admin privileges, and
                    ' ChangePassword runs for it whatever AddUserAccount returned, while IME_USER
                    ' gets no such call.
                    statsError = AddUserAccount(System.Environment.MachineName, "IME_STATS", webPassword, "MailEnable Statistics Account", "MailEnable Component Services Account")
                    Select Case statsError
                        Case 0, NetUserError.NERR_UserExists
                            AddLogonToGroup("IME_STATS", "Users")
                    End Select
                    SetAdminPrivileges("IME_STATS")
                    ChangePassword("IME_STATS", System.Environment.MachineName, "", webPassword, False)


                    LogActivity(0, "Creating web directory")
                    ' The MEStats web directory points at the WebStats folder under the
                    ' application directory on the site chosen above.
                    CreateWebDirectory(gCurrentWebSiteIdentifier, "MEStats", GetApplicationDirectory("") + "\WebStats", 0, "")


                    If IsNTFS(Left(GetApplicationDirectory(""), 1) + ":\") Then
                        LogActivity(0, "Granting access to webstats for IME_USER")
                        ' Only IME_USER is granted on the WebStats folder, and only on an NTFS
                        ' volume.
                        GrantOwnerAccess(GetApplicationDirectory("") + "\WebStats", "IME_USER", bForcePermissionReset, False, True, True)
                    End If

                    LogActivity(0, "Setting proxy account")
                    ' The three web applications all get IME_USER with webPassword as proxy
                    ' account, matching the password just used for the accounts.
                    SetAllWebSiteProxyAccounts("MEAdmin", webPassword, True, IIS_6_Installed(), "IME_USER", webPassword, True)
                    SetAllWebSiteProxyAccounts("MEWebMail", webPassword, True, IIS_6_Installed(), "IME_USER", webPassword, True)
                    SetAllWebSiteProxyAccounts("MEWebStats", webPassword, True, IIS_6_Installed(), "IME_USER", webPassword, True)

                    LogActivity(0, "Setting default document")
                    SetDefaultDocument(gCurrentWebSiteIdentifier, "MEStats", "default.aspx")

                    LogActivity(0, "Updating registry")
                    ' Stored so the next non-silent run picks this site without showing the form,
                    ' provided the site still exists.
                    UpdateKey(HKEY_LOCAL_MACHINE, "SOFTWARE\CylaTia\Stats Enable\Services\WebStats", "SiteId", gCurrentWebSiteIdentifier, REG_SZ, 0)

                End If

                EndActivity()

                LogActivity(0, "END INSTALLATION - WEBSTATS")
            Catch ex As COMException
                ' The match is on message text, so only that failure becomes a log entry; any
                ' other COMException goes back to the caller.
                If ex.Message.Contains("The service has not been started.") Then
                    LogActivity(0, String.Format("IIS is not running; it cannot be configured. Detail: {0}", ex.ToString()))
                Else
                    Throw
                End If
            End Try
        End If
    End Sub


    ''' <summary>The system folder; where it is not reported (""), the SystemDir setting names it.</summary>
    Public Function GetSystemDirectory() As String
        Dim strSystem As String = Environment.GetFolderPath(Environment.SpecialFolder.System)
        If strSystem = "" Then strSystem = System.Environment.GetEnvironmentVariable("SystemDir")
        Return strSystem
    End Function

    ''' <summary>
    ''' Returns the 64-bit system folder for a 32-bit process on 64-bit Windows, and the plain
    ''' system folder otherwise.
    ''' </summary>
    Public Function GetNativeSystemDirectory() As String
        Dim systemDirectory As New DirectoryInfo(GetSystemDirectory())

        ' IntPtr.Size is 4 in any 32-bit process, including one under WOW64; a 64-bit process
        ' skips the substitution.
        If IntPtr.Size = 4 Then
            ' We're running on some flavor of 32-bit
            ' If we're running on Windows x64, then the native system directory is under 'Sysnative',
            ' whatever you get with Environment.GetFolderPath() after replacing "System32" with "Sysnative".
            Dim sysNative As New DirectoryInfo(Replace(systemDirectory.FullName, "System32", "Sysnative", 1, -1, CompareMethod.Text))

            ' Example: C:\Windows\System32 becomes C:\Windows\Sysnative, replacing every
            ' case-insensitive match; on 32-bit Windows that alias does not exist, so the System32
            ' path is kept.
            If sysNative.Exists Then
                systemDirectory = sysNative
            End If
        End If

        Return systemDirectory.FullName
    End Function

    ''' <summary>
    ''' Returns dism.exe's own exit code once it finishes, or 1 when dism.exe is absent. Options
    ''' follows a single space, so an empty Options leaves a trailing space in the command.
    ''' </summary>
    Public Function EnableWindowsFeature(ByVal FeatureName As String, ByVal Options As String) As Integer
        LogActivity(0, String.Format("Attempting to enable feature {0}", FeatureName))

        ' dism.exe /Enable-Feature /featurename:InetMgr6 [options...]
        Dim systemDir As String = GetNativeSystemDirectory()
        ' Using the native folder makes a 32-bit installer on 64-bit Windows start the 64-bit
        ' dism.exe.
        Dim dismExe As New FileInfo(Path.Combine(systemDir, "dism.exe"))

        If dismExe.Exists Then
            Dim cmd As String = "/Enable-Feature /featurename:" & FeatureName & " " & Options

            LogActivity(0, String.Format("Enabling {0}: {1} {2}", FeatureName, dismExe.FullName, cmd))

            ' run the command in DISM to enable the feature
            Dim dismPSI As New ProcessStartInfo(dismExe.FullName, cmd)
            ' WaitForExit has no timeout, so the caller blocks until DISM finishes.
            Using dismProc As Process = Process.Start(dismPSI)
                dismProc.WaitForExit()

                Return dismProc.ExitCode
            End Using
        End If

        LogActivity(0, String.Format("Cannot enable {0}: {1} does not exist.", FeatureName, dismExe.FullName))

        ' DISM could not be located
        Return 1
    End Function
End Module
