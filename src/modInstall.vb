' Runs the installer from the command line. With no extra arguments it shows the main form.
' Otherwise the first argument is either an action keyword (/INSLINE, /CREATECERT) or a value that
' is passed through to the install helpers and masked in the log. For ordinary runs the second
' argument names a component type, optionally prefixed with SAFE_ to set UpgradeMode, and the
' third names a module such as /AUTO, /U or /S, with DEBUG accepted in the third, fourth or fifth
' position. Parsed settings are kept in public module fields next to the shared alias and account
' constants, and each path through Main ends the process with End, so one run performs one action.
Imports System.Runtime.InteropServices
Imports CylaTia.Administration
Imports CylaTia.Administration.Web.Servers
Imports CylaTia.Installation
Imports CylaTia.Platform.Net
Imports Microsoft.Win32

Partial Public Module modInstall
    ''' <summary>
    ''' Set True when a DEBUG token appears in argument positions three to five, and passed on to
    ''' the install helpers that Main calls.
    ''' </summary>
    Public bDebug As Boolean
    ''' <summary>
    ''' True only when the type argument starts with SAFE_; the STANDARD and ASPNET branches then do
    ''' nothing.
    ''' </summary>
    Public UpgradeMode As Boolean
    Public Const StoreGroupName As String = "IME_STORE_GROUP"
    ''' <summary>
    ''' Holds the same account name as gcs_ASPIISProxyAccount.
    ''' </summary>
    Public Const gcs_NETIISProxyAccount As String = "IME_USER"
    Public Const gcs_NETServiceAccount As String = "IME_ADMIN"
    ''' <summary>
    ''' Filled from the WebAdmin SiteId registry value during /U WEBADMIN, before the MEAdmin alias
    ''' is removed from that site.
    ''' </summary>
    Public gCurrentWebSiteIdentifier As String
    Public gNetWebmail As Integer
    Public glngVDConfig As Integer
    Public Const gcs_ASPWebMailAlias As String = "MEWebMail"
    Public Const gcs_ASPIISProxyAccount As String = "IME_USER"

    ''' <summary>
    ''' Same value as gcs_ASPWebMailAlias; Main's SETVDIRS and SETNETVERSION branches use only the
    ''' .NET names.
    ''' </summary>
    Public Const gcs_NETWebMailAlias As String = "MEWebMail"
    Public Const gcs_ASPWebAdminAlias As String = "MEAdmin"
    Public Const gcs_NETWebAdminAlias As String = "MEAdmin"
    Public Const gcs_NetWebMobile As String = "MEMobile"
    Public Const gcs_NetProtocol As String = "MEProtocols"
    Public Const gcs_Autodiscover As String = "autodiscover"
    Public Const gcs_ActiveSync As String = "Microsoft-Server-ActiveSync"
    ''' <summary>
    ''' App pool used by the protocols web app, and the first pool stopped or started by the STOP
    ''' and START actions.
    ''' </summary>
    Public Const gcAppPool_EAS As String = "CylaTiaEASPool"

    Public gBoolResetPerms As Boolean

    ''' <summary>
    ''' Returns True only when the argument contains a character other than spaces; the parameter
    ''' shadows the module field of the same name, so the field itself is not read.
    ''' </summary>
    Private Function WebSiteIdentifierIsSet(gCurrentWebSiteIdentifier As String) As Boolean
        WebSiteIdentifierIsSet = Not String.IsNullOrEmpty(Trim(gCurrentWebSiteIdentifier))
    End Function
    ''' <summary>
    ''' Returns 1 when a certificate for this machine name is already installed and nothing is done.
    ''' Otherwise it returns 0, which covers both a successful creation and a failure that was only
    ''' logged. The machine name serves as the common name for the lookup, the subject and the
    ''' stored default.
    ''' </summary>
    Public Function CreateMESelfSignedCert() As Integer
        Dim strCommonName As String
        strCommonName = System.Environment.MachineName
        LogActivity(0, "Checking server for SSL certificate (" + strCommonName + ")")

        If CertificateCreator.GetNumberOfInstalledCertificates(strCommonName) = 0 Then
            LogActivity(0, "Creating self signed certificate for " + strCommonName)
            Dim subjectName As System.Security.Cryptography.X509Certificates.X500DistinguishedName = New System.Security.Cryptography.X509Certificates.X500DistinguishedName("CN=" & strCommonName)

            If Not (subjectName Is Nothing) Then
                Try
                    Dim certificate As System.Security.Cryptography.X509Certificates.X509Certificate2
                    ' Validity starts one month before now and ends five years after, so the
                    ' certificate is already valid when it is created.
                    certificate = CertificateCreator.CreateSelfSignCertificate(subjectName, Now.AddMonths(-1), Now.AddYears(5))

                    ' The machine name becomes the default certificate only if no default is
                    ' recorded yet; an existing value is left unchanged.
                    Dim defaultCert As String = modRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Security", "Default SSL Certificate", 0)
                    If String.IsNullOrEmpty(defaultCert) Then
                        modRegistry.SetRegistryString("SOFTWARE\CylaTia\CylaTia\Security", "Default SSL Certificate", strCommonName, REG_SZ)
                    End If
                Catch ex As Exception
                    ' Only the common name is logged, not the exception detail.
                    LogActivity(0, "General exception occurred when creating certificate for " + strCommonName)
                End Try
            Else
                LogActivity(0, "Unable to create self signed certificate. Distinguished name is blank.")
            End If
        Else
            LogActivity(0, "SSL certificate (" + strCommonName + ") exists, no change made.")
            Return 1
        End If
        Return 0
    End Function
    Public Sub Main()

        Dim strArgument As String = ""
        Dim strType As String = ""
        Dim strModule As String = ""
        Dim strText As String = ""
        Dim strFileName As String = ""
        Dim strFileText As String = ""
        Dim strNewLine As String = ""
        Dim strLine As String = ""
        Dim intFile As Integer = 0
        UpgradeMode = False

        Dim commandArguments As String()
        ' Index 0 is never examined. When nothing follows it, the main form is shown modally and
        ' the process ends once the form closes.
        commandArguments = CommandLineArgs()

        If (commandArguments.Length <= 1) Then
            frmMain.ShowDialog()
            End
        End If

        strArgument = commandArguments(1)
        ' The first argument is replaced everywhere in the logged command line by [Password], so
        ' it never appears in the log; for keyword actions such as /INSLINE the keyword itself is
        ' masked.
        LogActivity(0, "Command Line Arguments: " & Replace(System.Environment.CommandLine, strArgument, "[Password]"))
        Dim strAction As String
        Dim strInLineArgument As String

        strAction = "/INSLINE"
        If (strArgument = strAction) Then

            strInLineArgument = strAction & " "
            ' Takes everything after "/INSLINE " as one string, so spaces inside the path survive.
            ' For "/INSLINE C:\Data\list.TAB::ENTRY", items 1 and 2 of the "::" list give the file
            ' path and the line to add.
            strText = CommandLine().Substring(System.Environment.CommandLine.IndexOf(strInLineArgument) + strInLineArgument.Length())

            strFileName = GetListItem(strText, "::", 1)
            strNewLine = GetListItem(strText, "::", 2)

            Try
                intFile = FreeFile()
                FileOpen(intFile, strFileName, OpenMode.Input)

                ' Keeps each non-empty line except those equal to the new line ignoring case,
                ' joined with CrLf. Blank lines are dropped, and an existing copy of the entry is
                ' removed so it is written once at the end. If the file cannot be opened, the
                ' empty Catch leaves strFileText empty and the file is rewritten with only the new
                ' line.
                Do While Not EOF(intFile)
                    strLine = LineInput(intFile)
                    If strLine.Length > 0 Then
                        If UCase(strLine) <> UCase(strNewLine) Then
                            If strFileText.Length = 0 Then
                                strFileText = strLine
                            Else
                                strFileText = strFileText & vbCrLf & strLine
                            End If
                        End If
                    End If
                Loop
                FileClose(intFile)
            Catch ex As Exception
            End Try

            Try
                ' The old .BIF copy is removed first because File.Move fails when the target
                ' already exists. ".TAB" matches in any case, and the path keeps its case.
                System.IO.File.Delete(Replace(strFileName, ".TAB", ".BIF", 1, -1, CompareMethod.Text))
            Catch ex As Exception
            End Try

            Try
                ' The original is renamed to the .BIF name as a backup before it is rewritten; a
                ' failed move is ignored.
                System.IO.File.Move(strFileName, Replace(strFileName, ".TAB", ".BIF", 1, -1, CompareMethod.Text))
            Catch ex As Exception
            End Try

            Try
                intFile = FreeFile()
                FileOpen(intFile, strFileName, OpenMode.Output)

                ' Print writes no line terminator, so the file ends with the new line and no
                ' trailing CrLf.
                If strFileText.Length = 0 Then
                    Print(intFile, strNewLine)
                Else
                    ' Lines from LineInput carry no terminators, so this check only prevents a
                    ' doubled break when the text does end in CR or LF.
                    If Right(strFileText, 1) = ControlChars.Cr Or Right(strFileText, 1) = ControlChars.Lf Then
                        Print(intFile, strFileText & strNewLine)
                    Else
                        Print(intFile, strFileText & vbCrLf & strNewLine)
                    End If
                End If

                FileClose(intFile)
                ' The backup is deleted only after the write succeeds; if writing throws, the .BIF
                ' copy stays on disk.
                System.IO.File.Delete(Replace(strFileName, ".TAB", ".BIF", 1, -1, CompareMethod.Text))
            Catch ex As Exception
            End Try
            End
        End If

        ' Creates the certificate and exits; its return code is discarded.
        If (strArgument = "/CREATECERT") Then
            CreateMESelfSignedCert()
            End
        End If


        If commandArguments.Length > 2 Then
            strType = commandArguments(2)
        End If
        ' For "SAFE_STANDARD", UpgradeMode becomes True and strType becomes "STANDARD".
        Dim strTypeFlag As String = "SAFE_"
        If strType.StartsWith(strTypeFlag) Then
            UpgradeMode = True
            strType = strType.Substring(strTypeFlag.Length)
        End If


        ' Argument three is always taken as the module, even when it is DEBUG. DEBUG is then
        ' checked at positions three, four and five in turn; for "pw STANDARD /S DEBUG", strModule
        ' is "/S" and bDebug is True. When none of them is DEBUG, bDebug stays False.
        If commandArguments.Length > 3 Then
            strModule = commandArguments(3)
            If (UCase(commandArguments(3)) = "DEBUG") Then
                If Err.Number = 0 Then
                    bDebug = True
                Else
                    bDebug = False
                End If
            Else
                If commandArguments.Length > 4 Then
                    If (UCase(commandArguments(4)) = "DEBUG") Then
                        If Err.Number = 0 Then
                            bDebug = True
                        Else
                            bDebug = False
                        End If
                    Else
                        If commandArguments.Length > 5 Then
                            If (UCase(commandArguments(5)) = "DEBUG") Then
                                If Err.Number = 0 Then
                                    bDebug = True
                                Else
                                    bDebug = False
                                End If
                            Else
                                bDebug = False
                            End If
                        End If
                    End If
                End If
            End If
        End If

        ' The suffix is stripped from /AUTO list entries and from the type, so "NETWEBMAIL_NOCOM"
        ' runs the same branch as "NETWEBMAIL".
        Dim strModulePostFix As String = "_NOCOM"
        Try

            Select Case strModule.ToUpper
                Case "/AUTO"
                    Dim strModuleList As String()
                    Dim strModulesList As String
                    Dim i As Integer
                    Dim lngUBound As Integer

                    ' The Installation\Auto registry value lists the modules to run as a
                    ' comma-separated string, processed left to right. For example,
                    ' "COMMON,NETWEBMAIL_NOCOM" runs InstallCommon and then the .NET web mail
                    ' install. Names with no matching case are skipped.
                    strModulesList = modRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Installation", "Auto", 0)

                    strModuleList = Split(strModulesList, ",")
                    lngUBound = UBound(strModuleList)
                    If lngUBound >= 0 Then
                        For i = 0 To lngUBound
                            If strModuleList(i).EndsWith(strModulePostFix) Then
                                strModuleList(i) = strModuleList(i).Substring(0, strModuleList(i).Length - strModulePostFix.Length)
                            End If

                            Select Case strModuleList(i)
                                Case "COMMON" : Call InstallCommon(strModule, bDebug, strArgument, False, False)
                                ' The fifth argument separates the two variants: 0 for WEBMAIL and
                                ' WEBADMIN, 1 for NETWEBMAIL and NETWEBADMIN.
                                Case "WEBMAIL" : Call SelectAndInstallWebMail(strModule, bDebug, strArgument, False, 0, False, True, "")
                                Case "WEBADMIN" : Call SelectAndInstallWebAdmin(strModule, bDebug, strArgument, False, 0, False, True, "")
                                Case "NETWEBADMIN" : Call SelectAndInstallWebAdmin(strModule, bDebug, strArgument, False, 1, False, True, "")
                                Case "NETWEBMAIL" : Call SelectAndInstallWebMail(strModule, bDebug, strArgument, False, 1, False, True, "")
                                Case "NETMOBILE"
                                    ' The mobile and protocol apps are installed only when their
                                    ' checks report the component present; the protocols app uses
                                    ' the EAS pool and is followed by ConfigureProtocolPlatform.
                                    If MobileInstalled() Then
                                        InstallWebApp("webmobile", strModule, bDebug, strArgument, True, True, False, CStr(False), "CylaTiaAppPool")
                                    End If
                                Case "NETPROTOCOL"
                                    If ProtocolRouterInstalled() Then
                                        InstallWebApp("protocols", strModule, bDebug, strArgument, True, False, False, "", gcAppPool_EAS)
                                        ConfigureProtocolPlatform()
                                    End If
                                Case "WEBSTATS" : Call InstallWebStats(strModule, bDebug, strArgument, False)
                                Case "MMC"
                                    BeginActivity("Merging Existing MMC Registrations")
                                    ShowActivity("Merging Existing MMC Registrations (MMCClean)", "Please Wait ...")
                                    MMCClean()
                                    modActivity.EndActivity()
                            End Select
                        Next
                    End If

                ' Module /PR is accepted and does nothing.
                Case "/PR"
                    ' Do not support proxy reconfiguration.
                Case "/U"
                    ' With module /U, STANDARD does nothing and WEBMAIL goes to DoWebmail.
                    ' WEBADMIN removes the MEAdmin directory from the site recorded in the
                    ' registry and then deletes that SiteId value.
                    Select Case strType
                        Case "STANDARD"
                        Case "WEBMAIL" : Call DoWebmail()
                        Case "WEBADMIN"
                            gCurrentWebSiteIdentifier = modRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\WebAdmin", "SiteId", 0)
                            RemoveWebDirectory(gCurrentWebSiteIdentifier, gcs_NETWebAdminAlias)

                            ' Runs only after RemoveWebDirectory returns; if that throws, the
                            ' outer Catch logs the error and the SiteId value remains.
                            Call DeleteRegistryValue("SOFTWARE\CylaTia\CylaTia\Services\WebAdmin", "SiteId", 0)
                    End Select
                Case Else
                    If strType.EndsWith(strModulePostFix) Then
                        strType = strType.Substring(0, strType.Length - strModulePostFix.Length)
                    End If

                    Select Case strType
                        Case "STANDARD"
                            ' In upgrade mode the whole STANDARD step is skipped, including
                            ' clearing the log and ApplyPatches. When the module is /S the last
                            ' InstallCommon argument is False; otherwise it is True.
                            If Not UpgradeMode Then
                                ClearLog(True)
                                If UCase(strModule) = "/S" Then
                                    Call InstallCommon(strModule, bDebug, strArgument, False, False)
                                Else
                                    Call InstallCommon(strModule, bDebug, strArgument, False, True)
                                End If
                                ApplyPatches()
                            End If

                        Case "GENERAL"

                            Try
                                Dim appDir As String
                                appDir = GetApplicationDirectory("")

                                Dim webMailDirectory As String
                                webMailDirectory = System.IO.Path.Combine(appDir, "NetWebMail\Mondo")
                                ' Shell starts icacls without waiting for it, so the permission
                                ' changes may still be running when the form files below are
                                ' deleted.
                                Shell("icacls """ & webMailDirectory & """ /remove Users", AppWinStyle.MinimizedFocus)

                                webMailDirectory = System.IO.Path.Combine(appDir, "NetWebMail\Mobile")
                                Shell("icacls """ & webMailDirectory & """ /remove Users", AppWinStyle.MinimizedFocus)
                            Catch ex As Exception
                            End Try

                            Try
                                Dim strAppDir As String
                                strAppDir = GetApplicationDirectory("")

                                Dim webMailDirectory As String
                                webMailDirectory = System.IO.Path.Combine(strAppDir, "NetWebMail\Mondo\lang\sys\forms")

                                ' Any exception, such as a missing forms directory, ends this
                                ' block silently, so later patterns are not tried.
                                For Each strFormFile As String In System.IO.Directory.GetFiles(webMailDirectory, "AppointmentList.*")
                                    System.IO.File.Delete(strFormFile)
                                Next
                                For Each strFormFile As String In System.IO.Directory.GetFiles(webMailDirectory, "ContactForms.*")
                                    System.IO.File.Delete(strFormFile)
                                Next

                            Catch ex As Exception
                            End Try
                        ' SetupNetEnv failures are swallowed and HideActivity still runs; in
                        ' upgrade mode nothing happens.
                        Case "ASPNET"
                            If Not UpgradeMode Then
                                Try
                                    SetupNetEnv(strArgument)
                                Catch ex As Exception
                                End Try

                                HideActivity()
                            End If

                        Case "WEBMAIL"
                            ' The module argument is not used here; /S is detected from the last
                            ' two characters of the raw command line, in any case.
                            If UCase(Right(CommandLine(), 2)) = "/S" Then
                                InstallWebMail(True, bDebug, strArgument, False, False, "")
                            Else
                                InstallWebMail(False, bDebug, strArgument, False, False, "")
                            End If

                        Case "WEBADMIN"
                            ' Unlike the WEBMAIL branch, this always passes True as the first
                            ' argument.
                            Call InstallWebAdmin(True, strModule, bDebug, strArgument, False, False, "")

                        Case "NETWEBMAIL"
                            ' Here the module value is also passed as the last argument, whereas
                            ' the /AUTO path passes an empty string.
                            Call SelectAndInstallWebMail(strModule, bDebug, strArgument, False, 1, False, True, strModule)

                        Case "NETWEBADMIN"
                            Call SelectAndInstallWebAdmin(strModule, bDebug, strArgument, False, 1, False, True, strModule)

                        Case "NETMOBILE"
                            If MobileInstalled() Then
                                Call InstallWebApp("webmobile", strModule, bDebug, strArgument, False, False, False, CStr(False), "CylaTiaAppPool")
                            End If

                        Case "NETPROTOCOL"
                            If ProtocolRouterInstalled() Then
                                InstallWebApp("protocols", strModule, bDebug, strArgument, False, False, False, "", gcAppPool_EAS)
                                ConfigureProtocolPlatform()
                            End If
                        Case "CHECKENV"
                            If GetWebApplicationType() = "ASPX" Then
                                ' With /S at the end of the command line, the ASP.NET check is
                                ' skipped and no message box is shown.
                                If (UCase(Right(CommandLine(), 2)) = "/S") Then Exit Select

                                If (ASPXIsAvailable() = False) Then
                                    MsgBox("Warning: ASP.NET does not seem to have been configured for IIS. You may need to run the aspnet_regiis.exe utility to ensure that ASP.NET is configured correctly.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "ASP.NET Installation Problem")
                                End If
                            End If

                        Case "WEBSTATS" : Call InstallWebStats(strModule, bDebug, strArgument, False)

                        ' HARDEN and HARDEN-FORCE differ only in the last argument.
                        Case "HARDEN" : Call HardenServerObjects(strModule, strArgument, False)

                        Case "REMOVE" : Call RemoveCylaTia()

                        Case "GREYLIST-EXCEPTIONS" : Call CreateGreyListExclusions()
                        Case "HARDEN-FORCE" : Call HardenServerObjects(strModule, strArgument, True)
                        ' Both aliases are updated across web sites; SETNETVERSION passes the
                        ' first argument as the version value.
                        Case "SETVDIRS"
                            SetAllWebSiteVirtualDirectoryPaths(gcs_NETWebMailAlias, "")
                            SetAllWebSiteVirtualDirectoryPaths(gcs_NETWebAdminAlias, "")

                        Case "SETNETVERSION"
                            UpdateAllVirtualDirectoryNetVersion(gcs_NETWebMailAlias, strArgument)
                            UpdateAllVirtualDirectoryNetVersion(gcs_NETWebAdminAlias, strArgument)

                        Case "AV" : FixAVKeys()

                        Case "ANTISPAM" : FixAntiSpamKeys()

                        Case "MMCDEREG" : MMCRemove()

                        Case "MMCREG" : MMCRegister()

                        Case "MMC"
                            BeginActivity("Merging Existing MMC Registrations")

                            ShowActivity("Merging Existing MMC Registrations (MMCClean)", "Please Wait ...")
                            MMCClean()

                            modActivity.EndActivity()

                        Case "STOP"
                            ' Each pool is stopped in its own Try, so a failure on the EAS pool is
                            ' logged and the main pool is still stopped; START follows the same
                            ' order.
                            Try
                                SetAppPoolState(gcAppPool_EAS, "Stop")
                            Catch ex As Exception
                                LogActivity(0, String.Format("Exception stopping EAS app pool. Detail: {0}", ex.ToString))
                            End Try
                            Try
                                SetAppPoolState("CylaTiaAppPool", "Stop")
                            Catch ex As Exception
                                LogActivity(0, String.Format("Exception stopping CylaTiaAppPool app pool. Detail: {0}", ex.ToString))
                            End Try

                        Case "START"
                            Try
                                SetAppPoolState(gcAppPool_EAS, "Start")
                            Catch ex As Exception
                                LogActivity(0, String.Format("Exception starting EAS app pool. Detail: {0}", ex.ToString))
                            End Try
                            Try
                                SetAppPoolState("CylaTiaAppPool", "Start")
                            Catch ex As Exception
                                LogActivity(0, String.Format("Exception starting CylaTiaAppPool app pool. Detail: {0}", ex.ToString))
                            End Try

                    End Select
            End Select
        Catch ex As Exception
            ' {1} is strModule and {2} is strType, so the logged component is the type argument
            ' and the logged action is the module argument.
            LogActivity(0, String.Format("Exception during installation procedure for component {2} action {1}. Detail: {0}", ex.ToString, strModule, strType))
        End Try

        ' Logged after every branch, including after a caught exception, before End terminates the
        ' process.
        LogActivity(0, "Finished installation procedure on " & FormatDateTime(Now(), DateFormat.LongDate) & " at " & FormatDateTime(Now(), DateFormat.LongTime))
        End
    End Sub
End Module
