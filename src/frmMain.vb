' Provides a maintenance window that lists repair actions, shows a description of the selected one
' and runs it when Execute is clicked. frmMain_Load fills lstActions, and the entry it adds for
' the security policy depends on a registry value. lstActions_SelectedIndexChanged and
' CmdExecute_Click both work by list position, and that position must equal an Actions value.
' CmdExecute_Click sets the module-level bDebug and PasswordChangeAttemptCount before each run. It
' disables the list and the button until the chosen action returns.
Option Strict Off
Option Explicit On

Imports CylaTia.Installation.modRegistry
Imports CylaTia.Installation.modLogging
Imports CylaTia.Installation.modLogin
Imports CylaTia.Installation.modIISLibrary
Imports CylaTia.Installation.modMain
Imports CylaTia.Installation.modAuto
Imports CylaTia.Installation.modPatch

Friend Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The values match the zero-based positions of the entries that frmMain_Load adds to
    ''' lstActions, because CmdExecute_Click compares SelectedIndex directly with them. For example,
    ''' the entry labelled "4. Re-Register..." sits at position 2 and so reaches ReRegisterMMC.
    ''' Members without a value continue counting from 2, so ClearSystemBlockingFiles is 3 and
    ''' CreateSelfSignedCertificate is 8. Reordering the list entries needs the same change here and
    ''' in lstActions_SelectedIndexChanged.
    ''' </summary>
    Private Enum Actions
        CommonInstallation = 0
        WebMailInstallation = 1
        ReRegisterMMC = 2
        ClearSystemBlockingFiles
        RepairConfigFiles
        ToggleServerSecurityPolicy
        ApplyRegistryPermissions
        ResetIISVirtualDirectoryConfig
        CreateSelfSignedCertificate

    End Enum

    ''' <summary>
    ''' End ends the whole application at once rather than only closing this form, so no form
    ''' closing events are raised.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdCancel.Click
        End
    End Sub

    ''' <summary>
    ''' Stores the typed password with SetProxyPassword before the pools are handled, because
    ''' GetProxyPassword("") then supplies the pool identity password. Next it sets the IME_ADMIN
    ''' password on the local machine, makes sure both application pools exist, and reinstalls the
    ''' web applications with the same password.
    ''' </summary>
    Private Sub ResetWebApps()

        Dim strInput As String

        Dim strAppname, strPoolName As String

        LogActivity(0, "Running web application reset from installer GUI")

        ' The ASP.NET check only warns, and the password prompt follows whatever the result.
        If GetWebApplicationType() = "ASPX" Then
            If ASPXIsAvailable() = False Then
                MsgBox("Warning: ASP.NET does not seem to have been configured for IIS. You may need to run the aspnet_regiis.exe utility to ensure that ASP.NET is configured correctly.", MsgBoxStyle.Critical, "ASP.NET Installation Problem")
            End If
        End If

        ' InputBox returns an empty string when the user cancels, which reaches the Else branch
        ' and exits with no message. A non-empty entry that is too short, such as "abc123" with 6
        ' characters, shows the length error instead.
        strInput = InputBox("Please enter the password for the MailEnable Service Accounts (IME_ADMIN and IME_USER). This password should be alphanumeric and 8 characters or longer.", "MailEnable System Account Passwords")

        If strInput.Length >= 8 Then
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

            SetProxyPassword(strInput, "")

            ChangePassword("IME_ADMIN", System.Environment.MachineName, "", strInput, bDebug)

            ' This runs only when IIS_UsesAppPools returns true. An existing pool is not
            ' recreated; only its identity is set to IME_ADMIN, so the action can be run again.
            If IIS_UsesAppPools() Then
                'Ensure that app pools exist
                strAppname = "CylaTiaAppPool"
                If AppPoolExists(strAppname) = False Then
                    CreateNewAppPool("CylaTiaAppPool", "IME_ADMIN", GetProxyPassword(""), "")
                Else
                    SetAppPoolIdentity("CylaTiaAppPool", "IME_ADMIN", GetProxyPassword(""))
                End If
            End If
            If IIS_UsesAppPools() Then

                strPoolName = gcAppPool_EAS
                If AppPoolExists(strPoolName) = False Then
                    CreateNewAppPool(gcAppPool_EAS, "IME_ADMIN", GetProxyPassword(""), "")
                Else
                    SetAppPoolIdentity(gcAppPool_EAS, "IME_ADMIN", GetProxyPassword(""))
                End If
            End If


            ' On the ASPX platform, webmail and webadmin are reinstalled, and so are the mobile
            ' and protocols apps when they are detected. The other branch reinstalls only webmail
            ' and webadmin.
            If GetWebApplicationType() = "ASPX" Then
                InstallWebMail(False, bDebug, strInput, True, False, "")
                InstallWebAdmin(False, "", bDebug, strInput, True, False, "")

                ' Mobile runs in CylaTiaAppPool and protocols in the EAS pool, the two
                ' pools ensured above.
                If MobileInstalled() Then
                    LogActivity(0, "Mobile web mail is installed, so configuring under IIS")
                    'This web app doesn't do any configuration, so send any password
                    InstallWebApp("webmobile", "", bDebug, strInput, True, False, False, "", "CylaTiaAppPool")

                End If

                If ProtocolRouterInstalled() Then
                    LogActivity(0, "Protocol Router is installed, so configuring under IIS")

                    'This web app doesn't do any configuration, so send any password
                    InstallWebApp("protocols", "", bDebug, strInput, True, False, False, "", gcAppPool_EAS)
                    ' ConfigureProtocolPlatform is called only after the protocols app has been
                    ' installed.
                    ConfigureProtocolPlatform()
                End If


            Else

                InstallWebMail(False, bDebug, strInput, True, False, "")
                InstallWebAdmin(False, "", bDebug, strInput, True, False, "")
            End If

            ' The cursor is restored before the modal success message so that the message box does
            ' not show the wait cursor.
            System.Windows.Forms.Cursor.Current = Cursors.Default

            MsgBox("Operation was completed sucessfully", MsgBoxStyle.Information, "Operation Complete")
        Else
            If strInput.Length > 0 Then
                System.Windows.Forms.Cursor.Current = Cursors.Default
                MsgBox("The password is not long enough. Please try again.", MsgBoxStyle.Critical, "Error")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sets bDebug to True for every run and resets PasswordChangeAttemptCount to 0. It then
    ''' dispatches on the list position. The Select Case has one branch for each of the nine Actions
    ''' values.
    ''' </summary>
    Private Sub CmdExecute_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdExecute.Click
        Dim strInput As String

        bDebug = True

        ' Any error from ClearLog is ignored. On Error GoTo 0 then brings back normal error
        ' handling for the rest of the handler.
        On Error Resume Next

        Call ClearLog(False)

        On Error GoTo 0

        ' Disabling the list and the button stops a second run or a change of selection while an
        ' action is running. Both are enabled again after the Select block.
        CmdExecute.Enabled = False
        lstActions.Enabled = False

        PasswordChangeAttemptCount = 0

        Select Case lstActions.SelectedIndex

            Case Actions.CommonInstallation

                Call LogActivity(0, "Running common installation from installer GUI")

                strInput = InputBox("Please enter the password for the MailEnable Service Accounts (IME_ADMIN and IME_USER). This password should be alphanumeric and 8 characters or longer.", "MailEnable System Account Passwords")

                If Len(strInput) >= 8 Then
                    System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                    Me.Cursor = Cursors.WaitCursor


                    ' The same password is stored as the proxy password and passed to
                    ' InstallCommon, so both use one value.
                    Call ShowActivity("MailEnable setup is now setting account credentials for proxy services.", "Please Wait ...")

                    SetProxyPassword(strInput, "")

                    Call InstallCommon("", bDebug, strInput, True, True)

                    System.Windows.Forms.Cursor.Current = Cursors.Default
                    Me.Cursor = Cursors.Default

                    MsgBox("Operation was completed sucessfully", MsgBoxStyle.Information, "Operation Status")

                Else
                    If Len(strInput) > 0 Then
                        System.Windows.Forms.Cursor.Current = Cursors.Default
                        MsgBox("The password is not long enough. Please try again.", MsgBoxStyle.Critical, "Error")
                    End If
                End If

            Case Actions.WebMailInstallation

                Call ResetWebApps()

            Case Actions.ReRegisterMMC
                Call LogActivity(0, "Running administration re-registration from installer GUI")
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

                ' MMCClean runs between BeginActivity and EndActivity so that its progress is
                ' shown under one activity.
                Call BeginActivity("Merging Existing MMC Registrations")
                Call ShowActivity("Merging Existing MMC Registrations (MMCClean)", "Please Wait ...")
                Call MMCClean()
                Call EndActivity()

                System.Windows.Forms.Cursor.Current = Cursors.Default


            Case Actions.ClearSystemBlockingFiles

                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                Call ClearBlockFiles()
                System.Windows.Forms.Cursor.Current = Cursors.Default


            Case Actions.RepairConfigFiles

                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

                ' PatchHostingController is called with True. Unlike the password actions, this
                ' branch shows no completion message.
                Call PatchHostingController(True)
                System.Windows.Forms.Cursor.Current = Cursors.Default

            Case Actions.ToggleServerSecurityPolicy

                ' A blank "Service Policy" value leads to the branch that asks for confirmation
                ' and an IME_SYSTEM password, which is then passed to HardenServer. A non-blank
                ' value calls HardenServer with an empty password and no prompt. frmMain_Load
                ' makes the same test to choose between the entries labelled 10 and 11.
                If Trim(GetRegistryString("SOFTWARE\CylaTia\CylaTia\Security", "Service Policy", 0)) = "" Then

                    If MsgBox("Warning: Are you sure you wish to run the services under IME_SYSTEM? Modifying MailEnable permissions after this configuration change can cause problems with email services.", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                        strInput = InputBox("Please enter a new password for the MailEnable System Service Account (IME_SYSTEM). This password should be alphanumeric and 8 characters or longer.", "MailEnable System Service Password")

                        If Len(strInput) >= 8 Then
                            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

                            HardenServer("", strInput, True)

                            System.Windows.Forms.Cursor.Current = Cursors.Default

                            MsgBox("Operation was completed sucessfully. You must restart MailEnable Services to make the settings effective.", MsgBoxStyle.Information, "Operation Status")

                        Else
                            If Len(strInput) > 0 Then
                                MsgBox("The password is not long enough. Please try again.", MsgBoxStyle.Critical, "Error")
                            End If
                        End If
                    End If

                Else

                    System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

                    HardenServer("", "", True)

                    System.Windows.Forms.Cursor.Current = Cursors.Default

                    MsgBox("Operation was completed sucessfully. You must restart MailEnable Services to make the settings effective.", MsgBoxStyle.Information, "Operation Status")

                End If

            ' FailSafeRegistryPerms receives only "IME_USER". The wait cursor set here stays until
            ' the reset after the Select block.
            Case Actions.ApplyRegistryPermissions

                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

                Call FailSafeRegistryPerms("IME_USER")

            Case Actions.ResetIISVirtualDirectoryConfig

                Call LogActivity(0, "Running reset IIS configuration settings from installer GUI")

                ' On IIS 6, both pools are created or given the IME_ADMIN identity, in the same
                ' way as in ResetWebApps. On other IIS versions this step is skipped and the
                ' virtual directory settings below still run.
                If IIS_6_Installed() Then
                    System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

                    If AppPoolExists("CylaTiaAppPool") = False Then
                        CreateNewAppPool("CylaTiaAppPool", "IME_ADMIN", GetProxyPassword(""), "")
                    Else
                        SetAppPoolIdentity("CylaTiaAppPool", "IME_ADMIN", GetProxyPassword(""))
                    End If

                    If AppPoolExists(gcAppPool_EAS) = False Then
                        CreateNewAppPool(gcAppPool_EAS, "IME_ADMIN", GetProxyPassword(""), "")
                    Else
                        SetAppPoolIdentity(gcAppPool_EAS, "IME_ADMIN", GetProxyPassword(""))
                    End If

                    System.Windows.Forms.Cursor.Current = Cursors.Default

                End If

                'This goes for ASPX and ASP
                System.Windows.Forms.Cursor.Current = Cursors.Default


                ' On ASPX, the web.config identities are set first. The four virtual directories
                ' get the chosen version only when frmASPNETDetails reports gASPNETVersionSet. If
                ' the dialog is left without a version, nothing else changes and no message
                ' appears. The non-ASPX branch resets only the webmail and admin directories and
                ' passes an empty version.
                If GetWebApplicationType() = "ASPX" Then

                    Call SetWebConfigIdentity(GetWebConfigPath("MEWebMail"), "WebMail")
                    Call SetWebConfigIdentity(GetWebConfigPath("MEAdmin"), "WebAdmin")

                    '
                    ' prompt for .net version to set for the web application virtual directories
                    '
                    Dim frmDetails As New frmASPNETDetails
                    Call frmDetails.ShowDialog()

                    If frmDetails.gASPNETVersionSet = True Then
                        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                        Call SetAllWebSiteVirtualDirectoryPaths("MEWebMail", frmDetails.gASPNETVersion)
                        Call SetAllWebSiteVirtualDirectoryPaths("MEAdmin", frmDetails.gASPNETVersion)
                        Call SetAllWebSiteVirtualDirectoryPaths("MEMobile", frmDetails.gASPNETVersion)
                        Call SetAllWebSiteVirtualDirectoryPaths("MEProtocols", frmDetails.gASPNETVersion)
                        System.Windows.Forms.Cursor.Current = Cursors.Default

                        MsgBox("Operation was completed sucessfully. You should restart IIS to make the settings effective.", MsgBoxStyle.Information, "Operation Status")
                    End If
                Else
                    System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

                    Call SetAllWebSiteVirtualDirectoryPaths("MEWebMail", "")
                    Call SetAllWebSiteVirtualDirectoryPaths("MEAdmin", "")

                    System.Windows.Forms.Cursor.Current = Cursors.Default

                    MsgBox("Operation was completed sucessfully.  You should restart IIS to make the settings effective.", MsgBoxStyle.Information, "Operation Status")
                End If

            Case Actions.CreateSelfSignedCertificate
                Dim ret_val As Integer
                ' The result codes map as follows: 0 is success, 1 means the certificate already
                ' exists, and any other value is reported as an error in the log.
                ret_val = CreateMESelfSignedCert()

                If ret_val = 0 Then
                    MsgBox("Operation was completed sucessfully.", MsgBoxStyle.Information, "Operation Status")
                ElseIf ret_val = 1 Then
                    MsgBox("Self signed certificate already exists. Please delete it if you want to recreate.", MsgBoxStyle.Information, "Operation Status")
                Else
                    MsgBox("Error. Please check log.", MsgBoxStyle.Information, "Operation Status")
                End If

        End Select

        ' Restoring the controls and the cursor here covers every branch, including those that set
        ' the wait cursor without resetting it.
        lstActions.Enabled = True
        CmdExecute.Enabled = True
        System.Windows.Forms.Cursor.Current = Cursors.Default
    End Sub

    Private Sub CmdViewLog_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CmdViewLog.Click
        ' Shows the log viewer modally, so the main form cannot be used until the viewer closes.
        frmLogView.ShowDialog()
    End Sub

    Private Sub frmMain_Load(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles MyBase.Load
        ' An error while reading the registry or adding items does not stop the form from loading.
        On Error Resume Next
        ' The leading numbers in the entry text are labels only. Behaviour depends on each entry's
        ' position, which runs from 0 to 8 in the order added here.
        Me.lstActions.Items.Add("1. Common Installation (File Permissions)")
        Me.lstActions.Items.Add("2. Web application reconfigure (File Perms, User Rights, COM+, IIS Proxy User, etc.)")

        Me.lstActions.Items.Add("4. Re-Register Administration (MMC) Components")

        Me.lstActions.Items.Add("8. Clear System Blocking Files (removes any blk files remaining from system failure)")
        Me.lstActions.Items.Add("9. Repair Configuration Files (Hosting Controller User's Only)")


        ' Only one of the two policy entries is added, so the list always has nine entries. Either
        ' entry sits at position 5, which maps to ToggleServerSecurityPolicy.
        If Trim(GetRegistryString("SOFTWARE\CylaTia\CylaTia\Security", "Service Policy", 0)) <> "" Then
            Me.lstActions.Items.Add("10. Remove Strict Server Security Policy")
        Else
            Me.lstActions.Items.Add("11. Apply Strict Server Security Policy (Advanced Configuration Only)")
        End If

        Me.lstActions.Items.Add("12. Apply Registry Permissions for IME_ADMIN, IME_USER and IME_SYSTEM")
        Me.lstActions.Items.Add("13. Set .NET Framework version for web applications")
        Me.lstActions.Items.Add("14. Create self signed certificate")

        ' Selecting the first entry gives CmdExecute_Click a valid index from the start instead of
        ' -1, which matches no Case.
        Me.lstActions.SelectedIndex = 0

    End Sub

    Private Sub lstActions_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lstActions.SelectedIndexChanged
        ' The descriptions are chosen by position and match the Actions values. Position 5 uses
        ' one text for both the apply and the remove policy entries.
        Select Case Me.lstActions.SelectedIndex
            Case 0
                Me.lblDescription.Text = "Sets the file permissions on the entire MailEnable message store and ensures that MailEnable accounts have access to such resources."
            Case 1
                Me.lblDescription.Text = "Sets file permissions, user rights, reinstalls COM+ library, Application Pool Identity, IIS Proxy/Anonymous user and other IIS settings for MailEnable web apps."
            Case 2
                Me.lblDescription.Text = "Re-Register Administration (MMC) Components. Parses Bin directory for MEAdmin*.DLL files and registers them."
            Case 3
                Me.lblDescription.Text = "Clear System Blocking Files. Removes any BLK files left over from a system crash whilst changing data."
            Case 4
                Me.lblDescription.Text = "Repair Configuration Files. For Hosting Controller users only."
            Case 5
                Me.lblDescription.Text = "Configures whether MailEnable Services run under a specific account IME_SYSTEM or LOCALSYSTEM user."
            Case 6
                Me.lblDescription.Text = "Apply Registry Permissions for IME_ADMIN and IME_USER. Ensures that essential registry keys are accessible by IME_ADMIN and IME_USER."
            Case 7
                Me.lblDescription.Text = "Reset IIS Virtual Directory Configuration Settings for ASP/ASPX Platform, Application Pool Identity and configures Virtual Directories to use Application Pool, Sets Virtual Directory Proxy Credentials, and Sets ASP.NET Script Maps"
            Case 8
                Me.lblDescription.Text = "Create self signed certificate."
        End Select

        ' Execute is enabled again on every change of selection, and a run also enables it when it
        ' ends.
        CmdExecute.Enabled = True

    End Sub

End Class
