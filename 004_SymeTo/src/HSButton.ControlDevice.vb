' Handles on-screen actions: one routine switches which screen form is showing and another sends a
' control command to a device. ShowScreenOnly first checks the screen's passcode. A screen with
' device types gets a special popup shown as a modal dialog. Any other screen is shown normally,
' and every other visible screen with a different title is hidden. ControlDevice looks up the
' device by its reference and passes the request to a Util handler chosen by the control type.
Imports System.Net.Sockets
Imports Microsoft.WindowsCE.Forms
Imports System.Runtime.InteropServices

Partial Public Class HSButton

    Public Enum events_display_mode_values As Integer
        display_groups = 0
        display_events = 1
    End Enum
    Public Enum device_display_mode_values As Integer
        display_location2 = 0
        display_location1 = 1
        display_devices = 2
        display_control = 3
    End Enum
    Private Enum music_display_mode_values As Integer
        display_categories = 0
        display_genres = 1
        display_artists = 2
        display_albums = 3
        display_tracks = 4
        display_playlists = 5
    End Enum

#Region "Regular Screen Buttons"

    ''' <summary>
    ''' Case is ignored in the title comparison below because both sides are lowercased, so
    ''' "Kitchen" and "kitchen" count as the same screen.
    ''' </summary>
    Private Sub ShowScreenOnly(ByRef sc As ScreenForm, Optional ByVal skipSpecial As Boolean = False)

        Try

            Dim locScreenTitle As String = sc.ScreenData.ScreenTitle.ToLower

            Dim scr As ScreenFormReal = Util.Get_ScreenFormReal(sc)

            'if screen has passcode and no passcode entered or incorrect is entered just exit

            If HandleScreenPasscode(scr) = False Then Exit Sub

            ' When skipSpecial is True, the special-screen branch is bypassed and the regular form
            ' is always shown.
            If skipSpecial Then
            ElseIf sc.ScreenData.Device_Types <> "" Then
                ' The popup is built from the screen title alone, with an empty first argument; if
                ' the builder returns Nothing, the regular form is shown instead.
                Dim tempScreen As ScreenForm = Util.BuildSpecialScreen("", sc.ScreenData.ScreenTitle)
                If Not tempScreen Is Nothing Then
                    'show dialog odd screen - device popup
                    scr = Util.Get_ScreenFormReal(tempScreen)
                    ' ActionBusy is cleared before ShowDialog because ShowDialog blocks until the
                    ' popup closes, and the Sub then exits without hiding other screens.
                    Util.ActionBusy = False
                    scr.ShowDialog()
                    Exit Sub
                End If
            End If
            If Not scr Is Nothing Then
                'show regular screen - J Form
                scr.Show()
                scr.BringToFront()
                scr.Refresh()
                ' Asks for the screen's data to be refreshed now that it is visible.
                Util.ForceScreenDataUpdate = True
            End If

            ' The screen collection is walked under screenLockObj so no other thread changes it
            ' while forms are hidden.
            SyncLock Util.screenLockObj

                For Each scrA As ScreenForm In Util.ScreenCollection
                    If Not scrA.ActiveForm Is Nothing Then
                        If scrA.ActiveForm.Visible Then
                            If scrA.ScreenData.ScreenTitle.ToLower <> locScreenTitle Then
                                scrA.ActiveForm.Hide()
                                scrA.ActiveForm.Refresh()
                            End If
                        End If
                    End If
                Next scrA

            End SyncLock
        Catch ex As Exception
            MsgBox("Error in ShowScreenOnly: " & ex.Message & Err.Erl.ToString)
        End Try

    End Sub

    Private Sub ControlDevice(ByVal ActDvEvRef As Integer, _
    ByVal ActControl_Data As Object, ByVal ActControl_Value As Object, _
    ByVal ActControl_Type As Integer, ByVal ActControl_Label As String)


        'interface to device control APIs

        Dim NewControl As New CAPIControl

        Dim DeviceControlled As DeviceInfo

        ' Zero or negative references are ignored before any lookup.
        If ActDvEvRef <= 0 Then Exit Sub


        Try

            ' The device key is "K" followed by the reference, so reference 42 looks up "K42"; if
            ' the lookup throws, the device is treated as not found.
            DeviceControlled = Util.HSDevices("K" & ActDvEvRef.ToString)
        Catch ex As Exception
            'should not get here
            DeviceControlled = Nothing
        End Try


        If DeviceControlled Is Nothing Then Exit Sub
        NewControl.ControlData = ActControl_Data
        NewControl.ControlType = ActControl_Type
        NewControl.ControlValue = ActControl_Value
        NewControl.Label = ActControl_Label

        Select Case NewControl.ControlType
            Case CAPIControlType.Button
                ' A Button needs a non-blank label, and it is only sent when ControlData is set.
                If NewControl.Label.Trim = "" Then Exit Sub
                If Not NewControl.ControlData Is Nothing Then
                    Util.CAPIHandleButton(ActDvEvRef, NewControl.Label, NewControl.ControlData.ToString)
                End If

            Case CAPIControlType.IRButton
                If NewControl.ControlData Is Nothing Then Exit Sub
                ' ControlData is turned into an IR command number with CInt.
                Util.CAPIHandleIRCommand(ActDvEvRef, CInt(NewControl.ControlData))

            Case CAPIControlType.Status
                Dim holdStatus As Integer
                Try
                    ' Status data that cannot be converted falls back to 0, and the status is
                    ' still sent if ControlValue is set.
                    holdStatus = CInt(NewControl.ControlData)
                Catch ex As Exception
                    holdStatus = 0
                End Try
                If Not NewControl.ControlValue Is Nothing Then
                    Util.CAPIHandleStatus(ActDvEvRef, NewControl.ControlValue.ToString, holdStatus)
                End If

            Case CAPIControlType.Values
                If Not NewControl.ControlValue Is Nothing Then
                    Dim holdval As Integer
                    Try
                        ' A value that cannot be converted to Integer ends the Sub without setting
                        ' the device.
                        holdval = CInt(NewControl.ControlValue)
                    Catch
                        Exit Sub
                    End Try
                    Util.SetDeviceValue(ActDvEvRef, holdval)
                End If

        End Select  'select for control type

    End Sub

#End Region 'regular screen buttons



End Class
