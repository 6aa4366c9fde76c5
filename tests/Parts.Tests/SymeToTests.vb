Imports SymeTo

''' <summary>
''' The Windows CE client's jobs (issue 8): start and exit as SymeTo.exe runs them, the rest with
''' its modules in this process, against the stand-in.
''' </summary>
<Collection("clients")>
Public Class SymeToTests
    Implements IClassFixture(Of SymeToTests.OwnStandIn)
    ''' <summary>
    ''' The server of this class alone, shared by its tests; its earlier output is skipped for each
    ''' test.
    ''' </summary>
    Private ReadOnly Server As StandIn

    ''' <summary>
    ''' A stand-in of this client's own: the pushes its tests make reach no other client.
    ''' </summary>
    Public Class OwnStandIn
        Inherits StandIn
    End Class

    Public Sub New(ByVal s As OwnStandIn)
        Server = s
        Server.Skip()
        ' Pump.Until runs Device_Change_Proc between its checks, so device pushes reach the
        ' screens while a test waits.
        Pump.Tick = AddressOf Util.Device_Change_Proc
        ' The in-process connection is built once: if it is already connected to this port, the
        ' rest is skipped.
        If Util.CheckServer() AndAlso Util.ServerPort = s.Port Then Exit Sub
        ' The start form's window carries the server's pushes over to this thread, as in the program.
        If Util.gStartup Is Nothing Then Dim h = New Startup().Handle
        Util.InitVars()
        ' A fresh temporary skins folder for each setup, so graphics from earlier runs are not
        ' reused.
        Util.RootPath = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "sy-skins-" & Guid.NewGuid.ToString("N"))).FullName
        Util.ServerLocation = "127.0.0.1"
        Util.ServerPort = s.Port
        Util.ClientName = "symeto-tests"
        ' Both calls return an empty string on success, which is what the setup requires.
        Assert.Equal("", NetUtil.Start_Client_Connection())
        Assert.Equal("", Util.Get_AllData_FromBravoBex())
        Util.StartingUp = False
    End Sub

    ' A copy of panel.xml with one text replaced: a project of the test's own.
    Private Shared Function Own(ByVal find As String, ByVal repl As String) As String
        Dim f = Path.Combine(Path.GetTempPath(), "sy-" & Guid.NewGuid.ToString("N") & ".xml")
        File.WriteAllText(f, File.ReadAllText(QuaveRelClient.Project).Replace(find, repl))
        Return f
    End Function

    Private Shared Sub Show(ByVal project As String)
        ' Old screens are closed first, so a project shown here replaces the earlier screens
        ' instead of adding to them.
        Util.gStartup.CloseAllScreens()
        Util.LoadConfigFromFile(project, False)
        Util.gStartup.Show_Screens()
    End Sub

    Private Shared Function W(ByVal name As String) As HSButton
        Return Util.Get_HSButton_By_Name("Main", name)
    End Function

    ' A finger's press and release at (5, y) on the control.
    Private Shared Sub Tap(ByVal c As Control, Optional ByVal y As Integer = 5)
        ' Calling the protected handlers through reflection raises the mouse events without a real
        ' pointer; y chooses a row in a list.
        For Each m In {"OnMouseDown", "OnMouseUp"}
            GetType(Control).GetMethod(m, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {New MouseEventArgs(MouseButtons.Left, 1, 5, y, 0)})
        Next
    End Sub

    ' Once a form of type T (titled title) shows, a modal dialog the next call opens, hands it to act.
    Private Shared Sub WhenShown(Of T As Form)(ByVal act As Action(Of T), Optional ByVal title As String = Nothing)
        ' WhenShown returns at once. The 200 ms timer ticks inside the modal loop of the call that
        ' follows, finds the dialog and acts on it.
        Dim tm As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler tm.Tick, Sub()
                                Dim f = Application.OpenForms.OfType(Of T).FirstOrDefault(Function(x) x.Visible AndAlso (title Is Nothing OrElse x.Text = title))
                                If f Is Nothing Then Return
                                ' Stopped before act, so a form that act leaves open is not
                                ' handled a second time.
                                tm.Stop()
                                act(f)
                            End Sub
        tm.Start()
    End Sub

    ' Starts SymeTo.exe as a user would, HOME at a new folder whose registry holds the settings.
    Private Shared Function Run(ByVal home As String, ByVal port As Integer, ByVal location As String) As Process
        ' An empty location makes the client look for the server on the LAN. The project is a copy
        ' with Light On renamed SymeTo On, so that window name identifies this client.
        Dim v As New Dictionary(Of String, String) From {{"ClientName", "panel"}, {"ServerLocation", location}, {"ServerPort", CStr(port)},
            {"ServerUser", "default"}, {"ServerPass", "default"}, {"LastProject", Own(">Light On<", ">SymeTo On<")}}
        ClientRegistry.Write(home, v)
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SymeTo.exe") & """") With {.UseShellExecute = False}
        psi.EnvironmentVariables("HOME") = home
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(psi)
    End Function

    ' Waits until a window named name shows on the display.
    Private Shared Sub Shows(ByVal name As String)
        ' Each poll runs xwininfo and matches the name in quotes, so part of a longer title does
        ' not count.
        Pump.Until(Function() Process.Start(New ProcessStartInfo("xwininfo", "-root -tree") With {.UseShellExecute = False, .RedirectStandardOutput = True}).StandardOutput.ReadToEnd.Contains("""" & name & """"))
    End Sub

    <Fact>
    Public Sub Start_FindsTheServerOnTheLan_ConnectsLoadsAndShowsTheProject()
        ' The port is chosen before any server exists, so the client starts first and waits for
        ' the address.
        Dim home = Path.Combine(Path.GetTempPath(), "sy" & Guid.NewGuid.ToString("N")), port = StandIn.FreePort()
        Dim skins = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "\Skins"
        ' The marker file is removed first, so its presence afterwards shows the client wrote it.
        File.Delete(skins & "\SkinsFolder.txt")
        Using p = Run(home, port, "")
            Try
                Shows("Waiting to obtain IP address from BravoBex...")
                ' The server starts only after the waiting splash shows. Its LAN announcement must
                ' lead the client to it, seen as the GETRSSDATA request and then the SymeTo On
                ' window.
                Using s As New StandIn(port)
                    s.WaitFor("GETRSSDATA")
                    Shows("SymeTo On")
                End Using
                Pump.Until(Function() ClientRegistry.Read(home, "ServerLocation") = "127.0.0.1")
                Assert.Equal(skins, ClientRegistry.Read(home, "RootGraphicsPath"))
                Assert.True(File.Exists(skins & "\SkinsFolder.txt"))
            Finally
                If Not p.HasExited Then p.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Exit_EndsItsOwnProcess()
        Using s As New StandIn(), p = Run(Path.Combine(Path.GetTempPath(), "sy" & Guid.NewGuid.ToString("N")), s.Port, "127.0.0.1")
            Try
                Shows("SymeTo On")
                ' The exit action is sent up to ten times, two seconds apart, until the process
                ' ends.
                For i = 1 To 10
                    s.Send("CLIENTACTION 81") ' a client still starting up drops it
                    If p.WaitForExit(2000) Then Exit For
                Next
                Assert.True(p.HasExited)
                ' The server logs DISCONNECT when the client leaves.
                s.WaitFor("DISCONNECT")
            Finally
                If Not p.HasExited Then p.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub NetConfig_ShowsTheSettings_SavesWhatIsTyped_AndReconnects()
        Dim name = "panel-" & Guid.NewGuid.ToString("N").Substring(0, 8), shownPort As String = Nothing
        ' A blank location and a closed connection: only the dialog's save can set them and
        ' reconnect.
        Util.Settings("ServerPort") = CStr(Server.Port)
        Util.Settings("ServerLocation") = ""
        NetUtil.End_Client_Connection()
        ' Queued before the call, because the config dialog opens modally inside
        ' MHandler_ClientConfig_Real and the timer fills it in and saves.
        WhenShown(Of NetConfig)(Sub(f)
                                    shownPort = f.txtPort.Text
                                    f.txtName.Text = name
                                    f.txtLocation.Text = "127.0.0.1"
                                    f.butSave.PerformClick()
                                End Sub)
        Util.MHandler_ClientConfig_Real()
        Assert.Equal(CStr(Server.Port), shownPort)
        Assert.Equal({name, "127.0.0.1"}, {Util.Settings("ClientName"), Util.Settings("ServerLocation")})
        ' The new name appears between colons in the server's output once the client reconnects
        ' under it.
        Server.WaitFor(":" & name & ":")
        Assert.True(NetUtil.Connected)
    End Sub

    <Fact>
    Public Sub MainScreen_ButtonSendsItsControl_AndThePushUpdatesTheLabel()
        Show(QuaveRelClient.Project)
        Tap(W("LightOn").RealControl)
        ' The tap sends the control request; the label turns On only after the server's push comes
        ' back through Pump.
        Server.WaitFor("DEVICECONTROL 12|1|On|100")
        Pump.Until(Function() W("LightStatus").RealControl.Text = "On")
        Tap(W("LightOff").RealControl)
        Pump.Until(Function() W("LightStatus").RealControl.Text = "Off")
        ' An action that fails (a row index that is no number) is reported, and the buttons still work.
        W("LightOn").Data.Actions_Active.Add(New TouchAction With {.Action = util2.Actions.Control_Set_RSS_Index, .ActControlID = W("LightStatus").Data.ID, .ActString = "x"})
        ' Exactly one message box is expected for the added failing action, and the next taps
        ' still switch the label.
        Assert.Equal(1, Boxes(Sub() Tap(W("LightOn").RealControl)))
        Pump.Until(Function() W("LightStatus").RealControl.Text = "On")
        Tap(W("LightOff").RealControl)
        Pump.Until(Function() W("LightStatus").RealControl.Text = "Off")
    End Sub

    <Fact>
    Public Sub ServerPushes_BroadcastAndCallerIdShowAsNotifications()
        ' The notification is found by type, visibility and title; its first control holds the
        ' text shown.
        Dim note = Function() Application.OpenForms.OfType(Of FrmMessage4).FirstOrDefault(Function(f) f.Visible AndAlso f.Text = "QuaveRel Notification")
        Server.Send("BROADCAST 20 Dinner is <b>ready</b>")
        ' The <b> markup does not appear in the shown text.
        Pump.Until(Function() If(note()?.Controls(0).Text, "") = "Dinner is ready")
        Server.Send("CALLERIDINFO 5551234|Ada Voss|Ada|Voss|Harbour Ltd|2")
        ' Caller ID fields arrive separated by '|'; the company name must be shown.
        Pump.Until(Function() If(note()?.Controls(0).Text, "").Contains("Harbour Ltd"))
    End Sub

    <Fact>
    Public Sub OpenProject_ShowsTheChosenFileInPlaceOfTheOldScreens_AndCancelKeepsThem()
        Show(QuaveRelClient.Project)
        ' The file dialog's Open loads the LastProject copy, whose Light On reads Lamp On.
        Util.Settings("LastProject") = Own(">Light On<", ">Lamp On<")
        ' The texts of every control on the visible screens, read again each time it is called.
        Dim shown = Function() Util.ScreenCollectionReal.Cast(Of ScreenFormReal).Where(Function(f) f.Visible).SelectMany(Function(f) f.Controls.Cast(Of Control)).Select(Function(c) c.Text).ToList
        ' Cancel in the file dialog, then on the form: the old screens come back.
        WhenShown(Of OpenXML)(Sub(f)
                                  ' OpenButton blocks in the modal file dialog titled Open until
                                  ' the second queued handler presses its Cancel; butCancel then
                                  ' closes OpenXML.
                                  f.OpenButton.PerformClick()
                                  f.butCancel.PerformClick()
                              End Sub)
        WhenShown(Of Form)(Sub(f) f.Controls.OfType(Of Button).First(Function(b) b.Text = "Cancel").PerformClick(), "Open")
        Util.MHandler_ShowOpen_Real()
        Assert.Contains("Light On", shown())
        WhenShown(Of OpenXML)(Sub(f) f.OpenButton.PerformClick())
        WhenShown(Of Form)(Sub(f) f.Controls.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick(), "Open")
        Util.MHandler_ShowOpen_Real()
        Assert.Contains("Lamp On", shown())
        Assert.DoesNotContain("Light On", shown())
    End Sub

    <Fact>
    Public Sub Reload_EmptiesTheCache_NumbersBesideAnEarlyScreen_AndADeviceScreenRebindsItsGroupMembers()
        Dim cache = Directory.CreateDirectory(Path.Combine(Util.RootPath, "cache")).FullName
        File.WriteAllText(Path.Combine(cache, "on.png"), "")
        ' With True the folder's files go but the folder stays, as GetFiles still reads it.
        Assert.True(Util.gStartup.RecursiveDelete(cache, True))
        Assert.Empty(Directory.GetFiles(cache))
        Show(QuaveRelClient.Project)
        ' A screen numbered in the first second after midnight.
        Dim main = Util.ScreenCollection.Cast(Of ScreenForm).First(Function(s) s.ScreenData.IsMain)
        main.ScreenData.ID = 0.5
        ' Run on another thread with a five-second limit, so an ID search that never returns fails
        ' the test instead of hanging it.
        Assert.True(Tasks.Task.Run(Function() Util.Get_New_ButtonID()).Wait(5000))
        Assert.Null(Util.BuildSpecialScreen("", "No Such Screen"))
        ' Once Main lists Light as a device type, K12 picks it, and the FanGroup's first member is
        ' bound to device 12.
        main.ScreenData.Device_Types = "Light"
        Assert.Same(main, Util.BuildSpecialScreen("K12", ""))
        Assert.Equal(12, CType(W("FanGroup").Data.wp_Group.WidgetCollection(0), HSButton).Data.HS_Status_Ref_DeSel)
    End Sub

    <Fact>
    Public Sub EventList_AsksBeforeItRunsTheEvent()
        Show(Own("<HS_Status_Ref_DeSel>-600<", "<HS_Status_Ref_DeSel>-601<"))
        Dim list = CType(W("Devices").RealControl, HSListBox)
        ' Rows are Font.Height + 8 pixels tall and the tap lands 4 pixels into a row: with a
        ' 13-pixel font, row 2 is tapped at y = 2 * 21 + 4 = 46.
        Dim row = Function(item As String) list.items.IndexOf(item) * (list.Font.Height + 8) + 4
        Tap(list, row("Scenes"))
        Pump.Until(Function() list.items.Contains("Movie Time"))
        ' n counts earlier triggers, so only those from this test are checked.
        Dim n = Server.Count("TRIGGEREVENT 3|Movie Time")
        ' Button2 answers the first ask and Button1 the second; only the second sends an event, so
        ' the count rises by exactly one.
        WhenShown(Of FrmAsk)(Sub(f) f.Button2.PerformClick())
        Tap(list, row("Movie Time"))
        WhenShown(Of FrmAsk)(Sub(f) f.Button1.PerformClick())
        Tap(list, row("Movie Time"))
        Pump.Until(Function() Server.Count("TRIGGEREVENT 3|Movie Time") > n)
        Assert.Equal(n + 1, Server.Count("TRIGGEREVENT 3|Movie Time"))
    End Sub
End Class
