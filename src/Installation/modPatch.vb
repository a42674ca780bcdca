Namespace Global.CylaTia.Installation

    Public Module modPatch

        ''' <summary>
        ''' Repairs the .TAB lists of the config folder tree that a rewrite left broken. A rewrite
        ''' (as /INSLINE) first moves the list to .BIF, writes the new .TAB, then deletes the
        ''' .BIF: a .BIF beside a missing or empty .TAB is restored as the list; a .BIF beside a
        ''' whole .TAB is left alone.
        ''' </summary>
        Public Sub PatchHostingController(ByVal bShowUI As Boolean)
            Dim strConfigDir As String = GetMailConfigDirectory()
            Dim strList As String
            Dim lngRepaired As Integer = 0

            LogActivity(0, "Repairing configuration files in " & strConfigDir)
            For Each strBackup As String In System.IO.Directory.GetFiles(strConfigDir, "*", System.IO.SearchOption.AllDirectories)
                If UCase(System.IO.Path.GetExtension(strBackup)) = ".BIF" Then
                    strList = System.IO.Path.ChangeExtension(strBackup, ".TAB")
                    If Not FileExists(strList) OrElse FileLen(strList) = 0 Then
                        Try
                            System.IO.File.Delete(strList)
                            System.IO.File.Move(strBackup, strList)
                            lngRepaired = lngRepaired + 1
                            LogActivity(0, "Restored " & strList & " from " & strBackup)
                        Catch ex As Exception
                            LogActivity(0, "Unable to restore " & strList & ": " & ex.Message)
                        End Try
                    End If
                End If
            Next
            LogActivity(0, "Configuration files repaired: " & lngRepaired)

            If bShowUI Then
                MsgBox("Operation was completed sucessfully. Configuration files repaired: " & lngRepaired, MsgBoxStyle.Information, "Operation Status")
            End If
        End Sub

        ''' <summary>
        ''' The fixes a standard install needs after the common installation.
        ''' </summary>
        Public Sub ApplyPatches()
            LogActivity(0, "Applying patches")
            PatchHostingController(False)
            FixAVKeys()
            FixAntiSpamKeys()
            LogActivity(0, "Patches applied")
        End Sub

        ''' <summary>
        ''' Writes each missing value of the key with its default (type 1 text, 4 number); values
        ''' already there are kept.
        ''' </summary>
        Private Sub RestoreMissingValues(ByVal strKey As String, ByVal strNames As String(), ByVal lngTypes As Integer(), ByVal strDefaults As String())
            For i As Integer = 0 To UBound(strNames)
                If Not RegistryKeyValueExists(strKey, strNames(i), lngTypes(i), 0) Then
                    SetRegistryString(strKey, strNames(i), strDefaults(i), lngTypes(i))
                    LogActivity(0, "Restored " & strKey & "\" & strNames(i) & " = " & strDefaults(i))
                End If
            Next
        End Sub

        Public Sub FixAVKeys()
            LogActivity(0, "Checking antivirus settings")
            RestoreMissingValues(ProductKey & "\AntiVirus",
                                 {"Enabled", "Scan Inbound", "Scan Outbound", "Infected Action", "Quarantine Directory"},
                                 {REG_DWORD, REG_DWORD, REG_DWORD, REG_SZ, REG_SZ},
                                 {"0", "1", "1", "Quarantine", GetDataDirectory() & "\Quarantine"})
        End Sub

        Public Sub FixAntiSpamKeys()
            LogActivity(0, "Checking antispam settings")
            RestoreMissingValues(ProductKey & "\AntiSpam",
                                 {"Enabled", "Spam Threshold", "Spam Action", "Spam Directory", "Greylisting Enabled"},
                                 {REG_DWORD, REG_DWORD, REG_SZ, REG_SZ, REG_DWORD},
                                 {"1", "5", "Move", GetDataDirectory() & "\Spam", "0"})
        End Sub

        ''' <summary>
        ''' Adds this machine's addresses (its name resolved, and the loopback) to the greylisting
        ''' exceptions list of the config folder, each once, through the .TAB rewrite /INSLINE
        ''' uses.
        ''' </summary>
        Public Sub CreateGreyListExclusions()
            Dim strFileName As String = GetMailConfigDirectory() & "\GREYLIST-EXCEPTIONS.TAB"
            Dim strBackup As String = System.IO.Path.ChangeExtension(strFileName, ".BIF")
            Dim colLines As New List(Of String)
            Dim colAddresses As New List(Of System.Net.IPAddress)

            LogActivity(0, "Creating greylisting exceptions in " & strFileName)
            If FileExists(strFileName) Then
                For Each strLine As String In System.IO.File.ReadAllLines(strFileName)
                    If strLine.Length > 0 Then colLines.Add(strLine)
                Next
            End If

            Try
                colAddresses.AddRange(System.Net.Dns.GetHostAddresses(GetNodeName()))
            Catch ex As Exception
                LogActivity(0, "Unable to resolve " & GetNodeName() & ": " & ex.Message)
            End Try
            colAddresses.Add(System.Net.IPAddress.Loopback)

            For Each address As System.Net.IPAddress In colAddresses
                Dim strAddress As String = address.ToString()
                If Not colLines.Exists(Function(s) UCase(s) = UCase(strAddress)) Then
                    colLines.Add(strAddress)
                    LogActivity(0, "Greylisting exception added for " & strAddress)
                End If
            Next

            ' The old list is kept as .BIF until the new .TAB is written.
            System.IO.File.Delete(strBackup)
            If FileExists(strFileName) Then System.IO.File.Move(strFileName, strBackup)
            System.IO.File.WriteAllText(strFileName, String.Join(vbCrLf, colLines))
            System.IO.File.Delete(strBackup)
        End Sub

    End Module

End Namespace
