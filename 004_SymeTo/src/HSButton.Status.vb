' Turns a button's status source into what the button shows. GetStatus_ValueArray builds
' Name/Value pairs for a list from a device's controls, events, device locations, music library
' queries or an RSS feed. GetStatus_Image fetches a status image or its filename. Both pick the
' selected or deselected settings by the Selected flag, and both fall back to the caller's default
' when shutting down, not connected or when the reference is zero. Several list branches read and
' write shared fields (display modes, List* filters, the cached tracks, the Last* values, the list
' box SelectedIndex), so their output depends on earlier calls. Check_ActsAsOne copies a selection
' change to the other members of the button's widget group.
Option Explicit On
Option Strict On

Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports OpenNETCF.WindowsCE

Partial Public Class HSButton


    ''' <summary>
    ''' Because DefValue is passed ByVal, each ReDim below binds a new array to the local parameter
    ''' only, and the caller's own variable is never replaced. The unchanged DefValue is the result
    ''' for every fallback case.
    ''' </summary>
    Private Function GetStatus_ValueArray(ByVal DefValue() As Pair, ByVal Selected As Boolean, ByVal display_mode As music_display_mode_values) As Pair()

        Dim cnt As Integer = 0
        Dim dev As DeviceInfo = Nothing
        ' The three early exits share one result: while shutting down, disconnected or still
        ' starting up, the caller gets its default back without touching HSDevices or any other
        ' source.
        If ShuttingDown Then Return DefValue

        If Not Connected Then Return DefValue
        If StartingUp Then Return DefValue

        Dim val_ref As Integer = 0
        ' The reference that decides the source comes from the Sel or DeSel setting. The music
        ' branches further down still use the DeSel key string and number whichever side is asked
        ' for.
        If Selected Then
            val_ref = Data.HS_Status_Ref_Sel
        Else
            val_ref = Data.HS_Status_Ref_DeSel
        End If

        ' A zero reference means no status source is set for this side of the button.
        If val_ref = 0 Then Return DefValue

        ' Every positive reference takes this device branch, so the ElseIf comparisons with the
        ' association constants below are only reached for references of zero or less.
        If val_ref > 0 Then

            ' Devices are keyed as "K" followed by the reference. A lookup that throws is caught
            ' and treated the same as a missing device.
            Try
                dev = CType(HSDevices.Item("K" & val_ref.ToString), DeviceInfo)
            Catch ex As Exception
                dev = Nothing
            End Try

            If dev Is Nothing Then Return DefValue

            If HasValues(dev.Control) Then
                ReDim DefValue(dev.Control.Count)
                cnt = 0

                Dim control As CAPIControl

                For Each control In dev.Control
                    If control.ControlType = CAPIControlType.Values Then
                        DefValue(cnt).Name = control.Label
                        DefValue(cnt).Value = control.ControlValue.ToString
                        cnt += 1
                    End If
                Next
                If cnt > 0 Then ReDim Preserve DefValue(cnt - 1)

                Return DefValue
            Else
                Return DefValue
            End If

        ElseIf val_ref = EventsControlAssoc Then
            'events
            Select Case events_display_mode
                ' If events_display_mode matches neither case, control leaves the Select and the
                ' function returns Nothing.
                Case events_display_mode_values.display_groups
                    Dim entry As DictionaryEntry
                    Dim ev As EventInfo
                    Dim EventGroups As New SortedList
                    For Each entry In HSEvents
                        ev = CType(entry.Value, EventInfo)
                        Try
                            ' SortedList.Add throws on a duplicate key, and the empty Catch
                            ' swallows it, so each group is kept once and the groups come out in
                            ' key order.
                            EventGroups.Add(ev.Group, ev.Group)
                        Catch ex As Exception

                        End Try
                    Next

                    ' now set the proper values to each area
                    ReDim DefValue(EventGroups.Count)
                    ' Slot 0 is the "All Groups" entry, and the sorted groups fill slots 1..Count.
                    ' For example, groups Lights, Alarm, Lights give All Groups, Alarm, Lights.
                    DefValue(0).Name = "All Groups"
                    DefValue(0).Value = "All Groups"

                    For Each entry In EventGroups
                        Dim itm As String = CType(entry.Value, String)
                        DefValue(cnt + 1).Name = itm
                        DefValue(cnt + 1).Value = itm
                        cnt += 1
                    Next

                    Return DefValue
                Case events_display_mode_values.display_events
                    Dim entry As DictionaryEntry
                    Dim ev As EventInfo
                    Dim sl As New SortedList
                    Dim ev2 As EventInfo

                    For Each entry In HSEvents
                        ev = CType(entry.Value, EventInfo)
                        Try
                            ' An empty ListEventGroup, or "all groups" in any letter case, lets
                            ' every event through. Otherwise the group must match without regard
                            ' to case. Events are keyed by name, so a second event with the same
                            ' name is dropped by the swallowed exception.
                            If ListEventGroup = "" Then
                                sl.Add(ev.Name, ev)
                            Else
                                If ListEventGroup.ToLower = "all groups" Or ev.Group.ToLower = ListEventGroup.ToLower Then
                                    sl.Add(ev.Name, ev)
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    Next

                    Dim EventPairs() As Pair
                    ReDim EventPairs(0)
                    ' With nothing to list, a one-entry "No Events" placeholder is returned
                    ' instead of an empty array.
                    If sl.Count = 0 Then
                        EventPairs(0).Name = "No Events"
                        EventPairs(0).Value = "No Events"
                        Return EventPairs
                    End If
                    ReDim EventPairs(sl.Count - 1)

                    For Each entry In sl
                        ev2 = CType(entry.Value, EventInfo)
                        EventPairs(cnt).Name = ev2.Name
                        ' The shown text is the event name, and the value carried with it is the
                        ' event reference as a string.
                        EventPairs(cnt).Value = ev2.EvRef.ToString
                        cnt += 1
                    Next

                    Return EventPairs

            End Select

        ElseIf val_ref = DeviceControlAssoc Then
            'devices

            Select Case device_display_mode

                Case device_display_mode_values.display_location2
                    ' With no second-level locations, the mode field itself is switched to
                    ' location1, so later calls go straight there, and this call jumps into that
                    ' case.
                    If Location2List.Count = 0 Then
                        device_display_mode = device_display_mode_values.display_location1
                        GoTo DoLoc1
                    End If

                    ReDim DefValue(Location2List.Count)
                    DefValue(0).Name = "All Locations"
                    DefValue(0).Value = "All Locations"

                    Dim entry As DictionaryEntry
                    For Each entry In Location2List
                        Dim itm As String = CType(entry.Value, String)
                        DefValue(cnt + 1).Name = itm
                        DefValue(cnt + 1).Value = itm
                        cnt += 1
                    Next
                    Return DefValue

                Case device_display_mode_values.display_location1
DoLoc1:
                    Dim Location1List As New SortedList

                    Dim entry As DictionaryEntry
                    Dim dev2 As DeviceInfo
                    For Each entry In HSDevices
                        dev2 = CType(entry.Value, DeviceInfo)
                        ' Devices with the value 32 set in misc are left out here and in the
                        ' device list below.
                        If ((dev2.misc And 32) = 0) Then
                            ' "All Locations" in ListLocation2 matches every device. Duplicate
                            ' location names are collapsed by the swallowed Add exception, and
                            ' slot 0 again holds "All Locations".
                            If dev2.Location2 = ListLocation2 Or ListLocation2 = "All Locations" Then
                                Try
                                    Location1List.Add(dev2.Location, dev2.Location)
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    Next

                    ReDim DefValue(Location1List.Count)
                    DefValue(0).Name = "All Locations"
                    DefValue(0).Value = "All Locations"

                    For Each entry In Location1List
                        Dim itm As String = CType(entry.Value, String)
                        DefValue(cnt + 1).Name = itm
                        DefValue(cnt + 1).Value = itm
                        cnt += 1
                    Next
                    Return DefValue

                Case device_display_mode_values.display_devices

                    ' 10-6-2010
                    ' add capability for device type filtering.
                    Dim Dev_List As New SortedList
                    Dim entry As DictionaryEntry
                    ' The filter is lower-cased and split on the three-character separator "#:#".
                    ' For example, "Lamp#:#Fan" gives lamp and fan. The split always runs, but the
                    ' result is used only for list-box widgets with a non-empty filter.
                    Dim dlist As String() = Split(Me.Data.wp_ListBox.DeviceTypeFilter.ToLower, "#:#")
                    Dim dvx As DeviceInfo
                    Dim devType As String

                    For Each entry In HSDevices
                        dvx = CType(entry.Value, DeviceInfo)
                        Dim accepted As Boolean = False
                        ' Widgets other than list boxes, and list boxes with an empty filter,
                        ' accept every device type. Otherwise the device's type string must equal
                        ' one of the filter entries without regard to case.
                        If Me.Data.WidgetType = widget_types.HS_ListBox Then
                            If Not Me.Data.wp_ListBox.DeviceTypeFilter = "" Then
                                For Each devType In dlist
                                    If dvx.dev_type_string.ToLower = devType.ToLower Then
                                        accepted = True
                                    End If
                                Next

                            Else
                                accepted = True
                            End If
                        Else
                            accepted = True
                        End If

                        ' A device must pass the type filter, have the value 32 clear in misc, and
                        ' match both location filters, where "All Locations" acts as a wildcard at
                        ' each level.
                        If accepted And (dvx.misc And 32) = 0 Then
                            If dvx.Location2 = ListLocation2 Or ListLocation2 = "All Locations" Then
                                If dvx.Location = ListLocation1 Or ListLocation1 = "All Locations" Then
                                    Try
                                        ' The list is keyed by the "K"-prefixed reference, so it
                                        ' is sorted by that string and not by device name. For
                                        ' example, K10 sorts before K2.
                                        Dev_List.Add("K" & dvx.ref.ToString, dvx.Name)
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If
                        End If
                    Next

                    ' now set the proper values to each area
                    Dim DevPairs() As Pair
                    ReDim DevPairs(0)
                    If Dev_List.Count = 0 Then
                        DevPairs(0).Name = "No Devices"
                        DevPairs(0).Value = "No Devices"
                        Return DevPairs
                    End If
                    ' Each pair shows the device name and carries the "K" key as its value.
                    ReDim DevPairs(Dev_List.Count - 1)
                    cnt = 0
                    For Each entry In Dev_List
                        DevPairs(cnt).Name = CType(entry.Value, String)
                        DevPairs(cnt).Value = entry.Key.ToString()
                        cnt += 1
                    Next
                    Return DevPairs
                Case device_display_mode_values.display_control
                    ' ListDeviceRef is used as the key as it stands, so it must be in the same
                    ' "K"-prefixed form as the keys in HSDevices.
                    Dim hsd As DeviceInfo = CType(HSDevices.Item(ListDeviceRef), DeviceInfo)
                    If hsd Is Nothing Then Return DefValue

                    ' cpairs grows by one slot for each control that is kept, and "Toggle On/Off"
                    ' is left out. When a control's label equals the device's current status text,
                    ' its index becomes the list box selection, so this call also changes which
                    ' row is highlighted. With no controls, or only the toggle, a single empty
                    ' pair is returned.
                    Dim cpairs(0) As Pair
                    If hsd.Control.Count > 0 Then
                        Dim ctl As CAPIControl
                        For Each ctl In hsd.Control
                            If ctl.Label <> "Toggle On/Off" Then
                                ReDim Preserve cpairs(cnt)
                                cpairs(cnt).Name = ctl.Label
                                cpairs(cnt).Value = ctl.Label
                                If ctl.Label = hsd.Status.Status Then
                                    Data.wp_ListBox.SelectedIndex = cnt

                                End If
                                cnt += 1
                            End If
                        Next
                    Else
                        cpairs(0).Name = ""
                        cpairs(0).Value = ""
                    End If
                    Return cpairs
            End Select

        ElseIf val_ref = Music_Control.Control_PL_CurrentPlaylist Then
            ' current playlist
            Dim pl2 As List(Of Current_Playlist) = Get_Current_Playlist(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2)

            ' A missing or empty current playlist leaves the caller's default in place.
            If pl2 Is Nothing Then Return DefValue
            If pl2.Count = 0 Then Return DefValue

            ReDim DefValue(pl2.Count - 1)
            cnt = 0
            Dim song As Current_Playlist
            For Each song In pl2
                DefValue(cnt).Name = song.Track & " by " & song.Artist
                ' The value joins track, album and artist with a literal three-backslash
                ' separator, because VB strings have no escapes. For example, X, Y and Z give
                ' X\\\Y\\\Z, while the shown name is "X by Z".
                DefValue(cnt).Value = song.Track & "\\\" & song.Album & "\\\" & song.Artist
                cnt += 1
            Next

            Return DefValue
        ElseIf val_ref = Music_Control.Control_PL_Artist Then
            'artist
            Dim s() As String = Get_Current_Artists(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2, "", "")
            ' Artist names are copied in with Name and Value equal. A zero-length result gives
            ' UBound -1, so ReDim makes an empty array.
            If s Is Nothing Then Return DefValue

            ReDim DefValue(UBound(s))
            Dim idx As Integer
            For idx = 0 To UBound(s)
                DefValue(idx).Name = s(idx)
                DefValue(idx).Value = s(idx)
            Next

            Return DefValue

        ElseIf val_ref = Music_Control.Control_PL_Album Then
            'album
            Dim s() As String = Get_Current_Albums(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2, "", "")
            ' Same copy as for artists: each album string becomes both the shown name and the
            ' value.
            If s Is Nothing Then Return DefValue
            ReDim DefValue(UBound(s))
            Dim idx As Integer
            For idx = 0 To UBound(s)
                DefValue(idx).Name = s(idx)
                DefValue(idx).Value = s(idx)
            Next
            Return DefValue

        ElseIf val_ref = Music_Control.Control_PL_Playlist Then
            'playlist
            Dim s() As String = Get_Current_PlayLists(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2)
            ' Same copy again for playlist names. Nothing from the query returns the caller's
            ' default.
            If s Is Nothing Then Return DefValue
            ReDim DefValue(UBound(s))
            Dim idx As Integer
            For idx = 0 To UBound(s)
                DefValue(idx).Name = s(idx)
                DefValue(idx).Value = s(idx)
            Next
            Return DefValue

        ElseIf val_ref = Music_Control.Control_PL_Selector Then
            'category
            Select Case display_mode
                Case music_display_mode_values.display_categories
                    ' The category list is fixed at five entries and does not query the music
                    ' source.
                    Dim cat(4) As Pair
                    'let's load with basic values for now
                    cat(0).Name = "Genres"
                    cat(0).Value = "Genres"
                    cat(1).Name = "Artists"
                    cat(1).Value = "Artists"
                    cat(2).Name = "Albums"
                    cat(2).Value = "Albums"
                    cat(3).Name = "Playlists"
                    cat(3).Value = "Playlists"
                    cat(4).Name = "Tracks"
                    cat(4).Value = "Tracks"

                    Return cat

                Case music_display_mode_values.display_playlists

                    Dim s() As String = Get_Current_PlayLists(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2)
                    Dim idx As Integer
                    ' Nothing gives a "No Playlists" placeholder, while a zero-length array falls
                    ' through and yields an empty result.
                    If s Is Nothing Then
                        Dim emp(0) As Pair
                        emp(0).Name = "No Playlists"
                        emp(0).Value = "No Playlists"
                        Return emp
                    End If

                    ReDim DefValue(UBound(s))
                    For idx = 0 To UBound(s)
                        DefValue(idx).Name = s(idx)
                        DefValue(idx).Value = s(idx)
                    Next

                    Return DefValue

                Case music_display_mode_values.display_genres
                    ' pairs starts as a zero-length array. Either way, "All Genres" is the first
                    ' entry.
                    Dim pairs(-1) As Pair

                    Dim s() As String = Get_Current_Genres(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2)
                    If s Is Nothing Then
                        Dim emp(0) As Pair
                        emp(0).Name = "All Genres"
                        emp(0).Value = "All Genres"
                        Return emp
                    Else
                        ReDim pairs(0)
                        pairs(0).Name = "All Genres"
                        pairs(0).Value = "All Genres"

                    End If

                    Dim idx As Integer

                    ' ReDim Preserve keeps slot 0 and adds one slot for each genre. For example, 3
                    ' genres give indices 0..3, filled from index 1.
                    ReDim Preserve pairs(UBound(s) + 1)
                    For idx = 0 To UBound(s)
                        pairs(idx + 1).Name = s(idx)
                        pairs(idx + 1).Value = s(idx)
                    Next

                    Return pairs
                Case music_display_mode_values.display_artists
                    Dim pairs(0) As Pair
                    Dim gen As String
                    ' The "All Genres" sentinel becomes an empty string, which is passed on as no
                    ' genre filter. The artist filter argument is always empty here.
                    If ListGenre = "All Genres" Then gen = "" Else gen = ListGenre
                    Dim s() As String = Get_Current_Artists(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2, "", gen)
                    If s Is Nothing Then
                        Dim emp(0) As Pair
                        emp(0).Name = "All Artists"
                        emp(0).Value = "All Artists"
                        Return emp
                    Else
                        ReDim pairs(0)
                        pairs(0).Name = "All Artists"
                        pairs(0).Value = "All Artists"

                    End If
                    Dim idx As Integer

                    ReDim Preserve pairs(UBound(s) + 1)
                    For idx = 0 To UBound(s)
                        pairs(idx + 1).Name = s(idx)
                        pairs(idx + 1).Value = s(idx)
                    Next

                    Return pairs
                Case music_display_mode_values.display_albums
                    Dim pairs(0) As Pair
                    Dim gen As String
                    ' Both sentinels, "All Genres" and "All Artists", become empty strings before
                    ' the album query.
                    If ListGenre = "All Genres" Then gen = "" Else gen = ListGenre

                    Dim art As String
                    If ListArtist = "All Artists" Then art = "" Else art = ListArtist

                    Dim s() As String = Get_Current_Albums(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2, art, gen)
                    If s Is Nothing Then
                        Dim emp(0) As Pair
                        emp(0).Name = "All Albums"
                        emp(0).Value = "All Albums"
                        Return emp
                    Else
                        ReDim pairs(0)
                        pairs(0).Name = "All Albums"
                        pairs(0).Value = "All Albums"
                    End If

                    Dim idx As Integer

                    ReDim Preserve pairs(UBound(s) + 1)
                    For idx = 0 To UBound(s)
                        pairs(idx + 1).Name = s(idx)
                        pairs(idx + 1).Value = s(idx)
                    Next

                    Return pairs

                Case music_display_mode_values.display_tracks

                    ' A chosen playlist takes precedence over the artist, album and genre filters.
                    If ListPlaylist <> "" Then
                        ' tracks for a single playlist


                        tracks = Get_Current_Playlist_Tracks(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2, ListPlaylist)
                        ' tracks no longer holds the filtered list, so the next filtered pass fetches again
                        LastGenre = "_"
                    Else
                        ' tracks for artist and/or album and/or genre
                        Dim art As String
                        Dim gen As String
                        Dim alb As String

                        ' Each "All ..." sentinel becomes an empty string, so the comparison with
                        ' the Last* values and the query both work on the mapped filters.
                        If ListArtist = "All Artists" Then art = "" Else art = ListArtist
                        If ListGenre = "All Genres" Then gen = "" Else gen = ListGenre
                        If ListAlbum = "All Albums" Then alb = "" Else alb = ListAlbum

                        ' tracks is kept between calls and is re-fetched only when the artist,
                        ' album or genre filter differs from the previous call, or a playlist was
                        ' shown since. Last* are updated on every pass through this branch.
                        If art = LastArtist And alb = LastAlbum And gen = LastGenre Then
                            ' the status values haven't changed - don't do anything!
                        Else
                            tracks = Get_Current_Tracks(Data.HS_Status_DeSel_KeyString, Data.HS_Status_DeSel_KeyNum2, art, alb, gen)
                        End If

                        LastArtist = art
                        LastAlbum = alb
                        LastGenre = gen

                    End If


                    ' If the fetched or cached tracks are Nothing, the only entry returned is "All
                    ' Tracks".
                    If tracks Is Nothing Then
                        Dim emp(0) As Pair
                        emp(0).Name = "All Tracks"
                        emp(0).Value = "All Tracks"
                        Return emp
                    End If

                    ' The array is one longer than tracks so that "All Tracks" can sit at index 0.
                    ' Track n goes to index n + 1. An unmatched display_mode returns Nothing.
                    Dim pairs(UBound(tracks) + 1) As Pair
                    pairs(0).Name = "All Tracks"
                    pairs(0).Value = "All Tracks"

                    Dim idx As Integer


                    For idx = 0 To UBound(tracks)
                        pairs(idx + 1).Name = tracks(idx)
                        pairs(idx + 1).Value = tracks(idx)
                    Next

                    Return pairs


            End Select
        ElseIf val_ref = RSSDataAssoc Then
            Dim feedText As String
            ' The RSS URL, table, item, row and credentials come from the Sel or DeSel settings.
            ' The URL goes through ReplacementVars before the lookup, and the result is cast to
            ' String.
            If Selected Then
                feedText = CType(Get_RSSData_StatusItem_to_Object(ReplacementVars(Data.RSSURLSel), Data.RSSTableSel, Data.RSSItemSel, Data.RSSRowSel, StatusType.Value, Data.RSSUserSel, Data.RSSPassSel), String)
            Else
                feedText = CType(Get_RSSData_StatusItem_to_Object(ReplacementVars(Data.RSSURLDeSel), Data.RSSTableDeSel, Data.RSSItemDeSel, Data.RSSRowDeSel, StatusType.Value, Data.RSSUserDeSel, Data.RSSPassDeSel), String)
            End If

            If feedText <> "" Then
                ' Items in the feed text are split on Chr(4), and each item becomes both Name and
                ' Value. For example, "a" & Chr(4) & "b" gives two pairs. Empty text returns the
                ' default.
                Dim allparts() As String = Split(feedText, Chr(4))

                Dim Values() As Pair
                ReDim Values(UBound(allparts))

                Dim i As Integer
                For i = 0 To UBound(allparts)
                    Values(i).Name = allparts(i)
                    Values(i).Value = allparts(i)
                Next

                Return Values
            Else
                Return DefValue
            End If
        Else
            ' Any other non-positive reference matches no source and gets the default.
            Return DefValue
        End If

        ' should never get here, but if we do, nothing to show.
        Return Nothing
    End Function

    ''' <summary>
    ''' The result is an Image, or a filename String when ReturnFilename is set. So every fallback
    ''' returns "" or DefImage to match what the caller asked for. Unlike the value list, this
    ''' method does not check StartingUp.
    ''' </summary>
    Private Function GetStatus_Image(ByVal DefImage As Image, ByVal Selected As Boolean, Optional ByVal ReturnFilename As Boolean = False) As Object
        Dim retVal As String = ""

        Dim dev As DeviceInfo = Nothing
        Dim img As Image = Nothing

        Dim statusRef As Integer
        Dim keystr As String
        Dim keynum1 As Integer
        Dim keynum2 As Integer
        Dim rss_url As String
        Dim rss_table As String
        Dim rss_item As String
        Dim rss_row As Integer

        If ShuttingDown Then
            If ReturnFilename Then Return ""
            Return DefImage
        End If

        If Not Connected Then
            If ReturnFilename Then Return ""
            Return DefImage
        End If

        If Selected Then
            statusRef = Data.HS_Status_Ref_Sel
        Else
            statusRef = Data.HS_Status_Ref_DeSel
        End If


        ' Zero means no status source for this side, as in the value list.
        If statusRef = 0 Then
            If ReturnFilename Then Return ""
            Return DefImage
        End If


        ' Here every key and RSS setting follows the Selected flag consistently, including the key
        ' number that the value list never reads.
        If Selected Then
            keystr = Data.HS_Status_Sel_KeyString
            keynum1 = Data.HS_Status_Sel_KeyNum1
            keynum2 = Data.HS_Status_Sel_KeyNum2
            rss_url = Data.RSSURLSel
            rss_table = Data.RSSTableSel
            rss_item = Data.RSSItemSel
            rss_row = Data.RSSRowSel
        Else
            keystr = Data.HS_Status_DeSel_KeyString
            keynum1 = Data.HS_Status_DeSel_KeyNum1
            keynum2 = Data.HS_Status_DeSel_KeyNum2
            rss_url = Data.RSSURLDeSel
            rss_table = Data.RSSTableDeSel
            rss_item = Data.RSSItemDeSel
            rss_row = Data.RSSRowDeSel
        End If

        Dim tempimage As Object = Nothing
        ' The status-image lookup gets the reference, keys, RSS settings (URL after
        ' ReplacementVars) and the button's StatusImages, and passes the ReturnFilename flag
        ' through. A Nothing result falls back in the same way as above.
        tempimage = Get_ItemStatus_to_Object(statusRef, keystr, keynum1, keynum2, StatusType.Status_Image, ReplacementVars(rss_url), rss_table, rss_item, rss_row, "", "", Me.Data.StatusImages, ReturnFilename)
        If tempimage Is Nothing Then
            If ReturnFilename Then Return ""
            Return DefImage
        Else
            Return tempimage
        End If

    End Function

    Private Sub Check_ActsAsOne(ByVal Selected As Boolean)
        ' Each guard is for its own direction only: while a select or deselect is being copied
        ' across the group, a further call for that same direction returns at once.
        If Selected And DoingSelect Then Exit Sub
        If Not Selected And DoingDeSelect Then Exit Sub
        If ActsAsOne(Me.Data) Then
            ' Entries in the member list may be Nothing, and each of the three loops skips them.
            Dim l As List(Of HSButton) = Get_WidgetGroup_Members(Me.Data)

            Dim b As HSButton
            ' The flag is set on every member, this button included, before any Selected value is
            ' assigned. So any call back into this method during the assignments stops at the
            ' guard above, and the change is not copied again.
            For Each b In l
                If Not b Is Nothing Then
                    If Selected Then
                        b.DoingSelect = True
                    Else
                        b.DoingDeSelect = True
                    End If
                End If
            Next
            For Each b In l
                If Not b Is Nothing Then
                    ' Members are told apart by Data.ID, so this button is not assigned to itself.
                    If b.Data.ID <> Me.Data.ID Then
                        b.Selected = Selected
                    End If
                End If
            Next
            ' The flags are cleared only after every member has been updated, and only the flag
            ' for the current direction is touched.
            For Each b In l
                If Not b Is Nothing Then
                    If Selected Then
                        b.DoingSelect = False
                    Else
                        b.DoingDeSelect = False
                    End If
                End If
            Next
        End If
    End Sub

End Class
