Imports System.Xml.Linq
Imports CylaTia.Administration.Web.Servers

Namespace Global.CylaTia.Installation

    ''' <summary>The .NET framework the web applications run: a folder under
    ''' %Windir%\Microsoft.NET\[Platform] (e.g. "v4.0.30319" under "Framework").</summary>
    Public Class ASPNetEnvironment
        ''' <summary>
        ''' A folder name under the platform folder, e.g. "v4.0.30319"; stays Nothing when no
        ''' framework was found.
        ''' </summary>
        Public ASPNetSiteFrameworkVersion As String
        ''' <summary>
        ''' "Framework" or "Framework64", as listed by FrameworkFolders.
        ''' </summary>
        Public ASPNetSiteFrameworkPlatform As String

        ''' <summary>4 for "v4.0.30319"; 0 when there is no version.</summary>
        Public Function GetMajorVersionNumber() As Integer
            Dim lngMajor As Integer = 0
            ' Mid drops the first character and Split keeps the text before the first dot:
            ' "v4.0.30319" gives "4.0.30319", then "4", then 4. & "" turns Nothing into "", which
            ' fails TryParse and gives 0; a text without a leading "v", such as "4.0", becomes
            ' ".0" and also gives 0.
            If Integer.TryParse(Split(Mid(ASPNetSiteFrameworkVersion & "", 2), ".")(0), lngMajor) Then Return lngMajor
            Return 0
        End Function
    End Class

    ''' <summary>ASP.NET: the frameworks, their ISAPI registration, the app pool identity and the
    ''' web applications' web.config files.</summary>
    Partial Public Module modIISLibrary

        ''' <summary>The installed frameworks as {platform, version}: the folders
        ''' %Windir%\Microsoft.NET\Framework[64]\v* that hold aspnet_isapi.dll, newest first.</summary>
        Private Function FrameworkFolders() As List(Of String())
            Dim list As New List(Of String())
            ' The 32-bit folder is scanned first, so its versions precede Framework64 ones and
            ' FirstOrDefault callers pick a Framework entry first.
            For Each strPlatform As String In {"Framework", "Framework64"}
                Dim strDir As String = System.IO.Path.Combine(GetWindowsDir(), "Microsoft.NET", strPlatform)
                If Not System.IO.Directory.Exists(strDir) Then Continue For
                ' Names are sorted as text, highest first, so "v4.0.30319" comes before
                ' "v2.0.50727"; folders without aspnet_isapi.dll, such as a v3.5 folder, are left
                ' out.
                For Each strVersion As String In System.IO.Directory.GetDirectories(strDir, "v*").OrderByDescending(Function(d) d)
                    ' Only the folder name is kept, giving entries like {"Framework64",
                    ' "v4.0.30319"}.
                    If HasISAPIDLL(strVersion) Then list.Add({strPlatform, System.IO.Path.GetFileName(strVersion)})
                Next
            Next
            Return list
        End Function

        ''' <summary>The first framework whose version starts with the text ("v4.0" finds
        ''' "v4.0.30319"); Nothing for none or an empty text.</summary>
        Private Function FindFramework(ByVal NETVersion As String) As String()
            ' Without this check an empty text would match the first framework, since every name
            ' starts with "".
            If Len(NETVersion) = 0 Then Return Nothing
            ' A prefix match: "v2" finds "v2.0.50727", and the first match in FrameworkFolders
            ' order wins.
            Return FrameworkFolders().FirstOrDefault(Function(f) f(1).StartsWith(NETVersion, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The app pool form of a version: "v4.0" for "v4.0.30319".</summary>
        Private Function PoolRuntimeVersion(ByVal NETVersion As String) As String
            ' & "" turns Nothing into "", which gives one part and so "". "v4.0.30319" splits into
            ' v4, 0 and 30319 and gives "v4.0"; "v4" gives "".
            Dim parts As String() = Split(NETVersion & "", ".")
            If parts.Length < 2 Then Return ""
            Return parts(0) & "." & parts(1)
        End Function

        Private Function MakeEnvironment(ByVal Framework As String()) As ASPNetEnvironment
            Dim env As New ASPNetEnvironment
            ' With Nothing both fields stay Nothing, which later reads as no version:
            ' GetMajorVersionNumber returns 0 and EnableFrameworkVersionExtension returns 0.
            If Framework IsNot Nothing Then
                env.ASPNetSiteFrameworkPlatform = Framework(0)
                env.ASPNetSiteFrameworkVersion = Framework(1)
            End If
            Return env
        End Function

        ''' <summary>The framework of the app pool's version, else the newest installed.</summary>
        Public Function DetectASPNetEnvironment(ByVal AppPoolName As String, ByVal NETVersion As String, ByVal Platform As String) As ASPNetEnvironment
            ' Stays "" when no pool name is given or the pool is not found, and FindFramework("")
            ' then gives Nothing.
            Dim strPoolVersion As String = ""
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                Dim pool As IApplicationPool = Nothing
                ' A pool's runtime version has the form "v4.0", a prefix of the framework folder
                ' name.
                If Len(AppPoolName) > 0 AndAlso manager.ApplicationPools.TryGetValue(AppPoolName, pool) Then strPoolVersion = pool.ManagedRuntimeVersion
            End Using
            ' Falls back to the first entry of FrameworkFolders; with no framework installed the
            ' environment carries no version.
            Dim env As ASPNetEnvironment = MakeEnvironment(If(FindFramework(strPoolVersion), FrameworkFolders().FirstOrDefault()))
            LogActivity(0, "ASP.NET framework for " & AppPoolName & ": " & env.ASPNetSiteFrameworkVersion & " " & env.ASPNetSiteFrameworkPlatform)
            Return env
        End Function

        ''' <summary>The framework of the given version when installed, else as DetectASPNetEnvironment.</summary>
        Public Function LoadASPNetGlobalDefaultsFromAppPool(ByVal AppPoolName As String, ByVal NETVersion As String, ByVal Platform As String) As ASPNetEnvironment
            Dim framework As String() = FindFramework(NETVersion)
            ' Passing "" leaves the choice to the pool's own version or the newest framework.
            If framework Is Nothing Then Return DetectASPNetEnvironment(AppPoolName, "", Platform)
            Return MakeEnvironment(framework)
        End Function

        ''' <summary>The account the ASP.NET worker runs as: the service account where app pools
        ''' are used (their identity), else the framework's own ASPNET account.</summary>
        Public Function GetASPNETIdentity(ByVal NETVersion As String, ByVal Platform As String, ByVal ServiceAccount As String) As String
            ' Which form is returned depends only on IIS_UsesAppPools; both are prefixed with
            ' GetNodeName() and a backslash.
            If IIS_UsesAppPools() Then Return GetNodeName() & "\" & ServiceAccount
            Return GetNodeName() & "\ASPNET"
        End Function

        ''' <summary>The pools of the application's web directories run as the account.</summary>
        Public Function SetASPNetIdentity(ByVal ApplicationName As String, ByVal Account As String, ByVal Password As String, ByVal Identity As String, ByVal bSetAppPool As Boolean, ByVal bSilent As Boolean) As Integer
            LogActivity(0, "ASP.NET identity of " & ApplicationName & ": " & Identity)
            ' The identity is logged even when nothing is set; Or evaluates both sides, so
            ' IIS_UsesAppPools is called even when bSetAppPool is False, and either case returns 1
            ' without changes.
            If Not bSetAppPool Or Not IIS_UsesAppPools() Then Return 1
            Dim lngCount As Integer = 0
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                ' Pool names are collected once each, so a pool shared by several directories is
                ' set a single time.
                Dim pools As New List(Of String)
                For Each application As IApplication In FindApplications(manager, WebAppColumn(ApplicationName, 0), True)
                    If Not pools.Contains(application.ApplicationPool) Then pools.Add(application.ApplicationPool)
                Next
                For Each strPool As String In pools
                    Dim pool As IApplicationPool = Nothing
                    ' Pools named by an application but absent from IIS are skipped and not
                    ' counted.
                    If manager.ApplicationPools.TryGetValue(strPool, pool) Then
                        pool.SetIdentity(Account, Password)
                        LogActivity(0, "Application pool " & strPool & " of " & ApplicationName & " runs as " & Account)
                        lngCount += 1
                    End If
                Next
                ' Commits only when something changed; 0 is returned when no listed pool existed.
                If lngCount > 0 Then manager.CommitChanges()
            End Using
            Return If(lngCount > 0, 1, 0)
        End Function

        Public Function HasISAPIDLL(ByVal FrameworkFolder As String) As Boolean
            Return System.IO.File.Exists(System.IO.Path.Combine(FrameworkFolder, "aspnet_isapi.dll"))
        End Function

        Private Function SamePath(ByVal Path1 As String, ByVal Path2 As String) As Boolean
            ' Backslash and slash count as the same and case is ignored: "C:\Windows\a.dll" equals
            ' "c:/windows/A.DLL".
            Return String.Equals(Path1.Replace("\", "/"), Path2.Replace("\", "/"), StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>Allows (or disallows) every entry of IIS's ISAPI restriction list.</summary>
        Public Sub CheckISAPIAccess(ByVal bEnable As Boolean)
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                ' Every entry is changed, not only the ASP.NET ones.
                For Each restriction As IIsapiRestriction In manager.IsapiRestrictions
                    ' Only entries whose state changes are logged; the commit runs regardless.
                    If restriction.Allowed <> bEnable Then
                        restriction.Allowed = bEnable
                        LogActivity(0, "ISAPI extension " & restriction.Path & If(bEnable, " allowed", " not allowed"))
                    End If
                Next
                manager.CommitChanges()
            End Using
        End Sub

        ''' <summary>ASP.NET is configured for IIS: an allowed ISAPI entry is an installed aspnet_isapi.dll.</summary>
        Public Function ASPXIsAvailable() As Boolean
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                ' One entry that is allowed, names aspnet_isapi.dll and exists on disk is enough.
                Return manager.IsapiRestrictions.Any(Function(r) r.Allowed AndAlso r.Path.EndsWith("aspnet_isapi.dll", StringComparison.OrdinalIgnoreCase) AndAlso System.IO.File.Exists(r.Path))
            End Using
        End Function

        ''' <summary>Registers and allows the framework's aspnet_isapi.dll in IIS; 1 on success.</summary>
        Public Function EnableFrameworkVersionExtension(ByVal NETVersion As String, ByVal Platform As String) As Integer
            ' An empty platform means "Framework"; "v4.0.30319" with "Framework64" gives
            ' %Windir%\Microsoft.NET\Framework64\v4.0.30319\aspnet_isapi.dll.
            Dim strDll As String = System.IO.Path.Combine(GetWindowsDir(), "Microsoft.NET", If(Len(Platform) > 0, Platform, "Framework"), NETVersion & "", "aspnet_isapi.dll")
            ' An empty version is rejected as well, since the path would then point at a file in
            ' the platform folder itself.
            If Len(NETVersion) = 0 OrElse Not System.IO.File.Exists(strDll) Then
                LogActivity(0, "ASP.NET " & NETVersion & " is not installed (" & strDll & "); extension not enabled")
                Return 0
            End If
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                ' An existing entry is found through SamePath, so a path differing only in case or
                ' slashes is reused rather than added again.
                Dim restriction As IIsapiRestriction = manager.IsapiRestrictions.FirstOrDefault(Function(r) SamePath(r.Path, strDll))
                If restriction Is Nothing Then restriction = manager.AddIsapiRestriction(strDll, "ASP.NET " & NETVersion)
                ' Also re-allows an existing entry that had been disallowed.
                restriction.Allowed = True
                manager.CommitChanges()
            End Using
            LogActivity(0, "ASP.NET " & NETVersion & " extension enabled")
            Return 1
        End Function

        Public Function IsNet35Installed() As Boolean
            ' Only a value of exactly 1 counts as installed.
            Return GetRegistryLong("SOFTWARE\Microsoft\NET Framework Setup\NDP\v3.5", "Install", 3) = 1
        End Function

        ''' <summary>The ASPNET job: the framework of CylaTiaAppPool (or the newest) enabled in
        ''' IIS, the pool running it as IME_ADMIN, and the web applications' web.config on it.</summary>
        Public Sub SetupNetEnv(ByVal Password As String)
            LogActivity(0, "BEGIN INSTALLATION - ASPNET")
            ' An empty version leaves the choice to the pool's runtime version or the newest
            ' framework.
            Dim env As ASPNetEnvironment = DetectASPNetEnvironment("CylaTiaAppPool", "", "")
            ' With no framework found this logs and returns 0, and the job goes on.
            EnableFrameworkVersionExtension(env.ASPNetSiteFrameworkVersion, env.ASPNetSiteFrameworkPlatform)
            ' Pools are only created where IIS uses them, with the detected version.
            If IIS_UsesAppPools() Then CreateNewAppPool("CylaTiaAppPool", "IME_ADMIN", Password, env.ASPNetSiteFrameworkVersion)
            ' Only these two applications get their compilation target set here.
            For Each strApp As String In {"MEWebMail", "MEAdmin"}
                SetWebConfigVersion(env.ASPNetSiteFrameworkVersion, GetWebConfigPath(strApp))
            Next
            LogActivity(0, "END INSTALLATION - ASPNET")
        End Sub

        ''' <summary>The application's web.config under Bin; "" for an unknown application.</summary>
        Public Function GetWebConfigPath(ByVal ApplicationName As String) As String
            ' Column 2 of the application's WebAppColumn row is its folder under Bin.
            Dim strFolder As String = WebAppColumn(ApplicationName, 2)
            If Len(strFolder) = 0 Then Return ""
            Return GetApplicationDirectory(strFolder) & "\web.config"
        End Function

        ''' <summary>Edits a web.config; a missing file is logged and left.</summary>
        Private Sub EditWebConfig(ByVal WebConfigPath As String, ByVal Edit As Action(Of XElement), ByVal Description As String)
            ' A missing file is only logged; no file is created.
            If Not FileExists(WebConfigPath) Then
                LogActivity(0, "web.config not found (" & WebConfigPath & "); " & Description & " not set")
                Exit Sub
            End If
            ' The edit works on the loaded tree and the file is rewritten only after it returns,
            ' so an exception from Load or Edit leaves the file as it was.
            Dim doc As XDocument = XDocument.Load(WebConfigPath)
            Edit(doc.Root)
            doc.Save(WebConfigPath)
            LogActivity(0, WebConfigPath & ": " & Description)
        End Sub

        Private Function ConfigElement(ByVal Parent As XElement, ByVal ParamArray Names As String()) As XElement
            For Each strName As String In Names
                ' Each missing element is created in turn and the first existing one is reused:
                ' ("system.web", "identity") on an empty root adds system.web holding an empty
                ' identity element.
                If Parent.Element(strName) Is Nothing Then Parent.Add(New XElement(strName))
                Parent = Parent.Element(strName)
            Next
            Return Parent
        End Function

        ''' <summary>The application runs as its pool's identity: no impersonation.</summary>
        Public Sub SetWebConfigIdentity(ByVal WebConfigPath As String, ByVal ApplicationName As String)
            EditWebConfig(WebConfigPath, Sub(root)
                                             Dim identity As XElement = ConfigElement(root, "system.web", "identity")
                                             identity.SetAttributeValue("impersonate", "false")
                                             ' A Nothing value removes the attribute, so any
                                             ' stored user name and password are dropped.
                                             identity.SetAttributeValue("userName", Nothing)
                                             identity.SetAttributeValue("password", Nothing)
                                         End Sub, ApplicationName & " runs as its application pool identity")
        End Sub

        ''' <summary>compilation targetFramework "4.0" for v4 and later; none for v2.</summary>
        Public Sub SetWebConfigVersion(ByVal NETVersion As String, ByVal WebConfigPath As String)
            Dim env As New ASPNetEnvironment
            env.ASPNetSiteFrameworkVersion = NETVersion
            ' Stops before editing when the text yields no major number, e.g. Nothing or "v".
            If env.GetMajorVersionNumber() = 0 Then
                LogActivity(0, "No .NET version for " & WebConfigPath)
                Exit Sub
            End If
            ' "v4.0.30319" gives "v4.0" and then "4.0"; a v2 version gives Nothing, and
            ' SetAttributeValue then removes any targetFramework.
            Dim strTarget As String = If(env.GetMajorVersionNumber() >= 4, Mid(PoolRuntimeVersion(NETVersion), 2), Nothing)
            EditWebConfig(WebConfigPath, Sub(root) ConfigElement(root, "system.web", "compilation").SetAttributeValue("targetFramework", strTarget),
                          ".NET " & NETVersion)
        End Sub

        Public Sub SetFrameworkVersionForWebMailHandler(ByVal WebConfigPath As String, ByVal NETVersion As String)
            ' The web mail handler is named "http-bind" and serves paths under "http-bind/".
            SetHandlerFrameworkVersion(WebConfigPath, "http-bind", "http-bind/*", NETVersion)
        End Sub

        Public Sub SetFrameworkVersionForProtocolsHandler(ByVal WebConfigPath As String, ByVal NETVersion As String)
            SetHandlerFrameworkVersion(WebConfigPath, "protocol-handler", "*.pro", NETVersion)
        End Sub

        ''' <summary>The handler (added when missing) runs under the version's runtime.</summary>
        Private Sub SetHandlerFrameworkVersion(ByVal WebConfigPath As String, ByVal HandlerName As String, ByVal HandlerPath As String, ByVal NETVersion As String)
            ' The version needs at least two dotted parts; "v4" or an empty text gives "" and
            ' stops here.
            If Len(PoolRuntimeVersion(NETVersion)) = 0 Then
                LogActivity(0, "No .NET version for the " & HandlerName & " handler")
                Exit Sub
            End If
            EditWebConfig(WebConfigPath, Sub(root)
                                             Dim handlers As XElement = ConfigElement(root, "system.webServer", "handlers")
                                             ' Matched by name alone; the path and verb of an
                                             ' existing entry are left as they are.
                                             Dim handler As XElement = handlers.Elements("add").FirstOrDefault(Function(h) h.@name = HandlerName)
                                             If handler Is Nothing Then
                                                 handler = New XElement("add", New XAttribute("name", HandlerName), New XAttribute("path", HandlerPath), New XAttribute("verb", "*"))
                                                 handlers.Add(handler)
                                             End If
                                             ' "v4.0.30319" gives
                                             ' "integratedMode,runtimeVersionv4.0", replacing any
                                             ' earlier preCondition.
                                             handler.SetAttributeValue("preCondition", "integratedMode,runtimeVersion" & PoolRuntimeVersion(NETVersion))
                                         End Sub, HandlerName & " handler on .NET " & NETVersion)
        End Sub

    End Module

End Namespace
