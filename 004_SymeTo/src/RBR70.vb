''' <summary>
''' Gives fixed answers for screen detection and brightness, with IsRBR70Screen returning False and
''' GetBrightness returning 100.
''' </summary>
Module RBR70

#Region "IS SCREENANDISSUN.DLL"

    Public Function IsRBR70Screen() As Boolean
		Return False
    End Function
#End Region

#Region "BRIGHTNESS.DLL"
    Public Function SetBrightness(ByVal value As Int32) As Int32
     End Function
    Public Function GetBrightness() As Int32
		Return 100

    End Function
#End Region
End Module

Namespace MyCFInterop


    ''' <summary>
    ''' Keeps the pointer that Memory.StringToHLocalUni returns. ToString reads it back as Unicode
    ''' text, so it should be called only before Free releases that pointer.
    ''' </summary>
    Public Structure StringPtr
        Private szString As IntPtr

        Public Sub New(ByVal s As String)
            Me.szString = Memory.StringToHLocalUni(s)
        End Sub
        Public Overrides Function ToString() As String
            Return Runtime.InteropServices.Marshal.PtrToStringUni(Me.szString)
        End Function
        Public Sub Free()
            Memory.FreeHLocal(Me.szString)
        End Sub

    End Structure
End Namespace
