Imports System.Windows.Forms
Imports CylaTia.Administration.Web.Servers

''' <summary>
''' The web jobs on the IIS stand-in (applicationHost.config), the host headers dialogs,
''' and the rules they rest on.
''' </summary>
Public Class WebTests

    ''' <summary>
    ''' This is the first argument of every command-line run here and the text typed into the
    ''' password window.
    ''' </summary>
    Private Const Pw As String = "secret123"

    ''' <summary>
    ''' Every call builds a new manager, and callers dispose it with Using. Each read therefore
    ''' starts from a new instance instead of one kept across the program's runs.
    ''' </summary>
    Private Function Manager() As IWebServerManager
        Return New WebServerManagerFactory().InstantiateManager()
    End Function

    ''' <summary>The web directory at the path of the site, read back from the state file.</summary>
    Private Function WebDir(ByVal site As String, ByVal path As String) As IApplication
        Using m As IWebServerManager = Manager()
            ' A missing site gives Nothing instead of an exception, so Assert.Null can check
            ' removals. A path not found on the site also gives Nothing. Paths are compared
            ' exactly, with the leading slash, e.g. "/MEWebMail", and a site's root is "/".
            If Not m.Sites.ContainsKey(site) Then Return Nothing
            Return m.Sites(site).Applications.FirstOrDefault(Function(a) a.Path = path)
        End Using
    End Function

    Private Function Pool(ByVal name As String) As IApplicationPool
        Using m As IWebServerManager = Manager()
            ' A missing pool gives Nothing.
            Return If(m.ApplicationPools.ContainsKey(name), m.ApplicationPools(name), Nothing)
        End Using
    End Function

    ''' <summary>The user the app pool runs as, read from applicationHost.config.</summary>
    Private Function PoolIdentity(ByVal name As String) As String
        ' The identity is read straight from the XML. Single throws when the name matches no pool
        ' or more than one, so a missing pool fails the test here.
        Dim config As XDocument = XDocument.Load(WebServerManagerFactory.ConfigurationPath())
        Return config.Descendants("applicationPools").Elements("add").Single(Function(p) p.@name = name).Element("processModel").@userName
    End Function

    Private Function Hosts(ByVal site As String) As List(Of String)
        Using m As IWebServerManager = Manager()
            Return m.Sites(site).Bindings.Select(Function(b) b.Host & ":" & b.EndPoint.Port).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Runs the action while a timer answers the window opened last (not the main or wait window) with the
    ''' next step whose test fits it; windows no step fits once the steps are done are closed.
    ''' Returns the titles of the windows answered, in order.
    ''' </summary>
    Private Function WithDialogs(ByVal action As Action, ParamArray steps As Tuple(Of Func(Of Form, Boolean), Action(Of Form))()) As List(Of String)
        ' This collects the titles of answered windows and of windows closed unanswered, in the
        ' order it met them.
        Dim answered As New List(Of String)
        ' Only the head of the queue is ever tested, so steps match windows strictly in the order
        ' given.
        Dim queue As New Queue(Of Tuple(Of Func(Of Form, Boolean), Action(Of Form)))(steps)
        ' After 60 seconds any window the head step does not fit is closed, so an unexpected
        ' dialog cannot hold the run open forever.
        Dim clock As Stopwatch = Stopwatch.StartNew()
        ' Visible dialogs are kept in the order first seen. The last one is taken as the window in
        ' front, which for modal dialogs is the one taking input.
        Dim seen As New List(Of Form)
        ' A Windows Forms timer ticks on this UI thread, so it fires while the action runs only
        ' because the dialogs' modal loops pump messages.
        Using t As New Timer
            t.Interval = 150
            AddHandler t.Tick, Sub()
                                   ' Closed or hidden forms are dropped first. Once a dialog goes,
                                   ' the one beneath it becomes the last again, e.g. the host
                                   ' headers list after its edit window closes.
                                   seen.RemoveAll(Function(f) Not f.Visible)
                                   ' ToList materializes the new forms before AddRange, so seen is
                                   ' not read by the query while it is being changed.
                                   seen.AddRange(Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible AndAlso Not seen.Contains(f) AndAlso Not TypeOf f Is LanreFen.frmMain AndAlso Not TypeOf f Is LanreFen.frmWait).ToList())
                                   Dim top As Form = seen.LastOrDefault()
                                   If top Is Nothing Then Exit Sub
                                   ' A step fires only when the head step's test accepts the front
                                   ' window. Otherwise the window waits for the branch below.
                                   If queue.Count > 0 AndAlso queue.Peek().Item1.Invoke(top) Then
                                       answered.Add(top.Text)
                                       ' Answered after the tick, so the timer goes on ticking in the dialogs it opens.
                                       Dim answer As Action(Of Form) = queue.Dequeue().Item2
                                       ' The step leaves the queue before its answer runs, so the
                                       ' next tick tests the following step.
                                       top.BeginInvoke(Sub() answer(top))
                                   ElseIf queue.Count = 0 OrElse clock.Elapsed.TotalSeconds > 60 Then
                                       answered.Add(top.Text)
                                       top.Close()
                                   End If
                               End Sub
            t.Start()
            ' The action runs on this thread and returns only after the dialogs it opened have
            ' closed.
            action()
            t.Stop()
        End Using
        Return answered
    End Function

    ''' <summary>
    ''' Step is a Visual Basic keyword, hence the brackets. The pair is the test tried on a window
    ''' and the answer run on it.
    ''' </summary>
    Private Function [Step](ByVal test As Func(Of Form, Boolean), ByVal answer As Action(Of Form)) As Tuple(Of Func(Of Form, Boolean), Action(Of Form))
        Return Tuple.Create(test, answer)
    End Function

    Private Function Titled(ByVal title As String) As Func(Of Form, Boolean)
        ' The title must match exactly, case included.
        Return Function(f) f.Text = title
    End Function

    Private Function Controls(ByVal parent As Control) As IEnumerable(Of Control)
        ' The search is depth-first, with each control followed by its own descendants, so
        ' controls inside panels or group boxes are found too.
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Controls(c)))
    End Function

    ''' <summary>Types the text into an input box and presses its OK button.</summary>
    Private Function Answer(ByVal text As String) As Action(Of Form)
        Return Sub(f)
                   ' This uses the first text box anywhere in the window. The OK button is matched
                   ' with "&" removed, so a caption with a mnemonic such as "&OK" still matches;
                   ' First throws when there is none.
                   Controls(f).OfType(Of TextBox).First().Text = text
                   Controls(f).OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
               End Sub
    End Function

    Private Function Ok() As Action(Of Form)
        Return Sub(f)
                   ' This clicks whichever button comes first in the depth-first order, which is
                   ' the only button in a one-button message window. A window with no button is
                   ' closed.
                   Dim button As Button = Controls(f).OfType(Of Button).FirstOrDefault()
                   If button Is Nothing Then f.Close() Else button.PerformClick()
               End Sub
    End Function

    ''' <summary>Opens the main window and runs the list entry with Execute.</summary>
    Private Function MainWindow(ByVal index As Integer, ParamArray steps As Tuple(Of Func(Of Form, Boolean), Action(Of Form))()) As List(Of String)
        ' A new main window is made per call and disposed after it. Show runs inside the action,
        ' so the timer already ticks when loading opens any window, and DoEvents lets loading
        ' finish before the selection.
        Using f As New LanreFen.frmMain
            Return WithDialogs(Sub()
                                   f.Show()
                                   Application.DoEvents()
                                   f.lstActions.SelectedIndex = index
                                   f.CmdExecute.PerformClick()
                               End Sub, steps)
        End Using
    End Function

    Private Sub PressKey(ByVal f As Form, ByVal key As Keys)
        ' ProcessDialogKey is protected, so it is invoked through reflection. The key is handled
        ' as a real key press would be, without needing keyboard focus.
        GetType(Form).GetMethod("ProcessDialogKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {key})
    End Sub

    Private Function HostHeaderDialog() As Func(Of Form, Boolean)
        ' This matches on the form type, not the title, so the check holds whatever title the
        ' window shows.
        Return Function(f) TypeOf f Is LanreFen.frmIISHostHeader
    End Function

    Private Function HostHeadersDialog() As Func(Of Form, Boolean)
        Return Function(f) TypeOf f Is LanreFen.frmIISHostHeaders
    End Function

    ' "2. Web application reconfigure".
    <Fact>
    Public Sub MainWindowReconfiguresWebApplications()
        TestMachine.Fresh()
        ' The steps must meet their windows in this order: password, an error answered with its
        ' button, the two web-root choices, each followed by its host headers list closed
        ' unanswered, and the closing message.
        Dim answered As List(Of String) = MainWindow(1,
            [Step](Function(f) f.Text.EndsWith("System Account Passwords"), Answer(Pw)),
            [Step](Titled("Error"), Ok()),
            [Step](Titled("Select WebMail Web Root"), Sub(f) DirectCast(f, LanreFen.frmSelectWeb).CmdOK.PerformClick()),
            [Step](HostHeadersDialog(), Sub(f) f.Close()),
            [Step](Titled("Select Web Admininistration Web Root"), Sub(f) DirectCast(f, LanreFen.frmSelectWeb).CmdOK.PerformClick()),
            [Step](HostHeadersDialog(), Sub(f) f.Close()),
            [Step](Titled("Operation Complete"), Ok()))
        ' The last title being the closing message shows the job ran to its end and was not cut
        ' short by a closed window.
        Assert.Equal("Operation Complete", answered.Last())
        For Each name As String In {"CylaTiaAppPool", "CylaTiaEASPool"}
            Assert.Equal("IME_ADMIN", PoolIdentity(name))
        Next
        For Each appPath As String In {"/MEWebMail", "/MEAdmin", "/MEMobile"}
            Dim app As IApplication = WebDir("Default Web Site", appPath)
            Assert.Equal("CylaTiaAppPool", app.ApplicationPool)
            Assert.Equal("IME_USER", app.AnonymousUserName)
            Assert.Equal("v4.0.30319", app.FrameworkVersion)
        Next
        Assert.Contains("default.aspx", WebDir("Default Web Site", "/MEAdmin").DefaultDocuments)
        Assert.True(WebDir("Default Web Site", "/MEWebMail").AllowSessionState)
        Assert.True(WebDir("Default Web Site", "/MEMobile").AllowSessionState)
        Assert.Equal("IME_USER", WebDir("CylaTia Protocols", "/").AnonymousUserName)
        ' The SiteId is stored as the string "1", not a number.
        Assert.Equal("1", ProductValue("Services\WebMail", "SiteId"))
        Assert.Equal("1", ProductValue("Services\WebAdmin", "SiteId"))
    End Sub

    ' "13. Set .NET Framework version": Cancel changes nothing, Apply sets the chosen version.
    <Fact>
    Public Sub MainWindowSetsFrameworkVersion()
        TestMachine.Fresh()
        ' Two directories are created on site 1 so the job has directories to set.
        CreateWebDirectory("1", "MEWebMail", ProductPath("Bin", "NetWebMail"), True, "CylaTiaAppPool")
        CreateWebDirectory("1", "MEAdmin", ProductPath("Bin", "NetWebAdmin"), True, "CylaTiaAppPool")
        Dim listed As New List(Of String)
        ' Cancel leaves the version empty, as the check on the next line shows.
        MainWindow(7, [Step](Titled("ASP.NET Configuration Details"), Sub(f) DirectCast(f, LanreFen.frmASPNETDetails).cmdCancel.PerformClick()))
        Assert.Equal("", WebDir("Default Web Site", "/MEAdmin").FrameworkVersion)
        Dim answered As List(Of String) = MainWindow(7,
            [Step](Titled("ASP.NET Configuration Details"), Sub(f)
                                                                 Dim details As LanreFen.frmASPNETDetails = DirectCast(f, LanreFen.frmASPNETDetails)
                                                                 ' The list is copied before selecting, and
                                                                 ' SelectedItem must be one of these strings exactly.
                                                                 listed.AddRange(details.lstVersions.Items.Cast(Of String))
                                                                 details.lstVersions.SelectedItem = "v2.0.50727 32-Bit"
                                                                 details.cmdApply.PerformClick()
                                                             End Sub),
            [Step](Titled("Operation Status"), Ok()))
        ' Sorting descending puts "v4…" before "v2…", so the check ignores the order the window
        ' listed them in.
        Assert.Equal({"v4.0.30319 32-Bit", "v2.0.50727 32-Bit"}, listed.OrderByDescending(Function(s) s))
        Assert.Equal("Operation Status", answered.Last())
        ' MEMobile and the second site's root were not created by this test, so the job also
        ' reaches directories the fresh machine already has.
        For Each app As IApplication In {WebDir("Default Web Site", "/MEWebMail"), WebDir("Default Web Site", "/MEAdmin"), WebDir("Default Web Site", "/MEMobile"), WebDir("CylaTia Protocols", "/")}
            Assert.Equal("v2.0.50727", app.FrameworkVersion)
        Next
        Assert.Equal("IME_ADMIN", PoolIdentity("CylaTiaEASPool"))

        ' With no framework found the list is empty, and Apply changes nothing.
        Directory.Delete(Path.Combine(Environment.GetEnvironmentVariable("Windir"), "Microsoft.NET"), True)
        ' With the framework folder gone, Apply opens no further window. The only answered title
        ' is the details window, and the version set earlier stays.
        answered = MainWindow(7, [Step](Titled("ASP.NET Configuration Details"), Sub(f) DirectCast(f, LanreFen.frmASPNETDetails).cmdApply.PerformClick()))
        Assert.Equal({"ASP.NET Configuration Details"}, answered)
        Assert.Equal("v2.0.50727", WebDir("CylaTia Protocols", "/").FrameworkVersion)
    End Sub

    ' The web jobs with /S: the default site, no dialog; the SiteId is the default site's.
    <Fact>
    Public Sub SilentWebInstallsUseTheDefaultSite()
        TestMachine.Fresh()
        For Each app As String In {"WEBMAIL", "WEBADMIN", "NETMOBILE", "WEBSTATS"}
            RunProgram(Pw, app, "/S")
        Next
        Dim log As String = ReadLog()
        For Each app As String In {"WEBMAIL", "WEBADMIN", "MOBILE", "WEBSTATS"}
            Assert.Contains("END INSTALLATION - " & app, log)
        Next
        Assert.Equal("CylaTiaAppPool", WebDir("Default Web Site", "/MEWebMail").ApplicationPool)
        Assert.Equal("IME_USER", WebDir("Default Web Site", "/MEAdmin").AnonymousUserName)
        Assert.True(WebDir("Default Web Site", "/MEMobile").AllowSessionState)
        ' The stats directory is a plain virtual directory, not an application, but it still gets
        ' a default document.
        Assert.False(WebDir("Default Web Site", "/MEStats").IsApplication)
        Assert.Contains("default.aspx", WebDir("Default Web Site", "/MEStats").DefaultDocuments)
        Assert.Equal("1", ProductValue("Services\WebMail", "SiteId"))
        Assert.Equal("1", ProductValue("Services\WebAdmin", "SiteId"))
        Assert.Equal({"webmail:80"}, Hosts("CylaTia WebMail"))
        Assert.Equal("IME_USER", WebDir("CylaTia Admin", "/").AnonymousUserName)
    End Sub

    ' Without /S (NETWEBMAIL): Escape in the site dialog cancels; then it picks site 2, then the
    ' host headers dialog.
    <Fact>
    Public Sub InteractiveWebMailInstallAsksForTheSite()
        TestMachine.Fresh()
        ' Escape in the site dialog cancels the install, so neither the directory nor a SiteId is
        ' written.
        WithDialogs(Sub() LanreFen.modInstall.SelectAndInstallWebMail("", False, Pw, False, 1, False, True, ""),
            [Step](Titled("Select WebMail Web Root"), Sub(f) PressKey(f, Keys.Escape)))
        Assert.Null(WebDir("Default Web Site", "/MEWebMail"))
        Assert.Null(ProductValue("Services\WebMail", "SiteId"))

        Dim sites As New List(Of String)
        Dim answered As List(Of String) = WithDialogs(
            Sub() LanreFen.modInstall.SelectAndInstallWebMail("", False, Pw, False, 1, False, True, ""),
            [Step](Titled("Select WebMail Web Root"), Sub(f)
                                                          Dim selectWeb As LanreFen.frmSelectWeb = DirectCast(f, LanreFen.frmSelectWeb)
                                                          sites.AddRange(selectWeb.lstWebServers.Items.Cast(Of String))
                                                          ' Index 1 picks the second entry. The entries read
                                                          ' "(id) name", so this is site 2.
                                                          selectWeb.lstWebServers.SelectedIndex = 1
                                                          selectWeb.CmdOK.PerformClick()
                                                      End Sub),
            [Step](HostHeadersDialog(), Sub(f) f.Close()))
        Assert.Equal({"(1) Default Web Site", "(2) CylaTia Protocols"}, sites)
        Assert.Equal("WebMail-IIS Host Headers", answered.Last())
        Assert.Equal("CylaTiaAppPool", WebDir("CylaTia Protocols", "/MEWebMail").ApplicationPool)
        Assert.Null(WebDir("Default Web Site", "/MEWebMail"))
        ' The chosen site's id is stored as a string, while "Virtual Directory" is stored as the
        ' number 1.
        Assert.Equal("2", ProductValue("Services\WebMail", "SiteId"))
        Assert.Equal(1, ProductValue("Services\WebMail", "Virtual Directory"))
    End Sub

    ''' <summary>Double-clicks the second host header and changes it to mail2.example.test:8081 on
    ''' the loopback address in the edit dialog that opens.</summary>
    Private Sub EditHostHeader()
        WithDialogs(Sub() EnsureWebSiteExists("MEWebMail", Pw, True),
            [Step](HostHeadersDialog(), Sub(f)
                                            Dim headers As LanreFen.frmIISHostHeaders = DirectCast(f, LanreFen.frmIISHostHeaders)
                                            ' No mouse is used: the focused item is set, and the
                                            ' double-click is raised through the protected
                                            ' OnDoubleClick. Index 1 is the second header, the one
                                            ' added in the test.
                                            headers.lvHosts.FocusedItem = headers.lvHosts.Items(1)
                                            GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(headers.lvHosts, {EventArgs.Empty})
                                        End Sub),
            [Step](HostHeaderDialog(), Sub(f)
                                           Dim edit As LanreFen.frmIISHostHeader = DirectCast(f, LanreFen.frmIISHostHeader)
                                           edit.TxtHostName.Text = "mail2.example.test"
                                           edit.txtPort.Text = "8081"
                                           edit.cboIPAddress.Text = Net.IPAddress.Loopback.ToString()
                                           edit.CmdOK.PerformClick()
                                       End Sub),
            [Step](HostHeadersDialog(), Sub(f) f.Close()))
    End Sub

    ' The host headers dialogs: add (Escape cancels, a port that is not a number is refused), edit, remove.
    <Fact>
    Public Sub HostHeadersAreAddedEditedAndRemoved()
        TestMachine.Fresh()
        Dim listed As New List(Of String)
        Dim answered As List(Of String) = WithDialogs(
            Sub() EnsureWebSiteExists("MEWebMail", Pw, True),
            [Step](HostHeadersDialog(), Sub(f) DirectCast(f, LanreFen.frmIISHostHeaders).CmdAdd.PerformClick()),
            [Step](HostHeaderDialog(), Sub(f)
                                           DirectCast(f, LanreFen.frmIISHostHeader).TxtHostName.Text = "escaped.example.test"
                                           PressKey(f, Keys.Escape)
                                       End Sub),
            [Step](HostHeadersDialog(), Sub(f) DirectCast(f, LanreFen.frmIISHostHeaders).CmdAdd.PerformClick()),
            [Step](HostHeaderDialog(), Sub(f)
                                           Dim dialog As LanreFen.frmIISHostHeader = DirectCast(f, LanreFen.frmIISHostHeader)
                                           listed.Add(dialog.cboIPAddress.Text)
                                           dialog.TxtHostName.Text = "mail.example.test"
                                           dialog.txtPort.Text = "eighty"
                                           dialog.CmdOK.PerformClick()
                                       End Sub),
            [Step](Titled("Error"), Ok()),
            [Step](HostHeaderDialog(), Sub(f)
                                           DirectCast(f, LanreFen.frmIISHostHeader).txtPort.Text = "8080"
                                           DirectCast(f, LanreFen.frmIISHostHeader).CmdOK.PerformClick()
                                       End Sub),
            [Step](HostHeadersDialog(), Sub(f)
                                            For Each item As ListViewItem In DirectCast(f, LanreFen.frmIISHostHeaders).lvHosts.Items
                                                ' Each row is recorded as "host|address|port".
                                                listed.Add(item.Text & "|" & item.SubItems(1).Text & "|" & item.SubItems(2).Text)
                                            Next
                                            f.Close()
                                        End Sub))
        Assert.Equal({"WebMail-IIS Host Headers", "IIS Host Header", "WebMail-IIS Host Headers", "IIS Host Header", "Error", "IIS Host Header", "WebMail-IIS Host Headers"}, answered)
        Assert.Equal({"(All Unassigned)", "webmail|(All Unassigned)|80", "mail.example.test|(All Unassigned)|8080"}, listed)
        Assert.Equal({"webmail:80", "mail.example.test:8080"}, Hosts("CylaTia WebMail"))

        EditHostHeader()
        Assert.Equal({"webmail:80", "mail2.example.test:8081"}, Hosts("CylaTia WebMail"))
        Using m As IWebServerManager = Manager()
            ' The address is not part of Hosts, so it is checked here through IPAddress equality.
            Assert.Equal(Net.IPAddress.Loopback, m.Sites("CylaTia WebMail").Bindings.Last().EndPoint.Address)
        End Using

        WithDialogs(Sub() EnsureWebSiteExists("MEWebMail", Pw, True),
            [Step](HostHeadersDialog(), Sub(f)
                                            Dim headers As LanreFen.frmIISHostHeaders = DirectCast(f, LanreFen.frmIISHostHeaders)
                                            headers.lvHosts.FocusedItem = headers.lvHosts.Items(1)
                                            ' Removal goes through the edit window, which is
                                            ' confirmed with OK at the next step.
                                            headers.cmdRemove.PerformClick()
                                        End Sub),
            [Step](HostHeaderDialog(), Sub(f) DirectCast(f, LanreFen.frmIISHostHeader).CmdOK.PerformClick()),
            [Step](HostHeadersDialog(), Sub(f) f.Close()))
        Assert.Equal({"webmail:80"}, Hosts("CylaTia WebMail"))
    End Sub

    ' WEBMAIL /U with no SiteId falls back to the default site; WEBADMIN /U uses its SiteId.
    <Fact>
    Public Sub UninstallRemovesWebDirectoryAndSiteId()
        TestMachine.Fresh()
        CreateWebDirectory("1", "MEWebMail", ProductPath("Bin", "NetWebMail"), True, "CylaTiaAppPool")
        CreateWebDirectory("2", "MEAdmin", ProductPath("Bin", "NetWebAdmin"), True, "CylaTiaAppPool")
        ' Only the admin directory gets a stored SiteId, so the two /U runs take different paths
        ' to their site.
        SetRegistryString(StandInMachine.ProductKey & "\Services\WebAdmin", "SiteId", "2", REG_SZ)
        RunProgram(Pw, "WEBMAIL", "/U")
        RunProgram(Pw, "WEBADMIN", "/U")
        Assert.Null(WebDir("Default Web Site", "/MEWebMail"))
        Assert.Null(WebDir("CylaTia Protocols", "/MEAdmin"))
        Assert.Null(ProductValue("Services\WebAdmin", "SiteId"))
        Assert.Contains("Removed web directory MEAdmin from web site 2", ReadLog())
    End Sub

    ' x /AUTO /S over the seeded list.
    <Fact>
    Public Sub AutoInstallsTheListedWebApplications()
        TestMachine.Fresh()
        RunProgram(Pw, "x", "/AUTO", "/S")
        Assert.Equal("CylaTiaAppPool", WebDir("Default Web Site", "/MEWebMail").ApplicationPool)
        Assert.Equal("CylaTiaAppPool", WebDir("Default Web Site", "/MEAdmin").ApplicationPool)
        Assert.Equal("IME_ADMIN", PoolIdentity("CylaTiaEASPool"))
        Assert.Contains("END INSTALLATION - PROTOCOL", ReadLog())
    End Sub

    ' ASPNET registers the framework with IIS, after which CHECKENV finds ASP.NET available.
    <Fact>
    Public Sub AspNetSetsUpTheFrameworkAndCheckEnvFindsIt()
        TestMachine.Fresh()
        CheckISAPIAccess(False)
        Assert.False(ASPXIsAvailable())
        RunProgram(Pw, "ASPNET")
        Assert.True(ASPXIsAvailable())
        Assert.Equal("v4.0", Pool("CylaTiaAppPool").ManagedRuntimeVersion)
        Assert.Equal("IME_ADMIN", PoolIdentity("CylaTiaAppPool"))
        Assert.Contains("targetFramework=""4.0""", File.ReadAllText(ProductPath("Bin", "NetWebAdmin", "web.config")))
        Assert.Equal(0, RunProgram(Pw, "CHECKENV"))
        ' The log shows the first argument as the literal "[Password]", not the password itself.
        Assert.Contains("[Password] CHECKENV" & vbCrLf, ReadLog())
    End Sub

    ' SETVDIRS points the directories at their folders; SETNETVERSION sets the given version.
    <Fact>
    Public Sub SetVDirsAndSetNetVersion()
        TestMachine.Fresh()
        ' "/elsewhere" is a wrong path on purpose, so SETVDIRS visibly rewrites it.
        CreateWebDirectory("1", "MEWebMail", "/elsewhere", True, "CylaTiaAppPool")
        CreateWebDirectory("2", "MEAdmin", "/elsewhere", True, "CylaTiaAppPool")
        RunProgram(Pw, "SETVDIRS")
        Assert.Equal(GetApplicationDirectory("NetWebMail"), WebDir("Default Web Site", "/MEWebMail").PhysicalPath)
        Assert.Equal(GetApplicationDirectory("NetWebAdmin"), WebDir("CylaTia Protocols", "/MEAdmin").PhysicalPath)
        ' The version takes the place of the password as the first argument.
        RunProgram("v2.0.50727", "SETNETVERSION")
        Assert.Equal("v2.0.50727", WebDir("Default Web Site", "/MEWebMail").FrameworkVersion)
        Assert.Equal("v2.0.50727", WebDir("CylaTia Protocols", "/MEAdmin").FrameworkVersion)
    End Sub

    ' STOP and START the two app pools.
    <Fact>
    Public Sub StopAndStartTheAppPools()
        TestMachine.Fresh()
        CreateNewAppPool("CylaTiaAppPool", "IME_ADMIN", Pw, "")
        CreateNewAppPool("CylaTiaEASPool", "IME_ADMIN", Pw, "")
        RunProgram(Pw, "STOP")
        Assert.Equal("Stopped", Pool("CylaTiaAppPool").State)
        Assert.Equal("Stopped", Pool("CylaTiaEASPool").State)
        ' Only the two product pools are stopped; the default pool keeps running.
        Assert.Equal("Started", Pool("DefaultAppPool").State)
        RunProgram(Pw, "START")
        Assert.Equal("Started", Pool("CylaTiaAppPool").State)
        Assert.Equal("Started", Pool("CylaTiaEASPool").State)
    End Sub

    <Fact>
    Public Sub IPAddressDisplayAndDataValues()
        Assert.Equal("(All Unassigned)", GetIPAddressDisplayValue(""))
        Assert.Equal("(All Unassigned)", GetIPAddressDisplayValue("0.0.0.0"))
        Assert.Equal("", GetIPAddressDataValue("(All Unassigned)"))
        Dim address As String = Net.IPAddress.Loopback.ToString()
        Assert.Equal(address, GetIPAddressDisplayValue(address))
        Assert.Equal(address, GetIPAddressDataValue(address))
    End Sub

    <Fact>
    Public Sub MajorVersionsMatch()
        ' Only the major number counts, and the "v" is matched regardless of case: 4 against 4 is
        ' true, 2 against 4 is false. "" against a version is false, while Nothing against "" is
        ' true.
        Assert.True(LanreFen.modInstall.ASPNetMajorVersionsMatch("v4.0.30319", "V4.5"))
        Assert.False(LanreFen.modInstall.ASPNetMajorVersionsMatch("v2.0.50727", "v4.0.30319"))
        Assert.False(LanreFen.modInstall.ASPNetMajorVersionsMatch("", "v4.0.30319"))
        Assert.True(LanreFen.modInstall.ASPNetMajorVersionsMatch(Nothing, ""))
    End Sub

    ' The proxy account goes on "autodiscover" and "autodiscover-s" on every site, not on
    ' "autodiscovery"; without bApplyToApplication only directories that have one are refreshed.
    <Fact>
    Public Sub ProxyAccountsFollowTheAliasRules()
        TestMachine.Fresh()
        CreateWebDirectory("1", "autodiscover", "/a", True, "DefaultAppPool")
        CreateWebDirectory("2", "autodiscover-s", "/b", True, "DefaultAppPool")
        CreateWebDirectory("1", "autodiscovery", "/c", True, "DefaultAppPool")
        CreateWebDirectory("1", "MEAdmin", "/d", True, "DefaultAppPool")
        ' The result is the count of directories changed: 2 here, one named "autodiscover" on site
        ' 1 and one named "autodiscover-s" on site 2. "autodiscovery" is left out.
        Assert.Equal(2, SetAllWebSiteProxyAccounts(LanreFen.modInstall.gcs_Autodiscover, Pw, True, True, "IME_USER", Pw, True))
        Assert.Equal("IME_USER", WebDir("Default Web Site", "/autodiscover").AnonymousUserName)
        Assert.Equal("IME_USER", WebDir("CylaTia Protocols", "/autodiscover-s").AnonymousUserName)
        Assert.Equal("", WebDir("Default Web Site", "/autodiscovery").AnonymousUserName)
        ' With the last argument False, a directory that has no anonymous user yet is not set, so
        ' the count is 0 and the name stays empty.
        Assert.Equal(0, SetAllWebSiteProxyAccounts("MEAdmin", Pw, True, True, "IME_USER", Pw, False))
        Assert.Equal("", WebDir("Default Web Site", "/MEAdmin").AnonymousUserName)
    End Sub

    ' The framework: a version not installed (e.g. the "/S" NETWEBMAIL passes) falls back to the
    ' app pool's, then to the newest; IIS errors are logged and change nothing.
    <Fact>
    Public Sub FrameworkDetectionAndMissingObjects()
        TestMachine.Fresh()
        ' "v2.0" resolves to the installed v2.0.50727. "/S" is no version, so the next line gets
        ' v4.0.30319.
        Assert.Equal("v2.0.50727", LoadASPNetGlobalDefaultsFromAppPool("CylaTiaAppPool", "v2.0", "").ASPNetSiteFrameworkVersion)
        Assert.Equal("v4.0.30319", LoadASPNetGlobalDefaultsFromAppPool("CylaTiaAppPool", "/S", "").ASPNetSiteFrameworkVersion)
        CreateNewAppPool("CylaTiaAppPool", "IME_ADMIN", Pw, "v2.0.50727")
        ' Once the pool has a version, "/S" resolves to the pool's v2.0.50727 instead.
        Dim env As ASPNetEnvironment = LoadASPNetGlobalDefaultsFromAppPool("CylaTiaAppPool", "/S", "")
        Assert.Equal("v2.0.50727", env.ASPNetSiteFrameworkVersion)
        Assert.Equal(2, env.GetMajorVersionNumber())
        Assert.Equal(0, New ASPNetEnvironment().GetMajorVersionNumber())
        Assert.Equal(0, CreateWebDirectory("9", "MEWebMail", "/x", True, "CylaTiaAppPool"))
        Assert.Equal(0, SetAppPoolState("CylaTiaEASPool", "Stop"))
        Assert.Equal(0, SetDefaultDocument("1", "MEWebMail", "default.aspx"))
        Assert.False(SiteAliasExists("MEWebMail"))
        Assert.Contains("Web site 9 does not exist", ReadLog())
    End Sub

End Class
