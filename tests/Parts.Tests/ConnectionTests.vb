Imports QuaveRel

''' <summary>
''' The client's connection layer (issue 4), through the desktop client against the stand-in.
''' </summary>
<Collection("clients")>
Public Class ConnectionTests
    Private ReadOnly Server As StandIn

    Public Sub New(ByVal s As StandIn)
        Server = s
        Connect(Server)
    End Sub

    <Fact>
    Public Sub Start_LoadsDevicesEventsThermostatsAndMusic()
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
        ShowPanel()
        Tap("LightOn")
        Server.WaitFor("DEVICECONTROL 12|1|On|100")
        Pump.Until(Function() Widget("LightStatus").RealControl.Text = "On")
        Tap("LightOff")
        Pump.Until(Function() Widget("LightStatus").RealControl.Text = "Off")
    End Sub
End Class
