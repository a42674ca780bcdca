Namespace Global.CylaTia.Installation

    Public Module modMain

        Public Sub ClearBlockFiles()
            Throw New NotImplementedException("issue 7")
        End Sub

        Public Sub MMCClean()
            Throw New NotImplementedException("issue 7")
        End Sub

        Public Sub MMCRegister()
            Throw New NotImplementedException("issue 7")
        End Sub

        Public Sub MMCRemove()
            Throw New NotImplementedException("issue 7")
        End Sub

        Public Sub RemoveCylaTia()
            Throw New NotImplementedException("issue 7")
        End Sub

    End Module

End Namespace
