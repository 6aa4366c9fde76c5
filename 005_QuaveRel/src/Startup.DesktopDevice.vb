Partial Public Class Startup

    ''' <summary>
    ''' Shows a broadcast or caller ID message in the message window for secs seconds.
    ''' </summary>
    Public Sub ShowMessage(ByVal msg As String, ByVal secs As Integer, ByVal owner As Form)
        If messageForm Is Nothing OrElse messageForm.IsDisposed Then messageForm = New FrmMessage4
        messageForm.ShowMessage(msg, secs)
    End Sub

    ''' <summary>
    ''' Projects are kept in My QuaveRel Projects under the user's documents.
    ''' </summary>
    Private Sub SetDefaultProjectFolder()
        WindowsDefaultProjectFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\My QuaveRel Projects"
    End Sub

    Public Function IsRBR70Screen() As Boolean
        Return RBR70.IsRBR70Screen()
    End Function

    ''' <summary>
    ''' A desktop screen is never dimmed, so there is no level to restore.
    ''' </summary>
    Public Function RestoreDimLevel() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The desktop client leaves the taskbar alone, so there is nothing to show again.
    ''' </summary>
    Public Shared Sub UnhideTaskbar()
    End Sub
End Class
