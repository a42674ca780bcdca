' Stand-in for the Windows security host: local accounts and their passwords, local groups and
' their members, account rights, file permissions (allow and deny entries, inherited by what lies
' below a folder), registry key permissions, the logon account of each service, and the file
' system of each volume. It keeps all of it in one file, %Windir%\System32\config\security.xml,
' read at each call and written back after each change. Results are Windows' error codes.
Namespace Global.CylaTia.StandIns

    Public NotInheritable Class SecurityHost

        Public Const ERROR_FILE_NOT_FOUND As Integer = 2
        Public Const ERROR_SERVICE_DOES_NOT_EXIST As Integer = 1060
        Public Const ERROR_MEMBER_IN_ALIAS As Integer = 1378
        Public Const ERROR_ALIAS_EXISTS As Integer = 1379
        Public Const NERR_GroupNotFound As Integer = 2220
        Public Const NERR_UserNotFound As Integer = 2221
        Public Const NERR_UserExists As Integer = 2224

        ''' <summary>
        ''' The state file of the machine whose Windows folder is given (default: %Windir%).
        ''' </summary>
        Public Shared Function StateFile(Optional ByVal windowsFolder As String = Nothing) As String
            If windowsFolder Is Nothing Then windowsFolder = Environment.GetEnvironmentVariable("Windir")
            Return Path.Combine(windowsFolder, "System32", "config", "security.xml")
        End Function

        ''' <summary>
        ''' A new machine's state: its volume (the root folder's, as NTFS), Windows' local groups, the
        ''' services (the product's in its Bin folder, all logging on as LOCALSYSTEM) and the
        ''' Windows registry keys the installer sets permissions on.
        ''' </summary>
        Public Shared Sub Seed(ByVal root As String)
            Dim state As New XElement("security",
                New XElement("volume", New XAttribute("root", Path.GetPathRoot(root).Substring(0, 1) & ":\"), New XAttribute("type", "NTFS")))
            For Each group As String In {"Administrators", "Users", "IIS_IUSRS", "Performance Monitor Users"}
                state.Add(New XElement("group", New XAttribute("name", group)))
            Next
            Dim bin As String = Path.Combine(StandInMachine.ProductFolder(root), "Bin")
            For Each service As String In {"MEMTAS", "MESMTPCS", "MEPOPS", "MEIMAPS", "MELCS", "MEPOCS", "MEPOPCS", "MEPTRCS", "MESMSCS", "MERADMS", "MELDAPS", "MEHTTPMS"}
                state.Add(ServiceElement(service, Path.Combine(bin, service & ".exe"), "LOCALSYSTEM"))
            Next
            Dim system32 As String = Path.Combine(StandInMachine.WindowsFolder(root), "System32")
            state.Add(ServiceElement("W3SVC", Path.Combine(system32, "svchost.exe"), "LOCALSYSTEM"))
            state.Add(ServiceElement("Dnscache", Path.Combine(system32, "svchost.exe"), "NT AUTHORITY\NetworkService"))
            Dim file As String = StateFile(StandInMachine.WindowsFolder(root))
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            state.Save(file)

            Using hive As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Default)
                For Each key As String In {"SOFTWARE\Classes", "SOFTWARE\Microsoft\SystemCertificates", "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Perflib",
                                           "SYSTEM\CurrentControlSet\Control\SecurePipeServers"}
                    hive.CreateSubKey(key).Dispose()
                Next
            End Using
        End Sub

        Private Shared Function ServiceElement(ByVal name As String, ByVal image As String, ByVal account As String) As XElement
            Return New XElement("service", New XAttribute("name", name), New XAttribute("image", image), New XAttribute("account", account), New XAttribute("password", ""))
        End Function

        Private Shared Function Load() As XElement
            Dim file As String = StateFile()
            If System.IO.File.Exists(file) Then Return XElement.Load(file)
            Return New XElement("security")
        End Function

        Private Shared Sub Save(ByVal state As XElement)
            Dim file As String = StateFile()
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            state.Save(file)
        End Sub

        Private Shared Function Same(ByVal a As String, ByVal b As String) As Boolean
            Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function Find(ByVal state As XElement, ByVal kind As String, ByVal name As String) As XElement
            Return state.Elements(kind).FirstOrDefault(Function(e) Same(e.@name, name))
        End Function

        ''' <summary>
        ''' A local account named as this machine's ("MACHINE\NAME" or ".\NAME") is the plain name.
        ''' </summary>
        Public Shared Function AccountName(ByVal account As String) As String
            Dim strName As String = account.Trim()
            For Each prefix As String In {Environment.MachineName & "\", ".\"}
                If strName.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Return strName.Substring(prefix.Length)
            Next
            Return strName
        End Function

        ''' <summary>
        ''' A Windows-style path on this machine: backslashes become the separator, no trailing one,
        ''' and each folder and file is found ignoring case, as NTFS does, and named as it stands on
        ''' disk ("" stays "", a path that exists nowhere).
        ''' </summary>
        Public Shared Function FullPath(ByVal fileName As String) As String
            If String.IsNullOrEmpty(fileName) Then Return ""
            Dim strPath As String = Path.GetFullPath(fileName.Replace("\"c, Path.DirectorySeparatorChar))
            If strPath.Length > 1 Then strPath = strPath.TrimEnd(Path.DirectorySeparatorChar)
            Dim strFound As String = Path.GetPathRoot(strPath)
            For Each strPart As String In strPath.Substring(strFound.Length).Split(Path.DirectorySeparatorChar)
                Dim strNext As String = Path.Combine(strFound, strPart)
                If Not System.IO.File.Exists(strNext) AndAlso Not Directory.Exists(strNext) AndAlso Directory.Exists(strFound) Then
                    strNext = If(Directory.EnumerateFileSystemEntries(strFound).FirstOrDefault(Function(e) Same(Path.GetFileName(e), strPart)), strNext)
                End If
                strFound = strNext
            Next
            Return strFound
        End Function

        Public Shared Function AddUser(ByVal name As String, ByVal password As String, ByVal fullName As String, ByVal comment As String) As Integer
            Dim state As XElement = Load()
            name = AccountName(name)
            If Find(state, "account", name) IsNot Nothing Then Return NERR_UserExists
            state.Add(New XElement("account", New XAttribute("name", name), New XAttribute("password", password),
                                   New XAttribute("fullName", fullName), New XAttribute("comment", comment)))
            Save(state)
            Return 0
        End Function

        Public Shared Function SetPassword(ByVal name As String, ByVal password As String) As Integer
            Dim state As XElement = Load()
            Dim account As XElement = Find(state, "account", AccountName(name))
            If account Is Nothing Then Return NERR_UserNotFound
            account.@password = password
            Save(state)
            Return 0
        End Function

        Public Shared Function AddGroup(ByVal name As String) As Integer
            Dim state As XElement = Load()
            If Find(state, "group", name) IsNot Nothing Then Return ERROR_ALIAS_EXISTS
            state.Add(New XElement("group", New XAttribute("name", name)))
            Save(state)
            Return 0
        End Function

        Public Shared Function AddGroupMember(ByVal group As String, ByVal member As String) As Integer
            Dim state As XElement = Load()
            Dim groupElement As XElement = Find(state, "group", group)
            If groupElement Is Nothing Then Return NERR_GroupNotFound
            member = AccountName(member)
            If Find(groupElement, "member", member) IsNot Nothing Then Return ERROR_MEMBER_IN_ALIAS
            groupElement.Add(New XElement("member", New XAttribute("name", member)))
            Save(state)
            Return 0
        End Function

        Public Shared Function GrantRight(ByVal account As String, ByVal rightName As String) As Integer
            Dim state As XElement = Load()
            account = AccountName(account)
            If Not state.Elements("right").Any(Function(e) Same(e.@account, account) AndAlso e.@name = rightName) Then
                state.Add(New XElement("right", New XAttribute("account", account), New XAttribute("name", rightName)))
                Save(state)
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Adds an allow or deny entry for the account on a file or folder (merged with its entry of
        ''' that kind there). Inherit: folders and files below get it too. Reset: the account's
        ''' entries of that kind on and below the path are replaced by the new one.
        ''' </summary>
        Public Shared Function SetFileAccess(ByVal fileName As String, ByVal account As String, ByVal rights As System.Security.AccessControl.FileSystemRights, ByVal deny As Boolean, ByVal inherit As Boolean, ByVal reset As Boolean) As Integer
            Dim strPath As String = FullPath(fileName)
            If Not System.IO.File.Exists(strPath) AndAlso Not Directory.Exists(strPath) Then Return ERROR_FILE_NOT_FOUND
            Dim state As XElement = Load()
            account = AccountName(account)
            Dim strType As String = If(deny, "deny", "allow")
            Dim entries = state.Elements("file").Where(Function(e) Same(e.@account, account) AndAlso e.@type = strType)
            If reset Then entries.Where(Function(e) Same(e.@path, strPath) OrElse IsBelow(e.@path, strPath)).Remove()
            Dim entry As XElement = entries.FirstOrDefault(Function(e) Same(e.@path, strPath))
            If entry Is Nothing Then
                state.Add(New XElement("file", New XAttribute("path", strPath), New XAttribute("account", account), New XAttribute("type", strType),
                                       New XAttribute("rights", CInt(rights)), New XAttribute("inherit", inherit)))
            Else
                entry.@rights = CStr(CInt(entry.@rights) Or CInt(rights))
                entry.@inherit = CStr(CBool(entry.@inherit) Or inherit)
            End If
            Save(state)
            Return 0
        End Function

        ''' <summary>
        ''' Removes the account's allow or deny entry from a file or folder.
        ''' </summary>
        Public Shared Function RemoveFileAccess(ByVal fileName As String, ByVal account As String, ByVal deny As Boolean) As Integer
            Dim strPath As String = FullPath(fileName)
            If Not System.IO.File.Exists(strPath) AndAlso Not Directory.Exists(strPath) Then Return ERROR_FILE_NOT_FOUND
            Dim state As XElement = Load()
            account = AccountName(account)
            state.Elements("file").Where(Function(e) Same(e.@path, strPath) AndAlso Same(e.@account, account) AndAlso e.@type = If(deny, "deny", "allow")).Remove()
            Save(state)
            Return 0
        End Function

        Private Shared Function IsBelow(ByVal child As String, ByVal parent As String) As Boolean
            If Not parent.EndsWith(Path.DirectorySeparatorChar) Then parent = parent & Path.DirectorySeparatorChar
            Return child.StartsWith(parent, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' The rights the account holds on a file or folder, itself or through the groups it is a
        ''' member of: the entries on the path and, when inherited ones count, the inheritable
        ''' entries of the folders above it; deny entries take their rights away.
        ''' </summary>
        Public Shared Function EffectiveFileRights(ByVal account As String, ByVal fileName As String, ByVal includeInherited As Boolean) As System.Security.AccessControl.FileSystemRights
            Dim strPath As String = FullPath(fileName)
            Dim state As XElement = Load()
            account = AccountName(account)
            Dim principals As New List(Of String) From {account}
            principals.AddRange(state.Elements("group").Where(Function(g) Find(g, "member", account) IsNot Nothing).Select(Function(g) g.@name))
            Dim lngAllowed As Integer = 0
            Dim lngDenied As Integer = 0
            For Each entry As XElement In state.Elements("file")
                If Not principals.Any(Function(p) Same(p, entry.@account)) Then Continue For
                If Same(entry.@path, strPath) OrElse (includeInherited AndAlso CBool(entry.@inherit) AndAlso IsBelow(strPath, entry.@path)) Then
                    If entry.@type = "deny" Then lngDenied = lngDenied Or CInt(entry.@rights) Else lngAllowed = lngAllowed Or CInt(entry.@rights)
                End If
            Next
            Return CType(lngAllowed And Not lngDenied, System.Security.AccessControl.FileSystemRights)
        End Function

        ''' <summary>
        ''' Read or full access for the account on a key of HKEY_LOCAL_MACHINE (and its subkeys); full
        ''' stays full. A key that does not exist gives ERROR_FILE_NOT_FOUND.
        ''' </summary>
        Public Shared Function SetKeyAccess(ByVal keyName As String, ByVal account As String, ByVal access As String) As Integer
            Using hive As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Default)
                Using key As Microsoft.Win32.RegistryKey = hive.OpenSubKey(keyName)
                    If key Is Nothing Then Return ERROR_FILE_NOT_FOUND
                End Using
            End Using
            Dim state As XElement = Load()
            account = AccountName(account)
            Dim entry As XElement = state.Elements("key").FirstOrDefault(Function(e) Same(e.@path, keyName) AndAlso Same(e.@account, account))
            If entry Is Nothing Then
                state.Add(New XElement("key", New XAttribute("path", keyName), New XAttribute("account", account), New XAttribute("access", access)))
            ElseIf entry.@access <> "full" Then
                entry.@access = access
            End If
            Save(state)
            Return 0
        End Function

        ''' <summary>
        ''' The file system of a volume ("C:\"-style root), or "" for a volume this machine lacks.
        ''' </summary>
        Public Shared Function VolumeType(ByVal root As String) As String
            Dim volume As XElement = Load().Elements("volume").FirstOrDefault(Function(e) Same(e.@root, root))
            Return If(volume Is Nothing, "", volume.@type)
        End Function

        ''' <summary>
        ''' Each service's name and the program it runs.
        ''' </summary>
        Public Shared Function Services() As Dictionary(Of String, String)
            Return Load().Elements("service").ToDictionary(Function(e) e.@name, Function(e) e.@image)
        End Function

        Public Shared Function SetServiceLogon(ByVal name As String, ByVal account As String, ByVal password As String) As Integer
            Dim state As XElement = Load()
            Dim service As XElement = Find(state, "service", name)
            If service Is Nothing Then Return ERROR_SERVICE_DOES_NOT_EXIST
            service.@account = account
            service.@password = password
            Save(state)
            Return 0
        End Function

    End Class

End Namespace
