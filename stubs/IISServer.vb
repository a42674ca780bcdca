' Stand-in for IIS: the CylaTia.Administration.Web.Servers implementation. The state is one
' IIS-style applicationHost.config under %Windir%\System32\inetsrv\config: app pools, sites with
' their bindings, applications and virtual directories, the ISAPI restriction list, and the
' per-directory settings (anonymous user, default documents, session state, authorization) in
' <location> elements. InstantiateManager reads it; CommitChanges writes it back.
Imports System.Net

Namespace Global.CylaTia.Administration.Web.Servers

    Public Class WebServerManagerFactory
        Implements IWebServerManagerFactory

        Public Shared Function ConfigurationPath(Optional ByVal windowsFolder As String = Nothing) As String
            Return Path.Combine(If(windowsFolder, Environment.GetEnvironmentVariable("Windir")), "System32", "inetsrv", "config", "applicationHost.config")
        End Function

        Public Function InstantiateManager() As IWebServerManager Implements IWebServerManagerFactory.InstantiateManager
            Return New WebServerManager(ConfigurationPath())
        End Function

        ''' <summary>
        ''' The fresh machine's IIS: DefaultAppPool, "Default Web Site" (id 1, *:80) and
        ''' "CylaTia Protocols" (id 2, this machine's name on port 80, in CylaTiaEASPool), the
        ''' MEMobile application, the ASP.NET ISAPI entries, the web apps' web.config files and the
        ''' InetStp and .NET setup registry values. Also seeds the COM+ catalogue.
        ''' </summary>
        Public Shared Sub Seed(ByVal root As String)
            Dim windows As String = StandInMachine.WindowsFolder(root)
            Dim bin As String = Path.Combine(StandInMachine.ProductFolder(root), "Bin")
            Dim wwwroot As String = Path.Combine(root, "inetpub", "wwwroot")
            StandInMachine.Touch(Path.Combine(wwwroot, "iisstart.htm"))

            Dim doc As New XDocument(
                New XElement("configuration",
                    New XElement("system.applicationHost",
                        New XElement("applicationPools",
                            New XElement("add", New XAttribute("name", "DefaultAppPool"), New XAttribute("managedRuntimeVersion", "v4.0"), New XAttribute("state", "Started"),
                                New XElement("processModel", New XAttribute("identityType", "ApplicationPoolIdentity")))),
                        New XElement("sites",
                            SiteElement("Default Web Site", "1", wwwroot, "DefaultAppPool", "*:80:"),
                            SiteElement("CylaTia Protocols", "2", Path.Combine(bin, "NetProtocol"), "CylaTiaEASPool", "*:80:" & Environment.MachineName))),
                    New XElement("system.webServer",
                        New XElement("security",
                            New XElement("isapiCgiRestriction",
                                IsapiElement(Path.Combine(windows, "Microsoft.NET", "Framework", "v4.0.30319", "aspnet_isapi.dll"), "ASP.NET v4.0.30319", True),
                                IsapiElement(Path.Combine(windows, "Microsoft.NET", "Framework", "v2.0.50727", "aspnet_isapi.dll"), "ASP.NET v2.0.50727", False))))))
            doc.Root.Element("system.applicationHost").Element("sites").Elements("site").First().Element("application").AddAfterSelf(
                New XElement("application", New XAttribute("path", "/MEMobile"), New XAttribute("applicationPool", "CylaTiaAppPool"),
                    New XElement("virtualDirectory", New XAttribute("path", "/"), New XAttribute("physicalPath", Path.Combine(bin, "NetMobile")))))
            Dim config As String = ConfigurationPath(windows)
            Directory.CreateDirectory(Path.GetDirectoryName(config))
            doc.Save(config)

            For Each app As String In {"NetWebMail", "NetWebAdmin", "NetMobile", "NetProtocol", "WebStats"}
                Dim handlers As New XElement("handlers")
                If app = "NetWebMail" Then handlers.Add(HandlerElement("http-bind", "http-bind/*", "v2.0"))
                If app = "NetProtocol" Then handlers.Add(HandlerElement("protocol-handler", "*.pro", "v2.0"))
                Dim webConfig As New XDocument(New XElement("configuration",
                    New XElement("system.web",
                        New XElement("compilation", New XAttribute("debug", "false")),
                        New XElement("identity", New XAttribute("impersonate", "true"))),
                    New XElement("system.webServer", handlers)))
                webConfig.Save(Path.Combine(bin, app, "web.config"))
            Next

            Using hive As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
                Using key As Microsoft.Win32.RegistryKey = hive.CreateSubKey("SOFTWARE\Microsoft\InetStp")
                    key.SetValue("MajorVersion", 8, Microsoft.Win32.RegistryValueKind.DWord)
                    key.SetValue("MinorVersion", 5, Microsoft.Win32.RegistryValueKind.DWord)
                    key.SetValue("PathWWWRoot", wwwroot)
                End Using
                Using key As Microsoft.Win32.RegistryKey = hive.CreateSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v3.5")
                    key.SetValue("Install", 1, Microsoft.Win32.RegistryValueKind.DWord)
                End Using
                Using key As Microsoft.Win32.RegistryKey = hive.CreateSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full")
                    key.SetValue("Release", 378389, Microsoft.Win32.RegistryValueKind.DWord)
                End Using
            End Using

            Global.COMAdmin.COMAdminCatalog.Seed(root)
        End Sub

        ''' <summary>A site with its root application; binding Nothing for none.</summary>
        Friend Shared Function SiteElement(ByVal name As String, ByVal id As String, ByVal physicalPath As String, ByVal pool As String, ByVal binding As String) As XElement
            Return New XElement("site", New XAttribute("name", name), New XAttribute("id", id),
                New XElement("application", New XAttribute("path", "/"), New XAttribute("applicationPool", pool),
                    New XElement("virtualDirectory", New XAttribute("path", "/"), New XAttribute("physicalPath", physicalPath))),
                New XElement("bindings", If(binding Is Nothing, Nothing, New XElement("binding", New XAttribute("protocol", "http"), New XAttribute("bindingInformation", binding)))))
        End Function

        Private Shared Function IsapiElement(ByVal file As String, ByVal description As String, ByVal allowed As Boolean) As XElement
            Return New XElement("add", New XAttribute("path", file), New XAttribute("allowed", If(allowed, "true", "false")), New XAttribute("description", description))
        End Function

        Private Shared Function HandlerElement(ByVal name As String, ByVal handlerPath As String, ByVal version As String) As XElement
            Return New XElement("add", New XAttribute("name", name), New XAttribute("path", handlerPath), New XAttribute("verb", "*"),
                                New XAttribute("preCondition", "integratedMode,runtimeVersion" & version))
        End Function
    End Class

    Friend Class WebServerManager
        Implements IWebServerManager

        Private ReadOnly mPath As String
        Friend ReadOnly Doc As XDocument
        Private ReadOnly mSites As New Dictionary(Of String, IWebSite)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mPools As New Dictionary(Of String, IApplicationPool)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal configPath As String)
            mPath = configPath
            Doc = XDocument.Load(configPath)
            For Each site As XElement In Section("system.applicationHost/sites").Elements("site").OrderBy(Function(s) CInt(s.@id))
                mSites(site.@name) = New WebSite(Me, site)
            Next
            For Each pool As XElement In Section("system.applicationHost/applicationPools").Elements("add")
                mPools(pool.@name) = New ApplicationPool(pool)
            Next
        End Sub

        ''' <summary>The element at a "/"-separated path under the given parent (default: the
        ''' configuration), made when missing.</summary>
        Friend Function Section(ByVal sectionPath As String, Optional ByVal parent As XElement = Nothing) As XElement
            Dim current As XElement = If(parent, Doc.Root)
            For Each part As String In sectionPath.Split("/"c)
                Dim child As XElement = current.Element(part)
                If child Is Nothing Then
                    child = New XElement(part)
                    current.Add(child)
                End If
                current = child
            Next
            Return current
        End Function

        ''' <summary>The settings of one location (e.g. "Default Web Site/MEWebMail").</summary>
        Friend Function Location(ByVal locationPath As String, ByVal sectionPath As String, ByVal create As Boolean) As XElement
            Dim loc As XElement = Doc.Root.Elements("location").FirstOrDefault(Function(l) String.Equals(l.@path, locationPath, StringComparison.OrdinalIgnoreCase))
            If loc Is Nothing Then
                If Not create Then Return Nothing
                loc = New XElement("location", New XAttribute("path", locationPath))
                Doc.Root.Add(loc)
            End If
            If Not create Then
                Dim current As XElement = loc
                For Each part As String In sectionPath.Split("/"c)
                    current = current.Element(part)
                    If current Is Nothing Then Return Nothing
                Next
                Return current
            End If
            Return Section(sectionPath, loc)
        End Function

        ''' <summary>Removes the settings of a location and of the locations below it.</summary>
        Friend Sub RemoveLocation(ByVal locationPath As String)
            Doc.Root.Elements("location").Where(Function(l) String.Equals(l.@path, locationPath, StringComparison.OrdinalIgnoreCase) OrElse
                                                    l.@path.StartsWith(locationPath & "/", StringComparison.OrdinalIgnoreCase)).Remove()
        End Sub

        Public ReadOnly Property Sites As IDictionary(Of String, IWebSite) Implements IWebServerManager.Sites
            Get
                Return mSites
            End Get
        End Property

        Public ReadOnly Property DefaultSite As IWebSite Implements IWebServerManager.DefaultSite
            Get
                Return mSites.Values.FirstOrDefault(Function(s) s.Identifier = "1")
            End Get
        End Property

        Public Function GetArbitrarySiteByName(ByVal name As String) As IWebSite Implements IWebServerManager.GetArbitrarySiteByName
            If String.IsNullOrEmpty(name) Then Return Nothing
            Return mSites.Values.FirstOrDefault(Function(s) s.Name.IndexOf(name, StringComparison.OrdinalIgnoreCase) >= 0)
        End Function

        Public Function AddSite(ByVal name As String, ByVal physicalPath As String, ByVal applicationPool As String) As IWebSite Implements IWebServerManager.AddSite
            Dim id As Integer = 1
            For Each site As IWebSite In mSites.Values
                id = Math.Max(id, CInt(site.Identifier) + 1)
            Next
            Dim element As XElement = WebServerManagerFactory.SiteElement(name, CStr(id), physicalPath, applicationPool, Nothing)
            Section("system.applicationHost/sites").Add(element)
            Dim newSite As New WebSite(Me, element)
            mSites(name) = newSite
            Return newSite
        End Function

        ''' <summary>Removes the site, its applications and the settings of its locations.</summary>
        Public Sub RemoveSite(ByVal name As String) Implements IWebServerManager.RemoveSite
            Dim site As IWebSite = Nothing
            If mSites.TryGetValue(name, site) Then
                DirectCast(site, WebSite).Element.Remove()
                mSites.Remove(name)
                RemoveLocation(name)
            End If
        End Sub

        Public ReadOnly Property ApplicationPools As IDictionary(Of String, IApplicationPool) Implements IWebServerManager.ApplicationPools
            Get
                Return mPools
            End Get
        End Property

        Public Function AddApplicationPool(ByVal name As String) As IApplicationPool Implements IWebServerManager.AddApplicationPool
            Dim element As New XElement("add", New XAttribute("name", name), New XAttribute("managedRuntimeVersion", ""), New XAttribute("state", "Started"),
                                        New XElement("processModel", New XAttribute("identityType", "ApplicationPoolIdentity")))
            Section("system.applicationHost/applicationPools").Add(element)
            Dim pool As New ApplicationPool(element)
            mPools(name) = pool
            Return pool
        End Function

        Public Sub RemoveApplicationPool(ByVal name As String) Implements IWebServerManager.RemoveApplicationPool
            Dim pool As IApplicationPool = Nothing
            If mPools.TryGetValue(name, pool) Then
                DirectCast(pool, ApplicationPool).Element.Remove()
                mPools.Remove(name)
            End If
        End Sub

        Public ReadOnly Property IsapiRestrictions As IList(Of IIsapiRestriction) Implements IWebServerManager.IsapiRestrictions
            Get
                ' Reading this property, like the other getters that go through Section, adds any
                ' missing section elements to the document, and CommitChanges then writes them
                ' out; reading IIS configuration leaves the file unchanged.
                Return Section("system.webServer/security/isapiCgiRestriction").Elements("add").Select(Function(e) CType(New IsapiRestriction(e), IIsapiRestriction)).ToList()
            End Get
        End Property

        Public Function AddIsapiRestriction(ByVal restrictionPath As String, ByVal description As String) As IIsapiRestriction Implements IWebServerManager.AddIsapiRestriction
            Dim element As New XElement("add", New XAttribute("path", restrictionPath), New XAttribute("allowed", "false"), New XAttribute("description", description))
            Section("system.webServer/security/isapiCgiRestriction").Add(element)
            Return New IsapiRestriction(element)
        End Function

        Public Sub CommitChanges() Implements IWebServerManager.CommitChanges
            For Each site As WebSite In mSites.Values
                site.SaveBindings()
            Next
            Doc.Save(mPath)
        End Sub

        ' Drops what was read; changes not committed are lost, as with IIS.
        Public Sub Dispose() Implements IDisposable.Dispose
            mSites.Clear()
            mPools.Clear()
        End Sub
    End Class

    Friend Class WebSite
        Implements IWebSite

        Private ReadOnly mManager As WebServerManager
        Friend ReadOnly Element As XElement
        Private ReadOnly mBindings As New List(Of IBinding)

        Public Sub New(ByVal manager As WebServerManager, ByVal element As XElement)
            mManager = manager
            Me.Element = element
            For Each binding As XElement In manager.Section("bindings", element).Elements("binding")
                mBindings.Add(New Binding(binding))
            Next
        End Sub

        Friend ReadOnly Property Manager As WebServerManager
            Get
                Return mManager
            End Get
        End Property

        Friend Sub SaveBindings()
            For Each binding As Binding In mBindings
                binding.Save()
            Next
        End Sub

        Public ReadOnly Property Identifier As String Implements IWebSite.Identifier
            Get
                Return Element.@id
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IWebSite.Name
            Get
                Return Element.@name
            End Get
        End Property

        Public ReadOnly Property Bindings As ICollection(Of IBinding) Implements IWebSite.Bindings
            Get
                Return mBindings.AsReadOnly()
            End Get
        End Property

        Private Sub AddBindingElement(ByVal element As XElement)
            mManager.Section("bindings", Me.Element).Add(element)
            mBindings.Add(New Binding(element))
        End Sub

        Public Sub AddBinding(ByVal protocol As String, ByVal port As Integer, ByVal ipAddress As String, ByVal host As String) Implements IWebSite.AddBinding
            AddBindingElement(New XElement("binding", New XAttribute("protocol", protocol),
                                           New XAttribute("bindingInformation", Binding.AddressText(Binding.ParseAddress(ipAddress)) & ":" & port & ":" & host)))
        End Sub

        Public Sub AddBinding(ByVal bindingInformation As String, ByVal certificateHash As Byte(), ByVal certificateStoreName As String, ByVal sslFlags As Integer) Implements IWebSite.AddBinding
            ' Only the config element is written, with the hash as hex text; IIS also registers
            ' the certificate for the end point with HTTP.sys when the change is committed, which
            ' this stub never does.
            AddBindingElement(New XElement("binding", New XAttribute("protocol", "https"), New XAttribute("bindingInformation", bindingInformation),
                                           New XAttribute("certificateHash", BitConverter.ToString(certificateHash).Replace("-", "")),
                                           New XAttribute("certificateStoreName", certificateStoreName), New XAttribute("sslFlags", sslFlags)))
        End Sub

        Public Function GetHttpBinding(ByVal protocol As String, ByVal port As Integer, ByVal ipAddress As String, ByVal host As String) As IBinding Implements IWebSite.GetHttpBinding
            Dim address As IPAddress = Binding.ParseAddress(ipAddress)
            Return mBindings.FirstOrDefault(Function(b) String.Equals(b.Protocol, protocol, StringComparison.OrdinalIgnoreCase) AndAlso b.EndPoint.Port = port _
                                                AndAlso b.EndPoint.Address.Equals(address) AndAlso String.Equals(b.Host, If(host, ""), StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub RemoveBinding(ByVal binding As IBinding) Implements IWebSite.RemoveBinding
            If binding Is Nothing Then Throw New ArgumentNullException("binding")
            DirectCast(binding, Binding).Element.Remove()
            mBindings.Remove(binding)
        End Sub

        Public ReadOnly Property Applications As ICollection(Of IApplication) Implements IWebSite.Applications
            Get
                Dim list As New List(Of IApplication)
                For Each app As XElement In Element.Elements("application")
                    list.Add(New WebApplication(Me, app, Nothing))
                    For Each vdir As XElement In app.Elements("virtualDirectory").Where(Function(v) v.@path <> "/")
                        list.Add(New WebApplication(Me, app, vdir))
                    Next
                Next
                Return list
            End Get
        End Property

        Public Function AddApplication(ByVal appPath As String, ByVal physicalPath As String, ByVal isApplication As Boolean, ByVal applicationPool As String) As IApplication Implements IWebSite.AddApplication
            Dim vdir As New XElement("virtualDirectory", New XAttribute("path", If(isApplication, "/", appPath)), New XAttribute("physicalPath", physicalPath))
            If isApplication Then
                Dim app As New XElement("application", New XAttribute("path", appPath), New XAttribute("applicationPool", If(applicationPool, "")), vdir)
                Element.Elements("application").Last().AddAfterSelf(app)
                Return New WebApplication(Me, app, Nothing)
            End If
            Dim rootApp As XElement = Element.Elements("application").First(Function(a) a.@path = "/")
            rootApp.Add(vdir)
            Return New WebApplication(Me, rootApp, vdir)
        End Function

        Public Sub RemoveApplication(ByVal application As IApplication) Implements IWebSite.RemoveApplication
            Dim app As WebApplication = DirectCast(application, WebApplication)
            mManager.RemoveLocation(Name & app.Path)
            app.OwnElement.Remove()
        End Sub

        Public Sub AllowUser(ByVal account As String) Implements IWebSite.AllowUser
            Dim rules As XElement = mManager.Location(Name, "system.webServer/security/authorization", True)
            If rules.Elements("add").Any(Function(r) String.Equals(r.@users, account, StringComparison.OrdinalIgnoreCase)) Then Exit Sub
            rules.Add(New XElement("add", New XAttribute("accessType", "Allow"), New XAttribute("users", account)))
        End Sub
    End Class

    Friend Class Binding
        Implements IBinding

        Friend ReadOnly Element As XElement
        Private ReadOnly mEndPoint As IPEndPoint
        Private mHost As String

        Public Sub New(ByVal element As XElement)
            Me.Element = element
            ' bindingInformation is "address:port:host"; "*" is every unassigned address.
            Dim parts As String() = element.@bindingInformation.Split(":"c)
            mEndPoint = New IPEndPoint(ParseAddress(parts(0)), CInt(parts(1)))
            mHost = If(parts.Length > 2, parts(2), "")
        End Sub

        Friend Shared Function ParseAddress(ByVal text As String) As IPAddress
            If String.IsNullOrEmpty(text) OrElse text = "*" Then Return IPAddress.Any
            Return IPAddress.Parse(text)
        End Function

        Friend Shared Function AddressText(ByVal address As IPAddress) As String
            If address.Equals(IPAddress.Any) Then Return "*"
            Return address.ToString()
        End Function

        ''' <summary>Writes the end point and host back (the callers change them in place).</summary>
        Friend Sub Save()
            Element.SetAttributeValue("bindingInformation", AddressText(mEndPoint.Address) & ":" & mEndPoint.Port & ":" & mHost)
        End Sub

        Public Property Host As String Implements IBinding.Host
            Get
                Return mHost
            End Get
            Set(ByVal value As String)
                mHost = If(value, "")
            End Set
        End Property

        Public ReadOnly Property EndPoint As IPEndPoint Implements IBinding.EndPoint
            Get
                Return mEndPoint
            End Get
        End Property

        Public ReadOnly Property Protocol As String Implements IBinding.Protocol
            Get
                Return Element.@protocol
            End Get
        End Property
    End Class

    Friend Class WebApplication
        Implements IApplication

        Private ReadOnly mSite As WebSite
        Private ReadOnly mApp As XElement
        Private ReadOnly mVdir As XElement

        ''' <summary>An application (vdir Nothing) or a virtual directory under the application.</summary>
        Public Sub New(ByVal site As WebSite, ByVal app As XElement, ByVal vdir As XElement)
            mSite = site
            mApp = app
            mVdir = vdir
        End Sub

        Friend ReadOnly Property OwnElement As XElement
            Get
                Return If(mVdir, mApp)
            End Get
        End Property

        Private ReadOnly Property RootDirectory As XElement
            Get
                Return If(mVdir, mApp.Elements("virtualDirectory").First(Function(v) v.@path = "/"))
            End Get
        End Property

        Public ReadOnly Property Path As String Implements IApplication.Path
            Get
                If mVdir Is Nothing Then Return mApp.@path
                Return If(mApp.@path = "/", "", mApp.@path) & mVdir.@path
            End Get
        End Property

        Private ReadOnly Property LocationPath As String
            Get
                Return mSite.Name & If(Path = "/", "", Path)
            End Get
        End Property

        Public ReadOnly Property Site As IWebSite Implements IApplication.Site
            Get
                Return mSite
            End Get
        End Property

        Public ReadOnly Property IsApplication As Boolean Implements IApplication.IsApplication
            Get
                Return mVdir Is Nothing
            End Get
        End Property

        Public Property PhysicalPath As String Implements IApplication.PhysicalPath
            Get
                Return RootDirectory.@physicalPath
            End Get
            Set(ByVal value As String)
                RootDirectory.SetAttributeValue("physicalPath", value)
            End Set
        End Property

        Public Property ApplicationPool As String Implements IApplication.ApplicationPool
            Get
                Return mApp.@applicationPool
            End Get
            Set(ByVal value As String)
                mApp.SetAttributeValue("applicationPool", value)
            End Set
        End Property

        Public Property FrameworkVersion As String Implements IApplication.FrameworkVersion
            Get
                Return If(mVdir Is Nothing, If(mApp.@managedRuntimeVersion, ""), "")
            End Get
            Set(ByVal value As String)
                If mVdir Is Nothing Then mApp.SetAttributeValue("managedRuntimeVersion", value)
            End Set
        End Property

        Public ReadOnly Property AnonymousUserName As String Implements IApplication.AnonymousUserName
            Get
                ' Only this exact location is read, with no inheritance from parent paths or from
                ' server-level settings, so an unset location gives "" where IIS would report the
                ' inherited anonymous user.
                Dim anonymous As XElement = mSite.Manager.Location(LocationPath, "system.webServer/security/authentication/anonymousAuthentication", False)
                Return If(anonymous Is Nothing, "", If(anonymous.@userName, ""))
            End Get
        End Property

        Public Sub SetAnonymousUser(ByVal userName As String, ByVal password As String) Implements IApplication.SetAnonymousUser
            Dim anonymous As XElement = mSite.Manager.Location(LocationPath, "system.webServer/security/authentication/anonymousAuthentication", True)
            anonymous.SetAttributeValue("enabled", "true")
            anonymous.SetAttributeValue("userName", userName)
            ' The password goes into the config as given; IIS keeps it encrypted in
            ' applicationHost.config.
            anonymous.SetAttributeValue("password", password)
        End Sub

        Public ReadOnly Property DefaultDocuments As IList(Of String) Implements IApplication.DefaultDocuments
            Get
                ' As with the anonymous user, only this location's own list is read; IIS merges in
                ' the default documents inherited from the server and parent paths, so an unset
                ' location gives an empty list here.
                Dim files As XElement = mSite.Manager.Location(LocationPath, "system.webServer/defaultDocument/files", False)
                If files Is Nothing Then Return New List(Of String)
                Return files.Elements("add").Select(Function(f) f.@value).ToList()
            End Get
        End Property

        Public Sub AddDefaultDocument(ByVal document As String) Implements IApplication.AddDefaultDocument
            If DefaultDocuments.Contains(document, StringComparer.OrdinalIgnoreCase) Then Exit Sub
            mSite.Manager.Location(LocationPath, "system.webServer/defaultDocument", True).SetAttributeValue("enabled", "true")
            mSite.Manager.Location(LocationPath, "system.webServer/defaultDocument/files", True).AddFirst(New XElement("add", New XAttribute("value", document)))
        End Sub

        Public Property AllowSessionState As Boolean Implements IApplication.AllowSessionState
            Get
                Dim session As XElement = mSite.Manager.Location(LocationPath, "system.webServer/asp/session", False)
                ' An unset location reads as False here, while the IIS default for
                ' allowSessionState is true.
                Return session IsNot Nothing AndAlso session.@allowSessionState = "true"
            End Get
            Set(ByVal value As Boolean)
                mSite.Manager.Location(LocationPath, "system.webServer/asp/session", True).SetAttributeValue("allowSessionState", If(value, "true", "false"))
            End Set
        End Property
    End Class

    Friend Class ApplicationPool
        Implements IApplicationPool

        Friend ReadOnly Element As XElement

        Public Sub New(ByVal element As XElement)
            Me.Element = element
        End Sub

        Private ReadOnly Property ProcessModel As XElement
            Get
                If Element.Element("processModel") Is Nothing Then Element.Add(New XElement("processModel"))
                Return Element.Element("processModel")
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IApplicationPool.Name
            Get
                Return Element.@name
            End Get
        End Property

        Public Property ManagedRuntimeVersion As String Implements IApplicationPool.ManagedRuntimeVersion
            Get
                Return If(Element.@managedRuntimeVersion, "")
            End Get
            Set(ByVal value As String)
                Element.SetAttributeValue("managedRuntimeVersion", value)
            End Set
        End Property

        Public Sub SetIdentity(ByVal userName As String, ByVal password As String) Implements IApplicationPool.SetIdentity
            ProcessModel.SetAttributeValue("identityType", "SpecificUser")
            ProcessModel.SetAttributeValue("userName", userName)
            ' The password is written as given; IIS stores a pool identity's password encrypted.
            ProcessModel.SetAttributeValue("password", password)
        End Sub

        Public Property State As String Implements IApplicationPool.State
            Get
                ' State is kept as a config attribute and defaults to "Started" when absent; IIS
                ' reports a pool's state from the running service, not from the configuration
                ' file.
                Return If(Element.@state, "Started")
            End Get
            Set(ByVal value As String)
                Element.SetAttributeValue("state", value)
            End Set
        End Property
    End Class

    Friend Class IsapiRestriction
        Implements IIsapiRestriction

        Private ReadOnly mElement As XElement

        Public Sub New(ByVal element As XElement)
            mElement = element
        End Sub

        Public ReadOnly Property Path As String Implements IIsapiRestriction.Path
            Get
                Return mElement.@path
            End Get
        End Property

        Public Property Allowed As Boolean Implements IIsapiRestriction.Allowed
            Get
                Return mElement.@allowed = "true"
            End Get
            Set(ByVal value As Boolean)
                mElement.SetAttributeValue("allowed", If(value, "true", "false"))
            End Set
        End Property
    End Class

End Namespace
