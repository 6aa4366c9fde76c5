Imports QuaveRel

''' <summary>
''' The music, thermostat and RSS data paths (issue 5), through the desktop client's widgets
''' against the stand-in; widgets panel.xml lacks are built here and added to its main screen.
''' </summary>
<Collection("clients")>
Public Class DataPathTests
    Inherits ClientTestBase

    ''' <summary>
    ''' Same setup as the connection tests: one shared StandIn, connected in the base constructor.
    ''' </summary>
    Public Sub New(ByVal s As StandIn)
        MyBase.New(s)
    End Sub

    <Fact>
    Public Sub MusicWidgets_ShowStateTrackAndVolume_AndTheirActionsReachThePlayer()
        ' The labels and the trackbar read player Music/1 through their negative status refs. The
        ' buttons carry action codes and values, and B's defaults aim each one at that same
        ' player.
        ShowWith(W("State", -205), W("Volume", -220), W("Vol", -220, widget_types.HS_TrackBar),
                 B("VolUp", 142, 9), B("Next", 138, 7), B("Shuffle", 118, 13), B("Repeat", 126, 14))
        ' Stopping the player first gives the PlayPause tap a known starting state.
        Util.MusicCommand("Music", 1, 2, "")
        Pump.Until(Function() Text("State") = "stopped")
        Assert.Equal(Util.GetMusicInfo("Music", 1).b03_Track_Stream_Title, Text("Track"))
        Tap("PlayPause")
        Pump.Until(Function() Text("State") = "playing")
        ' A slide to x 40 sets volume 20. One VolUp then raises it to 25.
        Slide("Vol", 40)
        Pump.Until(Function() Text("Volume") = "20")
        Tap("VolUp")
        Pump.Until(Function() Text("Volume") = "25")
        Dim before As String = Text("Track")
        Tap("Next")
        Pump.Until(Function() Text("Track") <> before)
        ' Shuffle and Repeat change nothing on screen, so the server's log is checked instead. The
        ' last field is the value the button carried.
        Tap("Shuffle")
        Server.WaitFor("MUSICCOMMAND Music|1|13|2 -> OK")
        Tap("Repeat")
        Server.WaitFor("MUSICCOMMAND Music|1|14|0 -> OK")
    End Sub

    <Fact>
    Public Sub MusicList_BrowsesArtistsAlbumsPlaylistsGenresAndTracks_AndAChoicePlays_AndIsAdded()
        ' Mode and Add are both aimed at the list through ActControlID, so they act on its current
        ' level and row.
        Dim list As HSWidgetData = W("Browse", -409, widget_types.HS_ListBox), mode As HSWidgetData = B("Mode", 111, 0), add As HSWidgetData = B("Add", 141, 0)
        mode.Actions_Active(0).ActControlID = list.ID
        add.Actions_Active(0).ActControlID = list.ID
        ShowWith(list, mode, add)
        ' Browsing starts at the artists. Choosing an artist lists its albums, choosing an album
        ' lists its tracks, and choosing a track plays it.
        Assert.Equal({"All Artists", "The Lanterns", "Ada Voss"}, Items("Browse"))
        Assert.Equal({"All Albums", "First Glow", "City Hours"}, Choose("Browse", "The Lanterns"))
        Assert.Equal({"All Tracks", "Night Bus"}, Choose("Browse", "City Hours"))
        Choose("Browse", "Night Bus")
        Pump.Until(Function() Text("Track") = "Night Bus")
        ' Add sends the whole artist, album and track chain that the list currently stands on.
        Tap("Add")
        Server.WaitFor("ADDTRACK Music|1|The Lanterns|City Hours|Night Bus")
        ' Tapping Mode with each ActString switches the list's view. Ending on playlists leaves
        ' the playlist names shown.
        For Each m As String In {"categories", "playlists"}
            mode.Actions_Active(0).ActString = m
            Tap("Mode")
        Next
        Assert.Equal({"Dinner", "Workout"}, Items("Browse"))
        Assert.Equal({"All Tracks", "Paper Boats", "Morning Light", "River Road"}, Choose("Browse", "Dinner"))
        Choose("Browse", "River Road")
        Pump.Until(Function() Text("Track") = "River Road")
        mode.Actions_Active(0).ActString = "categories"
        Tap("Mode")
        ' The full track list is saved here, so the later check can prove that browsing a playlist
        ' left that list unchanged.
        Dim all As String() = Choose("Browse", "Tracks")
        Tap("Mode")
        Choose("Browse", "Playlists")
        Assert.Equal({"All Tracks", "Night Bus", "Blue Static", "Low Orbit"}, Choose("Browse", "Workout"))
        Tap("Mode")
        Assert.Equal(all, Choose("Browse", "Tracks"))
        Tap("Mode")
        Assert.Equal({"All Genres", "Folk", "Rock", "Electronic", "Jazz"}, Choose("Browse", "Genres"))
    End Sub

    <Fact>
    Public Sub MusicAdd_AddsTheChosenArtistsTracks_AndThePushRefreshesTheCurrentList()
        ' The Current list sits at left 560 so that it does not overlap Artists at the default
        ' 340.
        Dim artists As HSWidgetData = W("Artists", -400, widget_types.HS_ListBox), add As HSWidgetData = B("Add", 141, 0)
        add.Actions_Active(0).ActControlID = artists.ID
        ' Playing the first artist before the screen is shown gives Current its three rows before
        ' anything is added.
        Util.PlayMusic("Music", 1, "The Lanterns", "", "", "", "", "", "", "")
        ShowWith(artists, W("Current", -408, widget_types.HS_ListBox, 560), add)
        Pump.Until(Function() Util.GetMusicInfo("Music", 1).b05_Artist_Name = "The Lanterns" And Items("Current").Length = 3)
        Choose("Artists", "Ada Voss")
        Tap("Add")
        Pump.Until(Function() Items("Current").Length = 6)
        ' Adding the second artist's tracks brings Current to 6 rows. Each row reads title, then
        ' "by", then the artist.
        Assert.Equal("Paper Boats by Ada Voss", Items("Current").Last)
    End Sub

    <Fact>
    Public Sub ListsDropListsAndLabels_ShowWhatTheirDataHolds()
        ' Speeds uses a positive ref and so shows a device's values. Pick and Zip sit at 560,
        ' clear of Speeds.
        Dim speeds As HSWidgetData = W("Speeds", 14, widget_types.HS_ListBox), pick As HSWidgetData = W("Pick", 0, widget_types.HS_DropList, 560), zip As HSWidgetData = W("Zip", 0, , 560)
        pick.HS_Status_Type_DeSel = 1
        pick.wp_DropList.SelectText = {"Off", "On"}
        ' With two texts the valid indexes are 0 and 1, so index 2 lies past the end.
        pick.wp_DropList.SelectedIndex = 2
        zip.HS_Status_Type_Sel = 0
        zip.wp_Label.Text = "Zip [$ZIPCODE]"
        ' A stored choice past the drop list's texts selects none, with no error box.
        Assert.Equal(0, Boxes(Sub() ShowWith(speeds, pick, zip)))
        Assert.Equal({"Off", "On"}, CType(Widget("Pick").RealControl, ComboBox).Items.Cast(Of String))
        Assert.Equal(-1, CType(Widget("Pick").RealControl, ComboBox).SelectedIndex)
        ' A device's values, each once.
        Assert.Equal({"Off", "Low", "Medium", "High"}, Items("Speeds"))
        ' A pressed label of no status type shows its text with the variables filled in.
        Widget("Zip").Selected = True
        ' Pressing the label switches it to its selected status type 0, so its text is shown with
        ' [$ZIPCODE] replaced.
        Assert.Equal("Zip 03110", Text("Zip"))
        ' The controls of a device gone from the server's list make way for the empty list's row.
        Choose("Devices", "Second Floor")
        Choose("Devices", "Bedroom")
        Assert.Equal({"Off", "Low", "Medium", "High"}, Choose("Devices", "Ceiling Fan"))
        Dim fan As Object = Util.HSDevices("K14")
        Util.HSDevices.Remove("K14")
        Try
            ' Deselecting makes the list rebuild from HSDevices, which no longer holds K14.
            Widget("Devices").Selected = False
            Assert.Equal({"Nothing"}, Items("Devices"))
        Finally
            ' The device is put back even if an assert fails, because the module state is shared
            ' by the tests that follow.
            Util.HSDevices("K14") = fan
        End Try
    End Sub

    <Fact>
    Public Sub ThermostatWidgets_ShowTheSensor_AndTheirActionsSendThermostatCommand()
        ' Here key and num2 pick thermostat HVAC and sensor 0 instead of a music player, for both
        ' the labels and the buttons.
        ShowWith(W("Cool", -120, , , "HVAC", 0), W("Mode", -140, , , "HVAC", 0), W("Fan", -160, , , "HVAC", 0), W("Hold", -170, , , "HVAC", 0),
                 B("ModeCool", 149, 2, "HVAC", 0), B("FanOn", 150, 1, "HVAC", 0), B("HoldOn", 155, 1, "HVAC", 0))
        ' The heat setpoint is read first so that the command can be predicted. For example, 68
        ' becomes a command carrying 69 and a label reading 69.
        Dim heat As Integer = CInt(Text("HeatSet"))
        Assert.Equal({"70", "76"}, {Text("Temp"), Text("Cool")})
        Tap("HeatUp")
        Server.WaitFor("THERMOSTATCOMMAND HVAC|0|0|" & heat + 1 & "|-1|-1|-1|-1")
        Pump.Until(Function() Text("HeatSet") = CStr(heat + 1))
        For Each b As String In {"ModeCool", "FanOn", "HoldOn"}
            Tap(b)
        Next
        ' Each button changes one field. The wait holds until all three labels show their new
        ' values together.
        Pump.Until(Function() Text("Mode") = "Cool" And Text("Fan") = "Fan_On" And Text("Hold") = "Holding")
    End Sub

    <Fact>
    Public Sub RssLabelAndList_ShowTheItem_AndFollowRssDataChange()
        Dim list As HSWidgetData = W("Feed", -500, widget_types.HS_ListBox)
        ' The list's rows come from the feed at this URL, through its channel table and title
        ' item.
        list.RSSURLDeSel = "http://127.0.0.1/weather.rss" : list.RSSTableDeSel = "channel" : list.RSSItemDeSel = "title"
        ' A selected label showing two rows of the item in its text.
        Dim rows As HSWidgetData = W("Rows", 0, , 560)
        rows.HS_Status_Type_Sel = 1
        ' Two RSS variables, for rows 0 and 1 of the same item.
        rows.wp_Label.Text = "[$RSS=http://127.0.0.1/weather.rss->channel->title->0] / [$RSS=http://127.0.0.1/weather.rss->channel->title->1]"
        ShowWith(list, rows)
        Widget("Rows").Selected = True
        For Each v As String In {"Rain, 12 C", "Sunny, 21 C"}
            Server.Send("RSSDATACHANGE http://127.0.0.1/weather.rss|channel|title|" & v)
            ' Each RSSDATACHANGE replaces only row 0. Row 1 stays "Cloudy, 18 C", so Rows reads
            ' the new value, " / ", and then that text, while the list shows the one new value.
            Pump.Until(Function() Text("Weather") = v And Items("Feed").SequenceEqual({v}) And Text("Rows") = v & " / Cloudy, 18 C")
        Next
    End Sub
End Class

''' <summary>
''' The client connected as QuaveRelClient connects it, with widgets built in the tests and the
''' finger on them. Startup gets a window handle (the real one is shown, so pushes reach its
''' thread); its 30 s timer is left to the tests.
''' </summary>
Public MustInherit Class ClientTestBase
    Protected ReadOnly Server As StandIn
    ''' <summary>
    ''' Shared across tests and raised before each use, so every widget built during the run gets
    ''' its own ID, starting at 901.
    ''' </summary>
    Private Shared NextID As Integer = 900

    Protected Sub New(ByVal s As StandIn)
        Server = s
        Connect(s)
    End Sub

    ''' <summary>
    ''' A widget on ref of player Music/1, or of thermostat key's sensor num2.
    ''' </summary>
    Protected Shared Function W(ByVal name As String, ByVal ref As Integer, Optional ByVal t As widget_types = widget_types.HS_Label, Optional ByVal left As Integer = 340, Optional ByVal key As String = "Music", Optional ByVal num2 As Integer = 1) As HSWidgetData
        ' Every widget is placed at top 270 and 200 wide. A list box is 200 high and anything else
        ' 30 high.
        Dim d As New HSWidgetData(t)
        NextID += 1
        d.ID = NextID
        d.MyName = name
        With CType(d.wp, WidgetProps)
            .Left = left : .Top = 270 : .Width = 200 : .Height = If(t = widget_types.HS_ListBox, 200, 30)
        End With
        d.HS_Status_Ref_DeSel = ref : d.HS_Status_DeSel_KeyString = key : d.HS_Status_DeSel_KeyNum2 = num2
        ' Labels get status type 1 and all other widget types get type 3.
        d.HS_Status_Type_DeSel = If(t = widget_types.HS_Label, 1, 3)
        Return d
    End Function

    Protected Shared Function B(ByVal name As String, ByVal action As Integer, ByVal value As Integer, Optional ByVal key As String = "Music", Optional ByVal num2 As Integer = 1) As HSWidgetData
        ' A button with ref 0 whose behaviour comes only from its one active TouchAction, aimed at
        ' key and num2.
        Dim d As HSWidgetData = W(name, 0, widget_types.HS_Button)
        d.Actions_Active.Add(New TouchAction With {.Action = action, .ActValue = value, .Act_sKey = key, .Act_iKey2 = num2})
        Return d
    End Function

    ''' <summary>
    ''' Shows panel.xml's main screen with the widgets added.
    ''' </summary>
    Protected Shared Sub ShowWith(ByVal ParamArray ws() As HSWidgetData)
        ' Closing the screens and reloading the project removes widgets added by earlier tests
        ' before the new ones go in.
        Util.gStartup.CloseAllScreens()
        Util.LoadConfigFromFile(Project, False)
        For Each d As HSWidgetData In ws
            d.ScreenName = "Main"
            ' The widgets go into the main screen's data before Show_Screens, which then builds
            ' the real controls from that data.
            Util.ScreenCollection.Cast(Of ScreenForm).First(Function(f) f.ScreenData.IsMain).HSControls.Add(New HSButton(d.WidgetType) With {.Data = d})
        Next
        Util.gStartup.Show_Screens()
    End Sub

    Protected Shared Function Text(ByVal name As String) As String
        Return Widget(name).RealControl.Text
    End Function

    Protected Shared Function Items(ByVal name As String) As String()
        Return CType(Widget(name).RealControl, HSListBox).items.ToArray()
    End Function

    ''' <summary>
    ''' Taps the row of item in a list box; returns the rows it shows then.
    ''' </summary>
    Protected Shared Function Choose(ByVal name As String, ByVal item As String) As String()
        ' Scrolling to the top first lets a row's offset come from its index alone.
        Dim lb As HSListBox = CType(Widget(name).RealControl, HSListBox)
        lb.TopIndex = 0
        ' Each row is Font.Height + 8 pixels high, and the click lands 2 pixels into the row. With
        ' a 13-pixel font, index 2 gives y = 2 * 21 + 2 = 44. An item missing from the list gives
        ' IndexOf -1 and a y below zero.
        Mouse(lb, "OnMouseUp", 5, lb.items.IndexOf(item) * (lb.Font.Height + 8) + 2)
        Return lb.items.ToArray()
    End Function

    Protected Shared Sub Slide(ByVal name As String, ByVal x As Integer)
        ' A press followed by a release at the same x and y 5, as a tap on the slider.
        For Each m As String In {"OnMouseDown", "OnMouseUp"}
            Mouse(Widget(name).RealControl, m, x, 5)
        Next
    End Sub

    Private Shared Sub Mouse(ByVal c As Control, ByVal m As String, ByVal x As Integer, ByVal y As Integer)
        ' The protected mouse handlers are called through reflection with a single left-button
        ' click at x,y.
        c.GetType().GetMethod(m, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
    End Sub
End Class
