Imports System.Text.RegularExpressions

''' <summary>
''' The message window for broadcasts and caller ID: the message (HTML shown as its text), a
''' Dismiss button, and a close after the given seconds (0 or 999 keeps it up).
''' </summary>
Public Class FrmMessage4
    Inherits Form

    Private ReadOnly LblMessage As New Label
    Private WithEvents ButDismiss As New Button
    Private WithEvents CloseTimer As New Timer

    Public Sub New()
        Text = "QuaveRel Notification"
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        StartPosition = FormStartPosition.CenterScreen
        TopMost = True
        ClientSize = New Size(320, 200)
        LblMessage.SetBounds(8, 8, 304, 148)
        LblMessage.Font = New Font("Arial", 10, FontStyle.Bold)
        ButDismiss.SetBounds(120, 164, 80, 28)
        ButDismiss.Text = "Dismiss"
        Controls.Add(LblMessage)
        Controls.Add(ButDismiss)
    End Sub

    Public Sub ShowMessage(ByVal msg As String, ByVal secs As Integer, Optional ByVal caption As String = "")
        If caption <> "" Then Text = caption
        LblMessage.Text = HtmlToText(msg)
        CloseTimer.Enabled = False
        If secs > 0 And secs <> 999 Then
            CloseTimer.Interval = secs * 1000
            CloseTimer.Enabled = True
        End If
        Show()
        BringToFront()
    End Sub

    ''' <summary>
    ''' Line breaks where the HTML breaks lines or rows, tags dropped, entities decoded.
    ''' </summary>
    Public Shared Function HtmlToText(ByVal html As String) As String
        If html Is Nothing Then Return ""
        Dim s As String = Regex.Replace(html, "\s*[\r\n]+\s*", " ")
        s = Regex.Replace(s, "<\s*(br|p|/tr|/p|/div)[^>]*>", vbCrLf, RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "<[^>]*>", "")
        Return Net.WebUtility.HtmlDecode(s).Trim
    End Function

    Private Sub ButDismiss_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButDismiss.Click
        Hide()
    End Sub

    Private Sub CloseTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles CloseTimer.Tick
        CloseTimer.Enabled = False
        Hide()
    End Sub
End Class
