''' <summary>
''' The maintenance jobs (blocking files, configuration repair, MMC registration, patches,
''' removal) on the stand-in machine, and the rules they rest on.
''' </summary>
Public Class MaintenanceTests

    Private Const SnapIns As String = "MMC\SnapIns"

    ''' <summary>
    ''' Opens the main window in-process, runs the list entry with Execute and answers each
    ''' "Operation Status" message box; returns the captions answered.
    ''' </summary>
    Private Function RunMainWindowAction(ByVal index As Integer) As List(Of String)
        Dim answered As New List(Of String)
        Using f As New LanreFen.frmMain, t As New System.Windows.Forms.Timer
            t.Interval = 200
            AddHandler t.Tick, Sub()
                                   For Each frm As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToList()
                                       If frm.Text = "Operation Status" Then
                                           answered.Add(frm.Text)
                                           frm.Close()
                                       End If
                                   Next
                               End Sub
            t.Start()
            f.Show()
            System.Windows.Forms.Application.DoEvents()
            f.lstActions.SelectedIndex = index
            f.CmdExecute.PerformClick()
            t.Stop()
        End Using
        Return answered
    End Function

    Private Function SnapInNames() As List(Of String)
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(StandInMachine.ProductKey & "\" & SnapIns)
            If key Is Nothing Then Return New List(Of String)
            Return key.GetSubKeyNames().Select(Function(s) UCase(s)).OrderBy(Function(s) s).ToList()
        End Using
    End Function

    Private Function Config(ByVal name As String) As String
        Return ProductPath("Data", "Config", name)
    End Function

    ' "4. Re-Register Administration (MMC) Components".
    <Fact>
    Public Sub MainWindowReRegistersAdminComponents()
        TestMachine.Fresh()
        RunMainWindowAction(2)
        Assert.Equal({"MEADMIN.DLL", "MEADMINPOP.DLL", "MEADMINSMTP.DLL"}, SnapInNames())
        Assert.Equal(ProductPath("Bin", "MEAdminSMTP.DLL"), ProductValue(SnapIns & "\MEAdminSMTP.DLL", "Path"))
        Assert.Contains("Removed stale MMC registration", ReadLog())
    End Sub

    ' "8. Clear System Blocking Files".
    <Fact>
    Public Sub MainWindowClearsBlockingFiles()
        TestMachine.Fresh()
        File.WriteAllText(ProductPath("Data", "Spam", "lower.blk"), "")
        File.WriteAllText(ProductPath("Data", "Spam", "X.BLKX"), "")
        Dim before As String() = Directory.GetFiles(ProductPath("Data"), "*", SearchOption.AllDirectories)
        RunMainWindowAction(3)
        Dim after As String() = Directory.GetFiles(ProductPath("Data"), "*", SearchOption.AllDirectories)
        Assert.Equal(before.Where(Function(f) UCase(Path.GetExtension(f)) <> ".BLK").OrderBy(Function(f) f), after.OrderBy(Function(f) f))
        Assert.Equal(4, before.Length - after.Length)
        Assert.True(File.Exists(ProductPath("Data", "Spam", "X.BLKX")))
    End Sub

    ' "9. Repair Configuration Files": the .BIF beside a missing or an empty .TAB becomes the
    ' list; the .BIF beside a whole list is left alone, and so is that list.
    <Fact>
    Public Sub MainWindowRepairsBrokenRewrites()
        TestMachine.Fresh()
        Dim postOffices As String = File.ReadAllText(Config("POSTOFFICE.BIF"))
        Dim domains As String = File.ReadAllText(Config("DOMAIN.BIF"))
        Dim mailboxes As String = File.ReadAllText(Config("MAILBOX.TAB"))
        Directory.CreateDirectory(Config("Example"))
        File.WriteAllText(Config(Path.Combine("Example", "GROUP.BIF")), "Sales")
        Dim answered As List(Of String) = RunMainWindowAction(4)
        Assert.Equal(postOffices, File.ReadAllText(Config("POSTOFFICE.TAB")))
        Assert.Equal(domains, File.ReadAllText(Config("DOMAIN.TAB")))
        Assert.Equal("Sales", File.ReadAllText(Config(Path.Combine("Example", "GROUP.TAB"))))
        Assert.False(File.Exists(Config("POSTOFFICE.BIF")))
        Assert.False(File.Exists(Config("DOMAIN.BIF")))
        Assert.Equal(mailboxes, File.ReadAllText(Config("MAILBOX.TAB")))
        Assert.True(File.Exists(Config("MAILBOX.BIF")))
        Assert.Equal({"Operation Status"}, answered)
        Assert.Contains("Configuration files repaired: 3", ReadLog())
    End Sub

    ' MMCREG registers each MEAdmin*.DLL (no other DLL), MMCDEREG removes those, MMC also
    ' drops the registration whose DLL is gone.
    <Fact>
    Public Sub CommandLineMMCRegistration()
        TestMachine.Fresh()
        RunProgram("secret123", "MMCREG")
        Assert.Equal({"MEADMIN.DLL", "MEADMINLEGACY.DLL", "MEADMINPOP.DLL", "MEADMINSMTP.DLL"}, SnapInNames())
        RunProgram("secret123", "MMCDEREG")
        Assert.Equal({"MEADMINLEGACY.DLL"}, SnapInNames())
        RunProgram("secret123", "MMC")
        Assert.Equal({"MEADMIN.DLL", "MEADMINPOP.DLL", "MEADMINSMTP.DLL"}, SnapInNames())
        Assert.Contains("Finished installation procedure on ", ReadLog())
    End Sub

    ' AV and ANTISPAM recreate the missing settings with their defaults and keep the ones set.
    <Fact>
    Public Sub CommandLineRestoresAntivirusAndAntispamSettings()
        TestMachine.Fresh()
        RunProgram("secret123", "AV")
        Assert.Equal(1, ProductValue("AntiVirus", "Enabled"))
        Assert.Equal("Delete", ProductValue("AntiVirus", "Infected Action"))
        Assert.Equal(1, ProductValue("AntiVirus", "Scan Inbound"))
        RunProgram("secret123", "ANTISPAM")
        Assert.Equal(8, ProductValue("AntiSpam", "Spam Threshold"))
        Assert.Equal(1, ProductValue("AntiSpam", "Enabled"))
        Assert.Equal("Move", ProductValue("AntiSpam", "Spam Action"))
        Assert.Contains("Restored SOFTWARE\CylaTia\CylaTia\AntiSpam\Greylisting Enabled = 0", ReadLog())
    End Sub

    ' GREYLIST-EXCEPTIONS keeps the list's own lines, adds this machine's addresses once
    ' (blank lines dropped, a second run adds nothing) and leaves no .BIF.
    <Fact>
    Public Sub CommandLineWritesGreylistExceptions()
        TestMachine.Fresh()
        File.WriteAllText(Config("GREYLIST-EXCEPTIONS.TAB"), "mail.example.test" & vbCrLf & vbCrLf)
        RunProgram("secret123", "GREYLIST-EXCEPTIONS")
        RunProgram("secret123", "GREYLIST-EXCEPTIONS")
        Dim lines As String() = File.ReadAllLines(Config("GREYLIST-EXCEPTIONS.TAB"))
        Dim expected As New List(Of String) From {"mail.example.test"}
        For Each address As Net.IPAddress In Net.Dns.GetHostAddresses(Environment.MachineName).Concat({Net.IPAddress.Loopback})
            If Not expected.Contains(address.ToString()) Then expected.Add(address.ToString())
        Next
        Assert.Equal(expected, lines)
        Assert.False(File.Exists(Config("GREYLIST-EXCEPTIONS.BIF")))
    End Sub

    ' GENERAL deletes the AppointmentList.* and ContactForms.* forms only; icacls is not here
    ' and its failure is caught.
    <Fact>
    Public Sub CommandLineGeneralDeletesOldForms()
        TestMachine.Fresh()
        RunProgram("secret123", "GENERAL")
        Dim forms As String = ProductPath("Bin", "NetWebMail", "Mondo", "lang", "sys", "forms")
        Assert.Equal({"Compose.xml"}, Directory.GetFiles(forms).Select(Function(f) Path.GetFileName(f)))
        Assert.DoesNotContain("Exception during installation", ReadLog())
        Assert.Contains("Finished installation procedure on ", ReadLog())
    End Sub

    ' STANDARD runs InstallCommon, then ApplyPatches.
    <Fact>
    Public Sub CommandLineStandardAppliesPatches()
        TestMachine.Fresh()
        RunProgram("secret123", "STANDARD", "/S")
        Assert.Equal(ProductPath("Data") & "\Quarantine", ProductValue("AntiVirus", "Quarantine Directory"))
        Assert.Equal(1, ProductValue("AntiSpam", "Enabled"))
        Assert.True(File.Exists(Config("POSTOFFICE.TAB")))
        Dim log As String = ReadLog()
        Assert.InRange(log.IndexOf("END INSTALLATION - COMMON"), 0, log.IndexOf("Applying patches"))
        Assert.Contains("Patches applied", log)
    End Sub

    ' REMOVE takes off the web directories on their stored sites, their SiteIds, the sites the
    ' installs made and both app pools (MEStats from the WebStats key that its install writes); a web
    ' directory whose SiteId is not stored (MEMobile here) stays, and a second REMOVE changes nothing.
    <Fact>
    Public Sub CommandLineRemoveTakesOffWebApplications()
        TestMachine.Fresh()
        For Each app As String In {"NETWEBMAIL", "NETWEBADMIN", "WEBSTATS"}
            RunProgram("secret123", app, "/S")
        Next
        RunProgram("secret123", "REMOVE")
        Dim configPath As String = CylaTia.Administration.Web.Servers.WebServerManagerFactory.ConfigurationPath()
        Dim config As String = File.ReadAllText(configPath)
        For Each name As String In {"/MEWebMail""", "/MEAdmin""", "/MEStats""", "CylaTia WebMail", "CylaTia Admin"}
            Assert.DoesNotContain(name, config)
        Next
        Assert.Contains("/MEMobile""", config)
        Assert.False(AppPoolExists("CylaTiaAppPool"))
        Assert.False(AppPoolExists("CylaTiaEASPool"))
        Assert.Null(ProductValue("Services\WebMail", "SiteId"))
        Assert.Null(ProductValue("Services\WebAdmin", "SiteId"))
        Assert.Null(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\CylaTia\Stats Enable\Services\WebStats", "SiteId", Nothing))
        Assert.Contains("No SiteId stored for MEMobile", ReadLog())
        RunProgram("secret123", "REMOVE")
        Assert.Equal(config, File.ReadAllText(configPath))
    End Sub

End Class
