' Stand-in for the BravoBex home-automation server, used for running and testing the clients
' (004_SymeTo, 005_QuaveRel). It serves their requests from the house in house.txt, keeps its
' state, pushes what changed to every client, and sends the pushes typed on its console.
' Start: mono stubs/BravoBex/bin/Debug/net48/BravoBex.exe [port]   (127.0.0.1, default 10200).
' It ends when its console input ends; unattended, feed it e.g. `sleep infinity |` or `< <(sleep 60)`.
'
' Protocol choices where shared/CLIENT.md is silent (the client's connection layer keeps to them):
' - Replies are "OK" for CONNECT, DISCONNECT, DEVICECONTROL, TRIGGEREVENT, THERMOSTATCOMMAND,
'   MUSICCOMMAND, PLAYMUSIC, ADDTRACK; a request it can't serve gets "ERROR: <why>".
'   COMMAND_NOACK gets no reply. Numbers use "." decimals, booleans True/False, enums their
'   numbers, dates yyyy-MM-dd HH:mm:ss. The reply comes before the pushes it causes; pushes go
'   to every client that has sent CONNECT.
' - DEVICECONTROL|ref|type|label|value|data: the first non-blank of label, value, data that equals
'   a control's label, value or data (case-insensitive, numbers by value) picks that control; the
'   device takes its value, its label as status and its image. Else a number in value (or data)
'   becomes the value, status "Dim n%" on a dimmable device, else the number. So
'   CAPIHandleStatus(ref, "dimab", 50) may go as DEVICECONTROL|ref|1|dimab|50| and
'   SetDeviceValue(ref, 33) as DEVICECONTROL|ref|2||33|.
' - TRIGGEREVENT|evref|name: the event by ref, else by name; its device actions run as
'   DEVICECONTROLs (a DEVICECHANGE push each).
' - RUNSCRIPT|script|proc|params: a script is a text; {params} becomes the params, {12} the status
'   of device 12. A blank proc is Main.
' - THERMOSTATCOMMAND|plug|therm|sensor|heat|cool|mode|fan|hold, "-1" = no change (005
'   HSButton.HandleAction.vb:1315). mode sets setMode and opMode, fan sets fanSet and fan; an opStatus other
'   than -1 becomes 1 (calling) when a heat or auto mode is under the heat set point or a cool or
'   auto mode over the cool set point, else 2. Pushes THERMOSTATCHANGE|record.
' - Music record: the 26 MusicInfo fields in declaration order, joined by Chr(3);
'   b06_Album_Art_Image, LastAlbum and Last_Track_Stream_Title go blank (the client's own).
' - MUSICCOMMAND|plug|api|cmd|param, cmd a number (or its name): 1 play, 2 stop, 3 playifpaused,
'   4 pause, 5 pauseifplaying, 6 toggle, 7 next, 8 prev, 9 volumeup, 10 volumedown (param = step,
'   blank or 0 = 5), 11 muteon, 12 muteoff, 13 shuffle (param 1-3, shuffle_modes), 14 repeat
'   (param 0-2, repeat_modes), 16 volume (param 0-100), 17 playtrack (param = a title in the
'   current list, else its 0-based index), 18 position (param seconds). The client's toggle sends
'   3 when paused, 4 when playing, 1 when stopped. Next/prev wrap; next is random when shuffled.
'   Pushes MUSICCHANGE|plug|api|1 (SongChanged) for next, prev, playtrack, else |2.
' - PLAYMUSIC|plug|api|artist|album|playlist|genre|track|x|x|start: the current list becomes the
'   playlist's tracks, else the library tracks that fit artist, album, genre and track (blank =
'   any); play starts at the title start (blank = first). The two x (no caller fills them) are
'   ignored. Pushes MUSICCHANGE type 3 (PlayList), then 1.
' - ADDTRACK|plug|api|artist|album|track: appends the library tracks that fit all three (blank =
'   any) to the current list; MUSICCHANGE type 3.
' - GETMUSICLIST|plug|api|kind|artist|album|genre|playlist: artists, albums, genres and tracks
'   (titles) of the library tracks that fit artist, album and genre, distinct, in library order;
'   playlists: the names; playlisttracks: the titles of the playlist; current: one item per
'   track of the current list: title, artist, album, seconds joined by Chr(3).
' - GETRSSDATA: row is 0-based; past the last row "no row"; an unknown url/table/item an error.
' - GETFILE|path: under files/, "\" or "/" between folders, a leading one ignored, ".." refused.
' - Console pushes: BROADCAST|seconds|text (typed "BROADCAST [seconds] text", 10 s when not
'   given); LOADCONFIG|*|file; SENDFILE|create|size|dest.temp|base64, then |append| with the next
'   6000 bytes, then SENDFILE|commit|size|dest.temp| (the client copies dest.temp to dest);
'   TIMECHANGE|yyyy-MM-dd HH:mm:ss; RESTARTCLIENT|; CLOSE (then it closes every connection and
'   keeps listening); CLIENTACTION and CALLERIDINFO pass the rest of the line as typed, fields
'   split by "|"; RSSDATACHANGE url|table|item|value sets row 0 and pushes the four joined by Chr(3).
' - Discovery: one SSDP NOTIFY datagram to 127.0.0.1:1900 at start, SERVER: BravoBex/1.0.

Module Server
    Public Const F3 As String = ChrW(3), R4 As String = ChrW(4), S5 As String = ChrW(5), S6 As String = ChrW(6)
    Public Const DateFmt As String = "yyyy-MM-dd HH:mm:ss"
    Private ReadOnly Gate As New Object
    Private ReadOnly Clients As New List(Of TcpClient)
    Private House As House
    Private Port As Integer = 10200

    Sub Main(args As String())
        If args.Length > 0 Then Port = CInt(args(0))
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        House = New House(Path.Combine(dir, "house.txt"), Path.Combine(dir, "files"))
        Dim listener As New TcpListener(IPAddress.Loopback, Port)
        listener.Start()
        Console.WriteLine("BravoBex stand-in on 127.0.0.1:" & Port & ". Console: BROADCAST [secs] text | CLIENTACTION fields | LOADCONFIG file | " &
                          "SENDFILE path dest | TIMECHANGE [date] | CALLERIDINFO num|name|first|last|company|line | PLAYWAV file.wav | " &
                          "RSSDATACHANGE url|table|item|value | DEVICECHANGE ref value [status] | RESTARTCLIENT | CLOSE")
        Announce()
        Dim acceptor As New Thread(Sub() AcceptLoop(listener)) With {.IsBackground = True}
        acceptor.Start()
        Do
            Dim line = Console.ReadLine()
            If line Is Nothing Then Exit Do
            If line.Trim = "" Then Continue Do
            SyncLock Gate
                Try
                    Console.WriteLine(RunConsole(line.Trim))
                Catch ex As Exception
                    Console.WriteLine("not sent: " & ex.Message)
                End Try
            End SyncLock
        Loop
    End Sub

    Private Sub Announce()
        Dim msg = "NOTIFY * HTTP/1.1" & vbCrLf & "HOST: 127.0.0.1:1900" & vbCrLf & "CACHE-CONTROL: max-age=1800" & vbCrLf &
                  "LOCATION: http://127.0.0.1:" & Port & "/" & vbCrLf & "NT: upnp:rootdevice" & vbCrLf & "NTS: ssdp:alive" & vbCrLf &
                  "SERVER: BravoBex/1.0 UPnP/1.0" & vbCrLf & "USN: uuid:bravobex-stand-in::upnp:rootdevice" & vbCrLf & vbCrLf
        Using u As New UdpClient()
            Dim b = Encoding.ASCII.GetBytes(msg)
            u.Send(b, b.Length, New IPEndPoint(IPAddress.Loopback, 1900))
        End Using
        Console.WriteLine("sent SSDP NOTIFY to 127.0.0.1:1900")
    End Sub

    Private Sub AcceptLoop(listener As TcpListener)
        Do
            Dim c = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(c)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    ' Reads messages ending in Chr(2) until the client leaves or sends DISCONNECT.
    Private Sub Serve(c As TcpClient)
        Dim buf(16383) As Byte, pending As New List(Of Byte)
        Try
            Dim going = True
            Do While going
                Dim n = c.GetStream().Read(buf, 0, buf.Length)
                If n <= 0 Then Exit Do
                For i = 0 To n - 1
                    If buf(i) <> 2 Then
                        pending.Add(buf(i))
                    ElseIf going Then
                        going = Handle(c, Encoding.UTF8.GetString(pending.ToArray()))
                        pending.Clear()
                    End If
                Next
            Loop
        Catch ex As Exception
        End Try
        SyncLock Gate
            Clients.Remove(c)
            c.Close()
        End SyncLock
    End Sub

    ' TYPE|TransID|Command|Params -> TransID|answer, then the pushes the request caused.
    Private Function Handle(c As TcpClient, msg As String) As Boolean
        Dim p = msg.Split("|"c)
        Dim kind = p(0).Trim.ToUpper, id = If(p.Length > 1, p(1).Trim, "0"), cmd = If(p.Length > 2, p(2).Trim.ToUpper, "")
        Dim args = p.Skip(3).ToArray(), pushes As New List(Of String), answer As String
        SyncLock Gate
            Select Case kind
                Case "CONNECT"
                    If Not Clients.Contains(c) Then Clients.Add(c)
                    answer = "OK"
                Case "DISCONNECT"
                    answer = "OK"
                Case "COMMAND", "COMMAND_NOACK"
                    Try
                        answer = House.Request(cmd, args, pushes)
                    Catch ex As Exception
                        answer = "ERROR: " & ex.Message
                    End Try
                Case Else
                    answer = "ERROR: unknown message type " & kind
            End Select
            Console.WriteLine(kind & " " & cmd & " " & Shorten(String.Join("|", args)) & " -> " & Shorten(answer) &
                              String.Concat(pushes.Select(Function(m) "; pushed " & Shorten(m))))
            If kind <> "COMMAND_NOACK" Then Send(c, id & "|" & answer)
            For Each m In pushes
                Push(m)
            Next
        End SyncLock
        Return kind <> "DISCONNECT"
    End Function

    Private Function Send(c As TcpClient, text As String) As Boolean
        Try
            Dim b = Encoding.UTF8.GetBytes(text & ChrW(2))
            c.GetStream().Write(b, 0, b.Length)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function Push(text As String) As Integer
        Dim n = 0
        For Each c In Clients.ToArray()
            If Send(c, text) Then n += 1
        Next
        Return n
    End Function

    Private Function Shorten(s As String) As String
        s = New String(s.Select(Function(ch) If(ch < " "c, "~"c, ch)).ToArray())
        Return If(s.Length > 100, s.Substring(0, 97) & "...", s)
    End Function

    Private Function RunConsole(line As String) As String
        Dim sp = line.IndexOf(" "c)
        Dim cmd = If(sp < 0, line, line.Substring(0, sp)).ToUpper, rest = If(sp < 0, "", line.Substring(sp + 1).Trim)
        Dim msg As String
        Select Case cmd
            Case "BROADCAST"
                Dim w = rest.Split(" "c), secs = "10"
                If w.Length > 1 AndAlso IsNumeric(w(0)) Then secs = w(0) : rest = rest.Substring(w(0).Length).Trim
                msg = "BROADCAST|" & secs & "|" & rest
            Case "CLIENTACTION"
                msg = "CLIENTACTION|" & rest
            Case "CALLERIDINFO"
                If rest.Split("|"c).Length < 6 Then Throw New ArgumentException("usage: CALLERIDINFO number|name|first|last|company|line")
                msg = "CALLERIDINFO|" & rest
            Case "LOADCONFIG"
                msg = "LOADCONFIG|*|" & rest
            Case "TIMECHANGE"
                msg = "TIMECHANGE|" & If(rest = "", Now.ToString(DateFmt, CultureInfo.InvariantCulture), rest)
            Case "PLAYWAV", "PLAYMP3"
                msg = cmd & "|" & Convert.ToBase64String(File.ReadAllBytes(rest))
            Case "RSSDATACHANGE"
                msg = House.RssChange(rest)
            Case "DEVICECHANGE"
                msg = House.DeviceByHand(rest)
            Case "RESTARTCLIENT"
                msg = "RESTARTCLIENT|"
            Case "CLOSE"
                msg = "CLOSE"
            Case "SENDFILE"
                Return SendFile(rest)
            Case Else
                Throw New ArgumentException("unknown command " & cmd)
        End Select
        Dim n = Push(msg)
        If cmd = "CLOSE" Then
            For Each c In Clients
                c.Close()
            Next
            Clients.Clear()
        End If
        Return "sent " & Shorten(msg) & " to " & n & " client(s)"
    End Function

    ' Sends the file in 6000-byte pieces (create, append ...) to dest.temp, then commit.
    Private Function SendFile(rest As String) As String
        Dim w = rest.Split(New Char() {" "c}, 2, StringSplitOptions.RemoveEmptyEntries)
        If w.Length < 2 Then Throw New ArgumentException("usage: SENDFILE path dest")
        Dim data = File.ReadAllBytes(w(0)), dest = w(1).Trim, pos = 0, pieces = 0, n = 0
        If Not dest.EndsWith(".temp") Then dest &= ".temp"
        Do
            Dim len = Math.Min(6000, data.Length - pos)
            Push("SENDFILE|" & If(pos = 0, "create", "append") & "|" & data.Length & "|" & dest & "|" & Convert.ToBase64String(data, pos, len))
            pos += len
            pieces += 1
        Loop While pos < data.Length
        n = Push("SENDFILE|commit|" & data.Length & "|" & dest & "|")
        Return "sent SENDFILE create + " & (pieces - 1) & " append + commit, " & data.Length & " bytes as " & dest & " to " & n & " client(s)"
    End Function
End Module
