Imports Microsoft.Win32

Namespace Global.CylaTia.Installation

    ''' <summary>
    ''' Values of HKEY_LOCAL_MACHINE. The flags the callers pass choose the registry view: 3 for
    ''' Windows' own keys (64-bit view), 0 for the product's keys.
    ''' </summary>
    Public Module modRegistry

        Private Function OpenMachineKey(ByVal Flags As Integer) As RegistryKey
            ' Only a flag of 3 picks the 64-bit view; any other value, for example 0 or 1, uses
            ' the process's default view.
            If Flags = 3 Then
                Return RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
            End If
            Return RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Default)
        End Function

        Private Function ReadValue(ByVal KeyName As String, ByVal ValueName As String, ByVal Flags As Integer) As Object
            ' Both the base key and the sub-key are disposed on every path, including the early
            ' Nothing return.
            Using hive As RegistryKey = OpenMachineKey(Flags)
                Using key As RegistryKey = hive.OpenSubKey(KeyName)
                    ' A missing key and a missing value both give Nothing, so callers cannot tell
                    ' the two apart.
                    If key Is Nothing Then Return Nothing
                    Return key.GetValue(ValueName)
                End Using
            End Using
        End Function

        Public Function GetRegistryString(ByVal KeyName As String, ByVal ValueName As String, ByVal Flags As Integer) As String
            Dim value As Object = ReadValue(KeyName, ValueName, Flags)
            ' An absent value becomes "", the same as a value stored as empty text.
            If value Is Nothing Then Return ""
            Return CStr(value)
        End Function

        Public Function GetRegistryLong(ByVal KeyName As String, ByVal ValueName As String, ByVal Flags As Integer) As Integer
            Dim value As Object = ReadValue(KeyName, ValueName, Flags)
            ' Text that is not numeric, such as "abc", gives 0; a string such as "12" converts to
            ' 12.
            If value Is Nothing OrElse Not IsNumeric(value) Then Return 0
            Return CInt(value)
        End Function

        Public Function RegistryKeyValueExists(ByVal KeyName As String, ByVal ValueName As String, ByVal ValueType As Integer, ByVal Flags As Integer) As Boolean
            Return ReadValue(KeyName, ValueName, Flags) IsNot Nothing
        End Function

        ''' <summary>
        ''' Type 1 (REG_SZ) writes the text, type 4 (REG_DWORD) the number it holds.
        ''' </summary>
        Public Sub SetRegistryString(ByVal KeyName As String, ByVal ValueName As String, ByVal Data As String, ByVal ValueType As Integer)
            ' The flags are fixed at 0, so this always writes to the default view, matching reads
            ' done with flags 0.
            UpdateKey(HKEY_LOCAL_MACHINE, KeyName, ValueName, Data, ValueType, 0)
        End Sub

        Public Sub DeleteRegistryValue(ByVal KeyName As String, ByVal ValueName As String, ByVal Flags As Integer)
            Using hive As RegistryKey = OpenMachineKey(Flags)
                Using key As RegistryKey = hive.OpenSubKey(KeyName, True)
                    ' Passing False means a value that does not exist raises no error; a missing
                    ' key is skipped.
                    If key IsNot Nothing Then key.DeleteValue(ValueName, False)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Writes a value under HKEY_LOCAL_MACHINE (&amp;H80000002), creating the key. Returns 0 on
        ''' success, 1 for another hive.
        ''' </summary>
        Public Function UpdateKey(ByVal Hive As Integer, ByVal KeyName As String, ByVal ValueName As String, ByVal Data As String, ByVal ValueType As Integer, ByVal Flags As Integer) As Integer
            If Hive <> HKEY_LOCAL_MACHINE Then Return 1
            Using root As RegistryKey = OpenMachineKey(Flags)
                ' CreateSubKey opens the key if it exists and otherwise creates every missing
                ' level of the path.
                Using key As RegistryKey = root.CreateSubKey(KeyName)
                    If ValueType = REG_DWORD Then
                        ' Val reads the leading number of the text: "5" gives 5, "12abc" gives 12,
                        ' and "" gives 0.
                        key.SetValue(ValueName, CInt(Val(Data)), RegistryValueKind.DWord)
                    Else
                        key.SetValue(ValueName, Data, RegistryValueKind.String)
                    End If
                End Using
            End Using
            Return 0
        End Function

    End Module

End Namespace
