' Stand-in for IIS and the web-server administration library over it
' (CylaTia.Administration.Web.Servers): the interfaces the program uses, implemented over an
' IIS-style applicationHost.config under %Windir%\System32\inetsrv\config.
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
    End Interface

    Public Interface IWebSite
        ReadOnly Property Identifier As String
        ReadOnly Property Name As String
        ReadOnly Property Bindings As ICollection(Of IBinding)
        Sub AddBinding(ByVal protocol As String, ByVal port As Integer, ByVal ipAddress As String, ByVal host As String)
        Sub AddBinding(ByVal bindingInformation As String, ByVal certificateHash As Byte(), ByVal certificateStoreName As String, ByVal sslFlags As Integer)
        Function GetHttpBinding(ByVal protocol As String, ByVal port As Integer, ByVal ipAddress As String, ByVal host As String) As IBinding
        Sub RemoveBinding(ByVal binding As IBinding)
    End Interface

    Public Interface IBinding
        Property Host As String
        ReadOnly Property EndPoint As IPEndPoint
    End Interface

    Public Interface IApplication
        ReadOnly Property Path As String
    End Interface
End Namespace
