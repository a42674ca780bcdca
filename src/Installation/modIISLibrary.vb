Imports CylaTia.Administration.Web.Servers

Namespace Global.CylaTia.Installation

    Public Enum MeeformMode
        Add = 0
        Edit = 1
        Delete = 2
        View = 3
    End Enum

    Public Enum MEresult
        Failure = 0
        Success = 1
    End Enum

    Public Class ASPNetEnvironment
        Public ASPNetSiteFrameworkVersion As String
        Public ASPNetSiteFrameworkPlatform As String

        Public Function GetMajorVersionNumber() As Integer
            Throw New NotImplementedException("issue 5")
        End Function
    End Class

    Public Module modIISLibrary

        Public Function GetWebServerManagerFactory() As IWebServerManagerFactory
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function ConfigurableWebServerIsAvailable() As Boolean
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function IIS_6_Installed() As Boolean
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function IIS_7_Installed() As Boolean
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function IIS_UsesAppPools() As Boolean
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function WebSiteExists(ByVal SiteIdentifier As String) As Boolean
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function SiteAliasExists(ByVal ApplicationAlias As String) As Boolean
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function FindApplications(ByVal Manager As IWebServerManager, ByVal ApplicationAlias As String, ByVal bAllSites As Boolean) As List(Of IApplication)
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function CreateWebDirectory(ByVal SiteIdentifier As String, ByVal ApplicationAlias As String, ByVal PhysicalPath As String, ByVal bIsApplication As Boolean, ByVal AppPoolName As String) As Integer
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function RemoveWebDirectory(ByVal SiteIdentifier As String, ByVal ApplicationAlias As String) As Integer
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function AppPoolExists(ByVal AppPoolName As String) As Boolean
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function CreateNewAppPool(ByVal AppPoolName As String, ByVal UserName As String, ByVal Password As String, ByVal NETVersion As String) As Integer
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function SetAppPoolIdentity(ByVal AppPoolName As String, ByVal UserName As String, ByVal Password As String) As Integer
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function SetAppPoolState(ByVal AppPoolName As String, ByVal State As String) As Integer
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function SetAllWebSiteProxyAccounts(ByVal ApplicationAlias As String, ByVal ProxyPassword As String, ByVal bSetProxy As Boolean, ByVal bIIS6 As Boolean, ByVal UserName As String, ByVal Password As String, ByVal bApplyToApplication As Boolean) As Integer
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function SetApplicationWebSiteProxyAccount(ByVal ApplicationAlias As String, ByVal ProxyPassword As String, ByVal bSetProxy As Boolean, ByVal bIIS6 As Boolean, ByVal UserName As String, ByVal Password As String, ByVal bApplyToApplication As Boolean) As Integer
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function SetWebSiteDirectoryAccess(ByVal SiteIdentifier As String, ByVal Account As String) As Integer
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function SetDefaultDocument(ByVal SiteIdentifier As String, ByVal ApplicationAlias As String, ByVal Document As String) As Integer
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function SetWebAllowSessionState(ByVal SiteIdentifier As String, ByVal ApplicationAlias As String) As Integer
            Throw New NotImplementedException("issue 5")
        End Function

        Public Sub SetAllWebSiteVirtualDirectoryPaths(ByVal ApplicationAlias As String, ByVal NETVersion As String)
            Throw New NotImplementedException("issue 5")
        End Sub

        Public Sub UpdateAllVirtualDirectoryNetVersion(ByVal ApplicationAlias As String, ByVal NETVersion As String)
            Throw New NotImplementedException("issue 5")
        End Sub

        Public Function GetCurrentASPNETVersion(ByVal ApplicationAlias As String) As String
            Throw New NotImplementedException("issue 5")
        End Function

        Public Sub ConfigureVirtualDirectoryFrameworkSiteMaps(ByVal Manager As IWebServerManager, ByVal Application As IApplication, ByVal NETVersion As String)
            Throw New NotImplementedException("issue 5")
        End Sub

        Public Function EnsureWebSiteExists(ByVal ApplicationAlias As String, ByVal Password As String, ByVal bConfigureHostHeaders As Boolean) As Integer
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function GetWebConfigPath(ByVal ApplicationName As String) As String
            Throw New NotImplementedException("issue 5")
        End Function

        Public Sub SetWebConfigIdentity(ByVal WebConfigPath As String, ByVal ApplicationName As String)
            Throw New NotImplementedException("issue 5")
        End Sub

        Public Sub SetWebConfigVersion(ByVal NETVersion As String, ByVal WebConfigPath As String)
            Throw New NotImplementedException("issue 5")
        End Sub

        Public Sub SetFrameworkVersionForWebMailHandler(ByVal WebConfigPath As String, ByVal NETVersion As String)
            Throw New NotImplementedException("issue 5")
        End Sub

        Public Sub SetFrameworkVersionForProtocolsHandler(ByVal WebConfigPath As String, ByVal NETVersion As String)
            Throw New NotImplementedException("issue 5")
        End Sub

        Public Sub CheckISAPIAccess(ByVal bEnable As Boolean)
            Throw New NotImplementedException("issue 5")
        End Sub

        Public Function ASPXIsAvailable() As Boolean
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function HasISAPIDLL(ByVal FrameworkFolder As String) As Boolean
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function EnableFrameworkVersionExtension(ByVal NETVersion As String, ByVal Platform As String) As Integer
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function IsNet35Installed() As Boolean
            Throw New NotImplementedException("issue 5")
        End Function

        Public Sub SetupNetEnv(ByVal Password As String)
            Throw New NotImplementedException("issue 5")
        End Sub

        Public Function GetIPAddressDisplayValue(ByVal IPAddress As String) As String
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function GetIPAddressDataValue(ByVal DisplayValue As String) As String
            Throw New NotImplementedException("issue 5")
        End Function

        Public Sub ShowDLLsInPackage(ByVal PackageName As String)
            Throw New NotImplementedException("issue 5")
        End Sub

        Public Function DetectASPNetEnvironment(ByVal AppPoolName As String, ByVal NETVersion As String, ByVal Platform As String) As ASPNetEnvironment
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function LoadASPNetGlobalDefaultsFromAppPool(ByVal AppPoolName As String, ByVal NETVersion As String, ByVal Platform As String) As ASPNetEnvironment
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function GetASPNETIdentity(ByVal NETVersion As String, ByVal Platform As String, ByVal ServiceAccount As String) As String
            Throw New NotImplementedException("issue 5")
        End Function

        Public Function SetASPNetIdentity(ByVal ApplicationName As String, ByVal Account As String, ByVal Password As String, ByVal Identity As String, ByVal bSetAppPool As Boolean, ByVal bSilent As Boolean) As Integer
            Throw New NotImplementedException("issue 5")
        End Function

    End Module

End Namespace
