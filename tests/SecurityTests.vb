Imports CylaTia.StandIns

''' <summary>
''' Accounts, rights, permissions and service logons: the main window's jobs driven
''' in-process on its default instance, the command-line jobs run as LanreFen.exe; the results are
''' read back from the security stand-in's state file, the registry and the logs.
''' </summary>
Public Class SecurityTests

    ''' <summary>The password window, matched by the end of its title.</summary>
    Private Const PasswordsTitle As String = "System Account Passwords"

    Private Shared ReadOnly Excluded As String() = {"MEMTAS", "MELCS", "MEPOPCS", "MEPTRCS", "MEPOCS", "MESMSCS", "MERADMS"}

    Private Shared Function State() As System.Xml.Linq.XElement
        Return System.Xml.Linq.XElement.Load(SecurityHost.StateFile())
    End Function

    Private Shared Function Password(ByVal account As String) As String
        Dim entry = State().Elements("account").FirstOrDefault(Function(e) e.@name = account)
        Return If(entry Is Nothing, Nothing, entry.@password)
    End Function

    Private Shared Function Members(ByVal group As String) As String()
        Return State().Elements("group").Where(Function(e) e.@name = group).Elements("member").Select(Function(e) e.@name).ToArray()
    End Function

    Private Shared Function Rights(ByVal account As String) As String()
        Return State().Elements("right").Where(Function(e) e.@account = account).Select(Function(e) e.@name).ToArray()
    End Function

    ''' <summary>
    ''' The rights of the account's allow (or deny) entry on the path itself, "" for none.
    ''' </summary>
    Private Shared Function Entry(ByVal path As String, ByVal account As String, Optional ByVal type As String = "allow") As String
        Dim e = State().Elements("file").FirstOrDefault(Function(x) x.@path = SecurityHost.FullPath(path) AndAlso x.@account = account AndAlso x.@type = type)
        Return If(e Is Nothing, "", CType(CInt(e.@rights), System.Security.AccessControl.FileSystemRights).ToString())
    End Function

    Private Shared Function KeyAccess(ByVal account As String, Optional ByVal key As String = StandInMachine.ProductKey) As String
        Dim e = State().Elements("key").FirstOrDefault(Function(x) x.@path = key AndAlso x.@account = account)
        Return If(e Is Nothing, Nothing, e.@access)
    End Function

    Private Shared Function ServiceAccounts() As Dictionary(Of String, String)
        Return State().Elements("service").ToDictionary(Function(e) e.@name, Function(e) e.@account)
    End Function

    Private Shared Function SystemFile(ByVal name As String) As String
        Return Path.Combine(Environment.GetEnvironmentVariable("SystemDir"), name)
    End Function

    Private Shared Function LockdownLog() As String
        Dim file As String = Path.Combine(ProgramFolder, "MELockdown.log")
        Return If(System.IO.File.Exists(file), System.IO.File.ReadAllText(file), "")
    End Function

    Private Shared Function FreshMachine() As String
        System.IO.File.Delete(Path.Combine(ProgramFolder, "MELockdown.log"))
        Return TestMachine.Fresh()
    End Function

    ''' <summary>
    ''' Selects the main window's entry and clicks Execute. Each window that opens meanwhile (other
    ''' than the main and wait windows) gets the next answer: the text typed into an input box, or
    ''' the caption of the button clicked; a window with no answer left is closed. Returns the
    ''' titles of the windows seen.
    ''' </summary>
    Private Shared Function Execute(ByVal main As LanreFen.frmMain, ByVal index As Integer, ByVal ParamArray answers As String()) As List(Of String)
        Dim titles As New List(Of String)
        Dim pending As New Queue(Of String)(answers)
        Dim answered As New HashSet(Of System.Windows.Forms.Form)
        Dim timer As New System.Windows.Forms.Timer() With {.Interval = 200}
        AddHandler timer.Tick,
            Sub()
                For Each f As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().ToList()
                    If f Is main OrElse TypeOf f Is LanreFen.frmWait OrElse Not f.Visible OrElse Not answered.Add(f) Then Continue For
                    titles.Add(If(f.Text.EndsWith(PasswordsTitle), PasswordsTitle, f.Text))
                    If pending.Count = 0 Then f.Close() : Continue For
                    Dim answer As String = pending.Dequeue()
                    Dim input = f.Controls.OfType(Of System.Windows.Forms.TextBox)().FirstOrDefault()
                    Dim button = f.Controls.OfType(Of System.Windows.Forms.Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = answer)
                    If input IsNot Nothing Then
                        input.Text = answer
                        f.AcceptButton.PerformClick()
                    ElseIf button IsNot Nothing Then
                        button.PerformClick()
                    Else
                        f.Close()
                    End If
                Next
            End Sub
        ' What other windows of this process throw while a dialog pumps messages is not this job's.
        Dim ignore As Threading.ThreadExceptionEventHandler = Sub(sender, e) Return
        AddHandler System.Windows.Forms.Application.ThreadException, ignore
        timer.Start()
        Try
            main.lstActions.SelectedIndex = index
            main.CmdExecute.PerformClick()
        Finally
            timer.Dispose()
            RemoveHandler System.Windows.Forms.Application.ThreadException, ignore
        End Try
        Return titles
    End Function

    Private Shared Function OpenMainWindow() As LanreFen.frmMain
        Dim main As LanreFen.frmMain = LanreFen.My.MyProject.Forms.frmMain
        main.Show()
        Return main
    End Function

    <Fact>
    Public Sub CommonInstallationFromMainWindow()
        FreshMachine()
        Dim main = OpenMainWindow()
        Try
            Dim titles = Execute(main, 0, "password1", "No", "OK")
            Assert.Equal({PasswordsTitle, "Reset Post Office Permissions", "Operation Status"}, titles.ToArray())
        Finally
            main.Dispose()
        End Try

        Assert.Equal("password1", Password("IME_USER"))
        Assert.Equal("password1", Password("IME_ADMIN"))
        Assert.Equal("password1", ProductValue("Security", "Proxy Password"))
        Assert.Equal({"IME_USER", "IME_ADMIN"}, Members("Users"))
        Assert.Contains("SeBatchLogonRight", Rights("IME_USER"))
        Assert.Contains("SeServiceLogonRight", Rights("IME_ADMIN"))
        For Each folder As String In {"Queues", "Logging", "Config", "BadMail", "Spam"}
            Assert.Equal("FullControl", Entry(ProductPath("Data", folder), "IME_ADMIN"))
        Next
        ' frmSetPerms' "No" leaves the post offices alone.
        Assert.Equal("", Entry(ProductPath("Data", "Postoffices"), "IME_ADMIN"))
        Dim log As String = ReadLog()
        Assert.Contains("BEGIN INSTALLATION - COMMON", log)
        Assert.Contains("END INSTALLATION - COMMON", log)
    End Sub

    <Fact>
    Public Sub ShortOrEmptyPasswordChangesNothing()
        FreshMachine()
        Dim main = OpenMainWindow()
        Try
            Assert.Equal({PasswordsTitle, "Error"}, Execute(main, 0, "pass123", "OK").ToArray())
            Assert.Equal({PasswordsTitle}, Execute(main, 0, "").ToArray())
        Finally
            main.Dispose()
        End Try
        Assert.Empty(State().Elements("account"))
        Assert.Null(ProductValue("Security", "Proxy Password"))
        Assert.DoesNotContain("BEGIN INSTALLATION - COMMON", ReadLog())
    End Sub

    <Fact>
    Public Sub StandardFromCommandLine()
        FreshMachine()
        RunProgram("password2", "STANDARD", "/S")
        Assert.Equal("password2", Password("IME_USER"))
        Assert.Equal("password2", Password("IME_ADMIN"))
        Assert.Equal({"IME_USER", "IME_ADMIN"}, Members("Users"))
        ' Without access on the post offices a silent run resets their permissions.
        For Each folder As String In {"Postoffices", "Queues", "Logging", "Config", "BadMail", "Spam"}
            Assert.Equal("FullControl", Entry(ProductPath("Data", folder), "IME_ADMIN"))
        Next
        Dim log As String = ReadLog()
        Assert.Contains("BEGIN INSTALLATION - COMMON", log)
        Assert.Contains("END INSTALLATION - COMMON", log)

        ' On a server without IIS a step throws: the rest is skipped and the exception logged.
        System.IO.File.Delete(CylaTia.Administration.Web.Servers.WebServerManagerFactory.ConfigurationPath())
        RunProgram("password2", "STANDARD", "/S")
        Assert.Contains("Exception during common installation", ReadLog())
    End Sub

    <Fact>
    Public Sub StrictSecurityPolicyFromMainWindow()
        FreshMachine()
        Dim main = OpenMainWindow()
        Try
            ' Declining the question changes nothing.
            Assert.Single(Execute(main, 5, "No"))
            Assert.Null(Password("IME_SYSTEM"))
            Assert.All(ServiceAccounts().Where(Function(s) s.Key.StartsWith("ME")), Sub(s) Assert.Equal("LOCALSYSTEM", s.Value))

            Assert.Equal(3, Execute(main, 5, "Yes", "syspass12", "OK").Count)
            Assert.Equal("syspass12", Password("IME_SYSTEM"))
            Assert.Equal({"IME_ADMIN", "IME_SYSTEM"}, Members("IME_STORE_GROUP"))
            Assert.Contains("SeServiceLogonRight", Rights("IME_SYSTEM"))
            Assert.Equal("full", KeyAccess("IME_SYSTEM"))
            Assert.Equal("FullControl", Entry(ProductPath("Data", "Queues"), "IME_SYSTEM"))
            Assert.Equal("FullControl", Entry(ProductPath("Data", "Postoffices"), "IME_STORE_GROUP"))
            Assert.Equal("FullControl", Entry(SystemFile("cmd.exe"), "IME_SYSTEM", "deny"))
            For Each service In ServiceAccounts().Where(Function(s) s.Key.StartsWith("ME"))
                Assert.Equal(If(Excluded.Contains(service.Key), "LOCALSYSTEM", "IME_SYSTEM"), service.Value)
            Next
            Assert.Equal("LOCALSYSTEM", ServiceAccounts()("W3SVC"))
            Assert.Equal("Hard", ProductValue("Security", "Service Policy"))
            Assert.Equal("10. Remove Strict Server Security Policy", main.lstActions.Items(5))

            Execute(main, 5, "OK")
            Assert.All(ServiceAccounts().Where(Function(s) s.Key.StartsWith("ME")), Sub(s) Assert.Equal("LOCALSYSTEM", s.Value))
            Assert.Equal("", ProductValue("Security", "Service Policy"))
            Assert.StartsWith("11. Apply Strict Server Security Policy", main.lstActions.Items(5))
        Finally
            main.Dispose()
        End Try
        Assert.Contains("END INSTALLATION - LOCKDOWN", LockdownLog())
    End Sub

    <Fact>
    Public Sub RegistryPermissionsFromMainWindow()
        FreshMachine()
        Dim main = OpenMainWindow()
        Try
            Assert.Empty(Execute(main, 6))
        Finally
            main.Dispose()
        End Try
        Assert.Equal("full", KeyAccess("IME_ADMIN"))
        Assert.Equal("read", KeyAccess("IME_USER"))
        Assert.Equal("full", KeyAccess("IME_SYSTEM"))
    End Sub

    <Fact>
    Public Sub HardenFromCommandLineAndUndo()
        FreshMachine()
        RunProgram("syspass12", "HARDEN", "IME_SYSTEM")
        Assert.Equal("syspass12", Password("IME_SYSTEM"))
        Assert.Equal("IME_SYSTEM", ServiceAccounts()("MESMTPCS"))
        Assert.Equal("LOCALSYSTEM", ServiceAccounts()("MEMTAS"))
        Assert.Equal("Hard", ProductValue("Security", "Service Policy"))

        ' (This process keeps the registry key it read: the cleared policy is read in the main
        ' window's test.)
        RunProgram("syspass12", "HARDEN", "LOCALSYSTEM")
        Assert.Equal("LOCALSYSTEM", ServiceAccounts()("MESMTPCS"))
        Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(LockdownLog(), "END INSTALLATION - LOCKDOWN").Count)
    End Sub

    ''' <summary>
    ''' HARDEN on a server not yet Hard applies the deny list and the system read grants; once it is
    ''' Hard, HARDEN leaves them out and HARDEN-FORCE applies them, for the account it names. The
    ''' forced run finds that account existing (2224) and gives it and the services the new password.
    ''' </summary>
    <Fact>
    Public Sub HardenForceAddsDenyListAndRenewsExistingAccount()
        FreshMachine()
        RunProgram("syspass12", "HARDEN", "IME_SYSTEM")
        Assert.Equal("FullControl", Entry(SystemFile("cmd.exe"), "IME_SYSTEM", "deny"))
        Assert.Equal("ReadAndExecute", Entry(SystemFile("ACTIVEDS.DLL"), "IME_SYSTEM"))
        Assert.Equal("read", KeyAccess("IME_SYSTEM", "SOFTWARE\Classes"))

        RunProgram("syspass12", "HARDEN", "IME_GUARD")
        Assert.Equal("", Entry(SystemFile("cmd.exe"), "IME_GUARD", "deny"))
        Assert.Equal("", Entry(SystemFile("ACTIVEDS.DLL"), "IME_GUARD"))

        RunProgram("syspass34", "HARDEN-FORCE", "IME_GUARD")
        Assert.Equal("FullControl", Entry(SystemFile("cmd.exe"), "IME_GUARD", "deny"))
        Assert.Equal("ReadAndExecute", Entry(SystemFile("ACTIVEDS.DLL"), "IME_GUARD"))
        Assert.Equal("read", KeyAccess("IME_GUARD", "SOFTWARE\Classes"))
        Assert.Equal("syspass34", Password("IME_GUARD"))
        Assert.Equal("syspass34", State().Elements("service").First(Function(e) e.@name = "MESMTPCS").@password)
        Assert.Equal({"IME_ADMIN", "IME_SYSTEM", "IME_GUARD"}, Members("IME_STORE_GROUP"))
        ' A grant on a path that does not exist is logged and skipped.
        Assert.Contains(Environment.GetEnvironmentVariable("SystemDir") & "\ICMP.dll does not exist", LockdownLog())
        Assert.Equal("", Entry(SystemFile("ICMP.dll"), "IME_GUARD"))
    End Sub

    ''' <summary>
    ''' Access the store group inherits from the data folder counts: HARDEN adds no grant of its own
    ''' on the post offices. A missing BadMail folder is logged and skipped, the rest goes on.
    ''' </summary>
    <Fact>
    Public Sub InheritedAccessAndMissingFolder()
        FreshMachine()
        GrantOwnerAccess(ProductPath("Data"), "IME_STORE_GROUP", False, False, True, True)
        Directory.Delete(ProductPath("Data", "BadMail"))
        RunProgram("syspass12", "HARDEN", "IME_SYSTEM")
        Assert.Equal("", Entry(ProductPath("Data", "Postoffices"), "IME_STORE_GROUP"))
        Assert.Contains(ProductPath("Data", "BadMail") & " does not exist", LockdownLog())
        Assert.Equal("ReadAndExecute", Entry(ProductPath("Bin"), "IME_SYSTEM"))
        Assert.Equal("IME_SYSTEM", ServiceAccounts()("MESMTPCS"))
    End Sub

End Class
