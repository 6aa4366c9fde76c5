' Routes value changes from a screen widget (track bar, drop list, list box or text box) to
' device, music, event and screen actions, and also hides, disables, scrolls and animates the
' widget's controls and windows. MeValueChange is the shared change handler: it branches on
' Data.WidgetType and hands list-box changes to Process_ListBox. The list box works as a
' drill-down browser for music, devices and events. Each level is kept in mode fields such as
' music_display_mode and device_display_mode, plus saved selections, filters and top indexes. Flag
' fields guard against re-entry while a change is being handled, and lock-out flags suppress
' changes that the program makes itself. Option Strict Off permits the late-bound browser DOM
' calls and lets the Object values of SelectedItem be assigned to String fields.
Option Strict Off
Option Explicit On

Partial Public Class HSButton
    Inherits Object



#Region "Window Animations"
    ''' <summary>
    ''' Native Win32 AnimateWindow; the window handle is declared as a 32-bit Integer, so callers
    ''' pass Handle.ToInt32, and the Boolean result is ignored everywhere in this file.
    ''' </summary>
    Private Declare Auto Function AnimateWindow Lib "user32.dll" (ByVal hWnd As Integer, ByVal dwTime As Integer, ByVal dwFlags As Integer) As Boolean

    ''' <summary>
    ''' Animates a screen window being shown or hidden over delay milliseconds. The style argument
    ''' only decides whether anything runs at all (None skips it); the effect itself is taken from
    ''' scr.ScreenData.Animate_Style. For directional styles, OpenWindow picks the opposite
    ''' direction bit when closing, so the close plays the open motion in reverse.
    ''' </summary>
    Public Shared Sub DoAnimateWindow(ByVal style As AnimateStyles, ByVal delay As Integer, ByVal scr As ScreenFormReal, ByVal OpenWindow As Boolean)
        If (style <> AnimateStyles.None) Then
            Dim start_flag As Integer
            ' start_flag is ORed into every call below and is the only thing that tells the API
            ' whether the window is being shown or hidden.
            If OpenWindow Then
                start_flag = &H20000 ' Active Window
            Else
                start_flag = &H10000  ' Inactive Window
            End If
            ' Each case combines start_flag with effect bits. The slide cases add &H40000 to the
            ' same direction bits (&H1, &H2, &H4, &H8) that the roll cases use on their own.
            Select Case scr.ScreenData.Animate_Style
                Case AnimateStyles.Fade : AnimateWindow(scr.Handle.ToInt32, delay, &H80000 Or start_flag)
                Case AnimateStyles.Center : AnimateWindow(scr.Handle.ToInt32, delay, &H10 Or start_flag)
                ' Direction bits swap between opening and closing: SlideDown opens with &H4 and
                ' closes with &H8, and SlideUp does the reverse, so the two styles are mirror
                ' images.
                Case AnimateStyles.SlideDown
                    If OpenWindow Then
                        AnimateWindow(scr.Handle.ToInt32, delay, &H40000 Or &H4 Or start_flag) ' SlideDown
                    Else
                        AnimateWindow(scr.Handle.ToInt32, delay, &H40000 Or &H8 Or start_flag) ' SlideUp
                    End If
                ' SlideLeft and SlideRight share the bits &H1 and &H2 but in swapped roles, so
                ' SlideLeft opens with the bit that SlideRight uses to close, and the other way
                ' round.
                Case AnimateStyles.SlideLeft
                    If OpenWindow Then
                        AnimateWindow(scr.Handle.ToInt32, delay, &H40000 Or &H2 Or start_flag) ' SlideRight
                    Else
                        AnimateWindow(scr.Handle.ToInt32, delay, &H40000 Or &H1 Or start_flag) ' SlideLeft
                    End If
                Case AnimateStyles.SlideRight
                    If OpenWindow Then
                        AnimateWindow(scr.Handle.ToInt32, delay, &H40000 Or &H1 Or start_flag) ' SlideLeft
                    Else
                        AnimateWindow(scr.Handle.ToInt32, delay, &H40000 Or &H2 Or start_flag) ' SlideRight
                    End If
                Case AnimateStyles.SlideUp
                    If OpenWindow Then
                        AnimateWindow(scr.Handle.ToInt32, delay, &H40000 Or &H8 Or start_flag) ' SlideUp
                    Else
                        AnimateWindow(scr.Handle.ToInt32, delay, &H40000 Or &H4 Or start_flag) ' SlideDown
                    End If
                ' Roll cases pass the direction bits without &H40000. Each open/close pair again
                ' uses opposite bits, e.g. RollDown opens with &H8 and closes with &H4.
                Case AnimateStyles.RollDown
                    If OpenWindow Then
                        AnimateWindow(scr.Handle.ToInt32, delay, &H8 Or start_flag) ' RollDown
                    Else
                        AnimateWindow(scr.Handle.ToInt32, delay, &H4 Or start_flag) ' RollUp
                    End If
                Case AnimateStyles.RollLeft
                    If OpenWindow Then
                        AnimateWindow(scr.Handle.ToInt32, delay, &H1 Or start_flag) ' RollLeft
                    Else
                        AnimateWindow(scr.Handle.ToInt32, delay, &H2 Or start_flag) ' RollRight
                    End If
                Case AnimateStyles.RollRight
                    If OpenWindow Then
                        AnimateWindow(scr.Handle.ToInt32, delay, &H2 Or start_flag) ' RollRight
                    Else
                        AnimateWindow(scr.Handle.ToInt32, delay, &H1 Or start_flag) ' RollLeft
                    End If
                Case AnimateStyles.RollUp
                    If OpenWindow Then
                        AnimateWindow(scr.Handle.ToInt32, delay, &H4 Or start_flag) ' RollUp
                    Else
                        AnimateWindow(scr.Handle.ToInt32, delay, &H8 Or start_flag) ' RollDown
                    End If
            End Select
        End If
    End Sub

#End Region

#Region "List Box Processing"
    ''' <summary>
    ''' Acts on the currently selected list-box row. It finds the first SelectText entry whose
    ''' trimmed text equals the row's text. A positive HS_Status_Ref_Sel sets that device to the
    ''' matching SelectValue. Otherwise a negative HS_Status_Ref_DeSel selects a browser (music,
    ''' current playlist, devices or events), which either advances its display mode one level or
    ''' performs the final action.
    ''' </summary>
    Private Sub Process_ListBox()
        Dim i As Integer
        Dim selected_text As String

        If (ControlListBox Is Nothing) Then Exit Sub

        Dim deviceInfo As DeviceInfo
        Dim dev_ctl As CAPIControl
        Dim ctlLabel As String

        Dim lbp As WidgetProp_ListBox = Data.wp_ListBox()

        ' With no row selected (index -1) there is nothing to look up, and indexing items would
        ' throw.
        If ControlListBox.SelectedIndex < 0 Then Exit Sub
        ' bInListBoxChange stops a nested call while this one runs. bLockOutListBoxChange lets
        ' other code refill or reselect the list without triggering actions.
        If (bInListBoxChange = True) Then Exit Sub
        If (bLockOutListBoxChange = True) Then Exit Sub


        ' The flag is cleared after the Try block, so an exception swallowed below never leaves it
        ' stuck on and blocking later changes.
        bInListBoxChange = True
        Try
            selected_text = ""
            selected_text = ControlListBox.items(ControlListBox.SelectedIndex).ToString

            ' SelectText and SelectValue are parallel arrays. The index i of the first text match
            ' is also the index into SelectValue, which may be shorter or Nothing, hence the
            ' checks that follow.
            For i = 0 To UBound(lbp.SelectText)
                If (selected_text.Trim = lbp.SelectText(i).Trim) Then
                    If (Data.HS_Status_Ref_Sel > 0) Then
                        ' A selection

                        If (lbp.SelectValue Is Nothing) Then Exit For
                        If (UBound(lbp.SelectValue) >= i) Then
                            If (lbp.SelectValue(i) Is Nothing = False) Then
                                If (NetUtil.Connected And Data.SuppressAssociationAction = False) Then
                                    Try
                                        ' Val reads the leading number of the trimmed value, e.g.
                                        ' " 75 " gives 75, and text with no leading digits gives
                                        ' 0. Any failure inside SetDeviceValue is swallowed.
                                        ' Nothing is sent while disconnected or while
                                        ' SuppressAssociationAction is set.
                                        Util.SetDeviceValue(Data.HS_Status_Ref_Sel, CInt(Val(lbp.SelectValue(i).Trim)))
                                    Catch ex As Exception
                                    End Try
                                End If
                            End If
                        End If

                    ElseIf (Data.HS_Status_Ref_DeSel < 0) Then

                        ' Reached only when HS_Status_Ref_Sel is not positive. The negative
                        ' reference selects which browser this list box is.
                        Select Case Data.HS_Status_Ref_DeSel

                            ' Music browser. Every navigation step records BackTo as the level
                            ' being left, saves that level's selection, filter and TopIndex,
                            ' switches music_display_mode to the next level and scrolls back to
                            ' the top.
                            Case Music_Control.Control_PL_Selector ' music  
                                ' change a music display mode

                                selected_text = ControlListBox.SelectedItem

                                Select Case music_display_mode
                                    Case music_display_mode_values.display_categories
                                        BackTo = music_display_mode_values.display_categories
                                        ' At the category level the row text picks the starting
                                        ' level. "All Genres", "All Artists" and "All Albums" are
                                        ' marker values that the track branch below turns into
                                        ' empty filters.
                                        Select Case ControlListBox.SelectedItem
                                            Case "Genres"
                                                music_display_mode = music_display_mode_values.display_genres
                                                ListPlaylist = ""
                                                ControlListBox.TopIndex = 0
                                                Exit Select

                                            Case "Artists"
                                                selected_text = "All Genres"
                                                ListPlaylist = ""
                                                ListGenre = selected_text
                                                ListGenreFilter = Data.wp_ListBox()._Filter
                                                ListGenreTopIndex = ControlListBox.TopIndex
                                                music_display_mode = music_display_mode_values.display_artists
                                                ControlListBox.TopIndex = 0
                                            Case "Albums"
                                                selected_text = "All Artists"
                                                ListPlaylist = ""
                                                ListArtist = selected_text
                                                ListArtistFilter = Data.wp_ListBox()._Filter
                                                ListArtistTopIndex = ControlListBox.TopIndex
                                                music_display_mode = music_display_mode_values.display_albums
                                                ControlListBox.TopIndex = 0
                                            Case "Playlists"
                                                music_display_mode = music_display_mode_values.display_playlists
                                                ControlListBox.TopIndex = 0
                                                Exit Select

                                            ' Tracks jumps straight to the track level with every
                                            ' filter set to its "All" marker and no playlist, so
                                            ' the later play call carries no filter.
                                            Case "Tracks"
                                                selected_text = "All Albums"
                                                ListGenre = "All Genres"
                                                ListArtist = "All Artists"
                                                ListPlaylist = ""

                                                ListAlbum = selected_text
                                                ListPlaylist = ""
                                                ListAlbumFilter = Data.wp_ListBox()._Filter
                                                ListAlbumTopIndex = ControlListBox.TopIndex
                                                music_display_mode = music_display_mode_values.display_tracks
                                                ControlListBox.TopIndex = 0
                                        End Select
                                    Case music_display_mode_values.display_genres
                                        BackTo = music_display_mode_values.display_genres
                                        ListGenre = selected_text
                                        ListGenreFilter = Data.wp_ListBox()._Filter
                                        ListGenreTopIndex = ControlListBox.TopIndex
                                        music_display_mode = music_display_mode_values.display_artists
                                        ControlListBox.TopIndex = 0

                                    Case music_display_mode_values.display_artists
                                        BackTo = music_display_mode_values.display_artists
                                        ListArtist = selected_text
                                        ListArtistFilter = Data.wp_ListBox()._Filter
                                        ListArtistTopIndex = ControlListBox.TopIndex
                                        music_display_mode = music_display_mode_values.display_albums
                                        ControlListBox.TopIndex = 0

                                    Case music_display_mode_values.display_albums
                                        BackTo = music_display_mode_values.display_albums
                                        ListAlbum = selected_text
                                        ListPlaylist = ""
                                        ListAlbumFilter = Data.wp_ListBox()._Filter
                                        ListAlbumTopIndex = ControlListBox.TopIndex
                                        music_display_mode = music_display_mode_values.display_tracks
                                        ControlListBox.TopIndex = 0

                                    ' At the track level a pick plays music and does not navigate.
                                    ' With SuppressAssociationAction set, Exit Select leaves the
                                    ' mode Select before both the play and the switch to the
                                    ' now-playing screen.
                                    Case music_display_mode_values.display_tracks
                                        ' play a track

                                        If (Data.SuppressAssociationAction) Then Exit Select

                                        ' A non-empty ListPlaylist, set when a playlist was
                                        ' chosen, makes playback come from that playlist. "All
                                        ' Tracks" sends an empty track name so the whole playlist
                                        ' plays.
                                        If (ListPlaylist <> "") Then
                                            ' play from a playlist
                                            If (selected_text = "All Tracks") Then
                                                Util.PlayMusic(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2, "", "", ListPlaylist, "", "", "", "", "")
                                            Else
                                                Util.PlayMusic(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2, "", "", ListPlaylist, "", "", "", "", selected_text)
                                            End If
                                        Else
                                            Dim la_artist As String
                                            Dim la_album As String
                                            Dim la_genre As String

                                            ' Each "All …" marker becomes an empty string. For
                                            ' example, ListArtist "All Artists" with ListAlbum
                                            ' "Blue" yields la_artist "" and la_album "Blue".
                                            la_artist = ""
                                            If (ListArtist = "All Artists") Then
                                                la_artist = ""
                                            Else
                                                la_artist = ListArtist
                                            End If

                                            la_album = ""
                                            If (ListAlbum = "All Albums") Then
                                                la_album = ""
                                            Else
                                                la_album = ListAlbum
                                            End If

                                            la_genre = ""
                                            If (ListGenre = "All Genres") Then
                                                la_genre = ""
                                            Else
                                                la_genre = ListGenre
                                            End If

                                            ' There are three call shapes: "All Tracks" plays
                                            ' whatever matches the filters, no filters at all puts
                                            ' the track title in the seventh argument, and
                                            ' otherwise the title goes in the tenth argument
                                            ' together with the filters.
                                            If (selected_text = "All Tracks") Then
                                                Util.PlayMusic(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2, la_artist, la_album, "", la_genre, "", "", "", "")
                                            ElseIf (la_artist = "" And la_album = "" And la_genre = "") Then
                                                Util.PlayMusic(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2, "", "", "", "", selected_text, "", "", "")
                                            Else
                                                Util.PlayMusic(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2, la_artist, la_album, "", la_genre, "", "", "", selected_text)
                                            End If
                                        End If

                                        ' goto now playing screen
                                        SyncLock Util.screenLockObj
                                            ' The screen list is walked under screenLockObj. Only
                                            ' the first screen whose trimmed, lower-cased title is
                                            ' "now playing" is shown; if there is none, nothing
                                            ' changes.
                                            For Each scr As ScreenForm In Util.ScreenCollection
                                                If (scr.ScreenData.ScreenTitle.Trim.ToLower = "now playing") Then
                                                    ShowScreenOnly(scr, False)
                                                    Exit For
                                                End If
                                            Next
                                        End SyncLock

                                    ' Picking a playlist stores its name and moves to tracks, so
                                    ' the track branch above takes the playlist path.
                                    Case music_display_mode_values.display_playlists
                                        BackTo = music_display_mode_values.display_playlists
                                        ListPlaylist = selected_text
                                        music_display_mode = music_display_mode_values.display_tracks
                                        ControlListBox.TopIndex = 0

                                End Select


                            ' Sends music command 17 with the part of the matched value before its
                            ' first backslash, e.g. "abc\def" sends "abc". An exception, such as
                            ' from a missing value, is swallowed and nothing is sent.
                            Case Music_Control.Control_PL_CurrentPlaylist ' play file
                                Try
                                    Util.MusicCommand(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2, 17, lbp.SelectValue(i).Split("\"c)(0))
                                Catch ex As Exception
                                End Try


                            ' Device browser. Picks move through location2, then location1, then
                            ' devices, then control, storing each chosen row so the next level can
                            ' be listed for it.
                            Case DeviceControlAssoc ' devices

                                Select Case device_display_mode

                                    Case device_display_mode_values.display_location2
                                        ListLocation2 = ControlListBox.SelectedItem
                                        device_display_mode = device_display_mode_values.display_location1

                                    Case device_display_mode_values.display_location1
                                        ListLocation1 = ControlListBox.SelectedItem
                                        device_display_mode = device_display_mode_values.display_devices
                                        ListLocation1Index = ControlListBox.TopIndex

                                    Case device_display_mode_values.display_devices
                                        Try
                                            ' The device reference is read through the widget's
                                            ' SelectedIndex rather than the loop index i. If the
                                            ' lookup throws, ListDeviceRef keeps its previous
                                            ' value.
                                            ListDeviceRef = Data.wp_ListBox().SelectValue(Data.wp_ListBox().SelectedIndex)
                                        Catch ex As Exception
                                        End Try

                                        Dim scr_new As ScreenForm

                                        ' A non-null special screen for the device is shown in
                                        ' place of the list. Only when there is none does the list
                                        ' move on to that device's controls, keeping the current
                                        ' TopIndex for the return.
                                        scr_new = Util.BuildSpecialScreen(ListDeviceRef, "")
                                        If (scr_new Is Nothing = False) Then
                                            ShowScreenOnly(scr_new, True)
                                        Else
                                            device_display_mode = device_display_mode_values.display_control
                                            ListDeviceIndex = ControlListBox.TopIndex
                                        End If

                                        ' This runs in both outcomes, so the next list always
                                        ' starts at its first row.
                                        ControlListBox.TopIndex = 0

                                    Case device_display_mode_values.display_control
                                        ctlLabel = ControlListBox.SelectedItem

                                        ' DirectCast throws if the stored entry is not a
                                        ' DeviceInfo, and the outer Try then ends the handler
                                        ' silently.
                                        deviceInfo = DirectCast(Util.HSDevices(ListDeviceRef), Global.QuaveRel.DeviceInfo)

                                        ' execute the button 
                                        If (Data.SuppressAssociationAction = False) Then
                                            For Each dev_ctl In deviceInfo.Control
                                                ' Only the first control whose label equals the row
                                                ' text runs. The device number is ListDeviceRef
                                                ' minus its first character, e.g. "K42" gives 42,
                                                ' matching the "K" & number keys used in
                                                ' MeValueChange.
                                                If (dev_ctl.Label = ctlLabel) Then
                                                    ' do it 
                                                    ControlDevice(CInt(ListDeviceRef.Substring(1)), dev_ctl.ControlData, dev_ctl.ControlValue, dev_ctl.ControlType, dev_ctl.Label)
                                                    ' The cached status is set to the sent value right
                                                    ' after sending, so displays read from deviceInfo
                                                    ' show the new state at once.
                                                    deviceInfo.Status.Status = dev_ctl.ControlValue
                                                    Exit For

                                                End If
                                            Next

                                        End If

                                End Select


                            Case EventsControlAssoc ' events

                                ' Event browser. The first pick selects a group, and the second
                                ' runs an event only after a confirmation dialog.
                                Select Case events_display_mode

                                    Case events_display_mode_values.display_groups
                                        ListEventGroup = ControlListBox.SelectedItem
                                        events_display_mode = events_display_mode_values.display_events

                                    Case events_display_mode_values.display_events
                                        Dim frm As New FrmAsk
                                        frm.LblPrompt.Text = "Confirm"
                                        frm.ShowDialog()
                                        ' Only Yes triggers the event, with the row's value
                                        ' converted to an integer and the row text as name. The
                                        ' dialog is disposed whatever the answer.
                                        If (frm.DialogResult = DialogResult.Yes) Then
                                            Util.TriggerEvent(CInt(Data.wp_ListBox().SelectValue(Data.wp_ListBox().SelectedIndex)), ControlListBox.SelectedItem)
                                        End If
                                        frm.Dispose()

                                End Select

                        End Select
                    End If

                    ' The loop stops at the first text match even when no branch acted, so
                    ' duplicate texts after it are never checked.
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try

        bInListBoxChange = False

        lbp = Nothing
    End Sub


#End Region

    ''' <summary>
    ''' Shared change handler for every supported widget type. Any exception, including a failed
    ''' cast of e or a Nothing value, is caught by the outer Try and ends the handler silently.
    ''' </summary>
    Private Sub MeValueChange(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim i As Integer
        Dim selected_text As String


        Try

            If (Data Is Nothing) Then Exit Sub

            Select Case Data.WidgetType
                Case widget_types.HS_TrackBar

                    ' we are a TrackBar control
                    Dim te As HSTrackBar.TrackEventArgs = CType(e, HSTrackBar.TrackEventArgs)

                    If (ControlTrackBar Is Nothing) Then Exit Sub

                    Dim tbp As WidgetProp_TrackBar = Data.wp_TrackBar()

                    If (NetUtil.Connected) Then

                        ' bLockOutTrackBarChange lets code move the slider without sending values,
                        ' and nothing happens at all while disconnected.
                        If (bLockOutTrackBarChange = False) Then
                            ' A change is accepted on mouse-up, or during a drag only when
                            ' _TrackRealtime is set. For example, dragging a non-realtime bar
                            ' skips this branch and goes to the mouse-down branch below.
                            If ((te.MouseIsDown And Data.wp_TrackBar()._TrackRealtime) Or (te.MouseIsDown = False)) Then
                                ' accept this change
                                If (Data.HS_Status_Ref_DeSel > 0) Then
                                    ' set a device value
                                    Try

                                        Dim dev As DeviceInfo = Nothing

                                        Try
                                            ' Device keys are "K" plus the reference, e.g.
                                            ' reference 15 looks up "K15". A failed lookup leaves
                                            ' dev as Nothing and nothing is sent.
                                            dev = CType(Util.HSDevices("K" & Data.HS_Status_Ref_DeSel.ToString), Global.QuaveRel.DeviceInfo)
                                        Catch ex As Exception
                                            dev = Nothing
                                        End Try

                                        If (dev Is Nothing = False) Then
                                            dev.Value = ControlTrackBar.Value

                                            ' Dimmable devices go through CAPIHandleStatus with
                                            ' "dimab" and the slider value; all others get a plain
                                            ' SetDeviceValue.
                                            If (dev.can_dim = True) Then
                                                Util.CAPIHandleStatus(Data.HS_Status_Ref_DeSel, "dimab", ControlTrackBar.Value)

                                            Else
                                                Util.SetDeviceValue(Data.HS_Status_Ref_DeSel, ControlTrackBar.Value)
                                            End If
                                        End If

                                    Catch ex As Exception

                                    End Try

                                ElseIf (Data.HS_Status_Ref_DeSel = -220) Then
                                    ' set music volume
                                    Dim music As MusicInfo = Nothing

                                    ' If GetMusicInfo returns Nothing, the assignment below throws
                                    ' and the outer catch ends the handler. Otherwise the cached
                                    ' volume is updated before command 16 sends it.
                                    music = Util.GetMusicInfo(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2)
                                    music.b01_Volume = ControlTrackBar.Value

                                    Util.MusicCommand(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2, 16, ControlTrackBar.Value)

                                ElseIf (Data.HS_Status_Ref_DeSel = -225) Then
                                    ' set music position
                                    Dim music As MusicInfo = Nothing

                                    ' Same pattern for player position: the cached value is
                                    ' updated, then command 18 sends the slider value.
                                    music = Util.GetMusicInfo(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2)
                                    music.b02_PlayerPosition = ControlTrackBar.Value

                                    Util.MusicCommand(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2, 18, ControlTrackBar.Value)

                                ElseIf (te.MouseIsDown) Then
                                    ' For an accepted realtime drag with no device or music
                                    ' target, ActionBusy is cleared and HandleAction runs here,
                                    ' then runs again after the If.
                                    If (Data.wp_TrackBar()._TrackRealtime) Then
                                        ' we are changing the volume for a music device, so we cannot ignore the mouse up
                                        ' therefore, if we are realtime - fore this mouse down to go now.....

                                        Util.ActionBusy = False
                                        HandleAction(True, True)

                                    End If
                                Else
                                    ' Reached on mouse-up with no device or music target. Clearing
                                    ' ActionBusy lets the HandleAction call below go ahead.
                                    Util.ActionBusy = False
                                End If

                                ' Every accepted change ends here. In the device and music
                                ' branches ActionBusy is left as it was before this call.
                                HandleAction(True, True)

                            ElseIf (te.MouseIsDown) Then
                                ' A rejected change that happens during a drag (non-realtime)
                                ' still calls HandleAction, without clearing ActionBusy first.
                                HandleAction(True, True)
                            End If
                        End If
                    End If

                    tbp = Nothing


                Case widget_types.HS_DropList

                    If (ControlDropList Is Nothing) Then Exit Sub


                    Dim dlp As WidgetProp_DropList = Data.wp_DropList()

                    ' Only a real index change is processed. Storing the new index first means a
                    ' repeated event for the same index is ignored.
                    If (dlp.SelectedIndex <> ControlDropList.SelectedIndex) Then
                        dlp.SelectedIndex = ControlDropList.SelectedIndex

                        selected_text = ""
                        ' With no selection SelectedItem is Nothing, so ToString throws and the
                        ' outer catch ends the handler.
                        selected_text = ControlDropList.SelectedItem.ToString
                        For i = 0 To UBound(dlp.SelectText)
                            If (selected_text.Trim = dlp.SelectText(i).Trim) Then
                                ' As in the list box, the first trimmed text match gives the index
                                ' into the parallel SelectValue array, and Val converts it, with 0
                                ' for text that has no leading digits.
                                If (Data.HS_Status_Ref_DeSel > 0) Then
                                    ' set a device value
                                    If (NetUtil.Connected) Then
                                        If (dlp.SelectValue Is Nothing = False) Then
                                            If (UBound(dlp.SelectValue) >= i) Then
                                                If (dlp.SelectValue(i) Is Nothing = False) Then
                                                    Try
                                                        Util.SetDeviceValue(Data.HS_Status_Ref_DeSel, CInt(Val(dlp.SelectValue(i).Trim)))
                                                    Catch ex As Exception
                                                    End Try
                                                End If
                                            End If
                                        End If
                                    End If

                                ElseIf (Data.HS_Status_Ref_DeSel < 0) Then
                                    Select Case Data.HS_Status_Ref_DeSel
                                        Case Music_Control.Control_PL_CurrentPlaylist ' play a music file

                                    End Select
                                End If

                                ' HandleAction runs only when the new text matches a SelectText
                                ' entry, whether or not a device value was sent.
                                Util.ActionBusy = False
                                HandleAction(True, True)
                                Exit For
                            End If
                        Next
                    End If


                    dlp = Nothing

                Case widget_types.HS_ListBox


                    ' List boxes are handled entirely in Process_ListBox, which has its own
                    ' re-entry and lock-out flags.
                    Process_ListBox()


                Case widget_types.HS_TextBox

                    If (ControlTextBox Is Nothing = False) Then
                        ' bInTextBoxChange blocks the nested event raised by the write-back below.
                        ' bLockOutTextBoxChange suppresses changes that other code makes.
                        If (bInTextBoxChange = False) Then
                            If (bLockOutTextBoxChange = False) Then
                                Try
                                    Dim tbp As WidgetProp_TextBox = Data.wp_TextBox()
                                    Dim detected_crlf As Boolean

                                    Dim t As String

                                    detected_crlf = False
                                    t = ControlTextBox.Text
                                    ' InStr returns 0 when the character is absent, so a positive
                                    ' sum means at least one CR or LF is present.
                                    If (InStr(t, vbCr) + InStr(t, vbLf) > 0) Then
                                        detected_crlf = True
                                    End If

                                    ' Stripping happens only when StripCRLF is set. Otherwise t
                                    ' keeps its line breaks and no write-back happens below.
                                    If (tbp.StripCRLF And detected_crlf) Then
                                        t = Replace(t, vbLf, "")
                                        t = Replace(t, vbCr, "")
                                    End If

                                    ' An Enter keypress counts as a change even when the stripped
                                    ' text equals the stored text, so pressing Enter again repeats
                                    ' the action.
                                    If (t <> tbp.Text Or (tbp.EnterIsChange And detected_crlf)) Then

                                        ' With EnterIsChange, plain edits are not stored in
                                        ' tbp.Text. For example, typing "abc" does nothing until
                                        ' Enter, and then "abc" is stored and acted on.
                                        If (tbp.EnterIsChange) Then
                                            If (detected_crlf) Then
                                                tbp.Text = t
                                                If (tbp.IgnoreChange = False) Then
                                                    Util.ActionBusy = False
                                                    HandleAction(True, True)
                                                End If

                                            End If
                                        Else
                                            ' respond to any change
                                            tbp.Text = t
                                            ' IgnoreChange keeps the stored text current but skips
                                            ' the action.
                                            If (tbp.IgnoreChange = False) Then
                                                Util.ActionBusy = False
                                                HandleAction(True, True)
                                            End If

                                        End If

                                    End If

                                    ' Writing the text back raises this event again, and the flag
                                    ' makes that nested call return at once. The write-back runs
                                    ' only when line breaks were stripped, and moves the caret to
                                    ' the end; other edits keep the caret where the user put it.
                                    bInTextBoxChange = True
                                    If ControlTextBox.Text <> t Then
                                        ControlTextBox.Text = t
                                        ControlTextBox.SelectionStart = ControlTextBox.Text.Length
                                        ControlTextBox.ScrollToCaret()
                                    End If
                                    bInTextBoxChange = False

                                    tbp = Nothing

                                Catch ex As Exception
                                    ' Text-box errors are logged, unlike the other branches, and
                                    ' the flag is reset after this catch.
                                    Util.Log("QuaveRel_Exception.log", "Exception in TextBox ValueChange: " & ex.Message)
                                End Try

                                ' Repeats the reset so that an exception thrown after the flag was
                                ' set cannot leave later changes blocked.
                                bInTextBoxChange = False
                            End If
                        End If
                    End If


            End Select
        Catch ex As Exception
        End Try

    End Sub



    ''' <summary>
    ''' Hides or shows this widget's control by setting Visible and Enabled together, so a hidden
    ''' control never takes input. Widget types not listed here and missing controls are left
    ''' unchanged. Nothing happens during shutdown.
    ''' </summary>
    Private Sub HideUnHide(ByVal HideIt As Boolean)

        If (Util.ShuttingDown) Then Exit Sub

        Select Case Data.WidgetType

            Case widget_types.HS_Button
                If (ControlButton Is Nothing = False) Then
                    ControlButton.Enabled = (HideIt = False)
                    ControlButton.Visible = (HideIt = False)
                End If

            Case widget_types.HS_DropList
                If (ControlDropList Is Nothing = False) Then
                    ControlDropList.Enabled = (HideIt = False)
                    ControlDropList.Visible = (HideIt = False)
                End If

            Case widget_types.HS_ListBox
                If (ControlListBox Is Nothing = False) Then
                    ControlListBox.Enabled = (HideIt = False)
                    ControlListBox.Visible = (HideIt = False)
                End If

            Case widget_types.HS_Frame
                If (ControlFrame Is Nothing = False) Then
                    ControlFrame.Enabled = (HideIt = False)
                    ControlFrame.Visible = (HideIt = False)
                End If


            Case widget_types.HS_Image
                If (ControlPictureBox Is Nothing = False) Then
                    ControlPictureBox.Enabled = (HideIt = False)
                    ControlPictureBox.Visible = (HideIt = False)
                End If

            Case widget_types.HS_Label
                If (ControlLabel Is Nothing = False) Then
                    ControlLabel.Enabled = (HideIt = False)
                    ControlLabel.Visible = (HideIt = False)
                End If

            Case widget_types.HS_Progress
                If (ControlProgressBar Is Nothing = False) Then
                    ControlProgressBar.Enabled = (HideIt = False)
                    ControlProgressBar.Visible = (HideIt = False)
                End If

            Case widget_types.HS_TextBox
                If (ControlTextBox Is Nothing = False) Then
                    ControlTextBox.Enabled = (HideIt = False)
                    ControlTextBox.Visible = (HideIt = False)
                End If

            Case widget_types.HS_TrackBar
                If (ControlTrackBar Is Nothing = False) Then
                    ControlTrackBar.Enabled = (HideIt = False)
                    ControlTrackBar.Visible = (HideIt = False)
                End If

            Case widget_types.WidgetGroup
                If (ControlGroup Is Nothing = False) Then
                    ControlGroup.Enabled = (HideIt = False)
                    ControlGroup.Visible = (HideIt = False)
                End If

        End Select
    End Sub


    ''' <summary>
    ''' Sets only Enabled on this widget's control and leaves visibility alone. It uses the same
    ''' per-type dispatch and shutdown skip as HideUnHide.
    ''' </summary>
    Private Sub DisableEnable(ByVal EnableIt As Boolean)

        If (Util.ShuttingDown) Then Exit Sub

        Select Case Data.WidgetType

            Case widget_types.HS_Button
                If (ControlButton Is Nothing = False) Then
                    ControlButton.Enabled = EnableIt
                End If

            Case widget_types.HS_DropList
                If (ControlDropList Is Nothing = False) Then
                    ControlDropList.Enabled = EnableIt
                End If

            Case widget_types.HS_ListBox
                If (ControlListBox Is Nothing = False) Then
                    ControlListBox.Enabled = EnableIt
                End If

            Case widget_types.HS_Frame
                If (ControlFrame Is Nothing = False) Then
                    ControlFrame.Enabled = EnableIt
                End If


            Case widget_types.HS_Image
                If (ControlPictureBox Is Nothing = False) Then
                    ControlPictureBox.Enabled = EnableIt
                End If

            Case widget_types.HS_Label
                If (ControlLabel Is Nothing = False) Then
                    ControlLabel.Enabled = EnableIt
                End If

            Case widget_types.HS_Progress
                If (ControlProgressBar Is Nothing = False) Then
                    ControlProgressBar.Enabled = EnableIt
                End If

            Case widget_types.HS_TextBox
                If (ControlTextBox Is Nothing = False) Then
                    ControlTextBox.Enabled = EnableIt
                End If

            Case widget_types.HS_TrackBar
                If (ControlTrackBar Is Nothing = False) Then
                    ControlTrackBar.Enabled = EnableIt
                End If

            Case widget_types.WidgetGroup
                If (ControlGroup Is Nothing = False) Then
                    ControlGroup.Enabled = EnableIt
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Moves this widget by Offset steps. For track bars a step is SmallChange, for list boxes it
    ''' is a relative scroll, and for a label hosting a browser it is a vertical page scroll.
    ''' </summary>
    Private Sub AdjustLevel(ByVal Offset As Integer, Optional ByVal src_control As HSButton = Nothing)
        Select Case Data.WidgetType
            Case widget_types.HS_TrackBar
                If (ControlTrackBar Is Nothing = False) Then
                    ' The value moves SmallChange times Offset, e.g. SmallChange 5 and Offset -2
                    ' lower the value by 10.
                    ControlTrackBar.Value = ControlTrackBar.Value + (ControlTrackBar.SmallChange * Offset)
                End If

            Case widget_types.HS_ListBox
                If (ControlListBox Is Nothing = False) Then
                    ControlListBox.ScrollRelative(Offset)
                    ' After the list scrolls, the slider widgets tied to this list box are moved
                    ' to match it.
                    SyncSlidersToListBox(ControlListBox)
                End If

            Case widget_types.HS_Label
                If (ControlLabel Is Nothing = False) Then
                    If (BrowserObj Is Nothing = False) Then

                        Try
                            Dim scrolled As Boolean = False
                            If (src_control IsNot Nothing) Then
                                If (src_control.Data.WidgetType = widget_types.HS_TrackBar) Then
                                    ' A track bar source scrolls the page to the absolute vertical
                                    ' position given by its value. Any other source, or none,
                                    ' scrolls relative by Offset. DOM errors are swallowed.
                                    BrowserObj.Document.DomDocument.parentWindow.scrollTo(0, src_control.ControlTrackBar.Value)
                                    scrolled = True
                                End If
                            End If

                            If (scrolled = False) Then
                                BrowserObj.Document.DomDocument.parentWindow.scrollBy(0, Offset)
                            End If
                        Catch ex As Exception

                        End Try
                    End If

                End If

        End Select
    End Sub


End Class
