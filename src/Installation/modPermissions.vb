Imports System.Security.AccessControl
Imports CylaTia.StandIns

Namespace Global.CylaTia.Installation

    ''' <summary>
    ''' File and folder permissions through the Windows security host. The grants return 1 when
    ''' set; a path that does not exist is logged and skipped (0).
    ''' </summary>
    Public Module modPermissions

        Private Function SetAccess(ByVal Path As String, ByVal Account As String, ByVal Rights As FileSystemRights, ByVal bDeny As Boolean, ByVal bInherit As Boolean, ByVal bForcePermissionReset As Boolean) As Integer
            If SecurityHost.SetFileAccess(Path, Account, Rights, bDeny, bInherit, bForcePermissionReset) <> 0 Then
                LogActivity(0, Path & " does not exist. Could not set " & Account & " permissions")
                Return 0
            End If
            LogActivity(0, If(bDeny, "Denied ", "Granted ") & Account & " " & Rights.ToString() & " access to " & Path)
            Return 1
        End Function

        ''' <summary>
        ''' Full (or modify) access for the account; bRecurse lets what is below the folder inherit
        ''' it, bForcePermissionReset replaces the account's entries there, bShowUI names the path
        ''' in the wait window while it is set.
        ''' </summary>
        Public Function GrantOwnerAccess(ByVal Path As String, ByVal Account As String, ByVal bForcePermissionReset As Boolean, ByVal bShowUI As Boolean, ByVal bFullAccess As Boolean, ByVal bRecurse As Boolean) As Integer
            If bShowUI Then Global.LanreFen.modActivity.ShowActivity("CylaTia setup is now setting permissions on " & Path & " for " & Account & ".", "Please Wait ...")
            Return SetAccess(Path, Account, If(bFullAccess, FileSystemRights.FullControl, FileSystemRights.Modify), False, bRecurse, bForcePermissionReset)
        End Function

        Public Function GrantDirectoryOwnerReadAccess(ByVal Path As String, ByVal Account As String, ByVal bForcePermissionReset As Boolean) As Integer
            Return SetAccess(Path, Account, FileSystemRights.ReadAndExecute, False, True, bForcePermissionReset)
        End Function

        Public Function GrantFileOwnerReadAccess(ByVal Path As String, ByVal Account As String, ByVal bForcePermissionReset As Boolean) As Integer
            Return SetAccess(Path, Account, FileSystemRights.ReadAndExecute, False, False, bForcePermissionReset)
        End Function

        ''' <summary>
        ''' bDeny: a deny entry for all access to the file or folder; otherwise that entry is removed.
        ''' </summary>
        Public Function DenyDirectoryOwnerAccess(ByVal Path As String, ByVal Account As String, ByVal bDeny As Boolean) As Integer
            If bDeny Then Return SetAccess(Path, Account, FileSystemRights.FullControl, True, True, False)
            If SecurityHost.RemoveFileAccess(Path, Account, True) <> 0 Then
                LogActivity(0, Path & " does not exist. Could not remove the " & Account & " deny entry")
                Return 0
            End If
            LogActivity(0, "Removed the " & Account & " deny entry from " & Path)
            Return 1
        End Function

        ''' <summary>
        ''' Full access to the web application's Skins folder.
        ''' </summary>
        Public Function GrantFullAccessToSkins(ByVal ApplicationFolder As String, ByVal Account As String, ByVal bForcePermissionReset As Boolean) As Integer
            Return GrantOwnerAccess(ApplicationFolder & "\Skins", Account, bForcePermissionReset, False, True, True)
        End Function

        ''' <summary>
        ''' Whether the account (itself or through its groups) holds all the rights on the folder;
        ''' bInherited counts what it inherits from the folders above.
        ''' </summary>
        Public Function HasAccessToDirectory(ByVal Account As String, ByVal Path As String, ByVal Rights As FileSystemRights, ByVal bInherited As Boolean) As Boolean
            Return (SecurityHost.EffectiveFileRights(Account, Path, bInherited) And Rights) = Rights
        End Function

        ''' <summary>
        ''' Whether the volume ("X:\") is formatted NTFS.
        ''' </summary>
        Public Function IsNTFS(ByVal DriveRoot As String) As Boolean
            Return String.Equals(SecurityHost.VolumeType(DriveRoot), "NTFS", StringComparison.OrdinalIgnoreCase)
        End Function

    End Module

End Namespace
