' Stand-in for IIS and the web-server administration library over it
' (CylaTia.Administration.Web.Servers): the interfaces the program uses, implemented over an
' IIS-style applicationHost.config under %Windir%\System32\inetsrv\config (stubs/IISServer.vb).
Imports System.Net

Namespace Global.CylaTia.Administration.Web.Servers
    Public Interface IWebServerManagerFactory
        Function InstantiateManager() As IWebServerManager
    End Interface

    Public Interface IWebServerManager
        Inherits IDisposable
        ReadOnly Property Sites As IDictionary(Of String, IWebSite)
        ReadOnly Property DefaultSite As IWebSite
        Function GetArbitrarySiteByName(ByVal name As String) As IWebSite
        Sub CommitChanges()
        Function AddSite(ByVal name As String, ByVal physicalPath As String, ByVal applicationPool As String) As IWebSite
        Sub RemoveSite(ByVal name As String)
        ReadOnly Property ApplicationPools As IDictionary(Of String, IApplicationPool)
        Function AddApplicationPool(ByVal name As String) As IApplicationPool
        Sub RemoveApplicationPool(ByVal name As String)
        ReadOnly Property IsapiRestrictions As IList(Of IIsapiRestriction)
        Function AddIsapiRestriction(ByVal path As String, ByVal description As String) As IIsapiRestriction
    End Interface

    Public Interface IWebSite
        ReadOnly Property Identifier As String
        ReadOnly Property Name As String
        ReadOnly Property Bindings As ICollection(Of IBinding)
        Sub AddBinding(ByVal protocol As String, ByVal port As Integer, ByVal ipAddress As String, ByVal host As String)
        Sub AddBinding(ByVal bindingInformation As String, ByVal certificateHash As Byte(), ByVal certificateStoreName As String, ByVal sslFlags As Integer)
        Function GetHttpBinding(ByVal protocol As String, ByVal port As Integer, ByVal ipAddress As String, ByVal host As String) As IBinding
        Sub RemoveBinding(ByVal binding As IBinding)
        ''' <summary>The site's applications and virtual directories, the root ("/") first.</summary>
        ReadOnly Property Applications As ICollection(Of IApplication)
        Function AddApplication(ByVal path As String, ByVal physicalPath As String, ByVal isApplication As Boolean, ByVal applicationPool As String) As IApplication
        Sub RemoveApplication(ByVal application As IApplication)
        Sub AllowUser(ByVal account As String)
    End Interface

    Public Interface IBinding
        Property Host As String
        ReadOnly Property EndPoint As IPEndPoint
        ReadOnly Property Protocol As String
    End Interface

    ''' <summary>An application or a virtual directory of a site.</summary>
    Public Interface IApplication
        ReadOnly Property Path As String
        ReadOnly Property Site As IWebSite
        ReadOnly Property IsApplication As Boolean
        Property PhysicalPath As String
        Property ApplicationPool As String
        Property FrameworkVersion As String
        ReadOnly Property AnonymousUserName As String
        Sub SetAnonymousUser(ByVal userName As String, ByVal password As String)
        ReadOnly Property DefaultDocuments As IList(Of String)
        Sub AddDefaultDocument(ByVal document As String)
        Property AllowSessionState As Boolean
    End Interface

    Public Interface IApplicationPool
        ReadOnly Property Name As String
        Property ManagedRuntimeVersion As String
        Sub SetIdentity(ByVal userName As String, ByVal password As String)
        ''' <summary>"Started" or "Stopped".</summary>
        Property State As String
    End Interface

    ''' <summary>An entry of the ISAPI and CGI restriction list.</summary>
    Public Interface IIsapiRestriction
        ReadOnly Property Path As String
        Property Allowed As Boolean
    End Interface
End Namespace
