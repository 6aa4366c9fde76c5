Namespace MyCENotification
    ''' <summary>
    ''' The device's notification bubble, shown as a message window.
    ''' </summary>
    Public Class Notification
        Private Window As FrmMessage4

        Public Sub Add(ByVal html As String, ByVal title As String, ByVal secs As Integer, ByVal hIcon As IntPtr)
            If Window Is Nothing OrElse Window.IsDisposed Then Window = New FrmMessage4
            Window.ShowMessage(html, secs, title)
        End Sub
    End Class
End Namespace
