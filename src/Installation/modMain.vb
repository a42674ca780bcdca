Namespace Global.CylaTia.Installation

    Public Module modMain

        ''' <summary>
        ''' Each registered administration component is a sub-key (its file name) holding the
        ''' DLL's "Path"; there is no MMC here, so these entries are the snap-in registrations.
        ''' </summary>
        Private Const SnapInsKey As String = ProductKey & "\MMC\SnapIns"

        ''' <summary>
        ''' Deletes the *.BLK files that a crash while changing data leaves in the data directory
        ''' tree. Other files are left alone.
        ''' </summary>
        Public Sub ClearBlockFiles()
            ' The data directory is read once, so every match below is a path under this one tree.
            Dim strDataDir As String = GetDataDirectory()
            LogActivity(0, "Clearing system blocking files in " & strDataDir)
            ' GetFiles returns the full list of the tree before any file is deleted, so the
            ' deletes below do not disturb the loop.
            For Each strFile As String In System.IO.Directory.GetFiles(strDataDir, "*", System.IO.SearchOption.AllDirectories)
                ' UCase makes the match case-insensitive, so "a.blk" and "B.Blk" are deleted;
                ' "c.blk.old" has the extension ".old" and is kept.
                If UCase(System.IO.Path.GetExtension(strFile)) = ".BLK" Then
                    ' A file that cannot be deleted, for example one still open, is logged and the
                    ' loop goes on to the next file.
                    Try
                        System.IO.File.Delete(strFile)
                        LogActivity(0, "Deleted blocking file " & strFile)
                    Catch ex As Exception
                        LogActivity(0, "Unable to delete blocking file " & strFile & ": " & ex.Message)
                    End Try
                End If
            Next
        End Sub

        ''' <summary>
        ''' The MEAdmin*.DLL files of the Bin folder (any case).
        ''' </summary>
        Private Function GetAdminComponents() As List(Of String)
            Dim colFiles As New List(Of String)
            ' Only the top level of the application directory is searched; DLLs in its subfolders
            ' are not found.
            For Each strFile As String In System.IO.Directory.GetFiles(GetApplicationDirectory(""))
                ' The name is upper-cased before the Like test, so "meadmin_users.dll" matches,
                ' and so does "MEAdmin.dll" because * also matches nothing.
                If UCase(System.IO.Path.GetFileName(strFile)) Like "MEADMIN*.DLL" Then colFiles.Add(strFile)
            Next
            ' Full paths are returned; the callers key each registration by the file name alone.
            Return colFiles
        End Function

        ''' <summary>
        ''' Re-registers: drops the registrations whose DLL is gone, then registers the present
        ''' ones.
        ''' </summary>
        Public Sub MMCClean()
            LogActivity(0, "Merging existing MMC registrations")
            ' The key is opened writable because stale sub-keys are deleted here; when the key is
            ' missing, pruning is skipped and registering still runs.
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(SnapInsKey, True)
                If key IsNot Nothing Then
                    ' GetSubKeyNames returns an array, so deleting a sub-key inside the loop does
                    ' not upset the iteration.
                    For Each strName As String In key.GetSubKeyNames()
                        Dim strPath As String
                        Using snapIn As Microsoft.Win32.RegistryKey = key.OpenSubKey(strName)
                            ' A registration without a Path reads as "", which FileExists reports
                            ' as missing, so such an entry is removed as stale.
                            strPath = CStr(snapIn.GetValue("Path", ""))
                        End Using
                        If Not FileExists(strPath) Then
                            ' Passing False means a sub-key that is already gone raises no error.
                            key.DeleteSubKeyTree(strName, False)
                            LogActivity(0, "Removed stale MMC registration " & strName & " (" & strPath & ")")
                        End If
                    Next
                End If
            End Using
            ' Pruning comes first so a moved DLL ends up correct: an entry pointing at a deleted
            ' old location is removed, and its file in the current Bin folder is registered again
            ' with its new Path.
            MMCRegister()
        End Sub

        Public Sub MMCRegister()
            LogActivity(0, "Registering administration (MMC) components in " & GetApplicationDirectory(""))
            For Each strFile As String In GetAdminComponents()
                ' UpdateKey creates the sub-key when needed and overwrites Path, so running this
                ' twice still leaves one entry per DLL.
                UpdateKey(HKEY_LOCAL_MACHINE, SnapInsKey & "\" & System.IO.Path.GetFileName(strFile), "Path", strFile, REG_SZ, 0)
                LogActivity(0, "Registered MMC component " & strFile)
            Next
        End Sub

        Public Sub MMCRemove()
            LogActivity(0, "Unregistering administration (MMC) components in " & GetApplicationDirectory(""))
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(SnapInsKey, True)
                ' Leaving here still disposes the key, because the exit is inside the Using block.
                If key Is Nothing Then Exit Sub
                ' Only DLLs still in the Bin folder are unregistered; entries for files that are
                ' already gone stay until MMCClean prunes them.
                For Each strFile As String In GetAdminComponents()
                    key.DeleteSubKeyTree(System.IO.Path.GetFileName(strFile), False)
                    LogActivity(0, "Unregistered MMC component " & strFile)
                Next
            End Using
        End Sub

        ''' <summary>
        ''' The uninstall step: each web application's web directory on its stored site and its
        ''' SiteId, the sites made for WebMail and WebAdmin, then the two application pools. One
        ''' failure does not stop the rest.
        ''' </summary>
        Public Sub RemoveCylaTia()
            ' This array and strAliases are parallel: index i pairs a registry key with its alias,
            ' so index 2 pairs ...\Services\Mobile with gcs_NetWebMobile; reorder both or neither.
            Dim strKeys As String() = {ProductKey & "\Services\WebMail", ProductKey & "\Services\WebAdmin", ProductKey & "\Services\Mobile",
                                       ProductKey & "\Services\Protocol", "SOFTWARE\CylaTia\Stats Enable\Services\WebStats"}
            Dim strAliases As String() = {Global.LanreFen.modInstall.gcs_NETWebMailAlias, Global.LanreFen.modInstall.gcs_NETWebAdminAlias,
                                          Global.LanreFen.modInstall.gcs_NetWebMobile, Global.LanreFen.modInstall.gcs_NetProtocol, "MEStats"}
            Dim strSiteId As String

            LogActivity(0, "Removing CylaTia web applications")
            For i As Integer = 0 To UBound(strKeys)
                Try
                    ' A missing key or missing value reads as "", which is handled as "nothing to
                    ' remove".
                    strSiteId = GetRegistryString(strKeys(i), "SiteId", 0)
                    ' Trim makes a value of only spaces count as empty.
                    If Trim(strSiteId) = "" Then
                        LogActivity(0, "No SiteId stored for " & strAliases(i) & ", nothing to remove")
                    Else
                        RemoveWebDirectory(strSiteId, strAliases(i))
                    End If
                    ' The SiteId is cleared even when it was empty, so a second run finds nothing;
                    ' if RemoveWebDirectory throws, this line is skipped and the SiteId stays.
                    DeleteRegistryValue(strKeys(i), "SiteId", 0)
                Catch ex As Exception
                    LogActivity(0, "Unable to remove " & strAliases(i) & ": " & ex.Message)
                End Try
            Next
            ' Only WebMail and WebAdmin have sites of their own, so only those two aliases are
            ' passed here.
            For Each strAlias As String In {Global.LanreFen.modInstall.gcs_NETWebMailAlias, Global.LanreFen.modInstall.gcs_NETWebAdminAlias}
                Try
                    RemoveWebSite(strAlias)
                Catch ex As Exception
                    LogActivity(0, "Unable to remove the web site of " & strAlias & ": " & ex.Message)
                End Try
            Next
            ' The pools are removed last, after every web directory and site above has been dealt
            ' with.
            For Each strPool As String In {"CylaTiaAppPool", Global.LanreFen.modInstall.gcAppPool_EAS}
                Try
                    RemoveAppPool(strPool)
                Catch ex As Exception
                    LogActivity(0, "Unable to remove application pool " & strPool & ": " & ex.Message)
                End Try
            Next
        End Sub

    End Module

End Namespace
