''' <summary>
''' QuaveRel.exe started as the README starts it (mono, MONO_IOMAP=all, HOME holding its
''' settings) on an X display of the tests' own, against the stand-in: the windows it shows
''' (xwininfo), the settings and files it writes, what the server is asked. Clicks go through
''' xdotool where a click is the only way.
''' </summary>
<Collection("clients")>
Public Class QuaveRelTests
    Implements IClassFixture(Of XDisplay), IDisposable

    ''' <summary>
    ''' The constructor skips the server's earlier output, so WaitFor here only matches requests
    ''' made after this test began.
    ''' </summary>
    Private ReadOnly Server As StandIn
    Private ReadOnly X As XDisplay
    ''' <summary>
    ''' Every client that Start launched, so Dispose can end those still running.
    ''' </summary>
    Private ReadOnly Started As New List(Of Process)
    ''' <summary>
    ''' A random client name for each instance; tests find it between colons in the server's output
    ''' to know that their own client connected.
    ''' </summary>
    Private ReadOnly Name As String = "qr" & Guid.NewGuid.ToString("N").Substring(0, 8)
    ''' <summary>
    ''' HOME for every started client, holding its settings and copied projects; Dispose deletes it.
    ''' </summary>
    Private ReadOnly Home As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Name)).FullName

    Public Sub New(ByVal s As StandIn, ByVal x As XDisplay)
        Server = s
        Server.Skip()
        Me.X = x
    End Sub

    ''' <summary>
    ''' Writes a set-up client's settings, changed by name=value pairs (an empty value drops one).
    ''' </summary>
    Private Sub Seed(ByVal ParamArray changes() As String)
        ' These are the settings of a client already set up for this server's port. A pair such as
        ' "ServerUser=" stores an empty value, and empty values are not written, so the client
        ' finds that setting missing.
        Dim s As New Dictionary(Of String, String) From {{"ServerLocation", "127.0.0.1"}, {"ServerPort", Server.Port.ToString},
            {"ClientName", Name}, {"ServerUser", "u"}, {"ServerPass", "p"}, {"ExitWarn", "True"}}
        For Each c In changes
            ' The key is the text before the first '=' and the value is everything after it, so a
            ' value may itself contain '='.
            s(c.Split("="c)(0)) = c.Substring(c.IndexOf("="c) + 1)
        Next
        ClientRegistry.Write(Home, s.Where(Function(e) e.Value <> ""))
    End Sub

    Private Function Setting(ByVal key As String) As String
        Return ClientRegistry.Read(Home, key)
    End Function

    Private Function CopyPanel() As String
        File.Copy(Project, Path.Combine(Home, "p.xml"), True)
        Return Path.Combine(Home, "p.xml")
    End Function

    Private Function Start(Optional ByVal args As String = "") As Process
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "QuaveRel.exe") & """ " & args) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' Settings are read under HOME, MONO_IOMAP=all lets Windows-style paths resolve regardless
        ' of case and slash direction, and DISPLAY sends the windows to the Xvfb display.
        psi.EnvironmentVariables("HOME") = Home
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("DISPLAY") = X.Name
        Dim p = Process.Start(psi)
        ' Both output streams are drained, so the client never blocks on a full pipe.
        p.BeginOutputReadLine()
        p.BeginErrorReadLine()
        Started.Add(p)
        Return p
    End Function

    Private Function Run(ByVal exe As String, ByVal args As String) As String
        Dim psi As New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("DISPLAY") = X.Name
        Using p = Process.Start(psi)
            Return p.StandardOutput.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' The first (topmost) window named name after the window named inside, shown on screen unless
    ''' mapped is False: its place on screen.
    ''' </summary>
    Private Function Win(ByVal name As String, Optional ByVal inside As String = "", Optional ByVal mapped As Boolean = True) As Rectangle?
        ' The search starts at the inside window's line, so the first match after that window is
        ' taken.
        Dim t = Run("xwininfo", "-root -tree")
        Dim i = If(inside = "", 0, t.IndexOf("""" & inside & """:"))
        If i < 0 Then Return Nothing
        ' For a line like 0x400012 "OK": ("a" "b")  75x23+10+20  +310+220, the groups give width
        ' 75, height 23 and the absolute place 310,220; \S* skips the relative +10+20.
        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(t.Substring(i), "(0x\w+) """ & Text.RegularExpressions.Regex.Escape(name) & """: \(.*?\)\s+(\d+)x(\d+)\S*\s+\+(-?\d+)\+(-?\d+)")
            ' Unless unmapped windows are accepted, each candidate costs a second xwininfo call to
            ' check whether it is viewable.
            If Not mapped OrElse Run("xwininfo", "-id " & m.Groups(1).Value).Contains("IsViewable") Then
                Return New Rectangle(CInt(m.Groups(4).Value), CInt(m.Groups(5).Value), CInt(m.Groups(2).Value), CInt(m.Groups(3).Value))
            End If
        Next
        Return Nothing
    End Function

    Private Function WaitWin(ByVal name As String, Optional ByVal inside As String = "", Optional ByVal mapped As Boolean = True) As Rectangle
        Dim r, last As Rectangle?
        ' A new window is 1x1 at 0,0 until it is placed: wait until it stays where it is.
        Wait(Function()
                 last = r
                 r = Win(name, inside, mapped)
                 ' Two equal readings 200 ms apart, each wider than one pixel, count as placed.
                 Return r.HasValue AndAlso r.Value.Width > 1 AndAlso r.Equals(last)
             End Function)
        Return r.Value
    End Function

    Private Sub Click(ByVal r As Rectangle, Optional ByVal dx As Integer = -1, Optional ByVal dy As Integer = 5, Optional ByVal how As String = "sleep 0.3 click 1")
        ' A negative dx clicks the horizontal middle; dy counts down from the top edge, and how is
        ' passed to xdotool after the move.
        Run("xdotool", $"mousemove {r.X + If(dx < 0, r.Width \ 2, dx)} {r.Y + dy} {how}")
    End Sub

    Private Shared Sub Wait(ByVal cond As Func(Of Boolean), Optional ByVal secs As Integer = 30)
        Dim t0 = Now
        Do Until cond()
            ' Polling stops with a TimeoutException after secs seconds, so a window that never
            ' appears fails the test instead of hanging it.
            If (Now - t0).TotalSeconds > secs Then Throw New TimeoutException("condition not met")
            Thread.Sleep(200)
        Loop
    End Sub

    Private Sub Ended(ByVal p As Process)
        Assert.True(p.WaitForExit(15000), "the client did not end")
    End Sub

    <Fact>
    Public Sub Start_ShowsSplashThenMainScreenWithServerData_AsTheFlagsSay()
        ' A "-h" inside the project's path is no flag, and a flag may follow the path.
        Dim proj = Path.Combine(Directory.CreateDirectory(Path.Combine(Home, "my-home")).FullName, "p.xml")
        File.Copy(Project, proj)
        ' nohost and a missing project are both overridden on the command line, so reaching the
        ' server and showing the copied project proves that -a and -p took effect.
        Seed("ServerLocation=nohost", "LastProject=/none.xml")
        Start("-t -a 127.0.0.1 -p " & proj & " -n")
        ' mapped:=False accepts the splash whether or not it is already shown.
        WaitWin("QuaveRel Starting...", mapped:=False)
        Server.WaitFor(":" & Name & ":")
        WaitWin("70", "Main")
        Wait(Function() Not Win("QuaveRel Starting...").HasValue)
        Dim hints = Run("xprop", "-name Main _MOTIF_WM_HINTS _NET_WM_STATE")
        Assert.Matches("_MOTIF_WM_HINTS\S* = \w+, \w+, 0x[1-9a-f]", hints)
        Assert.Contains("_NET_WM_STATE_SKIP_TASKBAR", hints)
        ' Polled until the client has stored the -p path as LastProject.
        Wait(Function() Setting("LastProject") = proj)
    End Sub

    <Fact>
    Public Sub HelpAndSingleInstanceFlags_EndTheStart()
        Seed()
        ' -h ends the start once its message box is confirmed, yet the -p given with it is still
        ' saved.
        Dim help = Start("-h -p /tmp/h.xml")
        Click(WaitWin("OK", "QuaveRel"))
        Ended(help)
        Assert.Equal("/tmp/h.xml", Setting("LastProject"))
        Seed("LastProject=" & CopyPanel())
        Dim first = Start()
        WaitWin("Main")
        ' With one client up, a start with -s ends by itself while the first client keeps running.
        Ended(Start("-s"))
        Assert.False(first.HasExited)
    End Sub

    <Fact>
    Public Sub MissingSettings_AreAskedFor_RootPathInOptions_ServerLoginInConnection()
        File.WriteAllText(Path.Combine(Home, "file"), "")
        ' A plain file named file sits where a folder of the path would have to be, so the path
        ' cannot be created and the Options form shows it.
        Seed("RootGraphicsPath=" & Path.Combine(Home, "file", "skins"))
        Dim p = Start()
        WaitWin(Path.Combine(Home, "file", "skins"), "Options")
        p.Kill()
        p.WaitForExit()
        ' A first start without user and password; after the main screen it tells once how to exit.
        Seed("ServerUser=", "ServerPass=", "ExitWarn=", "LastProject=" & CopyPanel())
        Start()
        ' OK accepts the login that Connection offers; the last wait expects it stored as default
        ' and ExitWarn written back after the exit notice.
        Click(WaitWin("OK", "Connection"))
        Server.WaitFor(":" & Name & ":")
        WaitWin("Light On", "Main")
        Click(WaitWin("OK", "QuaveRel"))
        Wait(Function() Setting("ExitWarn") = "True" AndAlso Setting("ServerUser") = "default")
    End Sub

    <Fact>
    Public Sub BrokenProject_FallsBackToItsLastGoodCopy_ElseToTheDefaultScreens()
        Dim proj = Path.Combine(Home, "p.xml")
        File.WriteAllText(proj, "broken")
        File.Copy(Project, proj & ".last")
        Seed("LastProject=" & proj)
        Dim p = Start()
        ' The message box reports the broken project. After OK the .last copy is shown, and the
        ' broken text is kept in a .bad file.
        Click(WaitWin("OK", "QuaveRel"))
        WaitWin("Light On", "Main")
        Assert.Equal("broken", File.ReadAllText(proj & ".bad"))
        p.Kill()
        p.WaitForExit()
        ' Without a .last copy, the client shows default screens and records default.xml as its
        ' project.
        File.WriteAllText(proj, "broken")
        File.Delete(proj & ".last")
        Seed("LastProject=" & proj)
        Start()
        Click(WaitWin("OK", "QuaveRel"))
        WaitWin("Main")
        Wait(Function() Setting("LastProject").EndsWith("default.xml"))
    End Sub

    <Fact>
    Public Sub EmptyProject_SaysNoScreens_AndOpenLoadsTheChosenProject()
        ' An empty serialized list is a readable project with no screens, so the client says so
        ' and opens OpenXML.
        File.WriteAllText(Path.Combine(Home, "empty.xml"), "<ArrayOfAnyType />")
        Dim proj = CopyPanel()
        Seed("LastProject=" & Path.Combine(Home, "empty.xml"))
        Start()
        Click(WaitWin("OK", "QuaveRel"))
        Click(WaitWin("Open Screen Configuration...", "OpenXML"))
        Click(WaitWin("empty.xml", "Open"))
        ' ctrl+a replaces whatever the file name field holds with the full path of the project to
        ' open.
        Run("xdotool", "key ctrl+a type " & proj)
        Run("xdotool", "key Return")
        WaitWin("Light On", "Main")
        Wait(Function() Setting("LastProject") = proj)
        ' Open from the screen's menu: the other project's Main takes the place of the old one.
        Dim other = Path.Combine(Home, "other.xml")
        ' The copy differs only in one button's text, so Lamp On shows which project is on screen.
        File.WriteAllText(other, File.ReadAllText(proj).Replace(">Light On<", ">Lamp On<"))
        Dim main = WaitWin("Main")
        ' Cancel in the file dialog loads nothing; Cancel on the form shows the project again.
        Click(main, main.Width - 5)
        ' Menu entries are picked by their offset from the popup's top: 12 is the first entry,
        ' used below to exit, and each next entry is 19 lower, so 12+19 opens OpenXML.
        Click(WaitWin("Menu PopUp"), 40, 12 + 19)
        Click(WaitWin("Open Screen Configuration...", "OpenXML"))
        Click(WaitWin("p.xml", "Open"))
        Run("xdotool", "key Escape")
        Click(WaitWin("Cancel", "OpenXML"))
        WaitWin("Light On", "Main")
        Click(main, main.Width - 5)
        Click(WaitWin("Menu PopUp"), 40, 12 + 19)
        Click(WaitWin("Open Screen Configuration...", "OpenXML"))
        Click(WaitWin("p.xml", "Open"))
        Run("xdotool", "key ctrl+a type " & other)
        Run("xdotool", "key Return")
        WaitWin("Lamp On", "Main")
        Assert.False(Win("Light On", "Main").HasValue)
    End Sub

    <Fact>
    Public Sub ClientPosition_LocksTheScreens_AndTheConnectTickReconnectsAndPutsThemBack()
        Using own As New StandIn()  ' CLOSE goes to every client: a server of this test's own
            Seed("ServerPort=" & own.Port, "LastProject=" & CopyPanel())
            Start()
            Dim main = WaitWin("Main")
            WaitWin("Light On", "Main")
            Click(main, main.Width - 5)
            ' 12+19*4 is the fifth menu entry, which asks about Client Position.
            Click(WaitWin("Menu PopUp"), 40, 12 + 19 * 4)
            Click(WaitWin("Yes", "Client Position"))
            Wait(Function() Setting("LockPosition") = "True")
            ' Main is moved while its position is locked; after the reconnect it must return to
            ' where it first stood.
            Run("xdotool", "search --name ^Main$ windowmove %1 300 200")
            Wait(Function() Win("Main").Value.X = 300)
            own.Send("CLOSE")
            ' This push reaches no client ("to 0 client"), so the On label can only come from data
            ' loaded again on reconnect, allowed 45 seconds.
            own.Send("DEVICECHANGE 12 100 On")
            own.WaitFor("to 0 client")
            Wait(Function() Win("Main").Value.Location = main.Location AndAlso Win("On", "Main").HasValue, 45)
        End Using
    End Sub

    <Fact>
    Public Sub ExitPaths_EndTheProgram()
        ' End Program on the splash, while the start waits for the server's address.
        Seed("ServerLocation=")
        Dim p = Start()
        WaitWin("Waiting to obtain IP address from BravoBex...")
        Click(WaitWin("End Program", "QuaveRel Starting..."))
        Ended(p)
        ' Exit on the menu that a long press in the top-right corner of a screen opens.
        Seed("LastProject=" & CopyPanel())
        p = Start()
        WaitWin("Light On", "Main")
        ' A two-second press near the top-right corner opens the menu, whose first entry at y=12
        ' exits.
        Click(WaitWin("Main"), WaitWin("Main").Width - 5, 5, "sleep 0.3 mousedown 1 sleep 2 mouseup 1")
        Click(WaitWin("Menu PopUp"), 40, 12)
        Ended(p)
        ' A button whose action is Application_Exit (81).
        Dim s = File.ReadAllText(Project)
        ' The +8 skips the length of "<Action>", so i points at the action value of the first
        ' <Action> after LightOn; the text up to the next '<' is replaced with 81.
        Dim i = s.IndexOf("<Action>", s.IndexOf("<MyName>LightOn</MyName>")) + 8
        File.WriteAllText(Path.Combine(Home, "p.xml"), s.Substring(0, i) & "81" & s.Substring(s.IndexOf("<", i)))
        p = Start()
        Click(WaitWin("Light On", "Main"))
        Ended(p)
    End Sub

    <Fact>
    Public Sub BuildBackground_Again_DrawsTheWallpaperNotTheOldComposite()
        ' The second BuildBackground must start from the newly assigned Blue bitmap; if it reused
        ' the first composite, the centre pixel would stay Red.
        Using f As New QuaveRel.ScreenFormReal With {.ClientSize = New Size(8, 8), .BackgroundImageLayout = ImageLayout.Stretch}
            For Each c In {Color.Red, Color.Blue}
                Dim b As New Bitmap(2, 2)
                Using g = Graphics.FromImage(b)
                    g.Clear(c)
                End Using
                f.BackgroundImage = b
                f.BuildBackground(Nothing)
                Assert.Equal(c.ToArgb, CType(f.BackgroundImage, Bitmap).GetPixel(4, 4).ToArgb)
            Next
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In Started
            ' Clients are ended before Home is deleted, so no client writes into it while it goes.
            If Not p.HasExited Then p.Kill()
            p.WaitForExit()
        Next
        Directory.Delete(Home, True)
    End Sub
End Class

''' <summary>
''' An Xvfb display for QuaveRelTests alone, so the windows seen are the started client's.
''' </summary>
Public Class XDisplay
    Implements IDisposable

    Public ReadOnly Name As String
    ''' <summary>
    ''' -displayfd 1 makes Xvfb choose a free display number and print it on standard output; the
    ''' constructor reads that line and prefixes ':' to make Name.
    ''' </summary>
    Private ReadOnly P As Process = Process.Start(New ProcessStartInfo("Xvfb", "-displayfd 1 -nolisten tcp -screen 0 1024x768x24") With {
        .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})

    Public Sub New()
        ' Standard error is drained so Xvfb never stalls on a full pipe.
        P.BeginErrorReadLine()
        Name = ":" & P.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        P.Kill()
    End Sub
End Class
