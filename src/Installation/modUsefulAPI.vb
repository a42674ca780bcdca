Namespace Global.CylaTia.Installation

    Public Module modUsefulAPI

        ''' <summary>
        ''' Execute only checks for SW_HIDE; every other mode gives the program a window in the same
        ''' way.
        ''' </summary>
        Public Enum enumShowWindowMode
            SW_HIDE = 0
            SW_SHOWNORMAL = 1
            SW_SHOWMINIMIZED = 2
            SW_SHOWMAXIMIZED = 3
        End Enum

        ''' <summary>
        ''' The 1-based item of a separated list; "" when there is no such item.
        ''' </summary>
        Public Function GetListItem(ByVal Text As String, ByVal Separator As String, ByVal Item As Integer) As String
            ' Splitting "a,b,c" on "," gives three items, so Item 2 returns "b" and Item 0 or 4
            ' returns "".
            Dim items As String() = Split(Text, Separator)
            If Item < 1 Or Item > items.Length Then Return ""
            Return items(Item - 1)
        End Function

        Public Function FolderExists(ByVal Path As String) As Boolean
            Return System.IO.Directory.Exists(Path)
        End Function

        Public Function FileExists(ByVal Path As String) As Boolean
            Return System.IO.File.Exists(Path)
        End Function

        Public Function GetWindowsDir() As String
            Return System.Environment.GetEnvironmentVariable("Windir")
        End Function

        Public Function GetNodeName() As String
            Return System.Environment.MachineName
        End Function

        ''' <summary>
        ''' Puts the form that owns the window handle on top (or takes it off). Returns 1 when a
        ''' form was found, otherwise 0.
        ''' </summary>
        Public Function SetTopMostWindow(ByVal hWnd As Integer, ByVal bTopMost As Boolean) As Integer
            ' Control.FromHandle only finds controls of this process, so a handle from another
            ' program gives Nothing and the result is 0.
            Dim frm As Form = TryCast(Control.FromHandle(New IntPtr(hWnd)), Form)
            If frm Is Nothing Then Return 0
            frm.TopMost = bTopMost
            Return 1
        End Function

        ''' <summary>
        ''' Runs a command line ("program arguments", the program optionally in quotes) and returns
        ''' its exit code when waited for, otherwise 0. A program that cannot start is logged and
        ''' returns -1.
        ''' </summary>
        Public Function Execute(ByVal CommandLine As String, ByVal WorkingDirectory As String, ByVal ShowMode As enumShowWindowMode, ByVal bWait As Boolean, ByVal Timeout As Integer) As Integer
            Dim strProgram As String
            Dim strArguments As String = ""
            Dim lngEnd As Integer

            If CommandLine.StartsWith("""") Then
                ' Searching from index 1 finds the closing quote: for a command line that starts
                ' with a quoted "C:\Program Files\x.exe" followed by " /s", the program is
                ' C:\Program Files\x.exe and the arguments are "/s".
                lngEnd = CommandLine.IndexOf("""", 1)
                strProgram = CommandLine.Substring(1, lngEnd - 1)
                strArguments = CommandLine.Substring(lngEnd + 1).Trim()
            Else
                ' An unquoted command line is split at its first space: "setup.exe /q /r" gives
                ' "setup.exe" and "/q /r".
                lngEnd = CommandLine.IndexOf(" ")
                If lngEnd < 0 Then
                    strProgram = CommandLine
                Else
                    strProgram = CommandLine.Substring(0, lngEnd)
                    strArguments = CommandLine.Substring(lngEnd + 1).Trim()
                End If
            End If

            Try
                Dim psi As New ProcessStartInfo(strProgram, strArguments)
                ' With shell execute off, the program must be an executable rather than a
                ' document, and CreateNoWindow takes effect.
                psi.UseShellExecute = False
                psi.CreateNoWindow = (ShowMode = enumShowWindowMode.SW_HIDE)
                ' When the working directory does not exist or is empty, the child process starts
                ' in the current directory.
                If FolderExists(WorkingDirectory) Then psi.WorkingDirectory = WorkingDirectory
                Using p As Process = Process.Start(psi)
                    ' Without waiting, 0 is returned at once; leaving the Using block releases the
                    ' Process object but leaves the program running.
                    If Not bWait Then Return 0
                    ' Timeout is in milliseconds and any negative value waits without limit; a
                    ' timeout returns -1, the same as a failed start, and the program keeps
                    ' running.
                    If Timeout < 0 Then
                        p.WaitForExit()
                    ElseIf Not p.WaitForExit(Timeout) Then
                        LogActivity(0, "Timed out waiting for " & strProgram)
                        Return -1
                    End If
                    Return p.ExitCode
                End Using
            Catch ex As Exception
                LogActivity(0, "Unable to run " & strProgram & ": " & ex.Message)
                Return -1
            End Try
        End Function

    End Module

End Namespace
