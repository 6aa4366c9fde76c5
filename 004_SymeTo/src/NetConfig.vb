' Shows and edits the client name, server connection details, mouse hiding, the title-bar option
' and, on the RBR70 screen, the dimming and brightness sliders, all read and written through the
' shared Settings accessor. Load copies each setting into a module-level variable and its control,
' and keeps the loaded server values in OLD_ copies. SaveClientInfo writes the controls back and
' compares them with those copies to raise bReconnect and NetConfigChanged. NetConfigOpen is true
' from load until close. Most setting groups sit in their own Try, so one failing read or write
' does not stop the others.
Imports System.ComponentModel

Public Class NetConfig

    ''' <summary>
    ''' Set true by SaveClientInfo when the location, port, user or password changes. Nothing here
    ''' resets it, so it reports a change from any earlier save.
    ''' </summary>
    Public NetConfigChanged As Boolean = False
    Private Sub NetConfig_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        Try

            ' Hides the soft input panel that ButKeyboard may have opened, so it does not stay up
            ' after the form closes. Any failure is ignored.
            Dim ip As New Microsoft.WindowsCE.Forms.InputPanel
            ip.Enabled = False
        Catch ex As Exception
        End Try


        NetConfigOpen = False
    End Sub

    Private Sub NetConfig_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        NetConfigOpen = True
        Me.AutoScroll = False
        Label3.Visible = True
        txtPort.Visible = True
        ButKeyboard.Visible = True

        ' On other screens the dimming and brightness controls are hidden. On RBR70 they keep
        ' their designed visibility.
        If gStartup.IsRBR70Screen Then
        Else
            LblDimLevel.Visible = False
            LblDimTimer.Visible = False
            TrackDimTimer.Visible = False
            TrackDimLevel.Visible = False
            TrackDimTimer.Visible = False
            Label6.Visible = False
            TrackBar3.Visible = False
            Label5.Visible = False
        End If

        Try
            ClientName = Settings("ClientName", False, "False").Trim
            If ClientName Is Nothing Then ClientName = ""
            If ClientName.Trim = "" Then
                ' An empty stored name falls back to the device host name, so the box is not shown
                ' blank.
                ClientName = System.Net.Dns.GetHostName
            End If
            txtName.Text = ClientName

            ChkHideMouse.Checked = Settings("HideMouse", True, CStr(False))

            If gStartup.IsRBR70Screen Then
                ' A missing or non-numeric setting reads as 0. A value outside the slider range
                ' (0-60, 0-100) throws, and the catch then skips the remaining sliders.
                TrackDimTimer.Value = Val(Settings("DimTimer", False, "False"))
                TrackDimLevel.Value = Val(Settings("DimLevel", False, "False"))
                TrackBar3.Value = RBR70.GetBrightness
            End If
        Catch ex As Exception

        End Try

        Try
            ServerLocation = Settings("ServerLocation", False, "False").Trim
            ' The OLD_ copies hold the values as loaded, so SaveClientInfo can tell whether a
            ' reconnect is needed.
            OLD_ServerLocation = ServerLocation
            txtLocation.Text = ServerLocation
        Catch ex As Exception
        End Try

        Try
            ServerPort = Val(Settings("ServerPort", False, "False").Trim)
            OLD_ServerPort = ServerPort
        Catch ex As Exception

        End Try
        ' A missing port reads as 0 and is shown as 10200, but OLD_ServerPort keeps 0. Saving that
        ' default later therefore counts as a change and requests a reconnect.
        If ServerPort = 0 Then ServerPort = 10200
        txtPort.Text = ServerPort.ToString
        Try
            ServerUser = Settings("ServerUser", False, "False").Trim
            OLD_ServerUser = ServerUser
            If ServerUser = "" Then
                ' The box shows "default" while OLD_ServerUser holds the empty stored value, so
                ' saving without edits still differs and requests a reconnect. The password below
                ' works the same way.
                ServerUser = "default"
            End If
            txtUserName.Text = ServerUser
        Catch ex As Exception
        End Try

        Try
            ServerPass = Settings("ServerPass", False, "False").Trim
            OLD_ServerPass = ServerPass
            If ServerPass = "" Then
                ServerPass = "default"
            End If
            txtPassword.Text = ServerPass
        Catch ex As Exception
        End Try

        Try
            ChkAddTitleBar.Checked = Settings("Add Titlebar", False, "False")

        Catch ex As Exception

        End Try

    End Sub

    Public Sub SaveClientInfo()


        Try

            ClientName = txtName.Text.Trim
            If ClientName Is Nothing Then ClientName = ""
            If ClientName.Trim = "" Then
                ClientName = System.Net.Dns.GetHostName
            End If

            ' Reached only when the host name lookup also returns empty.
            If ClientName = "" Then ClientName = "UnNamed"

            Settings("ClientName", False, "False") = ClientName
            Settings("HideMouse", False, "False") = ChkHideMouse.Checked.ToString

            If gStartup.IsRBR70Screen Then
                Settings("DimTimer", False, "False") = TrackDimTimer.Value
                Settings("DimLevel", False, "False") = TrackDimLevel.Value
                Settings("ScreenBrightness", False, "False") = TrackBar3.Value

                ' The new dim timer takes effect at once, not only after a restart.
                DimDuration = TrackDimTimer.Value
            End If

            If ChkHideMouse.Checked = True Then
                Cursor.Hide()
            Else
                Cursor.Show()
            End If


        Catch ex As Exception

        End Try

        Try
            ServerLocation = txtLocation.Text.Trim
            Settings("ServerLocation", False, "False") = ServerLocation
            If ServerLocation <> OLD_ServerLocation Then
                OLD_ServerLocation = ServerLocation
                bReconnect = True
                NetConfigChanged = True
            End If
        Catch ex As Exception
        End Try

        Try
            ServerPort = Val(txtPort.Text.Trim)
            If ServerPort = 0 Then ServerPort = 10200
            Settings("ServerPort", False, "False") = ServerPort.ToString
            ' For example, typing "abc" gives Val 0, so 10200 is saved.
            If ServerPort <> OLD_ServerPort Then
                OLD_ServerPort = ServerPort
                bReconnect = True
                NetConfigChanged = True
            End If
        Catch ex As Exception
        End Try

        Try
            ServerUser = txtUserName.Text.Trim
            Settings("ServerUser", False, "False") = ServerUser.Trim
            ' Unlike location and port, OLD_ServerUser and OLD_ServerPass are not updated here.
            ' Each later save with the same values sets bReconnect again until the form is loaded
            ' anew.
            If ServerUser <> OLD_ServerUser Then
                bReconnect = True
                NetConfigChanged = True

            End If
        Catch ex As Exception
        End Try

        Try
            ServerPass = txtPassword.Text.Trim
            Settings("ServerPass", False, "False") = ServerPass
            If OLD_ServerPass <> ServerPass Then
                bReconnect = True
                NetConfigChanged = True
            End If
        Catch ex As Exception
        End Try

        Try

            Settings("Add Titlebar", False, "False") = ChkAddTitleBar.Checked.ToString

        Catch ex As Exception
        End Try


        ' When a reconnect was requested, dteDisconnect is cleared to Nothing.
        If bReconnect Then dteDisconnect = Nothing

    End Sub

    Private Sub butCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub butSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butSave.Click
        ' Saving happens before DialogResult is set, because setting it closes a modal form.
        SaveClientInfo()
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub ButKeyboard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButKeyboard.Click
        Try
            Dim ip As New Microsoft.WindowsCE.Forms.InputPanel
            ip.Enabled = True
        Catch ex As Exception

        End Try
    End Sub

    Private Sub TrackDimTimer_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TrackDimTimer.ValueChanged
        Label5.Text = TrackDimTimer.Value.ToString
    End Sub

    Private Sub TrackBar3_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TrackBar3.ValueChanged
        ' Brightness is applied live as the slider moves, before Save. Cancel does not restore it.
        RBR70.SetBrightness(TrackBar3.Value)
    End Sub

End Class
