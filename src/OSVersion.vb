Option Explicit On

Module OSVersion
    Public Const VERSION As String = "Version: 1.2010.0216.0446"
    Public g_Is64 As Boolean

    Public Function Is64bit() As Boolean
        ' Returns False on every platform, without reading or setting g_Is64.
        Return False
    End Function
End Module
