Imports System.Reflection

Partial Module Util

#Region "Music players"

    ''' <summary>
    ''' The player of plug-in plug with API number api, Nothing when the server has none.
    ''' </summary>
    Public Function GetMusicInfo(ByVal plug As String, ByVal api As Integer) As MusicInfo
        If plug Is Nothing Then Return Nothing
        ' The key must match the one UpdateMusicPlayerInfo writes, which it builds from the
        ' record's own plug name and API number. For example, plug " Den " with api 2 looks up
        ' "Den_2".
        Return CType(HSMusic(plug.Trim & "_" & api.ToString), MusicInfo)
    End Function

    ''' <summary>
    ''' A player record: the MusicInfo fields in declaration order, joined by Chr(3); a picture
    ''' field stays the client's own.
    ''' </summary>
    Friend Function ParseMusicInfo(ByVal rec As String) As MusicInfo
        Dim mi As New MusicInfo
        Dim f() As String = rec.Split(FS)
        Dim i As Integer = 0
        ' Field i of the record goes to the i-th field that GetFields returns. If the record has
        ' fewer fields, the remaining fields keep their defaults. Extra record fields are ignored.
        For Each fld As FieldInfo In GetType(MusicInfo).GetFields()
            ' A short record ends the loop here, so a truncated reply still yields a MusicInfo.
            If i > UBound(f) Then Exit For
            Dim s As String = f(i)
            ' The index advances even for a field whose type no branch below handles. That record
            ' position is consumed unread, so the fields after it stay aligned.
            i += 1
            If fld.FieldType Is GetType(String) Then
                fld.SetValue(mi, s)
            ElseIf fld.FieldType Is GetType(Boolean) Then
                ' Only "true", in any case and with surrounding spaces, gives True. "1", "yes" or
                ' an empty field give False.
                fld.SetValue(mi, s.Trim.ToLower = "true")
            ElseIf fld.FieldType Is GetType(Date) Then
                ' An empty field leaves the default Date. Any text not in exactly this invariant
                ' format makes ParseExact throw out of this function.
                If s.Trim <> "" Then fld.SetValue(mi, Date.ParseExact(s.Trim, "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture))
            ElseIf fld.FieldType.IsEnum Then
                ' Val reads the leading number and ignores the rest, so "3x" gives 3 and "" gives
                ' 0. CInt then rounds any fraction.
                fld.SetValue(mi, [Enum].ToObject(fld.FieldType, CInt(Val(s))))
            ElseIf fld.FieldType Is GetType(Integer) Then
                fld.SetValue(mi, CInt(Val(s)))
            End If
        Next
        Return mi
    End Function

    ''' <summary>
    ''' Reads the player's state from the server; with notify the music widgets are refreshed.
    ''' </summary>
    Public Sub UpdateMusicPlayerInfo(ByVal plug As String, ByVal api As Integer, ByVal notify As Boolean)
        ' If there is no reply or the reply starts with "ERROR", the cached player record is left
        ' exactly as it was.
        Dim resp As String = ServerRequest("GETMUSICSTATUS", plug, api)
        If resp Is Nothing OrElse resp.StartsWith("ERROR") Then Exit Sub
        Dim mi As MusicInfo = ParseMusicInfo(resp)
        ' The old record is read before the new one replaces it. That way the new record carries
        ' the album and title that were showing before this update.
        Dim old As MusicInfo = GetMusicInfo(plug, api)
        If old IsNot Nothing Then
            mi.LastAlbum = old.b04_Album_Name
            mi.Last_Track_Stream_Title = old.b03_Track_Stream_Title
        End If
        ' The key comes from the parsed record, not from the plug and api arguments.
        HSMusic(mi.a0_PlugName & "_" & mi.a0_APINum.ToString) = mi
        If notify Then
            ' The loop counts down by 5, so it runs only when Music_Assoc_Start is not below
            ' Music_Assoc_End. Every code on that 5-step grid is notified once.
            For code As Integer = Music_Assoc_Start To Music_Assoc_End Step -5
                Notify_Of_Change_Code(code)
            Next
        End If
    End Sub

    ''' <summary>
    ''' One item of a player's state by its code: -200 name, -205 state, -210 track, -215 artist,
    ''' -220 volume, -225 position (seconds), -230 album, -235 album art, -245 mute, -250 shuffle,
    ''' -255 repeat, -260 track length; the list codes -400 artist, -402 album and -404 track give
    ''' what is playing.
    ''' </summary>
    Public Function Get_Music_StatusItem_to_Object(ByVal mi As MusicInfo, ByVal ref As Integer, ByVal st As StatusType) As Object
        If mi Is Nothing Then Return Nothing
        Dim value As Object
        ' A code not listed here, such as -240, returns Nothing before any conversion.
        Select Case ref
            Case -200 : value = mi.a0_MusicName
            Case -205 : value = mi.b00_PlayerState
            ' A list code and its plain code share a branch, so both return the same field.
            Case -210, Music_Control.Control_PL_Track : value = mi.b03_Track_Stream_Title
            Case -215, Music_Control.Control_PL_Artist : value = mi.b05_Artist_Name
            Case -220 : value = mi.b01_Volume
            Case -225 : value = mi.b02_PlayerPosition
            Case -230, Music_Control.Control_PL_Album : value = mi.b04_Album_Name
            Case -235 : value = mi.b06_Album_Art_File
            Case -245 : value = mi.b07_PlayerMute
            Case -250 : value = mi.b08_Shuffle
            Case -255 : value = mi.b09_Repeat
            Case -260 : value = mi.c10_Track_Length
            Case Else : Return Nothing
        End Select
        ' For Value, text goes through Val, so "3:45" gives 3 and non-numeric text gives 0. Other
        ' fields use CDbl, where VB turns True into -1 and an enum into its number.
        If st = StatusType.Value Then
            If TypeOf value Is String Then Return Val(value)
            Return CDbl(value)
        End If
        Return value.ToString
    End Function

    Public Sub MusicCommand(ByVal plug As String, ByVal api As Integer, ByVal cmd As Integer, ByVal param As String)
        ' The server's reply is discarded, so a failed command is not reported to the caller.
        ServerRequest("MUSICCOMMAND", plug, api, cmd, param)
    End Sub

    ''' <summary>
    ''' Plays the tracks that fit artist, album, playlist, genre and track, from startTrack on.
    ''' </summary>
    Public Sub PlayMusic(ByVal plug As String, ByVal api As Integer, ByVal artist As String, ByVal album As String, ByVal playlist As String, ByVal genre As String, ByVal track As String, ByVal p8 As String, ByVal p9 As String, ByVal startTrack As String)
        ' Every argument is passed on positionally, so the server sees p8 and p9 between track and
        ' startTrack.
        ServerRequest("PLAYMUSIC", plug, api, artist, album, playlist, genre, track, p8, p9, startTrack)
    End Sub

    Public Sub MusicAddTrackToPlaylist(ByVal plug As String, ByVal api As Integer, ByVal artist As String, ByVal album As String, ByVal track As String)
        ServerRequest("ADDTRACK", plug, api, artist, album, track)
    End Sub

    Private Function MusicList(ByVal plug As String, ByVal api As Integer, ByVal kind As String, Optional ByVal artist As String = "", Optional ByVal album As String = "", Optional ByVal genre As String = "", Optional ByVal playlist As String = "") As String()
        Dim resp As String = ServerRequest("GETMUSICLIST", plug, api, kind, artist, album, genre, playlist)
        ' An error reply reaches Records as Nothing, the same as no reply at all.
        If resp IsNot Nothing AndAlso resp.StartsWith("ERROR") Then resp = Nothing
        Return Records(resp)
    End Function

    Public Function Get_Current_Artists(ByVal plug As String, ByVal api As Integer, ByVal album As String, ByVal genre As String) As String()
        ' MusicList's optional filters are positional (artist, album, genre, playlist). Here
        ' artist is passed as "".
        Return MusicList(plug, api, "artists", "", album, genre)
    End Function

    Public Function Get_Current_Albums(ByVal plug As String, ByVal api As Integer, ByVal artist As String, ByVal genre As String) As String()
        Return MusicList(plug, api, "albums", artist, "", genre)
    End Function

    Public Function Get_Current_Genres(ByVal plug As String, ByVal api As Integer) As String()
        Return MusicList(plug, api, "genres")
    End Function

    Public Function Get_Current_PlayLists(ByVal plug As String, ByVal api As Integer) As String()
        Return MusicList(plug, api, "playlists")
    End Function

    Public Function Get_Current_Playlist_Tracks(ByVal plug As String, ByVal api As Integer, ByVal playlist As String) As String()
        ' The named argument skips the artist, album and genre filters, which keep their ""
        ' defaults.
        Return MusicList(plug, api, "playlisttracks", playlist:=playlist)
    End Function

    Public Function Get_Current_Tracks(ByVal plug As String, ByVal api As Integer, ByVal artist As String, ByVal album As String, ByVal genre As String) As String()
        Return MusicList(plug, api, "tracks", artist, album, genre)
    End Function

    ''' <summary>
    ''' The player's current list: track, artist, album and length of each entry.
    ''' </summary>
    Public Function Get_Current_Playlist(ByVal plug As String, ByVal api As Integer) As List(Of Current_Playlist)
        Dim pl As New List(Of Current_Playlist)
        For Each rec As String In MusicList(plug, api, "current")
            Dim f() As String = rec.Split(FS)
            Dim cp As New Current_Playlist
            ' Split always returns at least one element, so the track field is always present.
            ' Missing later fields leave their properties unset; for example, "Song" alone fills
            ' only Track.
            cp.Track = f(0)
            If UBound(f) > 0 Then cp.Artist = f(1)
            If UBound(f) > 1 Then cp.Album = f(2)
            If UBound(f) > 2 Then cp.Length = f(3)
            pl.Add(cp)
        Next
        Return pl
    End Function

#End Region

#Region "Thermostats"

    Public Sub Get_ThermostatStatus_FromBravoBex(ByVal plug As String, ByVal therm As Integer, ByVal sensor As Integer)
        Dim resp As String = ServerRequest("GETTHERMOSTATSTATUS", plug, therm, sensor)
        ' Only a successful reply is processed. Otherwise HSThermostats keeps its previous
        ' contents.
        If resp IsNot Nothing AndAlso Not resp.StartsWith("ERROR") Then Process_ThermostatStatus_FromBravoBex(resp)
    End Sub

    ''' <summary>
    ''' Takes sensor records (plug, thermostat number, name and location, sensor number, temperature,
    ''' heat and cool set points, set and operating mode, fan set and fan, hold, calling state,
    ''' five capability flags, set-back count) into HSThermostats.
    ''' </summary>
    Public Sub Process_ThermostatStatus_FromBravoBex(ByVal resp As String)
        For Each rec As String In Records(resp)
            Dim f() As String = rec.Split(FS)
            ' A record needs at least 20 fields, indexed 0 to 19. Shorter records are skipped
            ' without any message.
            If UBound(f) < 19 Then Continue For
            ' This key is built from the record's plug name as sent, untrimmed. GetThermSensor
            ' trims the caller's plug before building the same plug_number shape.
            Dim key As String = f(0) & "_" & f(1)
            Dim t As Thermostat = CType(HSThermostats(key), Thermostat)
            ' An existing thermostat is reused. Sensors from earlier records and earlier replies
            ' therefore accumulate in it, one record per sensor.
            If t Is Nothing Then
                t = New Thermostat
                HSThermostats(key) = t
            End If
            ' The name and location are overwritten by each record, so the last record for a
            ' thermostat wins.
            t.PlugName = f(0)
            t.ThermNumber = CInt(Val(f(1)))
            t.ThermName = f(2)
            t.ThermLocation = f(3)
            Dim s As New ThermSensor
            s.SensPlugName = f(0)
            s.SensThermNumber = t.ThermNumber
            s.SensNumber = CInt(Val(f(4)))
            s.Current_Temp = Val(f(5))
            s.Current_HeatSet = Val(f(6))
            s.Current_CoolSet = Val(f(7))
            s.Current_Set_Mode = CType(CInt(Val(f(8))), ThermSensor.Mode)
            s.Current_Op_Mode = CType(CInt(Val(f(9))), ThermSensor.Mode)
            s.Current_Fan_Set = CType(CInt(Val(f(10))), ThermSensor.FanMode)
            s.Current_Fan = CType(CInt(Val(f(11))), ThermSensor.FanMode)
            s.Current_Hold_Set = CType(CInt(Val(f(12))), ThermSensor.HoldMode)
            s.Current_OpStatus = CType(CInt(Val(f(13))), ThermSensor.ThermCalling)
            ' CBool on text accepts "True", "False" or numeric text. Anything else throws, and
            ' that ends the processing of the remaining records.
            s.Supports_0CoolSet = CBool(f(14))
            s.Supports_1DirectSet = CBool(f(15))
            s.Supports_2Hold = CBool(f(16))
            s.Supports_3HoldOverride = CBool(f(17))
            s.Supports_4Aux = CBool(f(18))
            s.NumSetbacks = CInt(Val(f(19)))
            ' Sensors are keyed "K" plus the sensor number, so a later record for the same sensor
            ' number takes that key's place.
            t.Sensors("K" & s.SensNumber.ToString) = s
            ' The count is recomputed from the collection after each record, not incremented, so a
            ' replaced sensor is not counted twice.
            t.NumSensors = t.Sensors.Count
        Next
    End Sub

    Private Function GetThermSensor(ByVal plug As String, ByVal therm As Integer, ByVal sensor As Integer) As ThermSensor
        If plug Is Nothing Then Return Nothing
        Dim t As Thermostat = CType(HSThermostats(plug.Trim & "_" & therm.ToString), Thermostat)
        If t Is Nothing Then Return Nothing
        ' The "K" prefix must match the key written by Process_ThermostatStatus_FromBravoBex.
        Return CType(t.Sensors("K" & sensor.ToString), ThermSensor)
    End Function

    ''' <summary>
    ''' The sensor s must not be Nothing. Any ref not listed gives 0.
    ''' </summary>
    Private Function ThermValue(ByVal s As ThermSensor, ByVal ref As Integer) As Double
        Select Case ref
            Case Therm_Assoc.Current_Temp : Return s.Current_Temp
            Case Therm_Assoc.Current_Heat_Set : Return s.Current_HeatSet
            Case Therm_Assoc.Current_Cool_Set : Return s.Current_CoolSet
            ' The mode enums come back as their numeric values.
            Case Therm_Assoc.Current_Mode_Set : Return s.Current_Set_Mode
            Case Therm_Assoc.Current_Mode : Return s.Current_Op_Mode
            Case Therm_Assoc.Current_Fan_Set : Return s.Current_Fan_Set
            Case Therm_Assoc.Current_Fan : Return s.Current_Fan
            Case Therm_Assoc.Current_Hold_Set : Return s.Current_Hold_Set
            Case Therm_Assoc.Current_Calling : Return s.Current_OpStatus
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Temperatures as numbers, modes by their names (Heat, Fan_On, Holding, Calling_Heat_Cool ...).
    ''' </summary>
    Private Function ThermText(ByVal s As ThermSensor, ByVal ref As Integer) As String
        ' Enum ToString gives the member name, or just the number if the value is not a defined
        ' member.
        Select Case ref
            Case Therm_Assoc.Current_Mode_Set : Return s.Current_Set_Mode.ToString
            Case Therm_Assoc.Current_Mode : Return s.Current_Op_Mode.ToString
            Case Therm_Assoc.Current_Fan_Set : Return s.Current_Fan_Set.ToString
            Case Therm_Assoc.Current_Fan : Return s.Current_Fan.ToString
            Case Therm_Assoc.Current_Hold_Set : Return s.Current_Hold_Set.ToString
            Case Therm_Assoc.Current_Calling : Return s.Current_OpStatus.ToString
        End Select
        ' Temperatures use Double.ToString under the current culture, so 72.5 may read "72.5" or
        ' "72,5".
        Return ThermValue(s, ref).ToString
    End Function

#End Region

#Region "RSS data"

    Private Function RSSKey(ByVal url As String, ByVal table As String, ByVal item As String) As String
        ' The trailing separator keeps prefixes distinct. Without it, the prefix for item "a"
        ' would also match the keys of item "ab" in UpdateRSSData.
        Return url & FS & table & FS & item & FS
    End Function

    ''' <summary>
    ''' An RSS item's value, row by row, kept until RSSDATACHANGE changes it; "no row" past the
    ''' last row. The text for every status type: the RSS list asks for Value and splits it.
    ''' </summary>
    Public Function Get_RSSData_StatusItem_to_Object(ByVal url As String, ByVal table As String, ByVal item As String, ByVal row As Integer, ByVal st As StatusType, ByVal user As String, ByVal pass As String) As Object
        ' The row number is appended after the prefix; for example, row 3 is the prefix followed
        ' by "3".
        Dim key As String = RSSKey(url, table, item) & row.ToString
        Dim value As String = CStr(RSSData(key))
        If value Is Nothing Then
            value = ServerRequest("GETRSSDATA", url, table, item, row, user, pass)
            ' A timeout text is returned but not cached, so the next call asks the server again.
            If value Is Nothing Then Return "WFR Timeout"
            ' An error reply is also not cached, so a later call retries it.
            If value.StartsWith("ERROR") Then Return Nothing
            RSSData(key) = value
        End If
        Return value
    End Function

    ''' <summary>
    ''' Takes the new value of an item (its first row; other rows are read again) and refreshes the
    ''' RSS widgets.
    ''' </summary>
    Public Sub UpdateRSSData(ByVal rss As RSSDataChangeItem)
        Dim prefix As String = RSSKey(rss.url, rss.table, rss.item)
        ' The keys are copied into a new ArrayList first, because removing entries from RSSData
        ' while enumerating its own Keys would break the enumeration.
        For Each k As String In New ArrayList(RSSData.Keys)
            If k.StartsWith(prefix) Then RSSData.Remove(k)
        Next
        ' Only row 0 is stored directly. Every other row of this item was removed above and is
        ' fetched from the server on its next read.
        RSSData(prefix & "0") = rss.new_value
        ' A single association code covers every RSS item, so all RSS widgets are refreshed.
        Notify_Of_Change_Code(RSSDataAssoc)
    End Sub

    Public Sub ClearRSSDataCache()
        ' After clearing, every RSS read goes back to the server until a value is cached again.
        RSSData.Clear()
    End Sub

#End Region

End Module
