' Partial module that handles menu commands, settings and events raised by the client connection.
' The menu handlers reconnect the client after the network dialog or tear the application down on
' exit. Device, thermostat, music and RSS events from MyHSClient are only queued here, while
' caller-ID events are shown straight away as a timed HTML broadcast. Settings are kept as strings
' under a fixed per-user registry key. Check_HSButton_Select decides, for one change code, whether
' a button and its group children refresh, and GlobalScreenMouseUp opens the screen's context menu
' from a corner hot zone.
Imports System.Threading
Imports OpenNETCF.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports OpenNETCF.IO
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Microsoft.Win32
Imports System.Threading.Thread

Imports System.IO

Imports System.Net.Sockets

Imports OpenNETCF.Windows.Forms
Imports OpenNETCF

Imports OpenNETCF.Drawing

Partial Module Util

    'Note - these vars below may be set to something else if read from the *.xml

#Region "Handlers"
    ''' <summary>
    ''' Shows the network dialog and acts only when it returns OK. Any non-blank message from
    ''' Start_Client_Connection, or any exception, ends in one generic error box; the message text
    ''' itself is never shown.
    ''' </summary>
    Public Sub MHandler_ClientConfig_Real()
        Dim NC As NetConfig = New NetConfig

        If NC.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            'Connect To Bravobex
            Dim retmsg As String = ""


            Try

                Cursor.Current = Cursors.WaitCursor

                ' Reconnects when the settings changed or there is no live connection. If the
                ' client is connected and nothing changed, nothing happens and no error is shown.
                If NC.NetConfigChanged = True Or (Not Connected) Then
                    If Connected Then
                        End_Client_Connection()
                    End If
                    ' The two-second pause blocks the calling thread and runs even when no earlier
                    ' connection was closed.
                    Thread.Sleep(2000)
                    retmsg = Start_Client_Connection()
                    ' Runs whatever Start_Client_Connection returned; an exception here is caught
                    ' below and reported the same way as a failed connect.
                    Get_AllData_FromBravoBex()
                End If

                Cursor.Current = Cursors.Default

            Catch ex As Exception
                Cursor.Current = Cursors.Default
                retmsg = "StartClientConnection: " & ex.Message
            End Try

            ' A Nothing result counts as success, the same as a blank one, and this also keeps
            ' Trim from failing.
            If retmsg Is Nothing Then retmsg = ""

            If retmsg.Trim <> "" Then
                MsgBox("Error reconnecting to BravoBex - please check your network connection.", MsgBoxStyle.Critical)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Event-handler signature so a menu item can be wired directly; all the work is in
    ''' MHandler_Exit_Real.
    ''' </summary>
    Sub MHandler_Exit(ByVal sender As Object, ByVal e As System.EventArgs)
        MHandler_Exit_Real()
    End Sub

    ''' <summary>
    ''' ShuttingDown is set first so GlobalScreenMouseUp ignores clicks during teardown. Each step
    ''' has its own Try so one failure cannot skip the later steps: taskbar, connect timer, screen
    ''' lists, client connection, gOpen, then process exit.
    ''' </summary>
    Public Sub MHandler_Exit_Real()

        ShuttingDown = True

        Try
            ' If gStartup is Nothing, the exception is swallowed and the taskbar is left as it is.
            If gStartup.IsRBR70Screen = False Then
                Startup.UnhideTaskbar()
            End If
        Catch ex As Exception
        End Try

        Try
            Startup.tmrConnect_Shutdown()
        Catch ex As Exception

        End Try

        ' Both screen collections are cleared under screenLockObj so no other holder of that lock
        ' sees one list emptied and the other not.
        SyncLock screenLockObj

            Try
                ScreenCollectionReal.Clear()
                ScreenCollection.Clear()
            Catch ex As Exception

            End Try
        End SyncLock

        Try
            End_Client_Connection()
        Catch ex As Exception

        End Try

        ' gOpen is closed, disposed and then set to Nothing, so a second exit call skips this
        ' block.
        If Not gOpen Is Nothing Then
            Try
                gOpen.Close()
            Catch ex As Exception

            End Try
            Try
                gOpen.Dispose()
            Catch ex As Exception

            End Try
            gOpen = Nothing
        End If

        ' Without a startup form the application exits directly; otherwise the startup form's own
        ' shutdown path is used.
        If gStartup Is Nothing Then
            Application.[Exit]()
        Else
            gStartup.Get_Outta_Here()
        End If

    End Sub
    ''' <summary>
    ''' True only when client name, user and password are non-blank (whitespace-only counts as
    ''' blank) and the port is at least 1, e.g. port 0 gives False.
    ''' </summary>
    Public Function NetConfigOK() As Boolean
        Try
            If ClientName Is Nothing Then Return False
            If ClientName.Trim = "" Then Return False
            If ServerPort < 1 Then Return False
            If ServerUser Is Nothing Then Return False
            If ServerUser.Trim = "" Then Return False
            If ServerPass Is Nothing Then Return False
            If ServerPass.Trim = "" Then Return False

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

#End Region


    ''' <summary>
    ''' Makes the last-project setting name an existing file, falling back to default.xml in
    ''' gEXEPath. The fallback is written without checking that default.xml exists, so True only
    ''' means the setting was normalized; False comes only from an exception.
    ''' </summary>
    Public Function XMLFileOK() As Boolean
        Try
            Dim s As String = Settings(cLastProj)

            If s.Trim = "" Then
                Settings(cLastProj) = gEXEPath & "\default.xml"
            End If

            ' Read again so that a blank value already replaced above gets the existence check on
            ' the fallback path.
            s = Settings(cLastProj)

            If Not File.Exists(s) Then
                Settings(cLastProj) = gEXEPath & "\default.xml"
            End If



        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Resolves RootPath in order: the in-memory value, then the RootGraphicsPath setting, then a
    ''' Skins folder beside the executing assembly's first module, which is then saved. The folder
    ''' is made sure to exist, holding a SkinsFolder.txt marker; any I/O error gives False.
    ''' </summary>
    Public Function RootPathOK() As Boolean
        Try
            If RootPath Is Nothing Then RootPath = ""
            If RootPath.Trim = "" Then
                RootPath = Settings("RootGraphicsPath")
            End If

            ' Compares without Trim, so a whitespace-only registry value skips the default and
            ' makes the check below return False.
            If RootPath = "" Then
                RootPath = System.IO.Path.GetDirectoryName( _
                System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName() _
                ) & "\Skins"
                Settings("RootGraphicsPath") = RootPath
            End If

            If RootPath Is Nothing Then Return False
            If RootPath.Trim() = "" Then Return False

            ' CreateDirectory does nothing if the folder exists; the empty marker file is created
            ' and its handle released at once.
            If Not File.Exists(RootPath & "\SkinsFolder.txt") Then
                Directory.CreateDirectory(RootPath)
                File.CreateText(RootPath & "\SkinsFolder.txt").Close()
            End If

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

#Region "Change handlers"

    ''' <summary>
    ''' Only the device reference is queued; no screen work is done in the event handler.
    ''' </summary>
    Sub Util_Handle_DeviceStatusChange(ByVal dvRef As Integer) Handles MyHSClient.DeviceStatusChange
        DeviceChangeQ.Enqueue(dvRef)
    End Sub

    ''' <summary>
    ''' The response is parsed before anything is queued, so whoever takes these nine thermostat
    ''' references from the queue sees the updated values.
    ''' </summary>
    Sub Util_Handle_ThermStatusChange(ByVal resp As String) Handles MyHSClient.ThermChangeEvent
        Process_ThermostatStatus_FromBravoBex(resp)
        DeviceChangeQ.Enqueue(util2.Therm_Assoc.Current_Temp)
        DeviceChangeQ.Enqueue(util2.Therm_Assoc.Current_Heat_Set)
        DeviceChangeQ.Enqueue(util2.Therm_Assoc.Current_Cool_Set)
        DeviceChangeQ.Enqueue(util2.Therm_Assoc.Current_Mode_Set)
        DeviceChangeQ.Enqueue(util2.Therm_Assoc.Current_Mode)
        DeviceChangeQ.Enqueue(util2.Therm_Assoc.Current_Fan_Set)
        DeviceChangeQ.Enqueue(util2.Therm_Assoc.Current_Fan)
        DeviceChangeQ.Enqueue(util2.Therm_Assoc.Current_Hold_Set)
        DeviceChangeQ.Enqueue(util2.Therm_Assoc.Current_Calling)
    End Sub

    ''' <summary>
    ''' MusicChangeItem is used without New, so it is a value type and the queue gets a copy. The
    ''' integer is cast to player_change_values without a range check.
    ''' </summary>
    Friend Sub MusicChangeEvent(ByVal PIName As String, ByVal APINum As Integer, ByVal ChangeType As Integer) Handles MyHSClient.MusicChangeEvent


        Dim qItem As MusicChangeItem

        qItem.PIName = PIName
        qItem.APINum = APINum
        qItem.ChangeType = CType(ChangeType, util2.player_change_values)

        MusicChangeQ.Enqueue(qItem)


    End Sub

    ''' <summary>
    ''' One queue item per changed RSS field, carrying its url, table, item and new value.
    ''' </summary>
    Friend Sub HSClient_RSSDataChange(ByVal url As String, ByVal table As String, ByVal item As String, ByVal new_value As String) Handles MyHSClient.RSSDataChange
        Dim qItem As New RSSDataChangeItem

        qItem.url = url
        qItem.table = table
        qItem.item = item
        qItem.new_value = new_value

        RSSDataChangeQ.Enqueue(qItem)
    End Sub

    ''' <summary>
    ''' Builds a six-row HTML table (line number, caller number and name, last name, first name,
    ''' company). Text fields are escaped with HtmlText; the line number is numeric and inserted as
    ''' is.
    ''' </summary>
    Friend Sub CallerIDReceived(ByVal CIDNumber As String, ByVal CIDName As String, ByVal DLast As String, ByVal DFirst As String, ByVal DCo As String, ByVal LineNo As Integer) Handles MyHSClient.CallerIDInfo
        Dim page As String = ""
        page = page + "<table border=""0"" cellpadding=""0"" cellspacing=""0"" id=""CIDTable"">" & vbCrLf
        page = page + "  <tr>" & vbCrLf
        page = page + "    <td align=""right"" bgcolor=""#000080""><b><font face=""Tahoma"" color=""#FFFFFF"">" & vbCrLf
        page = page + "    Line Number::</font></b></td>" & vbCrLf
        page = page + "    <td>&nbsp;" + LineNo.ToString + "</td>" & vbCrLf
        page = page + "  </tr>" & vbCrLf
        page = page + "  <tr>" & vbCrLf
        page = page + "    <td align=""right"" bgcolor=""#000080""><b><font face=""Tahoma"" color=""#FFFFFF"">" & vbCrLf
        page = page + "    CallerID Number:</font></b></td>" & vbCrLf
        page = page + "    <td>&nbsp;" + HtmlText(CIDNumber) + "</td>" & vbCrLf
        page = page + "  </tr>" & vbCrLf
        page = page + "  <tr>" & vbCrLf
        page = page + "    <td align=""right"" bgcolor=""#000080""><b><font face=""Tahoma"" color=""#FFFFFF"">" & vbCrLf
        page = page + "    CallerID Name:</font></b></td>" & vbCrLf
        page = page + "    <td>&nbsp;" + HtmlText(CIDName) + "</td>" & vbCrLf
        page = page + "  </tr>" & vbCrLf
        page = page + "  <tr>" & vbCrLf
        page = page + "    <td align=""right"" bgcolor=""#000080""><b><font face=""Tahoma"" color=""#FFFFFF"">" & vbCrLf
        page = page + "    Last Name:</font></b></td>" & vbCrLf
        page = page + "    <td>&nbsp;" + HtmlText(DLast) + "</td>" & vbCrLf
        page = page + "  </tr>" & vbCrLf
        page = page + "  <tr>" & vbCrLf
        page = page + "    <td align=""right"" bgcolor=""#000080""><b><font face=""Tahoma"" color=""#FFFFFF"">" & vbCrLf
        page = page + "    First Name:</font></b></td>" & vbCrLf
        page = page + "    <td>&nbsp;" + HtmlText(DFirst) + "</td>" & vbCrLf
        page = page + "  </tr>" & vbCrLf
        page = page + "  <tr>" & vbCrLf
        page = page + "    <td align=""right"" bgcolor=""#000080""><b><font face=""Tahoma"" color=""#FFFFFF"">" & vbCrLf
        page = page + "    Company:</font></b></td>" & vbCrLf
        page = page + "    <td>&nbsp;" + HtmlText(DCo) + "</td>" & vbCrLf
        page = page + "  </tr>" & vbCrLf
        page = page + "</table>" & vbCrLf
        page = page + "<br>" & vbCrLf

        ' The table is broadcast through the startup form for 15 seconds (TimeSpan of 0 h, 0 m, 15
        ' s).
        gStartup.Broadcast(page, New TimeSpan(0, 0, 15))

    End Sub

    ''' <summary>
    ''' Escapes for HTML, Nothing giving "". For example "A&amp;B &lt;C&gt;" becomes "A&amp;amp;B
    ''' &amp;lt;C&amp;gt;".
    ''' </summary>
    Private Function HtmlText(ByVal s As String) As String
        If s Is Nothing Then Return ""
        ' The ampersand must be replaced first; otherwise the entities added by the later
        ' replacements would be escaped a second time.
        s = s.Replace("&", "&amp;")
        s = s.Replace("<", "&lt;")
        s = s.Replace(">", "&gt;")
        s = s.Replace("""", "&quot;")
        s = s.Replace("'", "&#39;")
        Return s
    End Function
#End Region
    ''' <summary>
    ''' Opens a path under HKEY_CURRENT_USER. A blank path returns the root key itself, and a path
    ''' without backslashes is opened in one call, so it can return Nothing.
    ''' </summary>
    Public Function HSOpenSubKey(ByVal sKey As String, Optional ByVal Writeable As Boolean = False) As Microsoft.Win32.RegistryKey

        ' This function takes a string and opens a subkey path for bravobex

        ' e.g.,   software/bravobex ltd/...  or software\bravobex ltd\...

        Dim RegKey As Microsoft.Win32.RegistryKey
        Dim rk2 As Microsoft.Win32.RegistryKey
        Dim asToks() As String
        Dim s As String


        RegKey = Microsoft.Win32.Registry.CurrentUser

        If sKey Is Nothing Then sKey = ""
        If sKey.Trim = "" Then Return RegKey

        If InStr(sKey, "\") = 0 Then
            Return RegKey.OpenSubKey(sKey.Trim, Writeable)
        End If

        ' change double \\ to single \

        sKey = Replace(sKey, "\\", "\")

        ' Splitting happens only on backslashes; forward slashes stay part of a segment name.
        asToks = sKey.Split("\"c)

        rk2 = RegKey
        RegKey = Nothing

        If UBound(asToks) < 0 Then Return Registry.CurrentUser

        ' Each segment is opened relative to the last key that opened. A missing segment is
        ' skipped instead of ending the walk, so "Software\Missing\Foo" with Missing absent tries
        ' Foo directly under Software.
        For Each s In asToks
            RegKey = rk2.OpenSubKey(s.Trim, Writeable)
            If RegKey IsNot Nothing Then
                rk2 = RegKey
            End If
        Next

        ' In this path the result is never Nothing: it is the deepest key reached, or
        ' HKEY_CURRENT_USER when no segment opened.
        Return rk2

    End Function

    ''' <summary>
    ''' Values are stored as strings under the QuaveRel key. A blank or null key on a boolean read
    ''' returns "False", not DefaultBoolean.
    ''' </summary>
    Public Property Settings(ByVal SetKey As String, Optional ByVal RestoreAsBoolean As Boolean = False, Optional ByVal DefaultBoolean As String = "False") As String
        ' MUST MATCH SETTINGS IN BRAVOBEX!
        ' These are 'global' settings
        ' The Key (name) of the setting to be saved or restored
        ' If retrieving a boolean setting.. indicates the default value

        Get
            Dim RegKey As Microsoft.Win32.RegistryKey
            If SetKey Is Nothing Then
                If RestoreAsBoolean = True Then Return "False"

                Return ""
            End If

            If SetKey.Trim = "" Then
                If RestoreAsBoolean = True Then Return "False"

                Return ""
            End If

            Try
                ' The key is opened writable even for reads. If the key does not exist, OpenSubKey
                ' returns Nothing and the call below throws, which the Catch turns into the
                ' default.
                RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\BravoBex Technologies LLC\QuaveRel", True)
                Dim s As String = RegKey.GetValue(SetKey)
                RegKey.Close()
                If s Is Nothing Then s = ""
                ' The returned object is converted to String implicitly. A blank stored value is
                ' replaced by DefaultBoolean only on boolean reads; plain reads return "".
                If s.Trim = "" And RestoreAsBoolean = True Then s = DefaultBoolean
                Return s
            Catch ex As Exception
                ' Any failure, including a missing key, returns DefaultBoolean for boolean reads
                ' and "" otherwise.
                If RestoreAsBoolean = True Then
                    Return DefaultBoolean
                Else
                    Return ""
                End If
            End Try
        End Get


        Set(ByVal value As String)
            Dim RegKey As Microsoft.Win32.RegistryKey
            Dim sKey As String

            Try
                If SetKey Is Nothing Then
                    Return
                End If

                If SetKey.Trim = "" Then
                    Return
                End If

                ' Nothing is stored as an empty string, so a later read cannot tell it apart from
                ' a missing value.
                If value Is Nothing Then value = ""

                sKey = "Software\BravoBex Technologies LLC\QuaveRel"

                RegKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(sKey, True)
                ' The key is created on the first write and then reopened writable; CreateSubKey's
                ' handle is closed right away.
                If RegKey Is Nothing Then
                    Registry.CurrentUser.CreateSubKey(sKey).Close()
                    RegKey = Registry.CurrentUser.OpenSubKey(sKey, True)
                End If

                RegKey.SetValue(SetKey, value)
                RegKey.Close()
            Catch ex As Exception
                ' A blank name is ignored without notice, and write failures are swallowed, so
                ' callers cannot tell whether the value was saved.
                Return
            End Try
        End Set

    End Property

#Region "Menu Pop Up"


    ''' <summary>
    ''' Applies one change code to a button. A matching status reference sets
    ''' UpdateOnlyIfStatusChanged and assigns the button's own prior Selected value back, which
    ''' triggers a redraw without changing the state. Every path ends at CheckGroup, so group
    ''' children always get the same ChangeItem.
    ''' </summary>
    Public Sub Check_HSButton_Select(ByRef hsb As HSButton, ByVal ci As ChangeItem)

        If hsb.Data Is Nothing Then Return
        Dim Request As Integer = ci.code

        ' The prior selection is written back after setting UpdateOnlyIfStatusChanged, so a match
        ' refreshes the button without flipping its state.
        Dim s_prev As Boolean = hsb.Selected

        ' A selected button is compared against HS_Status_Ref_Sel, a deselected one against
        ' HS_Status_Ref_DeSel.
        If hsb.Selected Then
                If Request = Music_Control.Control_PL_CurrentPlaylist Then
                    ' A zero-second difference means this button already shows the latest
                    ' playlist, so it skips straight to the group children; otherwise it records
                    ' the new time and refreshes.
                    If Music_CurrentPlaylist_Last_Updated.Subtract(hsb.Music_CurrentPlaylist_Updated).TotalSeconds = 0 Then
                        GoTo CheckGroup
                    Else
                        hsb.Music_CurrentPlaylist_Updated = Music_CurrentPlaylist_Last_Updated
                    End If

                ElseIf Request = hsb.Data.HS_Status_Ref_Sel Then
                    'This occurs when an RSS image did not change. This will (unfortunately) force an update.
                    If Request = RSSDataAssoc Then
                        ' Both branches apply the same refresh, so RSS and other matching
                        ' references are treated alike here.
                        hsb.UpdateOnlyIfStatusChanged = True
                        hsb.Selected = s_prev
                    Else
                        hsb.UpdateOnlyIfStatusChanged = True
                        hsb.Selected = s_prev
                    End If

                ElseIf Request = RSSDataAssoc Then
                    'this is an RSS item
                    If hsb.Data.WidgetType = widget_types.HS_Label Then
                        ' An RSS change redraws a label only when its text holds an "[$RSS" token;
                        ' any other label is left alone.
                        If hsb.Data.wp_Label.Text.IndexOf("[$RSS") <> -1 Then
                            hsb.Selected = s_prev
                        Else
                            'NOP
                        End If

                    ElseIf hsb.Data.WidgetType = widget_types.HS_Image Then
                        ' A selected image checks its selected-state URL, while the deselected
                        ' branch checks ImageFileURL, the image shown in that state.
                        If hsb.Data.wp_Image.ImageFileSelectedURL.IndexOf("[$RSS") <> -1 Then
                            hsb.Selected = s_prev
                        Else
                            'NOP
                        End If
                    End If


                Else
                    ' Any code not matched above still refreshes a selected button, with
                    ' UpdateOnlyIfStatusChanged set.
                    hsb.UpdateOnlyIfStatusChanged = True
                    hsb.Selected = s_prev
                End If
        Else
            ' Code -240 forces Selected to True when the deselect reference is the playlist
            ' selector or the current playlist.
            If Request = -240 And hsb.Data.HS_Status_Ref_DeSel = Music_Control.Control_PL_Selector Then
                'Ignore request false when request is -240 and hsb.Data.HS_Status_Ref_Deselect = Play_List_ID
                hsb.Selected = True
            ElseIf Request = -240 And hsb.Data.HS_Status_Ref_DeSel = Music_Control.Control_PL_CurrentPlaylist Then
                hsb.Selected = True
            ElseIf Request = hsb.Data.HS_Status_Ref_DeSel Then
                If Request = Music_Control.Control_PL_CurrentPlaylist Then
                    ' Same timestamp rule as in the selected branch: an unchanged playlist time
                    ' skips the refresh.
                    If Music_CurrentPlaylist_Last_Updated.Subtract(hsb.Music_CurrentPlaylist_Updated).TotalSeconds = 0 Then
                        GoTo CheckGroup
                    Else
                        hsb.Music_CurrentPlaylist_Updated = Music_CurrentPlaylist_Last_Updated
                    End If
                End If

                If Request = RSSDataAssoc Then
                    'This occurs when an RSS image did not change. This will (unfortunately) force an update.
                    hsb.UpdateOnlyIfStatusChanged = True
                    hsb.Selected = s_prev
                Else
                    hsb.UpdateOnlyIfStatusChanged = True
                    hsb.Selected = s_prev
                End If
            ElseIf Request = RSSDataAssoc Then
                'this is an RSS item
                If hsb.Data.WidgetType = widget_types.HS_Label Then
                    If hsb.Data.wp_Label.Text.IndexOf("[$RSS") <> -1 Then
                        hsb.Selected = s_prev
                    Else
                        'NOP
                    End If
                ElseIf hsb.Data.WidgetType = widget_types.HS_Image Then
                    If hsb.Data.wp_Image.ImageFileURL.IndexOf("[$RSS") <> -1 Then
                        hsb.Selected = s_prev
                    Else
                        'NOP
                    End If
                End If
            End If

            'Check SPECIAL CASE for ListBox


            If Request > 0 Then
                ' For any positive code, a deselected list box in device or control display mode
                ' is redrawn whether or not the code matched.
                If hsb.Data.WidgetType = widget_types.HS_ListBox And (hsb.device_display_mode = HSButton.device_display_mode_values.display_devices Or hsb.device_display_mode = HSButton.device_display_mode_values.display_control) Then
                    hsb.Selected = s_prev
                End If
            End If

        End If

' Reached from every path, including both GoTo jumps, so nested groups are walked recursively to
' any depth.
CheckGroup:
        If hsb.Data.WidgetType = widget_types.WidgetGroup Then
            Dim wpg As WidgetProp_Group = hsb.Data.wp_Group

            If Not wpg.WidgetCollection Is Nothing Then
                If wpg.WidgetCollection.Count > 0 Then
                    For Each hsb2 As HSButton In wpg.WidgetCollection
                        Check_HSButton_Select(hsb2, ci)
                    Next
                End If
            End If

        End If

    End Sub


    ''' <summary>
    ''' Opens the context menu only when a left or right button is released inside the corner square
    ''' of side MenuSelectSize given by AppData.MenuPopupLocation.
    ''' </summary>
    Public Sub GlobalScreenMouseUp(ByVal sender As Object, ByVal m As System.Windows.Forms.MouseEventArgs)

        If ShuttingDown Then Exit Sub

        Dim f As ScreenFormReal = CType(sender, ScreenFormReal)

        ' For any other button, every menu item is disabled and no menu is shown.
        If m.Button <> System.Windows.Forms.MouseButtons.Left And m.Button <> System.Windows.Forms.MouseButtons.Right Then
            'Turn Off Menu Items
            For Each mi As MenuItem In f.ContextMenu.MenuItems
                mi.Enabled = False
            Next
            Return
        End If


        Dim p As Point = New Point(m.X, m.Y)
        Dim RECT_x, RECT_y As Integer

        Dim click_rect_valid As Boolean = False

        If f Is Nothing Then Exit Sub
        If AppData Is Nothing Then Exit Sub


        ' The hot-zone edges use the smaller of the form size and the primary working area. For
        ' example, with an 800-wide working area, a 640-wide form and MenuSelectSize 40, the
        ' upper-right zone is X ≥ 600 and Y ≤ 40.
        RECT_x = Screen.PrimaryScreen.WorkingArea.Width
        If f.Width < RECT_x Then RECT_x = f.Width
        RECT_y = Screen.PrimaryScreen.WorkingArea.Height
        If f.Height < RECT_y Then RECT_y = f.Height

        Select Case AppData.MenuPopupLocation
            Case HSTMenuLocation.UpperLeft
                If ((p.X <= AppData.MenuSelectSize) And _
                    (p.Y <= AppData.MenuSelectSize)) Then
                    click_rect_valid = True
                End If

            Case HSTMenuLocation.UpperRight
                If ((p.X >= RECT_x - AppData.MenuSelectSize) And _
                    (p.Y <= AppData.MenuSelectSize)) Then
                    click_rect_valid = True
                End If

            Case HSTMenuLocation.LowerLeft
                If ((p.X <= AppData.MenuSelectSize) And _
                        (p.Y >= RECT_y - AppData.MenuSelectSize)) Then
                    click_rect_valid = True
                End If

            Case HSTMenuLocation.LowerRight
                If ((p.X >= RECT_x - AppData.MenuSelectSize) And _
                         (p.Y >= RECT_y - AppData.MenuSelectSize)) Then
                    click_rect_valid = True
                End If
            ' Any unknown location falls back to the upper-right corner.
            Case Else
                If ((p.X >= RECT_x - AppData.MenuSelectSize) And _
                        (p.Y <= AppData.MenuSelectSize)) Then
                    click_rect_valid = True
                End If
        End Select

        ' yes we got one! pop up the context menu
        ' actually it is to be released on a mouse up

        If click_rect_valid Then

            'Turn On Menu Items
            For Each mi As MenuItem In f.ContextMenu.MenuItems
                ' Items are enabled again here because a click with another button disables them.
                mi.Enabled = True
            Next


            Try
                ' Any exception from showing the menu is swallowed, so a failed popup leaves the
                ' screen unchanged.
                f.ContextMenu.Show(f, p)
            Catch ex As Exception
            End Try

        End If


    End Sub
#End Region

    Public Sub Log(ByVal FileName As String, ByVal Msg As String)

    End Sub

End Module
