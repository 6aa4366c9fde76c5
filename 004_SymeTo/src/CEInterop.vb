''' <summary>
''' Special folder numbers (CSIDL) of SHGetSpecialFolderPath.
''' </summary>
Public Enum ceFolders
    Programs = 2
    Personal = 5
    Startup = 7
    Windows = 36
End Enum

Namespace MyCFInterop
    ''' <summary>
    ''' Native Unicode string copies for device calls.
    ''' </summary>
    Public Class Memory
        Public Shared Function StringToHLocalUni(ByVal s As String) As IntPtr
            Return Runtime.InteropServices.Marshal.StringToHGlobalUni(s)
        End Function

        Public Shared Sub FreeHLocal(ByVal p As IntPtr)
            Runtime.InteropServices.Marshal.FreeHGlobal(p)
        End Sub
    End Class
End Namespace
