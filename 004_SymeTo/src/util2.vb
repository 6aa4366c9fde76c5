' Holds the action codes, association codes and range bounds shared across the program, a few
' global time and battery values, and the text expansion routine ReplacementVars. ReplacementVars
' first swaps fixed tokens such as battery, zip code, location, coordinates and weather key. It
' then makes up to six passes, each resolving one bracketed "[$NAME=params]" token. Each pass
' finds the token and widens its end past any "]" inside parentheses. It then shrinks the token to
' its bare name with ReplaceAt and swaps that name for a value from a control, RSS data, a regex,
' the host time, a script or free memory. A malformed token or any exception ends the work and
' returns the text as it stands.
Imports OpenNETCF.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Public Module util2

    Public Const TIMER_DEVICE_CHANGE_INTERVAL As Integer = 250 'in milliseconds

    ''' <summary>
    ''' Codes are grouped by kind with gaps between them; the lowest and highest Music_ and Therm_
    ''' members match MusicStart..MusicEnd and ThermStart..ThermEnd below, and 158 is the highest
    ''' code, equal to LastAction.
    ''' </summary>
    Public Enum Actions
        'Control Actions
        Control_Select = 10
        Control_Deselect = 20
        Control_TriggerChange = 25
        Control_Activate = 30
        Control_DeActivate = 35
        Control_ActDeActToggle = 37
        Control_AdjustLevelUp = 38
        Control_AdjustLevelDown = 39
        Control_Hide = 40
        Control_Set_Filter = 41
        Control_Set_Image_Norm = 42
        Control_Set_URL_Norm = 43
        Control_Set_RSS_Index = 44
        Control_Set_Text = 45
        Control_Next_RSS_Index = 46
        Control_Set_Alpha = 47
        Control_UnHide = 50
        Control_Disable = 51
        Control_Enable = 52
        Control_Append_Text = 53
        Control_Clear_Text = 54
        'Device/Event Actions
        Device_Control = 55
        Device_Control_With_Element = 56
        Trigger_Event = 57
        Run_Script_With_Parms = 58
        Device_Set_Selector_Back = 59
        Screen_Show_Only = 60
        Events_Set_Selector_Back = 61
        Device_Set_Selector_Mode = 62
        Screen_Show_Also = 70
        Screen_Show_Also_Modal = 71
        Screen_Close = 80
        Application_Exit = 81
        Launch_Application = 82
        MinimizeApp = 83
        'System Action
        ScreenBrightness = 89
        'Sound Actions
        Pause_Wait = 90
        Play_WAV = 100
        Set_Volume = 101
        'Generic Music Actions
        Music_PlaySelection = 110
        Music_Set_Selector_Mode = 111
        Music_Mute_On = 112
        Music_Set_Selector_Back = 113
        Music_Mute_Off = 114
        Music_Shuffle_Shuffle = 116
        Music_Shuffle_Order = 118
        Music_Shuffle_Sort = 120
        Music_Repeat_One = 122
        Music_Repeat_All = 124
        Music_Repeat_Off = 126 'Turns repeat function off
        Music_Play = 128
        Music_Pause = 130
        Music_PlayIfPaused = 132
        Music_PauseIfPlaying = 134
        Music_TogglePlayPause = 135
        Music_Stop = 136
        Music_Next_Track = 138 'Goes to next track only
        Music_Prev_Track = 140 'goes to previous track
        Music_Add_Track_To_Playlist = 141
        Music_Volume_Up = 142
        Music_Volume_Down = 144
        Music_SkipToTrack = 146
        'Thermostat Actions
        Therm_Set_Heat_Setpoint = 147
        Therm_Set_Cool_Setpoint = 148
        Therm_Set_Mode = 149
        Therm_Set_Fan = 150
        Therm_Raise_Lower_Cool_Setpoint = 151
        Therm_Raise_Lower_Heat_Setpoint = 153
        Therm_Set_Hold = 155
        Therm_Next_Mode = 156
        Therm_Next_Fan = 157
        Therm_Raise_Lower_Setpoint = 158
    End Enum

    ''' <summary>
    ''' Negative codes keep these apart from the positive Actions codes; every member lies between
    ''' Therm_Assoc_Start (-100) and Therm_Assoc_End (-199).
    ''' </summary>
    Public Enum Therm_Assoc
        Current_Temp = -100 'Current Temperature
        Current_Heat_Set = -110 'Current Heat Setpoint
        Current_Cool_Set = -120 'Current Cool Setpoint
        Current_Mode_Set = -130 'Mode to go to if selected from list
        Current_Mode = -140 'current mode
        Current_Fan_Set = -150 'Fan Mode to Set
        Current_Fan = -160 'Current Fan Mode
        Current_Hold_Set = -170
        Current_Calling = -180
    End Enum

    Public Enum Music_Control
        Control_PL_Artist = -400
        Control_PL_Album = -402
        Control_PL_Track = -404
        Control_PL_Playlist = -406
        Control_PL_CurrentPlaylist = -408
        Control_PL_Selector = -409
    End Enum

    Public Enum MusicZone_Assoc
        State_LastKey = -300
        State_ZonePower = -302
        State_ZoneSource = -304
        State_ZoneSourceName = -306
        State_ZoneVolume = -308
    End Enum

    Public Enum player_change_values
        SongChanged = 1
        PlayStatusChanged = 2
        PlayList = 3
        Library = 4
    End Enum

    Public Enum player_state_values
        playing = 1
        stopped = 2
        paused = 3
        forwarding = 4
        rewinding = 5
    End Enum

    Public Enum repeat_modes
        ''' <summary>
        ''' Unlike shuffle_modes, the unset value here is -1 because 0 already means repeat off.
        ''' </summary>
        notset = -1
        repeat_off = 0
        repeat_one = 1
        repeat_all = 2
    End Enum

    Public Enum shuffle_modes
        notset = 0
        shuffled = 1
        ordered = 2
        sorted = 3
    End Enum

    ''' <summary>
    ''' These equal the lowest and highest music and thermostat members of Actions, e.g.
    ''' Music_PlaySelection is 110 and Therm_Raise_Lower_Setpoint is 158.
    ''' </summary>
    Public Const MusicStart As Integer = 110
    Public Const MusicEnd As Integer = 146
    Public Const ThermStart As Integer = 147
    Public Const ThermEnd As Integer = 158
    Public Const LastAction As Integer = 158
    ''' <summary>
    ''' Association ranges run downward from Start, the value nearest zero, to End; the Therm_Assoc,
    ''' MusicZone_Assoc and Music_Control members all fall inside their ranges, with room left below
    ''' the last member (e.g. -409 down to -412).
    ''' </summary>
    Public Const Therm_Assoc_Start As Integer = -100
    Public Const Therm_Assoc_End As Integer = -199
    Public Const Music_Assoc_Start As Integer = -200
    Public Const Music_Assoc_End As Integer = -299
    Public Const MusicZone_Assoc_Start As Integer = -300
    Public Const MusicZone_Assoc_End As Integer = -312
    Public Const Music_Control_Start As Integer = -400
    Public Const Music_Control_End As Integer = -412
    Public Const RSSDataAssoc As Integer = -500
    Public Const DeviceControlAssoc As Integer = -600
    Public Const EventsControlAssoc As Integer = -601

    ''' <summary>
    ''' Each is set when the module is first used; HostTime is the value that the $TIME, $DATE and
    ''' $DATETIME tokens format.
    ''' </summary>
    Public OrigHostTime As Date = Now
    Public HostTime As Date = Now
    Public LocalTime As Date = Now
    ''' <summary>
    ''' [$BATTERY] shows this value times 100, so 0.5 appears as 50.
    ''' </summary>
    Public BatteryPercent As Single


    ''' <summary>
    ''' The first find at or after start (0-based) in txt becomes value; the text before start is
    ''' left as it is.
    ''' </summary>
    Private Function ReplaceAt(ByVal txt As String, ByVal start As Integer, ByVal find As String, ByVal value As String) As String
        ' Replace with a start position drops everything before that position from its result, so
        ' the prefix is added back by hand. start + 1 turns the 0-based index into Replace's
        ' 1-based start, and the count of 1 limits the change to one match. Example: ReplaceAt("$A
        ' $A", 3, "$A", "x") gives "$A " & "x" = "$A x".
        Return txt.Substring(0, start) & Replace(txt, find, value, start + 1, 1)
    End Function

    Public Function ReplacementVars(ByVal txt As String) As String
        Dim cnt As Integer

        ' Nothing and an empty string both give an empty string at once.
        If txt Is Nothing Then Return ""
        If txt = "" Then Return ""

        ' Fixed tokens are swapped for every occurrence before the bracketed token loop below ever
        ' sees the text.
        txt = Replace(txt, "[$BATTERY]", (BatteryPercent * 100).ToString)

        'default to zipcode from location if can't access other
        If Util.AppData.Zipcode = "" Then
            txt = Replace(txt, "[$ZIPCODE]", "03110")
        Else
            txt = Replace(txt, "[$ZIPCODE]", Util.AppData.Zipcode)
        End If

        ' These two names are matched without brackets; with a start of 1 and a count of 1, only
        ' the first $LOCATION2 is replaced.
        txt = Replace(txt, "$LOCATION1", Util.LocationLabel1)
        txt = Replace(txt, "$LOCATION2", Util.LocationLabel2, 1, 1)

        txt = Replace(txt, "[$LONGITUDE]", Util.Longitude)
        txt = Replace(txt, "[$LATITUDE]", Util.Latitude)

        ' With no key set, [$WEATHERAPIKEY] stays, and the loop below treats it as an unknown name
        ' and leaves $WEATHERAPIKEY without brackets.
        If Util.WeatherAPIKey <> "" Then
            txt = Replace(txt, "[$WEATHERAPIKEY]", Util.WeatherAPIKey)
        End If

        ' Replace gives Nothing once the text has become empty, for example when an empty location
        ' label was the whole text, so this guard keeps IndexOf below from failing.
        If txt Is Nothing Then Return ""

        Const ACTION As String = "$ELEMENT"
        Const ACTION_RSS As String = "$RSS"
        Const ACTION_REGEXREPLACE As String = "$REGEXREPLACE"
        Const ACTION_REGEXMATCH As String = "$REGEXMATCH"
        Const ACTION_SCRIPT As String = "$SCRIPT"
        Const ACTION_FREEMEM As String = "$FREEMEM"

        Const ACTION_TIME As String = "$TIME"
        Const ACTION_DATE As String = "$DATE"
        Const ACTION_DATETIME As String = "$DATETIME"

        Dim Value As String

        Dim ActionString_end As Integer
        Dim ActionString_start As Integer

        ' At most six tokens are resolved, one per pass. A Return inside a pass also stops every
        ' later token.
        For cnt = 0 To 5
            Try
                ' Start at beginning of string and walk entire string
                ActionString_start = txt.IndexOf("[" & "$")
                If ActionString_start = -1 Then 'No actions found
                    Return txt
                End If

                'Make sure another action isn't an argument of this one. We'll just recursively call this function until its gone.
                ActionString_start = txt.IndexOf("[" & "$", ActionString_start + 1)
                ' With two or more tokens the second is taken, so in "[$DATE=[$X]]" the inner
                ' "[$X]" is resolved before its outer token. With only one token, the first search
                ' is repeated.
                If ActionString_start = -1 Then 'then only one action found.
                    ActionString_start = txt.IndexOf("[" & "$")
                End If

                ' The first "]" after the start is only a first guess at the end; a "]" inside the
                ' parameter parentheses is handled below.
                ActionString_end = txt.IndexOf("]", ActionString_start)
                If ActionString_end = -1 Then
                    Return txt
                End If

                'The line has an end and a start. Make sure they aren't another action as a parameter
                Dim ParamEnd As Integer
                Dim ParamStart As Integer
                Dim NextParam As Integer
                Dim TestIndex As Integer

                ' Only a "(" before that first "]" counts as this token's parameter group.
                ' Example: in "[$REGEXMATCH=ab1->([0-9]+)]" the first "]" closes "[0-9]", which
                ' lies inside the group.
                ParamStart = txt.IndexOf("(", ActionString_start, ActionString_end - ActionString_start)
                If ParamStart <> -1 Then 'Yes, we found a parameter set

                    TestIndex = ParamStart
                    ' Finds the ")" that closes ParamStart: each nested "(" met before the current
                    ' ")" is skipped past its own ")" and the search goes on, so "(a(b)c)" ends at
                    ' its last ")". A nested "(" with no ")" ends the work.
                    Do
                        ParamEnd = txt.IndexOf(")", TestIndex)
                        NextParam = txt.IndexOf("(", TestIndex + 1)
                        If NextParam <> -1 Then
                            If NextParam < ParamEnd Then
                                NextParam = txt.IndexOf(")", NextParam)
                                If NextParam = -1 Then
                                    Return txt
                                End If
                                TestIndex = NextParam + 1
                            Else
                                Exit Do
                            End If
                        Else
                            Exit Do
                        End If
                    Loop While True

                    'Now test wether the found parameter set belongs to the action or is a subsequent action
                    If ActionString_end < ParamEnd Then 'New action in the parameter set
                        ' A "]" inside the group was taken as the end, so the end moves to the
                        ' first "]" after the closing ")"; in the example above it becomes the
                        ' final "]".
                        ActionString_end = txt.IndexOf("]", ParamEnd)
                        If ActionString_end = -1 Then
                            Return txt
                        End If
                    End If

                    If ParamStart < ActionString_end And ParamEnd > ActionString_end Then
                        ActionString_end = txt.IndexOf("]", ActionString_end + 1)
                        If ActionString_end = -1 Then
                            Return txt
                        End If
                    End If
                End If

                'Find The Action
                Dim strAction As String = ""
                Dim strActParms As String = ""
                Dim actString As String

                ' The first "=" splits the name from its parameters, so parameters may hold
                ' further "=" signs; a token without "=" has empty parameters.
                actString = txt.Substring(ActionString_start + 1, ActionString_end - ActionString_start - 1)
                If actString.IndexOf("=") <> -1 Then
                    strAction = actString.Substring(0, actString.IndexOf("="))
                    strActParms = actString.Substring(actString.IndexOf("=") + 1)
                Else
                    strAction = actString
                End If

                'Remove the replacement action from the string
                txt = ReplaceAt(txt, ActionString_start, "[" & actString & "]", strAction)

                ' This token alone has now become its bare name where its "[" was, and each case
                ' swaps the name there for the value, so an earlier token of the same name is left
                ' for a later pass. An unknown name just loses its brackets and is not picked up
                ' again, since it no longer contains "[$".
                Select Case strAction

                    ' Parameters must be exactly two "->" parts, which are passed to
                    ' Util.Get_HSButton_By_Name. Any failure in this case returns the text with
                    ' the bare $ELEMENT left in place.
                    Case ACTION 'Get the value of another control

                        'Local Variables
                        Dim hsb As HSButton
                        Dim x() As String = Split(strActParms, "->")

                        If UBound(x) <> 1 Then Return txt
                        hsb = Util.Get_HSButton_By_Name(x(0), x(1))
                        If hsb Is Nothing Then Return txt
                        If hsb.Data.WidgetType = widget_types.HS_Label Then
                            Try
                                Dim sb As New Text.StringBuilder
                                sb.Append(txt)
                                ' 8 is the length of "$ELEMENT", so only the name at this token's
                                ' position becomes the label's text.
                                sb = sb.Replace(ACTION, hsb.RealControl.Text, ActionString_start, 8)
                                txt = sb.ToString
                                Continue For
                            Catch ex As Exception
                                Return txt
                            End Try

                        ElseIf hsb.Data.WidgetType = widget_types.HS_TrackBar Then
                            Try
                                txt = ReplaceAt(txt, ActionString_start, ACTION, CType(hsb.RealControl, HSTrackBar).Value.ToString)
                                ' The text, now holding the bar's value, is run through the whole
                                ' routine again, and the current loop then carries on with that
                                ' result.
                                txt = ReplacementVars(txt)
                                Continue For
                            Catch ex As Exception
                                Return txt
                            End Try
                        Else
                            Return txt
                        End If

                    Case ACTION_RSS

                        Dim x() As String = Split(strActParms, "->")
                        ' Four "->"-separated parts are required. A non-numeric index or a failed
                        ' lookup gives an empty value.
                        If UBound(x) <> 3 Then Return txt
                        Dim DevName As String = x(0)
                        Dim StatName As String = x(1)
                        Dim SiteName As String = x(2)
                        Dim Index As String = x(3)
                        Dim ActionValue As String
                        Try
                            ActionValue = CStr(Util.Get_RSSData_StatusItem_to_Object(DevName, StatName, SiteName, CInt(Index), StatusType.Status_Text, "", ""))
                        Catch ex As Exception
                            ActionValue = ""
                        End Try
                        txt = ReplaceAt(txt, ActionString_start, ACTION_RSS, ActionValue)
                        Continue For

                        'Do a RegEx replace
                    Case ACTION_REGEXREPLACE

                        ' The parts are input, pattern and replacement, in that order. Fewer than
                        ' three parts makes x(2) throw, and the outer Catch returns the text. A
                        ' "->" inside the pattern also splits it.
                        Dim x() As String = Split(strActParms, "->")
                        Value = Regex.Replace(x(0), x(1), x(2))
                        txt = ReplaceAt(txt, ActionString_start, ACTION_REGEXREPLACE, Value)
                        Continue For

                        'Do a Regex Match
                    Case ACTION_REGEXMATCH

                        Dim x() As String = Split(strActParms, "->")

                        Dim Expression As String
                        Expression = x(1)

                        ' The pattern must be wrapped in parentheses, which lets the scan above
                        ' skip any "]" inside it; that outer pair is stripped before matching.
                        ' Example: "abc123->([0-9]+)" gives "123", and no match gives an empty
                        ' string. Without the parentheses nothing is replaced and the bare
                        ' $REGEXMATCH stays.
                        If Expression.StartsWith("(") And Expression.EndsWith(")") Then
                            Try
                                Expression = Expression.Remove(0, 1)
                                Expression = Expression.Remove(Expression.Length - 1, 1)

                                Value = Regex.Match(x(0), Expression).Value
                                txt = ReplaceAt(txt, ActionString_start, ACTION_REGEXMATCH, Value)

                            Catch ex As Exception
                                txt = ReplaceAt(txt, ActionString_start, ACTION_REGEXMATCH, "")
                            End Try
                        End If

                        Continue For


                    ' Parameters, when given, are a Format pattern applied to HostTime. Otherwise
                    ' $DATETIME uses CStr, while $TIME and $DATE use fixed patterns.
                    Case ACTION_DATETIME
                        If strActParms <> "" Then
                            txt = ReplaceAt(txt, ActionString_start, ACTION_DATETIME, Format(HostTime, strActParms))
                        Else
                            txt = ReplaceAt(txt, ActionString_start, ACTION_DATETIME, CStr(HostTime))
                        End If
                        Continue For

                    Case ACTION_TIME
                        If strActParms <> "" Then
                            txt = ReplaceAt(txt, ActionString_start, ACTION_TIME, Format(HostTime, strActParms))
                        Else
                            txt = ReplaceAt(txt, ActionString_start, ACTION_TIME, Format(HostTime, "hh:mm tt"))
                        End If
                        Continue For

                    Case ACTION_DATE
                        If strActParms <> "" Then
                            txt = ReplaceAt(txt, ActionString_start, ACTION_DATE, Format(HostTime, strActParms))
                        Else
                            txt = ReplaceAt(txt, ActionString_start, ACTION_DATE, Format(HostTime, "MMMM d yyyy"))
                        End If
                        Continue For

                        'Run a script with a dim param dim as string and return value is result
                    Case ACTION_SCRIPT
                        ' With no script named, the bare $SCRIPT is left and the next pass starts.
                        If strActParms = "" Then Continue For
                        ' The script's Main is run with an empty argument, and its result takes
                        ' the place of the name.
                        txt = ReplaceAt(txt, ActionString_start, ACTION_SCRIPT, Util.RunHSScript(strActParms, "Main", ""))
                        Continue For


                    Case ACTION_FREEMEM
                        ' The available physical memory from OpenNETCF takes the place of the
                        ' name; the pass then ends like the others.
                        txt = ReplaceAt(txt, ActionString_start, ACTION_FREEMEM, OpenNETCF.WindowsCE.MemoryManagement.AvailablePhysicalMemory.ToString)
                End Select

            Catch ex As Exception
                ' An exception anywhere in the pass, such as a bad $REGEXREPLACE pattern, returns
                ' the text as it stands, with the current token possibly already reduced to its
                ' bare name.
                Return txt
            End Try

        Next

        ' Reached only after six passes; any token not yet resolved stays in the result.
        Return txt
    End Function

End Module
