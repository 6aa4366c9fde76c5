' Holds the client's shared module state and moves server-side changes onto the screens.
' Device_Change_Proc drains several queues in order: one audio file, the client actions, device
' change codes, music changes and RSS items. It turns the device codes that concern a shown screen
' into ChangeItem entries on SFDeviceChange, which Check_HSDevice_Proc then hands to every control
' of each visible screen form. Get_ScreenFormReal finds or builds the real form for a screen
' definition and records its device references in SFDevicesUsed, which the thermostat branch of
' Device_Change_Proc checks. Both procedures walk ScreenCollection only while holding
' screenLockObj.
Imports OpenNETCF.Threading
Imports OpenNETCF.Net
Imports OpenNETCF.Windows.Forms
Imports System.Threading
Imports Microsoft.Win32
Imports System.Drawing.Drawing2D
Imports System.Media
Imports util2
Imports json

Partial Module Util
    Public DimTimer As Date = Now
    Public DimDuration As Integer
    Public IsDimmed As Boolean = False

    Public OldLevel As Integer
    Public OffLineMode As Boolean
    Public ForceScreenDataUpdate As Boolean
    Public ActionBusy As Boolean
    Public AddTitleBarOverride As Boolean = False
    Public NoShowInTaskbarOverride As Boolean = False
    Public LastScreenPasscode As String = ""
    Public LastPress As Date = Now

    Public Const EmptyText As String = "|-|"
    ''' <summary>
    ''' ScreenCollection holds ScreenForm definitions and is only iterated under screenLockObj;
    ''' ScreenCollectionReal holds the forms built by Get_ScreenFormReal, which finds them again by
    ''' ScreenTitle.
    ''' </summary>
    Public ScreenCollection As New Collection
    Public ScreenCollectionReal As New List(Of ScreenFormReal)
    Public OKToHide As Boolean = False
    Public AppData As New QuaveRelData
    Public NetConfigOpen As Boolean = False
    Public ClientName As String = ""
    Public ServerLocation As String = ""
    Public ServerPort As Integer = 10200
    Public OLD_ServerLocation As String = ""
    Public OLD_ServerPort As Integer = 10200
    Public OLD_ServerUser As String = "default"
    Public OLD_ServerPass As String = "default"
    Public WithEvents MyHSClient As HSClient
    Public BroadcastMonitorThread As Thread
    Public Const TIMER_CONNECT_INTERVAL As Integer = 30000
    Public bReconnect As Boolean = False
    Public ServerUser As String = ""
    Public ServerPass As String = ""
    Public RootPath As String = "" 'remember this is the folder NOT the XML definitions file
    Public SoundCard As String = ""
    Public ShuttingDown As Boolean = False
    Public BroadcastMonitorAlive As Boolean = False

    'HS Client Changed Items
    Public HSDevices As New SortedList
    Public HSEvents As New SortedList
    Public HSScripts As New List(Of String)
    Public HSMusic As New SortedList
    Public HSMusicZones As New SortedList
    Public Music_CurrentPlaylist_Last_Updated As DateTime = DateTime.MinValue
    Public HSThermostats As New SortedList
    ''' <summary>
    ''' These queues are non-generic, so each item is cast on dequeue: SFDeviceChange holds
    ''' ChangeItem, AudioPlayQueue holds file path strings, DeviceChangeQ holds Integer codes,
    ''' MusicChangeQ holds MusicChangeItem and RSSDataChangeQ holds RSSDataChangeItem. An item of
    ''' the wrong type throws on the cast, and the surrounding Try swallows the error.
    ''' </summary>
    Public SFDeviceChange As New Queue
    Public AudioPlayQueue As New Queue
    Public DeviceChangeQ As New Queue
    Public MusicChangeQ As New Queue
    Public RSSDataChangeQ As New Queue
    Private RSSData As New SortedList
    Public HSDataLoaded As Boolean = False
    Public gStartup As Startup

    Public gOpen As OpenXML

    Public WindowsDefaultProjectFolderPath As String
    Public ReloadConfigFile As String

    Public StartingUp As Boolean
    Public gEXEPath As String

    Public Location2List As New SortedList
    Public Location1List As New SortedList

    Public Const cLastProj As String = "LastProject"
    Public Const cClientName As String = "ClientName"
    Public Const cServerLocation As String = "ServerLocation"
    Public Const cServerPort As String = "ServerPort"
    Public Const cServerUser As String = "ServerUser"
    Public Const cServerPass As String = "ServerPass"
    Public Const cAutoConnect As String = "AutoConnect"

    ''' <summary>
    ''' Time of the last CheckReplacementVarChange call, used by Device_Change_Proc so that call
    ''' runs at most about once a minute.
    ''' </summary>
    Private LastReplacementsTime As Date = Now

    ''' <summary>
    ''' Shared lock taken around every walk over ScreenCollection in this module.
    ''' </summary>
    Public screenLockObj As New Object
    Public Declare Function waveOutSetVolume Lib "coredll.dll" Alias "waveOutSetVolume" (ByVal device As IntPtr, ByVal volume As UInteger) As Integer

    <System.Runtime.InteropServices.DllImport("Coredll.dll", EntryPoint:="SetSystemMemoryDivision")> _
    Public Function SetSystemMemoryDivision(ByVal dwStorePages As UInteger) As Integer
    End Function

    Friend RightClickedControl As HSButton
    Friend RightClickedRealControl As Control
    Friend SelectedControlCollection As New Microsoft.VisualBasic.Collection
    Friend CopyBuffer As New Microsoft.VisualBasic.Collection
    Friend AddGroupObject As HSButton

    Public UseLocation2 As Boolean
    Public bLocationFirst As Boolean
    Public LocationLabel1 As String
    Public LocationLabel2 As String
    Private ClientActionHSB As HSButton

    Public Longitude As String = "-71.53"
    Public Latitude As String = "43.20"
    Public WeatherAPIKey As String = ""
    ''' <summary>
    ''' Negative association codes count downward, so a range is written End To Start; -300 to -312
    ''' spans 13 codes.
    ''' </summary>
    Public Const MusicZone_Assoc_Start As Integer = -300
    Public Const MusicZone_Assoc_End As Integer = -312
    Public Const WM_NCLBUTTONDOWN As Long = &HA1
    Public Const WM_NCLBUTTONUP As Long = &HA2
    Public Const WM_MOUSEMOVE As Long = &H200
    Public Const WM_LBUTTONDOWN As Long = &H201
    Public Const WM_LBUTTONUP As Long = &H202
    Public Const WM_LBUTTONDBLCLK As Long = &H203
    Public Const WM_RBUTTONDOWN As Long = &H204
    Public Const WM_RBUTTONUP As Long = &H205
    Public Const WM_RBUTTONDBLCLK As Long = &H206
    Public MP As OpenNETCF.Media.SoundPlayer

    ''' <summary>
    ''' Does nothing while disconnected, while the main timer is disabled or during startup. When a
    ''' step finds data, it sets bDevicesChanged, which allows the throttled replacement check.
    ''' Check_HSDevice_Proc and any forced update run at the end of every call that gets that far.
    ''' </summary>
    Public Sub Device_Change_Proc()
        Dim bDevicesChanged As Boolean

        Try
            If (NetUtil.Connected = False) Or (NetUtil.DisableMainTimer) Then Exit Sub
            ' Only DeviceChangeQ is cleared on shutdown; the audio, music and RSS queues keep
            ' their items.
            If ShuttingDown Then
                DeviceChangeQ.Clear()
                Exit Sub
            End If
            If StartingUp Then Exit Sub

            'AUDIO PLAY QUEUE CODE
            If AudioPlayQueue.Count > 0 Then
                Dim Filepath As String
                Try
                    Filepath = CType(AudioPlayQueue.Dequeue(), String)
                    If Filepath.EndsWith(".mp3") Then
                        ' The desktop client's Startup plays MP3 files (PlayAudio); the device
                        ' client has no player for them.
                        CObj(gStartup).PlayAudio(Filepath)
                    Else
                        Try
                            ' The SoundPlayer is created on first use and reused afterwards; each
                            ' file replaces SoundLocation before Play.
                            If MP Is Nothing Then
                                MP = New OpenNETCF.Media.SoundPlayer
                            End If
                            MP.SoundLocation = Filepath
                            MP.Play()
                        Catch ex As Exception
                        End Try
                    End If
                Catch ex As Exception

                End Try
            End If

            If DeviceChangeQ IsNot Nothing Then
                Try
                    Dim DevCode As Integer
                    ' Pending client actions are run before any device code is handled, each
                    ' string passed to gStartup.ClientAction.
                    While MyHSClient.ClientActionQ.Count > 0
                        gStartup.ClientAction(CType(MyHSClient.ClientActionQ.Dequeue(), String))
                    End While
                    While DeviceChangeQ.Count > 0
                        ' Set for every dequeued code, including codes that end up producing no
                        ' ChangeItem.
                        bDevicesChanged = True
                        DevCode = CType(DeviceChangeQ.Dequeue(), Integer)
                        ' A positive code adds one ChangeItem per visible screen form. With three
                        ' visible screens, code 42 queues three items, and Check_HSDevice_Proc
                        ' delivers each of them to the controls of every visible screen.
                        If DevCode > 0 Then
                            If NetUtil.Connected Then
                                SyncLock screenLockObj
                                    For Each scf0 As ScreenForm In ScreenCollection
                                        If scf0 Is Nothing = False Then
                                            If scf0.ActiveForm IsNot Nothing Then
                                                If scf0.ActiveForm.Visible Then
                                                    ' Items are added only while fewer than 200 are
                                                    ' queued; once it reaches 200, further changes are
                                                    ' dropped until Check_HSDevice_Proc drains the
                                                    ' queue.
                                                    If SFDeviceChange.Count < 200 Then
                                                        Dim cItem As New ChangeItem
                                                        cItem.code = DevCode
                                                        SFDeviceChange.Enqueue(cItem)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End SyncLock
                            End If
                        ElseIf DevCode <= Therm_Assoc_Start And DevCode >= Therm_Assoc_End Then
                            Dim blnFound As Boolean = False
                            SyncLock screenLockObj
                                For Each scf0 As ScreenForm In ScreenCollection
                                    If scf0 Is Nothing = False Then
                                        If scf0.ActiveForm IsNot Nothing Then
                                            If scf0.SFDevicesUsed.ContainsKey(DevCode.ToString) Then
                                                blnFound = True
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                            End SyncLock
                            ' The lock is released after the search and taken again here, and this
                            ' second pass counts only visible forms, unlike the search.
                            If blnFound = True And NetUtil.Connected Then
                                SyncLock screenLockObj
                                    For Each scf0 As ScreenForm In ScreenCollection
                                        If scf0 Is Nothing = False Then
                                            If scf0.ActiveForm IsNot Nothing Then
                                                If scf0.ActiveForm.Visible Then
                                                    If SFDeviceChange.Count < 200 Then
                                                        Dim cItem As New ChangeItem
                                                        cItem.code = DevCode
                                                        SFDeviceChange.Enqueue(cItem)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End SyncLock
                            End If
                        End If
                    End While
                Catch ex As Exception
                End Try
            End If

            If MusicChangeQ IsNot Nothing Then
                Try
                    While MusicChangeQ.Count > 0
                        bDevicesChanged = True
                        Try
                            Dim mci As MusicChangeItem = CType(MusicChangeQ.Dequeue(), MusicChangeItem)
                            ' A playlist change becomes the fixed code -240 through
                            ' Notify_Of_Change_Code; play-status and song changes both refresh the
                            ' player info. Other change types are dequeued with no effect.
                            Select Case mci.ChangeType
                                Case player_change_values.PlayList
                                    Notify_Of_Change_Code(-240)
                                Case player_change_values.PlayStatusChanged
                                    UpdateMusicPlayerInfo(mci.PIName, mci.APINum, True)
                                Case player_change_values.SongChanged
                                    UpdateMusicPlayerInfo(mci.PIName, mci.APINum, True)
                            End Select
                        Catch ex As Exception

                        End Try
                    End While
                Catch ex As Exception

                End Try
            End If

            If RSSDataChangeQ IsNot Nothing Then
                ' Each RSS item has its own Try, so one bad item is skipped and the rest are still
                ' handled.
                While RSSDataChangeQ.Count > 0
                    bDevicesChanged = True
                    Try
                        Dim rss As RSSDataChangeItem = CType(RSSDataChangeQ.Dequeue(), RSSDataChangeItem)
                        UpdateRSSData(rss)
                    Catch ex As Exception

                    End Try
                End While
            End If

            If bDevicesChanged Then
                ' DateDiff counts whole seconds, so the check needs 61 or more seconds since
                ' LastReplacementsTime, and it runs only when this call dequeued something.
                If DateDiff(DateInterval.Second, LastReplacementsTime, Now) > 60 Then
                    CheckReplacementVarChange(False)
                    LastReplacementsTime = Now
                End If
            End If
            ' Runs on every call, so ChangeItems queued by this call or left over from earlier
            ' ones are delivered now.
            Check_HSDevice_Proc()
            If ForceScreenDataUpdate Then
                ' The flag is cleared before the update runs, so if it is set again during
                ' Force_HSDevice_Update the next call sees it.
                ForceScreenDataUpdate = False
                Force_HSDevice_Update("")
            End If
        Catch ex As Exception
            MsgBox("DV SUB ERROR: " & ex.Message)
            Log("QuaveRel_Exception.log", "FrmStart exception on Dev_Change_Proc: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Drains SFDeviceChange one ChangeItem at a time and takes screenLockObj once per item. For
    ''' each visible screen form, it passes the item to Check_HSButton_Select for every control in
    ''' that screen's HSControls.
    ''' </summary>
    Public Sub Check_HSDevice_Proc()
        Dim DevCode As Integer

        Dim sc As ScreenForm
        Dim c As HSButton

        Try
            If SFDeviceChange.Count > 0 Then
                While SFDeviceChange.Count > 0
                    Dim cItem As ChangeItem = CType(SFDeviceChange.Dequeue(), ChangeItem)
                    DevCode = cItem.code
                    SyncLock screenLockObj
                        For Each sc In ScreenCollection
                            ' Unlike Device_Change_Proc, this loop has no Nothing check on sc
                            ' itself before reading ActiveForm.
                            If sc.ActiveForm Is Nothing = False Then
                                If sc.ActiveForm.Visible Then
                                    Dim HSI As ArrayList = sc.HSControls
                                    Select Case DevCode
                                        ' For positive codes each control has its own Try, so a
                                        ' failing control does not stop delivery to the others.
                                        Case Is > 0
                                            If HSI Is Nothing = False Then
                                                If HSI.Count > 0 Then
                                                    For Each c In HSI
                                                        Try
                                                            Check_HSButton_Select(c, cItem)
                                                        Catch ex As Exception
                                                        End Try
                                                    Next
                                                End If
                                            End If
                                        ' These cases cover the music range, the current-playlist
                                        ' control, the thermostat range and the RSS code. No
                                        ' control here has its own Try, so an exception ends the
                                        ' whole drain through the outer Catch and leaves later
                                        ' items queued for the next call. Codes matching no case
                                        ' are dequeued and dropped.
                                        Case Music_Assoc_End To Music_Assoc_Start, Music_Control.Control_PL_CurrentPlaylist, Therm_Assoc_End To Therm_Assoc_Start, RSSDataAssoc
                                            If HSI Is Nothing = False Then
                                                If HSI.Count > 0 Then
                                                    For Each c In HSI
                                                        Check_HSButton_Select(c, cItem)
                                                    Next
                                                End If
                                            End If
                                    End Select
                                End If
                            End If
                        Next
                    End SyncLock
                End While
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private missing_file_cache As New SortedList
    Public imagecache As New Collection

    Private Declare Function SHGetSpecialFolderPath Lib "coredll.dll" (ByVal hwndOwner As Integer, ByVal lpszPath As String, ByVal nFolder As ceFolders, ByVal fCreate As Boolean) As Boolean

    ''' <summary>
    ''' Returns Nothing for a Nothing SC. Otherwise it returns the first form in
    ''' ScreenCollectionReal whose ScreenTitle equals SC's, so definitions with the same title share
    ''' one form, and a form that is found is returned without copying anything from SC again. A new
    ''' form is built frameless and maximized, takes SC's settings, size, position and backing, and
    ''' adopts SC's controls.
    ''' </summary>
    Public Function Get_ScreenFormReal(ByRef SC As ScreenForm) As ScreenFormReal
        'GET OLD OR CREATE NEW
        If SC Is Nothing Then Return Nothing

        Dim scr2 As ScreenFormReal
        Dim i As Integer
        Dim sf As ScreenFormReal = Nothing
        Dim bScreenIsLoad As Boolean = False

        For i = 0 To ScreenCollectionReal.Count - 1
            scr2 = ScreenCollectionReal.Item(i)
            If scr2 Is Nothing Then
            Else
                ' A Nothing entry in the list is skipped rather than compared.
                If scr2.ScreenData.ScreenTitle = SC.ScreenData.ScreenTitle Then
                    Return scr2
                End If
            End If
        Next
        'NO SCREEN FOUND CREATE A NEW ONE
        sf = New ScreenFormReal
        sf.Visible = False

        ' The form is added before it is configured, so it stays in ScreenCollectionReal and is
        ' returned by later lookups even if a later step fails.
        ScreenCollectionReal.Add(sf)
        sf.ScreenData = New ScreenData

        Try
            sf.FormBorderStyle = Windows.Forms.FormBorderStyle.None
            sf.ControlBox = False
            sf.Menu = Nothing
            sf.WindowState = FormWindowState.Maximized
            sf.Text = ""
            sf.AutoScroll = False
        Catch ex As Exception
            Log("CFQuaveRel_Exception.log", "Exception SF_Load-2: " & ex.Message)
        End Try

        ' Set before PrepareScreen and before the controls are attached.
        SC.ActiveForm = sf  'USED BY ACTIVATE CODE

        sf.PrepareScreen()

        sf.SF = SC
        ' The form gets its own ScreenData object, and the listed fields are assigned one at a
        ' time from the definition; fields not listed keep their defaults.
        If Not (SC.ScreenData Is Nothing) Then
            sf.ScreenData.ID = SC.ScreenData.ID
            sf.ScreenData.IsMain = SC.ScreenData.IsMain
            sf.ScreenData.Passcode = SC.ScreenData.Passcode
            sf.ScreenData.Screen_BackgroundColor = SC.ScreenData.Screen_BackgroundColor
            sf.ScreenData.Screen_BackgroundImage = SC.ScreenData.Screen_BackgroundImage
            sf.ScreenData.Screen_BackgroundImageLayout = SC.ScreenData.Screen_BackgroundImageLayout
            sf.ScreenData.Screen_BackgroundMode = SC.ScreenData.Screen_BackgroundMode
            sf.ScreenData.Height = SC.ScreenData.Height
            sf.ScreenData.Left = SC.ScreenData.Left
            sf.ScreenData.Screen_Text = SC.ScreenData.Screen_Text
            sf.ScreenData.Top = SC.ScreenData.Top
            sf.ScreenData.Width = SC.ScreenData.Width
            sf.ScreenData.ScreenTitle = SC.ScreenData.ScreenTitle
            sf.ScreenData.Animate_Style = SC.ScreenData.Animate_Style
            sf.ScreenData.Animate_Delay = SC.ScreenData.Animate_Delay
            sf.ScreenData.Orientation = SC.ScreenData.Orientation
            sf.ScreenData.LinkedScreen = SC.ScreenData.LinkedScreen
            sf.ScreenData.Device_Types = SC.ScreenData.Device_Types
            sf.ScreenData.AlphaValue = SC.ScreenData.AlphaValue
        End If

        Try
            ' The stored colour is an ARGB integer; if the conversion or assignment throws, the
            ' form keeps its default back colour.
            sf.BackColor = System.Drawing.Color.FromArgb(sf.ScreenData.Screen_BackgroundColor)

        Catch ex As Exception

        End Try

        sf.BackgroundImage = Nothing
        If SC.backgroundImage Is Nothing = False Then
            ' Clone gives the form its own image instead of sharing the definition's Image object.
            sf.BackgroundImage = CType(SC.backgroundImage.Clone, System.Drawing.Image)
        End If
        sf.BackgroundImageLayout = SC.BackgroundImageLayout

        Try
            ' A zero width or height means the primary screen's working area. For example, Width 0
            ' and Height 320 give a client size of the working-area width by 320.
            If sf.ScreenData.Width = 0 Then
                sf.ScreenData.Width = Screen.PrimaryScreen.WorkingArea.Width
            End If
            If sf.ScreenData.Height = 0 Then
                sf.ScreenData.Height = Screen.PrimaryScreen.WorkingArea.Height
            End If
            Dim newS As New Size
            newS.Width = sf.ScreenData.Width
            newS.Height = sf.ScreenData.Height
            ' ClientSize is assigned only when it differs from the wanted size.
            If DirectCast(sf, Control).ClientSize <> newS Then
                DirectCast(sf, Control).ClientSize = newS
            End If
        Catch ex As Exception
            Log("CFQuaveRel_Exception.log", "Exception SF_Load-1: " & ex.Message)
        End Try

        Try
            sf.Left = SC.ScreenData.Left
            sf.Top = SC.ScreenData.Top
        Catch ex As Exception

        End Try

        sf.Text = sf.ScreenData.ScreenTitle
        ' The Add Titlebar setting or -t gives every screen a title bar; -n keeps them off the task bar.
        If Settings("Add Titlebar", Boolean.TrueString, Boolean.FalseString) Or AddTitleBarOverride Then sf.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
        If NoShowInTaskbarOverride Then sf.ShowInTaskbar = False
        ' The backing and background are built from SC's controls before those controls are
        ' attached to the new form below.
        SetScreenBacking(SC, sf)

        sf.BuildBackground(SC.HSControls)

        Try
            If SC.HSControls Is Nothing = False Then
                If SC.HSControls.Count > 0 Then
                    ' The same HSButton objects are added to the new form's HSControls. Each is
                    ' reparented to sf and has Drawn reset to False before it is drawn again.
                    For Each c As HSButton In SC.HSControls
                        If c Is Nothing = False Then
                            c.Drawn = False
                            c.MyParent = sf
                            sf.HSControls.Add(c)
                            ' Make sure we get all devices on the screen included in updates
                            If c.Data Is Nothing = False Then
                                ' Each nonzero selected or deselected status reference is stored
                                ' as a string key. AddKeyNotThere adds it only when it is missing,
                                ' and these keys are what let thermostat-range codes pass the
                                ' filter in Device_Change_Proc.
                                If c.Data.HS_Status_Ref_Sel <> 0 Then
                                    AddKeyNotThere(SC.SFDevicesUsed, c.Data.HS_Status_Ref_Sel.ToString)
                                End If
                                ' Make sure we get all devices on the screen included in updates
                                If c.Data.HS_Status_Ref_DeSel <> 0 Then
                                    AddKeyNotThere(SC.SFDevicesUsed, c.Data.HS_Status_Ref_DeSel.ToString)

                                End If
                                Try
                                    ' A drawing error on one control is ignored so the rest of the
                                    ' screen still loads.
                                    c.Draw(1, 1, 1, 1, False)
                                Catch ex As Exception

                                End Try
                                ' For a group widget, the device references of the nested widgets
                                ' are registered and drawn as well. The nested entries are not
                                ' checked for Nothing before their Data is read.
                                If c.Data.WidgetType = widget_types.WidgetGroup Then
                                    Dim wp As WidgetProp_Group
                                    wp = c.Data.wp_Group
                                    If wp.WidgetCollection Is Nothing = False Then
                                        If wp.WidgetCollection.Count > 0 Then
                                            Dim hs As HSButton
                                            For Each hs In wp.WidgetCollection
                                                ' Make sure we get all devices on the screen included in updates
                                                If hs.Data.HS_Status_Ref_Sel <> 0 Then
                                                    AddKeyNotThere(SC.SFDevicesUsed, hs.Data.HS_Status_Ref_Sel.ToString)
                                                End If
                                                ' Make sure we get all devices on the screen included in updates
                                                If hs.Data.HS_Status_Ref_DeSel <> 0 Then
                                                    AddKeyNotThere(SC.SFDevicesUsed, hs.Data.HS_Status_Ref_DeSel.ToString)

                                                End If
                                                Try
                                                    hs.Draw(1, 1, 1, 1, False)
                                                Catch ex As Exception

                                                End Try
                                            Next
                                        End If
                                    End If
                                    wp = Nothing
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' Any other error is shown to the user, and the partly built form is still returned
            ' and stays in ScreenCollectionReal.
            MsgBox("Error creating screen: " & ex.Message)
        End Try

        Return sf
    End Function
End Module
