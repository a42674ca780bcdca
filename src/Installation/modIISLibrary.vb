Imports CylaTia.Administration.Web.Servers

Namespace Global.CylaTia.Installation

    ''' <summary>
    ''' Each member has an explicit value, so code that stores or compares the numbers keeps working
    ''' if the members are reordered.
    ''' </summary>
    Public Enum MEFormMode
        Add = 0
        Edit = 1
        Delete = 2
        View = 3
    End Enum

    ''' <summary>
    ''' Failure is 0 and Success is 1, the same numbers that members such as CreateWebDirectory and
    ''' RemoveAppPool return.
    ''' </summary>
    Public Enum MEresult
        Failure = 0
        Success = 1
    End Enum

    ''' <summary>
    ''' IIS through CylaTia.Administration.Web.Servers: sites, web directories (applications and
    ''' virtual directories), app pools and their settings. The ASP.NET and web.config members are
    ''' in modIISLibrary.ASPNet.vb.
    ''' </summary>
    Partial Public Module modIISLibrary

        ' The web applications: alias in IIS, product name, folder under Bin.
        Private ReadOnly WebApps As String(,) = {{"MEWebMail", "WebMail", "NetWebMail"}, {"MEAdmin", "WebAdmin", "NetWebAdmin"},
                                                 {"MEMobile", "Mobile", "NetMobile"}, {"MEProtocols", "Protocol", "NetProtocol"},
                                                 {"MEStats", "WebStats", "WebStats"}}

        ''' <summary>The row of WebApps named by alias, product name (or its plural) or folder; -1 if none.</summary>
        Private Function WebAppIndex(ByVal Name As String) As Integer
            ' Every column of each row is checked, ignoring case, so the alias, the product name
            ' and the folder all find the same row, and the first match wins. Example: "Protocols"
            ' equals "Protocol" & "s" and gives 3, and "NetMobile" matches column 2 of row 2.
            For i As Integer = 0 To WebApps.GetUpperBound(0)
                For j As Integer = 0 To 2
                    If String.Equals(Name, WebApps(i, j), StringComparison.OrdinalIgnoreCase) Or String.Equals(Name, WebApps(i, j) & "s", StringComparison.OrdinalIgnoreCase) Then Return i
                Next
            Next
            ' The value -1 lets callers such as WebAppColumn tell an unknown name apart from row
            ' 0.
            Return -1
        End Function

        ''' <summary>
        ''' Column 0 is the alias, 1 the product name and 2 the folder under Bin. An unknown name
        ''' gives "", which SetAllWebSiteVirtualDirectoryPaths reads as a reason to leave physical
        ''' paths alone.
        ''' </summary>
        Private Function WebAppColumn(ByVal Name As String, ByVal Column As Integer) As String
            Dim i As Integer = WebAppIndex(Name)
            If i < 0 Then Return ""
            Return WebApps(i, Column)
        End Function

        ''' <summary>The application's own site is "CylaTia " and the alias without its "ME".</summary>
        Private Function AppSiteName(ByVal ApplicationAlias As String) As String
            ' Only a leading "ME" is removed, in any case: "MEWebMail" gives "WebMail" and
            ' "meStats" gives "Stats". An alias without the prefix is used unchanged.
            If ApplicationAlias.StartsWith("ME", StringComparison.OrdinalIgnoreCase) Then Return ApplicationAlias.Substring(2)
            Return ApplicationAlias
        End Function

        Private Function LastSegment(ByVal PathText As String) As String
            ' Trailing slashes and backslashes are dropped before splitting, so "/NetMobile/" and
            ' "C:\Bin\NetMobile\" both give "NetMobile". Nothing is read as "". The root path "/"
            ' trims to "" and gives "", so a root never matches a non-empty alias.
            Dim parts As String() = If(PathText, "").TrimEnd("/"c, "\"c).Split("/"c, "\"c)
            Return parts(parts.Length - 1)
        End Function

        ''' <summary>The alias itself or the alias followed by "-" (autodiscover, autodiscover-s ...).</summary>
        Private Function AliasMatches(ByVal Name As String, ByVal ApplicationAlias As String) As Boolean
            ' The comparison ignores case. Alias "MEWebMail" matches "MEWebMail" and "mewebmail-2"
            ' but not "MEWebMail2".
            Return String.Equals(Name, ApplicationAlias, StringComparison.OrdinalIgnoreCase) _
                Or Name.StartsWith(ApplicationAlias & "-", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function SiteById(ByVal Manager As IWebServerManager, ByVal SiteIdentifier As String) As IWebSite
            ' Only the argument is trimmed before the exact comparison. When no site matches, the
            ' result is Nothing, which callers turn into False or 0.
            Return Manager.Sites.Values.FirstOrDefault(Function(s) s.Identifier = Trim(SiteIdentifier))
        End Function

        Private Function Describe(ByVal Application As IApplication) As String
            ' The root path "/" is left out, so a root prints as the bare site name. Path
            ' "/MEAdmin" on site "Default Web Site" prints as "Default Web Site/MEAdmin".
            Return Application.Site.Name & If(Application.Path = "/", "", Application.Path)
        End Function

        ''' <summary>
        ''' The web directories of a site (every site when the identifier is empty) named by the
        ''' alias or whose folder is the alias (InstallWebApp passes the folder, e.g. "/NetMobile").
        ''' </summary>
        Private Function FindWebDirectories(ByVal Manager As IWebServerManager, ByVal SiteIdentifier As String, ByVal ApplicationAlias As String) As List(Of IApplication)
            Dim list As New List(Of IApplication)
            ' The leading slash is removed because LastSegment never returns one, so "/NetMobile"
            ' and "NetMobile" compare the same.
            ApplicationAlias = ApplicationAlias.TrimStart("/"c)
            For Each site As IWebSite In Manager.Sites.Values
                ' A blank identifier searches every site. Otherwise only the site whose identifier
                ' equals the trimmed argument is searched.
                If Len(Trim(SiteIdentifier)) > 0 And site.Identifier <> Trim(SiteIdentifier) Then Continue For
                For Each application As IApplication In site.Applications
                    ' A directory matches by the last segment of its virtual path (roots excluded)
                    ' or of its physical folder, so a site root whose folder ends in NetMobile
                    ' matches "/NetMobile". Unlike FindApplications, the match is exact and "-"
                    ' variants do not count.
                    If (application.Path <> "/" And String.Equals(LastSegment(application.Path), ApplicationAlias, StringComparison.OrdinalIgnoreCase)) _
                        Or String.Equals(LastSegment(application.PhysicalPath), ApplicationAlias, StringComparison.OrdinalIgnoreCase) Then
                        list.Add(application)
                    End If
                Next
            Next
            Return list
        End Function

        Public Function GetWebServerManagerFactory() As IWebServerManagerFactory
            ' Each manager opened in this module comes from this factory.
            Return New WebServerManagerFactory()
        End Function

        Public Function ConfigurableWebServerIsAvailable() As Boolean
            ' Both must hold: IIS 6 or later in the registry, and the configuration file named by
            ' WebServerManagerFactory.ConfigurationPath on disk.
            Return IIS_6_Installed() And System.IO.File.Exists(WebServerManagerFactory.ConfigurationPath())
        End Function

        Private Function IISMajorVersion() As Integer
            ' IIS_6_Installed, IIS_7_Installed and IIS_UsesAppPools all compare this one registry
            ' value.
            Return GetRegistryLong("SOFTWARE\Microsoft\InetStp", "MajorVersion", 3)
        End Function

        ''' <summary>IIS 6 or later.</summary>
        Public Function IIS_6_Installed() As Boolean
            Return IISMajorVersion() >= 6
        End Function

        ''' <summary>IIS 7 or later.</summary>
        Public Function IIS_7_Installed() As Boolean
            Return IISMajorVersion() >= 7
        End Function

        Public Function IIS_UsesAppPools() As Boolean
            ' This uses the same threshold as IIS_6_Installed. CreateNewAppPool checks it before
            ' opening a manager.
            Return IISMajorVersion() >= 6
        End Function

        Public Function WebSiteExists(ByVal SiteIdentifier As String) As Boolean
            ' Each public member opens and disposes its own manager. A Return inside Using still
            ' disposes it.
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                Return SiteById(manager, SiteIdentifier) IsNot Nothing
            End Using
        End Function

        Public Function SiteAliasExists(ByVal ApplicationAlias As String) As Boolean
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                ' Every site is searched with the "-" variants of AliasMatches, plus the own
                ' site's root. True can therefore come from "MEWebMail-2" or from that site even
                ' when no "/MEWebMail" exists.
                Return FindApplications(manager, ApplicationAlias, True).Count > 0
            End Using
        End Function

        ''' <summary>
        ''' The web directories named by the alias (see AliasMatches) on the default site, or on
        ''' every site plus the root of the application's own site ("CylaTia WebMail" ...).
        ''' </summary>
        Public Function FindApplications(ByVal Manager As IWebServerManager, ByVal ApplicationAlias As String, ByVal bAllSites As Boolean) As List(Of IApplication)
            Dim list As New List(Of IApplication)
            ' The slash is trimmed as in FindWebDirectories, so both spellings of an alias give
            ' the same list.
            ApplicationAlias = ApplicationAlias.TrimStart("/"c)
            For Each site As IWebSite In Manager.Sites.Values
                ' With bAllSites False, only the default site is searched (compared by reference)
                ' and no own-site root is added.
                If Not bAllSites AndAlso site IsNot Manager.DefaultSite Then Continue For
                For Each application As IApplication In site.Applications
                    ' Roots are skipped here. The only root that can enter the list is the own
                    ' site's, which is added below.
                    If application.Path <> "/" AndAlso AliasMatches(LastSegment(application.Path), ApplicationAlias) Then list.Add(application)
                Next
            Next
            If bAllSites Then
                Dim ownSite As IWebSite = Manager.GetArbitrarySiteByName(AppSiteName(ApplicationAlias))
                ' The first application of that site is taken as its root, the same way
                ' EnsureWebSiteExists picks the root of a new site.
                If ownSite IsNot Nothing Then list.Add(ownSite.Applications.First())
            End If
            Return list
        End Function

        Public Function CreateWebDirectory(ByVal SiteIdentifier As String, ByVal ApplicationAlias As String, ByVal PhysicalPath As String, ByVal bIsApplication As Boolean, ByVal AppPoolName As String) As Integer
            ' "/NetMobile" and "NetMobile" both create or update the path "/NetMobile".
            ApplicationAlias = ApplicationAlias.TrimStart("/"c)
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                Dim site As IWebSite = SiteById(manager, SiteIdentifier)
                ' A missing site gives 0 before anything changes, and nothing is committed.
                If site Is Nothing Then
                    LogActivity(0, "Web site " & SiteIdentifier & " does not exist; " & ApplicationAlias & " was not created")
                    Return 0
                End If
                ' Only the exact virtual path on this site is looked at, ignoring case. Unlike
                ' FindApplications, no "-" variants count.
                Dim existing As IApplication = site.Applications.FirstOrDefault(Function(a) String.Equals(a.Path, "/" & ApplicationAlias, StringComparison.OrdinalIgnoreCase))
                ' A directory of the wrong kind is removed and then added again, because the
                ' update branch below changes only the folder and the pool, never IsApplication.
                If existing IsNot Nothing AndAlso existing.IsApplication <> bIsApplication Then
                    site.RemoveApplication(existing)
                    existing = Nothing
                End If
                If existing Is Nothing Then
                    site.AddApplication("/" & ApplicationAlias, PhysicalPath, bIsApplication, AppPoolName)
                    LogActivity(0, "Created " & If(bIsApplication, "application ", "virtual directory ") & site.Name & "/" & ApplicationAlias & " at " & PhysicalPath & If(bIsApplication, " in " & AppPoolName, ""))
                Else
                    ' An existing directory of the right kind keeps its other settings. Only its
                    ' folder changes, and an application also moves to the given pool.
                    existing.PhysicalPath = PhysicalPath
                    If bIsApplication Then existing.ApplicationPool = AppPoolName
                    LogActivity(0, "Updated " & Describe(existing) & " at " & PhysicalPath & If(bIsApplication, " in " & AppPoolName, ""))
                End If
                ' One commit writes the removal together with the new or updated directory.
                manager.CommitChanges()
            End Using
            Return 1
        End Function

        Public Function RemoveWebDirectory(ByVal SiteIdentifier As String, ByVal ApplicationAlias As String) As Integer
            ApplicationAlias = ApplicationAlias.TrimStart("/"c)
            Dim lngRemoved As Integer = 0
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                Dim site As IWebSite = SiteById(manager, SiteIdentifier)
                If site IsNot Nothing Then
                    ' ToList takes a copy first, so RemoveApplication does not change the
                    ' collection being enumerated. Every entry whose path matches, ignoring case,
                    ' is removed.
                    For Each application As IApplication In site.Applications.Where(Function(a) String.Equals(a.Path, "/" & ApplicationAlias, StringComparison.OrdinalIgnoreCase)).ToList()
                        site.RemoveApplication(application)
                        lngRemoved += 1
                    Next
                    ' The commit runs whenever the site exists, even if nothing matched.
                    manager.CommitChanges()
                End If
            End Using
            ' A missing site and a site without the directory both end here with 0, and the
            ' message does not tell them apart.
            If lngRemoved = 0 Then
                LogActivity(0, "No web directory " & ApplicationAlias & " on web site " & SiteIdentifier & " to remove")
                Return 0
            End If
            LogActivity(0, "Removed web directory " & ApplicationAlias & " from web site " & SiteIdentifier)
            Return 1
        End Function

        Public Function AppPoolExists(ByVal AppPoolName As String) As Boolean
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                ' Names are looked up as dictionary keys, so case handling follows the
                ' ApplicationPools dictionary.
                Return manager.ApplicationPools.ContainsKey(AppPoolName)
            End Using
        End Function

        ''' <summary>Creates the pool, or updates it when it exists; an empty version keeps the
        ''' pool's version, or takes the newest framework for a new pool.</summary>
        Public Function CreateNewAppPool(ByVal AppPoolName As String, ByVal UserName As String, ByVal Password As String, ByVal NETVersion As String) As Integer
            If Not IIS_UsesAppPools() Then
                LogActivity(0, "IIS does not use application pools; " & AppPoolName & " was not created")
                Return 0
            End If
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                Dim pool As IApplicationPool = Nothing
                ' TryGetValue both tests and fetches the pool. bExists later picks "Updated" or
                ' "Created" for the log.
                Dim bExists As Boolean = manager.ApplicationPools.TryGetValue(AppPoolName, pool)
                If Not bExists Then pool = manager.AddApplicationPool(AppPoolName)
                ' The identity is set on every call, so a rerun with new credentials updates an
                ' existing pool.
                pool.SetIdentity(UserName, Password)
                ' A NETVersion that PoolRuntimeVersion maps to a non-empty value always wins.
                ' Otherwise an existing version is kept, and only an empty one is filled from
                ' DetectASPNetEnvironment for this pool. Example: a new pool with NETVersion ""
                ' and no version falls through to detection.
                If Len(PoolRuntimeVersion(NETVersion)) > 0 Then
                    pool.ManagedRuntimeVersion = PoolRuntimeVersion(NETVersion)
                ElseIf Len(pool.ManagedRuntimeVersion) = 0 Then
                    pool.ManagedRuntimeVersion = PoolRuntimeVersion(DetectASPNetEnvironment(AppPoolName, "", "").ASPNetSiteFrameworkVersion)
                End If
                ' New and existing pools alike are set to Started before the single commit.
                pool.State = "Started"
                manager.CommitChanges()
                LogActivity(0, If(bExists, "Updated", "Created") & " application pool " & AppPoolName & " (identity " & UserName & ", .NET " & pool.ManagedRuntimeVersion & ")")
            End Using
            Return 1
        End Function

        Public Function SetAppPoolIdentity(ByVal AppPoolName As String, ByVal UserName As String, ByVal Password As String) As Integer
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                Dim pool As IApplicationPool = Nothing
                ' A missing pool gives 0 and commits nothing.
                If Not manager.ApplicationPools.TryGetValue(AppPoolName, pool) Then
                    LogActivity(0, "Application pool " & AppPoolName & " does not exist; its identity was not set")
                    Return 0
                End If
                pool.SetIdentity(UserName, Password)
                manager.CommitChanges()
            End Using
            LogActivity(0, "Application pool " & AppPoolName & " runs as " & UserName)
            Return 1
        End Function

        ''' <summary>State "Start" or "Stop".</summary>
        Public Function SetAppPoolState(ByVal AppPoolName As String, ByVal State As String) As Integer
            Dim strState As String
            ' The match ignores case, so "start", "Start" and "START" all give "Started". Any
            ' other text throws before a manager is opened, unlike a missing pool, which gives 0.
            Select Case UCase(State)
                Case "START" : strState = "Started"
                Case "STOP" : strState = "Stopped"
                Case Else : Throw New ArgumentException("Unknown application pool state " & State)
            End Select
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                Dim pool As IApplicationPool = Nothing
                If Not manager.ApplicationPools.TryGetValue(AppPoolName, pool) Then
                    ' LCase turns the state into "started" or "stopped" for the message.
                    LogActivity(0, "Application pool " & AppPoolName & " does not exist; it was not " & LCase(strState))
                    Return 0
                End If
                pool.State = strState
                manager.CommitChanges()
            End Using
            LogActivity(0, "Application pool " & AppPoolName & " " & LCase(strState))
            Return 1
        End Function

        Public Function RemoveAppPool(ByVal AppPoolName As String) As Integer
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                ' The pool's existence is checked first, so a missing pool is logged and gives 0
                ' without RemoveApplicationPool being called.
                If Not manager.ApplicationPools.ContainsKey(AppPoolName) Then
                    LogActivity(0, "Application pool " & AppPoolName & " does not exist; nothing removed")
                    Return 0
                End If
                manager.RemoveApplicationPool(AppPoolName)
                manager.CommitChanges()
            End Using
            LogActivity(0, "Removed application pool " & AppPoolName)
            Return 1
        End Function

        ''' <summary>
        ''' The anonymous (proxy) user of every web directory of the alias on every site. With
        ''' bApplyToApplication False only directories that already have an anonymous user get the
        ''' new credentials. Returns the number of directories set.
        ''' </summary>
        Public Function SetAllWebSiteProxyAccounts(ByVal ApplicationAlias As String, ByVal ProxyPassword As String, ByVal bSetProxy As Boolean, ByVal bIIS6 As Boolean, ByVal UserName As String, ByVal Password As String, ByVal bApplyToApplication As Boolean) As Integer
            ' With bExact False, every match of FindApplications is kept: the "-" variants on all
            ' sites and the own site's root.
            Return SetProxyAccounts(ApplicationAlias, False, ProxyPassword, bSetProxy, UserName, bApplyToApplication)
        End Function

        ''' <summary>As SetAllWebSiteProxyAccounts, for the directories named exactly by the alias
        ''' and the application's own site.</summary>
        Public Function SetApplicationWebSiteProxyAccount(ByVal ApplicationAlias As String, ByVal ProxyPassword As String, ByVal bSetProxy As Boolean, ByVal bIIS6 As Boolean, ByVal UserName As String, ByVal Password As String, ByVal bApplyToApplication As Boolean) As Integer
            ' With bExact True, only directories whose last segment equals the alias are kept,
            ' plus the own site's root, so "MEWebMail-2" is left alone.
            Return SetProxyAccounts(ApplicationAlias, True, ProxyPassword, bSetProxy, UserName, bApplyToApplication)
        End Function

        Private Function SetProxyAccounts(ByVal ApplicationAlias As String, ByVal bExact As Boolean, ByVal ProxyPassword As String, ByVal bSetProxy As Boolean, ByVal UserName As String, ByVal bApplyToApplication As Boolean) As Integer
            Dim lngCount As Integer = 0
            ' With bSetProxy False, no manager is opened and 0 is returned.
            If Not bSetProxy Then Return 0
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                For Each application As IApplication In FindApplications(manager, ApplicationAlias, True)
                    ' Roots pass this test because their path is "/", and the only root in the
                    ' list is the own site's.
                    If bExact AndAlso application.Path <> "/" AndAlso Not String.Equals(LastSegment(application.Path), ApplicationAlias, StringComparison.OrdinalIgnoreCase) Then Continue For
                    ' Example: with bApplyToApplication False, a directory with no anonymous user
                    ' name is skipped and not counted.
                    If Not bApplyToApplication AndAlso Len(application.AnonymousUserName) = 0 Then Continue For
                    application.SetAnonymousUser(UserName, ProxyPassword)
                    LogActivity(0, "Anonymous user of " & Describe(application) & " set to " & UserName)
                    lngCount += 1
                Next
                ' The commit runs only when something changed. The count is the result, so 0 means
                ' no directory was set.
                If lngCount > 0 Then manager.CommitChanges()
            End Using
            Return lngCount
        End Function

        ''' <summary>Allows the account in the site's authorization rules.</summary>
        Public Function SetWebSiteDirectoryAccess(ByVal SiteIdentifier As String, ByVal Account As String) As Integer
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                Dim site As IWebSite = SiteById(manager, SiteIdentifier)
                ' A missing site gives 0 with no commit.
                If site Is Nothing Then
                    LogActivity(0, "Web site " & SiteIdentifier & " does not exist; no access set for " & Account)
                    Return 0
                End If
                site.AllowUser(Account)
                manager.CommitChanges()
                LogActivity(0, "Web site " & site.Name & " allows " & Account)
            End Using
            Return 1
        End Function

        Public Function SetDefaultDocument(ByVal SiteIdentifier As String, ByVal ApplicationAlias As String, ByVal Document As String) As Integer
            ' This goes through SetWebDirectorySetting, so every directory on the site that
            ' matches by path or folder gets the document. A blank identifier means every site.
            Return SetWebDirectorySetting(SiteIdentifier, ApplicationAlias, "default document " & Document, Sub(a) a.AddDefaultDocument(Document))
        End Function

        Public Function SetWebAllowSessionState(ByVal SiteIdentifier As String, ByVal ApplicationAlias As String) As Integer
            ' The same matching as SetDefaultDocument applies, and each matching directory gets
            ' session state allowed.
            Return SetWebDirectorySetting(SiteIdentifier, ApplicationAlias, "session state allowed", Sub(a) a.AllowSessionState = True)
        End Function

        Private Function SetWebDirectorySetting(ByVal SiteIdentifier As String, ByVal ApplicationAlias As String, ByVal Setting As String, ByVal Apply As Action(Of IApplication)) As Integer
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                ' FindWebDirectories searches every site when SiteIdentifier is blank.
                Dim directories As List(Of IApplication) = FindWebDirectories(manager, SiteIdentifier, ApplicationAlias)
                ' No match gives 0 and no commit. The Setting text is used only in log messages.
                If directories.Count = 0 Then
                    LogActivity(0, "No web directory " & ApplicationAlias & " on web site " & SiteIdentifier & "; " & Setting & " not set")
                    Return 0
                End If
                For Each application As IApplication In directories
                    ' Apply runs on every matching directory first, and one commit then writes
                    ' them all.
                    Apply(application)
                    LogActivity(0, Describe(application) & ": " & Setting)
                Next
                manager.CommitChanges()
            End Using
            Return 1
        End Function

        ''' <summary>Every web directory of the alias points at its folder under Bin and, when a
        ''' version is given, its applications run that .NET version.</summary>
        Public Sub SetAllWebSiteVirtualDirectoryPaths(ByVal ApplicationAlias As String, ByVal NETVersion As String)
            ' Column 2 is the folder under Bin. An alias not in WebApps gives "", and the physical
            ' paths are left as they are.
            Dim strFolder As String = WebAppColumn(ApplicationAlias, 2)
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                Dim applications As List(Of IApplication) = FindApplications(manager, ApplicationAlias, True)
                ' An empty list is only logged. The loop does nothing and the commit below still
                ' runs.
                If applications.Count = 0 Then LogActivity(0, "No web directory " & ApplicationAlias & " on any web site")
                For Each application As IApplication In applications
                    If Len(strFolder) > 0 Then application.PhysicalPath = GetApplicationDirectory(strFolder)
                    ' The .NET version goes only to applications, not plain virtual directories,
                    ' and only when one is given.
                    If Len(NETVersion) > 0 And application.IsApplication Then application.FrameworkVersion = NETVersion
                    LogActivity(0, Describe(application) & " points at " & application.PhysicalPath & If(Len(NETVersion) > 0, " (.NET " & NETVersion & ")", ""))
                Next
                manager.CommitChanges()
            End Using
        End Sub

        Public Sub UpdateAllVirtualDirectoryNetVersion(ByVal ApplicationAlias As String, ByVal NETVersion As String)
            ' An empty version stops before a manager is opened.
            If Len(NETVersion) = 0 Then
                LogActivity(0, "No .NET version given for " & ApplicationAlias & "; nothing changed")
                Exit Sub
            End If
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                Dim applications As List(Of IApplication) = FindApplications(manager, ApplicationAlias, True)
                If applications.Count = 0 Then LogActivity(0, "No web directory " & ApplicationAlias & " on any web site")
                ' Only applications are changed, and plain virtual directories are skipped.
                For Each application As IApplication In applications.Where(Function(a) a.IsApplication)
                    application.FrameworkVersion = NETVersion
                    LogActivity(0, Describe(application) & " runs .NET " & NETVersion)
                Next
                manager.CommitChanges()
            End Using
        End Sub

        ''' <summary>The .NET version of the first application of the alias; "" if none.</summary>
        Public Function GetCurrentASPNETVersion(ByVal ApplicationAlias As String) As String
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                ' The first application in FindApplications order is taken: matches on the sites
                ' in the manager's order, then the own site's root last. Plain virtual directories
                ' are passed over.
                Dim application As IApplication = FindApplications(manager, ApplicationAlias, True).FirstOrDefault(Function(a) a.IsApplication)
                If application Is Nothing Then Return ""
                Return application.FrameworkVersion
            End Using
        End Function

        Public Sub ConfigureVirtualDirectoryFrameworkSiteMaps(ByVal Manager As IWebServerManager, ByVal Application As IApplication, ByVal NETVersion As String)
            ' A plain virtual directory or an empty version changes nothing and commits nothing.
            If Not Application.IsApplication Or Len(NETVersion) = 0 Then Exit Sub
            Application.FrameworkVersion = NETVersion
            ' The caller's manager is committed here, so any other changes pending on it are
            ' written at the same time.
            Manager.CommitChanges()
            LogActivity(0, Describe(Application) & " script maps set to .NET " & NETVersion)
        End Sub

        ''' <summary>
        ''' Makes the application's own site ("CylaTia WebMail" for MEWebMail) when it is missing:
        ''' its folder under Bin, CylaTiaAppPool, IME_USER as anonymous user, default.aspx, session
        ''' state, host header "webmail" on port 80. Then, when asked and the run is not silent,
        ''' opens the host headers dialog for it. Returns 1 when the site exists.
        ''' </summary>
        Public Function EnsureWebSiteExists(ByVal ApplicationAlias As String, ByVal Password As String, ByVal bConfigureHostHeaders As Boolean) As Integer
            ' For example, "MEWebMail" gives "WebMail", which is used for the lookup, the host
            ' header "webmail" and the new site name "CylaTia WebMail".
            Dim strAppName As String = AppSiteName(ApplicationAlias)
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                ' The lookup uses strAppName, while the site created is named "CylaTia " followed
                ' by it.
                If manager.GetArbitrarySiteByName(strAppName) Is Nothing Then
                    ' The framework is detected before the site exists, for the CylaTiaAppPool
                    ' pool that the new site will run in.
                    Dim strVersion As String = DetectASPNetEnvironment("CylaTiaAppPool", "", "").ASPNetSiteFrameworkVersion
                    ' The site's folder comes from column 2 of WebApps, the alias's folder under
                    ' Bin.
                    Dim site As IWebSite = manager.AddSite("CylaTia " & strAppName, GetApplicationDirectory(WebAppColumn(ApplicationAlias, 2)), "CylaTiaAppPool")
                    ' The binding is http on port 80, with "" as the address argument and the
                    ' lower-case name as host header, e.g. "webmail".
                    site.AddBinding("http", 80, "", LCase(strAppName))
                    ' The first application is taken as the site root, as FindApplications does.
                    Dim root As IApplication = site.Applications.First()
                    root.FrameworkVersion = strVersion
                    root.SetAnonymousUser("IME_USER", Password)
                    root.AddDefaultDocument("default.aspx")
                    root.AllowSessionState = True
                    ' The version, anonymous user, default document and session state are all
                    ' written by this one commit.
                    manager.CommitChanges()
                    LogActivity(0, "Created web site " & site.Name & " (" & site.Identifier & ") with host header " & LCase(strAppName))
                Else
                    ' An existing site is left unchanged.
                    LogActivity(0, "Web site " & manager.GetArbitrarySiteByName(strAppName).Name & " exists")
                End If
            End Using

            ' The dialog is skipped when the command line ends in "/S" (any case), so silent runs
            ' do not wait for input. The site was already made or found above, and the result is 1
            ' either way.
            If bConfigureHostHeaders And UCase(Right(CommandLine(), 2)) <> "/S" Then
                ' Using disposes the form once ShowDialog returns.
                Using frmHosts As New Global.LanreFen.frmIISHostHeaders
                    frmHosts.MEAppName = strAppName
                    frmHosts.ShowDialog()
                End Using
            End If
            Return 1
        End Function

        ''' <summary>Removes the application's own site that EnsureWebSiteExists makes, when it exists.</summary>
        Public Function RemoveWebSite(ByVal ApplicationAlias As String) As Integer
            ' The name is built the same way EnsureWebSiteExists names the site it creates, e.g.
            ' "CylaTia Stats" for MEStats.
            Dim strSiteName As String = "CylaTia " & AppSiteName(ApplicationAlias)
            Using manager As IWebServerManager = GetWebServerManagerFactory().InstantiateManager()
                ' This is an exact key lookup in Sites, unlike the GetArbitrarySiteByName lookup
                ' in EnsureWebSiteExists.
                If Not manager.Sites.ContainsKey(strSiteName) Then
                    LogActivity(0, "Web site " & strSiteName & " does not exist; nothing removed")
                    Return 0
                End If
                manager.RemoveSite(strSiteName)
                manager.CommitChanges()
            End Using
            LogActivity(0, "Removed web site " & strSiteName)
            Return 1
        End Function

        ''' <summary>"(All Unassigned)" for no address.</summary>
        Public Function GetIPAddressDisplayValue(ByVal IPAddress As String) As String
            If Len(IPAddress) = 0 Or IPAddress = "0.0.0.0" Then Return "(All Unassigned)"
            Return IPAddress
        End Function

        Public Function GetIPAddressDataValue(ByVal DisplayValue As String) As String
            ' Surrounding spaces are ignored both when comparing and in the returned address.
            If Trim(DisplayValue) = "(All Unassigned)" Then Return ""
            Return Trim(DisplayValue)
        End Function

        ''' <summary>Logs the ProgIDs of the COM+ application's components.</summary>
        Public Sub ShowDLLsInPackage(ByVal PackageName As String)
            ' Every call on the catalog is late-bound COM. Any failure, including a missing
            ' COMAdmin class, stops the listing and is logged instead of thrown.
            Try
                Dim catalog As Object = CreateObject("COMAdmin.COMAdminCatalog")
                Dim applications As Object = catalog.GetCollection("Applications")
                ' A COM+ catalog collection must be populated before it can be enumerated. The
                ' same holds for Components below.
                applications.Populate()
                For Each application As Object In applications
                    ' Names are compared ignoring case, so each application of that name is
                    ' listed. application.Key selects its own Components collection.
                    If UCase(application.Name) = UCase(PackageName) Then
                        Dim components As Object = applications.GetCollection("Components", application.Key)
                        components.Populate()
                        For Each component As Object In components
                            LogActivity(0, PackageName & ": " & component.Name)
                        Next
                    End If
                Next
            Catch ex As Exception
                LogActivity(0, "Unable to read the COM+ application " & PackageName & ": " & ex.Message)
            End Try
        End Sub

    End Module

End Namespace
