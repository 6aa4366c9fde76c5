' Brings an HSButton's on-screen controls in line with its stored widget data, and most of the
' work is refreshing a list box. The Selected property setter stores the flag and then dispatches
' by widget type. On a list box that runs Select_ListBox, which builds rows from status pairs,
' filters them with FilterMatch and picks the row that matches the current status. It also
' relabels a linked button through that button's own Selected setter, and pushes the list's scroll
' range into linked track bars via SyncSlidersToListBox and CheckSync. The SelectText and
' SelectValue arrays in Data.wp_ListBox are shared state: the refresh writes them, while
' SelectedText, SupplyGraphicForIndex and SupplySubTextForIndex read them by row index. Draw is a
' separate entry point that builds each widget type at unit scale.
Option Strict On
Option Explicit On 

Imports OpenNETCF.Windows.Forms

Partial Public Class HSButton

#Region "Associated Lists"

#Region "More Music List Members"

#End Region

#Region "More Device List Members"

#End Region

#Region "More Events List Members"

#End Region

    ''' <summary>
    ''' Refreshes the list box from Data.wp_ListBox. In sample or sample-press mode it shows the
    ''' stored SelectText, or three placeholder rows if there is none. Otherwise the status type
    ''' picks the path. Value builds filtered rows from status pairs and selects the one matching
    ''' the current status. Status_Text shows the stored rows. Any other type falls back to the
    ''' stored texts. Linked track bars are then resynced, and every exception is swallowed by the
    ''' outer Try.
    ''' </summary>
    Private Sub Select_ListBox(ByVal Selected As Boolean)
        '------------------------------------------------------------------------------
        ' Select_ListBox: Add status information to a listbox
        '------------------------------------------------------------------------------
        If Util.ShuttingDown = True Then Exit Sub

        Dim rPair() As Util.Pair
        Dim allPair() As Util.Pair
        Dim status As String
        Dim i As Integer
        ' nKept counts the rows the filter kept and is the next free slot in SelectText and
        ' SelectValue. It relies on the Integer default of 0, and the Status_Text branch reuses it
        ' as a loop counter.
        Dim nKept As Integer
        Dim si As Integer
        ' selindex stays -1 unless some row's text matches the status; whatever it ends as is
        ' written to both selected indices.
        Dim selindex As Integer
        Dim hsb As HSButton
        Dim mi As MusicInfo
        Dim tstring As String
        Dim di As DeviceInfo
        Dim hsb2 As HSButton
        Dim s2 As String
        Dim di2 As DeviceInfo
        Dim hsb3 As HSButton
        Dim s3 As String

        Try

            'Note: When the screen is updated to a ListBox on initialization, and it's value comes from a HSTV, this is run.
            Selected = False
            ' Selected was just forced to False, so Check_ActsAsOne gets False and the status type
            ' and reference read below are always the deselected ones.
            Check_ActsAsOne(Selected)

            If Me.ControlListBox IsNot Nothing Then
                Dim c As HSListBox = Me.ControlListBox
                With Me.Data.wp_ListBox
                    '---------- APPEARANCE PROPERTIES ----------
                    Me.IsSelected = False
                    ' Layout stays suspended while the rows are rebuilt and is resumed at the end
                    ' of the With block.
                    c.SuspendLayout()

                    c.Text = .Text

                    ' An unset size (Nothing, which a numeric property reads as zero) becomes 12
                    ' points and is written back to the data, so later refreshes see 12.
                    If .FontSize = Nothing Then
                        .FontSize = 12
                    End If
                    c.Font = New Font(.FontName, .FontSize, .FontStyle)

                    ' The selected-row colours come straight from the stored ARGB integers.
                    c.SelectBackColor = Color.FromArgb(.BackColorSelected)
                    c.SelectForeColor = Color.FromArgb(._FontColorSelected)

                    ' If SetColor throws for the stored font colour, it is retried with black; the
                    ' back colour below does the same with gray.
                    Try
                        SetColor(.FontColor, c.ForeColor, Color.Black)
                    Catch ex As Exception
                        SetColor(Color.Black.ToArgb, c.ForeColor, Color.Black)
                    End Try

                    Try
                        SetColor(.BackColor, c.BackColor, Color.Gray)
                    Catch ex As Exception
                        SetColor(Color.Gray.ToArgb, c.BackColor, Color.Gray)
                    End Try

                    ' The back image is loaded from the stored file name and stretched to fill the
                    ' control.
                    Util.SetImage(.BackImageFile, c.BackgroundImage)
                    c.BackgroundImageLayout = ImageLayout.Stretch

                    If Me.IsSample = True Or Me.IsSamplePress = True Then
                        ' This bit is entered when we are drawing a screen in edit mode and are NOT getting feedback. Hence we 
                        ' need to invent some 'representative' values to draw with so we can see what we are doing.
                        Dim SampleDefined As Boolean
                        SampleDefined = False
                        ' Stored SelectText rows are listed as they are, without touching either
                        ' selected index. Only when there are none are three placeholders added,
                        ' with the third (index 2) selected in both the control and the data.
                        If .SelectText IsNot Nothing Then
                            SampleDefined = True
                            c.items.Clear()
                            For i = 0 To .SelectText.Length - 1
                                c.items.Add(.SelectText(i))
                            Next
                        End If
                        If SampleDefined = False Then
                            c.items.Clear()
                            c.items.Add("Sample 1")
                            c.items.Add("Sample 2")
                            c.items.Add("Sample Select")
                            c.SelectedIndex = 2
                            .SelectedIndex = 2
                        End If

                    Else
                        ' Alternatively we do get values from our HSTV so we can acutally place the values.
                        Select Case CType(If(Selected = True, Me.Data.HS_Status_Type_Sel, Me.Data.HS_Status_Type_DeSel), StatusType)
                            ' Value path: get the allowed name/value pairs and keep those the
                            ' filter accepts. Then work out the current status text from a special
                            ' source or the plain status. Finally, rebuild the control's rows and
                            ' select the one whose text matches.
                            Case StatusType.Value
                                '------- GET <VALUE PAIR SELECTION> --------
                                ' Build array of allowed values to search through
                                ReDim allPair(0)
                                allPair(0).Name = "Nothing"
                                allPair(0).Value = "0"
                                rPair = GetStatus_ValueArray(allPair, Selected, Me.music_display_mode)


                                ' items mirrors the kept row texts; the control is refilled from
                                ' it after being cleared.
                                Dim items As New ArrayList
                                selindex = -1
                                items.Clear()

                                ' One-entry defaults. They survive only when rPair is Nothing; in
                                ' that case the text is overwritten with "Nothing" further down
                                ' and the value stays "0".
                                ReDim .SelectText(0)
                                .SelectText(0) = ""
                                ReDim .SelectValue(0)
                                .SelectValue(0) = "0"

                                If rPair IsNot Nothing Then
                                    ' Both arrays are sized for every pair and trimmed after the
                                    ' loop, so kept rows are packed from index 0 without gaps.
                                    ReDim .SelectText(UBound(rPair))
                                    ReDim .SelectValue(UBound(rPair))

                                    ' This would incorrectly place values into the listbox - we've already selected 
                                    ' the right item before exiting this routine... In any case, we may in the future wish to
                                    ' selectively display more selected data; in which case we:
                                    ' Make sure that the selected ones correspond.
                                    For si = 0 To UBound(rPair)
                                        ' With a filter, only names that FilterMatch accepts are
                                        ' kept; with an empty filter every pair is kept in order.
                                        If ._Filter <> "" Then
                                            If FilterMatch(rPair(si).Name, ._Filter) = True Then
                                                .SelectText(nKept) = rPair(si).Name
                                                .SelectValue(nKept) = rPair(si).Value
                                                items.Add(.SelectText(nKept))
                                                nKept = nKept + 1
                                            End If
                                        Else
                                            .SelectText(nKept) = rPair(si).Name
                                            .SelectValue(nKept) = rPair(si).Value
                                            items.Add(.SelectText(nKept))
                                            nKept = nKept + 1
                                        End If
                                    Next si
                                    ' This trims both arrays to the entries the filter kept. For
                                    ' example, 5 pairs with 3 matches leaves indices 0..2. If
                                    ' nothing matches, nKept is 0 and the arrays become empty, so
                                    ' the matching loop below does nothing.
                                    ReDim Preserve .SelectText(nKept - 1)
                                    ReDim Preserve .SelectValue(nKept - 1)

                                    ' A negative deselected status reference names a special
                                    ' source (music selector, device association or events
                                    ' association). Zero or a positive reference uses the plain
                                    ' status value queried with "0".
                                    If Me.Data.HS_Status_Ref_DeSel < 0 Then
                                        '------- GET <SPECIALS> --------
                                        ' Get a value from our special value selection... i.e. music, device, or event data.
                                        If Me.Data.HS_Status_Ref_DeSel = Music_Control.Control_PL_Selector Then
                                            '-------- GET <SPECIAL MUSIC VALUE> --------
                                            mi = Nothing
                                            ' The music info is looked up by the deselected key
                                            ' string and second key number, and its status text
                                            ' becomes the status; a Nothing text gives an empty
                                            ' status.
                                            mi = Util.GetMusicInfo(Me.Data.HS_Status_DeSel_KeyString, Me.Data.HS_Status_DeSel_KeyNum2)

                                            tstring = CType(Util.Get_Music_StatusItem_to_Object(mi, Me.Data.HS_Status_Ref_DeSel, StatusType.Status_Text), String)

                                            If tstring Is Nothing Then
                                                status = ""
                                            Else
                                                status = tstring
                                            End If
                                            ' The row the user picked stays chosen while the list
                                            ' keeps its length and that row's text.
                                            If c.SelectedIndex >= 0 AndAlso items.Count = c.items.Count AndAlso items(c.SelectedIndex).ToString = c.items(c.SelectedIndex) Then status = c.items(c.SelectedIndex)

                                            'It is possible for the listbox to realize that it needs to act as a control button.
                                            hsb = Util.Get_HSButton_By_ID(Me.Data.HS_Status_DeSel_ID, Nothing)
                                            ' When a button is linked by the deselected ID, its
                                            ' label is rewritten to name the level being browsed.
                                            ' For example, display_artists with ListGenre "Jazz"
                                            ' shows "Jazz", but with "All Genres" it shows
                                            ' "Artists". Setting its Selected to False runs that
                                            ' button's own select routine through the Selected
                                            ' setter so the new label is applied.
                                            If hsb IsNot Nothing Then
                                                tstring = ""
                                                Select Case Me.music_display_mode
                                                    Case music_display_mode_values.display_categories
                                                        tstring = "Categories"
                                                    Case music_display_mode_values.display_genres
                                                        tstring = "Genres"
                                                    Case music_display_mode_values.display_artists
                                                        If Me.ListGenre = "All Genres" Then
                                                            tstring = "Artists"
                                                        Else
                                                            tstring = ListGenre
                                                        End If
                                                    Case music_display_mode_values.display_albums
                                                        If Me.ListArtist = "All Artists" Then
                                                            tstring = "Albums"
                                                        Else
                                                            tstring = ListArtist
                                                        End If
                                                    Case music_display_mode_values.display_playlists
                                                        tstring = "Playlists"
                                                    Case music_display_mode_values.display_tracks
                                                        If Me.ListPlaylist <> "" Then
                                                            tstring = ListPlaylist
                                                        Else
                                                            If Me.ListAlbum = "All Albums" Then
                                                                tstring = "All Tracks"
                                                            Else
                                                                tstring = Me.ListAlbum
                                                            End If
                                                        End If
                                                End Select
                                                ' Only a Nothing value skips the write. A display
                                                ' mode not listed above leaves an empty string,
                                                ' which is still written as the label.
                                                If tstring IsNot Nothing Then
                                                    hsb.Data.wp_Label.Text = tstring
                                                    hsb.Selected = False
                                                End If
                                            End If

                                        ElseIf Me.Data.HS_Status_Ref_DeSel = DeviceControlAssoc Then
                                            '------- GET <SPECIAL DEVICES> --------
                                            di = CType(Util.HSDevices(Me.ListDeviceRef), DeviceInfo)
                                            ' Device status comes from the device keyed by
                                            ' ListDeviceRef; a missing device or any error reading
                                            ' its status gives an empty status.
                                            If di IsNot Nothing Then
                                                Try
                                                    status = di.Status.Status
                                                Catch ex As Exception
                                                    status = ""
                                                End Try
                                            Else
                                                status = ""
                                            End If

                                            'It is possible for the listbox to realize that it needs to act as a control button.
                                            If Me.Data.HS_Status_DeSel_ID <> Nothing Then
                                                hsb2 = Util.Get_HSButton_By_ID(Me.Data.HS_Status_DeSel_ID, Nothing)
                                                If hsb2 IsNot Nothing Then
                                                    s2 = ""
                                                    ' The label names the level above the one listed.
                                                    ' Location2 view shows "All Locations" and location1
                                                    ' view shows ListLocation2. Device view shows
                                                    ' ListLocation1, unless that is "All Locations", in
                                                    ' which case it shows ListLocation2. Control view
                                                    ' shows the device name.
                                                    Select Case Me.device_display_mode
                                                        Case device_display_mode_values.display_location2
                                                            s2 = "All Locations"
                                                        Case device_display_mode_values.display_location1
                                                            s2 = Me.ListLocation2
                                                        Case device_display_mode_values.display_devices
                                                            If Me.ListLocation1 = "All Locations" Then
                                                                s2 = ListLocation2
                                                            Else
                                                                s2 = Me.ListLocation1
                                                            End If
                                                        Case device_display_mode_values.display_control
                                                            ' Control view reads the device keyed by
                                                            ' ListDeviceRef again for its name; no device leaves
                                                            ' the label empty.
                                                            di2 = CType(Util.HSDevices(Me.ListDeviceRef), DeviceInfo)
                                                            If di2 IsNot Nothing Then
                                                                s2 = di2.Name
                                                            Else
                                                                s2 = ""
                                                            End If
                                                    End Select
                                                    If s2 IsNot Nothing Then
                                                        hsb2.Data.wp_Label.Text = s2
                                                        hsb2.Selected = False
                                                    End If
                                                End If
                                            End If

                                        ElseIf Me.Data.HS_Status_Ref_DeSel = EventsControlAssoc Then
                                            '------- GET <SPECIAL EVENTS> --------
                                            If Me.Data.HS_Status_DeSel_ID <> Nothing Then
                                                hsb3 = Util.Get_HSButton_By_ID(Me.Data.HS_Status_DeSel_ID, Nothing)
                                                If hsb3 IsNot Nothing Then
                                                    s3 = ""
                                                    ' Groups view labels the linked button "All Groups";
                                                    ' events view shows the current event group; any
                                                    ' other mode writes an empty label.
                                                    Select Case Me.events_display_mode
                                                        Case events_display_mode_values.display_groups
                                                            s3 = "All Groups"
                                                        Case events_display_mode_values.display_events
                                                            s3 = ListEventGroup
                                                    End Select
                                                    If s3 IsNot Nothing Then
                                                        hsb3.Data.wp_Label.Text = s3
                                                        hsb3.Selected = False
                                                    End If
                                                End If
                                            End If
                                            ' Events give no status text, and an empty status
                                            ' never matches a row, so selindex stays -1.
                                            status = ""
                                        Else
                                            ' Get Value for "Unknown" state... a magic state worth exploring...

                                            '------- GET <NEGATIVE VALUE> --------
                                            Try
                                                ' The status is queried for the value "Unknown". If
                                                ' it comes back still "Unknown", the name of the
                                                ' pair at the stored SelectedIndex is used instead.
                                                ' Any exception here is swallowed.
                                                status = Me.GetStatus_ValueString("Unknown", Selected)
                                                If status = "Unknown" Then
                                                    status = rPair(.SelectedIndex).Name 'Let your list contain such a value, and it is in your allowed values list, if you have any.
                                                End If
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    Else
                                        '------- GET <NORMAL VALUE> --------
                                        ' Just get the status number from the ListSt... 
                                        status = Me.GetStatus_ValueString("0", Selected)
                                    End If

                                    ' The first row whose trimmed text equals the trimmed status
                                    ' wins; for example, status " Kitchen " selects row "Kitchen".
                                    ' An empty status never matches, and a row that throws during
                                    ' comparison is skipped.
                                    For si = 0 To UBound(.SelectText)
                                        Try
                                            If status.Trim = .SelectText(si).Trim And Not (status.Trim = "") Then
                                                selindex = si
                                                Exit For
                                            End If
                                        Catch ex As Exception

                                        End Try

                                    Next si
                                    ' The lock-out flag stays raised while the rows are cleared,
                                    ' re-added, selected and scrolled, and is lowered once
                                    ' scrolling is done.
                                    Me.bLockOutListBoxChange = True
                                    c.items.Clear()

                                    ' Because there is a problem when clearing lists, we rebuild them after clearing them...
                                    If items.Count > 0 Then
                                        ' Each text is added inside its own Try, so one failing
                                        ' add does not stop the rest of the rows.
                                        For i = 0 To items.Count - 1
                                            Try
                                                c.items.Add(items.Item(i).ToString)
                                            Catch ex As Exception

                                            End Try
                                            Try
                                            Catch ex As Exception

                                            End Try
                                        Next i
                                    End If

                                    ' With SuppressAssociationAction set, this refresh changes
                                    ' neither the data's nor the control's selected index.
                                    If Me.Data.SuppressAssociationAction = False Then
                                        ' SYNC: Attempt to take the association index and make it the selected index.
                                        .SelectedIndex = selindex
                                        c.SelectedIndex = selindex
                                    End If

                                    ' For the three special sources the scroll position is left
                                    ' alone. For plain values the list is scrolled to the top,
                                    ' since Nothing assigned to an Integer is 0.
                                    If Me.Data.HS_Status_Ref_DeSel = Music_Control.Control_PL_Selector _
                                        Or Me.Data.HS_Status_Ref_DeSel = DeviceControlAssoc _
                                        Or Me.Data.HS_Status_Ref_DeSel = EventsControlAssoc Then
                                        'We are only changing/pointing to a button instead of selecting an item.
                                        ' So there is most likely one item to be shown.
                                    Else
                                        c.TopIndex = Nothing

                                    End If

                                    ' Centres the selected row. With SelectedIndex 10 and MaxRows
                                    ' 6, the top index becomes 10 - 3 = 7. With an odd MaxRows,
                                    ' CInt rounds the half to the nearest even number, so 10 - 2.5
                                    ' gives 8.
                                    If ._KeepSelectionVisible = True Then
                                        c.TopIndex = CInt(c.SelectedIndex - (c.MaxRows / 2))
                                    End If
                                    Me.bLockOutListBoxChange = False

                                Else
                                    ' rPair was returned empty.
                                    ReDim .SelectText(0)
                                    ' With no pairs the data keeps the single row "Nothing", and
                                    ' the control's existing rows are left as they were.
                                    .SelectText(0) = "Nothing"

                                End If
                                Try
                                    items.Clear()
                                    items = Nothing
                                Catch ex As Exception

                                End Try

                            ' Status_Text shows the stored rows and restores the stored
                            ' SelectedIndex; with no stored rows the control is left empty, since
                            ' it was cleared first.
                            Case StatusType.Status_Text
                                c.items.Clear()
                                If .SelectText IsNot Nothing Then
                                    For nKept = 0 To UBound(.SelectText)
                                        c.items.Add(.SelectText(nKept))
                                    Next nKept
                                    c.SelectedIndex = .SelectedIndex
                                End If

                            ' Any other status type, including images, lists the stored texts
                            ' without changing the selection; with no stored texts the control
                            ' keeps its existing rows.
                            Case Else
                                ' Unable to use a picture as a status indicator on a listbox
                                ' Default to Text rather than throwing an error..
                                If .SelectText IsNot Nothing Then
                                    c.items.Clear()
                                    For i = 0 To .SelectText.Length - 1
                                        c.items.Add(.SelectText(i))
                                    Next
                                End If

                        End Select

                        'From FullRowSelect's Extended Property "Associated TrackBar"
                        Me.SyncSlidersToListBox(c)

                    End If

                    Me.bLockOutListBoxChange = True
                    ' MaxRows is read back from the control after the rows are in place and stored
                    ' in the data, along with the border style written to the control.
                    ._MaxRows = c.MaxRows ' This reads the actual number of maxrows
                    c.BorderStyle = ._BorderStyle
                    c.Refresh()
                    Me.bLockOutListBoxChange = False

                    c.ResumeLayout()

                End With
            End If

            '----------- END STATUS/SELECT SECTION -------------


        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Device view only: loads the status image for the device at a row. The first character of
    ''' that row's SelectValue is dropped, and the rest is converted with CInt and passed to
    ''' Util.Get_ItemStatus_to_Object asking for Status_Image. In other views, or on any error such
    ''' as a non-numeric remainder, im is left untouched.
    ''' </summary>
    Private Sub SupplyGraphicForIndex(ByVal index As Integer, ByRef im As Image)
        If Me.device_display_mode = device_display_mode_values.display_devices Then
            ' Grab device graphic for the index supplied using index value.
            Dim ptr As String
            Try
                ptr = Me.Data.wp_ListBox.SelectValue(index).Substring(1)
                im = CType(Util.Get_ItemStatus_to_Object(CInt(ptr), "", 0, 0, StatusType.Status_Image, "", "", "", 0, "", "", Nothing, False), Image)

            Catch ex As Exception

            End Try

        End If
    End Sub

    ''' <summary>
    ''' In device view, sets txt to the status of the device keyed by "K" plus the row's SelectValue
    ''' without its first character; for example, value "d15" looks up "K15". A missing device or
    ''' any error leaves txt as passed in, and any other view sets txt to an empty string.
    ''' </summary>
    Private Sub SupplySubTextForIndex(ByVal index As Integer, ByRef txt As String)
        If Me.device_display_mode = device_display_mode_values.display_devices Then
            ' Grab device graphic for the index supplied using index value, device level
            Dim ptr As String
            Try
                ptr = Me.Data.wp_ListBox.SelectValue(index).Substring(1)
                Dim di As DeviceInfo

                di = CType(Util.HSDevices("K" & ptr), DeviceInfo)
                If di IsNot Nothing Then
                    txt = di.Status.Status 'We can also do some control plugin commands here to deliver a description.
                End If
            Catch ex As Exception

            End Try
        Else
            txt = ""
        End If
    End Sub

    ''' <summary>
    ''' Holds Util.screenLockObj while it walks each screen in Util.ScreenCollection that has an
    ''' ActiveForm and at least one control. On each screen it checks every track bar at the top
    ''' level or directly inside a widget group; groups nested inside groups are not searched. Any
    ''' exception ends the walk silently.
    ''' </summary>
    Private Sub SyncSlidersToListBox(ByRef ctrl As HSListBox)
        '------------------------------------------------------------------------------
        ' SyncSlidersToListBox: If we have an associated TrackBar that uses the ListBox as a reference
        '   to it's non-existant range, we search through and update these associated TrackBars.
        '------------------------------------------------------------------------------

        SyncLock Util.screenLockObj 'It is always good to lock the screen down when making screen changes.
            Try
                Dim frmA As ScreenForm
                Dim hsb As HSButton, hsbInGroup As HSButton
                For Each frmA In Util.ScreenCollection
                    If frmA IsNot Nothing Then
                        If frmA.ActiveForm IsNot Nothing Then
                            If frmA.HSControls.Count > 0 Then
                                For Each hsb In frmA.HSControls
                                    If hsb IsNot Nothing Then
                                        If hsb.Data.WidgetType = widget_types.HS_TrackBar Then
                                            CheckSync(hsb, ctrl)
                                        ElseIf hsb.Data.WidgetType = widget_types.WidgetGroup Then
                                            For Each hsbInGroup In hsb.Data.wp_Group.WidgetCollection
                                                If hsbInGroup.Data.WidgetType = widget_types.HS_TrackBar Then
                                                    CheckSync(hsbInGroup, ctrl)
                                                End If
                                            Next
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next frmA
            Catch ex As Exception

            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' A track bar is linked only if one of its change actions adjusts the level up or down and
    ''' targets this button's ID. Its maximum becomes the number of rows that can scroll past: items
    ''' minus visible rows, clamped at 0. For example, 20 rows with MaxRows 6 gives 14, and 4 rows
    ''' gives 0. Its value then follows the list's TopIndex so the thumb shows the scroll position.
    ''' </summary>
    Private Sub CheckSync(ByVal hsb As HSButton, ByRef ctrl As HSListBox)
        If hsb.Data.Actions_Change IsNot Nothing Then
            For Each act As TouchAction In hsb.Data.Actions_Change
                If (act.Action = Actions.Control_AdjustLevelUp) _
                    Or (act.Action = Actions.Control_AdjustLevelDown) Then

                    If act.ActControlID = Me.Data.ID Then
                        ' Set the HSTV to the maxrows of the control
                        ' Set the HSTB selected index to the topindex value
                        ' Set the HSTB max value to the itemmax - maxrows
                        Dim rng As Integer
                        rng = ctrl.items.Count - ctrl.MaxRows
                        If rng < 0 Then rng = 0
                        hsb.Data.wp_TrackBar.Maximum = rng
                        If hsb.ControlTrackBar IsNot Nothing Then
                            hsb.ControlTrackBar.Maximum = rng
                            ' Setting Selected to False afterwards runs the track bar's own select
                            ' routine through the Selected setter.
                            hsb.ControlTrackBar.Value = Me.ControlListBox.TopIndex
                            hsb.Selected = False
                        End If
                    End If
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Returns whether a row name passes the association filter. "ab*" keeps names starting with
    ''' "ab" in any case. "a-f" keeps names whose lower-cased first character lies between the two
    ''' ends; for example, "Delta" passes because "d" falls between "a" and "f". A filter with
    ''' neither character accepts every name, as does an empty filter.
    ''' </summary>
    Private Function FilterMatch(ByVal stitem As String, ByVal filter As String) As Boolean
        ' Wildcard filters for the associations.. 
        ' At present, A - and an * filters are supported.

        ' Is the filter blank?
        If filter = "" Then
            Return True ' Yes - exit as we have a match
        End If

        ' The following code  purports to do wildcard matches..
        Try
            ' Is the filter a - range filter?
            If filter.IndexOf("*") <> -1 Then
                ' Yes 
                Dim prefix As String = filter.Substring(0, filter.IndexOf("*"))
                Dim itemStart As String = stitem.Substring(0, prefix.Length)
                If prefix.ToLower = itemStart.ToLower Then

                Else
                    Return False
                End If
            ElseIf filter.IndexOf("-") <> -1 Then
                ' No, it's not a wildcard filter - maybe it's a range filter
                Dim i1 As Integer = Asc(filter.Substring(0, filter.IndexOf("-")).ToLower)
                ' Asc reads only the first character of its argument, so the filter "ab-cz"
                ' compares like "a-c" and only the item's first letter counts.
                Dim i2 As Integer = Asc(filter.Substring(filter.IndexOf("-") + 1).ToLower)
                Dim i3 As Integer = Asc(stitem.Substring(0, 1).ToLower)
                If i3 >= i1 And i3 <= i2 Then
                    Return True
                Else
                    Return False
                End If
            Else
                ' No it isn't a range filter - assume the filter is a simple match type..
            End If

        Catch ex As Exception

        End Try

        Return True

    End Function

#End Region


    ''' <summary>
    ''' Check_ActsAsOne always runs first with the flag as passed. Selecting then only clears
    ''' IsSelected. Deselecting redraws the panel's colour, background image and border from
    ''' Data.wp_Group. Errors here are reported in a message box rather than swallowed.
    ''' </summary>
    Private Sub Select_WidgetGroup(ByVal Selected As Boolean)
        '------------------------------------------------------------------------------
        ' Selected_WidgetGroup: Have the group change colours depending on if we are selected
        ' or deselected. This can be applied to hide and not hide sub items without
        ' needing further actions to be triggered.
        '------------------------------------------------------------------------------
        ' NOTE: Do not disable the controls within the group here. This is done in the
        ' Draw_WidgetGroup routine. In here the member controls do not exist yet.
        '------------------------------------------------------------------------------
        If Util.ShuttingDown = True Then Exit Sub

        Try
            'Check acts-as-a-group-button setting.
            Check_ActsAsOne(Selected)

            If Selected = True Then
                '---------- SELECTED APPEARANCE ----------
                Me.IsSelected = False ' Reset this flag so that we cannot re-select the button
            Else
                '---------- DE-SELECTED APPEARANCE ----------
                If Me.ControlGroup IsNot Nothing Then
                    Dim c As HSPanel = Me.ControlGroup
                    With Me.Data.wp_Group

                        c.SuspendLayout()

                        Me.SetColor(.BackColor, c.BackColor, Color.Gray)

                        Try
                            ' The background image is built once with NetUtil.PreBuildImage and
                            ' cached in ImgPanel; later deselects assign the cached image instead
                            ' of rebuilding it.
                            If ImgPanel Is Nothing Then
                                Me.ImgPanel = NetUtil.PreBuildImage( _
                                    Util.GF(.BackImageFile), _
                                    .Left, _
                                    .Top, _
                                    .Width, _
                                    .Height, _
                                    Me.MyParent, _
                                    CType(.BackgroundImageLayout, ImageFormatTypes), _
                                    .BackColor, _
                                    c.BackgroundImage)
                            Else
                                c.BackgroundImage = Me.ImgPanel
                            End If
                        Catch ex As Exception

                        End Try

                        ' A group stored with zero width or height takes its size from the
                        ' background image, and that size is written back into the data.
                        If (.Width = 0 Or .Height = 0) _
                                And (c.BackgroundImage IsNot Nothing) Then
                            .Width = c.BackgroundImage.Width()
                            .Height = c.BackgroundImage.Height()
                        End If

                        c.BackgroundImageLayout = CType(.BackgroundImageLayout, ImageFormatTypes)
                        c.BorderStyle = ._BorderStyle

                        c.ResumeLayout()

                    End With
                    c.Refresh()
                End If
            End If
        Catch e As Exception
            MsgBox("Exception selecting Group (" & Selected.ToString & "/" & Erl.ToString & "): " & e.Message)
        End Try
    End Sub

#Region "Special Select routines"

    ''' <summary>
    ''' Get returns the selected item only for a list box whose control exists, and an empty string
    ''' otherwise. Set selects the item by its text and copies the resulting index into the data,
    ''' which a later Status_Text refresh restores.
    ''' </summary>
    Public Property SelectedText() As String
        Get
            If Me.Data.WidgetType = widget_types.HS_ListBox Then
                If Me.ControlListBox IsNot Nothing Then
                    Return Me.ControlListBox.SelectedItem
                End If
            End If
            Return ""
        End Get
        Set(ByVal value As String)
            If Me.Data.WidgetType = widget_types.HS_ListBox Then
                If Me.ControlListBox IsNot Nothing Then
                    Dim hsl As HSListBox
                    hsl = Me.ControlListBox
                    hsl.SelectedItem = value
                    Me.Data.wp_ListBox.SelectedIndex = hsl.SelectedIndex
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the flag and then dispatches to the select routine for the widget type;
    ''' unlisted types only store it. The list-box and group routines can clear IsSelected again, so
    ''' reading the property back after setting True can give False.
    ''' </summary>
    Public Property Selected() As Boolean
        ' This procedure deals with sending the status type to a button within the log
        Get
            Return Me.IsSelected
        End Get
        Set(ByVal Bool As Boolean)
            Try
                If Util.ShuttingDown = True Then Exit Property

                Me.IsSelected = Bool

                Select Case Me.Data.WidgetType
                    Case widget_types.HS_Button
                        Me.Select_Button(Bool)
                    Case widget_types.HS_Image
                        Me.Select_Image(Bool)
                    Case widget_types.HS_Label
                        Me.Select_Label(Bool)
                    Case widget_types.HS_Progress
                        Me.Select_ProgressBar(Bool)
                    Case widget_types.HS_TrackBar
                        Me.Select_TrackBar(Bool)
                    Case widget_types.HS_Frame
                        Me.Select_Frame(Bool)
                    Case widget_types.HS_TextBox
                        Me.Select_TextBox(Bool)
                    Case widget_types.HS_DropList
                        Me.Select_Droplist(Bool)
                    Case widget_types.HS_ListBox
                        Me.Select_ListBox(Bool)
                    Case widget_types.WidgetGroup
                        Me.Select_WidgetGroup(Bool)
                End Select

            Catch ex As Exception

            End Try

        End Set
    End Property

#End Region

#Region "Utility functions"

    ''' <summary>
    ''' Position is always applied, but a width or height of zero or less leaves that dimension
    ''' unchanged, so 0 keeps the current size. A Nothing control is ignored.
    ''' </summary>
    Private Sub SetDimensionAndLocation(ByVal iLeft As Integer, ByVal iTop As Integer, ByVal iWidth As Integer, ByVal iHeight As Integer, ByRef ctrl As Windows.Forms.Control)
        '------------------------------------------------------------------------------
        ' SetDimensionAndLocation
        '------------------------------------------------------------------------------

        If ctrl Is Nothing Then Exit Sub

        Try
            ctrl.Left = iLeft
            ctrl.Top = iTop
            If iWidth > 0 Then
                ctrl.Width = iWidth
            End If
            If iHeight > 0 Then
                ctrl.Height = iHeight
            End If
        Catch ex As Exception
            MsgBox("Exception setting control dimensions and location: " & ex.Message)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Skips drawing when there is no data, shutdown is under way or there is no parent. Otherwise
    ''' it marks the button drawn and passes the scale factors, the original and current sizes and
    ''' ResetControl to the Draw_ routine for its widget type. Types not listed are still marked
    ''' drawn but get no routine.
    ''' </summary>
    Public Sub Draw(ByVal OrigWidth As Integer, _
                    ByVal OrigHeight As Integer, _
                    ByVal CurrWidth As Integer, _
                    ByVal CurrHeight As Integer, _
                    Optional ByVal ResetControl As Boolean = False)

        If Me.Data Is Nothing Then Exit Sub
        If Util.ShuttingDown = True Then Exit Sub
        If Me.MyParent Is Nothing Then Exit Sub

        '---------- CALCULATE ADJUSTMENT FACTOR FOR LOADED EDITING ----------

        Dim wFactor As Double
        ' Both factors stay 1.0, so every Draw_ routine receives unit scale from here.
        Dim hFactor As Double
        wFactor = 1.0
        hFactor = 1.0
        Me.Drawn = True

        '---------- DRAW THE SPECIFIC TYPE OF CONTROL ----------

        Select Case Me.Data.WidgetType
            Case widget_types.HS_Button
                Me.Draw_Button(wFactor, hFactor, OrigWidth, OrigHeight, CurrWidth, CurrHeight, ResetControl)
            Case widget_types.HS_Label
                Me.Draw_Label(wFactor, hFactor, OrigWidth, OrigHeight, CurrWidth, CurrHeight, ResetControl)
            Case widget_types.HS_Image
                Me.Draw_Image(wFactor, hFactor, OrigWidth, OrigHeight, CurrWidth, CurrHeight, ResetControl)
            Case widget_types.HS_Progress
                Me.Draw_Progress(wFactor, hFactor, OrigWidth, OrigHeight, CurrWidth, CurrHeight, ResetControl)
            Case widget_types.HS_TrackBar
                Me.Draw_TrackBar(wFactor, hFactor, OrigWidth, OrigHeight, CurrWidth, CurrHeight, ResetControl)
            Case widget_types.HS_Frame
                Me.Draw_Frame(wFactor, hFactor, OrigWidth, OrigHeight, CurrWidth, CurrHeight, ResetControl)
            Case widget_types.HS_TextBox
                Me.Draw_TextBox(wFactor, hFactor, OrigWidth, OrigHeight, CurrWidth, CurrHeight, ResetControl)
            Case widget_types.HS_DropList
                Me.Draw_DropList(wFactor, hFactor, OrigWidth, OrigHeight, CurrWidth, CurrHeight, ResetControl)
            Case widget_types.HS_ListBox
                Me.Draw_ListBox(wFactor, hFactor, OrigWidth, OrigHeight, CurrWidth, CurrHeight, ResetControl)
            Case widget_types.WidgetGroup
                Me.Draw_WidgetGroup(wFactor, hFactor, OrigWidth, OrigHeight, CurrWidth, CurrHeight, ResetControl)
        End Select

        ' Pending window messages are processed after each draw, before control returns to the
        ' caller.
        Application.DoEvents()

    End Sub

End Class
