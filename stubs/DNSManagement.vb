' Stand-in for the DNS server (CylaTia.Platform.DNSManagement): keeps zones and their records in
' one state file under %Windir%.
Namespace Global.CylaTia.Platform

    Public Class DNSManagement

        Public ReadOnly Property IsConnected As Boolean
            Get
                Throw New NotImplementedException("issue 6")
            End Get
        End Property

        Public Sub Connect(ByVal ServerName As String)
            Throw New NotImplementedException("issue 6")
        End Sub

        Public Sub CreateZone(ByVal ZoneName As String, ByVal Options As Object)
            Throw New NotImplementedException("issue 6")
        End Sub

    End Class

End Namespace
