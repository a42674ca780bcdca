Namespace Global.CylaTia.Installation

    ''' <summary>
    ''' Registry root handle and value-type codes, as the Windows registry API numbers them.
    ''' </summary>
    Public Module Constants
        Public Const HKEY_LOCAL_MACHINE As Integer = &H80000002
        Public Const REG_SZ As Integer = 1
        Public Const REG_DWORD As Integer = 4
    End Module

End Namespace
