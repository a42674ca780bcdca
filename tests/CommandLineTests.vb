Public Class CommandLineTests

    <Fact>
    Public Sub SafeStandardOnlyLogs()
        TestMachine.Fresh()
        RunProgram("secret123", "SAFE_STANDARD")
        Dim log As String = ReadLog()
        Assert.Contains("Command Line Arguments: ", log)
        Assert.DoesNotContain("secret123", log)
        Assert.Contains("[Password] SAFE_STANDARD", log)
        Assert.Contains("Finished installation procedure on ", log)
        Assert.DoesNotContain("BEGIN INSTALLATION", log)
    End Sub

End Class
