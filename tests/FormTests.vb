Imports System.Windows.Forms

Public Class FormTests

    Public Shared ReadOnly Property Forms As IEnumerable(Of Object())
        Get
            Return {New Object() {"frmMain"}, New Object() {"frmLogView"}, New Object() {"frmSelectWeb"},
                    New Object() {"frmSelectWebPlatform"}, New Object() {"frmASPNETDetails"}, New Object() {"frmIISHostHeaders"},
                    New Object() {"frmIISHostHeader"}, New Object() {"frmWait"}, New Object() {"frmSetPerms"}}
        End Get
    End Property

    <Theory>
    <MemberData(NameOf(Forms))>
    Public Sub EveryFormOpensWithItsResources(ByVal formName As String)
        ' Each form is loaded on a newly prepared machine with an emptied log, so what one form's
        ' load changes cannot reach the next form.
        TestMachine.Fresh()
        ' The type is looked up in the assembly that holds the main window. A name not found there
        ' makes GetType return Nothing, and CreateInstance then throws, failing that row.
        Using frm As Form = CType(Activator.CreateInstance(GetType(LanreFen.frmMain).Assembly.GetType("LanreFen." & formName)), Form)
            frm.Show()
            Assert.NotNull(frm.Icon)
            ' Only the form's top-level controls are searched, so a picture box inside a panel is
            ' not checked. A form with no picture box passes on its icon alone.
            Dim image1 As PictureBox = frm.Controls.OfType(Of PictureBox).FirstOrDefault()
            If image1 IsNot Nothing Then Assert.NotNull(image1.Image)
        End Using
    End Sub

    <Fact>
    Public Sub MainWindowListsNineEntriesAndDescribesTheFirst()
        TestMachine.Fresh()
        Using frm As New LanreFen.frmMain()
            frm.Show()
            ' Show has run Load but no entry is selected by the test, so the description checked
            ' is the one the form sets up itself.
            Assert.Equal(9, frm.lstActions.Items.Count)
            Assert.Equal("11. Apply Strict Server Security Policy (Advanced Configuration Only)", frm.lstActions.Items(5))
            Assert.StartsWith("Sets the file permissions on the entire", frm.lblDescription.Text)
            Assert.True(frm.CmdExecute.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub CloseEndsTheProgram()
        TestMachine.Fresh()
        ' The program runs as its own process under mono, not in this one. The path is quoted so a
        ' folder name with spaces stays one argument.
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(ProgramFolder, "LanreFen.exe") & """")
        psi.UseShellExecute = False
        Using p As Process = Process.Start(psi)
            Try
                ' Each control is a window of its own here, and forms shown before in this process
                ' may leave theirs: every visible window named Close is clicked until the program ends.
                For i As Integer = 1 To 60
                    ' xdotool prints one window id per line. Splitting on LF with
                    ' RemoveEmptyEntries drops the trailing empty line, and no output gives no
                    ' clicks. With the 1-second wait per button and the 0.5-second pause, the 60
                    ' rounds bound the wait.
                    For Each strButton As String In RunTool("xdotool", "search --onlyvisible --name ""^Close$""").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                        RunTool("xdotool", "mousemove --window " & strButton & " 5 5 click 1")
                        If p.WaitForExit(1000) Then Exit For
                    Next
                    If p.HasExited Then Exit For
                    Threading.Thread.Sleep(500)
                Next
                Assert.True(p.HasExited)
            Finally
                ' The process is killed if it still runs, so a failed check does not leave it open
                ' for later tests.
                If Not p.HasExited Then p.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Standard output is read to the end before WaitForExit. Waiting first can block once the
    ''' output fills the pipe. The exit code is ignored.
    ''' </summary>
    Private Shared Function RunTool(ByVal program As String, ByVal arguments As String) As String
        Dim psi As New ProcessStartInfo(program, arguments)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Using p As Process = Process.Start(psi)
            Dim strOutput As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return strOutput
        End Using
    End Function

End Class
