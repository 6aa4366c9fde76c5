' Runs the Windows CE client's startup form and the work that keeps the client running afterwards.
' Startup_Load shows a splash and a navy log form, kills other copies of the same exe, and arms a
' one-shot timer. That timer's tick validates settings, looks for the server by UPNP when no
' address is stored, loads the configuration, connects, fetches data and builds the screens. After
' that, two UI timers take over. A 30-second connect timer reconnects, reloads configuration on
' request and dims the display; a 250 ms timer polls device changes and advances host time. Other
' threads reach the form through paired X/XReal methods that Invoke onto the UI thread, while a
' background thread reads power broadcasts from a named message queue.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Reflection
Imports System.Xml.Serialization
Imports System.Windows.Forms
Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Environment
Imports Microsoft.Win32
Imports OpenNETCF.WindowsCE
Imports OpenNETCF.Security
Imports OpenNETCF.IO
Imports OpenNETCF.Drawing
Imports OpenNETCF.Net
Imports OpenNETCF
Imports OpenNETCF.ToolHelp
Imports OpenNETCF.Windows.Forms


Partial Public Class Startup : Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' A single popup reused by Broadcast_Local; it is created in Startup_Load and recreated there
    ''' only if it has become Nothing.
    ''' </summary>
    Private messageForm As PPCMessage
    ''' <summary>
    ''' Used only during startup: tmrStartup_Tick listens on it for up to 30 seconds to learn the
    ''' server's IP when none is stored.
    ''' </summary>
    Private UPNPObj As UPNP
    ''' <summary>
    ''' Set when the first connection attempt fails. If a later connect tick finds the link already
    ''' up, it fetches all data once and clears the flag.
    ''' </summary>
    Public NeedToReloadDataFromBravoBex As Boolean
    ''' <summary>
    ''' Full-screen navy form kept behind the screens, so progress text stays visible while screens
    ''' are torn down or rebuilt.
    ''' </summary>
    Public BackForm As Form
    ''' <summary>
    ''' Log box filling BackForm. BackFormMessageReal puts new lines on top and does nothing until
    ''' Startup_Load creates this box.
    ''' </summary>
    Private BackFormList As TextBox

    ''' <summary>
    ''' Setting gStartup here lets code that runs before Load finishes reach the form; Startup_Load
    ''' assigns it again.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        gStartup = Me
    End Sub

    ''' <summary>
    ''' Mirrors the native message-queue options block. Its field order and Int32 sizes must stay as
    ''' they are, because CreateMsgQueue reads it by position.
    ''' </summary>
    Structure MSGQUEUEOPTIONS
        Public dwSize As Int32
        Public dwFlags As Int32
        Public dwMaxMessages As Int32
        Public cbMaxMessage As Int32
        Public bReadAccess As Int32
        Public Sub Initialize()
            ' The native call checks this size; with five Int32 fields Marshal.SizeOf gives 20.
            dwSize = Marshal.SizeOf(Me)
            dwFlags = 0
            ' The queue holds at most 20 messages of up to 100 bytes each; a longer power
            ' broadcast would not fit in one message.
            dwMaxMessages = 20
            cbMaxMessage = 100
            ' Zero opens the writer end. WaitThreadProc sets 1 to open the reader end of the same
            ' named queue.
            bReadAccess = 0
        End Sub 'Initialize
    End Structure 'MSGQUEUEOPTIONS
    ''' <summary>
    ''' Both ends pass the same name, so they share one queue; the handle is kept as an Integer
    ''' rather than an IntPtr.
    ''' </summary>
    Public Declare Function CreateMsgQueue Lib "coredll" (ByVal Name As String, ByRef Options As MSGQUEUEOPTIONS) As Integer
    ''' <summary>
    ''' Fills lpBuffer and reports the bytes read; WaitThreadProc passes a timeout of 0 because it
    ''' only reads after the wait has signalled.
    ''' </summary>
    Public Declare Function ReadMsgQueue Lib "coredll" (ByVal hMsgQ As Integer, ByVal lpBuffer() As Byte, ByVal cbBufferSize As Int32, ByRef lpNumberOfBytesRead As Int32, ByVal dwTimeout As Integer, ByRef pdwFlags As Int32) As Boolean
    Public Declare Function CreateEvent Lib "coredll" (ByVal dwReserved1 As Integer, ByVal bManualReset As Boolean, ByVal bInitialState As Boolean, ByVal Name As String) As Integer
    ''' <summary>
    ''' The function argument takes the EventFlags values below.
    ''' </summary>
    Public Declare Function EventModify Lib "coredll.dll" (ByVal hEvent As Integer, ByVal [function] As Integer) As Integer
    '-----------------------------------------------------------------------------------
    'Power Broadcast Definitions
    '-----------------------------------------------------------------------------------
    <Flags()> _
    Public Enum PowerEventType
        ''' <summary>
        ''' Flag values for RequestPowerNotifications and for the Message field of a broadcast; only
        ''' PBT_TRANSITION is requested here.
        ''' </summary>
        PBT_RESUME = &H2
        PBT_POWERINFOCHANGE = &H8
        PBT_POWERSTATUSCHANGE = &H4
        PBT_TRANSITION = &H1
    End Enum 'PowerEventType
    ''' <summary>
    ''' Operation codes for EventModify.
    ''' </summary>
    Public Enum EventFlags
        EVENT_PULSE = 1
        EVENT_RESET = 2
        EVENT_SET = 3
    End Enum
    ''' <summary>
    ''' Values compared with POWER_BROADCAST.Flags. WaitThreadProc reacts only to POWER_STATE_ON and
    ''' POWER_STATE_IDLE3.
    ''' </summary>
    <Flags()> _
    Public Enum PowerState
        POWER_STATE_ON = &H12010000
        POWER_STATE_IDLE = &H11000000
        POWER_STATE_IDLE2 = &H200000
        ''' <summary>
        ''' Because this is zero, any broadcast whose flags word is 0 equals POWER_STATE_IDLE3 in
        ''' WaitThreadProc's test.
        ''' </summary>
        POWER_STATE_IDLE3 = &H0
    End Enum 'PowerState
    'POWER_BROADCAST structure
    '(the Data array has variable length and is not defined in this structure)
    Public Class POWER_BROADCAST
        ''' <summary>
        ''' Raw bytes of one broadcast as read from the queue; the properties below decode fixed
        ''' offsets from it.
        ''' </summary>
        Private m_data() As Byte
        ''' <summary>
        ''' ReDim takes an upper bound, so New(1024) gives 1025 bytes.
        ''' </summary>
        Public Sub New(ByVal size As Integer)
            ReDim m_data(size)
        End Sub 'New
        ReadOnly Property Data() As Byte()
            Get
                Return m_data
            End Get
        End Property
        ''' <summary>
        ''' Int32 at offset 0, for example bytes 01 00 00 00 decode to 1, which is PBT_TRANSITION.
        ''' </summary>
        ReadOnly Property Message() As PowerEventType
            Get
                Return CType(BitConverter.ToInt32(m_data, 0), PowerEventType)
            End Get
        End Property
        ''' <summary>
        ''' Int32 at offset 4, compared against the PowerState values.
        ''' </summary>
        ReadOnly Property Flags() As PowerState
            Get
                Return CType(BitConverter.ToInt32(m_data, 4), PowerState)
            End Get
        End Property
        ''' <summary>
        ''' Int32 at offset 8: the count of bytes that follow from offset 12.
        ''' </summary>
        ReadOnly Property Length() As Integer
            Get
                Return BitConverter.ToInt32(m_data, 8)
            End Get
        End Property
        ''' <summary>
        ''' Copies Length bytes starting at offset 12. For a Length of 6, bytes 12 through 17 are
        ''' copied into a 7-byte array whose last byte stays 0.
        ''' </summary>
        ReadOnly Property SystemPowerState() As Byte()
            Get
                Dim state(Length) As Byte
                Buffer.BlockCopy(m_data, 12, state, 0, Length)
                Return state
            End Get
        End Property
    End Class 'POWER_BROADCAST

    ''' <summary>
    ''' Window-position flags for SetWindowPos. HideTaskbar and UnhideTaskbar use only
    ''' SWP_HIDEWINDOW and SWP_SHOWWINDOW.
    ''' </summary>
    <Flags()> _
        Enum SWP As Integer
            SWP_ASYNCWINDOWPOS = &H4000
            SWP_DEFERERASE = &H2000
            SWP_DRAWFRAME = &H20
            SWP_FRAMECHANGED = &H20
            SWP_HIDEWINDOW = &H80
            SWP_NOACTIVATE = &H10
            SWP_NOCOPYBITS = &H100
            SWP_NOMOVE = &H2
            SWP_NOOWNERZORDER = &H200
            SWP_NOREDRAW = &H8
            SWP_NOREPOSITION = &H200
            SWP_NOSENDCHANGING = &H400
            SWP_NOSIZE = &H1
            SWP_NOZORDER = &H4
            SWP_SHOWWINDOW = &H40
        End Enum

    ' Flags controlling how the Taskbar notification is displayed.
    <Flags()> _
    Public Enum SHFS
        ''' <summary>
        ''' Passed to SHFullScreen; values in a pair are opposites and can be OR-ed across pairs.
        ''' </summary>
        SHOWTASKBAR = &H1
        HIDETASKBAR = &H2
        SHOWSIPBUTTON = &H4
        HIDESIPBUTTON = &H8
        SHOWSTARTICON = &H10
        HIDESTARTICON = &H20
    End Enum

    ''' <summary>
    ''' Its only call is on BackForm's handle at the end of startup.
    ''' </summary>
    Private Declare Function ShowWindow Lib "coredll.dll" (ByVal hWnd As System.IntPtr, ByVal nCmdShow As UInt32) As Boolean
    ' Displays or hides the Taskbar button.
    <DllImport("aygshell.dll", SetLastError:=True)> _
    Public Shared Function SHFullScreen(ByVal hwndRequester As IntPtr, ByVal dwState As SHFS) As Boolean
    End Function
    ''' <summary>
    ''' HideTaskbar and UnhideTaskbar look up the window class "HHTaskBar" with this and get
    ''' IntPtr.Zero when it is not found.
    ''' </summary>
    <DllImport("coredll.dll", SetLastError:=True)> _
Public Shared Function FindWindow(ByVal _ClassName As String, ByVal _WindowName As String) As IntPtr
    End Function
    ''' <summary>
    ''' hwnd2 is the insert-after handle; both callers pass 0, and the SWP flags decide whether the
    ''' window is hidden or shown.
    ''' </summary>
    <DllImport("coredll.dll", SetLastError:=True)> _
    Public Shared Function SetWindowPos(ByVal hwnd As IntPtr, ByVal hwnd2 As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, _
    ByVal cy As Integer, ByVal uFlags As SWP) As Boolean
    End Function
    <DllImport("coredll.dll", SetLastError:=True)> _
        Public Shared Function MoveWindow(ByVal hWnd As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal repaint As Boolean) As Boolean

    End Function

    <DllImport("coredll.dll", SetLastError:=True)> _
    Public Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

    <DllImport("coredll.dll", SetLastError:=True)> _
    Public Shared Function GetForegroundWindow() As IntPtr
    End Function

    ''' <summary>
    ''' Entry point: runs the message loop on the default Startup instance, so the whole client
    ''' lives inside this form's lifetime.
    ''' </summary>
    Public Shared Sub Main()
        Application.Run(My.Forms.Startup)
    End Sub

#Region "Get_Outta_Here"
    ''' <summary>
    ''' Closing the startup form ends the whole client, because Get_Outta_Here_Real kills every
    ''' process with this exe's name.
    ''' </summary>
    Private Sub Startup_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Me.Finalize()
        Get_Outta_Here_Real()
    End Sub
    Public Delegate Sub Get_Outta_Here_Delegate()
    ''' <summary>
    ''' Lets any thread end the program; the kill always runs on the UI thread.
    ''' </summary>
    Public Sub Get_Outta_Here()
        If Me.InvokeRequired Then
            Dim d As New Get_Outta_Here_Delegate(AddressOf Get_Outta_Here_Real)
            Me.Invoke(d)
        Else
            Get_Outta_Here_Real()
        End If
    End Sub
    Private Sub Get_Outta_Here_Real()

        ' Takes a snapshot of running processes through OpenNETCF ToolHelp; exe names are compared
        ' trimmed and lower-cased.
        Dim plist() As OpenNETCF.ToolHelp.ProcessEntry = OpenNETCF.ToolHelp.ProcessEntry.GetProcesses
        Dim p As OpenNETCF.ToolHelp.ProcessEntry
        For Each p In plist
            ' The current process has the same exe name, so it is killed too. Get_Outta_Here_Real ends the
            ' program, and nothing after it in a caller is meant to run.
            If System.IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName).Trim.ToLower = p.ExeFile.Trim.ToLower Then
                p.Kill()
            End If
        Next
    End Sub
#End Region
#Region "Reload_Config"
    ''' <summary>
    ''' ReloadConfigReal runs on the UI thread, with the name packed into a one-element argument
    ''' array for Invoke.
    ''' </summary>
    Public Sub ReloadConfig(ByVal configname As String)
        If Me.InvokeRequired Then
            Dim d As New ReloadConfigDelegate(AddressOf ReloadConfigReal)
            Dim parameters(0) As Object
            parameters(0) = configname
            Me.Invoke(d, parameters)
        Else
            ReloadConfigReal(configname)
        End If

    End Sub
#End Region

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)
    End Sub


#Region "Dim"
    Public Delegate Function RestoreDimLevel_Delegate() As Boolean
    Public Delegate Sub ReloadConfigDelegate(ByVal configname As String)
    ''' <summary>
    ''' Returns what RestoreDimLevelReal returns. Any exception, including one from Invoke, is
    ''' swallowed and the function then returns False.
    ''' </summary>
    Public Function RestoreDimLevel() As Boolean
        Try

            If Me.InvokeRequired Then
                Dim d As New RestoreDimLevel_Delegate(AddressOf RestoreDimLevelReal)
                Return Me.Invoke(d)
            Else
                Return RestoreDimLevelReal()
            End If

        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Called on user activity: it restores brightness when dimmed and restarts the idle countdown
    ''' that the connect timer measures from DimTimer.
    ''' </summary>
    Public Function RestoreDimLevelReal() As Boolean
        ' On other screens there is no dimming; this returns False and leaves DimTimer untouched.
        If gStartup.IsRBR70Screen Then
            ' OldLevel was saved by the connect timer just before it dimmed, so this puts back the
            ' brightness the user had.
            If IsDimmed = True Then
                IsDimmed = False
                RBR70.SetBrightness(OldLevel)

                DimTimer = Now()
                Return True
            Else
                ' Not dimmed: it only pushes DimTimer forward, so a tap during the idle period
                ' delays the next dim by a full DimDuration.
                DimTimer = Now()
            End If
        End If
        Return False
    End Function
#End Region
#Region "Timers"
#Region "ConnectTimer"
    ''' <summary>
    ''' Drives reconnection, config reloads and dimming. Startup arms it at 30000 ms only after
    ''' screens are built, and each tick turns it off while it works.
    ''' </summary>
    Public WithEvents tmrConnect As New System.Windows.Forms.Timer
    ''' <summary>
    ''' After this, tmrConnect is Nothing; SetConnectionTimerReal's use of it throws and is
    ''' swallowed by its own Catch.
    ''' </summary>
    Public Sub tmrConnect_Shutdown()
        Try
            tmrConnect.Enabled = False
            tmrConnect.Dispose()
            tmrConnect = Nothing
        Catch Ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The timer is off for the whole body, so a slow connect or reload can't stack ticks. Every
    ''' path through the Try ends by re-arming it at 30 seconds.
    ''' </summary>
    Private Sub tmrConnect_Elapse(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrConnect.Tick
        'This routine has the job of checking to see if the client has an active connection to a hs3 server. If
        'not, it attempts to connect. If it is connected, the routine sends a heartbeat to HS which updates the
        'last log entry on the HS computer so we know this client is still running.
        Dim errMsg As String = ""

        Dim sc As ScreenForm
        tmrConnect.Enabled = False

        ' Shutdown path: the timer disposes itself and returns without re-arming.
        If ShuttingDown = True Then
            'dont make new connections if we are shutting down
            tmrConnect.Dispose()
            tmrConnect = Nothing
            Exit Sub
        End If

        ' Returns with the timer still disabled. It runs again only when something enables it,
        ' such as SetConnectionTimer.
        If NetConfigOpen = True Then Exit Sub

        ' Same as above: while NetUtil.DisableMainTimer is set, the timer stays off after this
        ' tick.
        If NetUtil.DisableMainTimer = True Then
            Exit Sub
        End If

        Try
            ' A non-empty ReloadConfigFile is a pending request. This tick handles only the reload
            ' and uses Exit Try to skip the connection and dim checks until the next tick.
            If ReloadConfigFile <> "" Then
                'We are reloading a new configuration file, just wait
                Try
                    ' Hides each visible screen first, so the user sees BackForm's progress text
                    ' instead of half-torn-down screens.
                    For Each sc In ScreenCollection
                        If sc.ActiveForm IsNot Nothing Then sc.ActiveForm.Hide()
                    Next
                Catch ex As Exception

                End Try
                BackFormMessage("Please Wait...")

                Try
                    ' Clears files from the cache folder under RootPath before loading the new
                    ' configuration; a failed delete is ignored.
                    If Directory.Exists(RootPath & "\cache") Then
                        Try
                            RecursiveDelete(RootPath & "\cache", True)
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try

                ' Lets the hidden forms and the "Please Wait..." text paint before the slow
                ' teardown.
                System.Windows.Forms.Application.DoEvents()
                ' Old screens must be gone before ReloadConfigReal builds new ones from the other
                ' file.
                CloseAllScreens()
                ReloadConfigReal(ReloadConfigFile)
                ' Clearing the request afterwards means the reload runs only once, even though the
                ' timer keeps ticking.
                ReloadConfigFile = ""
                Exit Try
            End If

            ' Not connected: tries to connect, and on success fetches all data and forces a device
            ' update. A non-blank error from either step ends the tick without the dim check, to
            ' retry 30 seconds later.
            If CheckServer() = False Then
                Call DisplayOverlayText("Disconnected From BravoBex", New TimeSpan(0, 0, 30), False)
                ' The result is treated as an error message. Nothing becomes "", and only a
                ' non-blank string counts as failure.
                errMsg = NetUtil.Start_Client_Connection
                If errMsg Is Nothing Then
                    errMsg = ""
                End If
                If errMsg.Trim <> "" Then
                    Exit Try
                End If

                'got a connection there, lets get all devices and events
                errMsg = ""
                ' Full data is fetched after every fresh connection, so the screens never show
                ' values from before the link dropped.
                errMsg = Get_AllData_FromBravoBex()
                If errMsg.Trim = "" Then
                    Force_HSDevice_Update("")
                End If
            Else
                'we are still connected for some reason the first time around after closing the child form to another connection was lost
                If NeedToReloadDataFromBravoBex = True Then
                    ' Cleared before the fetch, so a failed fetch here is not retried by this
                    ' branch on later ticks.
                    NeedToReloadDataFromBravoBex = False
                    errMsg = ""
                    errMsg = Get_AllData_FromBravoBex()
                    If errMsg.Trim <> "" Then
                        Exit Try
                    End If
                    Force_HSDevice_Update("")
                End If

            End If
            Try
                ' Dims when enabled and idle longer than DimDuration minutes. With DimDuration 5
                ' and DimTimer at 10:00:00, the tick at 10:06:00 gives 6 > 5 and dims.
                If gStartup.IsRBR70Screen = True AndAlso DimDuration > 0 AndAlso IsDimmed = False AndAlso DateDiff(DateInterval.Minute, DimTimer, Now) > DimDuration Then
                    'Checked every 30 seconds so resolution is 30 seconds.
                    OldLevel = RBR70.GetBrightness
                    RBR70.SetBrightness(Settings("DimLevel", False, "False"))
                    IsDimmed = True
                End If
            Catch ex As Exception

            End Try
            ' Runs on every tick that gets this far, whether or not the connection was just made.
            CheckReturnToMainScreen()
        Catch ex As Exception
            MsgBox("Error in connect timer: " & ex.Message)
        End Try

        ' Whatever interval SetConnectionTimer set, the next tick is always back at 30 seconds.
        tmrConnect.Interval = 30000

        tmrConnect.Enabled = True

    End Sub
    Public Delegate Sub SetConnectionTimer_Delegate(ByVal ms As Integer)
    ''' <summary>
    ''' Lets other code pull the next connect tick forward. SetConnectionTimer(100) makes it run in
    ''' about 0.1 s, after which it reverts to 30 s.
    ''' </summary>
    Public Sub SetConnectionTimer(ByVal ms As Integer)
        Try
            If Me.InvokeRequired Then
                Dim d As New SetConnectionTimer_Delegate(AddressOf SetConnectionTimerReal)
                Dim parameters(0) As Object
                parameters(0) = ms
                Me.Invoke(d, parameters)
            Else
                SetConnectionTimerReal(ms)
            End If
        Catch Ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Turning the timer off and on again restarts the countdown from the new interval, not from
    ''' the old one.
    ''' </summary>
    Public Sub SetConnectionTimerReal(ByVal ms As Integer)
        Try
            tmrConnect.Enabled = False
            tmrConnect.Interval = ms
            tmrConnect.Enabled = True
        Catch ex As Exception

        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Return value of WaitForSingleObject when the queue handle is signalled.
    ''' </summary>
    Const WAIT_OBJECT_0 As Integer = 0
    ''' <summary>
    ''' Background reader started by RegisterForPowerNotifications.
    ''' </summary>
    Private m_th As Thread
    ''' <summary>
    ''' Writer-end handle of the named power queue, passed to RequestPowerNotifications.
    ''' </summary>
    Private m_hQueue As Integer
    ''' <summary>
    ''' Polls device changes every 250 ms once startup finishes. Every fourth tick it also advances
    ''' HostTime.
    ''' </summary>
    Public WithEvents tmrDeviceChange As New System.Windows.Forms.Timer

    Public Delegate Sub BroadcastDelegate(ByVal sMsg As String, ByVal T As TimeSpan)
    ''' <summary>
    ''' May be called from any thread. Messages are dropped once ShuttingDown is set, and errors,
    ''' including from Invoke, are swallowed.
    ''' </summary>
    Public Sub Broadcast(ByVal sMsg As String, ByVal T As TimeSpan)
        If ShuttingDown = True Then Exit Sub
        Try
            If Me.InvokeRequired Then
                Dim d As New BroadcastDelegate(AddressOf Broadcast_Local)
                Dim parameters(1) As Object
                parameters(0) = sMsg
                parameters(1) = T
                Me.Invoke(d, parameters)
                Exit Sub
            End If
            Broadcast_Local(sMsg, T)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Shows sMsg in the shared popup, which closes itself after T. A 30-second TimeSpan gives
    ''' CloseTime 30.
    ''' </summary>
    Public Sub Broadcast_Local(ByVal sMsg As String, ByVal T As TimeSpan)
        If ShuttingDown = True Then Exit Sub
        Try
            Dim secs As Integer
            Try
                ' CInt rounds to even: 2.5 seconds gives 2. A value too large for Integer throws,
                ' which falls back to 0.
                secs = CInt(T.TotalSeconds)
            Catch ex As Exception
                secs = 0
            End Try
            ' Reuses one popup, so a new message replaces the text and timer of any message still
            ' showing.
            If messageForm Is Nothing Then
                messageForm = New PPCMessage
            End If
            messageForm.CloseTime = secs
            messageForm.Message = sMsg
            messageForm.Show()
        Catch ex As Exception

        End Try
    End Sub

    Public Delegate Sub ClientActionDelegate(ByVal cmd As String)
    ''' <summary>
    ''' Commands from the network layer run through HandleClientAction on the UI thread; nothing
    ''' runs after shutdown starts, and failures are ignored.
    ''' </summary>
    Public Sub ClientAction(ByVal cmd As String)
        If ShuttingDown = True Then Exit Sub
        Try
            If Me.InvokeRequired Then
                Dim d As New ClientActionDelegate(AddressOf ClientAction_Local)
                Dim parameters(0) As Object
                parameters(0) = cmd
                Me.Invoke(d, parameters)
                Exit Sub
            End If
            ClientAction_Local(cmd)
        Catch ex As Exception

        End Try
    End Sub
    Public Sub ClientAction_Local(ByVal cmd As String)
        If ShuttingDown = True Then Exit Sub
        Try
            HandleClientAction(cmd)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Called when the server drops the link. This only tears the connection down; the connect
    ''' timer's next tick sees CheckServer fail and reconnects.
    ''' </summary>
    Public Sub Handle_ServerClose()
        'disconnected from server, timer will take care of reconnecting
        Try
            NetUtil.End_Client_Connection()
        Catch ex As Exception

        End Try
        If ShuttingDown = True Then
            Exit Sub
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Added in tmrStartup_Tick for exceptions no handler caught; logs first, so the record
    ''' survives even if the message box never shows.
    ''' </summary>
    Private Sub MYExceptionHandler(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Dim ex As Exception = e.ExceptionObject
        Dim o As String = ""
        Dim innerMsg As String = ""
        If ex.InnerException IsNot Nothing Then innerMsg = ex.InnerException.Message

        ' One record: the time, the message, the inner exception's message (blank if none) and the
        ' stack trace, each on its own line.
        o = Now.ToString & vbCrLf & "Unhandled: " & ex.Message & vbCrLf & "Inner: " & innerMsg & vbCrLf & "Stack trace: " & vbCrLf & ex.StackTrace & vbCrLf

        Log("QuaveRel_Exception.log", o)
        MsgBox(o)
    End Sub


#Region "CloseAllScreens"
    Public Delegate Sub CloseAllScreensDelegate()
    ''' <summary>
    ''' Tears down every screen on the UI thread; the config reload calls it before loading a new
    ''' file.
    ''' </summary>
    Public Sub CloseAllScreens()
        If Me.InvokeRequired Then
            Dim d As New CloseAllScreensDelegate(AddressOf CloseAllScreensReal)
            Me.Invoke(d)
        Else
            CloseAllScreensReal()
        End If
    End Sub
    ''' <summary>
    ''' Hides a screen's form and disposes its real form's controls. With delete_screen True it also
    ''' disposes the screen's HSButtons and removes it from ScreenCollection; either way ActiveForm
    ''' ends as Nothing.
    ''' </summary>
    Public Sub CloseOneScreen(ByVal sc As ScreenForm, ByVal delete_screen As Boolean)
        Dim hc As HSButton
        Dim c As Integer
        Dim s As ScreenForm
        Dim hh As ScreenFormReal
        ' A screen whose form was never built, or was already closed, has nothing to tear down, so
        ' a second call does nothing.
        If sc.ActiveForm Is Nothing Then Exit Sub

        Try
            sc.ActiveForm.Hide()
            'Remove from collection.
            Try
                If delete_screen = True Then

                    ' Group widgets own buttons of their own in wp_Group.WidgetCollection; these
                    ' are disposed first, because disposing the group alone would leave them
                    ' behind.
                    For Each hc In sc.HSControls
                        'special handling for groups
                        If hc.Data.WidgetType = widget_types.WidgetGroup Then
                            For Each groupButton As HSButton In hc.Data.wp_Group.WidgetCollection
                                groupButton.DisposeMe()
                                groupButton = Nothing
                            Next
                        End If
                        hc.DisposeMe()
                        hc = Nothing
                    Next

                End If

            Catch ex As Exception

            End Try

            'remove from the collection of screens
            c = 1
            ' c tracks the 1-based position of s in ScreenCollection, which is what Remove
            ' receives.
            For Each s In ScreenCollection

                ' Screens are matched by ScreenData.ID, not by reference.
                If s.ScreenData.ID = sc.ScreenData.ID Then

                    'this is the screen to kill
                    If delete_screen = True Then
                        ScreenCollection.Remove(c)
                    End If

                    'clean up the references
                    For Each hh In ScreenCollectionReal

                        If hh IsNot Nothing Then
                            Try
                                ' The real form is found by comparing it with this screen's
                                ' ActiveForm. Its controls, including group members' RealControls,
                                ' are disposed before the form leaves ScreenCollectionReal.
                                If hh.Equals(s.ActiveForm) Then
                                    hh.Visible = False

                                    For Each hc In hh.HSControls
                                        If hc.Data IsNot Nothing AndAlso hc.Data.WidgetType = widget_types.WidgetGroup Then
                                            For Each groupButton As HSButton In hc.Data.wp_Group.WidgetCollection
                                                Try
                                                    groupButton.RealControl.Dispose()
                                                Catch ex As Exception

                                                End Try
                                            Next
                                        End If
                                        Try
                                            hc.RealControl.Dispose()
                                            hc.RealControl = Nothing
                                        Catch ex As Exception

                                        End Try

                                    Next
                                    hh.HSControls.Clear()
                                    ' Removing inside For Each is followed at once by Exit For, so
                                    ' the loop never steps on after changing the collection.
                                    ScreenCollectionReal.Remove(hh)
                                    Exit For
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    Next

                    ' Stops at the first screen with a matching ID, just after the Remove; later
                    ' screens with the same ID are left.
                    Exit For
                End If
                c = c + 1
            Next
            ' Always cleared, so the screen's form is rebuilt the next time it is needed, even
            ' when delete_screen is False.
            sc.ActiveForm = Nothing
            If delete_screen = True Then
                sc.HSControls.Clear()
                sc.ScreenData = Nothing
                sc.SFDevicesUsed = Nothing

                sc.backgroundImage = Nothing
                sc = Nothing
            End If
            Try
                ' Forces a collection so the disposed bitmaps and controls free memory before the
                ' next screen is built on the device.
                GC.Collect()
            Catch ex As Exception
            End Try
        Catch ex As Exception

            MsgBox("Error in CloseOneScreen: " & ex.Message & " Line: " & Err.Erl.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Order: close and delete every screen, then dispose any real forms still listed, then the
    ''' shared image cache, then collect and pump messages.
    ''' </summary>
    Private Sub CloseAllScreensReal()
        'Close All Open Screens
        Dim s As ScreenForm
        BackFormMessage("Clearing out old screens and elements...")
        Try
            ' Each screen is closed with delete_screen True; the Clear afterwards empties whatever
            ' is still in the list.
            For Each s In ScreenCollection
                CloseOneScreen(s, True)
            Next

            ScreenCollection.Clear()
        Catch ex As Exception

        End Try
        Try
            ' Forms that CloseOneScreen did not match are disposed here, including their
            ' background images, so no window survives a reload.
            For Each sh As ScreenFormReal In ScreenCollectionReal
                Try
                    If sh.BackgroundImage IsNot Nothing Then
                        Try
                            sh.BackgroundImage.Dispose()
                        Catch ex As Exception

                        End Try
                    End If
                    sh.Controls.Clear()
                    sh.HSControls.Clear()
                    sh.ScreenData = Nothing
                    sh.Close()
                    sh.Dispose()
                Catch ex As Exception

                End Try
            Next
            ScreenCollectionReal.Clear()
        Catch ex As Exception

        End Try

        Try
            ' Images in the cache are disposed as well as dropped; any screen that still held one
            ' could no longer draw it.
            For Each img As Image In imagecache
                Try
                    img.Dispose()
                Catch ex As Exception

                End Try
            Next
            imagecache.Clear()
        Catch ex As Exception

        End Try

        Try
            GC.Collect()
        Catch ex As Exception

        End Try
        ' Lets closed windows vanish before the caller carries on.
        System.Windows.Forms.Application.DoEvents()

    End Sub
#End Region

    Public Delegate Sub BackFormMessageRealDelegate(ByVal msg As String)
    ''' <summary>
    ''' Safe to call from any thread; the text is added on the UI thread.
    ''' </summary>
    Public Sub BackFormMessage(ByVal msg As String)
        If Me.InvokeRequired Then
            Dim d As New BackFormMessageRealDelegate(AddressOf BackFormMessageReal)
            Dim o(0) As Object
            o(0) = msg
            Me.Invoke(d, o)
            Exit Sub
        End If
        BackFormMessageReal(msg)
    End Sub
    Private Sub BackFormMessageReal(ByVal msg As String)
        ' Before Startup_Load has built the log box, messages are dropped.
        If BackFormList Is Nothing Then Exit Sub
        ' Newest first: after "A" then "B", the box reads "B" above "A", so the latest step is
        ' always at the top.
        BackFormList.Text = msg + vbCrLf + BackFormList.Text
        BackForm.BringToFront()
        BackForm.Refresh()
        System.Windows.Forms.Application.DoEvents()
        ' Scroll bars are set only once, on the first message.
        If BackFormList.ScrollBars <> ScrollBars.Vertical Then BackFormList.ScrollBars = ScrollBars.Vertical
    End Sub
    ''' <summary>
    ''' Hidden exit: a tap within 50 pixels of BackForm's top-right corner asks to quit. On an
    ''' 800-wide form, X 760 and Y 20 qualify because 760 &gt; 750 and 20 &lt; 50.
    ''' </summary>
    Private Sub BackFormButExit(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.X > BackForm.Width - 50 And e.Y < 50 Then
            If MsgBox("Exit QuaveRel?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then MHandler_Exit_Real()

        End If
    End Sub
    ''' <summary>
    ''' Loads a bitmap from a resource compiled into the exe. Any failure, such as a wrong name,
    ''' gives Nothing instead of an exception.
    ''' </summary>
    Public Function GetEmbeddedImage(ByVal strName As String) As Bitmap

        Try
            Return New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(strName))
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Does only the quick setup needed to show the splash and log forms, then starts tmrStartup.
    ''' The slow steps then run after Load returns and the splash has painted.
    ''' </summary>
    Private Sub Startup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' StartingUp stays True until the screens are built in tmrStartup_Tick.
        StartingUp = True
        System.Threading.Thread.CurrentThread.Name = "Main Thread " & Now.ToString

        ' Folder of the running exe; the custom splash is looked for there.
        Dim exeFolder As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName)


        ' A CustomSplash.bmp next to the exe replaces the built-in splash image.
        Dim splash As String = exeFolder & "\CustomSplash.bmp"
        If File.Exists(splash) Then
            Me.PictureBox1.Image = MyImageFromFile(splash)
        Else
            Me.PictureBox1.Image = GetEmbeddedImage("SymeTo.quaverel-ceclient-splash.jpg")
        End If

        ' The log form is built in code, not in the designer. It is shown first and sent back, so
        ' the startup form and later screens sit above it.
        BackForm = New Form
        BackForm.WindowState = FormWindowState.Maximized
        BackForm.ControlBox = False

        BackForm.Menu = Nothing
        BackForm.BackColor = Color.Navy
        BackForm.SendToBack()
        BackForm.Show()
        BackForm.FormBorderStyle = FormBorderStyle.None
        BackFormList = New TextBox
        BackFormList.Multiline = True
        BackForm.Controls.Add(BackFormList)
        BackFormList.Left = 0
        BackFormList.Top = 0
        ' Larger font on the screen detected by IsRBR70Screen.
        If IsRBR70Screen = True Then
            BackFormList.Font = New Font("Arial", 12, FontStyle.Bold)
        Else
            BackFormList.Font = New Font("Arial", 9, FontStyle.Bold)
        End If

        BackFormList.ForeColor = Color.White
        BackFormList.BackColor = Color.Navy

        ' The log box fills the whole form, so every tap on the form lands on the box;
        ' BackFormButExit is wired to the form itself.
        BackFormList.Height = BackForm.Height
        BackFormList.Width = BackForm.Width
        AddHandler BackForm.MouseDown, AddressOf BackFormButExit

        ' Created before any Broadcast can arrive, so Broadcast_Local finds it in place.
        messageForm = New PPCMessage
        messageForm.ShowBubble = True
        BackForm.Menu = Nothing
        BackForm.ControlBox = False
        BackForm.FormBorderStyle = FormBorderStyle.None
        BackForm.WindowState = FormWindowState.Maximized
        BackForm.Text = ""

        Me.Menu = Nothing
        Me.ControlBox = False
        Me.FormBorderStyle = FormBorderStyle.None
        Me.WindowState = FormWindowState.Maximized
        Me.Text = ""
        Me.BackColor = Color.Navy
        ' Centres the splash horizontally: a 240-wide form and a 200-wide picture give Left 20.
        Me.PictureBox1.Left = (Me.Width - Me.PictureBox1.Width) / 2

        LblStatus.ForeColor = Color.White
        Me.Show()
        LblVer.Text = Assembly.GetExecutingAssembly().GetName().Version().ToString()
        LblStatus.Text = "Loading..."
        Me.Refresh()
        System.Windows.Forms.Application.DoEvents()

        ' Applies the saved brightness on that screen at startup; a stored value below 20, such as
        ' 5, is replaced by 100 so the display is never left too dark to use.
        If IsRBR70Screen() = True Then
            Try
                Dim bright As Integer = Settings("ScreenBrightness", False, "False")
                If bright < 20 Then bright = 100
                RBR70.SetBrightness(bright)
            Catch ex As Exception

            End Try

        End If
        Try
            ' Only the PID is used; ownTid is read but has no further use here.
            Dim ownPid As Integer = OpenNETCF.Diagnostics.ProcessHelper.GetCurrentProcessID
            Dim ownTid As Integer = OpenNETCF.Diagnostics.ProcessHelper.GetCurrentThreadID

            Dim isOpen As Boolean = False
            Dim iOpenCount As Integer = 0

            ' Counts running processes whose exe name matches this one. If this process is in the
            ' list and more than one match exists, every other match is killed, so the newest
            ' instance wins.
            Dim procList() As OpenNETCF.ToolHelp.ProcessEntry = OpenNETCF.ToolHelp.ProcessEntry.GetProcesses
            Dim proc As OpenNETCF.ToolHelp.ProcessEntry
            For Each proc In procList
                If proc.ProcessID = ownPid Then
                    isOpen = True
                End If
                If System.IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName).Trim.ToLower = proc.ExeFile.Trim.ToLower Then
                    iOpenCount += 1
                End If
            Next

            ' With one match there are no duplicates. If the snapshot does not contain our PID,
            ' nothing is killed.
            If isOpen = True And iOpenCount > 1 Then
                ' kill all other instances
                For Each proc In procList
                    If proc.ProcessID <> ownPid Then
                        ' if module name matches our module name then kill that process
                        If System.IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName).Trim.ToLower = proc.ExeFile.Trim.ToLower Then
                            proc.Kill()
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
        End Try

        gStartup = Me

        ' InitVars and GetClientInfo run before UPNP is created and before tmrStartup fires, so
        ' the tick sees initialised settings.
        InitVars()
        GetClientInfo()

        System.Windows.Forms.Application.DoEvents()

        ' The object is created now but starts listening only if tmrStartup_Tick finds no stored
        ' server address.
        UPNPObj = New UPNP

        ' 100 ms is long enough for Load to return and the splash to paint before the long startup
        ' work begins.
        tmrStartup.Interval = 100
        tmrStartup.Enabled = True

    End Sub

    ''' <summary>
    ''' One-shot: the timer turns itself off and drops its reference, so the startup sequence runs
    ''' exactly once.
    ''' </summary>
    Private Sub tmrStartup_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrStartup.Tick
        tmrStartup.Enabled = False
        tmrStartup = Nothing
        Me.LblStatus.Text = "Checking settings..."
        Me.Refresh()

        Try

            ' Registered here, not in Load, so failures in the rest of startup and later are
            ' logged and shown.
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MYExceptionHandler

        Catch ex As Exception


        End Try
        Try
            ' Turns off window animation and calls SetSystemMemoryDivision(1000). Both only work
            ' on a device, and the Catch lets the desktop run on.
            Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\GWE", "Animate", 0)
            Call SetSystemMemoryDivision(1000)
        Catch ex As Exception
            ' Not on a device: no window animation setting or memory division to set.
        End Try
        'InputConfig value of "0" defers handling of touchscreen events to the OS.
        'InputConfig value of "1" defers handling of touchscreen events to the app that registers and processes RIMs (raw input messages).
        'InputConfig value of "2" determines which method receives touchscreen events on a "per-message" basis in the OS Window Manager (default).
        'http://msdn2.microsoft.com/en-us/library/ms937595.aspx
        Try
            ' Sets touch input to 2, the per-message mode listed above; failure is ignored.
            Registry.SetValue("HKEY_LOCAL_MACHINE\ControlPanel", "InputConfig", 2)
        Catch ex As Exception
        End Try

        ' Setup order: a missing root path is set to exe folder\Skins first, then missing network
        ' settings open the client config dialog.
        If Not RootPathOK() Then
            ChangeRootPath_Real()
        End If

        If NetConfigOK() = False Then

            Call MHandler_ClientConfig_Real()

        End If

        ' All three checks are run again after the prompts. The program goes on only if the XML
        ' file, root path and network settings are all valid; otherwise each missing item gets its
        ' own message and the client exits.
        If XMLFileOK() = True And RootPathOK() = True And NetConfigOK() = True Then

        Else
            ' Must have a valid XML file and root path
            If NetConfigOK() = False Then
                ' Each failing check gets its own message, so a user missing two settings sees two
                ' boxes before exit.
                MsgBox("This program is shutting down - network configuration information is required.")
            End If
            If XMLFileOK() = False Then
                MsgBox("This program is shutting down - selection of an XML configuration is required.")
            End If
            If RootPathOK() = False Then
                MsgBox("This program is shutting down - selection of a root graphics path is required.")
            End If
            ' MHandler_Exit_Real runs on the UI thread, Invoked if needed; Close and Exit Sub
            ' follow so no later startup step runs.
            If Me.InvokeRequired Then
                Dim d As New MHandler_Exit_Delegate(AddressOf MHandler_Exit_Real)
                Me.Invoke(d)
            Else
                MHandler_Exit_Real()
            End If
            Try
                Me.Close()
            Catch ex As Exception

            End Try
            Exit Sub
        End If

        ' An empty ServerLocation means no stored server address, so the client listens for UPNP
        ' replies for up to 30 seconds.
        If ServerLocation = "" Then
            ' We have not used UPNP to locate BravoBex on our LAN and we have no IP address for our server, try to use UPNP to find it. Give up after 30 seconds

            Dim startime As DateTime = Now
            ' Starting at 3000 makes the first pass show the waiting message at once. After that
            ' it is refreshed every 3000 ms, that is every 30 passes of 100 ms.
            Dim sleepcount As Integer = 3000
            UPNPObj.StartListening()
            Do
                If sleepcount >= 3000 Then
                    Me.LblStatus.Text = "Waiting to obtain IP address from BravoBex..."
                    Me.Refresh()
                    sleepcount = 0
                End If
                System.Windows.Forms.Application.DoEvents()
                ' Sleeping in 100 ms steps with DoEvents keeps the splash responsive while the
                ' UPNP listener fills BravoBexIP.
                System.Threading.Thread.Sleep(100)
                sleepcount += 100
                If UPNPObj.BravoBexIP <> "" Then
                    ServerLocation = UPNPObj.BravoBexIP
                    Me.LblStatus.Text = "BravoBex found at IP " & ServerLocation
                    Me.Refresh()
                    ' Pauses 1 s so the found address can be read, then saves it to settings so
                    ' later startups skip discovery.
                    System.Threading.Thread.Sleep(1000)
                    Settings("ServerLocation", False, "False") = ServerLocation
                    Exit Do
                End If

                ' Gives up once 30 whole seconds have passed since startime, leaving
                ' ServerLocation empty.
                If DateDiff(DateInterval.Second, startime, Now) >= 30 Then
                    Exit Do
                End If

            Loop
            ' Listening stops whether or not an address was found.
            UPNPObj.StopListening()
        End If

        ' Neither settings nor UPNP gave an address, so the user is asked to enter one.
        If ServerLocation = "" Then
            MHandler_ClientConfig_Real()
        End If
        Me.LblStatus.Text = "Loading Configuration..."
        Me.Refresh()

        ' Clears old state before loading the project named by the LastProject setting.
        ClearAll()
        LoadConfigFromFile(Settings("LastProject", False, "False"), False)

        ' A FontScaling of 0 from the loaded configuration is treated as 1, so it can't scale
        ' fonts to nothing.
        If AppData.FontScaling = 0 Then AppData.FontScaling = 1

        Me.LblStatus.Text = "Connecting to server..."
        Me.Refresh()

        Dim errMsg As String = ""

        ' The first connect is made here, not by tmrConnect, which starts only after the screens
        ' exist.
        errMsg = NetUtil.Start_Client_Connection

        ' Connecting can start shutdown; if it did, startup stops here without building screens.
        If ShuttingDown = True Then
            Exit Sub
        End If
        Try

            ' A failed connect does not stop startup: screens are still built, and the connect
            ' timer retries every 30 seconds.
            If errMsg.Trim <> "" Then
                Me.LblStatus.Text = "Connection to the server failed. Will retry in a few seconds... "
                System.Threading.Thread.Sleep(2000)
                ' Makes the connect timer fetch data if it later finds the link already up without
                ' a fresh connect.
                NeedToReloadDataFromBravoBex = True
            Else
                ' got a connection there, lets get all devices and events
                Me.LblStatus.Text = "Connection to BravoBex was successful, getting data..."
                Try

                    errMsg = ""
                    ' A non-blank result is shown on the splash, but startup goes on with whatever
                    ' data arrived.
                    errMsg = Get_AllData_FromBravoBex()
                    If errMsg.Trim <> "" Then
                        Me.LblStatus.Text = "Failed to get device data from BravoBex. The error message is: " + errMsg
                    End If
                Catch ex As Exception
                    Me.LblStatus.Text = "Failed to get device data from BravoBex. The exception error message is: " + ex.Message
                    ' An exception while fetching data ends startup here, before screens are built
                    ' or either timer is started.
                    Exit Sub
                End Try
                ' Picks the summary text from which of music and thermostats are present: 0 music
                ' and 3 thermostats gives the "Devices, Events, and 3 Therms" wording.
                If HSMusic.Count > 0 And HSThermostats.Count > 0 Then
                    Me.LblStatus.Text = "Using " + HSDevices.Count.ToString + " Devices, " + HSEvents.Count.ToString + " Events, " + HSMusic.Count.ToString + " Music APIs, and " + HSThermostats.Count.ToString + " Therms from BravoBex."

                ElseIf HSMusic.Count = 0 And HSThermostats.Count > 0 Then
                    Me.LblStatus.Text = "Using " + HSDevices.Count.ToString + " Devices, " + HSEvents.Count.ToString + " Events, and " + HSThermostats.Count.ToString + " Therms from BravoBex."

                ElseIf HSMusic.Count > 0 And HSThermostats.Count = 0 Then
                    Me.LblStatus.Text = "Using " + HSDevices.Count.ToString + " Devices, " + HSEvents.Count.ToString + " Events, and " + HSMusic.Count.ToString + " Music APIs from BravoBex."
                Else
                    Me.LblStatus.Text = "Using " + HSDevices.Count.ToString + " Devices, and " + HSEvents.Count.ToString + " Events from BravoBex."
                End If
            End If

            Me.LblStatus.Text = "Building screens..."
            Me.Refresh()

            ' Show_Screens sets OKToHide only when it found and showed a main screen, so the
            ' splash stays up if there is none.
            Call Show_Screens()
            If OKToHide = True Then
                Me.Visible = False
            End If

            ' A HideMouse setting of True hides the cursor for touch-only use.
            If Settings("HideMouse", True, "False") Then
                Cursor.Hide()
            End If

            ' From here, code that checks StartingUp treats the client as fully running.
            StartingUp = False
            ' Pushes current device values to the new screens if the link is up.
            If NetUtil.Connected = True Then Force_HSDevice_Update("")

            ' A DimTimer setting that can't be read as a number turns dimming off (0). Brightness
            ' below 10 is raised to 10: a stored 4 becomes 10.
            If IsRBR70Screen = True Then
                Try
                    DimDuration = Settings("DimTimer", False, "False")
                Catch
                    DimDuration = 0
                End Try
                Dim brt As Integer = RBR70.GetBrightness
                If brt < 10 Then RBR70.SetBrightness(10)
            End If
            'Dimming only starts after the first screen has been shown.

            Try
                ' Power notifications and the ShowWindow call need coredll; on the desktop they
                ' throw, and startup carries on.
                RegisterForPowerNotifications()
                ShowWindow(BackForm.Handle, 6)
            Catch ex As Exception
                ' Not on a device: no power notifications, and the back form stays as it is.
            End Try
            ' Both polling timers start only now, after screens exist: device changes every 250
            ' ms, connection checks every 30 s.
            tmrDeviceChange.Interval = 250
            tmrDeviceChange.Enabled = True
            tmrConnect.Interval = 30000
            tmrConnect.Enabled = True

        Catch ex As Exception
            Call Log("QuaveRel_Exception.log", "Startup Load exception(" & Erl().ToString & "): " & ex.Message)
            MsgBox("Startup load exception: " & ex.Message & "->" & Err.Erl.ToString)
        End Try

    End Sub
    Private Delegate Sub DisconnectFromServerDelegate()
    ''' <summary>
    ''' Called from WaitThreadProc's background thread and Invoked onto the UI thread;
    ''' DisconnectFromServerReal does the work.
    ''' </summary>
    Private Sub DisconnectFromServer()
        If Me.InvokeRequired Then
            Dim d As New DisconnectFromServerDelegate(AddressOf DisconnectFromServerReal)
            Me.Invoke(d)
        Else
            DisconnectFromServerReal()
        End If
    End Sub
    Private Sub DisconnectFromServerReal()
    End Sub
    Private Delegate Sub ReconnectToServerDelegate()
    ''' <summary>
    ''' Also called from the power thread; the reconnect work runs on the UI thread through Invoke.
    ''' </summary>
    Private Sub ReconnectToServer()
        If Me.InvokeRequired Then
            Dim d As New ReconnectToServerDelegate(AddressOf ReconnectToServerReal)
            Me.Invoke(d)
        Else
            ReconnectToServerReal()
        End If
    End Sub
    Private Sub ReconnectToServerReal()
    End Sub

    ''' <summary>
    ''' Used by tmrStartup_Tick to run MHandler_Exit_Real on the UI thread.
    ''' </summary>
    Public Delegate Sub MHandler_Exit_Delegate()

    ''' <summary>
    ''' The thread is created before the queue exists but started only after the queue is made and
    ''' registered, so the reader opens a queue that is already getting broadcasts.
    ''' </summary>
    Private Sub RegisterForPowerNotifications()
        'Create the wait thread
        m_th = New Thread(AddressOf WaitThreadProc)

        'Create the message queue
        Dim options As New MSGQUEUEOPTIONS
        options.Initialize()
        ' Writer end of the named queue; RequestPowerNotifications posts PBT_TRANSITION broadcasts
        ' into it.
        m_hQueue = CreateMsgQueue("PowerEventWaitQueue", options)

        'Request Notifications
        RequestPowerNotifications(m_hQueue, PowerEventType.PBT_TRANSITION)

        'start the thread
        m_th.Start()
    End Sub

    ''' <summary>
    ''' Background loop that reads power broadcasts and turns transitions to on or to the zero idle
    ''' state into reconnect or disconnect calls on the UI thread.
    ''' </summary>
    Private Sub WaitThreadProc()
        'Open the same queue in the same process
        Dim options As New MSGQUEUEOPTIONS
        options.Initialize()
        options.bReadAccess = 1
        ' Opening the same name with read access gives a reader handle on the queue created in
        ' RegisterForPowerNotifications.
        Dim hQueue As Integer = CreateMsgQueue("PowerEventWaitQueue", options)

        Dim pdwFlags As Integer
        Dim lpNumberOfBytesRead As Integer
        ' Waits up to 100 ms per pass, so the loop wakes regularly even with no messages.
        While (1 = 1)

            'wait until an event triggers
            If (WaitForSingleObject(hQueue, 100) = WAIT_OBJECT_0) Then

                'read the queue
                Dim power As New POWER_BROADCAST(1024)
                ' Reads one message into a fresh 1025-byte buffer; Message and Flags are then
                ' decoded from offsets 0 and 4.
                ReadMsgQueue(hQueue, power.Data, power.Data.Length, lpNumberOfBytesRead, 0, pdwFlags)
                ' A transition with flags equal to POWER_STATE_ON triggers ReconnectToServer.
                If ((power.Message = PowerEventType.PBT_TRANSITION) And (power.Flags = PowerState.POWER_STATE_ON)) Then
                    ReconnectToServer()
                End If
                ' A transition with flags 0 matches POWER_STATE_IDLE3 and triggers
                ' DisconnectFromServer.
                If ((power.Message = PowerEventType.PBT_TRANSITION) And (power.Flags = PowerState.POWER_STATE_IDLE3)) Then
                    DisconnectFromServer()
                End If

            End If
        End While

    End Sub

    ''' <summary>
    ''' Asks the system to post the chosen broadcast types into the queue given by hMsgQ.
    ''' </summary>
    Public Declare Function RequestPowerNotifications Lib "coredll" (ByVal hMsgQ As Integer, ByVal Flags As PowerEventType) As Integer
    ''' <summary>
    ''' Counts 250 ms device-change ticks; on the fourth it is reset, giving one host-time update
    ''' per second.
    ''' </summary>
    Private secstimer As Integer
    ''' <summary>
    ''' Returns WAIT_OBJECT_0 when the handle is signalled before the timeout.
    ''' </summary>
    Declare Function WaitForSingleObject Lib "coredll" (ByVal hHandle As Int32, ByVal dwMilliseconds As Int32) As Int32

    Private Sub tmrDeviceChange_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrDeviceChange.Tick

        ' Off while Device_Change_Proc runs, so a slow pass cannot overlap the next tick; errors
        ' are ignored and the timer is always re-armed.
        tmrDeviceChange.Enabled = False
        Try
            Device_Change_Proc()
        Catch ex As Exception

        End Try

        secstimer = secstimer + 1
        ' Every fourth tick: 4 × 250 ms = about 1 second.
        If secstimer = 4 Then
            'Why the weird code in VB.NET for calculating dates?
            'Because we need it to work to calculate even at the end of the local year when the date is rolled back to Jan 1, but
            'the time does everything including go on Daylight Savings Time.
            secstimer = 0
            Dim s As Integer
            ' Host time is OrigHostTime plus the seconds passed since LocalTime. With LocalTime
            ' 12:00:00, Now 12:00:10 and OrigHostTime 08:00:00, HostTime becomes 08:00:10.
            s = DateDiff(DateInterval.Second, LocalTime, Now)
            ' CheckReplacementVarChange(True) then runs against the updated HostTime.
            HostTime = DateAdd(DateInterval.Second, s, OrigHostTime)
            Call CheckReplacementVarChange(True)
        End If

        tmrDeviceChange.Enabled = True

    End Sub

    ''' <summary>
    ''' Does not ask the user: it always sets the root path to the Skins folder next to the exe,
    ''' saves it to settings and reports it.
    ''' </summary>
    Public Sub ChangeRootPath_Real()
        Dim open1 As New OpenFileDialog
        Dim exeFolder As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName)

        RootPath = exeFolder & "\Skins"
        Settings("RootGraphicsPath", False, "False") = RootPath

        MsgBox("root path set to " & RootPath)

    End Sub

    ''' <summary>
    ''' Builds a real form for every screen, logs each build's change in free memory to BackForm,
    ''' and shows only the main screen. OKToHide tells the caller whether the splash may be hidden.
    ''' </summary>
    Public Sub Show_Screens()
        Dim blnset As Boolean
        Dim s As ScreenForm
        Dim mainForm As ScreenFormReal = Nothing
        ' OKToHide stays False unless a main screen is found and shown.
        OKToHide = False


        Dim available As Integer
        Dim ff As ScreenFormReal
        Try
            For Each s In ScreenCollection
                ' Any screen already on display is hidden, and its layout suspended, before forms
                ' are built.
                If s.ActiveForm IsNot Nothing AndAlso s.ActiveForm.Visible = True Then
                    s.ActiveForm.Visible = False
                    System.Windows.Forms.Application.DoEvents()
                    Try
                        s.ActiveForm.SuspendLayout()
                    Catch ex As Exception

                    End Try
                End If
                ' Free memory is read before each build. A screen whose build takes free memory
                ' from 30,000,000 to 29,500,000 is logged as "Title:500000".
                available = MemoryManagement.AvailablePhysicalMemory
                ' If more than one screen is marked IsMain, the last one in the collection is the
                ' one shown.
                If s.ScreenData.IsMain = True Then
                    mainForm = Get_ScreenFormReal(s)
                    blnset = True
                Else
                    LblStatus.Text = "Building screen: " & s.ScreenData.ScreenTitle
                    Me.Refresh()
                    ff = Get_ScreenFormReal(s)
                End If
                BackFormMessage(s.ScreenData.ScreenTitle & ":" & (available - MemoryManagement.AvailablePhysicalMemory).ToString)
                available = MemoryManagement.AvailablePhysicalMemory
            Next
            ' Only the main form is shown; the others are built but stay hidden until opened.
            If blnset = True Then
                OKToHide = True
                mainForm.Show()
            Else
                MsgBox("Warning, no screen was marked as a main screen, so no screens to show", MsgBoxStyle.Critical)
                OKToHide = False
            End If
        Catch ex As Exception
            Log("QuaveRel_Exception.log", "Exception (Show_Screens) finding screen to show: " & ex.Message)
        End Try
        If ShuttingDown = True Then Exit Sub

        System.Windows.Forms.Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Closing the form ends the process through Startup_Closing, so MHandler_Exit is reached only
    ''' if Close returns.
    ''' </summary>
    Private Sub butEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butEnd.Click
        Me.Close()
        MHandler_Exit(sender, e)
    End Sub

    ''' <summary>
    ''' Caches IsRBR70Screen's answer, so the registry is read at most once per run.
    ''' </summary>
    Private IsRBR70ScreenChecked As Boolean
    Private LocalIsRBR70Screen As Boolean
    ''' <summary>
    ''' True when HKLM\Platform's Name value contains "EDB9307/12/15" after its first character; a
    ''' missing key or empty value gives False.
    ''' </summary>
    Public Function IsRBR70Screen() As Boolean
        If IsRBR70ScreenChecked = True Then
            Return LocalIsRBR70Screen
        End If

        ' The key is opened writable, though only Name is read.
        Dim k As RegistryKey = Registry.LocalMachine.OpenSubKey("Platform", True)
        Dim val As String
        If k Is Nothing Then
            IsRBR70ScreenChecked = True
            LocalIsRBR70Screen = False
            Return False
        End If
        val = k.GetValue("Name")

        If val = "" Then
            IsRBR70ScreenChecked = True
            LocalIsRBR70Screen = False
            Return False
        End If

        ' IndexOf > 0 needs the text to start after position 0; a Name that begins with it returns
        ' 0 and gives False.
        If val.IndexOf("EDB9307/12/15") > 0 Then
            IsRBR70ScreenChecked = True
            LocalIsRBR70Screen = True
            Return True
        Else
            IsRBR70ScreenChecked = True
            LocalIsRBR70Screen = False
            Return False
        End If

    End Function
#Region "Hide Task Bar"
    ''' <summary>
    ''' Measured once when the class loads: screen height minus working-area height, so 320 - 294
    ''' gives 26. UnhideTaskbar restores the bar to this height.
    ''' </summary>
    Public Shared TaskbarHeight As Integer = _
Screen.PrimaryScreen.Bounds.Height - Screen.PrimaryScreen.WorkingArea.Height

    ''' <summary>
    ''' Hides the shell taskbar window. If it isn't found, nothing happens; any exception shows a
    ''' message box.
    ''' </summary>
    Public Shared Sub HideTaskbar()
        ' Now go and hide the Start Bar
        Try
            Dim HH_TASKBAR As IntPtr = FindWindow("HHTaskBar", Nothing)

            If HH_TASKBAR <> IntPtr.Zero Then

                ' SWP_HIDEWINDOW hides the window, and the position and size arguments are all 0.
                SetWindowPos( _
                    HH_TASKBAR, _
                    0, _
                    0, _
                    0, _
                    0, _
                    0, _
                SWP.SWP_HIDEWINDOW)

            End If
        Catch
            MessageBox.Show("Could not hide Start Bar.")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the taskbar at the top, full screen width and TaskbarHeight tall. Missing native DLLs
    ''' on the desktop are ignored; other failures show a message.
    ''' </summary>
    Public Shared Sub UnhideTaskbar()
        ' Now go and make the Start Bar visible
        Try
            Dim HH_TASKBAR As IntPtr = FindWindow("HHTaskBar", Nothing)

            If HH_TASKBAR <> IntPtr.Zero Then

                SetWindowPos( _
                    HH_TASKBAR, _
                    0, _
                    0, _
                    0, _
                    Screen.PrimaryScreen.Bounds.Width, _
                    TaskbarHeight, _
                SWP.SWP_SHOWWINDOW)

            End If
        Catch ex As DllNotFoundException
            ' Not on a device: no taskbar to show.
        Catch
            MessageBox.Show("Could not show Start Bar.")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Deletes files under dir, recursing into subdirectories when recursive is True; directories
    ''' themselves are not removed. Returns True only if no step threw.
    ''' </summary>
    Public Function RecursiveDelete(ByVal dir As String, ByVal recursive As Boolean) As Boolean

        Dim IsDeleted As Boolean = False
        Try
            ' A missing folder is reported by the DirectoryNotFoundException thrown here, which
            ' the Catch below turns into a False result.
            If System.IO.Directory.Exists(dir) = False Then
                IsDeleted = False
                Throw New System.IO.DirectoryNotFoundException(dir & " cannot be found! Please retry your request")
            End If
            Dim targetDirectories() As String = System.IO.Directory.GetDirectories(dir)
            Dim fileList As String()
            Dim fileEntry As String
            Dim subfiles As String()
            Dim subfile As String
            Dim k As String
            Dim i As Integer
            ' Files directly in dir go first; with recursive False, only these are deleted.
            fileList = System.IO.Directory.GetFiles(dir)
            For Each fileEntry In fileList
                System.IO.File.Delete(fileEntry)
            Next
            ' For each subdirectory, its own files are deleted here before the recursive calls go
            ' deeper.
            For i = 0 To targetDirectories.Length - 1 ' delete all files
                subfiles = System.IO.Directory.GetFiles(targetDirectories(i))

                If recursive = True Then
                    For Each subfile In subfiles
                        System.IO.File.Delete(subfile)
                    Next
                    'we route this to itself
                    For Each k In targetDirectories
                        ' Each nested call returns its own result, but that result is ignored
                        ' here.
                        RecursiveDelete(k, recursive)

                    Next
                End If
            Next


            ' Reached only when every delete succeeded; the first failing file stops the run and
            ' gives False.
            IsDeleted = True


        Catch ex As Exception
            IsDeleted = False
        End Try

        Return IsDeleted
    End Function


End Class
