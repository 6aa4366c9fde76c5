' Shows one screen form while hiding the others, and sends a control action to a device.
' ShowScreenOnly checks the screen's passcode first. It then either opens a special screen as a
' modal dialog, or animates and shows the real form, asks for a data refresh and hides every other
' visible screen while holding screenLockObj. ControlDevice looks up the device, fills a
' CAPIControl and passes it to a Util handler chosen by control type.
Imports System.Drawing.Imaging


Imports System.Net.Sockets
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports QuaveRel.Util


Partial Public Class HSButton

    ''' <summary>
    ''' The values are distinct powers of two, so they can be combined with Or; for example, Slide
    ''' Or HOR_Positive gives 262145.
    ''' </summary>
    Public Enum AnimateStylesAPI As Integer
        Slide = 262144
        Activate = 131072
        Blend = 524288
        Hide = 65536
        Center = 16
        HOR_Positive = 1
        HOR_Negative = 2
        VER_Positive = 4
        VER_Negative = 8
    End Enum

    Public Enum device_display_mode_values As Integer
        display_location2 = 0
        display_location1 = 1
        display_devices = 2
        display_control = 3
    End Enum

    Public Enum events_display_mode_values As Integer
        display_groups = 0
        display_events = 1
    End Enum

    Private Enum music_display_mode_values As Integer
        MUSIC_NOTHING_SET = -1
        display_categories = 0
        display_genres = 1
        display_artists = 2
        display_albums = 3
        display_tracks = 4
        display_playlists = 5
    End Enum

    Private Sub ShowScreenOnly(ByRef sc As ScreenForm, Optional ByVal skipSpecial As Boolean = False)

        Dim scf As ScreenForm
        Dim scr As ScreenFormReal
        Dim locScreenTitle As String
        Dim sc_special As ScreenForm

        Try


            ' The title is lowercased once here so that the hide loop below compares titles
            ' without regard to case.
            locScreenTitle = sc.ScreenData.ScreenTitle.ToLower
            scr = Util.Get_ScreenFormReal(sc)

            'See Passcode
            If HandleScreenPasscode(scr) = False Then
                ' If the passcode check fails, the method returns before any screen is shown or
                ' hidden.
                Exit Sub
            End If

            'Check if this device screnn has to be handled as a special screen
            If skipSpecial = False Then
                ' An empty Device_Types means the normal screen path is used.
                If sc.ScreenData.Device_Types = "" Then
                    'Ok, no special screen set...
                Else
                    ' If BuildSpecialScreen returns Nothing, the code falls through and shows the
                    ' ordinary form instead.
                    sc_special = Util.BuildSpecialScreen("", sc.ScreenData.ScreenTitle)
                    If Not sc_special Is Nothing Then
                        scr = Util.Get_ScreenFormReal(sc_special)
                        ' ActionBusy is cleared before ShowDialog because ShowDialog blocks until
                        ' the dialog closes. The Exit Sub that follows leaves the other screens
                        ' untouched.
                        ActionBusy = False
                        scr.ShowDialog()
                        Exit Sub
                    End If
                End If
            End If

            'Hide all other screens
            If Not scr Is Nothing Then

                ' The animation runs before Show, so it applies as the window appears.
                DoAnimateWindow(sc.ScreenData.Animate_Style, sc.ScreenData.Animate_Delay, scr, True)
                scr.Show()
                scr.BringToFront()
                scr.Refresh()

                ' The refresh flag is set only when a real form was found and shown.
                Util.ForceScreenDataUpdate = True

            End If
            ' The lock is held for the whole loop so ScreenCollection is not read while another
            ' thread changes it.
            SyncLock screenLockObj
                For Each scf In ScreenCollection

                    If Not scf.ActiveForm Is Nothing Then
                        If scf.ActiveForm.Visible Then

                            ' Every visible form whose title differs is hidden, so the target and
                            ' any screen with the same title stay visible.
                            If scf.ScreenData.ScreenTitle.ToLower <> locScreenTitle Then
                                scf.ActiveForm.Hide()
                                scf.ActiveForm.Refresh()
                            End If
                        End If
                    End If

                Next

            End SyncLock
        Catch ex As Exception
            ' Errors are reported in a message box and are not passed to the caller.
            MsgBox("Error in ShowScreenOnly: " & ex.Message & Err.Erl.ToString)
        End Try

    End Sub


    Private Sub ControlDevice(ByVal ActDvEvRef As Integer, ByVal ActControl_Data As Object, ByVal ActControl_Value As Object, ByVal ActControl_Type As Integer, ByVal ActControl_Label As String)


        Dim linkDevice As DeviceInfo
        Dim control_action As CAPIControl

        control_action = New CAPIControl

        ' A reference of zero or less does nothing.
        If ActDvEvRef > 0 Then
            Try
                ' The key is "K" plus the reference, so 42 gives "K42". If the lookup throws, the
                ' device is treated as missing and the method returns.
                linkDevice = Util.HSDevices("K" & ActDvEvRef.ToString)
            Catch ex As Exception
                linkDevice = Nothing
            End Try
            If linkDevice Is Nothing Then Exit Sub
            With control_action
                .ControlData = ActControl_Data
                .ControlType = ActControl_Type
                .ControlValue = ActControl_Value
                .Label = ActControl_Label
                Select Case .ControlType
                    Case CAPIControlType.Button
                        ' A button needs both a non-blank label and data, or the request is
                        ' dropped.
                        If .Label.Trim = "" Then
                            Exit Sub
                        End If
                        If .ControlData Is Nothing Then Exit Sub
                        Util.CAPIHandleButton(ActDvEvRef, .Label, .ControlData.ToString)
                    Case CAPIControlType.IRButton
                        If .ControlData Is Nothing Then Exit Sub
                        Util.CAPIHandleIRCommand(ActDvEvRef, .ControlData)
                    Case CAPIControlType.Status
                        Dim holdStatus As Integer
                        Try
                            ' Status data that cannot convert to Integer falls back to 0, so "abc"
                            ' gives 0.
                            holdStatus = .ControlData
                        Catch ex As Exception
                            holdStatus = 0
                        End Try
                        If .ControlValue Is Nothing Then Exit Sub
                        Util.CAPIHandleStatus(ActDvEvRef, .ControlValue.ToString, holdStatus)
                    Case CAPIControlType.Values
                        Dim holdval As Integer
                        If .ControlValue Is Nothing Then Exit Sub
                        Try
                            ' A value that converts, such as "12", becomes 12; one that cannot
                            ' convert ends the method without setting anything.
                            holdval = .ControlValue
                        Catch ex As Exception
                            Exit Sub
                        End Try
                        Util.SetDeviceValue(ActDvEvRef, holdval)
                    ' Any other control type does nothing.
                    Case Else
                End Select
            End With
        End If

    End Sub

End Class
