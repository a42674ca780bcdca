' Prepares a machine for the CylaTia services. It creates two local service accounts and grants
' them rights on the mail, queue, logging, configuration and spam folders. On older Windows it
' also grants read access to shared system libraries, and it can turn on the ASP.NET and .NET
' framework features the web application needs. InstallCommon runs these steps in a fixed order.
' Each step relies on the accounts from the earlier steps and on one shared proxy password. The
' global gBoolResetPerms carries the permission choice between InstallCommon and the permissions
' dialog. IsNet45Installed feeds the framework choice, and WebAppData holds data about one web
' application.
Imports Microsoft.Win32
Imports System.Security.AccessControl
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.IO
Imports CylaTia.Administration
Imports CylaTia.Administration.Web.Servers
Imports CylaTia.Administration.Internal
Imports CylaTia.Administration.IO

Imports CylaTia.Installation

Partial Public Module modInstall


    ''' <summary>
    ''' Runs the shared setup steps in order: accounts, folder permissions, registry access, then
    ''' web framework features. The whole body is in one Try, so any exception stops the remaining
    ''' steps: the exception is logged in place of the END line.
    ''' </summary>
    Public Sub InstallCommon(ByRef InstallAction As String, ByRef bDebug As Boolean, ByRef InstallPassword As String, ByRef bForcePermissionReset As Boolean, ByRef bShowUIAndForceSettings As Boolean)

        Try
            LogActivity(0, "BEGIN INSTALLATION - COMMON")

            LogActivity(0, "Agent: .Net Installer. InstallAction=" & InstallAction & ". ForcePermissionReset=" & bForcePermissionReset.ToString & ". ShowUIAndForceSettings=" & bShowUIAndForceSettings.ToString)

            Dim ActivityMessage As String
            Dim strPassword As String
            Dim strProgramsDir As String
            Dim strMailRoot As String
            Dim strSpamDirectory As String
            Dim strSystemDir As String
            Dim objOS As clsOSDetails
            Dim bIsWin2K8 As Boolean
            Dim bIsWin2K8V61 As Boolean

            ' Both OS flags are read once here. Later they decide whether the shared system file
            ' grants run, and those grants run only when both flags are False.
            objOS = New clsOSDetails()
            bIsWin2K8 = objOS.IsWin2K8
            bIsWin2K8V61 = objOS.IsWindowsV6orLater
            objOS = Nothing

            ' Install starting
            strProgramsDir = Environ("ProgramFiles")
            ' Used later to build paths to system DLLs and to regsvr32.exe.
            strSystemDir = GetSystemDirectory()

            LogActivity(0, "Installing CylaTia Common Routines starting on " & FormatDateTime(Now, DateFormat.LongDate) & " at " & FormatDateTime(Now, DateFormat.LongTime))


            LogActivity(0, "Installer Version: " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor)

            ConfigureEvaluationPeriod(False)

            ActivityMessage = "CylaTia setup is now setting account credentials for services."
            ShowActivity(ActivityMessage, "Please Wait ...")

            'lets create the local user that we use to run internet service

            'read the current password
            LogActivity(0, "Loading existing proxy details")


            ' An existing proxy password is reused, so a reinstall keeps the password that is
            ' already stored. InstallPassword is saved and used only when nothing is stored yet.
            strPassword = GetProxyPassword("")
            If Len(strPassword) <= 0 Then
                SetProxyPassword(InstallPassword, "")
                strPassword = InstallPassword
            End If

            LogActivity(0, "Creating and configuring user accounts")


            ActivityMessage = "CylaTia setup is now creating and configuring user accounts."
            ShowActivity(ActivityMessage, "Please Wait ...")

            Dim nReturn As Integer

            ' Both service accounts get the same strPassword, so they stay in step with the stored
            ' proxy password.
            nReturn = AddUserAccount(System.Environment.MachineName, "IME_USER", strPassword, "CylaTia Internet User", "CylaTia IIS Service Account")

            ' A return of 0 or NERR_UserExists adds the account to Users. Any other code skips the
            ' group, but privileges are still set below.
            If nReturn = 0 Or nReturn = NetUserError.NERR_UserExists Then
                AddLogonToGroup("IME_USER", "Users")
            End If

            LogActivity(0, "Setting User Privileges for: " & "IME_USER")

            SetUserPrivileges("IME_USER")

            LogActivity(0, "Creating/Verifying account for: " & gcs_NETServiceAccount)

            Dim nReturnT As Integer

            ' Unlike IME_USER, this account gets admin privileges below. SetAdminPrivileges runs
            ' whatever AddUserAccount returned.
            nReturnT = AddUserAccount(System.Environment.MachineName, gcs_NETServiceAccount, strPassword, "CylaTia Internet User", "CylaTia Component Services Account")

            If nReturnT = 0 Or nReturnT = NetUserError.NERR_UserExists Then

                LogActivity(0, "Adding to Users Group: " & gcs_NETServiceAccount)

                AddLogonToGroup(gcs_NETServiceAccount, "Users")
            End If

            LogActivity(0, "Setting Admin Privileges for: " & gcs_NETServiceAccount)

            SetAdminPrivileges(gcs_NETServiceAccount)

            ' The drive root is taken from the first character of the data directory, so
            ' "D:\CylaTia\Data" is checked as "D:\". All folder and system file grants happen only
            ' inside this block.
            If IsNTFS(Left(GetDataDirectory(), 1) & ":\") AndAlso Len(GetDataDirectory()) > 0 Then
                ' Set permissions
                ActivityMessage = "Setting NTFS file permissions"
                BeginActivity(ActivityMessage)


                ' From 1.92 we use a radio button to select account settings
                If bForcePermissionReset Then
                    ' The flag is set True before the optional dialog. Without the dialog, the
                    ' check below always passes and permissions are reset.
                    gBoolResetPerms = True
                    If bShowUIAndForceSettings Then
                        ' The progress display is closed before the modal permissions dialog
                        ' opens.
                        EndActivity()
                        frmSetPerms.ShowDialog()
                    End If

                    If gBoolResetPerms Then
                        'Print message - setting permissions on Postoffice
                        ActivityMessage = "CylaTia setup is now setting file and directory permissions on your Postoffice."
                        ShowActivity(ActivityMessage, "Please Wait ...")


                        ' On a forced reset, the caller's reset and UI flags are passed on for the
                        ' mail root.
                        GrantOwnerAccess(GetMailRootDirectory, gcs_NETServiceAccount, bForcePermissionReset, bShowUIAndForceSettings, True, True)

                        EndActivity()
                    End If

                Else
                    '
                    ' 1.51 -- Makes sure that the directories exist prior to modifying permissions
                    '
                    strMailRoot = GetMailRootDirectory
                    ' The mail root is created first so that the access check and the grant have a
                    ' folder to work on. A failure to create it is ignored, and the permission
                    ' step continues.
                    Try
                        If Not System.IO.Directory.Exists(strMailRoot) Then
                            MkDir(strMailRoot)
                        End If
                    Catch oException As Exception
                    End Try
                    ' If we already have access, then dont display the dialog box
                    ' 1.96, we now check that the user can modify the directory
                    If Not HasAccessToDirectory(gcs_NETServiceAccount, strMailRoot, FileSystemRights.Modify, True) Then
                        Try
                            gBoolResetPerms = True
                            If bShowUIAndForceSettings Then
                                EndActivity()
                                frmSetPerms.ShowDialog()
                            End If

                            If gBoolResetPerms Then
                                'Print message - setting permissions on Postoffice
                                ActivityMessage = "CylaTia setup is now setting file and directory permissions on your Postoffice."
                                ShowActivity(ActivityMessage, "Please Wait ...")

                                ' Here the grant is called with the reset and UI flags both False,
                                ' whatever the caller asked for.
                                GrantOwnerAccess(GetMailRootDirectory, gcs_NETServiceAccount, False, False, True, True)
                            End If
                        Catch oException As Exception
                        End Try
                    Else
                        Try

                            'Print message - setting permissions on Postoffice
                            ActivityMessage = "CylaTia setup is now setting file and directory permissions on your Postoffice."
                            ShowActivity(ActivityMessage, "Please Wait ...")

                            ' Access already exists, so the reset flag is False. The caller's UI
                            ' flag is still passed on.
                            GrantOwnerAccess(GetMailRootDirectory, gcs_NETServiceAccount, False, bShowUIAndForceSettings, True, True)
                        Catch oException As Exception
                        End Try
                        EndActivity()
                    End If
                End If

                ' The folders from here on are always granted with the caller's reset flag and
                ' with UI turned off, whichever mail root path was taken above.
                ActivityMessage = "CylaTia setup is now setting file and directory permissions on your message queues."
                ShowActivity(ActivityMessage, "Please Wait ...")

                GrantOwnerAccess(GetConnectorRootDirectory, gcs_NETServiceAccount, bForcePermissionReset, False, True, True)

                EndActivity()

                ActivityMessage = "CylaTia setup is now setting file and directory permissions on your logging directory."
                ShowActivity(ActivityMessage, "Please Wait ...")

                ' The logging folder is the "Logging" subfolder of the data directory, so
                ' "D:\Data" gives "D:\Data\Logging".
                GrantOwnerAccess(GetDataDirectory() & "\Logging", gcs_NETServiceAccount, bForcePermissionReset, False, True, True)

                EndActivity()

                ActivityMessage = "CylaTia setup is now setting file and directory permissions on your configuration directory."
                ShowActivity(ActivityMessage, "Please Wait ...")

                GrantOwnerAccess(GetMailConfigDirectory, gcs_NETServiceAccount, bForcePermissionReset, False, True, True)

                EndActivity()

                ActivityMessage = "CylaTia setup is now setting file and directory permissions on your BadMail directory."
                ShowActivity(ActivityMessage, "Please Wait ...")

                GrantOwnerAccess(GetBadMailDirectory, gcs_NETServiceAccount, bForcePermissionReset, False, True, True)

                EndActivity()

                'lets set permissions on the global spam directory.
                strSpamDirectory = GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Spam Directory", 0)
                If Len(strSpamDirectory) > 0 Then

                    ActivityMessage = "CylaTia setup is now setting file and directory permissions on your global spam directory."
                    ShowActivity(ActivityMessage, "Please Wait ...")


                    GrantOwnerAccess(strSpamDirectory, gcs_NETServiceAccount, bForcePermissionReset, False, True, True)

                    EndActivity()
                End If

                ' Program Files Dir
                If Len(strProgramsDir) <= 0 Then
                    ' Fallback used when the ProgramFiles environment variable is empty.
                    strProgramsDir = "C:\Program Files"
                End If

                ' Set common files permissions
                ActivityMessage = "CylaTia setup is now setting file and directory permissions on your Shared System Files."
                ShowActivity(ActivityMessage, "Please Wait ...")

                ' No need to set this, as all users have permissions on the Windows folder.
                If Not bIsWin2K8 And Not bIsWin2K8V61 Then

                    'scripting.dictionary
                    GrantFileOwnerReadAccess(strSystemDir & "\scrrun.dll", gcs_NETServiceAccount, bForcePermissionReset)

                    GrantFileOwnerReadAccess(strSystemDir & "\msvbvm60.dll", gcs_NETServiceAccount, bForcePermissionReset)

                    GrantFileOwnerReadAccess(strSystemDir & "\msxml3.dll", gcs_NETServiceAccount, bForcePermissionReset)

                    ' regsvr32 runs silently with /s and the window hidden. The success line is
                    ' logged only when Execute returns 0.
                    If Execute(strSystemDir & "\regsvr32.exe /s """ & strSystemDir & "\scrrun.dll""", strSystemDir, enumShowWindowMode.SW_HIDE, True, -1) = 0 Then

                        LogActivity(0, "Registered - scrrun.dll")

                    End If

                    ' The service account gets read access to the three shared data access
                    ' folders. Below, both accounts get read access to the individual DLLs.
                    GrantDirectoryOwnerReadAccess(strProgramsDir & "\Common Files\System\ado", gcs_NETServiceAccount, bForcePermissionReset)
                    GrantDirectoryOwnerReadAccess(strProgramsDir & "\Common Files\System\msadc", gcs_NETServiceAccount, bForcePermissionReset)
                    GrantDirectoryOwnerReadAccess(strProgramsDir & "\Common Files\System\ole db", gcs_NETServiceAccount, bForcePermissionReset)


                    GrantFileOwnerReadAccess(strProgramsDir & "\Common Files\System\ado\msader15.dll", "IME_USER", bForcePermissionReset)

                    GrantFileOwnerReadAccess(strProgramsDir & "\Common Files\System\ado\msado15.dll", "IME_USER", bForcePermissionReset)
                    GrantFileOwnerReadAccess(strProgramsDir & "\Common Files\System\ado\msadrh15.dll", "IME_USER", bForcePermissionReset)
                    GrantFileOwnerReadAccess(strProgramsDir & "\Common Files\System\ado\msader15.dll", "IME_USER", bForcePermissionReset)
                    GrantFileOwnerReadAccess(strProgramsDir & "\Common Files\System\MSADC\msadce.dll", "IME_USER", bForcePermissionReset)
                    GrantFileOwnerReadAccess(strProgramsDir & "\Common Files\System\MSADC\msadcer.dll", "IME_USER", bForcePermissionReset)
                    GrantFileOwnerReadAccess(strProgramsDir & "\Common Files\System\OLE DB\msdasql.dll", "IME_USER", bForcePermissionReset)
                    GrantFileOwnerReadAccess(strProgramsDir & "\Common Files\System\OLE DB\msdasqlr.dll", "IME_USER", bForcePermissionReset)
                    GrantFileOwnerReadAccess(strProgramsDir & "\Common Files\System\OLE DB\oledb32.dll", "IME_USER", bForcePermissionReset)
                    GrantFileOwnerReadAccess(strProgramsDir & "\Common Files\System\OLE DB\oledb32r.dll", "IME_USER", bForcePermissionReset)

                    ' 1.93, An override
                    GrantFileOwnerReadAccess(strProgramsDir & "\Common Files\System\ado\msader15.dll", gcs_NETServiceAccount, bForcePermissionReset)
                    GrantFileOwnerReadAccess(strProgramsDir & "\Common Files\System\ado\msado15.dll", gcs_NETServiceAccount, bForcePermissionReset)
                    GrantFileOwnerReadAccess(strProgramsDir & "\Common Files\System\ado\msadrh15.dll", gcs_NETServiceAccount, bForcePermissionReset)
                    GrantFileOwnerReadAccess(strProgramsDir & "\Common Files\System\ado\msader15.dll", gcs_NETServiceAccount, bForcePermissionReset)
                    GrantFileOwnerReadAccess(strProgramsDir & "\Common Files\System\MSADC\msadce.dll", gcs_NETServiceAccount, bForcePermissionReset)
                    GrantFileOwnerReadAccess(strProgramsDir & "\Common Files\System\MSADC\msadcer.dll", gcs_NETServiceAccount, bForcePermissionReset)
                    GrantFileOwnerReadAccess(strProgramsDir & "\Common Files\System\OLE DB\msdasql.dll", gcs_NETServiceAccount, bForcePermissionReset)
                    GrantFileOwnerReadAccess(strProgramsDir & "\Common Files\System\OLE DB\msdasqlr.dll", gcs_NETServiceAccount, bForcePermissionReset)
                    GrantFileOwnerReadAccess(strProgramsDir & "\Common Files\System\OLE DB\oledb32.dll", gcs_NETServiceAccount, bForcePermissionReset)
                    GrantFileOwnerReadAccess(strProgramsDir & "\Common Files\System\OLE DB\oledb32r.dll", gcs_NETServiceAccount, bForcePermissionReset)
                End If
                EndActivity()
            End If

            'Set registry keys for IME_ADMIN
            Try

                ' Access for IME_ADMIN to HKLM\SOFTWARE\Microsoft\SystemCertificates (to install cert)
                SetRegistryAccess(gcs_NETServiceAccount, "", "SOFTWARE\Microsoft\SystemCertificates", "/full")
            Catch oException As Exception
            End Try


            ' The framework step runs when the UI is shown and settings are forced, or when the
            ' app pool does not exist yet. Otherwise a present pool is taken as a working
            ' environment.
            If bShowUIAndForceSettings Or Not AppPoolExists("CylaTiaAppPool") Then
                Dim aspNetEnv As ASPNetEnvironment
                ' Need to make sure we turn on the dotnet framework - win2k8
                aspNetEnv = LoadASPNetGlobalDefaultsFromAppPool("CylaTiaAppPool", "v2.0.50727", "")
                ' The major version of the pool's framework decides the path. Version 4 enables
                ' IIS-ASPNET45 if 4.5 is present, and version 2 sets useNet30. Any other positive
                ' version enables no feature and leaves useNet30 False.
                Dim iMajorVersion As Long = aspNetEnv.GetMajorVersionNumber()
                Dim useFeature As String = Nothing
                Dim useNet30 As Boolean = False
                Dim returnCode As Integer = 0
                If iMajorVersion > 0 Then
                    If (iMajorVersion = 4) Then
                        ' If .net 4.5 is available, enable that feature
                        If (IsNet45Installed()) Then
                            useFeature = "IIS-ASPNET45"
                        End If
                    ElseIf (iMajorVersion = 2) Then
                        useNet30 = True
                    End If

                    ' If a valid framework was found/installed, enable that
                    Dim iIISMajor As Integer = GetRegistryLong("SOFTWARE\Microsoft\InetStp", "MajorVersion", 3)
                    ' For a silent install on IIS 8 the arguments become "/Online /NoRestart
                    ' /Quiet /All /LimitAccess". With the UI shown on IIS 7 they stay "/Online
                    ' /NoRestart".
                    Dim dismArguments As String = "/Online /NoRestart"
                    If Not bShowUIAndForceSettings Then dismArguments += " /Quiet"
                    If iIISMajor >= 8 Then dismArguments += " /All /LimitAccess"

                    If Not String.IsNullOrEmpty(useFeature) Then returnCode = EnableWindowsFeature(useFeature, dismArguments)

                    ' NetFx3 is enabled only when 3.5 is missing and IIS is older than 8. Its
                    ' return code replaces any code from the IIS-ASPNET45 attempt.
                    If Not IsNet35Installed() AndAlso iIISMajor < 8 Then
                        returnCode = EnableWindowsFeature("NetFx3", dismArguments)
                    End If
                Else
                    ' On this path returnCode stays 0, so the aspnet_regiis fallback below does
                    ' not run.
                    LogActivity(0, "Unable to verify or enable NetFx feature. NET Version: " & aspNetEnv.ASPNetSiteFrameworkVersion)
                End If

                '
                ' Support for legacy OS's ( Anything shipped with non-Windows 7 (*( pre 25 Aug 2009
                ' 1.96
                '
                If returnCode > 0 Then
                    LogActivity(0, "DISM install failed, using aspnet_regiis")
                    EnableFrameworkVersionExtension(aspNetEnv.ASPNetSiteFrameworkVersion, aspNetEnv.ASPNetSiteFrameworkPlatform)
                End If

                ' EnableASPNET always runs in this branch, whether or not DISM succeeded.
                EnableASPNET(useNet30, bShowUIAndForceSettings)
            Else
                ' This branch is reached only when the pool existed and the UI is not forced, so
                ' both log messages are normally written.
                If AppPoolExists("CylaTiaAppPool") Then
                    ' Of the appPool exists, we can assume that a working .Net Enviroment is available
                    LogActivity(0, "Skipping .Net environment configuration. CylaTiaAppPool exists, so working .Net environment assumed.")
                End If
                If Not bShowUIAndForceSettings Then
                    ' If forcing permissions (re-install etc), but not showing UI (silent installs), then skip re-enabling DOTNET feature
                    ' It takes almost a minute to check the DISM features for each frameowrk, and can reset user settings
                    LogActivity(0, "Skipping .Net environment configuration. UI hidden and settings not forced.")
                End If
            End If

            LogActivity(0, "END INSTALLATION - COMMON")
        Catch Exp As Exception
            ' Any exception from a step above lands here and ends the remaining steps. Its full
            ' text is logged in place of the END line.
            LogActivity(0, String.Format("Exception during common installation. Detail: {0}", Exp.ToString))
        End Try

    End Sub

    Public Function IsNet45Installed() As Boolean
        ' Reads the Release value under the v4 Full key, with 0 as the default when the value is
        ' absent. Any positive Release counts as installed.
        Dim bNet4Installed As Boolean = Microsoft.Win32.Registry.GetValue( _
            "HKEY_LOCAL_MACHINE\Software\Microsoft\NET Framework Setup\NDP\v4\Full", _
            "Release", 0) > 0

        Return bNet4Installed
    End Function

    ''' <summary>
    ''' Holds a web application's name, its folder, its web root and its .NET folder. The .NET
    ''' folder is stored with a leading slash.
    ''' </summary>
    Public Class WebAppData

        Public Name As String
        Public Folder As String


        Private _DotNetFolder As String

        Public WebRoot As String

        Public Property DotNetFolder() As String
            Get
                DotNetFolder = _DotNetFolder
            End Get
            Set(ByVal Value As String)
                ' The value is made to start with "/", so "app" is stored as "/app" and "/app" is
                ' stored unchanged. Setting Nothing throws at StartsWith before anything is
                ' stored.
                If Not Value.StartsWith("/") Then
                    Value = "/" + Value
                End If
                _DotNetFolder = Value
            End Set

        End Property

    End Class

End Module
