' Stand-in for the BravoBex home-automation server, used for running and testing the clients: the
' house it keeps (devices, events, thermostats, music, RSS data, scripts, files) and its answers.
' Layouts: shared/CLIENT.md "Wire protocol" and the choices at the top of Server.vb.

Class Device
    Public Ref As Integer, Value As Double, CanDim As Boolean
    Public Code, Image, Status, Name, Location, Location2, Misc, DevType, Plugin As String
    Public Controls As New List(Of String())   ' label, type, value, data, image
End Class

Class Player
    Public Plug, Name As String, Api, Volume As Integer
    Public State As Integer = 2, Position As Integer, Mute As Boolean, Shuffle As Integer = 2, Rpt As Integer
    Public Queue As New List(Of String()), Index As Integer, Started As Date   ' tracks as in house.txt
End Class

Class House
    Private ReadOnly Devices As New List(Of Device), Events As New List(Of String()), Sensors As New List(Of String())
    Private ReadOnly Tracks As New List(Of String()), Players As New List(Of Player), Plays As New Dictionary(Of String, Integer)
    Private ReadOnly Playlists As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Rss As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Scripts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly FilesDir As String, Rng As New Random
    Private Shared ReadOnly MusicCmds As String() = {"", "play", "stop", "playifpaused", "pause", "pauseifplaying", "toggle", "next", "prev",
        "volumeup", "volumedown", "muteon", "muteoff", "shuffle", "repeat", "", "volume", "playtrack", "position"}

    Sub New(file As String, filesDir As String)
        Me.FilesDir = filesDir
        For Each line In IO.File.ReadAllLines(file)
            If line.Trim = "" OrElse line.StartsWith("#") Then Continue For
            Dim f = line.Split("|"c)
            Select Case f(0)
                Case "device"
                    Devices.Add(New Device With {.Ref = CInt(f(1)), .Code = f(2), .Value = Val(f(3)), .Image = f(4), .Status = f(5), .Name = f(6),
                        .Location = f(7), .Location2 = f(8), .CanDim = CBool(f(9)), .Misc = f(10), .DevType = f(11), .Plugin = f(12)})
                Case "control" : FindDevice(f(1)).Controls.Add(f.Skip(2).ToArray())
                Case "event" : Events.Add(f.Skip(1).ToArray())
                Case "sensor" : Sensors.Add(f.Skip(1).ToArray())
                Case "track" : Tracks.Add(f.Skip(1).ToArray())
                Case "playlist" : Playlists(f(1)) = f(2).Split(";"c)
                Case "player" : Players.Add(New Player With {.Plug = f(1), .Api = CInt(f(2)), .Name = f(3), .Volume = CInt(f(4)), .Queue = ListOf(f(5))})
                Case "rss" : Rss(f(1) & F3 & f(2) & F3 & f(3)) = f(4).Split(";"c).ToList()
                Case "script" : Scripts(f(1) & F3 & f(2)) = String.Join("|", f.Skip(3))
            End Select
        Next
    End Sub

    Function Request(cmd As String, a As String(), pushes As List(Of String)) As String
        Select Case cmd
            Case "GETDEVICES"
                Return String.Join(R4, Devices.Select(Function(d) String.Join(F3, d.Ref, d.Code, Num(d.Value), d.Image, d.Status, d.Name, d.Location,
                    d.Location2, d.CanDim, d.Misc, d.DevType, d.Plugin, String.Join(S5, d.Controls.Select(Function(c) String.Join(S6, c.Take(4)))))))
            Case "DEVICECONTROL" : Return DeviceControl(Arg(a, 0), Arg(a, 2), Arg(a, 3), Arg(a, 4), pushes)
            Case "GETEVENTS" : Return String.Join(R4, Events.Select(Function(e) e(0) & F3 & e(1) & F3 & e(2)))
            Case "TRIGGEREVENT"
                Dim ev = Events.Find(Function(e) Same(e(0), Arg(a, 0)))
                If ev Is Nothing Then ev = Events.Find(Function(e) Same(e(1), Arg(a, 1)))
                If ev Is Nothing Then Return "ERROR: no event " & Arg(a, 0) & " " & Arg(a, 1)
                For Each act In ev(3).Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim kv = act.Split("="c), r = DeviceControl(kv(0), kv(1), kv(1), "", pushes)
                    If r <> "OK" Then Return r
                Next
                Return "OK"
            Case "RUNSCRIPT"
                Dim text As String = Nothing, proc = If(Arg(a, 1).Trim = "", "Main", Arg(a, 1).Trim)
                If Not Scripts.TryGetValue(Arg(a, 0).Trim & F3 & proc, text) Then Return "ERROR: no script " & Arg(a, 0) & " " & proc
                text = text.Replace("{params}", String.Join("|", a.Skip(2)))
                Return Regex.Replace(text, "\{(\d+)\}", Function(m) If(FindDevice(m.Groups(1).Value)?.Status, m.Value))
            Case "GETTHERMOSTATS" : Return String.Join(R4, Sensors.Select(Function(s) String.Join(F3, s)))
            Case "GETTHERMOSTATSTATUS", "THERMOSTATCOMMAND"
                Dim s = Sensors.Find(Function(x) Same(x(0), Arg(a, 0)) AndAlso Same(x(1), Arg(a, 1)) AndAlso Same(x(4), Arg(a, 2)))
                If s Is Nothing Then Return "ERROR: no thermostat " & Arg(a, 0) & " " & Arg(a, 1) & " sensor " & Arg(a, 2)
                If cmd = "GETTHERMOSTATSTATUS" Then Return String.Join(F3, s)
                Return ThermostatCommand(s, a, pushes)
            Case "GETMUSICPLAYERS" : Return String.Join(R4, Players.Select(AddressOf MusicRecord))
            Case "GETMUSICSTATUS", "MUSICCOMMAND", "PLAYMUSIC", "ADDTRACK", "GETMUSICLIST"
                Dim p = Players.Find(Function(x) Same(x.Plug, Arg(a, 0)) AndAlso Same(x.Api.ToString, Arg(a, 1)))
                If p Is Nothing Then Return "ERROR: no music player " & Arg(a, 0) & " " & Arg(a, 1)
                Select Case cmd
                    Case "GETMUSICSTATUS" : Return MusicRecord(p)
                    Case "MUSICCOMMAND" : Return MusicCommand(p, Arg(a, 2), Arg(a, 3), pushes)
                    Case "PLAYMUSIC" : Return PlayMusic(p, a, pushes)
                    Case "ADDTRACK"
                        Dim add = Match(Arg(a, 2), Arg(a, 3), "", Arg(a, 4))
                        If add.Count = 0 Then Return "ERROR: no track fits " & String.Join("|", a.Skip(2))
                        p.Queue.AddRange(add)
                        pushes.Add(MusicChange(p, 3))
                        Return "OK"
                    Case Else : Return MusicList(p, a)
                End Select
            Case "GETRSSDATA"
                Dim rows As List(Of String) = Nothing, r = CInt(Val(Arg(a, 3)))
                If Not Rss.TryGetValue(Arg(a, 0) & F3 & Arg(a, 1) & F3 & Arg(a, 2), rows) Then Return "ERROR: no RSS item " & String.Join("|", a.Take(3))
                Return If(r >= 0 AndAlso r < rows.Count, rows(r), "no row")
            Case "GETFILE"
                Dim rel = Arg(a, 0).Trim.Replace("\"c, "/"c).TrimStart("/"c)
                If rel = "" OrElse rel.Split("/"c).Contains("..") Then Return "ERROR: bad file name " & Arg(a, 0)
                Dim full = Path.Combine(FilesDir, rel)
                If Not IO.File.Exists(full) Then Return "ERROR: no file " & Arg(a, 0)
                Return Convert.ToBase64String(IO.File.ReadAllBytes(full))
        End Select
        Return "ERROR: unknown command " & cmd
    End Function

    Private Function DeviceControl(ref As String, label As String, value As String, data As String, pushes As List(Of String)) As String
        Dim d = FindDevice(ref)
        If d Is Nothing Then Return "ERROR: no device " & ref
        Dim c As String() = Nothing
        For Each key In {label, value, data}
            If c Is Nothing Then c = d.Controls.Find(Function(x) Same(x(0), key) OrElse Same(x(2), key) OrElse Same(x(3), key))
        Next
        If c IsNot Nothing Then
            d.Value = Val(c(2))
            d.Status = c(0)
            If c.Length > 4 AndAlso c(4) <> "" Then d.Image = c(4)
        ElseIf IsNumeric(value) OrElse IsNumeric(data) Then
            d.Value = Val(If(IsNumeric(value), value, data))
            d.Status = If(d.CanDim, "Dim " & Num(d.Value) & "%", Num(d.Value))
        Else
            Return "ERROR: device " & ref & " has no control " & String.Join(" ", {label, value, data}).Trim
        End If
        pushes.Add(DeviceChange(d))
        Return "OK"
    End Function

    ' Console: "ref value [status]" sets the device by hand; returns the push.
    Function DeviceByHand(rest As String) As String
        Dim w = rest.Split(New Char() {" "c}, 3, StringSplitOptions.RemoveEmptyEntries)
        Dim d = If(w.Length < 2, Nothing, FindDevice(w(0)))
        If d Is Nothing Then Throw New ArgumentException("usage: DEVICECHANGE ref value [status], ref of a device")
        d.Value = Val(w(1))
        If w.Length > 2 Then d.Status = w(2)
        Return DeviceChange(d)
    End Function

    ' Console: "url|table|item|value" sets row 0 of the item; returns the push.
    Function RssChange(rest As String) As String
        Dim f = rest.Split(New Char() {"|"c}, 4)
        If f.Length < 4 Then Throw New ArgumentException("usage: RSSDATACHANGE url|table|item|value")
        Dim key = f(0) & F3 & f(1) & F3 & f(2)
        If Rss.ContainsKey(key) Then Rss(key)(0) = f(3) Else Rss(key) = New List(Of String) From {f(3)}
        Return "RSSDATACHANGE|" & key & F3 & f(3)
    End Function

    Private Function ThermostatCommand(s As String(), a As String(), pushes As List(Of String)) As String
        Dim fields = {6, 7, 8, 10, 12}   ' heat, cool, setMode, fanSet, hold
        For i = 0 To 4
            Dim v = Arg(a, 3 + i).Trim
            If v = "" OrElse v = "-1" Then Continue For
            If Not IsNumeric(v) Then Return "ERROR: not a number: " & v
            s(fields(i)) = Num(Val(v))
        Next
        s(9) = s(8)
        s(11) = s(10)
        If s(13) <> "-1" Then
            Dim t = Val(s(5)), m = CInt(Val(s(8)))
            Dim calling = ((m = 1 OrElse m = 3) AndAlso t < Val(s(6))) OrElse ((m = 2 OrElse m = 3) AndAlso t > Val(s(7)))
            s(13) = If(calling, "1", "2")
        End If
        pushes.Add("THERMOSTATCHANGE|" & String.Join(F3, s))
        Return "OK"
    End Function

    Private Function MusicRecord(p As Player) As String
        Dim t = If(p.Index < p.Queue.Count, p.Queue(p.Index), New String() {"", "", "", "", "0", "0", ""})
        Dim count = 0
        Plays.TryGetValue(t(0), count)
        Return String.Join(F3, 0, p.Plug, p.Api, p.Name, p.State, p.Volume, p.Position, t(0), t(2), t(1), t(6), "", p.Mute, p.Shuffle, p.Rpt,
            t(4), t(5), 0, p.Started.ToString(DateFmt, CultureInfo.InvariantCulture), count, 0, 0, "", "", "", "")
    End Function

    Private Function MusicCommand(p As Player, cmd As String, param As String, pushes As List(Of String)) As String
        Dim name = cmd.Trim.ToLower, n = CInt(Val(param)), song = False
        If IsNumeric(name) AndAlso Val(name) >= 1 AndAlso Val(name) < MusicCmds.Length Then name = MusicCmds(CInt(name))
        If p.Queue.Count = 0 AndAlso {"play", "playifpaused", "toggle", "next", "prev", "playtrack"}.Contains(name) Then Return "ERROR: nothing to play"
        Select Case name
            Case "play" : If p.State = 3 Then p.State = 1 Else If p.State <> 1 Then Start(p)
            Case "stop" : p.State = 2 : p.Position = 0
            Case "playifpaused" : If p.State = 3 Then p.State = 1
            Case "pause", "pauseifplaying" : If p.State = 1 Then p.State = 3
            Case "toggle" : If p.State = 1 Then p.State = 3 Else If p.State = 3 Then p.State = 1 Else Start(p)
            Case "next", "prev"
                p.Index = If(name = "prev", p.Index + p.Queue.Count - 1, If(p.Shuffle = 1, Rng.Next(p.Queue.Count), p.Index + 1)) Mod p.Queue.Count
                Start(p)
                song = True
            Case "volumeup" : p.Volume = Math.Min(100, p.Volume + If(n = 0, 5, n))
            Case "volumedown" : p.Volume = Math.Max(0, p.Volume - If(n = 0, 5, n))
            Case "muteon", "muteoff" : p.Mute = (name = "muteon")
            Case "shuffle"
                If n < 1 OrElse n > 3 Then Return "ERROR: shuffle mode " & param
                p.Shuffle = n
            Case "repeat"
                If n < 0 OrElse n > 2 OrElse param.Trim = "" Then Return "ERROR: repeat mode " & param
                p.Rpt = n
            Case "volume" : p.Volume = Math.Max(0, Math.Min(100, n))
            Case "playtrack"
                Dim i = p.Queue.FindIndex(Function(t) Same(t(0), param))
                If i < 0 AndAlso IsNumeric(param) AndAlso n >= 0 AndAlso n < p.Queue.Count Then i = n
                If i < 0 Then Return "ERROR: no track " & param & " in the current list"
                p.Index = i
                Start(p)
                song = True
            Case "position"
                If p.Queue.Count = 0 Then Return "ERROR: nothing playing"
                p.Position = Math.Max(0, Math.Min(CInt(Val(p.Queue(p.Index)(4))), n))
            Case Else : Return "ERROR: unknown music command " & cmd
        End Select
        pushes.Add(MusicChange(p, If(song, 1, 2)))
        Return "OK"
    End Function

    ' a: plug, api, artist, album, playlist, genre, track, x, x, start
    Private Function PlayMusic(p As Player, a As String(), pushes As List(Of String)) As String
        Dim list = If(Arg(a, 4).Trim <> "", ListOf(Arg(a, 4)), Match(Arg(a, 2), Arg(a, 3), Arg(a, 5), Arg(a, 6)))
        If list Is Nothing OrElse list.Count = 0 Then Return "ERROR: nothing fits " & String.Join("|", a.Skip(2))
        p.Queue = list
        p.Index = Math.Max(0, list.FindIndex(Function(t) Same(t(0), Arg(a, 9))))
        Start(p)
        pushes.Add(MusicChange(p, 3))
        pushes.Add(MusicChange(p, 1))
        Return "OK"
    End Function

    ' a: plug, api, kind, artist, album, genre, playlist
    Private Function MusicList(p As Player, a As String()) As String
        Dim fit = Match(Arg(a, 3), Arg(a, 4), Arg(a, 5), "")
        Dim items As IEnumerable(Of String)
        Select Case Arg(a, 2).Trim.ToLower
            Case "artists" : items = fit.Select(Function(t) t(1)).Distinct()
            Case "albums" : items = fit.Select(Function(t) t(2)).Distinct()
            Case "genres" : items = fit.Select(Function(t) t(3)).Distinct()
            Case "tracks" : items = fit.Select(Function(t) t(0))
            Case "playlists" : items = Playlists.Keys
            Case "playlisttracks"
                If Not Playlists.ContainsKey(Arg(a, 6)) Then Return "ERROR: no playlist " & Arg(a, 6)
                items = Playlists(Arg(a, 6))
            Case "current" : items = p.Queue.Select(Function(t) t(0) & F3 & t(1) & F3 & t(2) & F3 & t(4))
            Case Else : Return "ERROR: unknown list " & Arg(a, 2)
        End Select
        Return String.Join(R4, items)
    End Function

    Private Sub Start(p As Player)
        p.State = 1
        p.Position = 0
        p.Started = Now
        Dim title = p.Queue(p.Index)(0)
        Plays(title) = If(Plays.ContainsKey(title), Plays(title), 0) + 1
    End Sub

    Private Function Match(artist As String, album As String, genre As String, title As String) As List(Of String())
        Return Tracks.Where(Function(t) Fits(t(1), artist) AndAlso Fits(t(2), album) AndAlso Fits(t(3), genre) AndAlso Fits(t(0), title)).ToList()
    End Function

    Private Function ListOf(playlist As String) As List(Of String())
        If Not Playlists.ContainsKey(playlist) Then Return Nothing
        Return Playlists(playlist).Select(Function(n) Tracks.Find(Function(t) Same(t(0), n))).Where(Function(t) t IsNot Nothing).ToList()
    End Function

    Private Function FindDevice(ref As String) As Device
        Return Devices.Find(Function(d) Same(d.Ref.ToString, ref))
    End Function

    Private Shared Function DeviceChange(d As Device) As String
        Return "DEVICECHANGE|" & d.Ref & "|" & d.Code & "|" & Num(d.Value) & "|" & d.Image & "|" & d.Status
    End Function

    Private Shared Function MusicChange(p As Player, type As Integer) As String
        Return "MUSICCHANGE|" & p.Plug & "|" & p.Api & "|" & type
    End Function

    Private Shared Function Fits(field As String, filter As String) As Boolean
        Return filter.Trim = "" OrElse Same(field, filter)
    End Function

    ' Equal ignoring case and outer blanks, or as numbers; a blank wanted never matches.
    Private Shared Function Same(have As String, wanted As String) As Boolean
        If wanted Is Nothing OrElse wanted.Trim = "" Then Return False
        If String.Equals(have.Trim, wanted.Trim, StringComparison.OrdinalIgnoreCase) Then Return True
        Return IsNumeric(have) AndAlso IsNumeric(wanted) AndAlso Val(have) = Val(wanted)
    End Function

    Private Shared Function Num(v As Double) As String
        Return v.ToString(CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Arg(a As String(), i As Integer) As String
        Return If(i < a.Length, a(i), "")
    End Function
End Class
