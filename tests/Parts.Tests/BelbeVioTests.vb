''' <summary>
''' Checks that a ThermSensor's Supports_5OpStatus follows Current_OpStatus, and that setting it
''' rewrites the status: True gives Not_Calling, and False gives Unsupported, which then reads back
''' False.
''' </summary>
Public Class BelbeVioTests
    <Fact>
    Public Sub Supports_5OpStatus_FollowsOpStatus()
        Dim s As New BelbeVio.ThermSensor
        Assert.False(s.Supports_5OpStatus)
        s.Current_OpStatus = BelbeVio.ThermSensor.ThermCalling.Calling_Heat_Cool
        Assert.True(s.Supports_5OpStatus)
        s.Supports_5OpStatus = True
        Assert.Equal(BelbeVio.ThermSensor.ThermCalling.Not_Calling, s.Current_OpStatus)
        s.Supports_5OpStatus = False
        Assert.Equal(BelbeVio.ThermSensor.ThermCalling.Unsupported, s.Current_OpStatus)
        Assert.False(s.Supports_5OpStatus)
    End Sub
End Class
