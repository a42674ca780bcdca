Imports CylaTia.Administration.Web.Servers

Namespace Global.CylaTia.Installation

    Public Class AutoDiscover

        Public Shared Function ConfigureAutodiscoveryForDomain(ByVal Factory As IWebServerManagerFactory, ByVal DomainName As String, ByVal DNS As CylaTia.Platform.DNSManagement, ByVal ComputerName As String, ByRef NetworkHost As String) As Integer
            Throw New NotImplementedException("issue 6")
        End Function

    End Class

End Namespace
