Imports System.Security.AccessControl

Namespace Global.CylaTia.Installation

    Public Module modPermissions

        Public Function GrantOwnerAccess(ByVal Path As String, ByVal Account As String, ByVal bForcePermissionReset As Boolean, ByVal bShowUI As Boolean, ByVal bFullAccess As Boolean, ByVal bRecurse As Boolean) As Integer
            Throw New NotImplementedException("issue 4")
        End Function

        Public Function GrantDirectoryOwnerReadAccess(ByVal Path As String, ByVal Account As String, ByVal bForcePermissionReset As Boolean) As Integer
            Throw New NotImplementedException("issue 4")
        End Function

        Public Function GrantFileOwnerReadAccess(ByVal Path As String, ByVal Account As String, ByVal bForcePermissionReset As Boolean) As Integer
            Throw New NotImplementedException("issue 4")
        End Function

        Public Function DenyDirectoryOwnerAccess(ByVal Path As String, ByVal Account As String, ByVal bDeny As Boolean) As Integer
            Throw New NotImplementedException("issue 4")
        End Function

        Public Function GrantFullAccessToSkins(ByVal ApplicationFolder As String, ByVal Account As String, ByVal bForcePermissionReset As Boolean) As Integer
            Throw New NotImplementedException("issue 4")
        End Function

        Public Function HasAccessToDirectory(ByVal Account As String, ByVal Path As String, ByVal Rights As FileSystemRights, ByVal bInherited As Boolean) As Boolean
            Throw New NotImplementedException("issue 4")
        End Function

        Public Function IsNTFS(ByVal DriveRoot As String) As Boolean
            Throw New NotImplementedException("issue 4")
        End Function

    End Module

End Namespace
