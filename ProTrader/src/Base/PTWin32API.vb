Namespace Base
''' <summary>Windows API helpers.</summary>
Public NotInheritable Class PTWin32API

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The error code the last DLL call (Declare, which keeps it) left, for example after
    ''' InternetSetCookie.
    ''' </summary>
    Public Shared Function GetLastError() As Integer
        Return Runtime.InteropServices.Marshal.GetLastWin32Error()
    End Function

End Class
End Namespace
