Imports Microsoft.Win32

Public Class CommandLineTests

    <Fact>
    Public Sub InsertLineKeepsTheLineOnceWithoutBlankLinesOrBackup()
        TestMachine.Fresh()
        Dim list As String = ProductPath("Data", "Config", "DOMAINS.TAB")
        File.WriteAllText(list, "alpha" & vbCrLf & vbCrLf & "new.example" & vbCrLf & "beta" & vbCrLf)

        ' The argument is the list path and the line, split at "::"; the existing "new.example" is
        ' dropped in favour of the new spelling at the end, blank lines are removed, no .BIF is
        ' left behind, and the run stops before the install logs its finish.
        RunProgram("/INSLINE", list & "::NEW.EXAMPLE")

        Assert.Equal({"alpha", "beta", "NEW.EXAMPLE"}, File.ReadAllLines(list))
        Assert.False(File.Exists(Path.ChangeExtension(list, ".BIF")))
        Assert.DoesNotContain("Finished installation procedure", ReadLog())
    End Sub

    <Fact>
    Public Sub InsertLineIntoMissingListWritesJustTheLine()
        TestMachine.Fresh()
        Dim list As String = ProductPath("Data", "Config", "NEW.TAB")

        RunProgram("/INSLINE", list & "::only line")

        ' A missing list is created holding exactly the line, with no line break after it.
        Assert.Equal("only line", File.ReadAllText(list))
    End Sub

    <Fact>
    Public Sub SafeStandardOnlyLogsWithThePasswordMasked()
        TestMachine.Fresh()
        ' The password comes first; the log shows it only as "[Password]", and SAFE_STANDARD
        ' finishes without starting an installation.
        RunProgram("secret123", "SAFE_STANDARD")
        Dim log As String = ReadLog()
        Assert.DoesNotContain("secret123", log)
        Assert.Contains("Command Line Arguments: ", log)
        Assert.Contains("[Password] SAFE_STANDARD", log)
        Assert.Contains("Finished installation procedure on ", log)
        Assert.DoesNotContain("BEGIN INSTALLATION", log)
    End Sub

    <Fact>
    Public Sub ProxyReconfigurationDoesNothing()
        TestMachine.Fresh()
        RunProgram("secret123", "STANDARD", "/PR")
        Dim log As String = ReadLog()
        Assert.DoesNotContain("BEGIN INSTALLATION", log)
        Assert.Contains("Finished installation procedure on ", log)
        ' The /PR run stores no proxy password.
        Assert.Null(ProductValue("Security", "Proxy Password"))
    End Sub

    ''' <summary>
    ''' DEBUG is read in the third, fourth or fifth place and "_NOCOM" is dropped from the type: a
    ''' debug run of the mobile install logs the ProgIDs of the COM+ package.
    ''' </summary>
    <Theory>
    <InlineData(True, "NETMOBILE_NOCOM", "DEBUG")>
    <InlineData(True, "NETMOBILE", "/S", "DEBUG")>
    <InlineData(True, "NETMOBILE", "/S", "X", "DEBUG")>
    <InlineData(False, "NETMOBILE", "X", "/S")>
    Public Sub DebugIsReadInTheThirdToFifthPlace(ByVal bExpectDebug As Boolean, ParamArray args As String())
        TestMachine.Fresh()
        ' The password is put in front, so it counts as the first place: in the third row DEBUG is
        ' fifth, after secret123, NETMOBILE, /S and X.
        RunProgram({"secret123"}.Concat(args).ToArray())
        Dim log As String = ReadLog()
        Assert.Contains("BEGIN INSTALLATION - MOBILE", log)
        Assert.Equal(bExpectDebug, log.Contains("ProgIDs in "))
    End Sub

End Class
