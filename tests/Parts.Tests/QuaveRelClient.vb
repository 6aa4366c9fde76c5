Imports QuaveRel

''' <summary>
''' The desktop client in this process, joined as its start joins it: connection, data, the
''' panel.xml project on screen, and taps on its widgets.
''' </summary>
Public Module QuaveRelClient
    Public ReadOnly Project As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "panel.xml")

    ''' <summary>
    ''' Connects to the stand-in and loads its data, as Startup does after the settings check.
    ''' </summary>
    Public Sub Connect(ByVal server As StandIn)
        Pump.Tick = AddressOf Util.Device_Change_Proc
        server.Skip()
        If Util.CheckServer() AndAlso Util.ServerPort = server.Port Then Exit Sub
        ' The start form's window carries the server's pushes over to the test's thread, as in the program.
        If Util.gStartup Is Nothing Then Dim h = New Startup().Handle
        Util.gStartup.tmrConnect.Enabled = False
        Util.InitVars()
        Util.RootPath = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "skins-" & Guid.NewGuid.ToString("N"))).FullName
        Util.ServerLocation = "127.0.0.1"
        Util.ServerPort = server.Port
        Util.ClientName = "tests"
        Assert.Equal("", NetUtil.Start_Client_Connection())
        Assert.Equal("", Util.Get_AllData_FromBravoBex())
        Util.StartingUp = False
    End Sub

    ''' <summary>
    ''' Loads panel.xml and shows its main screen.
    ''' </summary>
    Public Function ShowPanel() As ScreenFormReal
        Util.gStartup.CloseAllScreens()
        Util.LoadConfigFromFile(Project, False)
        Util.gStartup.Show_Screens()
        Return Screen("Main")
    End Function

    Public Function Screen(ByVal title As String) As ScreenFormReal
        For Each s As ScreenForm In Util.ScreenCollection
            If s.ScreenData.ScreenTitle = title Then Return s.ActiveForm
        Next
        Return Nothing
    End Function

    Public Function Widget(ByVal name As String, Optional ByVal screenName As String = "Main") As HSButton
        Return Util.Get_HSButton_By_Name(screenName, name)
    End Function

    ''' <summary>
    ''' A finger's press and release on the widget's control.
    ''' </summary>
    Public Sub Tap(ByVal name As String, Optional ByVal screenName As String = "Main")
        Dim c As Control = Widget(name, screenName).RealControl
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)
        For Each m As String In {"OnMouseDown", "OnMouseUp"}
            GetType(Control).GetMethod(m, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {e})
        Next
    End Sub
End Module
