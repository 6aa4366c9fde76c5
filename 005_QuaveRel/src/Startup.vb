Imports system.xml
Imports system.IO
Imports System.Reflection
Public Class Startup
    Inherits System.Windows.Forms.Form
    Friend messageForm As FrmMessage4
    Dim UPNPObj As UPNP

    Public NeedToReloadDataFromBravoBex As Boolean

    Declare Function OpenIcon Lib "user32" (ByVal hwnd As IntPtr) As Integer
    Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As IntPtr) As Integer

    Public Sub New()
        InitializeComponent()
        gStartup = Me
    End Sub

#Region "Close Screen/Exit Procedures"

    'this is how other threads can request a close of this form and exit of the program. Required delegate as well
    Sub Get_Outta_Here()
        If Me.InvokeRequired Then
            ' Invoke is synchronous, so the calling thread waits here until Get_Outta_Here_Real runs. That
            ' never returns, because End stops the process.
            Me.Invoke(New Get_Outta_Here_Delegate(AddressOf Get_Outta_Here_Real))
        Else
            Get_Outta_Here_Real()
        End If
    End Sub
    Private Sub Get_Outta_Here_Real()
        Try
            ' Any error from Close is ignored, so End is always reached and the process
            ' terminates.
            Me.Close()
        Catch ex As Exception

        End Try
        End
    End Sub
    Delegate Sub Get_Outta_Here_Delegate()

    
#End Region

#Region "Configuration Procedures"

    'reload a configuration
    Sub ReloadConfig(ByVal configname As String)
        If Me.InvokeRequired Then
            Me.Invoke(New ReloadConfigDelegate(AddressOf ReloadConfigReal), New Object() {configname})
        Else
            ReloadConfigReal(configname)
        End If
    End Sub
    Delegate Sub ReloadConfigDelegate(ByVal configname As String)

    Public WithEvents tmrConnect As New System.Windows.Forms.Timer

    'shutdown the connection timer so the app can quit
    Sub tmrConnect_Shutdown()
        ' Once this runs the tick handler is no longer raised, and the field is Nothing.
        Try
            tmrConnect.Enabled = False
            tmrConnect.Dispose()
            tmrConnect = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Private Sub LockScreenLocation()
        Dim newtop, newleft As Integer
        Dim newoffsettop, newoffsetleft As Integer
        Dim formtop, formleft As Integer
        Dim form As ScreenFormReal
        Try
            ' The settings are converted to Integer here. A value that will not convert throws,
            ' and the method then leaves every form where it is.
            newtop = Settings("LockTop", False, Boolean.FalseString)
            newleft = Settings("LockLeft", False, Boolean.FalseString)
        Catch ex As Exception
            Exit Sub
        End Try

        For Each form In ScreenCollectionReal
            If form.Visible Then
                ' The offsets cancel out, so every visible form lands exactly at LockTop/LockLeft.
                ' For example, InitialTop 50 and LockTop 0 give an offset of -50, which makes Top
                ' 0.
                newoffsettop = newtop - form.InitialTop
                newoffsetleft = newleft - form.InitialLeft
                formtop = form.InitialTop + newoffsettop
                formleft = form.InitialLeft + newoffsetleft
                form.Top = formtop
                form.Left = formleft
            End If
        Next

    End Sub

    ' run once every guess 30 seconds, when connected to HS, get the latest data and update all devices
    Private Sub tmrConnect_Elapse(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrConnect.Tick
        Dim r As String = ""

        If Settings("LockPosition", Boolean.TrueString, Boolean.FalseString) Then
            LockScreenLocation()
        End If

        ' The timer stays off while this tick runs, because a reconnect, a full data load or the
        ' DoEvents inside CloseAllScreensReal can take longer than the interval. Without this a
        ' second tick could start inside the first.
        tmrConnect.Enabled = False

        ' While shutting down, the timer is disposed and never re-enabled, so no further ticks
        ' happen.
        If Util.ShuttingDown Then
            tmrConnect.Dispose()
            tmrConnect = Nothing
            Exit Sub
        End If

        If NetConfigOpen = False And DisableMainTimer = False Then
            Try
                ' An empty string means no reload is pending. The cache is emptied and all screens
                ' are closed before the new configuration loads. The request is cleared
                ' afterwards, so each request is handled only once.
                If Util.ReloadConfigFile <> "" Then
                    'reload config file here
                    Try
                        If System.IO.Directory.Exists(Util.RootPath & "\cache") Then
                            Try
                                RecursiveDelete(Util.RootPath & "\cache", True)
                            Catch ex As Exception
                            End Try
                        End If
                    Catch ex As Exception
                    End Try
                    CloseAllScreens()
                    ReloadConfigReal(Util.ReloadConfigFile)
                    Util.ReloadConfigFile = ""
                End If


                If CheckServer() = False Then
                    DisplayOverlayText("Disconnected From BravoBex", New TimeSpan(0, 0, 30), False)
                    'if we aren't currently connected to the server, try to reconnect
                    r = Start_Client_Connection() 'if we made a new connection, try to get a full data dump
                    ' Start_Client_Connection returns error text. Nothing or blank means it
                    ' connected, so Nothing is turned into "" before Trim is called.
                    If r Is Nothing Then r = ""
                    If r.Trim = "" Then ' we're connected 
                        diagnostics.Debug.WriteLine("--------------does bravobex have rss data? " & HSDevices.ContainsKey("-50") & "--------------")
                        Connected = True
                        ' we just connected, get the data, otherwise the bravobex thread will do it on a call from the bravobex
                        Try
                            ' do a full update if we have reconnected, otherwise the bravobex thread will do it
                            r = Get_AllData_FromBravoBex()
                            ' The cached RSS data is cleared and devices are refreshed only after
                            ' the full reload succeeds.
                            If r.Trim = "" Then
                                ClearRSSDataCache()
                                Force_HSDevice_Update("")
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Else
                    ' The flag is cleared before the load. A failed load is therefore not retried
                    ' on later ticks unless something sets the flag again.
                    If NeedToReloadDataFromBravoBex Then
                        NeedToReloadDataFromBravoBex = False
                        diagnostics.Debug.WriteLine("--------completeing Get All data at " & Now.ToString())
                        r = Get_AllData_FromBravoBex()
                        diagnostics.Debug.WriteLine("--------******* completed get all data at " & Now.ToString())
                        If r.Trim = "" Then
                            Force_HSDevice_Update("")
                        End If
                    End If


                End If

                CheckReturnToMainScreen()
                Try
                    util2.BatteryPercent = System.Windows.Forms.SystemInformation.PowerStatus.BatteryLifePercent
                Catch ex As NotImplementedException
                    ' Mono has no power status; the battery level stays as it was.
                End Try

            Catch ex As Exception
                ' The timer is still disabled here, so no tick runs until the user dismisses this
                ' box. Polling then resumes on the 30 second schedule.
                MsgBox("Error in tmrConnect_Elapse: " & ex.Message)
            End Try
        End If

        ' Every tick ends by resetting the interval to 30 000 ms, so SetConnectionTimer changes
        ' only the next wait. For example, SetConnectionTimer(2000) gives one tick two seconds
        ' later, and every tick after that is 30 seconds apart again.
        tmrConnect.Interval = TimeSpan.FromSeconds(30).TotalMilliseconds 'reset the connection timer to ever 30 seconds
        tmrConnect.Enabled = True

    End Sub

    Public Sub SetConnectionTimer(ByVal ms As Integer)
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New SetConnectionTimer_Delegate(AddressOf SetConnectionTimerReal), New Object() {ms})
            Else
                SetConnectionTimerReal(ms)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Delegate Sub SetConnectionTimer_Delegate(ByVal ms As Integer)
    ''' <summary>
    ''' Disabling before changing Interval restarts the countdown from now.
    ''' </summary>
    Sub SetConnectionTimerReal(ByVal ms As Integer)
        Try
            tmrConnect.Enabled = False
            tmrConnect.Interval = ms
            tmrConnect.Enabled = True
        Catch ex As Exception
        End Try
    End Sub

    Public Sub ShowIt()
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New Show_Delegate(AddressOf ShowItLocal))
            Else
                ShowItLocal()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ShowItLocal()
        If Not messageForm Is Nothing Then
            messageForm.Visible = True
            messageForm.BringToFront()
            messageForm.Show()
        End If

    End Sub
    Delegate Sub Show_Delegate()

    'called from bravobex to display a message on the screen
    Public Sub Broadcast(ByVal sMsg As String, ByVal T As TimeSpan)
        ' ShuttingDown is checked both before and after the call is marshalled, because it can
        ' change while the call waits for the UI thread.
        If ShuttingDown Then Exit Sub
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New BroadcastDelegate(AddressOf Broadcast_Local), New Object() {sMsg, T})
            Else
                Broadcast_Local(sMsg, T)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Broadcast_Local(ByVal sMsg As String, ByVal T As TimeSpan)
        If ShuttingDown Then Exit Sub
        Dim secs As Integer
        Try
            Try
                ' TotalSeconds is a Double, and assigning it to Integer rounds to even, so 2.5
                ' seconds becomes 2 and 3.5 becomes 4. A span too large for Int32 throws and is
                ' shown with 0 seconds.
                secs = T.TotalSeconds
            Catch ex As Exception
                secs = 0
            End Try

            ShowMessage(sMsg, secs, Me)
        Catch ex As Exception

        End Try
    End Sub
    Delegate Sub BroadcastDelegate(ByVal sMsg As String, ByVal T As System.TimeSpan)

    Public Sub ClientAction(ByVal cmd As String)
        If ShuttingDown Then Exit Sub
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New ClientActionDelegate(AddressOf ClientAction_Local), New Object() {cmd})
            Else
                ClientAction_Local(cmd)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub ClientAction_Local(ByVal cmd As String)
        If ShuttingDown Then Exit Sub
        Try
            HandleClientAction(cmd)
        Catch ex As Exception
        End Try
    End Sub
    Delegate Sub ClientActionDelegate(ByVal cmd As String)

    Public Sub CloseAllScreens()
        If Me.InvokeRequired Then
            Me.Invoke(New CloseAllScreensDelegate(AddressOf CloseAllScreensReal))
        Else
            CloseAllScreensReal()
        End If
    End Sub

    Private Sub CloseAllScreensReal()
        Dim button As HSButton, button2 As HSButton
        Dim aScreen As ScreenForm
        Dim form As ScreenFormReal

        Try
            ' Screens are emptied under screenLockObj so other threads do not walk
            ' ScreenCollection while it is being torn down.
            SyncLock screenLockObj 'lock the screen collection so no other threads can play with it while we are using it here
                For Each aScreen In ScreenCollection
                    If Not aScreen.ActiveForm Is Nothing Then
                        aScreen.ActiveForm.Hide()

                        Try
                            ' Image references are dropped first, including those of widgets
                            ' inside groups, before the control lists are cleared.
                            For Each button In aScreen.HSControls 'cycle through all the controls on the form
                                button.SelectedImage = Nothing
                                button.UnSelectedImage = Nothing
                                If button.Data.WidgetType = widget_types.WidgetGroup Then
                                    For Each button2 In button.Data.wp_Group.WidgetCollection
                                        button2.SelectedImage = Nothing
                                        button2.UnSelectedImage = Nothing
                                        button2 = Nothing
                                    Next
                                End If
                                button = Nothing
                            Next
                        Catch ex As Exception
                        End Try

                        aScreen.HSControls.Clear()
                        aScreen.ScreenData = Nothing
                        aScreen.SFDevicesUsed = Nothing
                        aScreen.backgroundImage = Nothing
                        aScreen.ActiveForm = Nothing
                        aScreen = Nothing
                    End If

                Next

                ScreenCollection.Clear()
            End SyncLock
        Catch ex As Exception
        End Try

        For Each form In ScreenCollectionReal
            Try
                form.Controls.Clear()
                form.HSControls.Clear()
                form.ScreenData = Nothing
                form.Dispose()
            Catch ex As Exception
            End Try
        Next
        ScreenCollectionReal.Clear()    ' clear contents of real form collection
        imagecache.Clear()
        ' DoEvents lets the queued hide and dispose messages run before the caller continues, for
        ' example before a new configuration loads.
        System.Windows.Forms.Application.DoEvents()
    End Sub
    Delegate Sub CloseAllScreensDelegate()
#End Region

#Region "Load and Configuration options"

    Private Sub BackFormTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles BackFormTimer.Tick
        BackForm.Visible = False
    End Sub

    Private WithEvents BackFormTimer As New System.Windows.Forms.Timer
    Public BackForm As System.Windows.Forms.Form
    Public BackFormLabel As System.Windows.Forms.Label
    Public Sub BackFormMessage(ByVal msg As String)
        If Me.InvokeRequired Then
            Me.Invoke(New BackFormMessageRealDelegate(AddressOf BackFormMessageReal), New Object() {msg})
        Else
            BackFormMessageReal(msg)
        End If
    End Sub
    Delegate Sub BackFormMessageRealDelegate(ByVal msg As String)
    ''' <summary>
    ''' Messages sent before StartUp_Load builds the label are dropped. The timer is stopped and
    ''' restarted so each new message stays up a full 5000 ms before the tick hides it.
    ''' </summary>
    Private Sub BackFormMessageReal(ByVal msg As String)
        If Not BackFormLabel Is Nothing Then
            BackFormLabel.Text = msg
            BackForm.Refresh()
            BackForm.Visible = True
            BackForm.BringToFront()
            BackFormTimer.Stop()
            BackFormTimer.Interval = 5000
            BackFormTimer.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' A click anywhere on the back form takes the normal exit path.
    ''' </summary>
    Private Sub BackFormButExit(ByVal sender As Object, ByVal e As EventArgs)
        'they clicked on the back form (the option to exit through the real clock, during the settings config mode
        ' follow the same path they'd take here if they chose exit
        MHandler_Exit_Real()
    End Sub

    ''' <summary>
    ''' The name must match the manifest resource name exactly. An unknown name produces no stream,
    ''' so the Bitmap constructor throws and the method returns Nothing.
    ''' </summary>
    Public Function GetEmbeddedImage(ByVal strName As String) As Bitmap
        Try
            Return New Bitmap(Assembly.GetExecutingAssembly().GetManifestResourceStream(strName))
        Catch ex As Exception
        End Try

        Return Nothing
    End Function
    Private wmp As Object 'windows media player

    Public Sub PlayAudio(ByVal fname As String)
        If Me.InvokeRequired Then
            Me.Invoke(New PlayAudioRealDelegate(AddressOf PlayAudioReal), New Object() {fname})
        Else
            PlayAudioReal(fname)
        End If
    End Sub

    Public Function IsPlayingAudio() As Boolean
        'returns 3 when it is playing, other numbers might indicate its not
        If Not wmp Is Nothing Then
            ' The player is late-bound, so playstate is resolved at run time.
            If wmp.playstate = 3 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    Delegate Sub PlayAudioRealDelegate(ByVal msg As String)
    Private Sub PlayAudioReal(ByVal fname As String)
        ' One player object is created on first use and reused, so each new URL goes to the same
        ' player.
        If wmp Is Nothing Then
            wmp = CreateObject("WMPlayer.ocx")
        End If

        If Not wmp Is Nothing Then
            wmp.URL = fname
        End If
    End Sub

    Private Sub StartUp_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        StartingUp = True
        System.Threading.Thread.CurrentThread.Name = "Main Thread " & Now.ToString

        Dim startuppath As String
        gStartup = Me
        SetDefaultProjectFolder()

        ' A CustomSplash.bmp beside the executable replaces the embedded splash image.
        startuppath = Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory) & "\CustomSplash.bmp"
        If My.Computer.FileSystem.FileExists(startuppath) Then
            Me.BackgroundImage = MyImageFromFile(startuppath)
        Else
            Me.BackgroundImage = GetEmbeddedImage("QuaveRel.quaverel-client-WINsplash-.jpg")
        End If

        BackForm = New System.Windows.Forms.Form
        BackForm.Width = 640
        BackForm.Height = 480
        BackForm.Left = 0
        BackForm.Top = 0
        BackForm.ControlBox = True 'the doesnt really mean anything because the formcontrolbutton is false up a bit
        BackForm.BackColor = Color.Navy
        BackForm.SendToBack()
        BackForm.Visible = False
        BackForm.FormBorderStyle = FormBorderStyle.None
        'Label
        BackFormLabel = New System.Windows.Forms.Label
        BackForm.Controls.Add(BackFormLabel)
        BackFormLabel.Left = 0
        BackFormLabel.Top = 0
        BackFormLabel.Font = New Font("Arial", 12, FontStyle.Bold)
        BackFormLabel.ForeColor = Color.White
        BackFormLabel.Height = 100
        BackFormLabel.Width = BackForm.Width - 10
        AddHandler BackForm.Click, AddressOf BackFormButExit

        LblVer.Text = Assembly.GetExecutingAssembly.GetName.Version.ToString
        ' The form is shown and pumped before InitVars, so the splash is visible during
        ' initialization.
        Me.Show()
        System.Windows.Forms.Application.DoEvents()
        InitVars()  'init variables and read some settings
        GetClientInfo()
        System.Windows.Forms.Application.DoEvents()
        ' Listening starts here, before the startup timer fires, so discovery can run while the
        ' settings and project load. The wait loop in tmrStartup_Tick reads BravoBexIP.
        UPNPObj = New UPNP
        UPNPObj.StartListening()
        ' The rest of startup runs from a 100 ms one-shot timer, so the form is already painted
        ' when the slow work begins. The tick handler turns the timer off first.
        tmrStartup.Interval = 100
        tmrStartup.Enabled = True
    End Sub


    Private Function IsQuaveRelRunning() As Boolean
        Dim spl As TimeSpan
        Dim lSeconds As Long
        Dim I As Integer
        Dim copyCount As Integer
        Dim aProcessList() As Process
        Dim aProcess As Process
        spl = New TimeSpan
        aProcessList = Process.GetProcesses
        ' A count of two matching names means another copy is running besides this one. The name
        ' is compared in upper case, so case does not matter. Err 5 is access denied, which is
        ' ignored for processes that cannot be inspected.
        If UBound(aProcessList) > 0 Then
            For I = 0 To UBound(aProcessList)
                Try
                    Dim isCopy As Boolean = aProcessList(I).ProcessName.Trim.ToUpper = "QUAVEREL"
                    ' Under Mono another copy is named after mono itself; its modules name QuaveRel.exe.
                    If Not isCopy Then
                        For Each procModule As ProcessModule In aProcessList(I).Modules
                            If procModule.ModuleName.ToUpper = "QUAVEREL.EXE" Then isCopy = True
                        Next
                    End If
                    If isCopy Then
                        copyCount += 1
                        If copyCount = 2 Then    ' more then one instance of this program detected
                            Return True
                        End If

                    End If
                Catch ex As Exception
                    If Err.Number <> 5 Then
                        'log error - an error other then access denied
                    End If
                End Try
            Next
        End If
        Return False
    End Function

    Private Sub tmrStartup_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrStartup.Tick
        Dim r As String
        Dim t As System.TimeSpan
        Dim secs As Int32
        Dim s As DateTime
        tmrStartup.Enabled = False
        Dim serverAddress As String
        Dim projectPath As String
        Dim ep As Integer
        System.Windows.Forms.Application.DoEvents()
        Try
            If RootPathOK() = False Then
                'ask the user to set the root path
                ChangeRootPath_Real()
            End If

            'delete the cache directory and all its contents if it existed before
            Try
                ' The cache is wiped and recreated on every start, so files from a previous run
                ' are not reused. Either step may fail silently.
                My.Computer.FileSystem.DeleteDirectory(RootPath & "\cache", FileIO.DeleteDirectoryOption.DeleteAllContents)
            Catch ex As Exception
            End Try
            'create the cache directory to just make sure its there
            Try
                My.Computer.FileSystem.CreateDirectory(RootPath & "\cache")
            Catch ex As Exception
            End Try
            'load the network configuration data and see if the user has made selections and entered data
            If NetConfigOK() = False Then
                MHandler_ClientConfig_Real() 'get the network configuration from the user
            End If

            ' Flags are found by substring search in the command line, outside the -p value. A
            ' value starts three characters after its flag, skipping the flag and one space. For
            ' example, "-p C:\x.xml" gives "C:\x.xml". The -p value runs to the next flag (" -a",
            ' " -h", " -n", " -s", " -t") or to the end of the line.
            Dim Flags As String = Command()
            If Command() <> "" Then
                ep = Command().IndexOf("-p")
                ' The -p project is saved as LastProject before -h is checked, so it is stored
                ' even when -h then ends the program.
                If ep <> -1 Then
                    projectPath = System.Text.RegularExpressions.Regex.Split(Command().Substring(ep + 3), " -[ahnst](?= |$)")(0)
                    Flags = Command().Remove(ep + 3, projectPath.Length)
                    Settings("LastProject", Boolean.FalseString, Boolean.FalseString) = projectPath
                End If
                ep = Flags.IndexOf("-h")
                If ep <> -1 Then
                    MsgBox("QuaveRel command line parameters:" & vbNewLine & _
                           "-p path_to_xml_project_file" & vbNewLine & _
                           "-s single instance" & vbNewLine & _
                           "-n do not show in task bar" & vbNewLine & _
                           "-t add a title bar to all screens")
                    End
                End If
                ep = Flags.IndexOf("-t")
                If ep <> -1 Then
                    AddTitleBarOverride = True
                End If
                ep = Flags.IndexOf("-n")
                If ep <> -1 Then
                    NoShowInTaskbarOverride = True
                End If
                ep = Flags.IndexOf("-a")
                If ep <> -1 Then
                    serverAddress = Flags.Substring(ep + 3)
                    ep = serverAddress.IndexOf("-")
                    If ep <> -1 Then
                        serverAddress = serverAddress.Substring(0, ep)
                    End If
                    serverAddress = serverAddress.Trim
                    ServerLocation = serverAddress
                End If
                ep = Flags.IndexOf("-s")
                If ep <> -1 Then
                    'they want a single instance
                    Dim aProcess As Process
                    ' If another instance is found, its windows are restored and brought forward,
                    ' and this process ends before any configuration loads.
                    If IsQuaveRelRunning() Then
                        Dim N As Process() = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)
                        Dim I As Integer
                        Dim lHwnd As Long
                        For I = 0 To N.GetUpperBound(0)
                            lHwnd = N(I).MainWindowHandle.ToInt32
                            If lHwnd <> 0 Then
                                Dim z As Long
                                z = OpenIcon(lHwnd)
                                z = SetForegroundWindow(lHwnd)
                            End If
                        Next
                        End
                    End If
                End If
            End If

            ' All three must be OK to continue. Otherwise a message is shown for each one that is
            ' missing, and the program exits.
            If XMLFileOK() And RootPathOK() And NetConfigOK() Then
            Else
                If NetConfigOK() = False Then MsgBox("This program is shutting down - network configuration information is required.")
                If XMLFileOK() = False Then MsgBox("This program is shutting down - selection of an XML configuration is required.")
                If RootPathOK() = False Then MsgBox("This program is shutting down - selection of a root graphics path is required.")
                If Me.InvokeRequired Then
                    Me.Invoke(New MHandler_Exit_Delegate(AddressOf MHandler_Exit_Real))
                Else
                    MHandler_Exit_Real()
                End If
                Try
                    Me.Close()
                    Exit Sub
                Catch ex As Exception
                    Exit Sub
                End Try
            End If

            ClearAll()
            LoadConfigFromFile(Settings("LastProject", False, Boolean.FalseString), False)

            ' A FontScaling of 0 is treated as unset and becomes 1.0.
            If AppData.FontScaling = 0 Then AppData.FontScaling = 1.0

            'try to get the server ip address from the upnp object
            If ServerLocation = "" Then
                ' The loop waits up to 30 seconds for UPNP discovery, polling every 100 ms. The
                ' status text is repainted every 3000 ms, which is every 30 polls. DoEvents keeps
                ' the splash screen responsive while waiting.
                s = Now
                ep = 3000
                Do
                    If ep >= 3000 Then
                        LblStatus.Text = "Waiting to obtain IP address from BravoBex..."
                        Me.Refresh()
                        ep = 0
                    End If
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(100)
                    ep = ep + 100

                    If UPNPObj.BravoBexIP <> "" Then
                        ServerLocation = UPNPObj.BravoBexIP
                        LblStatus.Text = "BravoBex found at IP " & ServerLocation
                        Me.Refresh()
                        'save the ip address to the config file
                        Settings("ServerLocation", Boolean.FalseString, Boolean.FalseString) = ServerLocation
                        Exit Do
                    End If
                Loop While DateDiff(DateInterval.Second, s, Now) < 30
            End If

            If ServerLocation = "" Then
                'if the ip address is still not known, otherwise get it from the user
                MHandler_ClientConfig_Real()
            End If

            'after the user clicks on connect, try to connect to the server, then update all screens
            r = "" 'assume there was no error at the start
            ' A failed connection only shows the error and pauses one second. Screens are still
            ' shown, and tmrConnect keeps retrying every 30 seconds.
            r = Start_Client_Connection() 'if we made a new connection, try to get a full data dump
            If r Is Nothing Then r = ""
            If r.Trim <> "" Then ' we could not connect
                Try
                Catch ex As Exception
                End Try

                LblStatus.Text = "Connection to the server failed. Will retry in a few seconds... " & r
                Me.Refresh()
                System.Threading.Thread.Sleep(1000)
            Else
                'we've connected to the server, so lets get all devices from the server
                LblStatus.Text = "Connected to BravoBex, getting data..."

                Try
                    r = "" 'assume there's no error at start
                    r = Get_AllData_FromBravoBex()
                    If r.Trim <> "" Then
                        LblStatus.Text = "Failed to get device data from BravoBex.<br>The error message is: " & r
                        Me.Refresh()
                    End If
                Catch ex As Exception
                    LblStatus.Text = "Failed to get device data from BravoBex. The exception error message is: " & ex.Message
                    Me.Refresh()
                End Try

                If HSMusic.Count > 0 And HSThermostats.Count > 0 Then
                    LblStatus.Text = "Using " & HSDevices.Count.ToString & " Devices, " & HSEvents.Count.ToString & " Events, " & HSMusic.Count.ToString & " Music Players, and " & HSThermostats.Count.ToString & " thermostats from BravoBex."
                ElseIf HSMusic.Count = 0 And HSThermostats.Count > 0 Then
                    LblStatus.Text = "Using " & HSDevices.Count.ToString & " Devices, " & HSEvents.Count.ToString & " Events, and " & HSThermostats.Count.ToString & " thermostats from BravoBex."
                ElseIf HSMusic.Count > 0 And HSThermostats.Count = 0 Then
                    LblStatus.Text = "Using " & HSDevices.Count.ToString & " Devices, " & HSEvents.Count.ToString & " Events, and " & HSMusic.Count.ToString & " Music Players from BravoBex."
                Else
                    LblStatus.Text = "Using " & HSDevices.Count.ToString & " Devices, and " & HSEvents.Count.ToString & " Events from BravoBex."
                End If
                Me.Refresh()
                'start polling bravobex for events, status changes etc.-------------------------------------------
                StartingUp = False

                Force_HSDevice_Update("")

            End If

            Try
                Show_Screens()  'find the main screen and show it
                ' The splash is hidden only when Show_Screens found a main screen.
                If OKToHide Then Me.Hide()

                If Settings("HideMouse", False, Boolean.FalseString) Then Cursor.Hide()
            Catch ex As Exception
            End Try

            'low priority things after this

            'check to see if we should show a warning the first time we run
            If Settings("ExitWarn", True, Boolean.FalseString) = False Then
                MsgBox("To exit the client, click and hold the mouse for 2 seconds in the upper right hand corner of the screen.", MsgBoxStyle.Information)
                Settings("ExitWarn", Boolean.FalseString, Boolean.FalseString) = True
            End If

            If Connected = False Then
                DisplayOverlayText("Not Connected", New TimeSpan(0, 0, 5), False)
            End If

            tmrDeviceChange.Interval = 250
            tmrDeviceChange.Enabled = True

            'new: every 30 seconds reset the connection timer incase the connection drops, this happens in case a screen is non responsive or in
            'another operating mode
            tmrConnect.Interval = TimeSpan.FromSeconds(30).TotalMilliseconds
            tmrConnect.Enabled = True

        Catch ex As Exception
            MsgBox("Startup load exception: " & ex.Message)
        End Try

    End Sub
    Delegate Sub MHandler_Exit_Delegate()

    Private secstimer As Integer
    Private mintimer As Integer

    Public WithEvents tmrDeviceChange As New Timer
    Private Sub tmrDeviceChange_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrDeviceChange.Tick
        ' The timer is stopped while Device_Change_Proc runs, so a slow pass cannot overlap the
        ' next one. The 250 ms wait counts from the end of each pass.
        tmrDeviceChange.Enabled = False
        Try
            Device_Change_Proc()
        Catch ex As Exception
        End Try

        mintimer += 1
        secstimer += 1

        ' With a 250 ms interval, 4 ticks is about one second. Because this is an ElseIf, the
        ' 240-tick branch cannot run on a tick where secstimer also reaches 4. At tick 240 the
        ' seconds branch runs, so the minute branch fires on tick 241, about every 60.25 seconds.
        If secstimer >= 4 Then
            secstimer = 0
            Dim difference As Int32
            ' HostTime is the server's clock moved forward by the local seconds elapsed since
            ' LocalTime. For example, if LocalTime was 10:00:00 and it is now 10:00:45, HostTime
            ' becomes OrigHostTime plus 45 seconds. DateDiff counts whole seconds only.
            difference = DateDiff(DateInterval.Second, LocalTime, Now)
            HostTime = DateAdd(DateInterval.Second, difference, OrigHostTime)
            CheckReplacementVarChange(True)
        ElseIf mintimer >= 240 Then
            mintimer = 0
            CheckReplacementVarChange(False)
        End If

        tmrDeviceChange.Enabled = True
    End Sub

#End Region

#Region "Bravobex Events"

    Public Sub Handle_ServerClose()
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New Handle_ServerCloseDelegate(AddressOf Handle_ServerClose_Local))
            Else
                Handle_ServerClose_Local()
            End If
        Catch ex As Exception
        End Try
    End Sub
    Delegate Sub Handle_ServerCloseDelegate()
    ''' <summary>
    ''' When the server closes, only the client connection is ended here. The screens stay open and
    ''' tmrConnect can reconnect later.
    ''' </summary>
    Private Sub Handle_ServerClose_Local()
        'the application is closing but we didn't cause it. Normally starting to close will start here when ctl-x is hit on the client as well
        'so shut it all down
        Try
            End_Client_Connection()
        Catch ex As Exception

        End Try
        Try
        Catch ex As Exception
        End Try


    End Sub

#End Region

#Region "Change Root Path click event"
    Public Sub ChangeRootPath_Real()
        'show the data directory configuration dialog
        Dim aD As Options
        aD = New Options
        If aD.ShowDialog() = DialogResult.OK Then
            Dim n As String
            n = aD.RootPathEntered.Trim
            ' The setting is written only when the trimmed path actually changes.
            If RootPath.Trim <> n Then
                RootPath = n
                Settings("RootGraphicsPath", Boolean.FalseString, Boolean.FalseString) = n
            End If
        End If

    End Sub

#End Region

#Region "Show Screens"

    'make the main screen visible
    Public Sub Show_Screens()    ' called after exit from settings modes as well
        Dim skey As String = ""
        Dim aScreen As ScreenForm
        Dim aScreenR As ScreenFormReal = Nothing
        Dim MainFound As Boolean

        ' With no screens loaded, the user is sent to pick another project, and nothing is shown.
        If ScreenCollection.Count = 0 Then
            MsgBox("No Screens loaded, fatal error, cannot display any screens, select another configuration XML file.")
            MHandler_ShowOpen_Real()
            Exit Sub
        End If

        'hide the current visible screen
        SyncLock screenLockObj 'lock the screen collection so no other threads can play with it while we are using it here
            For Each aScreen In ScreenCollection
                If Not aScreen.ActiveForm Is Nothing Then
                    If aScreen.ActiveForm.Visible Then
                        aScreen.ActiveForm.Visible = False
                        System.Windows.Forms.Application.DoEvents()
                    End If
                End If
            Next
        End SyncLock

        SyncLock screenLockObj 'lock the screen collection so no other threads can play with it while we are using it here
            ' Every screen marked IsMain is shown. Other screens get a real form built only when a
            ' title bar is requested by the setting or the -t flag.
            For Each aScreen In ScreenCollection
                If aScreen.ScreenData.IsMain Then
                    aScreenR = Get_ScreenFormReal(aScreen)
                    aScreenR.Show()
                    MainFound = True
                Else
                    If Settings("Add Titlebar", Boolean.TrueString, Boolean.FalseString) Or AddTitleBarOverride Then
                        Get_ScreenFormReal(aScreen)

                    End If

                End If

            Next

        End SyncLock
        ' Callers rely on OKToHide to decide whether the splash form may be hidden.
        If MainFound Then
            OKToHide = True
        Else

            MsgBox("Warning, no screen was marked as a main screen, so no screens to show", MsgBoxStyle.Critical)
            OKToHide = False
        End If
    End Sub
#End Region

#Region "Hide screens"
    ''' <summary>
    ''' This closes and disposes every screen, ends the connection and stops the process.
    ''' </summary>
    Private Sub Exit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles butEnd.Click
        'find the current visible screen
        Dim aScreen As ScreenForm
        Dim skey As String
        Dim found As Boolean
        Try
            SyncLock screenLockObj 'lock the screen collection so no other threads can play with it while we are using it here
                For Each aScreen In ScreenCollection
                    If Not aScreen Is Nothing Then
                        If Not aScreen.ActiveForm Is Nothing Then
                            aScreen.ActiveForm.Close()
                            Try
                                aScreen.ActiveForm.Dispose()
                            Catch ex As Exception
                            End Try
                            aScreen.ActiveForm = Nothing
                            aScreen = Nothing
                        End If
                    End If
                    
                Next
                ScreenCollection.Clear()
                ScreenCollectionReal.Clear()

            End SyncLock
        Catch ex As Exception
            Log("QuaveRel_Exception.log", "Exception (Show_Screens) finding screen to show: " & ex.Message)
        End Try
        NetUtil.End_Client_Connection()
        End
    End Sub

    Public Sub Hide_Screens() 'called going into configuration modes
        Dim aScreen As ScreenForm
        Dim skey As String
        SyncLock screenLockObj
            For Each aScreen In ScreenCollection
                If Not aScreen.ActiveForm Is Nothing Then
                    If aScreen.ActiveForm.Visible Then
                        aScreen.ActiveForm.Visible = False
                        System.Windows.Forms.Application.DoEvents()
                        Try
                            ' Layout stays suspended on hidden screens while configuration modes
                            ' run.
                            aScreen.ActiveForm.SuspendLayout()
                        Catch ex As Exception
                        End Try

                    End If
                End If
            Next
        End SyncLock

        OKToHide = False
    End Sub
#End Region

    Public Function RecursiveDelete(ByVal dir As String, ByVal recursive As Boolean) As Boolean
        RecursiveDelete = False
        Try
            'If the directory does not exists, then throw an error
            If ((Directory.Exists(dir) = False)) Then
                RecursiveDelete = False
                Throw New DirectoryNotFoundException(dir & " cannot be found! Please retry your request")
            End If

            'get all subdirectories 
            Dim subs() As String = Directory.GetDirectories(dir)
            Dim i As Integer
            'delete the files in the directory, whether or not it has subdirectories
            Dim files() As String = Directory.GetFiles(dir)
            Dim fileName As String
            For Each fileName In files
                File.Delete(fileName)
            Next
            For i = 0 To subs.Length - 1 'do for each subdirectory
                'Get all the files in the directory
                Dim subfiles() As String = Directory.GetFiles(subs(i))
                If recursive = True Then 'and delete any files in it
                    Dim subfile As String
                    For Each subfile In subfiles
                        File.Delete(subfile)
                    Next
                    'empty this subdirectory, then remove it
                    RecursiveDelete(subs(i), recursive)
                    Directory.Delete(subs(i))
                End If
            Next
            RecursiveDelete = True
        Catch ex As Exception
            RecursiveDelete = False
        End Try
       
    End Function
End Class
