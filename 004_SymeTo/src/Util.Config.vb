' Picks, fills in and refreshes the touch screens that the client shows, and loads the screen
' configuration that defines them. BuildSpecialScreen binds one device, along with any thermostat
' of the same name, into the first screen that lists the device's type, rewriting that screen's
' widgets in place. The refresh routines re-run each label's Selected setter so that text holding
' replacement variables is redrawn. LoadConfigFromFile and ReloadConfigReal deserialize a screen
' file, falling back to a ".last" copy and then to an embedded default. Most walks over
' Util.ScreenCollection hold screenLockObj, and widgets inside a widget group are visited one
' level deep alongside the top-level controls.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Text
Imports System.Reflection

Partial Module Util



    ''' <summary>
    ''' Returns the screen to show for a device, or Nothing. When deviceRefString names a device in
    ''' HSDevices, targetScreen is ignored and the device goes straight to binding. Otherwise the
    ''' screen titled targetScreen supplies a "#:#"-separated list of device types. One matching
    ''' device is bound as if it had been named, several send the user to the "devicechooser"
    ''' screen, and none yields Nothing. Binding changes the shared ScreenForm objects, so the bound
    ''' values stay on them for every later display of that screen.
    ''' </summary>
    Public Function BuildSpecialScreen(ByVal deviceRefString As String, ByVal targetScreen As String) As ScreenForm
        ' build a special screen from 3 sources, HSDevices collection, ScreenCollection collection and gStartup 
        ' Settings ini collection
        Dim ScreenDevice_Types() As String
        Dim dv As DeviceInfo
        dv = Nothing
        ' A missing or unusable key makes the lookup throw. The empty handler leaves dv as
        ' Nothing, which selects the screen-title path below.
        Try
            dv = CType(HSDevices.Item(deviceRefString), DeviceInfo)
        Catch ex As Exception
        End Try
        ' Stays 0 unless a thermostat with the device's name is found, so actions bound to a plain
        ' device get key number 0.
        Dim ThermNumber As Integer
        If dv Is Nothing And (targetScreen <> "") Then
            Dim sf As ScreenForm
            Dim sfFound As ScreenForm = Nothing
            Dim devicesFound As Collection
            ' look for the screen
            SyncLock Util.screenLockObj
                For Each sf In Util.ScreenCollection
                    ' Both titles are lowered before comparing, so "Thermostat" matches
                    ' "thermostat". The first matching screen wins.
                    If sf.ScreenData.ScreenTitle.ToLower = targetScreen.ToLower Then
                        sfFound = sf
                        If sf.ScreenData.Device_Types = "" Then
                            ' A titled screen with no device types cannot be bound, so there is
                            ' nothing to return.
                            Return Nothing
                        Else
                            ' For example, "Thermostat#:#Lamp" splits into "Thermostat" and
                            ' "Lamp". These strings are compared exactly against each device's
                            ' dev_type_string.
                            ScreenDevice_Types = Split(sfFound.ScreenData.Device_Types, "#:#")
                        End If

                        Exit For
                    End If
                Next sf
            End SyncLock
            ' No screen of that title: nothing to display.
            If sfFound Is Nothing Then Return Nothing
            devicesFound = New Collection
            Dim keyvalueDv As DictionaryEntry
            Dim dvbuild As DeviceInfo
            ' Collects every device whose type appears in the list. A device is added once per
            ' matching entry, so a type repeated in the list counts the same device twice toward
            ' the chooser test below.
            For Each keyvalueDv In Util.HSDevices
                dvbuild = CType(keyvalueDv.Value, DeviceInfo)
                For Each Str As String In ScreenDevice_Types
                    If Str = dvbuild.dev_type_string Then
                        devicesFound.Add(dvbuild)
                    End If
                Next
            Next
            ' With two or more candidates the method does not pick one. It returns the chooser
            ' screen with its list box narrowed to the same type list.
            If devicesFound.Count > 1 Then
                ' filter the devices
                For Each sf In Util.ScreenCollection
                    If sf.ScreenData.ScreenTitle.ToLower = "devicechooser" Then
                        ' The real form is fetched only as a check. If none exists for the titled
                        ' screen, no chooser is returned and the method ends with Nothing.
                        Dim sfreal As ScreenFormReal = Get_ScreenFormReal(sfFound)
                        If Not sfreal Is Nothing Then
                            For Each hc As HSButton In sf.HSControls
                                ' Only the first list-box widget on the chooser is configured and
                                ' redrawn; other widgets keep their state.
                                If hc.Data.WidgetType = widget_types.HS_ListBox Then
                                    hc.Data.wp_ListBox.DeviceTypeFilter = sfFound.ScreenData.Device_Types
                                    hc.device_display_mode = HSButton.device_display_mode_values.display_devices
                                    ' Both location filters are reset so that earlier filtering on
                                    ' the chooser does not hide matching devices.
                                    hc.ListLocation1 = "All Locations"
                                    hc.ListLocation2 = "All Locations"
                                    hc.Draw(0, 0, 0, 0, False)
                                    Exit For
                                End If
                            Next hc
                            ' The chooser is returned with no device bound into it.
                            Return sf
                        End If
                    End If
                Next
                Return Nothing

            ElseIf devicesFound.Count > 0 Then
                ' Collection indexes from 1, so this is the single device found.
                dv = CType(devicesFound.Item(1), DeviceInfo)
            Else
                'nothing to display
                Return Nothing
            End If
        End If

        If Not dv Is Nothing Then
            Dim thermFound As Boolean
            Dim thermx As Thermostat
            thermx = Nothing
            ' first look for a thermostat
            Dim keyvalueTherm As DictionaryEntry
            ' Thermostats are matched to the device by case-insensitive name. For example, device
            ' "Hall" pairs with thermostat "hall", and the first match wins.
            For Each keyvalueTherm In HSThermostats
                thermx = CType(keyvalueTherm.Value, Thermostat)
                If Not thermx Is Nothing Then
                    If thermx.ThermName.ToLower = dv.Name.ToLower Then
                        thermFound = True
                        ThermNumber = thermx.ThermNumber
                        Exit For
                    End If
                End If
            Next
            ' When the loop ends without a match, thermx still holds the last entry visited. It is
            ' cleared here so that a thermostat that did not match cannot supply the plugin name.
            If thermFound = False Then
                thermx = Nothing
            End If

            ' The thermostat's plugin takes priority over the device's own. With neither, the
            ' value stays empty and is still written into the widgets below.
            Dim AssociatedDevice_Plugin As String = ""
            If Not thermx Is Nothing Then
                AssociatedDevice_Plugin = thermx.PlugName
            Else
                If dv.Plugin <> "" Then AssociatedDevice_Plugin = dv.Plugin
            End If

            SyncLock Util.screenLockObj
                For Each sf As ScreenForm In Util.ScreenCollection
                    ' The first screen whose type list contains the device's type is used, so
                    ' screen order in ScreenCollection decides between candidates. A screen with
                    ' an empty type list splits into one empty entry and matches only a device
                    ' whose type string is empty.
                    ScreenDevice_Types = Split(sf.ScreenData.Device_Types, "#:#")
                    If Not ScreenDevice_Types Is Nothing Then
                        ' Scale the device to the screen
                        Dim foundit As Boolean = False
                        For Each Str As String In ScreenDevice_Types
                            If Str = dv.dev_type_string Then
                                foundit = True
                                Exit For
                            End If
                        Next Str
                        If foundit Then
                            ' here we know a screen has been found that will work for the Device chosen
                            For Each hc As HSButton In sf.HSControls
                                If hc.Data.WidgetType = widget_types.WidgetGroup Then
                                    Dim hg As WidgetProp_Group
                                    hg = hc.Data.wp_Group

                                    'is a W-G
                                    If Not hg.WidgetCollection Is Nothing Then
                                        If hg.WidgetCollection.Count > 0 Then
                                            'do individual items
                                            For Each iHC As HSButton In hg.WidgetCollection
                                                ' Labels are recognised by their widget name, not by
                                                ' their text. Only labels named devicename,
                                                ' devicelocation1 or devicelocation2 receive device
                                                ' text.
                                                If iHC.Data.WidgetType = widget_types.HS_Label Then
                                                    If iHC.Data.MyName.ToLower = "devicename" Then
                                                        iHC.Data.wp_Label.Text = dv.Name
                                                    End If
                                                    If iHC.Data.MyName.ToLower = "devicelocation1" Then
                                                        iHC.Data.wp_Label.Text = dv.Location
                                                    End If
                                                    If iHC.Data.MyName.ToLower = "devicelocation2" Then
                                                        iHC.Data.wp_Label.Text = dv.Location2
                                                    End If
                                                End If
                                                ' A status key is replaced only where the layout
                                                ' already set one, and a status reference only where
                                                ' it is positive. This keeps widgets that never
                                                ' showed device status from being tied to the
                                                ' device.
                                                If iHC.Data.HS_Status_DeSel_KeyString <> "" Then
                                                    iHC.Data.HS_Status_DeSel_KeyString = AssociatedDevice_Plugin
                                                    iHC.Data.HS_Status_DeSel_KeyNum1 = ThermNumber
                                                End If
                                                If iHC.Data.HS_Status_Ref_DeSel > 0 Then
                                                    iHC.Data.HS_Status_Ref_DeSel = dv.ref
                                                End If
                                                If Not iHC.Data.Actions_Active Is Nothing Then
                                                    ' Every action's key string and key number are
                                                    ' overwritten unconditionally. The device or event
                                                    ' reference is replaced only when it was already
                                                    ' positive, so actions that target nothing keep
                                                    ' targeting nothing.
                                                    For Each ta As TouchAction In iHC.Data.Actions_Active
                                                        ta.Act_sKey = AssociatedDevice_Plugin
                                                        ta.Act_iKey1 = ThermNumber
                                                        If ta.ActDvEvRef > 0 Then
                                                            ta.ActDvEvRef = dv.ref
                                                        End If
                                                    Next ta
                                                End If
                                                If Not iHC.Data.Actions_DeActive Is Nothing Then
                                                    For Each ta As TouchAction In iHC.Data.Actions_DeActive
                                                        ta.Act_sKey = AssociatedDevice_Plugin
                                                        ta.Act_iKey1 = ThermNumber
                                                        If ta.ActDvEvRef > 0 Then
                                                            ta.ActDvEvRef = dv.ref
                                                        End If
                                                    Next ta
                                                End If
                                                ' The widget is redrawn after all its fields are
                                                ' set, so it shows the new device values.
                                                iHC.Draw(1, 1, 1, 1, False)
                                            Next iHC
                                        End If
                                    End If
                                    hg = Nothing
                                Else
                                    ' not a W-G
                                    If hc.Data.WidgetType = widget_types.HS_Label Then
                                        If hc.Data.MyName.ToLower = "devicename" Then
                                            hc.Data.wp_Label.Text = dv.Name
                                        End If
                                        If hc.Data.MyName.ToLower = "devicelocation1" Then
                                            hc.Data.wp_Label.Text = dv.Location
                                        End If
                                        If hc.Data.MyName.ToLower = "devicelocation2" Then
                                            hc.Data.wp_Label.Text = dv.Location2
                                        End If
                                    End If
                                    If hc.Data.HS_Status_DeSel_KeyString <> "" Then
                                        hc.Data.HS_Status_DeSel_KeyString = AssociatedDevice_Plugin
                                        hc.Data.HS_Status_DeSel_KeyNum1 = ThermNumber
                                    End If
                                    If hc.Data.HS_Status_Ref_DeSel > 0 Then
                                        hc.Data.HS_Status_Ref_DeSel = dv.ref
                                    End If
                                    If Not hc.Data.Actions_Active Is Nothing Then
                                        For Each ta As TouchAction In hc.Data.Actions_Active
                                            ta.Act_sKey = AssociatedDevice_Plugin
                                            ta.Act_iKey1 = ThermNumber
                                            If ta.ActDvEvRef > 0 Then
                                                ta.ActDvEvRef = dv.ref
                                            End If
                                        Next ta
                                    End If
                                    If Not hc.Data.Actions_DeActive Is Nothing Then
                                        For Each ta As TouchAction In hc.Data.Actions_DeActive
                                            ta.Act_sKey = AssociatedDevice_Plugin
                                            ta.Act_iKey1 = ThermNumber
                                            If ta.ActDvEvRef > 0 Then
                                                ta.ActDvEvRef = dv.ref
                                            End If
                                        Next ta
                                    End If
                                    hc.Draw(1, 1, 1, 1, False)
                                End If
                            Next hc
                            ' Returning from inside SyncLock releases the lock.
                            Return sf
                        End If
                    End If
                Next
            End SyncLock
        End If
        ' Reached when no device was resolved or when no screen lists the device's type.
        Return Nothing
    End Function

    ''' <summary>
    ''' Reloads screens from a file named relative to the program directory and keeps StartingUp
    ''' True while it does so. Load errors are caught inside, so the flag is also reset after a
    ''' failed load.
    ''' </summary>
    Public Sub ReloadConfigReal(ByVal fname As String)
        StartingUp = True
        ' This is the directory of the executing assembly's first module. fname is joined to it
        ' with a backslash, so "screens.xml" becomes that directory plus "\screens.xml".
        Dim cpath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName)
        fname = cpath + "\" + fname

        ' A missing file is ignored without any message, and the current screens stay as they are.
        If File.Exists(fname) Then
            Try
                gStartup.BackFormMessage("Loading new screens...")
                LoadConfigFromFile(fname, True)

            Catch ex As Exception
            End Try

        End If
        StartingUp = False
    End Sub

    ''' <summary>
    ''' Tries three sources in order: fname, then fname + ".last", then the embedded default written
    ''' out as default.xml. The first source that deserializes is recorded as the last project in
    ''' Settings. When ShowScreens is set, that source is also shown and flagged for a data reload.
    ''' Any exception escaping these steps is swallowed.
    ''' </summary>
    Public Sub LoadConfigFromFile(ByVal fname As String, ByVal ShowScreens As Boolean)
        Try
            If DeSerialize_Screens(fname) = True Then
                ' The path is recorded only after a successful load, so Settings points at a file
                ' that parsed.
                Settings(cLastProj, False, "False") = fname

                If ShowScreens Then
                    gStartup.BackFormMessage("Building screens...")
                    gStartup.Show_Screens()
                    gStartup.NeedToReloadDataFromBravoBex = True
                End If
            Else
                gStartup.BackFormMessage("Could not load new config, loading last good configuration...")
                ' For fname "screens.xml", the failing file is kept as "screens.xml.bad".
                ' "screens.xml.last" is then copied over "screens.xml" and loaded again, so the
                ' restored copy becomes the project file.
                If System.IO.File.Exists(fname + ".last") = True Then
                    Try
                        File.Copy(fname, fname + ".bad", True)
                        File.Copy(fname + ".last", fname, True)
                        If DeSerialize_Screens(fname) = True Then
                            Settings(cLastProj, False, "False") = fname
                            If ShowScreens Then
                                gStartup.Show_Screens()
                                gStartup.NeedToReloadDataFromBravoBex = True
                                ' Only the fallback paths set the connect timer's interval to 2000
                                ' ms.
                                gStartup.tmrConnect.Interval = 2000
                            End If
                            Exit Sub
                        Else
                            'do nothing here let's try the default screens below
                        End If
                    Catch ex As System.Exception
                        ' A failed copy or load of the backup ends the method here, and the
                        ' embedded default is then not tried.
                        Exit Sub
                    End Try
                End If

                Dim cpath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName)
                gStartup.BackFormMessage("Could not load any configuration, trying default...")

                ' Reached only when there is no ".last" file or it did not deserialize.
                Dim sContent As String = My.Resources._Default
                fname = cpath + "\default.xml"

                Try
                    Dim sw As FileStream = File.Create(fname)
                    ' Encoding.Default is the system's ANSI code page, so the bytes written depend
                    ' on the device's locale.
                    Dim b As Byte() = System.Text.Encoding.Default.GetBytes(sContent)

                    sw.Write(b, 0, b.Length)
                    sw.Close()
                Catch ex As Exception
                    ' A write failure is reported, but loading still goes ahead with whatever
                    ' default.xml already holds.
                    MsgBox("Unable to save default screen: " + ex.Message)
                End Try

                ' If this load fails too, no configuration is loaded and the last-project setting
                ' is left unchanged.
                If DeSerialize_Screens(fname) = True Then
                    Settings(cLastProj, False, "False") = fname
                    If ShowScreens Then
                        gStartup.Show_Screens()
                        gStartup.NeedToReloadDataFromBravoBex = True
                        gStartup.tmrConnect.Interval = 2000
                    End If
                Else
                    'unable to retrieve any configuration
                    gStartup.BackFormMessage("Could not load default configuration, no config loaded.")
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Redraws labels on visible screens whose text holds replacement variables. With TimeOnly set,
    ''' the text must contain "$DATE", "$TIME" or "$BATTERY", matched case-sensitively; otherwise
    ''' any "$" qualifies. Hidden screens are skipped, and the first exception ends the whole scan
    ''' without any message.
    ''' </summary>
    Public Sub CheckReplacementVarChange(ByVal TimeOnly As Boolean)
        Dim sf As ScreenForm
        Dim c As HSButton
        SyncLock screenLockObj
            Try
                For Each sf In Util.ScreenCollection
                    If Not sf Is Nothing Then
                        If Not sf.ActiveForm Is Nothing Then
                            If sf.ActiveForm.Visible = True Then
                                If Not sf.HSControls Is Nothing Then
                                    For Each c In sf.HSControls
                                        If Not c Is Nothing Then
                                            If Not c.Data Is Nothing Then
                                                If c.Data.WidgetType = widget_types.HS_Label Then
                                                    If TimeOnly Then
                                                        ' For example, "Now $TIME" is refreshed on every
                                                        ' call, while "$TEMP" is refreshed only when
                                                        ' TimeOnly is False.
                                                        If c.Data.wp_Label.Text.IndexOf("$DATE") <> -1 Or c.Data.wp_Label.Text.IndexOf("$TIME") <> -1 Or c.Data.wp_Label.Text.IndexOf("$BATTERY") <> -1 Then
                                                            c.UpdateOnlyIfStatusChanged = True
                                                            ' Assigning Selected to itself changes no state; it
                                                            ' is there only to run the Selected setter.
                                                            ' UpdateOnlyIfStatusChanged is set first so it is in
                                                            ' effect when the setter runs.
                                                            c.Selected = c.Selected
                                                        End If
                                                    Else
                                                        If c.Data.wp_Label.Text.IndexOf("$") <> -1 Then
                                                            c.UpdateOnlyIfStatusChanged = True
                                                            c.Selected = c.Selected
                                                        End If
                                                    End If
                                                End If
                                                ' Labels inside a widget group get the same test and
                                                ' refresh as top-level labels.
                                                If c.Data.WidgetType = widget_types.WidgetGroup Then
                                                    Dim hg As WidgetProp_Group
                                                    hg = c.Data.wp_Group

                                                    'is a W-G
                                                    If Not hg.WidgetCollection Is Nothing Then
                                                        If hg.WidgetCollection.Count > 0 Then
                                                            'do individual items
                                                            For Each iHC As HSButton In hg.WidgetCollection
                                                                If iHC.Data.WidgetType = widget_types.HS_Label Then
                                                                    If TimeOnly Then
                                                                        If iHC.Data.wp_Label.Text.IndexOf("$DATE") <> -1 Or iHC.Data.wp_Label.Text.IndexOf("$TIME") <> -1 Or iHC.Data.wp_Label.Text.IndexOf("$BATTERY") <> -1 Then
                                                                            iHC.UpdateOnlyIfStatusChanged = True
                                                                            iHC.Selected = iHC.Selected
                                                                        End If
                                                                    Else
                                                                        If iHC.Data.wp_Label.Text.IndexOf("$") <> -1 Then
                                                                            iHC.UpdateOnlyIfStatusChanged = True
                                                                            iHC.Selected = iHC.Selected
                                                                        End If
                                                                    End If
                                                                End If
                                                            Next iHC
                                                        End If
                                                    End If
                                                    hg = Nothing

                                                End If

                                            End If
                                        End If
                                    Next c
                                End If
                            End If
                        End If
                    End If
                Next sf
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Refreshes every label, visible or not, whose text refers to element name on screen
    ''' screen_name. Unlike the other refreshes it leaves UpdateOnlyIfStatusChanged as it was.
    ''' </summary>
    Public Sub CheckDependentElements(ByVal screen_name As String, ByVal name As String)
        ' With no screens there is nothing to refresh, and returning early also avoids taking the
        ' lock.
        If ScreenCollection Is Nothing Then Return
        If ScreenCollection.Count = 0 Then Return
        Dim sf As ScreenForm
        Dim c As HSButton
        ' For screen "Main" and element "Temp1" the search text is "main->temp1". The label text
        ' is lowered as well, so the match ignores case.
        Dim search_string As String = screen_name.ToLower + "->" + name.ToLower
        Try
            ' The lock sits inside the Try, so an exception releases it and is then discarded.
            SyncLock screenLockObj
                For Each sf In Util.ScreenCollection
                    If Not sf.HSControls Is Nothing Then
                        If sf.HSControls.Count > 0 Then
                            For Each c In sf.HSControls
                                If Not c.Data Is Nothing Then
                                    If c.Data.WidgetType = widget_types.HS_Label Then
                                        If c.Data.wp_Label.Text.ToLower.IndexOf(search_string) <> -1 Then
                                            c.Selected = c.Selected
                                        End If
                                    End If
                                    If c.Data.WidgetType = widget_types.WidgetGroup Then
                                        Dim hg As WidgetProp_Group
                                        hg = c.Data.wp_Group

                                        'is a W-G
                                        If Not hg.WidgetCollection Is Nothing Then
                                            If hg.WidgetCollection.Count > 0 Then
                                                'do individual items
                                                For Each iHC As HSButton In hg.WidgetCollection
                                                    If Not iHC.Data Is Nothing Then
                                                        If iHC.Data.WidgetType = widget_types.HS_Label Then
                                                            If iHC.Data.wp_Label.Text.ToLower.IndexOf(search_string) <> -1 Then
                                                                iHC.Selected = iHC.Selected
                                                            End If
                                                        End If
                                                    End If
                                                Next iHC
                                            End If
                                        End If
                                        hg = Nothing

                                    End If
                                End If
                            Next c
                        End If
                    End If
                Next sf
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Forces a redraw of the controls on visible screens. screen_title limits this to the screen
    ''' whose title matches it exactly, including case, and an empty title means all screens.
    ''' Nothing is redrawn while SFDeviceChange is Nothing. Errors are shown to the user rather than
    ''' swallowed.
    ''' </summary>
    Public Sub Force_HSDevice_Update(Optional ByVal screen_title As String = "")
        Try
            SyncLock screenLockObj
                Dim sf As ScreenForm
                Dim c As HSButton
                For Each sf In Util.ScreenCollection
                    If Not sf Is Nothing Then
                        If Not sf.ActiveForm Is Nothing Then
                            If Not SFDeviceChange Is Nothing And sf.ActiveForm.Visible = True Then
                                If screen_title = "" Or screen_title = sf.ScreenData.ScreenTitle Then
                                    If Not sf.HSControls Is Nothing Then
                                        For Each c In sf.HSControls
                                            If Not c Is Nothing Then
                                                If Not c.Data Is Nothing Then
                                                    ' Top-level controls get UpdateOnlyIfStatusChanged
                                                    ' False before their setter runs, while the group
                                                    ' members below are set to True instead.
                                                    c.UpdateOnlyIfStatusChanged = False
                                                    c.Selected = c.Selected
                                                    If c.Data.WidgetType = widget_types.WidgetGroup Then
                                                        Dim hg As WidgetProp_Group
                                                        hg = c.Data.wp_Group

                                                        'is a W-G
                                                        If Not hg.WidgetCollection Is Nothing Then
                                                            If hg.WidgetCollection.Count > 0 Then
                                                                'do individual items
                                                                For Each iHC As HSButton In hg.WidgetCollection
                                                                    iHC.UpdateOnlyIfStatusChanged = True
                                                                    iHC.Selected = iHC.Selected
                                                                Next iHC
                                                            End If
                                                        End If
                                                        hg = Nothing
                                                    End If
                                                End If
                                            End If
                                        Next c
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next sf

            End SyncLock
        Catch ex As Exception
            MsgBox("Error updating devices: " + ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Adds sKey to col as both key and value unless it is Nothing, blank after trimming, or
    ''' already present. The stored key is the untrimmed string, so " A" and "A" become separate
    ''' entries. Failures from Add are ignored.
    ''' </summary>
    Public Sub AddKeyNotThere(ByRef col As SortedList, ByVal sKey As String)
        If sKey Is Nothing Then Exit Sub
        If sKey.Trim = "" Then Exit Sub
        Try
            If col.ContainsKey(sKey) = False Then col.Add(sKey, sKey)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Empties both screen lists. Each real form loses its ScreenData before it is closed and
    ''' disposed. Close and Dispose are tried separately, so a failure in one still lets the other
    ''' run and lets the loop go on.
    ''' </summary>
    Public Sub ClearAll()
        If Not ScreenCollection Is Nothing Then
            ScreenCollection.Clear()
        End If
        If Not ScreenCollectionReal Is Nothing Then
            For Each sreal As ScreenFormReal In ScreenCollectionReal
                If Not sreal Is Nothing Then
                    sreal.ScreenData = Nothing
                    Try
                        sreal.Close()
                    Catch ex As Exception

                    End Try

                    Try
                        sreal.Dispose()
                    Catch ex As Exception

                    End Try

                    sreal = Nothing

                End If
            Next sreal
            ScreenCollectionReal.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Event-handler wrapper, so that the same open logic can also be called without sender and
    ''' event arguments.
    ''' </summary>
    Public Sub MHandler_ShowOpen(ByVal sender As Object, ByVal e As EventArgs)
        MHandler_ShowOpen_Real()
    End Sub

    ''' <summary>
    ''' Hides every visible screen and shows the open-file dialog modally. Afterwards the screens
    ''' are shown again for every result except Abort, which calls MHandler_Exit_Real instead. If
    ''' the dialog changed the last project and NetUtil reports a connection, all data is fetched
    ''' again for the new project.
    ''' </summary>
    Public Sub MHandler_ShowOpen_Real()
        Dim CurrentFile As String
        OKToHide = False
        ' hide all shown screens
        SyncLock screenLockObj
            For Each sf As ScreenForm In ScreenCollection
                If Not sf.ActiveForm Is Nothing Then
                    If sf.ActiveForm.Visible = True Then
                        sf.ActiveForm.Visible = False
                        ' DoEvents lets each form process its hide before the next one is handled.
                        Application.DoEvents()
                    End If
                End If
            Next sf
        End SyncLock
        ' Captured before the dialog runs, so a change of project can be detected afterwards.
        CurrentFile = Util.Settings(cLastProj, False, "False")


        ' The dialog is created on demand, then closed and dropped after each use, so every open
        ' starts from a fresh OpenXML form.
        If gOpen Is Nothing Then gOpen = New OpenXML

        Dim dlgres As DialogResult = gOpen.ShowDialog

        gOpen.Close()
        gOpen = Nothing

        Select Case dlgres
            Case DialogResult.Abort
                MHandler_Exit_Real()
            Case DialogResult.Retry
                gStartup.Show_Screens()
            Case DialogResult.Cancel
                gStartup.Show_Screens()
            Case DialogResult.OK
                gStartup.Show_Screens()
            Case Else
                gStartup.Show_Screens()
        End Select

        If CurrentFile <> Settings(cLastProj, False, "False") And NetUtil.Connected = True Then Get_AllData_FromBravoBex()
    End Sub

    Public Sub MHandler_ChangeRootPath(ByVal sender As Object, ByVal e As EventArgs)
        gStartup.ChangeRootPath_Real()

    End Sub


    Public Sub MHandler_ClientConfig(ByVal sender As Object, ByVal e As EventArgs)
        MHandler_ClientConfig_Real()
    End Sub


    Public Sub MHandler_About(ByVal sender As Object, ByVal e As EventArgs)
        ' Shows the executing assembly's version number.
        MsgBox("QuaveRel CE PPC Client version " + Assembly.GetExecutingAssembly.GetName.Version.ToString)
    End Sub

    ''' <summary>
    ''' Hides the soft input panel by creating an InputPanel and disabling it. Any exception from
    ''' the panel is ignored.
    ''' </summary>
    Public Sub MHandler_HideKeyboard(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim w As New Microsoft.WindowsCE.Forms.InputPanel

            w.Enabled = False
        Catch ex As Exception

        End Try
    End Sub


End Module
