Imports QuaveRel

''' <summary>
''' The client's connection layer (issue 4), through the desktop client against the stand-in.
''' </summary>
<Collection("clients")>
Public Class ConnectionTests
    Inherits ClientTestBase

    ''' <summary>
    ''' The collection fixture gives every test the same StandIn, and the base constructor connects
    ''' the client to it before each test body runs.
    ''' </summary>
    Public Sub New(ByVal s As StandIn)
        MyBase.New(s)
    End Sub

    <Fact>
    Public Sub Start_LoadsDevicesEventsThermostatsAndMusic()
        ' The connection made in the constructor fills all of these lookups, with no screen shown:
        ' devices and events by key, locations, thermostat sensors, and music players by name and
        ' number.
        Dim dv As DeviceInfo = CType(Util.HSDevices("K12"), DeviceInfo)
        Assert.Equal("Kitchen Light", dv.Name)
        Assert.Equal({"On", "Off"}, dv.Control.Select(Function(c) c.Label))
        Assert.Equal("All Lights Off", CType(Util.HSEvents("K1"), EventInfo).Name)
        Assert.Equal({"First Floor", "Second Floor"}, Util.Location2List.Keys.Cast(Of String))
        Assert.Equal(73.0, CType(CType(Util.HSThermostats("HVAC_0"), Thermostat).Sensors("K1"), ThermSensor).Current_Temp)
        Assert.Equal("Living Room Player", Util.GetMusicInfo("Music", 1).a0_MusicName)
    End Sub

    <Fact>
    Public Sub DeviceButton_SendsItsControl_AndThePushUpdatesTheBoundLabel()
        ' The button only sends its control. The label changes when the server's push comes back,
        ' so the test waits for the push instead of reading the label at once.
        ShowPanel()
        Tap("LightOn")
        Server.WaitFor("DEVICECONTROL 12|1|On|100")
        Pump.Until(Function() Widget("LightStatus").RealControl.Text = "On")
        Tap("LightOff")
        Pump.Until(Function() Widget("LightStatus").RealControl.Text = "Off")
    End Sub

    <Fact>
    Public Sub SliderAndList_SendTheirControls_AndThePushUpdatesEveryWidgetOnTheDevice()
        ShowPanel()
        ' A press and release at x 210 on the dimmer must reach the server as level 70, the value
        ' the progress bar then shows.
        Slide("Dimmer", 210)
        Server.WaitFor("DEVICECONTROL 13|1|dimab|70|")
        Pump.Until(Function() CType(Widget("DimLevel").RealControl, HSProgressBar).Value = 70)
        ' The list drills down through location, room, device and then control. The last choice
        ' sends On, and both the status label and the image widget bound to the device must follow
        ' it.
        For Each item As String In {"First Floor", "Kitchen", "Kitchen Light", "On"}
            Choose("Devices", item)
        Next
        Pump.Until(Function() Text("LightStatus") = "On" And Shows("on.png"))
        Choose("Devices", "Off")
        Pump.Until(Function() Text("LightStatus") = "Off" And Shows("off.png"))
    End Sub

    <Fact>
    Public Sub EventAndScriptButtons_RunOnTheServer()
        ' Action 58 with a script file and procedure. Its parameter control is filled in only
        ' after ShowWith, because Widget finds Note only on a shown screen.
        Dim script As HSWidgetData = B("EchoScript", 58, 0)
        script.Actions_Active(0).ActString = "house_status.vb"
        script.Actions_Active(0).ActScriptProc = "Echo"
        ShowWith(script)
        script.Actions_Active(0).ActScriptParmControls(0) = Widget("Note").Data.ID
        ' Turning the light on first gives the event a visible change to make when it turns the
        ' lights off.
        Tap("LightOn")
        Pump.Until(Function() Text("LightStatus") = "On")
        Tap("Event")
        Server.WaitFor("TRIGGEREVENT 1|All Lights Off -> OK")
        Pump.Until(Function() Text("LightStatus") = "Off")
        Widget("Note").RealControl.Text = "hi"
        Tap("EchoScript")
        Server.WaitFor("RUNSCRIPT house_status.vb|Echo|hi -> You said: hi")
    End Sub

    <Fact>
    Public Sub BroadcastAndCallerID_ShowTheirMessage()
        ' Only the text after the number must appear in the message form's label.
        Server.Send("BROADCAST 20 Dinner is ready")
        Pump.Until(Function() Message() = "Dinner is ready")
        ' The caller-ID fields are separated by |. The message must carry at least the number and
        ' the full name.
        Server.Send("CALLERIDINFO 555-0100|Ann Lee|Ann|Lee|Acme|2")
        Pump.Until(Function() Message().Contains("555-0100") And Message().Contains("Ann Lee"))
        Assert.True(Util.gStartup.messageForm.Visible)
    End Sub

    <Fact>
    Public Sub ClientAction_RunsTheAction()
        ShowPanel()
        ' Action 60 names the screen to open. The test waits until that screen exists and is
        ' visible.
        Server.Send("CLIENTACTION 60|Second||")
        Pump.Until(Function() Screen("Second") IsNot Nothing AndAlso Screen("Second").Visible)
    End Sub

    <Fact>
    Public Sub LoadConfig_ReloadsTheNamedProjectFromTheProgramFolder()
        ' LOADCONFIG names a file in the program folder, so the project is copied there under that
        ' name first.
        File.Copy(Project, Path.Combine(Path.GetDirectoryName(GetType(Startup).Assembly.Location), "reload.xml"), True)
        ' The reload empties the cache, a folder of files alone, then one with a subfolder.
        For Each cached In {Path.Combine(Util.RootPath, "cache", "old.png"), Path.Combine(Util.RootPath, "cache", "sub", "old.png")}
            Directory.CreateDirectory(Path.GetDirectoryName(cached))
            File.WriteAllText(cached, "")
            ' Each pass seeds the cache in a different shape, then reloads. Both the seeded file
            ' and any subfolder must be gone afterwards.
            Dim old As ScreenFormReal = ShowPanel()
            Server.Send("LOADCONFIG reload.xml")
            ' The new Main must be a different instance from the one shown before, which proves
            ' the screens were rebuilt from the reloaded file.
            Pump.Until(Function() Screen("Main") IsNot Nothing AndAlso Screen("Main") IsNot old AndAlso Screen("Main").Visible)
            Util.gStartup.tmrConnect.Enabled = False
            Assert.False(File.Exists(cached) Or Directory.Exists(Path.Combine(Util.RootPath, "cache", "sub")))
        Next
    End Sub

    <Fact>
    Public Sub SendFile_WritesAndCommitsTheFile()
        ' 13000 bytes whose values vary from byte to byte, so a dropped or reordered piece shows
        ' up in the final comparison.
        Dim data As Byte() = Enumerable.Range(0, 13000).Select(Function(i) CByte(i Mod 251)).ToArray()
        Dim src As String = Path.Combine(Util.RootPath, "src.bin"), dest As String = Path.Combine(Util.RootPath, "sub", "got.bin")
        File.WriteAllBytes(src, data)
        Server.Send("SENDFILE " & src & " \sub\got.bin")
        ' The file counts as committed only once dest exists and its .temp companion is gone.
        Pump.Until(Function() File.Exists(dest) AndAlso Not File.Exists(dest & ".temp"))
        Assert.Equal(data, File.ReadAllBytes(dest))
        ' A file stops the client's commands until the LOADCONFIG that follows it.
        NetUtil.DisableMainTimer = False
    End Sub

    <Fact>
    Public Sub TimeChange_DrivesTheTimeLabel()
        ShowPanel()
        Util.gStartup.tmrDeviceChange.Enabled = True
        ' The Clock label changes only while the device-change timer runs, so the timer is on just
        ' for this test.
        Server.Send("TIMECHANGE 2031-05-06 07:08:09")
        Pump.Until(Function() Text("Clock").Contains("07:08"))
        Util.gStartup.tmrDeviceChange.Enabled = False
    End Sub

    <Fact>
    Public Sub PlayWav_GoesToTheSoundPlayer()
        Dim wav As String = Path.Combine(Util.RootPath, "chime.wav")
        ' A short fixed byte array. PLAYWAV copies it to speakwav.wav for the player, and the byte
        ' comparison below proves the copy.
        File.WriteAllBytes(wav, {82, 73, 70, 70, 4, 0, 0, 0, 87, 65, 86, 69})
        Server.Send("PLAYWAV " & wav)
        Pump.Until(Function() Util.MP IsNot Nothing AndAlso Util.MP.SoundLocation.EndsWith("speakwav.wav"))
        Assert.Equal(File.ReadAllBytes(wav), File.ReadAllBytes(Util.MP.SoundLocation))
    End Sub

    <Fact>
    Public Sub Close_EndsTheConnection_AndTheTickReconnects()
        ShowPanel()
        Server.Send("CLOSE")
        Pump.Until(Function() Not NetUtil.Connected)
        ' The private tick handler is called directly through reflection instead of waiting for
        ' the timer. The timer is then turned off so it cannot fire during later tests.
        GetType(Startup).GetMethod("tmrConnect_Elapse", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Util.gStartup, {Nothing, EventArgs.Empty})
        Util.gStartup.tmrConnect.Enabled = False
        Assert.True(Util.CheckServer())
        ' A tap that changes the label proves that commands flow again over the new connection.
        Tap("LightOn")
        Pump.Until(Function() Text("LightStatus") = "On")
    End Sub

    <Fact>
    Public Sub Discovery_FindsTheServerByItsNotify()
        ' A second StandIn started while UPNP listens announces itself. Its address is picked up
        ' as the server's, and Using disposes it afterwards.
        Dim u As New UPNP
        u.StartListening()
        Using second As New StandIn()
            Pump.Until(Function() u.BravoBexIP = "127.0.0.1")
        End Using
        u.StopListening()
    End Sub

    ' Whether the light's image widget shows the stand-in's 8 x 8 picture (drawn centred).
    Private Function Shows(ByVal file As String) As Boolean
        ' The centre pixel of the 8 x 8 source is compared with the widget image's pixel at 32,32.
        ' An image that is not a Bitmap makes TryCast give Nothing, and the function returns
        ' False.
        Dim img As Bitmap = TryCast(CType(Widget("LightImage").RealControl, HSImage).Image, Bitmap)
        Using f As New Bitmap(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "files", file))
            Return img IsNot Nothing AndAlso img.GetPixel(32, 32) = f.GetPixel(4, 4)
        End Using
    End Function

    Private Function Message() As String
        ' Returns an empty string before any message form exists, so Pump.Until conditions can be
        ' checked early. Otherwise it returns the text of the form's first Label.
        If Util.gStartup.messageForm Is Nothing Then Return ""
        Return Util.gStartup.messageForm.Controls.OfType(Of Label).First.Text
    End Function
End Class
