' The stand-in machine: lays out, under one folder, the Windows folders and the product's
' installed folders, and writes the registry values the product's installer leaves, so that the
' program has a machine to configure. Run it once: mono Stubs.exe <folder>; it prints the
' settings (Windir, SystemDir) that point the program at that folder.
Imports Microsoft.Win32

Public Module StandInMachine

    Public Const ProductKey As String = "SOFTWARE\CylaTia\CylaTia"

    Public Sub Main(ByVal args As String())
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: mono Stubs.exe <folder>")
            Environment.Exit(2)
        End If
        Dim root As String = Prepare(args(0))
        Console.WriteLine("export Windir=" & WindowsFolder(root))
        Console.WriteLine("export SystemDir=" & Path.Combine(WindowsFolder(root), "System32"))
    End Sub

    Public Function WindowsFolder(ByVal root As String) As String
        Return Path.Combine(root, "Windows")
    End Function

    Public Function ProductFolder(ByVal root As String) As String
        Return Path.Combine(root, "CylaTia")
    End Function

    ''' <summary>
    ''' Makes a fresh machine under the folder (what was there before is removed) and returns its
    ''' full path.
    ''' </summary>
    Public Function Prepare(ByVal folder As String) As String
        Dim root As String = Path.GetFullPath(folder)
        If Directory.Exists(root) Then Directory.Delete(root, True)

        Dim windows As String = WindowsFolder(root)
        Dim system32 As String = Path.Combine(windows, "System32")
        For Each name As String In {"ACTIVEDS.DLL", "ADSLDPC.DLL", "CLBCATQ.DLL", "DNSAPI.DLL", "iphlpapi.dll", "NETAPI32.DLL",
                                     "msxml3.dll", "scrrun.dll", "msvbvm60.dll", "WS2_32.DLL", "cmd.exe", "net.exe", "netsh.exe",
                                     "regsvr32.exe", "ipconfig.exe", "ftp.exe", "cscript.exe", "wscript.exe", "at.exe", "runas.exe"}
            Touch(Path.Combine(system32, name))
        Next
        Directory.CreateDirectory(Path.Combine(windows, "Registration"))
        Directory.CreateDirectory(Path.Combine(windows, "config"))
        For Each version As String In {"v2.0.50727", "v4.0.30319"}
            Touch(Path.Combine(windows, "Microsoft.NET", "Framework", version, "aspnet_isapi.dll"))
        Next

        Dim product As String = ProductFolder(root)
        Dim bin As String = Path.Combine(product, "Bin")
        Dim data As String = Path.Combine(product, "Data")
        For Each app As String In {"NetWebMail", "NetWebAdmin", "NetMobile", "NetProtocol"}
            Directory.CreateDirectory(Path.Combine(bin, app, "Skins"))
        Next
        Directory.CreateDirectory(Path.Combine(bin, "WebStats"))
        Directory.CreateDirectory(Path.Combine(bin, "NetWebMail", "Mondo", "lang", "sys", "forms"))
        Directory.CreateDirectory(Path.Combine(product, "LDAP"))
        For Each folderName As String In {"Postoffices", "Queues", "Config", "Logging", "BadMail", "Spam"}
            Directory.CreateDirectory(Path.Combine(data, folderName))
        Next
        Directory.CreateDirectory(Path.Combine(data, "Logging", "W3C"))

        Using hive As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Default)
            hive.DeleteSubKeyTree("SOFTWARE\CylaTia", False)
            Using key As RegistryKey = hive.CreateSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
                key.SetValue("CurrentVersion", "6.3")
            End Using
            Using key As RegistryKey = hive.CreateSubKey(ProductKey)
                key.SetValue("Program Directory", product)
                key.SetValue("Application Directory", bin)
                key.SetValue("Data Directory", data)
                key.SetValue("Mail Root", Path.Combine(data, "Postoffices"))
                key.SetValue("Connector Root", Path.Combine(data, "Queues"))
                key.SetValue("Configuration Directory", Path.Combine(data, "Config"))
                key.SetValue("BadMail Directory", Path.Combine(data, "BadMail"))
                key.SetValue("W3C Logging Directory", Path.Combine(data, "Logging", "W3C"))
                key.SetValue("Spam Directory", Path.Combine(data, "Spam"))
                key.SetValue("Web Application Type", "ASPX")
            End Using
            Using key As RegistryKey = hive.CreateSubKey(ProductKey & "\Providers")
                key.SetValue("Current Provider", "TAB")
            End Using
            Using key As RegistryKey = hive.CreateSubKey(ProductKey & "\Registration")
                key.SetValue("Product Version", 10, RegistryValueKind.DWord)
                key.SetValue("Product Code", 200, RegistryValueKind.DWord)
            End Using
            Using key As RegistryKey = hive.CreateSubKey(ProductKey & "\Installation")
                key.SetValue("Auto", "COMMON,NETWEBMAIL_NOCOM,NETWEBADMIN,NETMOBILE,NETPROTOCOL,MMC")
            End Using
            For Each service As String In {"SMTP", "POP", "IMAP", "HTTPMail"}
                Dim logs As String = Path.Combine(data, "Logging", service)
                Directory.CreateDirectory(logs)
                Dim serviceKey As String = If(service = "SMTP", ProductKey & "\Connectors\SMTP", ProductKey & "\Services\" & service)
                Using key As RegistryKey = hive.CreateSubKey(serviceKey)
                    key.SetValue("Activity Log Directory", logs)
                    key.SetValue("Debug Log File Directory", logs)
                    key.SetValue("W3C Logging Directory", logs)
                End Using
            Next
        End Using
        Global.CylaTia.Administration.Web.Servers.WebServerManagerFactory.Seed(root)
        Global.CylaTia.Platform.DNSManagement.Seed(root)
        CylaTia.StandIns.SecurityHost.Seed(root)
        SeedMaintenance(root)
        Return root
    End Function

    ''' <summary>
    ''' What the maintenance jobs act on: blocking files a crash left in the data tree, a broken
    ''' .TAB rewrite (.BIF beside a missing and beside an empty .TAB) and a whole list with its
    ''' .BIF, the administration components in Bin and an old registration of one that is gone,
    ''' the web mail forms the GENERAL step deletes, and partly set antivirus/antispam settings.
    ''' </summary>
    Private Sub SeedMaintenance(ByVal root As String)
        Dim product As String = ProductFolder(root)
        Dim data As String = Path.Combine(product, "Data")
        Dim config As String = Path.Combine(data, "Config")
        For Each name As String In {"Postoffices\Example\MAILROOT\Admin\Inbox", "Queues\SMTP\Inbound\Messages\A1B2", "Config\AUTH"}
            Dim file As String = Path.Combine({data}.Concat(name.Split("\"c)).ToArray())
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            System.IO.File.WriteAllText(file & ".BLK", "locked")
            System.IO.File.WriteAllText(file & ".MAI", "kept")
        Next
        System.IO.File.WriteAllText(Path.Combine(config, "POSTOFFICE.BIF"), "Example" & vbTab & "0" & vbCrLf)
        System.IO.File.WriteAllText(Path.Combine(config, "DOMAIN.BIF"), "example.test" & vbTab & "Example" & vbCrLf)
        System.IO.File.WriteAllText(Path.Combine(config, "DOMAIN.TAB"), "")
        System.IO.File.WriteAllText(Path.Combine(config, "MAILBOX.BIF"), "Example" & vbTab & "Admin" & vbCrLf)
        System.IO.File.WriteAllText(Path.Combine(config, "MAILBOX.TAB"), "Example" & vbTab & "Admin" & vbCrLf & "Example" & vbTab & "Sales" & vbCrLf)
        Dim bin As String = Path.Combine(product, "Bin")
        For Each name As String In {"MEAdmin.DLL", "MEAdminSMTP.DLL", "MEAdminPOP.DLL", "MEInstall.DLL"}
            Touch(Path.Combine(bin, name))
        Next
        Dim forms As String = Path.Combine(bin, "NetWebMail", "Mondo", "lang", "sys", "forms")
        For Each name As String In {"AppointmentList.xml", "AppointmentList.js", "ContactForms.xml", "Compose.xml"}
            System.IO.File.WriteAllText(Path.Combine(forms, name), "<form/>")
        Next
        Using hive As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Default)
            Using key As RegistryKey = hive.CreateSubKey(ProductKey & "\MMC\SnapIns\MEAdminLegacy.DLL")
                key.SetValue("Path", Path.Combine(bin, "MEAdminLegacy.DLL"))
            End Using
            Using key As RegistryKey = hive.CreateSubKey(ProductKey & "\AntiVirus")
                key.SetValue("Enabled", 1, RegistryValueKind.DWord)
                key.SetValue("Infected Action", "Delete")
            End Using
            Using key As RegistryKey = hive.CreateSubKey(ProductKey & "\AntiSpam")
                key.SetValue("Spam Threshold", 8, RegistryValueKind.DWord)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' An empty placeholder file for one of Windows' or the product's binaries.
    ''' </summary>
    Public Sub Touch(ByVal file As String)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        ' Each placeholder has zero bytes, unlike the real Windows system files and product DLLs.
        ' Code that only tests whether the file exists finds it, but anything that loads it or
        ' reads its version finds nothing in it.
        System.IO.File.WriteAllBytes(file, New Byte() {})
    End Sub

End Module
