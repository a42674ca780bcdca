Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh stand-in machine for each test, the program's log, and the program run as its users
''' run it (mono LanreFen.exe ...).
''' </summary>
Public Module TestMachine

    Public ReadOnly ProgramFolder As String = Path.GetDirectoryName(GetType(LanreFen.modInstall).Assembly.Location)
    Public ReadOnly LogPath As String = Path.Combine(ProgramFolder, "MEInstall.Log")
    Public Root As String

    ''' <summary>
    ''' Lays out a fresh stand-in machine, points the program at it and empties the log.
    ''' </summary>
    Public Function Fresh() As String
        Root = StandInMachine.Prepare(Path.Combine(Path.GetTempPath(), "lanrefen-tests"))
        Environment.SetEnvironmentVariable("Windir", StandInMachine.WindowsFolder(Root))
        Environment.SetEnvironmentVariable("SystemDir", Path.Combine(StandInMachine.WindowsFolder(Root), "System32"))
        SetLogFileName("")
        File.WriteAllText(LogPath, "")
        Return Root
    End Function

    Public Function ReadLog() As String
        Return If(File.Exists(LogPath), File.ReadAllText(LogPath), "")
    End Function

    Public Function ProductPath(ParamArray parts As String()) As String
        Return Path.Combine({StandInMachine.ProductFolder(Root)}.Concat(parts).ToArray())
    End Function

    Public Function ProductValue(ByVal subKey As String, ByVal valueName As String) As Object
        Return Registry.GetValue("HKEY_LOCAL_MACHINE\" & StandInMachine.ProductKey & If(subKey = "", "", "\" & subKey), valueName, Nothing)
    End Function

    ''' <summary>
    ''' Runs LanreFen.exe with the arguments under mono, as a user runs a command-line job, and
    ''' returns its exit code.
    ''' </summary>
    Public Function RunProgram(ParamArray args As String()) As Integer
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(ProgramFolder, "LanreFen.exe") & """ " & String.Join(" ", args))
        psi.UseShellExecute = False
        psi.WorkingDirectory = ProgramFolder
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            If Not p.WaitForExit(120000) Then
                p.Kill()
                Throw New TimeoutException("LanreFen.exe " & String.Join(" ", args))
            End If
            Return p.ExitCode
        End Using
    End Function

End Module
