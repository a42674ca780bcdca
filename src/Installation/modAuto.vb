Imports CylaTia.StandIns

Namespace Global.CylaTia.Installation

    Public Module modAuto

        ''' <summary>
        ''' Gives the account "/read" or "/full" access to a key of HKEY_LOCAL_MACHINE (and its
        ''' subkeys) on this machine. Returns 1 when set, 0 when the key does not exist or the access
        ''' is neither.
        ''' </summary>
        Public Function SetRegistryAccess(ByVal Account As String, ByVal ServerName As String, ByVal KeyName As String, ByVal Access As String) As Integer
            Dim strAccess As String = LCase(Access)
            If strAccess <> "/read" And strAccess <> "/full" Then
                LogActivity(0, "Unknown registry access " & Access & " for " & Account & " on HKLM\" & KeyName)
                Return 0
            End If
            strAccess = Mid(strAccess, 2)
            If SecurityHost.SetKeyAccess(KeyName, Account, strAccess) <> 0 Then
                LogActivity(0, "Unable to set " & strAccess & " access for " & Account & " on HKLM\" & KeyName & ". The key does not exist.")
                Return 0
            End If
            LogActivity(0, "Set " & strAccess & " access for " & Account & " on HKLM\" & KeyName)
            Return 1
        End Function

        ''' <summary>
        ''' The product's key: full access for IME_ADMIN and IME_SYSTEM, read access for the given
        ''' account (the IIS proxy account).
        ''' </summary>
        Public Sub FailSafeRegistryPerms(ByVal Account As String)
            LogActivity(0, "Applying registry permissions for " & Global.LanreFen.modInstall.gcs_NETServiceAccount & ", " & Account & " and IME_SYSTEM")
            SetRegistryAccess(Global.LanreFen.modInstall.gcs_NETServiceAccount, "", ProductKey, "/full")
            SetRegistryAccess(Account, "", ProductKey, "/read")
            SetRegistryAccess("IME_SYSTEM", "", ProductKey, "/full")
        End Sub

    End Module

End Namespace
