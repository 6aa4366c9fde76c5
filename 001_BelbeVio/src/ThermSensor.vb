Friend Class ThermSensor
    Public SensPlugName As String = ""                        'Name of the plugin for this sensor (Insteon, Lutron, TemplThermostat...)
    Public SensThermNumber As Integer                       'Thermostat Number as according to thermostat control (Main, Upstairs, Basement, Apt, etc...)
    Public SensNumber As Integer                            'Sensor number according to the thermostat (Internal, External, Remote1, Remote2, etc...)
    'Sensor Supported Features
    Public Supports_0CoolSet As Boolean                     'Returns true if this sensor has a working getFirstCoolSet function
    Public Supports_1DirectSet As Boolean                   'Returns true if this sensor has a working setTemp function
    Public Supports_2Hold As Boolean                        'Returns true if this sensor supports hold control
    Public Supports_3HoldOverride As Boolean                'Returns true if this sensor shares the same setback level as other main thermostats.. Essentially, when changing temperature settings, make sure to set only the thermostat of this sensor.
    Public Supports_4Aux As Boolean                         'Returns true if this sensor supports auxilary modes
    Public Property Supports_5OpStatus() As Boolean
        'Supports_5OpStatus is not stored as a field; it is derived from Current_OpStatus. If one of the two
        'valid entries is found (Heating/Cooling or Not Calling), the Therm supports Op Status and this value is true.
        'Setting it to false marks Current_OpStatus as Unsupported.
        Get
            ' A new sensor starts with Current_OpStatus at 0, which matches no ThermCalling
            ' member, so this reads False until a status is assigned.
            If (Current_OpStatus = ThermCalling.Calling_Heat_Cool Or Current_OpStatus = ThermCalling.Not_Calling) Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            If (Value) Then
                ' Setting True overwrites the current status, so a Calling_Heat_Cool reading
                ' becomes Not_Calling until the next update.
                Current_OpStatus = ThermCalling.Not_Calling
            Else
                Current_OpStatus = ThermCalling.Unsupported
            End If
        End Set
    End Property
    'Thermostat Generic Attributes 
    Public NumSetbacks As Integer
    Public Current_Temp As Double
    Public Current_HeatSet As Double
    Public Current_CoolSet As Double
    ''' <summary>
    ''' Enum fields start at 0, so a new sensor reads Off modes, Auto fan and Off_Hold rather than
    ''' Unsupported until they are set.
    ''' </summary>
    Public Current_Set_Mode As Mode
    Public Current_Op_Mode As Mode
    Public Current_OpStatus As ThermCalling
    Public Current_Fan_Set As FanMode
    Public Current_Fan As FanMode
    Public Current_Hold_Set As HoldMode

    Public Enum Mode
        Unsupported = -1
        Off = 0
        Heat = 1
        Cool = 2
        Auto = 3
        Aux = 4
    End Enum

    ''' <summary>
    ''' No member has value 0; Supports_5OpStatus treats anything other than 1 or 2 as unsupported.
    ''' </summary>
    Public Enum ThermCalling
        Unsupported = -1
        Calling_Heat_Cool = 1
        Not_Calling = 2
    End Enum

    Public Enum FanMode
        Auto = 0
        Fan_On = 1
    End Enum

    Public Enum HoldMode
        Unsupported = -1
        Off_Hold = 0
        Holding = 1
    End Enum

End Class
