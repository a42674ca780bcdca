Namespace Global.CylaTia.Installation

    Public Module modPatch

        Public Sub PatchHostingController(ByVal bShowUI As Boolean)
            Throw New NotImplementedException("issue 7")
        End Sub

        Public Sub ApplyPatches()
            Throw New NotImplementedException("issue 7")
        End Sub

        Public Sub FixAVKeys()
            Throw New NotImplementedException("issue 7")
        End Sub

        Public Sub FixAntiSpamKeys()
            Throw New NotImplementedException("issue 7")
        End Sub

        Public Sub CreateGreyListExclusions()
            Throw New NotImplementedException("issue 7")
        End Sub

    End Module

End Namespace
