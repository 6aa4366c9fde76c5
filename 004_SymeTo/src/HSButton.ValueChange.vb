' Turns user input on this widget's hosted control into device, event and music actions, and
' hides, enables or nudges that control. MeValueChange branches on Data.WidgetType. A track bar
' sends its value to a device or a music command, and a drop list maps the chosen text to a value
' and sets a device. A list box is handed to Process_ListBox, and a text box copies its cleaned
' text into Data.wp_TextBox before firing HandleAction. Process_ListBox runs a drill-down browser
' whose level is kept in shared mode fields (events, device locations, music categories), and each
' selection moves one level deeper. HandleScreenPasscode shows the screen titled "Passcode" as a
' modal dialog to gate another screen.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports Microsoft.VisualBasic

Partial Public Class HSButton

    ' CEBrowser Scrollbar

    ' Nested ListBox operations
    ' Music
    ' Device
    ' Event


    ' Browser Object for this widget

    '=============================================================================================
    '=============================================================================================
    ' ListBox Practice
    '=============================================================================================
    '=============================================================================================
    Private Sub Process_ListBox()
        ' Does nothing unless a list control exists and something is selected, since SelectedIndex
        ' is -1 when the selection is empty.
        If Not (ControlListBox Is Nothing) Then
            With Data.wp_ListBox
                If (ControlListBox.SelectedIndex >= 0) Then
                    ' bInListBoxChange is raised while a selection is handled, so list changes
                    ' made below (TopIndex resets, mode switches that refill the list) cannot
                    ' re-enter this code. bLockOutListBoxChange lets other code suppress handling
                    ' entirely.
                    If Not bInListBoxChange And Not bLockOutListBoxChange Then
                        ' The flag is cleared after the Try, and the Catch swallows every
                        ' exception, so the flag is reset even when a branch throws.
                        bInListBoxChange = True
                        Try
                            Dim SelectTextString As String = ""
                            Dim newindex As Integer
                            ' The selection is matched by trimmed text against .SelectText instead
                            ' of being used as an index. When two entries have the same text, the
                            ' first one wins because of the Exit For below.
                            SelectTextString = ControlListBox.items(ControlListBox.SelectedIndex).ToString
                            ' An empty SelectText gives UBound -1, so the loop body never runs. A
                            ' Nothing array makes UBound throw, and the outer Catch absorbs that.
                            For newindex = 0 To UBound(.SelectText)
                                If SelectTextString.Trim = .SelectText(newindex).Trim Then
                                    ' A positive HS_Status_Ref_Sel is treated as a device
                                    ' reference that takes the SelectValue entry at the same
                                    ' position as the matched text. The special-reference branch
                                    ' below reads HS_Status_Ref_DeSel instead.
                                    If Data.HS_Status_Ref_Sel > 0 Then
                                        If .SelectValue Is Nothing Then Exit For
                                        If UBound(.SelectValue) >= newindex Then
                                            If Not .SelectValue(newindex) Is Nothing Then
                                                ' The value is sent only while connected and while
                                                ' association actions are not suppressed, and a
                                                ' failure of the send is ignored.
                                                If NetUtil.Connected And Not Data.SuppressAssociationAction Then
                                                    Try
                                                        ' Val reads the leading number and CInt rounds it.
                                                        ' For example, " 3.6 " becomes 3.6 and then 4, and a
                                                        ' non-numeric entry such as "abc" becomes 0.
                                                        Call Util.SetDeviceValue(Data.HS_Status_Ref_Sel, CInt(Val(.SelectValue(newindex).Trim)))
                                                    Catch ex As Exception
                                                    End Try
                                                End If
                                            End If
                                        End If
                                    ElseIf Data.HS_Status_Ref_DeSel < 0 Then
                                        ' Special References
                                        Select Case Data.HS_Status_Ref_DeSel
                                            ' The events browser has two levels: groups first,
                                            ' then the events of the chosen group.
                                            Case EventsControlAssoc
                                                Select Case events_display_mode
                                                    Case events_display_mode_values.display_groups  ' Groups, select a group and boot it down to events
                                                        ' The chosen group is kept in ListEventGroup, and
                                                        ' the mode moves to the event level for the next
                                                        ' listing.
                                                        ListEventGroup = ControlListBox.SelectedItem
                                                        events_display_mode = events_display_mode_values.display_events
                                                    Case events_display_mode_values.display_events  ' Events, execute an event
                                                        ' The confirm dialog is centred on AppData's default
                                                        ' size. For example, a width of 800 with a dialog
                                                        ' 300 wide gives Left = 400 - 150 = 250. The event
                                                        ' fires only when the answer is Yes.
                                                        Dim dlg As New FrmAsk
                                                        dlg.Left = CInt(AppData.DefaultWidth / 2 - dlg.Width / 2)
                                                        dlg.Top = CInt(AppData.DefaultHeight / 2 - dlg.Height / 2)
                                                        dlg.LblPrompt.Text = "Confirm"
                                                        dlg.ShowDialog()
                                                        If dlg.DialogResult = DialogResult.Yes Then
                                                            ' The event number comes from SelectValue at
                                                            ' wp_ListBox's own SelectedIndex, not from the
                                                            ' matched newindex, and the selected item text is
                                                            ' passed with it.
                                                            Call Util.TriggerEvent(CInt(Data.wp_ListBox().SelectValue(Data.wp_ListBox().SelectedIndex)), ControlListBox.SelectedItem)
                                                        End If
                                                End Select
                                            ' The device browser descends location2, then
                                            ' location1, then the devices, then one device's
                                            ' controls. The mode field records the current level.
                                            Case DeviceControlAssoc
                                                Select Case device_display_mode
                                                    Case device_display_mode_values.display_location2  ' location, boot down to location 2
                                                        ListLocation2 = ControlListBox.SelectedItem
                                                        ' Leaving the location2 level stores the chosen name
                                                        ' in ListLocation2 and switches the list to
                                                        ' location1 entries.
                                                        device_display_mode = device_display_mode_values.display_location1
                                                    Case device_display_mode_values.display_location1  ' location 2, boot down to location
                                                        ListLocation1 = ControlListBox.SelectedItem
                                                        device_display_mode = device_display_mode_values.display_devices
                                                        ' The scroll position of the location1 list is saved
                                                        ' in ListLocation1Index as the list moves on to
                                                        ' devices.
                                                        ListLocation1Index = ControlListBox.TopIndex
                                                    Case device_display_mode_values.display_devices  ' devices, boot down to device
                                                        Try
                                                            ' If this lookup throws, ListDeviceRef keeps the
                                                            ' value it had before, and that older reference is
                                                            ' then used to build the screen.
                                                            ListDeviceRef = Data.wp_ListBox().SelectValue(Data.wp_ListBox().SelectedIndex)
                                                        Catch ex As Exception
                                                        End Try
                                                        ' A device that has its own special screen is shown
                                                        ' directly. Otherwise the browser moves to the
                                                        ' control level and saves the device list's scroll
                                                        ' position in ListDeviceIndex.
                                                        Dim scr As ScreenForm = Util.BuildSpecialScreen(ListDeviceRef, "")
                                                        If Not scr Is Nothing Then
                                                            Call ShowScreenOnly(scr, True)  ' device has its own screen
                                                        Else
                                                            device_display_mode = device_display_mode_values.display_control
                                                            ListDeviceIndex = ControlListBox.TopIndex
                                                        End If
                                                        ' Both outcomes reset the list to its top for
                                                        ' whatever is listed next.
                                                        ControlListBox.TopIndex = 0
                                                    Case device_display_mode_values.display_control  ' child control, boot down to control
                                                        ' handle control 
                                                        Dim tmp_str As String = ControlListBox.SelectedItem
                                                        ' HSDevices is keyed by the same string held in
                                                        ' ListDeviceRef. Substring(1) drops its first
                                                        ' character to get the number, so "K123" becomes
                                                        ' 123, which matches the "K" & ref keys built for
                                                        ' the track bar.
                                                        Dim tmp_device As DeviceInfo = CType(HSDevices(ListDeviceRef), DeviceInfo)
                                                        If Not Data.SuppressAssociationAction Then
                                                            ' The first control whose Label equals the selected
                                                            ' text exactly (no trimming) is executed. The
                                                            ' device's cached status text is then set to that
                                                            ' control's value, without waiting for a status
                                                            ' report.
                                                            For Each ctl As CAPIControl In tmp_device.Control
                                                                If ctl.Label = tmp_str Then
                                                                    Call ControlDevice(CInt(ListDeviceRef.Substring(1)), ctl.ControlData, ctl.ControlValue, ctl.ControlType, ctl.Label)
                                                                    tmp_device.Status.Status = CStr(ctl.ControlValue)
                                                                    Exit For
                                                                End If
                                                            Next
                                                        End If
                                                End Select
                                            ' The music browser either goes categories, genres,
                                            ' artists, albums, tracks, or categories, playlists,
                                            ' tracks. BackTo records the level that was just left.
                                            Case Music_Control.Control_PL_Selector
                                                ' handle music
                                                Dim tmp_item As String = ControlListBox.SelectedItem
                                                Select Case music_display_mode
                                                    Case music_display_mode_values.display_categories  ' Genres, artists, albums, tracks
                                                        BackTo = music_display_mode_values.display_categories
                                                        ' The category text picks where browsing starts.
                                                        ' Choosing a category below genres fills the skipped
                                                        ' levels with "All ..." sentinels, so no filter is
                                                        ' applied for them when tracks are played.
                                                        Select Case ControlListBox.SelectedItem
                                                            Case "Genres" ' Set mode to genres
                                                                music_display_mode = music_display_mode_values.display_genres
                                                                ListPlaylist = ""
                                                                ControlListBox.TopIndex = 0
                                                            Case "Artists"
                                                                ' "All Genres" is a sentinel that the track-playing
                                                                ' step turns into a blank genre, meaning no genre
                                                                ' filter.
                                                                tmp_item = "All Genres"
                                                                ListPlaylist = ""
                                                                ListGenre = tmp_item
                                                                ' The current list filter and scroll position are
                                                                ' saved per level, together with the chosen item.
                                                                ListGenreFilter = Data.wp_ListBox()._Filter
                                                                ListGenreTopIndex = ControlListBox.TopIndex
                                                                music_display_mode = music_display_mode_values.display_artists
                                                                ControlListBox.TopIndex = 0
                                                            Case "Albums"
                                                                tmp_item = "All Artists"
                                                                ListPlaylist = ""
                                                                ListArtist = tmp_item
                                                                ListArtistFilter = Data.wp_ListBox()._Filter
                                                                ListArtistTopIndex = ControlListBox.TopIndex
                                                                music_display_mode = music_display_mode_values.display_albums
                                                                ControlListBox.TopIndex = 0
                                                            Case "Playlists"
                                                                music_display_mode = music_display_mode_values.display_playlists
                                                                ControlListBox.TopIndex = 0
                                                            ' Tracks sets every level to its "All" sentinel and
                                                            ' clears the playlist, so the playing step receives
                                                            ' no artist, album or genre filter.
                                                            Case "Tracks"
                                                                tmp_item = "All Albums"
                                                                ListGenre = "All Genres"
                                                                ListArtist = "All Artists"
                                                                ListPlaylist = ""
                                                                ListAlbum = tmp_item
                                                                ListAlbumFilter = Data.wp_ListBox()._Filter
                                                                ListAlbumTopIndex = ControlListBox.TopIndex
                                                                music_display_mode = music_display_mode_values.display_tracks
                                                                ControlListBox.TopIndex = 0
                                                        End Select
                                                    Case music_display_mode_values.display_genres  ' Genres, artists, albums, tracks
                                                        BackTo = music_display_mode_values.display_genres
                                                        ' Each browse level stores the selected item as its
                                                        ' filter, saves the list's filter and TopIndex,
                                                        ' moves one level down and scrolls to the top.
                                                        ListGenre = tmp_item
                                                        ListGenreFilter = Data.wp_ListBox()._Filter
                                                        ListGenreTopIndex = ControlListBox.TopIndex
                                                        music_display_mode = music_display_mode_values.display_artists
                                                        ControlListBox.TopIndex = 0
                                                    Case music_display_mode_values.display_artists  ' Genres, artists, albums, tracks
                                                        BackTo = music_display_mode_values.display_artists
                                                        ListArtist = tmp_item
                                                        ListArtistFilter = Data.wp_ListBox()._Filter
                                                        ListArtistTopIndex = ControlListBox.TopIndex
                                                        music_display_mode = music_display_mode_values.display_albums
                                                        ControlListBox.TopIndex = 0
                                                    Case music_display_mode_values.display_albums  ' Genres, artists, albums, tracks
                                                        BackTo = music_display_mode_values.display_albums
                                                        ListAlbum = tmp_item
                                                        ' The playlist is cleared here so that tracks
                                                        ' reached through albums are played by artist, album
                                                        ' and genre rather than by playlist.
                                                        ListPlaylist = ""
                                                        ListAlbumFilter = Data.wp_ListBox()._Filter
                                                        ListAlbumTopIndex = ControlListBox.TopIndex
                                                        music_display_mode = music_display_mode_values.display_tracks
                                                        ControlListBox.TopIndex = 0
                                                    ' At the tracks level a selection plays music
                                                    ' instead of descending. A non-empty ListPlaylist
                                                    ' selects the playlist form of the call.
                                                    Case music_display_mode_values.display_tracks ' finally, the show the tracks
                                                        If Not Data.SuppressAssociationAction Then
                                                            If ListPlaylist <> "" Then
                                                                ' "All Tracks" plays the whole playlist. Any other
                                                                ' item is passed as the last argument, naming one
                                                                ' track within the playlist.
                                                                If tmp_item = "All Tracks" Then
                                                                    Util.PlayMusic(Data.HS_Status_DeSel_KeyString, _
                                                                              Data.HS_Status_DeSel_KeyNum2, _
                                                                              "", "", ListPlaylist, "", "", "", "", "")   ' just plays the Playlist
                                                                Else
                                                                    Util.PlayMusic(Data.HS_Status_DeSel_KeyString, _
                                                                              Data.HS_Status_DeSel_KeyNum2, _
                                                                              "", "", ListPlaylist, "", "", "", "", tmp_item)
                                                                End If
                                                            Else

                                                                ' The three "All ..." sentinels are mapped to blank
                                                                ' strings, and a blank argument is how an unfiltered
                                                                ' field is passed to PlayMusic.
                                                                Dim tmp_artist As String = ""
                                                                If ListArtist = "All Artists" Then
                                                                    tmp_artist = ""  ' blank to get all artists
                                                                Else
                                                                    tmp_artist = ListArtist
                                                                End If
                                                                Dim tmp_album As String = ""
                                                                If ListAlbum = "All Albums" Then
                                                                    tmp_album = ""   ' blank to get all albums
                                                                Else
                                                                    tmp_album = ListAlbum
                                                                End If
                                                                Dim tmp_genre As String = ""
                                                                If ListGenre = "All Genres" Then
                                                                    tmp_genre = ""
                                                                Else
                                                                    tmp_genre = ListGenre
                                                                End If
                                                                ' For example, with artist "All Artists", album "X"
                                                                ' and genre "All Genres", choosing "All Tracks"
                                                                ' calls PlayMusic with "" and "X" in the artist and
                                                                ' album slots and "" in the genre slot.
                                                                If tmp_item = "All Tracks" Then
                                                                    Util.PlayMusic(Data.HS_Status_DeSel_KeyString, _
                                                                              Data.HS_Status_DeSel_KeyNum2, _
                                                                              tmp_artist, _
                                                                              tmp_album, _
                                                                              "", tmp_genre, "", "", "", "")
                                                                ElseIf tmp_artist = "" And tmp_album = "" And tmp_genre = "" Then
                                                                    ' With no artist, album or genre filter, a specific
                                                                    ' track name goes in the seventh argument slot
                                                                    ' instead of the tenth.
                                                                    Util.PlayMusic(Data.HS_Status_DeSel_KeyString, _
                                                                          Data.HS_Status_DeSel_KeyNum2, _
                                                                          "", "", "", "", tmp_item, "", "", "")
                                                                Else
                                                                    Util.PlayMusic(Data.HS_Status_DeSel_KeyString, _
                                                                              Data.HS_Status_DeSel_KeyNum2, _
                                                                              tmp_artist, _
                                                                              tmp_album, _
                                                                              "", tmp_genre, "", "", "", tmp_item)
                                                                End If
                                                            End If

                                                            ' show now playing
                                                            Dim SF2 As ScreenForm
                                                            ' After playing, the first screen whose trimmed,
                                                            ' lower-cased title is "now playing" is shown. The
                                                            ' search holds screenLockObj, and nothing is shown
                                                            ' if no such screen exists.
                                                            SyncLock screenLockObj
                                                                For Each SF2 In ScreenCollection
                                                                    If SF2.ScreenData.ScreenTitle.Trim.ToLower = "now playing" Then    ' screen, boot down to device or screens
                                                                        Call ShowScreenOnly(SF2, False)
                                                                        Exit For
                                                                    End If
                                                                Next
                                                            End SyncLock
                                                        End If
                                                    ' Choosing a playlist records its name and jumps
                                                    ' straight to the tracks level.
                                                    Case music_display_mode_values.display_playlists  ' Playlists, get tracks in playlist
                                                        BackTo = music_display_mode_values.display_playlists
                                                        ListPlaylist = tmp_item
                                                        music_display_mode = music_display_mode_values.display_tracks
                                                        ControlListBox.TopIndex = 0
                                                End Select
                                            Case Music_Control.Control_PL_CurrentPlaylist
                                                ' screens 
                                                Try
                                                    ' Sends music command 17 with the part of the
                                                    ' matched SelectValue before the first backslash, so
                                                    ' "5\Song" sends "5". Any exception is ignored.
                                                    Call Util.MusicCommand(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2, _
                                                    17, .SelectValue(newindex).Split("\"c)(0))

                                                Catch ex As Exception
                                                End Try
                                        End Select
                                        ' Runs after every special-reference selection, after the
                                        ' mode fields have changed.
                                        SyncSlidersToListBox(ControlListBox)
                                    End If
                                    ' Only the first entry matching the selected text is
                                    ' processed.
                                    Exit For
                                End If
                            Next
                        Catch ex As Exception
                        End Try
                        bInListBoxChange = False
                    End If
                End If
            End With
        End If
    End Sub

    '=============================================================================================
    ' Handle value Changed.  OK for this Object, may be overridden in child.
    '=============================================================================================
    Private Sub MeValueChange(ByVal sender As Object, ByVal e As EventArgs)
        ' Runs when the hosted control reports a change. The whole body is wrapped in a Try whose
        ' Catch swallows everything, and nothing happens while Data is Nothing.
        Try
            If Not Data Is Nothing Then
                Select Case Data.WidgetType
                    Case widget_types.HS_TrackBar
                        ' The event arguments must be a TrackEventArgs. Any other type makes CType
                        ' throw, and the outer Catch ends the handler.
                        Dim evargs As HSTrackBar.TrackEventArgs = CType(e, HSTrackBar.TrackEventArgs)
                        If Not ControlTrackBar Is Nothing Then
                            With Data.wp_TrackBar
                                If NetUtil.Connected Then
                                    If Not bLockOutTrackBarChange Then  ' don't fire on programatic change
                                        ' Values are pushed when the mouse is up, or while
                                        ' dragging if _TrackRealtime is on. While dragging without
                                        ' realtime, no value is sent, but HandleAction still runs
                                        ' through the ElseIf further down.
                                        If (evargs.MouseIsDown And Data.wp_TrackBar._TrackRealtime) Or Not evargs.MouseIsDown Then
                                            ' A positive reference is a device number, looked up
                                            ' under "K" & number, so reference 42 uses key "K42".
                                            ' A failed lookup leaves hsd as Nothing and skips the
                                            ' update.
                                            If Data.HS_Status_Ref_DeSel > 0 Then
                                                Try
                                                    Dim hsd As DeviceInfo = Nothing
                                                    Try  ' get ready, this can throw an exception
                                                        hsd = CType(HSDevices("K" & Data.HS_Status_Ref_DeSel.ToString), DeviceInfo)
                                                    Catch ex As Exception
                                                        hsd = Nothing
                                                    End Try
                                                    If Not hsd Is Nothing Then
                                                        ' The cached device value is updated first. Dimmable
                                                        ' devices are then driven through CAPIHandleStatus
                                                        ' with "dimab", and other devices through
                                                        ' SetDeviceValue.
                                                        hsd.Value = ControlTrackBar.Value
                                                        If hsd.can_dim Then
                                                            ' need to tickle it
                                                            Call Util.CAPIHandleStatus(Data.HS_Status_Ref_DeSel, "dimab", ControlTrackBar.Value)
                                                        Else
                                                            Call Util.SetDeviceValue(Data.HS_Status_Ref_DeSel, ControlTrackBar.Value)
                                                        End If
                                                    End If
                                                Catch ex As Exception
                                                End Try
                                            ElseIf Data.HS_Status_Ref_DeSel = -220 Then  ' Music Volume
                                                ' The cached MusicInfo volume is updated before
                                                ' command 16 sends the same value as text.
                                                Dim tmp_info As MusicInfo = GetMusicInfo(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2)
                                                tmp_info.b01_Volume = ControlTrackBar.Value
                                                Call Util.MusicCommand(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2, _
                                                  16, CStr(ControlTrackBar.Value))
                                            ElseIf Data.HS_Status_Ref_DeSel = -225 Then  ' Music Position
                                                ' this value is in seconds
                                                Dim tmp_info As MusicInfo = GetMusicInfo(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2)
                                                ' The cached player position is updated before
                                                ' command 18 sends the same value as text.
                                                tmp_info.b02_PlayerPosition = ControlTrackBar.Value
                                                Call Util.MusicCommand(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2, _
                                                  18, CStr(ControlTrackBar.Value))
                                            ElseIf evargs.MouseIsDown Then
                                                ' For other references (zero, or negatives other
                                                ' than the two music ones) while dragging with
                                                ' realtime on, HandleAction is called here and again
                                                ' by the shared call just below.
                                                If Data.wp_TrackBar._TrackRealtime Then
                                                    ActionBusy = False
                                                    Call HandleAction(True, True)
                                                End If
                                            Else
                                                ' On mouse release, ActionBusy is cleared before the
                                                ' shared HandleAction call below.
                                                ActionBusy = False
                                            End If
                                            ' Reached from every branch of the reference test
                                            ' above, so device and music changes also run the
                                            ' widget's action. ActionBusy is cleared only in the
                                            ' last two branches.
                                            Call HandleAction(True, True)
                                        ElseIf evargs.MouseIsDown Then
                                            ' A drag without realtime tracking sends no value but
                                            ' still runs the widget's action.
                                            Call HandleAction(True, True)
                                        End If
                                    End If
                                End If
                            End With
                        End If
                    ' A drop list acts only when the control's index differs from the stored one,
                    ' so re-raising the event for the same index is ignored.
                    Case widget_types.HS_DropList
                        If Not ControlDropList Is Nothing Then
                            With Data.wp_DropList
                                If .SelectedIndex <> ControlDropList.SelectedIndex Then
                                    ' avoid recursion, this might be called from a screen resize, or from here, the inevitable
                                    ' change action
                                    .SelectedIndex = ControlDropList.SelectedIndex
                                    Dim SelectTextString As String = ""
                                    Dim newindex As Integer
                                    ' SelectedItem is Nothing when the index is -1, so ToString
                                    ' throws and the outer Catch ends the handler. By then the
                                    ' stored index has already been set to -1.
                                    SelectTextString = ControlDropList.SelectedItem.ToString
                                    For newindex = 0 To UBound(.SelectText)
                                        If SelectTextString.Trim = .SelectText(newindex).Trim Then
                                            ' A positive HS_Status_Ref_DeSel takes the same Val
                                            ' and CInt conversion as the list box. The value is
                                            ' sent only while connected and only when a matching
                                            ' SelectValue entry exists.
                                            If Data.HS_Status_Ref_DeSel > 0 Then
                                                If NetUtil.Connected Then
                                                    If Not (.SelectValue Is Nothing) AndAlso UBound(.SelectValue) >= newindex Then
                                                        If Not .SelectValue(newindex) Is Nothing Then
                                                            Try
                                                                Call Util.SetDeviceValue(Data.HS_Status_Ref_DeSel, CInt(Val(.SelectValue(newindex).Trim)))
                                                            Catch ex As Exception
                                                            End Try
                                                        End If
                                                    End If
                                                End If
                                            ElseIf Data.HS_Status_Ref_DeSel < 0 Then
                                                ' Special References
                                                Select Case Data.HS_Status_Ref_DeSel
                                                    Case Music_Control.Control_PL_CurrentPlaylist
                                                End Select
                                            End If
                                            ' Every matched entry runs HandleAction, even when it
                                            ' is not connected or no value was sent.
                                            ActionBusy = False
                                            Call HandleAction(True, True)
                                            Exit For
                                        End If
                                    Next
                                End If
                            End With
                        End If
                    Case widget_types.HS_ListBox
                        Call Process_ListBox()
                    Case widget_types.HS_TextBox
                        ' Text box changes are skipped while bInTextBoxChange is set by the
                        ' write-back below, or while bLockOutTextBoxChange is set.
                        If Not ControlTextBox Is Nothing Then
                            If Not bInTextBoxChange And Not bLockOutTextBoxChange Then
                                Try
                                    With Data.wp_TextBox
                                        Dim crlf_present As Boolean = False
                                        Dim tmp_str As String = ControlTextBox.Text
                                        ' InStr returns 0 when a character is absent, so a sum
                                        ' above 0 means a CR or an LF was typed.
                                        If InStr(tmp_str, Chr(13)) + InStr(tmp_str, Chr(10)) > 0 Then
                                            crlf_present = True
                                        End If
                                        ' StripCRLF removes every CR and LF, so "abc" followed by
                                        ' Enter becomes "abc".
                                        If .StripCRLF And crlf_present Then
                                            tmp_str = Replace(tmp_str, Chr(10), "")
                                            tmp_str = Replace(tmp_str, Chr(13), "")
                                        End If
                                        ' With EnterIsChange, typed text is only committed when a
                                        ' line break is present. For example, typing "ab" changes
                                        ' nothing, and pressing Enter stores "ab" and fires the
                                        ' action. Without EnterIsChange, any difference from the
                                        ' stored text commits.
                                        If tmp_str <> .Text Or (.EnterIsChange And crlf_present) Then
                                            If .EnterIsChange Then
                                                If crlf_present Then
                                                    .Text = tmp_str
                                                    ' IgnoreChange stores the new text without running
                                                    ' the action.
                                                    If Not .IgnoreChange Then
                                                        ActionBusy = False
                                                        Call HandleAction(True, True)
                                                    End If
                                                End If
                                            Else
                                                .Text = tmp_str
                                                If Not .IgnoreChange Then
                                                    ActionBusy = False
                                                    Call HandleAction(True, True)
                                                End If
                                            End If
                                        End If
                                        ' The cleaned text is written back with bInTextBoxChange
                                        ' raised, so the change event caused by this assignment is
                                        ' ignored. The caret is then moved to the end so the
                                        ' newest text stays in view.
                                        bInTextBoxChange = True
                                        ControlTextBox.Text = tmp_str
                                        ControlTextBox.SelectionStart = ControlTextBox.Text.Length  ' move to bottom
                                        ControlTextBox.ScrollToCaret()
                                        bInTextBoxChange = False
                                    End With
                                Catch ex As Exception
                                    ' Errors here are logged instead of being dropped, and
                                    ' bInTextBoxChange is cleared again afterwards in case the
                                    ' exception skipped the reset above.
                                    Call Util.Log("QuaveRel_Exception.log", "Exception in TextBox ValueChange: " & ex.Message)
                                End Try
                                bInTextBoxChange = False
                            End If
                        End If
                End Select

            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Hiding sets both Visible and Enabled together for whichever control matches Data.WidgetType.
    ''' Other widget types are left alone, and nothing changes during shutdown.
    ''' </summary>
    Private Sub HideUnHide(ByVal HideIt As Boolean)
        If ShuttingDown Then Exit Sub

        ' Data is read without a null check, so it must already be set when this is called.
        Select Case Data.WidgetType
            Case widget_types.HS_Button
                If Not ControlButton Is Nothing Then
                    ControlButton.Enabled = Not HideIt
                    ControlButton.Visible = Not HideIt
                End If
            Case widget_types.HS_DropList
                If Not ControlDropList Is Nothing Then
                    ControlDropList.Enabled = Not HideIt
                    ControlDropList.Visible = Not HideIt
                End If
            Case widget_types.HS_ListBox
                If Not ControlListBox Is Nothing Then
                    ControlListBox.Enabled = Not HideIt
                    ControlListBox.Visible = Not HideIt
                End If
            Case widget_types.HS_Frame
                If Not ControlFrame Is Nothing Then
                    ControlFrame.Enabled = Not HideIt
                    ControlFrame.Visible = Not HideIt
                End If
            Case widget_types.HS_Image
                If Not ControlPictureBox Is Nothing Then
                    ControlPictureBox.Enabled = Not HideIt
                    ControlPictureBox.Visible = Not HideIt
                End If
            Case widget_types.HS_Label
                If Not ControlLabel Is Nothing Then
                    ControlLabel.Enabled = Not HideIt
                    ControlLabel.Visible = Not HideIt
                End If
            Case widget_types.HS_Progress
                If Not ControlProgressBar Is Nothing Then
                    ControlProgressBar.Enabled = Not HideIt
                    ControlProgressBar.Visible = Not HideIt
                End If
            Case widget_types.HS_TextBox
                If Not ControlTextBox Is Nothing Then
                    ControlTextBox.Enabled = Not HideIt
                    ControlTextBox.Visible = Not HideIt
                End If
            Case widget_types.HS_TrackBar
                If Not ControlTrackBar Is Nothing Then
                    ControlTrackBar.Enabled = Not HideIt
                    ControlTrackBar.Visible = Not HideIt
                End If
            Case widget_types.WidgetGroup
                If Not ControlGroup Is Nothing Then
                    ControlGroup.Enabled = Not HideIt
                    ControlGroup.Visible = Not HideIt
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Changes only Enabled, leaving Visible as it is. This differs from HideUnHide, and the same
    ''' shutdown and widget-type rules apply.
    ''' </summary>
    Private Sub DisableEnable(ByVal EnableIt As Boolean)
        If ShuttingDown Then Exit Sub

        Select Case Data.WidgetType
            Case widget_types.HS_Button
                If Not ControlButton Is Nothing Then
                    ControlButton.Enabled = EnableIt
                End If
            Case widget_types.HS_DropList
                If Not ControlDropList Is Nothing Then
                    ControlDropList.Enabled = EnableIt
                End If
            Case widget_types.HS_ListBox
                If Not ControlListBox Is Nothing Then
                    ControlListBox.Enabled = EnableIt
                End If
            Case widget_types.HS_Frame
                If Not ControlFrame Is Nothing Then
                    ControlFrame.Enabled = EnableIt
                End If
            Case widget_types.HS_Image
                If Not ControlPictureBox Is Nothing Then
                    ControlPictureBox.Enabled = EnableIt
                End If
            Case widget_types.HS_Label
                If Not ControlLabel Is Nothing Then
                    ControlLabel.Enabled = EnableIt
                End If
            Case widget_types.HS_Progress
                If Not ControlProgressBar Is Nothing Then
                    ControlProgressBar.Enabled = EnableIt
                End If
            Case widget_types.HS_TextBox
                If Not ControlTextBox Is Nothing Then
                    ControlTextBox.Enabled = EnableIt
                End If
            Case widget_types.HS_TrackBar
                If Not ControlTrackBar Is Nothing Then
                    ControlTrackBar.Enabled = EnableIt
                End If
            Case widget_types.WidgetGroup
                If Not ControlGroup Is Nothing Then
                    ControlGroup.Enabled = EnableIt
                End If
        End Select
    End Sub

    Private Sub AdjustLevel(ByVal Offset As Integer, Optional ByVal src_control As HSButton = Nothing)
        ' Adjust level of control by Offset
        Select Case Data.WidgetType
            Case widget_types.HS_TrackBar
                If Not ControlTrackBar Is Nothing Then
                    ' The track bar moves by SmallChange steps, so a SmallChange of 5 with an
                    ' Offset of -2 lowers the value by 10.
                    ControlTrackBar.Value += ControlTrackBar.SmallChange * Offset
                End If
            Case widget_types.HS_ListBox
                If Not ControlListBox Is Nothing Then
                    ' The list scrolls by Offset, and the sliders are then resynchronised to its
                    ' new position.
                    ControlListBox.ScrollRelative(Offset)
                    SyncSlidersToListBox(ControlListBox)
                End If
            Case widget_types.HS_Label
                If Not ControlLabel Is Nothing Then
                    ' has data
                    Try
                        ' The scroll helper is created lazily on first use from BrowserObj and
                        ' then cached in CEBrowserScrollBar. It stays Nothing while BrowserObj is
                        ' Nothing.
                        If CEBrowserScrollBar Is Nothing AndAlso Not BrowserObj Is Nothing Then
                            CEBrowserScrollBar = New NetUtil.ScrollBarHelper(BrowserObj)
                        End If
                        If Not CEBrowserScrollBar Is Nothing Then
                            ' A positive Offset scrolls one line up, and zero or a negative Offset
                            ' scrolls one line down. Any error from the helper is ignored.
                            If Offset > 0 Then
                                CEBrowserScrollBar.LineUp()
                            Else
                                CEBrowserScrollBar.LineDown()
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
        End Select
    End Sub

    Private Function HandleScreenPasscode(ByVal scr As ScreenFormReal) As Boolean
        ' A screen with an empty passcode is let through at once by returning True.
        If scr.ScreenData.Passcode <> "" Then
            Dim TextBoxHS As HSButton = Nothing

            ' ActionBusy is cleared before the modal passcode dialog is shown.
            ActionBusy = False

            SyncLock screenLockObj
                Dim SF As ScreenForm
                For Each SF In ScreenCollection
                    ' The passcode screen is found by an exact, case-sensitive title match. If no
                    ' screen has that title, the loop ends and the function returns False.
                    If SF.ScreenData.ScreenTitle = "Passcode" Then
                        Dim passcode_dlg As ScreenFormReal = Util.Get_ScreenFormReal(SF)
                        If passcode_dlg Is Nothing Then
                            Return False
                        End If
                        ' Text boxes are searched at the top level and one level inside groups.
                        ' When several are found, the last one wins.
                        For Each ScreenButtonHS As HSButton In passcode_dlg.HSControls
                            ' find the TextBox, let the TextBox press the Buttons
                            If ScreenButtonHS.Data.WidgetType = widget_types.WidgetGroup Then
                                ' search in group
                                For Each HS2 As HSButton In ScreenButtonHS.Data.wp_Group.WidgetCollection
                                    If HS2.Data.WidgetType = widget_types.HS_TextBox Then
                                        TextBoxHS = HS2
                                    End If
                                Next
                            ElseIf ScreenButtonHS.Data.WidgetType = widget_types.HS_TextBox Then
                                TextBoxHS = ScreenButtonHS
                            End If
                        Next
                        If TextBoxHS Is Nothing Then
                            MsgBox("Passcode screen was found, but the screen does not contain a textbox.", MsgBoxStyle.Critical)
                            Return False
                        End If
                        ' Check for memory
                        If LastScreenPasscode <> "" Then
                            ' A remembered passcode equal to this screen's passcode lets it
                            ' through without asking again.
                            If LastScreenPasscode = scr.ScreenData.Passcode Then Return True
                        End If
                        ' start with blank, and get a current value
                        TextBoxHS.Data.wp_TextBox.Text = ""
                        TextBoxHS.Select_TextBox(False)
                        passcode_dlg.ShowDialog()
                        ' The control's text is compared exactly with the screen's passcode. On a
                        ' match, the entry is remembered only when AppData.PasscodeTimeout is
                        ' non-zero, and otherwise the memory is cleared.
                        If TextBoxHS.ControlTextBox.Text = scr.ScreenData.Passcode Then
                            If AppData.PasscodeTimeout <> 0 Then
                                LastScreenPasscode = TextBoxHS.Data.wp_TextBox.Text
                            Else
                                LastScreenPasscode = ""
                            End If
                            Return True
                        End If
                        Return False
                    End If
                Next
            End SyncLock
        Else
            Return True
        End If
        Return False
    End Function

End Class
