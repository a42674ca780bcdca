Namespace Global.CylaTia.Installation

    Public Module modCommandLine

        ''' <summary>
        ''' The raw command line, as Main's offsets into System.Environment.CommandLine expect.
        ''' </summary>
        Public Function CommandLine() As String
            Return System.Environment.CommandLine
        End Function

        ''' <summary>
        ''' The program's path at index 0, then the arguments.
        ''' </summary>
        Public Function CommandLineArgs() As String()
            Return System.Environment.GetCommandLineArgs()
        End Function

        Public Function CommandLineIsEmpty() As Boolean
            Return CommandLineArgs().Length <= 1
        End Function

    End Module

End Namespace
