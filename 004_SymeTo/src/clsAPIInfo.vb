#Region "Panel Properties"

<Serializable()>
Public Class WidgetProp_ProgressBar : Inherits WidgetProps
    Public MemberOfGroupName As String = ""
    ''' <summary>
    ''' Colors are kept as ARGB integers so the record can serialize. Color.Empty.ToArgb is 0, but
    ''' Color.FromArgb(0) gives transparent black rather than Color.Empty, so test for 0 where "no
    ''' color" matters.
    ''' </summary>
    Public ForeColor As Integer = System.Drawing.Color.Empty.ToArgb
    Public BackColor As Integer = System.Drawing.Color.Empty.ToArgb
    Public ForeColorSelected As Integer = System.Drawing.Color.Empty.ToArgb
    Public BackColorSelected As Integer = System.Drawing.Color.Empty.ToArgb
    Public _Orientation As Orientation
    Public _BorderStyle As BorderStyle = BorderStyle.FixedSingle
    Public Maximum As Integer = 100
    Public Minimum As Integer = 0
    Public Value As Integer
End Class

<Serializable()>
Public Class WidgetProp_TrackBar : Inherits WidgetProps
    Public MemberOfGroupName As String = ""
    Public _Orientation As Orientation
    Public _SmallChange As Integer = 1
    Public _TickFrequency As Integer = 5
    Public _TickStyle As TickStyle = TickStyle.BottomRight
    Public _TrackRealtime As Boolean
    Public Maximum As Integer = 100
    Public Minimum As Integer = 0

    Public ForeColor As Integer = System.Drawing.Color.Empty.ToArgb
    Public BackColor As Integer = System.Drawing.Color.Empty.ToArgb

    Public PointerImageFile As String = ""
    Public BackImageFile As String = ""
    Public ImageFile As String = ""
    Public _InvertMinMax As Boolean = False
    Public _UpLimit As Integer = 0
    Public _DnLimit As Integer = 0
    Public _InitialValue As Integer = 50
End Class


<Serializable()>
Public Class WidgetProp_Frame : Inherits WidgetProps
    Public Text As String = "Frame"
    Public MemberOfGroupName As String = ""

    Public FontName As String = "Arial"
    Public FontSize As Single = 10
    Public FontStyle As System.Drawing.FontStyle = Drawing.FontStyle.Regular
    Public FontColor As Integer = System.Drawing.Color.Black.ToArgb
    Public FontNameSelected As String = "Arial"
    Public FontSizeSelected As Single = 10
    Public FontStyleSelected As System.Drawing.FontStyle = Drawing.FontStyle.Bold
    Public FontColorSelected As Integer = System.Drawing.Color.Black.ToArgb
    ''' <summary>
    ''' Transparent is stored as &amp;H00FFFFFF, not 0, so it does not compare equal to Empty.
    ''' </summary>
    Public BackColor As Integer = System.Drawing.Color.Transparent.ToArgb
    Public BackColorSelected As Integer = System.Drawing.Color.Transparent.ToArgb

    Public BackImageFile As String = ""
    Public BackImageFileSelected As String = ""
End Class


<Serializable()>
Public Class WidgetProp_TextBox : Inherits WidgetProps
    Public Text As String = ""
    Public MemberOfGroupName As String = ""
    Public FontName As String = "Arial"
    Public FontSize As Single = 10
    Public FontStyle As System.Drawing.FontStyle = Drawing.FontStyle.Regular
    Public FontColor As Integer = System.Drawing.Color.Black.ToArgb
    Public TextAlign As Integer = ContentAlignment.MiddleLeft
    Public BackColor As Integer = System.Drawing.Color.Empty.ToArgb
    Public LengthMax As Integer = 255
    Public MultiLine As Boolean = False
    Public PasswordChar As String = "*"
    Public UsePasswordChar As Boolean = False
    Public UseOnScreenInputPanel As Boolean = False
    Public WordWrap As Boolean = True
    Public StripCRLF As Boolean = True
    Public EnterIsChange As Boolean = True
    Public IgnoreChange As Boolean = False
End Class

<Serializable()>
Public Class WidgetProp_Group : Inherits WidgetProps
    Public ActAsOne As Boolean = False
    Public GroupName As String = ""
    Public DeviceType As String = ""
    ''' <summary>
    ''' 0 is the same stored value that Color.Empty.ToArgb gives in the other records.
    ''' </summary>
    Public BackColor As Integer = 0
    Public MemberOfGroupName As String = ""
    ''' <summary>
    ''' Runtime-only link to the on-screen panel. Neither serializer writes it, so it must be set
    ''' again after loading.
    ''' </summary>
    <NonSerialized(), Xml.Serialization.XmlIgnore()> Public PanelControl As Object      'Actually Panel
    ''' <summary>
    ''' Binary deserialization skips field initializers, so after loading that way this list is
    ''' Nothing and must be recreated before use. XML deserialization runs the constructor and gets
    ''' an empty list.
    ''' </summary>
    <NonSerialized(), Xml.Serialization.XmlIgnore()> Public WidgetCollection As New ArrayList

    Public BackImageFile As String = ""
    Public BackgroundImageLayout As Integer = ImageFormatTypes.Stretched
    Public _BorderStyle As BorderStyle = BorderStyle.None
End Class

#End Region


#Region "Functional Utility Classes"

#Region "clsAPIDevice"


' Holds the dev_status_code type from BravoBex's plug-ins interop interface
Friend Class CAPIStatus
    Public Status As String = ""
    Public ImageFile As String = ""
End Class

Friend Class CAPIControl
    Public Label As String
    Public ControlType As CAPIControlType
    Public ControlValue As Object
    Public ControlData As Object
End Class

Friend Class DeviceInfo
    Public Name As String
    Public Location As String
    Public Location2 As String
    Public hc As String
    Public dc As String
    Public ref As Integer
    Public can_dim As Boolean
    Public misc As Integer
    Public Status As CAPIStatus
    Public Value As Double
    Public dev_type_string As String
    Public Control As New List(Of CAPIControl)
    Public Plugin As String

End Class


#End Region


#Region "MusicPlayers Utility Classes"

Friend Class EventInfo
    Public Name As String
    Public Group As String
    Public EvRef As Integer
    Public Misc As Integer
    Public Misc2 As Integer
    Public LastRan As Date
End Class

Friend Class MusicInfo
    Public a0_PINum As Integer              '0=Squeezebox Plugin, 1=Rhythmbox Plugin
    Public a0_PlugName As String            'Unique Plugin Name
    Public a0_APINum As Integer             'LMS Response Stream Number (if empty/0 then ignore it)
    Public a0_MusicName As String           'LMS ADD this
    Public b00_PlayerState As util2.player_state_values   'Play, pause, stop (1=Play, 2=Pause, 3=Stop)
    Public b01_Volume As Integer = -1       '0%-100% -1 = Unknown
    Public b02_PlayerPosition As Integer    'Seconds into a song
    Public b03_Track_Stream_Title As String = ""
    Public b04_Album_Name As String = ""
    Public b05_Artist_Name As String = ""
    Public b06_Album_Art_File As String = "" 'Returned as a URL to the Album Art(Now Playing Plug UDS)
    Public b06_Album_Art_Image As System.Drawing.Image
    Public b07_PlayerMute As Boolean        'Mute = True, Not = false, Play = True/False (not ST)
    Public b08_Shuffle As util2.shuffle_modes = util2.shuffle_modes.notset   '0=off, 1=random Track, 2=random Album, 3=and Not singles
    Public b09_Repeat As util2.repeat_modes = util2.repeat_modes.notset      '0=Off, 1=Song, 2 =Playlist, 3='Current Playlist Qty' (ie 5 we only play these 5 files then stop)
    Public c10_Track_Length As Integer      'Track Length (Duration in seconds)
    Public c11_Year_Recorded As Integer     'ST = YYYYMMDD
    Public c12_User_Rating As Integer       '0=No rating, Else this is a starlevel (0-5 or 1-5 or 0=unset )
    ''' <summary>
    ''' A time-only literal means midnight on 1 January 0001. That is also the default Date value,
    ''' so an unset date looks the same as this default.
    ''' </summary>
    Public c13_Last_Played As Date = #12:00:00 AM#    'Last time played ST=2009-02-03T03:56:29Z (Date)
    Public c14_Times_Played As Integer      'This is the Play Count in iTunes (how many times we have played this track)
    Public c15_Sample_Rate As Integer       'ST=44100 Stereo-2, Rate/Chan ie 16Bit @ 44.1khz=44100
    Public c16_Bit_Rate As Integer          'ST=13257442 (decimal form)
    Public c17_Comment As String = ""       'SB just returns a bunch of xx's'(lots of them, at least 256 characters)
    Public c18_Lyrics As String = ""        'Lyrics are usually not supplied with the file
    Public LastAlbum As String = ""
    Public Last_Track_Stream_Title As String = ""

    ''' <summary>
    ''' Any failure of the refresh is swallowed, so callers get no sign that the fields here were
    ''' not updated.
    ''' </summary>
    Public Sub UpdateStatus()
        Try
            Util.UpdateMusicPlayerInfo(a0_PlugName, a0_APINum, True)
        Catch ex As Exception

        End Try
    End Sub
End Class

Friend Class MusicZones
    Public PlugName As String
    Public Zones As Integer         'Total # of zones on all services???
    Public ZoneNames() As String    'Names of each zone

End Class

Friend Class Current_Playlist
    Public Track As String = ""
    Public Artist As String = ""
    Public Album As String = ""
    Public Length As String = ""
End Class
#End Region

#End Region


#Region "Database Utility Classes"

Friend Class ActionBox     'Each control with an action has this 
    Public ActionObject As Object
    Public ActionData As Object
End Class

Friend Class ActionScriptBox    'Each control that has an action script has this
    Public ScriptName As String = ""
    Public ScriptProc As String = "Main"
    ''' <summary>
    ''' An upper bound of 9 gives ten slots, indexes 0 through 9, which the loop below covers.
    ''' </summary>
    Public Parms(9) As HSButton

    Public Sub New()
        For i As Integer = 0 To 9
            Parms(i) = Nothing
        Next
    End Sub
End Class

Friend Class ActionTextAppend
    Public AppendText As String = ""
End Class

Friend Class Thermostat
    Public PlugName As String = ""
    Public ThermName As String = ""
    Public ThermLocation As String = ""
    Public ThermNumber As Integer 'This is the UNIQUE CPLID of the thermostat itself (base 0)
    Public NumSensors As Integer
    Public Sensors As New SortedList    '(Of sensor#, Sensor) (Sensor is HTPCCPLThermSensor)

    ''' <summary>
    ''' Errors are discarded, so callers get no sign of a failed refresh for this sensor.
    ''' </summary>
    Public Sub UpdateStatus(ByVal SensorNumber As Integer)
        Try
            Util.Get_ThermostatStatus_FromBravoBex(PlugName, ThermNumber, SensorNumber)
        Catch
        End Try
    End Sub

End Class

Friend Class ThermSensor
    Public SensPlugName As String = ""    'Plugin this device belongs to
    Public SensThermNumber As Integer   'This is the high order part of a THERMCQCLID, the low order byte is the sensor#
    Public SensNumber As Integer

    'Capability flags
    Public Supports_0CoolSet As Boolean
    Public Supports_1DirectSet As Boolean
    Public Supports_2Hold As Boolean
    Public Supports_3HoldOverride As Boolean
    Public Supports_4Aux As Boolean
    ''' <summary>
    ''' Derived from Current_OpStatus rather than stored. It is True for Calling_Heat_Cool or
    ''' Not_Calling. A new sensor reads False, because Current_OpStatus starts at 0, which is no
    ''' ThermCalling member.
    ''' </summary>
    Property Supports_5OpStatus As Boolean
        Get
            If Current_OpStatus = ThermCalling.Calling_Heat_Cool Or Current_OpStatus = ThermCalling.Not_Calling Then Return True
            Return False
        End Get
        Set(value As Boolean)
            ' Setting True replaces a Calling_Heat_Cool state with Not_Calling, so set the
            ' capability before recording the current call state.
            If value Then Current_OpStatus = ThermCalling.Not_Calling Else Current_OpStatus = ThermCalling.Unsupported
        End Set
    End Property

    ''' <summary>
    ''' Assigning Unsupported here also turns Supports_5OpStatus off, so the two cannot be set
    ''' independently.
    ''' </summary>
    Public Current_OpStatus As ThermCalling
    Public NumSetbacks As Integer

    'Value flags
    Public Current_Temp As Double
    Public Current_HeatSet As Double
    Public Current_CoolSet As Double
    Public Current_Set_Mode As Mode  'Don't save enums, but this provides readable code
    Public Current_Op_Mode As Mode
    Public Current_Fan_Set As FanMode
    Public Current_Fan As FanMode
    Public Current_Hold_Set As HoldMode


    ''' <summary>
    ''' -1 marks a mode the sensor lacks. A new record holds 0, which is Off.
    ''' </summary>
    Public Enum Mode
        Unsupported = -1
        Off = 0
        Heat = 1
        Cool = 2
        Auto = 3
        Aux = 4
    End Enum

    Public Enum ThermCalling
        Unsupported = -1
        Calling_Heat_Cool = 1
        Not_Calling = 2
    End Enum

    ''' <summary>
    ''' There is no Unsupported member here, so a new record reads Auto.
    ''' </summary>
    Public Enum FanMode           'Don't save enums, but this provides readable code
        Auto = 0
        Fan_On = 1
    End Enum

    ''' <summary>
    ''' A new record holds 0, which is Off_Hold, not Unsupported.
    ''' </summary>
    Public Enum HoldMode
        Unsupported = -1
        Off_Hold = 0
        Holding = 1
    End Enum

End Class

#End Region
