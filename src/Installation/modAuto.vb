Namespace Global.CylaTia.Installation

    Public Module modAuto

        Public Function SetRegistryAccess(ByVal Account As String, ByVal ServerName As String, ByVal KeyName As String, ByVal Access As String) As Integer
            Throw New NotImplementedException("issue 4")
        End Function

        Public Sub FailSafeRegistryPerms(ByVal Account As String)
            Throw New NotImplementedException("issue 4")
        End Sub

    End Module

End Namespace
