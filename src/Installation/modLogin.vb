Namespace Global.CylaTia.Installation

    Public Enum NetUserError
        NERR_Success = 0
        NERR_UserExists = 2224
    End Enum

    Public Module modLogin

        Public PasswordChangeAttemptCount As Integer

        Public Function AddUserAccount(ByVal ServerName As String, ByVal UserName As String, ByVal Password As String, ByVal FullName As String, ByVal Comment As String) As Integer
            Throw New NotImplementedException("issue 4")
        End Function

        Public Function ChangePassword(ByVal UserName As String, ByVal ServerName As String, ByVal OldPassword As String, ByVal NewPassword As String, ByVal bShowErrors As Boolean) As Integer
            Throw New NotImplementedException("issue 4")
        End Function

        Public Function AddLogonToGroup(ByVal UserName As String, ByVal GroupName As String) As Integer
            Throw New NotImplementedException("issue 4")
        End Function

        Public Function AddLogonToGroup_Ex(ByVal UserName As String, ByVal GroupName As String) As Integer
            Throw New NotImplementedException("issue 4")
        End Function

        Public Function CreateWindowsGroup(ByVal GroupName As String) As Integer
            Throw New NotImplementedException("issue 4")
        End Function

        Public Sub SetUserPrivileges(ByVal UserName As String)
            Throw New NotImplementedException("issue 4")
        End Sub

        Public Sub SetAdminPrivileges(ByVal UserName As String)
            Throw New NotImplementedException("issue 4")
        End Sub

        Public Sub SetServicePrivileges(ByVal UserName As String, ByVal Flags As Integer)
            Throw New NotImplementedException("issue 4")
        End Sub

        Public Function AddUserToIIS_WPG(ByVal UserName As String) As Integer
            Throw New NotImplementedException("issue 4")
        End Function

        Public Function AddUserToIIS_IUSRS(ByVal UserName As String) As Integer
            Throw New NotImplementedException("issue 4")
        End Function

        Public Sub ChangeUsernameofServicesWithExclusion(ByVal Account As String, ByVal Password As String, ByVal ExcludedServices As String)
            Throw New NotImplementedException("issue 4")
        End Sub

    End Module

End Namespace
