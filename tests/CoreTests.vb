''' <summary>
''' Calls the program's shared helpers directly: the log viewer, the "::" list-item splitter,
''' registry reads and writes, and the switch of log file. Every test but the list-item one starts
''' from TestMachine.Fresh, so no registry value or log carries over. The log-switch test sets the
''' name back to "" in a Finally, so later tests write to the install log again even if an assert
''' fails.
''' </summary>
Public Class CoreTests

    <Fact>
    Public Sub ViewLogShowsTheLinesOfTheLastRun()
        TestMachine.Fresh()
        RunProgram("secret123", "SAFE_STANDARD")
        Using frm As New LanreFen.frmLogView()
            frm.Show()
            Assert.Contains("Command Line Arguments: ", frm.txtLog.Text)
            Assert.Contains("[Password] SAFE_STANDARD", frm.txtLog.Text)
            Assert.Contains("Finished installation procedure on ", frm.txtLog.Text)
        End Using
    End Sub

    <Fact>
    Public Sub GetListItemCountsFromOneAndAnswersEmptyOutOfRange()
        ' Items count from 1: "C:\list.tab::ENTRY" splits into two, so places 1 and 2 answer the
        ' path and the entry, and 0 or 3 answer "".
        Assert.Equal("C:\list.tab", GetListItem("C:\list.tab::ENTRY", "::", 1))
        Assert.Equal("ENTRY", GetListItem("C:\list.tab::ENTRY", "::", 2))
        Assert.Equal("", GetListItem("C:\list.tab::ENTRY", "::", 3))
        Assert.Equal("", GetListItem("C:\list.tab::ENTRY", "::", 0))
    End Sub

    <Fact>
    Public Sub RegistryValuesReadBackAndMissingOnesAreAbsent()
        TestMachine.Fresh()
        ' A value that is missing reads as absent, as "" through the string reader and as 0
        ' through the long reader.
        Assert.False(RegistryKeyValueExists("SOFTWARE\CylaTia\CylaTia\Services\WebMail", "Virtual Directory", REG_DWORD, 0))
        Assert.Equal("", GetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\WebMail", "SiteId", 0))
        Assert.Equal(0, GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WebMail", "Virtual Directory", 0))

        SetRegistryString("SOFTWARE\CylaTia\CylaTia\Services\WebMail", "Virtual Directory", "1", REG_DWORD)
        ' The 2 is written with the REG_SZ type, and GetRegistryLong still reads it back as 2.
        UpdateKey(HKEY_LOCAL_MACHINE, "SOFTWARE\CylaTia\CylaTia", "AutoDiscover Domain Reporting Mode", 2, REG_SZ, 0)

        Assert.True(RegistryKeyValueExists("SOFTWARE\CylaTia\CylaTia\Services\WebMail", "Virtual Directory", REG_DWORD, 0))
        Assert.Equal(1, ProductValue("Services\WebMail", "Virtual Directory"))
        Assert.Equal(2, GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "AutoDiscover Domain Reporting Mode", 0))
    End Sub

    <Fact>
    Public Sub SetLogFileNameSwitchesTheLogAndBack()
        TestMachine.Fresh()
        Dim other As String = Path.Combine(ProgramFolder, "MELockdown.log")
        ' The other log must exist before SetLogFileName points logging at it.
        File.WriteAllText(other, "")
        Try
            SetLogFileName("MELockdown.log")
            LogActivity(0, "to the lockdown log")
            SetLogFileName("")
            LogActivity(0, "to the install log")

            Assert.Contains("to the lockdown log", File.ReadAllText(other))
            Assert.DoesNotContain("to the install log", File.ReadAllText(other))
            Assert.Contains("to the install log", ReadLog())
        Finally
            SetLogFileName("")
        End Try
    End Sub

End Class
