Imports CylaTia.StandIns

Namespace Global.CylaTia.Installation

    Public Enum NetUserError
        NERR_Success = 0
        NERR_GroupNotFound = 2220
        NERR_UserNotFound = 2221
        NERR_UserExists = 2224
    End Enum

    ''' <summary>
    ''' Local accounts, groups, account rights and service logons, through the Windows security
    ''' host. Results are Windows' codes: 0 is success.
    ''' </summary>
    Public Module modLogin

        ''' <summary>
        ''' The password changes tried since frmMain's last Execute.
        ''' </summary>
        Public PasswordChangeAttemptCount As Integer

        ''' <summary>
        ''' Creates a local account. An account that exists is left as it is and gives
        ''' NERR_UserExists.
        ''' </summary>
        Public Function AddUserAccount(ByVal ServerName As String, ByVal UserName As String, ByVal Password As String, ByVal FullName As String, ByVal Comment As String) As Integer
            AddUserAccount = SecurityHost.AddUser(UserName, Password, FullName, Comment)
            If AddUserAccount = NetUserError.NERR_Success Then
                LogActivity(0, "Created account " & UserName & " on " & ServerName)
            ElseIf AddUserAccount = NetUserError.NERR_UserExists Then
                LogActivity(0, "Account " & UserName & " already exists on " & ServerName)
            End If
        End Function

        ''' <summary>
        ''' Sets the account's password. A failure is logged, and shown when bShowErrors is set.
        ''' </summary>
        Public Function ChangePassword(ByVal UserName As String, ByVal ServerName As String, ByVal OldPassword As String, ByVal NewPassword As String, ByVal bShowErrors As Boolean) As Integer
            PasswordChangeAttemptCount = PasswordChangeAttemptCount + 1
            ChangePassword = SecurityHost.SetPassword(UserName, NewPassword)
            If ChangePassword = NetUserError.NERR_Success Then
                LogActivity(0, "Changed the password of " & UserName & " (attempt " & PasswordChangeAttemptCount & ")")
            Else
                LogActivity(0, "Unable to change the password of " & UserName & " (attempt " & PasswordChangeAttemptCount & "). Error: " & ChangePassword)
                If bShowErrors Then
                    MsgBox("Unable to change the password of " & UserName & ". Error: " & ChangePassword, MsgBoxStyle.Critical, "Error")
                End If
            End If
        End Function

        ''' <summary>
        ''' Adds the account to a local group, named as on a command line (quotes around a name
        ''' with spaces are allowed).
        ''' </summary>
        Public Function AddLogonToGroup(ByVal UserName As String, ByVal GroupName As String) As Integer
            Return AddLogonToGroup_Ex(UserName, GroupName.Trim(""""c))
        End Function

        Public Function AddLogonToGroup_Ex(ByVal UserName As String, ByVal GroupName As String) As Integer
            AddLogonToGroup_Ex = SecurityHost.AddGroupMember(GroupName, UserName)
            Select Case AddLogonToGroup_Ex
                Case NetUserError.NERR_Success
                    LogActivity(0, "Added " & UserName & " to group " & GroupName)
                Case SecurityHost.ERROR_MEMBER_IN_ALIAS
                    LogActivity(0, UserName & " is already a member of group " & GroupName)
                Case Else
                    LogActivity(0, "Unable to add " & UserName & " to group " & GroupName & ". Error: " & AddLogonToGroup_Ex)
            End Select
        End Function

        Public Function CreateWindowsGroup(ByVal GroupName As String) As Integer
            CreateWindowsGroup = SecurityHost.AddGroup(GroupName)
            If CreateWindowsGroup = NetUserError.NERR_Success Then
                LogActivity(0, "Created group " & GroupName)
            Else
                LogActivity(0, "Group " & GroupName & " already exists")
            End If
        End Function

        Private Sub GrantRights(ByVal UserName As String, ByVal ParamArray Rights As String())
            For Each strRight As String In Rights
                SecurityHost.GrantRight(UserName, strRight)
                LogActivity(0, "Granted " & strRight & " to " & UserName)
            Next
        End Sub

        ''' <summary>
        ''' The IIS anonymous (proxy) account: log on locally, from the network and as a batch job.
        ''' </summary>
        Public Sub SetUserPrivileges(ByVal UserName As String)
            GrantRights(UserName, "SeInteractiveLogonRight", "SeNetworkLogonRight", "SeBatchLogonRight")
        End Sub

        ''' <summary>
        ''' The component services and application pool account: network, batch job and service
        ''' logons.
        ''' </summary>
        Public Sub SetAdminPrivileges(ByVal UserName As String)
            GrantRights(UserName, "SeNetworkLogonRight", "SeBatchLogonRight", "SeServiceLogonRight")
        End Sub

        ''' <summary>
        ''' The account the services run under: service and batch job logons. No flag adds to this
        ''' set; the callers pass 0.
        ''' </summary>
        Public Sub SetServicePrivileges(ByVal UserName As String, ByVal Flags As Integer)
            GrantRights(UserName, "SeServiceLogonRight", "SeBatchLogonRight")
        End Sub

        Public Function AddUserToIIS_WPG(ByVal UserName As String) As Integer
            Return AddLogonToGroup_Ex(UserName, "IIS_WPG")
        End Function

        Public Function AddUserToIIS_IUSRS(ByVal UserName As String) As Integer
            Return AddLogonToGroup_Ex(UserName, "IIS_IUSRS")
        End Function

        ''' <summary>
        ''' Every service of the product (its program is in the product's Bin folder), except those
        ''' in the comma-separated list, logs on as the account with the password; LOCALSYSTEM with
        ''' an empty password gives them back to the system.
        ''' </summary>
        Public Sub ChangeUsernameofServicesWithExclusion(ByVal Account As String, ByVal Password As String, ByVal ExcludedServices As String)
            Dim strExcluded As String() = Split(UCase(ExcludedServices), ",")
            Dim strBin As String = SecurityHost.FullPath(GetApplicationDirectory(""))
            For Each service As KeyValuePair(Of String, String) In SecurityHost.Services()
                If InStr(1, SecurityHost.FullPath(service.Value), strBin, CompareMethod.Text) <> 1 Then Continue For
                If Array.IndexOf(strExcluded, UCase(service.Key)) >= 0 Then
                    LogActivity(0, "Service " & service.Key & " keeps its logon account")
                ElseIf SecurityHost.SetServiceLogon(service.Key, Account, Password) = 0 Then
                    LogActivity(0, "Service " & service.Key & " now logs on as " & Account)
                End If
            Next
        End Sub

    End Module

End Namespace
