Namespace Global.CylaTia.Installation

    ''' <summary>
    ''' The installer's log: MEInstall.Log in the program's folder, or another file there while
    ''' SetLogFileName names one.
    ''' </summary>
    Public Module modLogging

        Private Const DefaultLogFileName As String = "MEInstall.Log"
        Private mLogFileName As String = DefaultLogFileName

        Private Function LogFilePath() As String
            Return Global.LanreFen.My.Application.Info.DirectoryPath & "\" & mLogFileName
        End Function

        Public Sub LogActivity(ByVal LogType As Integer, ByVal Text As String)
            System.IO.File.AppendAllText(LogFilePath(), Format(Now, "yyyy-MM-dd HH:mm:ss") & vbTab & Text & vbCrLf)
        End Sub

        ''' <summary>
        ''' An empty name goes back to MEInstall.Log.
        ''' </summary>
        Public Sub SetLogFileName(ByVal FileName As String)
            If Len(FileName) = 0 Then
                mLogFileName = DefaultLogFileName
            Else
                mLogFileName = FileName
            End If
        End Sub

        ''' <summary>
        ''' Empties the current log; a new installation (True) starts again from MEInstall.Log.
        ''' </summary>
        Public Sub ClearLog(ByVal bNewInstallation As Boolean)
            If bNewInstallation Then SetLogFileName("")
            System.IO.File.WriteAllText(LogFilePath(), "")
        End Sub

    End Module

End Namespace
