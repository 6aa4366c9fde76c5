Imports QuaveRel

''' <summary>
''' The client's widgets (issue 6) in the desktop client against the stand-in: panel.xml's screens
''' shown, then tapped, slid and chosen from.
''' </summary>
<Collection("clients")>
Public Class WidgetTests
    ''' <summary>
    ''' Shared with the other tests of the "clients" collection; WaitFor blocks until this server
    ''' has logged a given command line from the client.
    ''' </summary>
    Private ReadOnly Server As StandIn

    Public Sub New(ByVal s As StandIn)
        Server = s
        Connect(Server)
        ' The frame's picture, a skin file in the root folder.
        Using b As New Bitmap(4, 4)
            b.Save(Path.Combine(Util.RootPath, "wall.png"), Imaging.ImageFormat.Png)
        End Using
        ' ShowPanel runs only after wall.png has been written, so the frame's background image can
        ' be read when the panel loads.
        ShowPanel()
    End Sub

    ''' <summary>
    ''' Returns the WinForms control behind a widget, looking on the "Main" screen unless another
    ''' screen is named.
    ''' </summary>
    Private Shared Function C(ByVal name As String, Optional ByVal screenName As String = "Main") As Control
        Return Widget(name, screenName).RealControl
    End Function

    ''' <summary>
    ''' Devices are keyed by "K" and their reference, so Dev(12) reads entry "K12"; CType fails if
    ''' that entry is not a DeviceInfo.
    ''' </summary>
    Private Shared Function Dev(ByVal ref As Integer) As DeviceInfo
        Return CType(Util.HSDevices("K" & ref), DeviceInfo)
    End Function

    ''' <summary>
    ''' Checks the widget's control is where its data puts it, on its screen or group panel, and
    ''' shown; then the same for a group's members.
    ''' </summary>
    Private Shared Sub AssertPlaced(ByVal b As HSButton, ByVal parent As Control)
        ' A single-line text box and a drop list take their font's height.
        Dim wp As WidgetProps = CType(b.Data.wp, WidgetProps), c As Control = b.RealControl
        ' Every other control must match all four sides from its data; for a text box or drop list
        ' only the height is taken from the control itself.
        Assert.Equal(New Rectangle(wp.Left, wp.Top, wp.Width, If(TypeOf c Is TextBox Or TypeOf c Is ComboBox, c.Height, wp.Height)), c.Bounds)
        ' Assert.Same requires the very panel, so a group member must sit directly inside its
        ' group's control, not merely somewhere on the screen.
        Assert.Same(parent, c.Parent)
        Assert.True(c.Visible, b.Data.MyName)
        If b.Data.WidgetType = widget_types.WidgetGroup Then
            ' Each member is checked against the group's own control, and a nested group recurses
            ' again.
            For Each m As HSButton In b.Data.wp_Group.WidgetCollection
                AssertPlaced(m, b.RealControl)
            Next
        End If
    End Sub

    <Fact>
    Public Sub LoadedScreen_ShowsEveryWidgetType_AtItsPlace_WithItsLookAndStatus()
        Dim main As ScreenFormReal = Screen("Main")
        Dim types As New HashSet(Of widget_types)
        ' Only top-level widgets are walked here; group members are checked through AssertPlaced,
        ' but their types are never added to the set.
        For Each b As HSButton In main.HSControls
            AssertPlaced(b, main)
            types.Add(b.Data.WidgetType)
        Next
        Assert.Equal(10, types.Count)
        ' Colours are compared as ARGB values because Color equality also compares whether the
        ' colour is named.
        Assert.Equal(Color.SteelBlue.ToArgb, main.BackColor.ToArgb)
        ' Text and colours.
        Assert.Equal("Light On", C("LightOn").Text)
        Assert.Equal(Color.Gray.ToArgb, C("LightOn").BackColor.ToArgb)
        Assert.Equal(Color.Silver.ToArgb, C("LightStatus").BackColor.ToArgb)
        Assert.Equal(Color.LightSteelBlue.ToArgb, C("FanFrame").BackColor.ToArgb)
        Assert.NotNull(C("FanFrame").BackgroundImage)
        Assert.Equal(Color.Khaki.ToArgb, C("FanGroup").BackColor.ToArgb)
        ' Status from devices, as text, image and value.
        Assert.Equal(Dev(12).Status.Status, C("LightStatus").Text)
        Dim pic As Bitmap = CType(NetUtil.LoadImage(Util.GF(Dev(12).Status.ImageFile)), Bitmap)
        ' Bitmaps compare by reference, so one pixel of the file's image is compared with one
        ' pixel of the shown image.
        Assert.Equal(pic.GetPixel(4, 4), CType(CType(C("LightImage"), HSImage).Image, Bitmap).GetPixel(32, 32))
        Assert.Equal(Dev(13).Value, CType(C("DimLevel"), HSProgressBar).Value)
        ' The progress bar and the slider both show device 13's value.
        Assert.Equal(Dev(13).Value, CType(C("Dimmer"), HSTrackBar).Value)
        Assert.Equal(Dev(14).Status.Status, C("FanFrame").Text)
        Assert.Equal(Dev(14).Status.Status, C("FanStatus").Text)
        Dim fan As ComboBox = CType(C("FanSpeed"), ComboBox)
        Assert.Equal({"Off", "Low", "Medium", "High"}, fan.Items.Cast(Of String))
        Assert.Equal(Dev(14).Status.Status, fan.SelectedItem)
        Assert.Equal(Dev(15).Status.Status, C("DoorText").Text)
        Assert.Equal({"All Locations", "First Floor", "Second Floor"}, CType(C("Devices"), HSListBox).items)
        ' ... from the thermostat, the music player and RSS.
        Assert.Equal("70", C("Temp").Text)
        Assert.Equal(Util.GetMusicInfo("Music", 1).b03_Track_Stream_Title, C("Track").Text)
        Assert.Equal("Sunny, 21 C", C("Weather").Text)
    End Sub

    <Fact>
    Public Sub ChoiceAndGroupMemberTap_SetTheirDevices_AndTheWidgetsFollow()
        ' Index 2 is "Medium" in the list checked above, which sends level 66 to device 14.
        CType(C("FanSpeed"), ComboBox).SelectedIndex = 2
        Server.WaitFor("DEVICECONTROL 14|2||66|")
        ' The label is polled while messages are pumped, as the new status reaches the widgets
        ' after the command goes out.
        Pump.Until(Function() C("FanStatus").Text = "Medium")
        ' FanHigh is a group member; its tap sends level 100, and the label, frame and drop list
        ' must all follow.
        Tap("FanHigh")
        Server.WaitFor("DEVICECONTROL 14|2||100|")
        Pump.Until(Function() C("FanStatus").Text = "High" AndAlso C("FanFrame").Text = "High" AndAlso CStr(CType(C("FanSpeed"), ComboBox).SelectedItem) = "High")
    End Sub

    <Fact>
    Public Sub ScreenButtons_ChangeScreenAndBack_AndALockedScreenTakesOnlyItsPasscode()
        Tap("GoSecond")
        Assert.True(Screen("Second").Visible)
        Assert.False(Screen("Main").Visible)
        Tap("GoMain", "Second")
        Assert.True(Screen("Main").Visible)
        Assert.False(Screen("Second").Visible)
        ' The passcode screen opens as a dialog; the keys type into its text box, OK closes it.
        For Each keys As String() In {({"Key1", "OK"}), ({"Key1", "Key2", "OK"})}
            ' Tap("GoLocked") returns only when the dialog closes, so the keys are tapped from a
            ' timer whose ticks run inside the dialog's message loop.
            Dim t As New Windows.Forms.Timer With {.Interval = 50}
            AddHandler t.Tick, Sub()
                                   If Not Screen("Passcode").Visible Then Exit Sub
                                   ' The timer stops before tapping, so each run enters its keys
                                   ' once.
                                   t.Stop()
                                   For Each k As String In keys
                                       Tap(k, "Passcode")
                                   Next
                               End Sub
            t.Start()
            Tap("GoLocked")
            Assert.False(Screen("Passcode").Visible)
            Assert.Equal(keys.Length = 3, Screen("Locked").Visible)
            Assert.Equal(keys.Length = 2, Screen("Main").Visible)
            ' The closed prompt leaves the screens open to taps.
            Assert.True(Screen("Main").Enabled)
        Next
        ' Going back from Locked must leave Main's buttons working; LightOff then sends Off at
        ' level 0 to device 12.
        Tap("LockedBack", "Locked")
        Assert.True(Screen("Main").Visible)
        Assert.True(C("LightOff").Enabled)
        Tap("LightOff")
        Server.WaitFor("DEVICECONTROL 12|1|Off|0|")
    End Sub

    <Fact>
    Public Sub HideAndDisableButtons_ActOnOtherWidgets()
        ' An action that fails (a row index that is no number) is reported, and the buttons still work.
        Widget("Hide").Data.Actions_Active.Add(New TouchAction With {.Action = util2.Actions.Control_Set_RSS_Index, .ActControlID = Widget("LightStatus").Data.ID, .ActString = "x"})
        ' Boxes counts the message boxes raised during the tap: exactly one, for the failed
        ' action, while Hide's other actions still take effect.
        Assert.Equal(1, Boxes(Sub() Tap("Hide")))
        Assert.False(C("FanGroup").Visible)
        Assert.False(C("FanStatus").Visible)
        Assert.False(C("FanSpeed").Enabled)
        ' Unhide must undo all three: both widgets shown and the drop list enabled again.
        Tap("Unhide")
        Assert.True(C("FanGroup").Visible)
        Assert.True(C("FanStatus").Visible)
        Assert.True(C("FanSpeed").Enabled)
    End Sub

    <Fact>
    Public Sub TextButtons_AppendAndClear_AndAScriptIsHandedTheTextAndTheChoice()
        Tap("Append")
        Tap("Append")
        Assert.Equal("hihi", C("Note").Text)
        Tap("Clear")
        Assert.Equal("", C("Note").Text)
        ' After Clear, one more Append leaves "hi" as the text handed to the script.
        Tap("Append")
        Dim fan As ComboBox = CType(C("FanSpeed"), ComboBox)
        Tap("Script")
        ' The stand-in logs the separators (Chr(4) between parameters, Chr(7) before a choice's value) as "~".
        Server.WaitFor("RUNSCRIPT house_status.vb|Echo|hi~" & CStr(fan.SelectedItem) & "~" & Dev(14).Value & " ->")
    End Sub

    <Fact>
    Public Sub TextTokens_EachTakeTheirOwnPlace_AndTheSliderKeepsItsRange()
        Dim dimmer As HSTrackBar = CType(C("Dimmer"), HSTrackBar)
        ' An [$ELEMENT=screen->widget] token becomes that widget's text, or a slider's value.
        Assert.Equal(C("LightStatus").Text & " " & dimmer.Value, util2.ReplacementVars("[$ELEMENT=Main->LightStatus] [$ELEMENT=Main->Dimmer]"))
        ' A bare [$TIME] uses "hh:mm tt", [$TIME=format] uses its own format, and [$DATE] uses
        ' "MMMM d yyyy".
        Assert.Equal(Format(util2.HostTime, "hh:mm tt") & " " & Format(util2.HostTime, "HH:mm") & " " & Format(util2.HostTime, "MMMM d yyyy"),
                     util2.ReplacementVars("[$TIME] [$TIME=HH:mm] [$DATE]"))
        ' The value is zeroed first, so lowering Maximum to 40 cannot move it; the minimum must
        ' stay 0.
        dimmer.Value = 0
        dimmer.Maximum = 40
        Assert.Equal(0, dimmer.Minimum)
        dimmer.Value = 30
        ' A maximum below the current value pulls it down: 30 becomes 20.
        dimmer.Maximum = 20
        Assert.Equal(20, dimmer.Value)
    End Sub

    <Fact>
    Public Sub ThermostatButton_LowersTheCoolSetPoint_AndItsLabelFollows()
        Tap("GoSecond")
        ' The cool set point is read from sensor K0 of thermostat HVAC_0, the same value the
        ' Second screen's label must show.
        Dim cool As Double = CType(CType(Util.HSThermostats("HVAC_0"), Thermostat).Sensors("K0"), ThermSensor).Current_CoolSet
        Assert.Equal(cool.ToString, C("CoolSet", "Second").Text)
        Tap("CoolDown", "Second")
        ' The command carries a step of -1 and the new set point, so a cool set point of 75
        ' expects a line ending "|-1|74".
        Server.WaitFor("THERMOSTATCOMMAND HVAC|0|0|-1|" & (cool - 1))
        Pump.Until(Function() C("CoolSet", "Second").Text = (cool - 1).ToString)
    End Sub
End Class
