Imports System.IO
Imports System.Threading

Partial Module Util

    ''' <summary>
    ''' A list entry: the text shown and the value behind it.
    ''' </summary>
    Public Structure Pair
        Public Name As String
        Public Value As String
    End Structure

    ' Field separators of the server's replies: Chr(3) between fields, Chr(4) between records,
    ' Chr(5) between sub-records, Chr(6) inside a sub-record.
    Friend ReadOnly FS As Char = Chr(3)
    Friend ReadOnly RS As Char = Chr(4)
    Friend ReadOnly SRS As Char = Chr(5)
    Friend ReadOnly SFS As Char = Chr(6)

    ''' <summary>
    ''' Sends a COMMAND and waits for its reply; Nothing when there is no connection or no reply.
    ''' </summary>
    Friend Function ServerRequest(ByVal cmd As String, ByVal ParamArray params() As Object) As String
        ' The check uses Or, not OrElse, so both sides are evaluated; the result is Nothing when
        ' there is no client object or the Connected flag is False.
        If MyHSClient Is Nothing Or Not Connected Then Return Nothing
        ' The parameters are joined into one "|"-separated string, so ("DEVICECONTROL", 12, 1, "",
        ' 50, "") sends "12|1||50|". An id of 0 means no request went out.
        Dim id As Integer = MyHSClient.ServerCmd(HSClient.ServerCommand.COMMAND, cmd, Join(params, "|"))
        If id = 0 Then Return Nothing
        Dim resp As String = MyHSClient.GetResponse(id)
        ' A "WFR Timeout" reply is treated the same as no reply, so callers only need to test for
        ' Nothing.
        If resp = "WFR Timeout" Then Return Nothing
        Return resp
    End Function

    ''' <summary>
    ''' Splits a reply into records, leaving out empty ones.
    ''' </summary>
    Friend Function Records(ByVal resp As String) As String()
        ' A missing reply gives an empty array, so callers' For Each loops run zero times instead
        ' of failing.
        If resp Is Nothing Then Return New String() {}
        ' Empty records are dropped, so "a" & RS & RS & "b" & RS yields {"a", "b"}.
        Return resp.Split(New Char() {RS}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' True only when the Connected flag, the client and its TCP client are all present. Otherwise
    ''' the flag is cleared, so later ServerRequest calls return Nothing.
    ''' </summary>
    Public Function CheckServer() As Boolean
        If Connected AndAlso MyHSClient IsNot Nothing AndAlso MyHSClient.MyTCPClient IsNot Nothing Then Return True
        Connected = False
        Return False
    End Function

    ''' <summary>
    ''' Reads the client name (the host name when none is stored) and the server settings.
    ''' </summary>
    Public Sub GetClientInfo()
        ClientName = Settings(cClientName).Trim
        If ClientName = "" Then ClientName = System.Net.Dns.GetHostName
        ' A location that is already set is kept; the stored setting is read only when the
        ' location is empty.
        If ServerLocation = "" Then ServerLocation = Settings(cServerLocation).Trim
        ' Val reads the leading digits, so "8080x" gives 8080. A blank or non-numeric setting
        ' gives 0, which falls back to port 10200.
        ServerPort = CInt(Val(Settings(cServerPort)))
        If ServerPort = 0 Then ServerPort = 10200
        ServerUser = Settings(cServerUser).Trim
        ServerPass = Settings(cServerPass).Trim
    End Sub

    ''' <summary>
    ''' Loads devices, events, thermostats and music players. Returns "" on success, else the
    ''' error text.
    ''' </summary>
    Public Function Get_AllData_FromBravoBex() As String
        ' The four requests run in this order, and each one returns at its first missing reply. A
        ' collection is cleared only after its own reply arrives, so an earlier missing reply
        ' leaves the older lists in place. HSDataLoaded is set only when all four succeed.
        Dim resp As String = ServerRequest("GETDEVICES")
        If resp Is Nothing Then Return "No reply from BravoBex to GETDEVICES."
        HSDevices.Clear()
        Location2List.Clear()
        For Each rec As String In Records(resp)
            ' Fields are read by position, so every device record must carry at least 13
            ' FS-separated fields; f(12) holds the controls.
            Dim f() As String = rec.Split(FS)
            Dim dv As New DeviceInfo
            dv.ref = CInt(f(0))
            ' f(1) is split into its first character and the rest, so "A12" gives hc "A" and dc
            ' "12".
            dv.hc = Left(f(1), 1)
            dv.dc = Mid(f(1), 2)
            dv.Value = Val(f(2))
            dv.Status = New CAPIStatus
            dv.Status.ImageFile = f(3)
            dv.Status.Status = f(4)
            dv.Name = f(5)
            dv.Location = f(6)
            dv.Location2 = f(7)
            dv.can_dim = CBool(f(8))
            dv.misc = CInt(Val(f(9)))
            dv.dev_type_string = f(10)
            dv.Plugin = f(11)
            ' Controls are SRS-separated sub-records with SFS-separated fields. An empty f(12)
            ' adds no controls, and each control needs at least four fields.
            For Each sub1 As String In f(12).Split(New Char() {SRS}, StringSplitOptions.RemoveEmptyEntries)
                Dim c() As String = sub1.Split(SFS)
                Dim ctl As New CAPIControl
                ctl.Label = c(0)
                ctl.ControlType = CType(CInt(c(1)), CAPIControlType)
                ctl.ControlValue = c(2)
                ctl.ControlData = c(3)
                ' The callers send and show a status control's ControlValue as the status and its
                ' ControlData as the value (ControlDevice, the device list): its label and value.
                If ctl.ControlType = CAPIControlType.Status Then ctl.ControlValue = c(0) : ctl.ControlData = c(2)
                dv.Control.Add(ctl)
            Next
            ' Devices are keyed "K" & ref. A duplicate ref replaces the earlier entry, and this
            ' key form must match the lookup in Get_ItemStatus_to_Object.
            HSDevices("K" & dv.ref.ToString) = dv
            ' Location2List is keyed by its own value, so it holds each non-empty second location
            ' once.
            If dv.Location2 <> "" Then Location2List(dv.Location2) = dv.Location2
        Next

        resp = ServerRequest("GETEVENTS")
        If resp Is Nothing Then Return "No reply from BravoBex to GETEVENTS."
        HSEvents.Clear()
        For Each rec As String In Records(resp)
            Dim f() As String = rec.Split(FS)
            Dim ev As New EventInfo
            ev.EvRef = CInt(f(0))
            ev.Name = f(1)
            ev.Group = f(2)
            ' Events are keyed "K" & EvRef in the same way as devices, so a repeated ref keeps the
            ' last record.
            HSEvents("K" & ev.EvRef.ToString) = ev
        Next

        resp = ServerRequest("GETTHERMOSTATS")
        If resp Is Nothing Then Return "No reply from BravoBex to GETTHERMOSTATS."
        HSThermostats.Clear()
        ' Thermostat records are parsed by Process_ThermostatStatus_FromBravoBex, which is given
        ' the raw reply.
        Process_ThermostatStatus_FromBravoBex(resp)

        resp = ServerRequest("GETMUSICPLAYERS")
        If resp Is Nothing Then Return "No reply from BravoBex to GETMUSICPLAYERS."
        HSMusic.Clear()
        For Each rec As String In Records(resp)
            Dim mi As MusicInfo = ParseMusicInfo(rec)
            ' Players are keyed by plugin name, "_" and API number, so name "X" with number 3
            ' gives "X_3".
            HSMusic(mi.a0_PlugName & "_" & mi.a0_APINum.ToString) = mi
        Next

        HSDataLoaded = True
        Return ""
    End Function

#Region "Device and event control"

    Private Function DeviceControl(ByVal ref As Integer, ByVal type As CAPIControlType, ByVal label As String, ByVal value As Object, ByVal data As Object) As Boolean
        ' Sends ref, the control type as an integer, label, value and data. It succeeds only on
        ' the exact reply "OK"; a missing reply compares as unequal, so the result is False.
        Return ServerRequest("DEVICECONTROL", ref, CInt(type), label, value, data) = "OK"
    End Function

    Public Function SetDeviceValue(ByVal ref As Integer, ByVal value As Double) As Boolean
        ' A value change carries no label and no data; only the number is sent.
        Return DeviceControl(ref, CAPIControlType.Values, "", value, "")
    End Function

    Public Function CAPIHandleStatus(ByVal ref As Integer, ByVal status As String, ByVal value As Integer) As Boolean
        ' For a status control, the status text goes in the label slot and the number in the value
        ' slot.
        Return DeviceControl(ref, CAPIControlType.Status, status, value, "")
    End Function

    Public Function CAPIHandleButton(ByVal ref As Integer, ByVal label As String, ByVal data As String) As Boolean
        Return DeviceControl(ref, CAPIControlType.Button, label, "", data)
    End Function

    Public Function CAPIHandleIRCommand(ByVal ref As Integer, ByVal data As Integer) As Boolean
        Return DeviceControl(ref, CAPIControlType.IRButton, "", "", data)
    End Function

    Public Function TriggerEvent(ByVal ref As Integer, ByVal name As String) As Boolean
        ' Like DeviceControl, success means the reply is exactly "OK".
        Return ServerRequest("TRIGGEREVENT", ref, name) = "OK"
    End Function

    ''' <summary>
    ''' Runs a script on the server and returns its answer, "" when there is none.
    ''' </summary>
    Public Function RunHSScript(ByVal script As String, ByVal proc As String, ByVal params As String) As String
        Dim resp As String = ServerRequest("RUNSCRIPT", script, proc, params)
        ' A missing reply and an empty reply both come back as "".
        If resp Is Nothing Then Return ""
        Return resp
    End Function

#End Region

#Region "Status lookups"

    ''' <summary>
    ''' Any positive ref is a device; thermostat and music refs must therefore lie at or below zero.
    ''' </summary>
    Public Function Assoc_Device(ByVal ref As Integer) As Boolean
        Return ref > 0
    End Function

    Public Function Assoc_Therm(ByVal ref As Integer) As Boolean
        ' Both bounds are inclusive, and Therm_Assoc_Start is the larger one, since ref must be at
        ' most Start and at least End. The music checks below use the same form.
        Return ref <= Therm_Assoc_Start And ref >= Therm_Assoc_End
    End Function

    Public Function Assoc_Music_Status(ByVal ref As Integer) As Boolean
        Return ref <= Music_Assoc_Start And ref >= Music_Assoc_End
    End Function

    Public Function Assoc_Music_Control(ByVal ref As Integer) As Boolean
        Return ref <= Music_Control_Start And ref >= Music_Control_End
    End Function

    ''' <summary>
    ''' The status of a device (ref > 0), thermostat, music player or RSS item as text, value or
    ''' image. For an image the widget's own status images come first, then the device's image;
    ''' ReturnFilename gives the file name instead of the picture. Nothing when there is none.
    ''' </summary>
    Public Function Get_ItemStatus_to_Object(ByVal ref As Integer, ByVal keystr As String, ByVal keynum1 As Integer, ByVal keynum2 As Integer, ByVal st As StatusType, _
            Optional ByVal rss_url As String = "", Optional ByVal rss_table As String = "", Optional ByVal rss_item As String = "", Optional ByVal rss_row As Integer = 0, _
            Optional ByVal user As String = "", Optional ByVal pass As String = "", Optional ByVal StatusImages As List(Of StatusImage) = Nothing, Optional ByVal ReturnFilename As Boolean = False) As Object
        Dim result As Object = Nothing
        Dim status As String = ""
        Dim value As Double
        ' The ranges are tested in this order, so a ref matching more than one kind is handled by
        ' the first match.
        If Assoc_Device(ref) Then
            Dim dv As DeviceInfo = CType(HSDevices("K" & ref.ToString), DeviceInfo)
            If dv Is Nothing Then Return Nothing
            status = dv.Status.Status
            value = dv.Value
            ' For devices, the device's own image is the default result; a matching widget status
            ' image below replaces it.
            If st = StatusType.Status_Image Then result = dv.Status.ImageFile
        ElseIf Assoc_Therm(ref) Then
            Dim sensor As ThermSensor = GetThermSensor(keystr, keynum1, keynum2)
            If sensor Is Nothing Then Return Nothing
            value = ThermValue(sensor, ref)
            status = ThermText(sensor, ref)
        ElseIf Assoc_Music_Status(ref) Or Assoc_Music_Control(ref) Then
            Dim mi As MusicInfo = GetMusicInfo(keystr, keynum2)
            If mi Is Nothing Then Return Nothing
            ' Non-image music statuses are answered directly. For images, the text status is taken
            ' so that the status images can match on it.
            If st <> StatusType.Status_Image Then Return Get_Music_StatusItem_to_Object(mi, ref, st)
            status = CStr(Get_Music_StatusItem_to_Object(mi, ref, StatusType.Status_Text))
            If ref = -235 Then result = mi.b06_Album_Art_File
        ElseIf ref = RSSDataAssoc Then
            If st <> StatusType.Status_Image Then Return Get_RSSData_StatusItem_to_Object(rss_url, rss_table, rss_item, rss_row, st, user, pass)
            ' For RSS data, the item's text is itself used as the image file name.
            result = Get_RSSData_StatusItem_to_Object(rss_url, rss_table, rss_item, rss_row, StatusType.Status_Text, user, pass)
        Else
            Return Nothing
        End If
        ' Text and value requests return here; only image requests go on to the status-image
        ' matching.
        Select Case st
            Case StatusType.Status_Text
                Return status
            Case StatusType.Value
                Return value
        End Select
        ' And binds tighter than Or, so an image matches by value in MatchValue mode or by status
        ' in MatchStatus mode. The first match wins.
        If StatusImages IsNot Nothing Then
            For Each si As StatusImage In StatusImages
                If si.SIMatchMode = StatusModes.MatchValue And si.SIValue = value _
                        Or si.SIMatchMode = StatusModes.MatchStatus And si.SIStatus = StatusValueOf(status) Then
                    result = si.SIFilename
                    Exit For
                End If
            Next
        End If
        ' CStr of Nothing gives Nothing, which the next line turns into a Nothing result.
        Dim file As String = CStr(result)
        If file Is Nothing OrElse file.Trim = "" Then Return Nothing
        ' Local names missing from disk are fetched into the cache first, while names starting
        ' with "http" are never fetched. The Nothing image argument means only the caching step
        ' matters here.
        If Not file.ToLower.StartsWith("http") And Not IO.File.Exists(GF(file)) Then RetrieveImageFromFile(Nothing, file)
        ' The file name is returned even if the fetch above failed.
        If ReturnFilename Then Return file
        Return LoadImage(GF(file))
    End Function

    Private Function StatusValueOf(ByVal status As String) As StatusValues
        ' The status is trimmed and compared case-insensitively: " ON " gives On, "Dim 40%" gives
        ' Dim, and anything else gives Unknown.
        If status Is Nothing Then Return StatusValues.Unknown
        Select Case status.Trim.ToLower
            Case "on"
                Return StatusValues.On
            Case "off"
                Return StatusValues.Off
        End Select
        If status.Trim.ToLower.StartsWith("dim") Then Return StatusValues.Dim
        Return StatusValues.Unknown
    End Function

    Public Function Get_ItemStatus_Image_for_UI(ByVal file As String, ByVal keystr As String, ByVal keynum1 As Integer, ByVal keynum2 As Integer, ByVal Selected As Boolean, ByVal IsURL As Boolean) As Image
        ' Only the file argument is used; the key, selection and URL arguments have no effect on
        ' the result.
        Return LoadImage(file)
    End Function

    ''' <summary>
    ''' Fetches an image the server names, and that isn't here, into RootPath\cache, then loads
    ''' it into img.
    ''' </summary>
    Public Sub RetrieveImageFromFile(ByRef img As Image, ByVal name As String)
        If name Is Nothing OrElse name.Trim = "" Then Exit Sub
        If Not IO.File.Exists(GF(name)) Then
            ' The reply is taken as the file's bytes in Base64.
            Dim resp As String = ServerRequest("GETFILE", name)
            If resp Is Nothing Then Exit Sub
            Try
                Dim bytes() As Byte = Convert.FromBase64String(resp)
                Dim dest As String = RootPath & "\cache\" & name
                ' A leading backslash avoids a doubled separator: "\img\a.png" becomes
                ' RootPath\cache\img\a.png, and "a.png" becomes RootPath\cache\a.png.
                If name.StartsWith("\") Then dest = RootPath & "\cache" & name
                Directory.CreateDirectory(Path.GetDirectoryName(dest))
                IO.File.WriteAllBytes(dest, bytes)
            Catch ex As Exception
                Exit Sub
            End Try
        End If
        Dim loaded As Image = LoadImage(GF(name))
        ' img is replaced only when loading succeeds, so the caller keeps its earlier image
        ' otherwise.
        If loaded IsNot Nothing Then img = loaded
    End Sub

#End Region

#Region "Server pushes"

    ''' <summary>
    ''' Runs a CLIENTACTION push, CLIENTACTION|action|text|value|ref, as a touch action of a hidden
    ''' button: a screen change, event, script, program start and so on.
    ''' </summary>
    Public Sub HandleClientAction(ByVal cmd As String)
        ' parts(0) is the command word. Missing trailing fields keep the TouchAction defaults, so
        ' "CLIENTACTION|5|Main" sets only Action 5 and ActString "Main".
        Dim parts() As String = Split(cmd, "|")
        If UBound(parts) < 1 Then Exit Sub
        Dim ta As New TouchAction
        ta.Action = CInt(Val(parts(1)))
        If UBound(parts) > 1 Then ta.ActString = parts(2)
        If UBound(parts) > 2 Then ta.ActValue = CInt(Val(parts(3)))
        If UBound(parts) > 3 Then ta.ActDvEvRef = CInt(Val(parts(4)))
        ' One hidden button is created on first use and reused. Its action list is cleared each
        ' time so that only this action runs.
        If ClientActionHSB Is Nothing Then ClientActionHSB = New HSButton(widget_types.HS_Button)
        ClientActionHSB.Data.Actions_Active.Clear()
        ClientActionHSB.Data.Actions_Active.Add(ta)
        ClientActionHSB.HandleAction(True, False)
    End Sub

    ''' <summary>
    ''' Queues a change code for the widgets of the visible screens.
    ''' </summary>
    Public Sub Notify_Of_Change_Code(ByVal code As Integer)
        Dim ci As New ChangeItem
        ci.code = code
        ' The item is only queued here; whatever drains SFDeviceChange passes it to the widgets.
        SFDeviceChange.Enqueue(ci)
    End Sub

    ''' <summary>
    ''' Shows each queued BROADCAST|seconds|message on the client.
    ''' </summary>
    Friend Sub StartBroadcastMonitor()
        ' The Alive flag stops a second monitor thread from starting. As a background thread, the
        ' monitor does not keep the process running.
        If BroadcastMonitorAlive Then Exit Sub
        BroadcastMonitorAlive = True
        BroadcastMonitorThread = New Thread(AddressOf BroadcastMonitor)
        BroadcastMonitorThread.IsBackground = True
        BroadcastMonitorThread.Start()
    End Sub

    Private Sub BroadcastMonitor()
        Do While Not ShuttingDown
            ' The wait times out after one second, so ShuttingDown is rechecked at least once a
            ' second even when no broadcast arrives.
            MyHSClient.BroadcastAREvent.WaitOne(1000)
            Do While MyHSClient.BroadcastQ.Count > 0
                Dim parts() As String = Split(CStr(MyHSClient.BroadcastQ.Dequeue()), "|")
                If UBound(parts) > 1 Then
                    ' The message is everything after the second "|", so it may itself contain
                    ' "|". For "BROADCAST|10|a|b" the offset is 9+2+2=13, giving "a|b", shown for
                    ' 10 seconds. Entries with fewer than three parts are dropped.
                    gStartup.Broadcast(Join(parts, "|").Substring(parts(0).Length + parts(1).Length + 2), New TimeSpan(0, 0, CInt(Val(parts(1)))))
                End If
            Loop
        Loop
        ' Clearing the flag lets StartBroadcastMonitor start a new thread after shutdown.
        BroadcastMonitorAlive = False
    End Sub

    Sub Util_Handle_ServerClosed() Handles MyHSClient.ServerClosed
        gStartup.Handle_ServerClose()
    End Sub

    Sub Util_Handle_ConfigChange(ByVal ref As Integer) Handles MyHSClient.DeviceConfigChange, MyHSClient.EventConfigChange
        ' The changed ref is ignored; the startup code is only flagged to reload all data.
        gStartup.NeedToReloadDataFromBravoBex = True
    End Sub

#End Region

End Module

''' <summary>
''' A change code (device ref, or a thermostat, music or RSS code) for the screens' widgets.
''' </summary>
Public Class ChangeItem
    ''' <summary>
    ''' Device refs are positive; the other kinds use the negative ranges tested by the Assoc_
    ''' functions.
    ''' </summary>
    Public code As Integer
End Class

Public Structure MusicChangeItem
    Public PIName As String
    Public APINum As Integer
    Public ChangeType As util2.player_change_values
End Structure

Public Class RSSDataChangeItem
    Public url As String
    Public table As String
    Public item As String
    Public new_value As String
End Class
