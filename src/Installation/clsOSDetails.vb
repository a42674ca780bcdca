Namespace Global.CylaTia.Installation

    ''' <summary>
    ''' The Windows version from SOFTWARE\Microsoft\Windows NT\CurrentVersion: 6.0 is Windows
    ''' Server 2008, 6.1 and above are later.
    ''' </summary>
    Public Class clsOSDetails

        Private ReadOnly mVersion As Double

        Public Sub New()
            ' Val reads the leading number of the text, e.g. "6.1" gives 6.1; an empty or
            ' non-numeric text gives 0, which makes all three properties False.
            mVersion = Val(GetRegistryString("SOFTWARE\Microsoft\Windows NT\CurrentVersion", "CurrentVersion", 3))
        End Sub

        Public ReadOnly Property IsWin2K8() As Boolean
            Get
                ' An exact match, so 6.1 and later are not counted here.
                Return mVersion = 6.0
            End Get
        End Property

        Public ReadOnly Property IsWin2KOrLater() As Boolean
            Get
                Return mVersion >= 5.0
            End Get
        End Property

        Public ReadOnly Property IsWindowsV6orLater() As Boolean
            Get
                Return mVersion >= 6.1
            End Get
        End Property

    End Class

End Namespace
