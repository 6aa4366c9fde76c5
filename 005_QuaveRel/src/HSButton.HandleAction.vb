' Runs the action lists that a user sets up on an HSButton, when the button is activated,
' deactivated or changed. HandleAction chooses one of the three lists held in the button's Data
' and walks it in order. It dispatches each TouchAction by its Action code: showing or closing
' screens, changing other controls found through Util.Get_HSButton_By_ID, pausing, playing sounds,
' running scripts, and sending device, music and thermostat commands. Some actions call
' HandleAction again on another control, and they first clear the shared Util.ActionBusy flag so
' the nested call is not dropped. Screen actions walk Util.ScreenCollection only while holding
' Util.screenLockObj.
Imports System.Data.OleDb
Imports System.Net.Mail

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net.Sockets
Imports Microsoft.Win32
Imports System.Threading
Imports System.Web.HttpUtility
Partial Public Class HSButton
#Region "Button Functions"


    ''' <summary>
    ''' Returns early, before the busy flag is set, in several cases: the app is shutting down,
    ''' another list is running, any of the three action lists is missing, or a drop list is pressed
    ''' rather than changed. Otherwise it chooses one list and runs every entry whose Action is
    ''' above zero, in list order. It clears Util.ActionBusy at Handle_None or in the Catch. An
    ''' action that fails inside its own Try only skips that entry. An exception that reaches the
    ''' outer Catch ends the rest of the list and shows a message box.
    ''' </summary>
    Public Sub HandleAction(ByVal Activate As Boolean, ByVal ForChange As Boolean)

        ' FUNCTION:     HandleAction
        '
        ' PARAMETERS:   Activate - flag set when this button is being activated.  
        '                          False if this button is being turned off.
        '
        '               ForChange - flag set when user changes something
        '
        ' RETURNS:      Nothing
        '
        ' PURPOSE:      Perform all the actions as a result of the user pressing
        '               (for an activation) or releasing (deactivation) the button,
        '               or as a result of a Change (like changing a Drop List or
        '               changing the text in a TextBox).


        Dim ThisTouchAction As TouchAction
        ' ButtonActs holds whichever of the three lists the branches below choose.
        Dim ButtonActs As List(Of TouchAction)
        ' HSB is shared by the branches for the target control of the current action, and each
        ' branch looks it up again before using it.
        Dim HSB As HSButton
        ' toShow keeps the last screen marked IsMain found during the scan that follows any screen
        ' action.
        Dim toShow As ScreenForm

        ' Presses during shutdown are ignored before the busy flag is touched.
        If Util.ShuttingDown Then
            Exit Sub
        End If

        ' Only one action list runs at a time. A press that arrives while another list is running
        ' is dropped, not queued. The flag is cleared at Handle_None, or in the Catch.
        If Util.ActionBusy Then
            Exit Sub
        End If

        ' All three action lists must exist, even though only one is run, so a control whose Data
        ' lacks any of them does nothing at all.
        If Me.Data Is Nothing Then
            Exit Sub
        End If

        If Me.Data.Actions_Active Is Nothing Then
            Exit Sub
        End If

        If Me.Data.Actions_Change Is Nothing Then
            Exit Sub
        End If

        If Me.Data.Actions_DeActive Is Nothing Then
            Exit Sub
        End If

        ' A drop list runs actions only for a change, so a plain press or release of one is
        ' ignored here.
        If Me.Data.WidgetType = widget_types.HS_DropList And ForChange = False Then
            Exit Sub
        End If

        Try

            ' Every exit from here on goes through Handle_None or the Catch, so the flag is cleared
            ' after the list finishes, is skipped or fails.
            Util.ActionBusy = True

            ' determine which screen action to take all the actions for, either Active actions, or
            ' deactive actions.
            If Activate = True Then
                ' An activation without a change needs a non-empty Active list. With ForChange
                ' set, the Active list may be empty, because the Change list is used instead.
                If Me.Data.Actions_Active.Count = 0 And ForChange = False Then
                    GoTo Handle_None
                End If

                ' A change counts only for drop lists, text boxes, track bars and list boxes, and
                ' only when their Change list has entries. Any other widget type ignores changes
                ' entirely.
                If ForChange = True Then ' we are currently active, and we change the value of the widget.
                    If Me.Data.WidgetType = DataModel.widget_types.HS_DropList Or Me.Data.WidgetType = DataModel.widget_types.HS_TextBox _
                        Or Me.Data.WidgetType = DataModel.widget_types.HS_TrackBar Or Me.Data.WidgetType = DataModel.widget_types.HS_ListBox Then
                        If Me.Data.Actions_Change.Count = 0 Then
                            GoTo Handle_None
                        End If
                    Else
                        GoTo Handle_None
                    End If
                End If

                If ForChange = True Then
                    ButtonActs = Me.Data.Actions_Change
                Else
                    ButtonActs = Me.Data.Actions_Active
                End If
            Else
                ' ForChange is only looked at on the activation side, so a call with Activate
                ' False runs the DeActive list whatever ForChange holds.
                If Me.Data.Actions_DeActive.Count = 0 Then
                    ' nothing to do, so leave
                    GoTo Handle_None
                End If

                ' Drop lists and list boxes never run deactivation actions, even when their
                ' DeActive list has entries.
                If Me.Data.WidgetType = DataModel.widget_types.HS_DropList Or Me.Data.WidgetType = DataModel.widget_types.HS_ListBox Then ' do nothing
                    GoTo Handle_None
                End If

                ButtonActs = Me.Data.Actions_DeActive
            End If

            ' Every branch above assigns ButtonActs from a list already tested for Nothing, so
            ' this only guards a list that is still unset.
            If ButtonActs Is Nothing Then
                GoTo Handle_None
            End If

            ' Actions run one after another on the calling thread, so a pause or a modal screen
            ' holds up the rest of the list. At this level Exit Select and Continue For move on to
            ' the next entry. Exit For ends the list and goes straight to Handle_None.
            For Each ThisTouchAction In ButtonActs ' loop through each ones
                ' An Action of zero or below means no action and is skipped.
                If ThisTouchAction.Action > 0 Then
                    ' The integer code is cast to util2.Actions, and a code with no matching Case
                    ' does nothing.
                    Select Case CType(ThisTouchAction.Action, util2.Actions)

                        Case util2.Actions.Launch_Application ' Launch Application

                            Try

                                ' A string that begins with http, in any letter case, goes to
                                ' Process.Start and so to the default handler for that address.
                                ' Anything else is run as a command line with Shell and normal
                                ' focus. A failure shows a message box, and the list carries on.
                                If ThisTouchAction.ActString.ToLower.StartsWith("http") Then
                                    Diagnostics.Process.Start(ThisTouchAction.ActString, "")
                                Else
                                    Shell(ThisTouchAction.ActString, AppWinStyle.NormalFocus)
                                End If
                            Catch er As Exception
                                MsgBox("Error launching app: " & er.Message)
                            End Try

                        Case util2.Actions.MinimizeApp

                            ' Every screen whose form is currently visible is minimized, and
                            ' hidden screens are left alone.
                            SyncLock Util.screenLockObj
                                For Each frmS As ScreenForm In Util.ScreenCollection
                                    If Not frmS.ActiveForm Is Nothing Then
                                        If frmS.ActiveForm.Visible Then
                                            frmS.ActiveForm.WindowState = FormWindowState.Minimized
                                        End If
                                    End If
                                Next
                            End SyncLock

                        Case util2.Actions.Application_Exit

                            ' The list is not ended here, so later entries still run if this call
                            ' returns.
                            Util.MHandler_Exit_Real()

                        Case util2.Actions.Screen_Show_Also, util2.Actions.Screen_Show_Also_Modal, util2.Actions.Screen_Show_Only, util2.Actions.Screen_Close
                            ' Display a screen
                            ' BEFORE SHOWING Another screen, if we close this screen, we have to close everything on it.
                            ' To do this, we loop through screencollection, and find matches.  When we find a match, it
                            ' becomes our new existing screen.  Then, if we do find a match, we are on the same screen and we don't have to do
                            ' anything.
                            ' If we do not find a match, then show it and hide all the other screens.

                            Util.OKToHide = False ' don't let this happen

                            Dim cntr As Integer = 0

                            ' Screens are matched by title, trimmed and compared without regard to
                            ' case, so ActString " Living Room" matches a screen titled "living
                            ' room ". Only the first matching screen is acted on. The exception is
                            ' a failed passcode, which moves the scan on to the next screen with
                            ' the same title.
                            SyncLock Util.screenLockObj
                                For Each frmS As ScreenForm In Util.ScreenCollection
                                    cntr = cntr + 1

                                    If ThisTouchAction.ActString.Trim.ToLower = frmS.ScreenData.ScreenTitle.Trim.ToLower Then
                                        ' if we find the name, exit

                                        If CType(ThisTouchAction.Action, util2.Actions) = util2.Actions.Screen_Close Then ' screen close
                                            ' Closing acts only on a visible form. A hidden or
                                            ' not-yet-created screen with the matching title is
                                            ' left as it is, and the scan still stops.
                                            If Not frmS.ActiveForm Is Nothing Then
                                                If frmS.ActiveForm.Visible Then
                                                    Dim ScreenToShow As ScreenFormReal = Util.Get_ScreenFormReal(frmS)

                                                    If Not ScreenToShow Is Nothing Then
                                                        DoAnimateWindow(frmS.ScreenData.Animate_Style, frmS.ScreenData.Animate_Delay, ScreenToShow, False)
                                                        ScreenToShow.Hide()
                                                        ' The close animation runs before Hide. Setting
                                                        ' DialogResult to OK lets a screen that was opened
                                                        ' with ShowDialog return from that call.
                                                        ScreenToShow.DialogResult = DialogResult.OK
                                                    End If
                                                End If
                                            End If
                                            Exit For
                                        ElseIf CType(ThisTouchAction.Action, util2.Actions) = util2.Actions.Screen_Show_Also Then ' Show Screen
                                            Dim ScreenToShow As ScreenFormReal = Util.Get_ScreenFormReal(frmS)

                                            If Not ScreenToShow Is Nothing Then

                                                ' HandleScreenPasscode decides whether the screen
                                                ' may open. On False the scan goes on to the next
                                                ' screen, so this screen stays hidden unless another
                                                ' screen shares its title.
                                                If HandleScreenPasscode(ScreenToShow) = True Then

                                                    DoAnimateWindow(frmS.ScreenData.Animate_Style, frmS.ScreenData.Animate_Delay, ScreenToShow, True)
                                                    ScreenToShow.Show()
                                                    ScreenToShow.BringToFront()
                                                    ' Util.ForceScreenDataUpdate is raised only on this
                                                    ' non-modal show path, not on the modal or show-only
                                                    ' paths.
                                                    Util.ForceScreenDataUpdate = True
                                                Else
                                                    Continue For
                                                End If

                                            End If
                                            Exit For
                                        ElseIf CType(ThisTouchAction.Action, util2.Actions) = util2.Actions.Screen_Show_Also_Modal Then ' Show Screen MODAL Dialog
                                            Dim ScreenToShow As ScreenFormReal = Util.Get_ScreenFormReal(frmS)

                                            If Not ScreenToShow Is Nothing Then
                                                ' The busy flag is cleared before the passcode check
                                                ' and ShowDialog, so controls on the modal screen
                                                ' can run their own action lists while it is open.
                                                ' The flag stays cleared for the remaining actions
                                                ' of this list, whether or not the passcode passes.
                                                Util.ActionBusy = False

                                                If HandleScreenPasscode(ScreenToShow) = True Then

                                                    DoAnimateWindow(frmS.ScreenData.Animate_Style, frmS.ScreenData.Animate_Delay, ScreenToShow, True)
                                                    ' ShowDialog blocks until the modal screen closes,
                                                    ' so the rest of this list runs only after that.
                                                    ScreenToShow.ShowDialog()
                                                Else
                                                    Continue For
                                                End If


                                            End If
                                            Exit For
                                        Else ' Screen show only
                                            ShowScreenOnly(frmS, False)
                                            Exit For
                                        End If
                                    End If
                                Next
                            End SyncLock

                            ' If no screen is visible now, show the main screen.
                            toShow = Nothing
                            Util.OKToHide = False ' don't let this happen
                            SyncLock Util.screenLockObj
                                ' After any screen action, the screens are scanned again. OKToHide
                                ' is reused here to mean that at least one screen is visible, and
                                ' toShow keeps the last screen marked main.
                                For Each frmS As ScreenForm In Util.ScreenCollection
                                    ' Null entries and screens without ScreenData are skipped in
                                    ' this scan.
                                    If Not frmS Is Nothing Then
                                        If Not frmS.ScreenData Is Nothing Then
                                            If frmS.ScreenData.IsMain = True Then
                                                toShow = frmS
                                            End If
                                            If Not frmS.ActiveForm Is Nothing Then
                                                If frmS.ActiveForm.Visible Then
                                                    Util.OKToHide = True
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End SyncLock

                            ' When no screen is visible, the main screen's form is shown. If there
                            ' is no main screen, or it has no form yet, the open dialog in
                            ' Util.gOpen is shown instead, and that dialog is created on first
                            ' use. Errors from the open dialog are swallowed.
                            If Util.OKToHide = False Then
                                If toShow Is Nothing Then
                                    Try
                                        If Util.gOpen Is Nothing Then
                                            Util.gOpen = New OpenXML
                                            Util.gOpen.ShowOpen()
                                        Else
                                            Util.gOpen.ShowOpen()
                                        End If
                                    Catch ex As Exception
                                        ' no sub
                                    End Try
                                Else
                                    If toShow.ActiveForm Is Nothing Then
                                        Try
                                            If Util.gOpen Is Nothing Then
                                                Util.gOpen = New OpenXML
                                                Util.gOpen.ShowOpen()
                                            Else
                                                Util.gOpen.ShowOpen()
                                            End If
                                        Catch ex As Exception
                                            ' no sub
                                        End Try
                                    Else
                                        ' Only Show is called here, without the passcode check or
                                        ' animation that the show actions above use.
                                        toShow.ActiveForm.Show()
                                    End If
                                End If
                            End If

                        ' Image and URL sources are kept exclusive: setting an image file clears
                        ' the URL, and the URL action clears the file. This way the latest action
                        ' decides which source a label or image uses.
                        Case util2.Actions.Control_Set_Image_Norm  ' set the image
                            ' ActControlID - ID of control
                            ' ActString - the value to set into the control

                            If ThisTouchAction.ActControlID > 0 Then
                                Try
                                    ' A lookup that throws is treated the same as one that finds
                                    ' nothing, and either way Exit Select moves on to the next
                                    ' action. The later control actions repeat this lookup
                                    ' pattern.
                                    HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                                Catch ex As Exception
                                    HSB = Nothing ' cannot find it
                                End Try

                                If HSB Is Nothing Then Exit Select ' on to next loop

                                ' Only labels, images, list boxes and groups take an image, and
                                ' any other widget type is left unchanged.
                                Select Case HSB.Data.WidgetType

                                    Case DataModel.widget_types.HS_Label
                                        HSB.Data.wp_Label.BackImageFileURL = ""
                                        HSB.Data.wp_Label.BackImageFile = ThisTouchAction.ActString
                                        HSB.UnSelectedImage = Nothing
                                        HSB.Selected = False
                                    Case DataModel.widget_types.HS_Image
                                        HSB.Data.wp_Image.ImageFileURL = ""
                                        HSB.Data.wp_Image.ImageFile = ThisTouchAction.ActString
                                        HSB.UnSelectedImage = Nothing
                                        HSB.Selected = False
                                    Case DataModel.widget_types.HS_ListBox
                                        ' For list boxes and groups only the file field is
                                        ' written; no URL field is cleared.
                                        HSB.Data.wp_ListBox.BackImageFile = ThisTouchAction.ActString
                                        HSB.UnSelectedImage = Nothing
                                        HSB.Selected = False
                                    Case DataModel.widget_types.WidgetGroup
                                        HSB.Data.wp_Group.BackImageFile = ThisTouchAction.ActString
                                        HSB.UnSelectedImage = Nothing
                                        HSB.Selected = False

                                End Select

                            End If

                        Case util2.Actions.Control_Set_URL_Norm  ' set url
                            ' ActControlID - ID of control
                            ' ActString - the value to set into the control

                            If ThisTouchAction.ActControlID > 0 Then
                                Try
                                    HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                                Catch ex As Exception
                                    HSB = Nothing ' cannot find it
                                End Try

                                If HSB Is Nothing Then Exit Select ' on to next loop

                                ' Only labels and images take a URL; other widget types ignore
                                ' this action.
                                Select Case HSB.Data.WidgetType
                                    Case DataModel.widget_types.HS_Label
                                        ' For an HTML label the URL is written as its Text rather
                                        ' than as a background image, and the background file is
                                        ' left as it was.
                                        If HSB.Data.wp_Label._IsHTML Then
                                            HSB.Data.wp_Label.Text = ThisTouchAction.ActString
                                        Else
                                            HSB.Data.wp_Label.BackImageFile = ""
                                            HSB.Data.wp_Label.BackImageFileURL = ThisTouchAction.ActString
                                        End If
                                        HSB.UnSelectedImage = Nothing
                                        HSB.Selected = False
                                    Case DataModel.widget_types.HS_Image
                                        HSB.Data.wp_Image.ImageFile = ""
                                        HSB.Data.wp_Image.ImageFileURL = ThisTouchAction.ActString
                                        HSB.UnSelectedImage = Nothing
                                        HSB.Selected = False
                                End Select

                            End If

                        Case util2.Actions.Control_Set_RSS_Index
                            ' ActControlId - ID of control
                            ' ActString - the value to set into the control

                            If ThisTouchAction.ActControlID > 0 Then
                                Try
                                    HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                                Catch ex As Exception
                                    HSB = Nothing ' cannot find it
                                End Try

                                If HSB Is Nothing Then Exit Select ' on to next loop

                                Select Case HSB.Data.WidgetType
                                    Case DataModel.widget_types.HS_Label
                                        ' Only labels take an RSS index. ActString is stored into
                                        ' RSSRowDeSel as given, so the conversion follows that
                                        ' member's type.
                                        HSB.Data.RSSRowDeSel = ThisTouchAction.ActString
                                        HSB.Selected = False

                                End Select

                            End If

                        Case util2.Actions.Control_Next_RSS_Index
                            ' ActControlId - ID of control

                            If ThisTouchAction.ActControlID > 0 Then
                                Try
                                    HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                                Catch ex As Exception
                                    HSB = Nothing ' cannot find it
                                End Try

                                If HSB Is Nothing Then Exit Select ' on to next loop

                                Select Case HSB.Data.WidgetType
                                    Case DataModel.widget_types.HS_Label
                                        ' Moves a label to its next RSS row by adding 1, so 3
                                        ' becomes 4. No wrap or upper bound is applied here.
                                        HSB.Data.RSSRowDeSel += 1
                                        HSB.Selected = False
                                End Select

                            End If

                        Case util2.Actions.Control_Set_Text  ' set the control text
                            ' ActControlId - ID of control
                            ' ActString - the value to set into the control

                            If ThisTouchAction.ActControlID > 0 Then
                                Try
                                    HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                                Catch ex As Exception
                                    HSB = Nothing ' cannot find it
                                End Try

                                If HSB Is Nothing Then Exit Select ' on to next loop

                                Select Case HSB.Data.WidgetType
                                    Case DataModel.widget_types.HS_Label
                                        ' Only labels take new text; other widget types ignore
                                        ' this action.
                                        HSB.Data.wp_Label.Text = ThisTouchAction.ActString
                                        HSB.Selected = False
                                End Select

                            End If

                        Case util2.Actions.Control_Activate  ' set the control Active
                            ' ActControlId - ID of control

                            If ThisTouchAction.ActControlID > 0 Then
                                Try
                                    HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                                Catch ex As Exception
                                    HSB = Nothing ' cannot find it
                                End Try

                                If HSB Is Nothing Then Exit Select ' on to next loop

                                HSB.Selected = True

                                ' The busy flag is cleared so the nested HandleAction call is not
                                ' dropped by its own busy check. That call clears the flag again
                                ' when it ends, so the flag stays False for the rest of this list.
                                Util.ActionBusy = False

                                ' Runs the target's Active list as a plain activation. A target
                                ' that is a drop list does nothing, because it acts only on
                                ' change.
                                HSB.HandleAction(True, False)
                            End If

                        Case util2.Actions.Control_DeActivate ' set the control DeActive
                            ' ActControlId - ID of control

                            If ThisTouchAction.ActControlID > 0 Then
                                Try
                                    HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                                Catch ex As Exception
                                    HSB = Nothing ' cannot find it
                                End Try

                                If HSB Is Nothing Then Exit Select ' on to next loop

                                HSB.Selected = False

                                ' Follows the same pattern as Control_Activate, but the target is
                                ' deselected and its DeActive list runs. Drop lists and list boxes
                                ' skip that list.
                                Util.ActionBusy = False

                                HSB.HandleAction(False, False)
                            End If

                        Case util2.Actions.Control_TriggerChange ' trigger a text change on the control
                            ' ActControlId - ID of control

                            If ThisTouchAction.ActControlID > 0 Then
                                Try
                                    HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                                Catch ex As Exception
                                    HSB = Nothing ' cannot find it
                                End Try

                                If HSB Is Nothing Then Exit Select ' on to next loop

                                If HSB.Data.WidgetType = DataModel.widget_types.HS_TextBox Then
                                    HSB.ForceTextChange()
                                End If

                            End If

                        Case util2.Actions.Control_Append_Text

                            ' ActControlId - ID of control
                            ' ActString - the text to append to the control
                            '   any |-| in it is removed


                            If ThisTouchAction.ActControlID > 0 Then

                                ' A missing ActString is turned into an empty string, and empty
                                ' text appends nothing.
                                If ThisTouchAction.ActString Is Nothing Then
                                    ThisTouchAction.ActString = ""
                                End If
                                If ThisTouchAction.ActString = "" Then Exit Select ' do nothing

                                Try
                                    HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                                Catch ex As Exception
                                    HSB = Nothing ' cannot find it
                                End Try

                                ' Here a missing control ends the whole list through Exit For,
                                ' while the earlier control actions only skip to the next entry.
                                ' The same holds for the control actions that follow.
                                If HSB Is Nothing Then Exit For

                                If HSB.Data.WidgetType = DataModel.widget_types.HS_TextBox Then
                                    ' Every |-| marker is removed before appending, so "12|-|34"
                                    ' appends "1234".
                                    HSB.AppendText(Replace(ThisTouchAction.ActString, "|-|", ""))
                                End If

                            End If

                        Case util2.Actions.Control_Clear_Text

                            ' ActControlId - ID of control
                            If ThisTouchAction.ActControlID > 0 Then

                                Try
                                    HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                                Catch ex As Exception
                                    HSB = Nothing ' cannot find it
                                End Try

                                If HSB Is Nothing Then Exit For

                                If HSB.Data.WidgetType = DataModel.widget_types.HS_TextBox Then
                                    HSB.ClearText()
                                End If

                            End If

                        Case util2.Actions.Control_ActDeActToggle  ' Activate and DeActivate as a pair

                            ' ActControlId - ID of control
                            If ThisTouchAction.ActControlID > 0 Then
                                Try
                                    HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                                Catch ex As Exception
                                    HSB = Nothing ' cannot find it
                                End Try

                                If HSB Is Nothing Then Exit For

                                ' Shutdown is checked again because this action sleeps between its
                                ' two halves.
                                If Util.ShuttingDown Then Exit For

                                HSB.Selected = True

                                ' The busy flag is cleared before each nested call. The target's
                                ' Active list runs first, then its DeActive list runs after a 500
                                ' ms sleep. The sleep blocks the thread running this list.
                                Util.ActionBusy = False

                                HSB.HandleAction(True, False)

                                Thread.Sleep(500) ' short pause

                                HSB.Selected = False

                                Util.ActionBusy = False

                                HSB.HandleAction(False, False)

                            End If

                        Case util2.Actions.Control_Select ' set the control SELECTED
                            ' ActControlId - ID of control

                            If ThisTouchAction.ActControlID > 0 Then
                                Try
                                    HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                                Catch ex As Exception
                                    HSB = Nothing ' cannot find it
                                End Try

                                If HSB Is Nothing Then Exit For

                                ' Only the Selected state changes; unlike Control_Activate, none
                                ' of the target's actions run.
                                HSB.Selected = True
                            End If

                        Case util2.Actions.Control_Deselect   ' set the control DESELECTED
                            ' ActControlId - ID of control

                            If ThisTouchAction.ActControlID > 0 Then
                                Try
                                    HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                                Catch ex As Exception
                                    HSB = Nothing ' cannot find it
                                End Try

                                If HSB Is Nothing Then Exit For

                                HSB.Selected = False
                            End If

                        Case util2.Actions.Control_Hide, util2.Actions.Control_UnHide    ' Set Control Hidden/UnHidden
                            ' ActControlId - ID of control


                            If ThisTouchAction.ActControlID > 0 Then
                                Try
                                    HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                                Catch ex As Exception
                                    HSB = Nothing ' cannot find it
                                End Try

                                If HSB Is Nothing Then Exit For

                                If CType(ThisTouchAction.Action, util2.Actions) = util2.Actions.Control_Hide Then
                                    HSB.HideUnHide(True)
                                Else
                                    HSB.HideUnHide(False)
                                End If
                            End If

                        Case util2.Actions.Control_Set_Filter

                            ' Set filter for List to X (may be blank)

                            ' ActControlID - ID of control
                            ' ActString - the value to set into the control

                            If ThisTouchAction.ActControlID > 0 Then
                                Try
                                    HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                                Catch ex As Exception
                                    HSB = Nothing ' cannot find it
                                End Try

                                If HSB Is Nothing Then Exit For

                                ' The filter is written to the target's list box data whatever its
                                ' widget type, and an empty ActString clears it.
                                HSB.Data.wp_ListBox._Filter = ThisTouchAction.ActString
                                HSB.Selected = False
                            End If

                        Case util2.Actions.Control_AdjustLevelUp, util2.Actions.Control_AdjustLevelDown ' RaiseLower

                            ' ActControl_ID - Which control
                            ' ActValue - Amount to increment or decrement


                            If ThisTouchAction.ActControlID > 0 Then
                                Try
                                    HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                                Catch ex As Exception
                                    HSB = Nothing ' cannot find it
                                End Try

                                If HSB Is Nothing Then Exit For

                                ' When this control is a track bar and the target is a list box,
                                ' the track bar acts as a scroll bar: its value becomes the list's
                                ' TopIndex, so value 12 puts item 12 at the top. For any other
                                ' target the code jumps to Adjust_Level. When this control is not
                                ' a track bar, it falls through to Adjust_Level directly.
                                If Me.Data.WidgetType = DataModel.widget_types.HS_TrackBar Then
                                    Try
                                        If HSB.Data.WidgetType = DataModel.widget_types.HS_ListBox Then
                                            HSB.ControlListBox.TopIndex = Me.ControlTrackBar.Value
                                            HSB.ControlListBox.Refresh()
                                        Else
                                            GoTo Adjust_Level
                                        End If
                                    Catch ex2 As Exception
                                        ' no error
                                    End Try
                                    Exit Select
                                End If

Adjust_Level:
                                Try
                                    If CType(ThisTouchAction.Action, util2.Actions) = util2.Actions.Control_AdjustLevelUp Then
                                        HSB.AdjustLevel(ThisTouchAction.ActValue, Me)
                                    Else
                                        ' Down always passes a negative step, so ActValue 5 and -5
                                        ' both lower the level by 5. Up passes ActValue unchanged,
                                        ' sign included. The calling control is passed as the
                                        ' second argument, and errors are swallowed.
                                        HSB.AdjustLevel(-Math.Abs(ThisTouchAction.ActValue), Me)
                                    End If
                                Catch ex2 As Exception
                                    ' no error
                                End Try

                            End If

                        Case util2.Actions.Control_Disable, util2.Actions.Control_Enable ' set the control DisableEnable

                            ' ActControlId - ID of control

                            If ThisTouchAction.ActControlID > 0 Then
                                Try
                                    HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                                Catch ex As Exception
                                    HSB = Nothing ' cannot find it
                                End Try

                                If HSB Is Nothing Then Exit For

                                If CType(ThisTouchAction.Action, util2.Actions) = util2.Actions.Control_Enable Then
                                    HSB.DisableEnable(True)
                                Else
                                    HSB.DisableEnable(False)
                                End If
                            End If

                        Case util2.Actions.Pause_Wait  ' pause/wait

                            ' the ACTION is "pause"
                            ' ActValue - Amount to wait ( in milliseconds )

                            If ThisTouchAction.ActValue > 0 Then
                                ' The wait is capped at 120000 ms and split into 10 ms sleeps.
                                ' ActValue / 10 is rounded half to even: 2500 gives 250 sleeps, 15
                                ' gives 2, and 5 gives 0, which skips the wait.
                                If ThisTouchAction.ActValue > 120000 Then ThisTouchAction.ActValue = 120000
                                Dim loopCount As Integer = CType(ThisTouchAction.ActValue / 10, Integer)
                                ' instead of waiting the full amount of time like we used to, 
                                ' we now wait in short steps and check for shutdown.

                                If loopCount > 0 Then
                                    For jj As Integer = 1 To loopCount
                                        ' Shutdown ends the whole list by jumping to Handle_None,
                                        ' which clears the busy flag.
                                        If Util.ShuttingDown Then GoTo Handle_None
                                        Thread.Sleep(10)
                                        ' DoEvents keeps the window responding during the pause.
                                        ' While Util.ActionBusy is still set, presses handled
                                        ' meanwhile are dropped by the busy check.
                                        Application.DoEvents()
                                    Next
                                End If
                            End If

                        Case util2.Actions.Play_WAV ' play sound wav

                            ' ActString - sound file to play

                            If ThisTouchAction.ActString Is Nothing Then ThisTouchAction.ActString = ""
                            ' An empty sound name ends the whole list, while a name whose file
                            ' does not exist only skips this entry. The trimmed name is passed
                            ' through Util.GF both for the existence check and for playback.
                            If ThisTouchAction.ActString.Trim = "" Then
                                ' no sound
                                Exit For
                            End If

                            If Not System.IO.File.Exists(Util.GF(ThisTouchAction.ActString.Trim)) Then
                                Continue For
                            End If

                            Try
                                Dim sp As System.Media.SoundPlayer = New System.Media.SoundPlayer
                                sp.SoundLocation = Util.GF(ThisTouchAction.ActString.Trim)
                                ' SoundPlayer.Play starts playback without waiting for it to
                                ' finish, so the next action runs while the sound plays. A new
                                ' player is made each time.
                                sp.Play()
                            Catch ex As Exception
                                'no sound
                            End Try


                        Case util2.Actions.Set_Volume  ' Set Volume

                            ' Set Volume to iVol from 0 (off) to 100 (max)

                            Try
                                ' ActString holds the level, 0 to 100. It is scaled to 16 bits,
                                ' and the same level is packed into both halves of one 32-bit
                                ' value. For example, 20 gives 13107 (&H3333) and a vol of
                                ' &H33333333, and 100 gives 65535 and &HFFFFFFFF.
                                Dim iVol As Integer = CType(ThisTouchAction.ActString, Integer)
                                Dim v As Integer
                                v = 655.35 * iVol
                                Dim channelLevel As UInt32
                                channelLevel = CType(v, UInt32)
                                Dim vol As UInt32
                                vol = channelLevel << 16
                                vol = vol + channelLevel

                                Util.waveOutSetVolume(IntPtr.Zero, vol)
                            Catch ex As Exception
                                ' A non-numeric or negative ActString fails one of the conversions
                                ' and ends up in this message box, after which the list continues.
                                MsgBox("Error setting vol: " & ex.Message & " " & Err.Erl.ToString)
                            End Try

                        Case util2.Actions.Events_Set_Selector_Back

                            ' Move the event selector back to the groups

                            HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                            If HSB Is Nothing = False Then
                                ' Going back from events returns to groups and clears the list
                                ' selection. At groups there is nothing further back. The control
                                ' is redrawn in both cases.
                                Select Case HSB.events_display_mode
                                    Case events_display_mode_values.display_groups
                                        ' ignore
                                    Case events_display_mode_values.display_events
                                        HSB.events_display_mode = events_display_mode_values.display_groups
                                        HSB.ControlListBox.SelectedIndex = -1

                                End Select

                                HSB.Draw(1, 1, 1, 1, False)
                            End If

                        Case util2.Actions.Device_Set_Selector_Back

                            ' Move the device selector back one level

                            HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                            If HSB Is Nothing = False Then
                                ' Each Back steps one mode. Control goes to devices and restores
                                ' the saved device scroll position. Devices goes to location1 with
                                ' its saved position. Location1 goes to location2 without touching
                                ' the list. From location2 only the redraw happens.
                                Select Case HSB.device_display_mode
                                    Case device_display_mode_values.display_control
                                        HSB.device_display_mode = device_display_mode_values.display_devices
                                        HSB.ControlListBox.SelectedIndex = -1
                                        HSB.ControlListBox.TopIndex = HSB.ListDeviceIndex
                                    Case device_display_mode_values.display_devices
                                        HSB.device_display_mode = device_display_mode_values.display_location1
                                        HSB.ControlListBox.SelectedIndex = -1
                                        HSB.ControlListBox.TopIndex = HSB.ListLocation1Index
                                    Case device_display_mode_values.display_location1
                                        HSB.device_display_mode = device_display_mode_values.display_location2
                                End Select

                                HSB.Draw(1, 1, 1, 1, False)
                            End If

                        Case util2.Actions.Device_Control
                            ' Passes the stored device reference to ControlDevice, together with
                            ' the action's control data, value, type and label.
                            ControlDevice(ThisTouchAction.ActDvEvRef, ThisTouchAction.ActControl_Data, ThisTouchAction.ActControl_Value, ThisTouchAction.ActControl_Type, _
                                          ThisTouchAction.ActControl_Label)

                        Case util2.Actions.Device_Control_With_Element
                            HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                            If HSB Is Nothing = False Then
                                Try
                                    ' The selected row of the target list box supplies the device
                                    ' reference: its value string, minus the first character, is
                                    ' read as an integer, so "x42" gives 42. No selection (-1) or
                                    ' a reference of 0 does nothing. A value that does not parse
                                    ' is swallowed by the Try.
                                    Dim li As Integer = HSB.Data.wp_ListBox().SelectedIndex
                                    Dim iTempRef As Integer

                                    If li <> -1 Then
                                        ' remove first char (type of ref), and get ref
                                        iTempRef = CType(HSB.Data.wp_ListBox.SelectValue(li).Substring(1), Integer)
                                        If iTempRef <> 0 Then
                                            ' When this control is a track bar, its current value
                                            ' and the string "dimab" are passed to
                                            ' Util.CAPIHandleStatus instead of calling
                                            ' ControlDevice.
                                            If Me.Data.WidgetType = DataModel.widget_types.HS_TrackBar Then
                                                ' messaging
                                                Util.CAPIHandleStatus(iTempRef, "dimab", Me.ControlTrackBar.Value)
                                            Else
                                                ControlDevice(iTempRef, ThisTouchAction.ActControl_Data, ThisTouchAction.ActControl_Value, ThisTouchAction.ActControl_Type, ThisTouchAction.ActControl_Label)
                                            End If

                                        End If
                                    End If
                                Catch ex As Exception
                                    ' no error
                                End Try
                            End If

                        Case util2.Actions.Trigger_Event
                            ' ActDvEvRef - Event Ref
                            If ThisTouchAction.ActDvEvRef > 0 Then
                                ' Only event references above zero are triggered. ActString is
                                ' passed along, and the result is not acted on.
                                If Util.TriggerEvent(ThisTouchAction.ActDvEvRef, ThisTouchAction.ActString) = False Then
                                End If
                            End If

                        Case util2.Actions.Control_Set_Alpha
                            ' ActControlID - ID of control


                            If ThisTouchAction.ActControlID > 0 Then
                                Try
                                    HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                                Catch ex As Exception
                                    HSB = Nothing ' cannot find it
                                End Try

                                If HSB Is Nothing Then Exit Select ' on to next loop

                                Select Case HSB.Data.WidgetType
                                    Case DataModel.widget_types.HS_Image
                                        ' Alpha changes only when a track bar drives an image. The
                                        ' bar's value divided by its Maximum is scaled to 0 to
                                        ' 255. For example, value 30 of maximum 60 gives 0.5, so
                                        ' AlphaValue is 128 (127.5 rounded half to even), and at
                                        ' the maximum it is 255.
                                        If Me.Data.WidgetType = DataModel.widget_types.HS_TrackBar Then
                                            Dim maxval As Integer = Me.Data.wp_TrackBar.Maximum
                                            Dim curVal As Double = Me.ControlTrackBar.Value
                                            Dim theAlpha As Integer
                                            Dim theVal As Double
                                            Try
                                                theVal = curVal / maxval
                                            Catch ex As Exception
                                                theVal = 0
                                            End Try
                                            theAlpha = 255 * theVal
                                            HSB.Data.wp_Image.AlphaValue = theAlpha
                                            HSB.Select_Image(False)
                                        End If

                                End Select
                            End If

                        Case util2.Actions.Run_Script_With_Parms
                            ' ' This one is just like ActionScript_Run, but we pass parms
                            ' ' ActString - Name of script
                            ' ' ActScriptProc - name of proc to call
                            ' ' ActScriptParmControls - controls whose values are passed in.

                            If ThisTouchAction.ActString Is Nothing Then ThisTouchAction.ActString = ""
                            ' An empty script name means no action, and an empty proc name
                            ' defaults to Main.
                            If ThisTouchAction.ActString.Trim = "" Then Exit Select ' no action

                            If ThisTouchAction.ActScriptProc Is Nothing Then ThisTouchAction.ActScriptProc = ""
                            If ThisTouchAction.ActScriptProc.Trim = "" Then ThisTouchAction.ActScriptProc = "Main" ' default proc

                            ' build parm list
                            Dim strParm As String = ""

                            ' Up to ten parameter controls, slots 0 to 9, are read in order, and
                            ' their values are joined with Chr(4). Drop lists and list boxes give
                            ' their text and value joined by Chr(7). Text boxes give their text,
                            ' buttons and labels their control text, and track bars their value. A
                            ' drop list showing "Kitchen" with value "12", then a text box holding
                            ' "on", gives "Kitchen" & Chr(7) & "12" & Chr(4) & "on".
                            For i As Integer = 0 To 9
                                ' id of parm
                                If ThisTouchAction.ActScriptParmControls(i) > 0 Then
                                    Try
                                        HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActScriptParmControls(i), Nothing)
                                    Catch ex As Exception
                                        HSB = Nothing ' cannot find it
                                    End Try

                                    If HSB Is Nothing = False Then
                                        ' DataModel.widget_types.HS_DropList or ListBox
                                        If HSB.Data.WidgetType = DataModel.widget_types.HS_DropList Or HSB.Data.WidgetType = DataModel.widget_types.HS_ListBox Then
                                            If strParm.Trim <> "" Then strParm &= Chr(4)
                                            strParm &= HSB.GetTextValue & Chr(7) & HSB.GetTextValueValue
                                        ElseIf HSB.Data.WidgetType = DataModel.widget_types.HS_TextBox Then
                                            If strParm.Trim <> "" Then strParm &= Chr(4)
                                            strParm &= HSB.GetTextValue
                                        Else
                                            ' get value
                                            Dim tData As String = ""
                                            Try
                                                Select Case HSB.Data.WidgetType
                                                    Case DataModel.widget_types.HS_Button
                                                        Dim cB As System.Windows.Forms.Control = HSB.ControlButton
                                                        tData = cB.Text
                                                    Case DataModel.widget_types.HS_Label
                                                        Dim cB As System.Windows.Forms.Control = HSB.ControlLabel
                                                        tData = cB.Text
                                                    Case DataModel.widget_types.HS_TrackBar
                                                        tData = HSB.ControlTrackBar.Value.ToString
                                                End Select
                                            Catch ex As Exception
                                                'no sub
                                            End Try

                                            ' An empty button, label or track bar value adds
                                            ' nothing at all, so later values move up one
                                            ' position. A slot ID of zero or a missing control is
                                            ' skipped the same way.
                                            If tData <> "" Then ' has a value, add it in
                                                If strParm.Trim <> "" Then strParm &= Chr(4)
                                                strParm &= tData
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                            ' And run the script, with parms!
                            Util.RunHSScript(util2.ReplacementVars(ThisTouchAction.ActString), ThisTouchAction.ActScriptProc, strParm)

                        Case util2.Actions.Device_Set_Selector_Mode

                            ' Set Selector Mode to Devices/Location 1/Location2

                            HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                            ' Each mode resets both location filters to All Locations, clears the
                            ' selection and scrolls to the top before redrawing. ActString is
                            ' compared without regard to case, and an unrecognized value changes
                            ' nothing.
                            If HSB Is Nothing = False Then
                                ' no need to refresh - sync will do the work
                                Select Case (ThisTouchAction.ActString.ToLower)
                                    Case "devices" ' devices
                                        HSB.device_display_mode = device_display_mode_values.display_devices
                                        HSB.ControlListBox.SelectedIndex = -1
                                        HSB.ListLocation1 = "All Locations"
                                        HSB.ListLocation2 = "All Locations"
                                        HSB.ControlListBox.TopIndex = 0
                                        HSB.Draw(1, 1, 1, 1, False)
                                    Case "location 1" ' location 1
                                        HSB.device_display_mode = device_display_mode_values.display_location1
                                        HSB.ControlListBox.SelectedIndex = -1
                                        HSB.ListLocation1 = "All Locations"
                                        HSB.ListLocation2 = "All Locations"
                                        HSB.ControlListBox.TopIndex = 0
                                        HSB.Draw(1, 1, 1, 1, False)
                                    Case "location 2" ' location 2
                                        HSB.device_display_mode = device_display_mode_values.display_location2
                                        HSB.ControlListBox.SelectedIndex = -1
                                        HSB.ListLocation1 = "All Locations"
                                        HSB.ListLocation2 = "All Locations"
                                        HSB.ControlListBox.TopIndex = 0
                                        HSB.Draw(1, 1, 1, 1, False)
                                End Select
                            End If


                        ' The music case covers the listed actions plus every code from
                        ' Music_Mute_Off through Music_SkipToTrack, in enum order.
                        Case util2.Actions.Music_PlaySelection, util2.Actions.Music_Set_Selector_Mode, util2.Actions.Music_Mute_On, util2.Actions.Music_Set_Selector_Back, util2.Actions.Music_Mute_Off To util2.Actions.Music_SkipToTrack

                            ' Music_Volume_Up(Vol)  'Change the volume by Vol (up).  Or send 0 to use global VolIncr/VolDecr.
                            ' Music_Volume_Down(Vol)    'Change the volume by Vol (down).  Or send 0 to use global VolIncr/VolDecr.
                            ' Music_PauseIfPlaying    'Pause the player only if it is currently in play state.
                            ' Music_PlayIfPaused   'Begin playing only if it is currently in paused state.
                            ' Music_TogglePlayPause  'Pauses if currently in play state, and plays if currently in pause state.
                            ' Music_Stop    'Playback is stopped.
                            ' Music_Next_Track   'Next Track in playlist
                            ' Music_Prev_Track  'Previous track in playlist
                            ' Music_Add_Track_To_Playlist  'Add the selected item to a Playlist
                            ' Music_Shuffle_Sort   'Shuffle Sort
                            ' Music_Play
                            ' Music_Pause


                            If ThisTouchAction.Act_sKey Is Nothing Then ThisTouchAction.Act_sKey = ""
                            ' Nothing happens unless Util.GetMusicInfo, keyed by the trimmed
                            ' Act_sKey and by Act_iKey2, returns player information.
                            If ThisTouchAction.Act_sKey.Trim <> "" Then

                                Dim tMusicInfo As MusicInfo = Nothing
                                tMusicInfo = Util.GetMusicInfo(ThisTouchAction.Act_sKey.Trim, ThisTouchAction.Act_iKey2)
                                If tMusicInfo Is Nothing Then Exit Select

                                Select Case CType(ThisTouchAction.Action, util2.Actions)
                                    Case util2.Actions.Music_TogglePlayPause ' Toggle Play/Pause

                                        ' Sends command 3, 4 or 1 depending on whether the player
                                        ' is paused, playing or stopped. Any other state sends
                                        ' nothing.
                                        If tMusicInfo.b00_PlayerState = util2.player_state_values.paused Then
                                            Util.MusicCommand(tMusicInfo.a0_PlugName.Trim, tMusicInfo.a0_APINum, 3, "")
                                        ElseIf tMusicInfo.b00_PlayerState = util2.player_state_values.playing Then
                                            Util.MusicCommand(tMusicInfo.a0_PlugName.Trim, tMusicInfo.a0_APINum, 4, "")
                                        ElseIf tMusicInfo.b00_PlayerState = util2.player_state_values.stopped Then
                                            Util.MusicCommand(tMusicInfo.a0_PlugName.Trim, tMusicInfo.a0_APINum, 1, "")
                                        End If

                                    Case util2.Actions.Music_PlaySelection

                                        ' PlaySelection

                                        Try
                                            ' Get the HSB object (the control on the screen showing selected item)
                                            Dim HSB1 As HSButton = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)

                                            ' Get value from listbox based on type (Genre, Artist, Album, or Track)
                                            Select Case HSB1.Data.HS_Status_Ref_DeSel
                                                ' HS_Status_Ref_DeSel of the list control picks
                                                ' which PlayMusic argument gets the selected item.
                                                ' Control_PL_Artist fills the first,
                                                ' Control_PL_Album the second and
                                                ' Control_PL_Playlist the third, and the others are
                                                ' left empty. A missing control throws inside the
                                                ' Try and is ignored.
                                                Case util2.Music_Control.Control_PL_Artist ' Genre
                                                    Util.PlayMusic(tMusicInfo.a0_PlugName.Trim, tMusicInfo.a0_APINum, HSB1.ControlListBox.SelectedItem, "", "", "", "", "", "", "")
                                                Case util2.Music_Control.Control_PL_Album ' in HTPC, -402 is artists
                                                    Util.PlayMusic(tMusicInfo.a0_PlugName.Trim, tMusicInfo.a0_APINum, "", HSB1.ControlListBox.SelectedItem, "", "", "", "", "", "")
                                                Case util2.Music_Control.Control_PL_Playlist ' Album
                                                    Util.PlayMusic(tMusicInfo.a0_PlugName.Trim, tMusicInfo.a0_APINum, "", "", HSB1.ControlListBox.SelectedItem, "", "", "", "", "")
                                                Case Else ' tracks, no need to handle
                                            End Select

                                        Catch ex As Exception

                                        End Try

                                    Case util2.Actions.Music_Add_Track_To_Playlist
                                        ' Add the selected item to a Playlist


                                        Try
                                            ' Get the HSB object (the control on the screen showing selected item)
                                            Dim HSB1 As HSButton = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)

                                            ' Get value from listbox based on type (Genre, Artist, Album, or Track)
                                            Select Case HSB1.Data.HS_Status_Ref_DeSel
                                                Case util2.Music_Control.Control_PL_Selector ' playlist
                                                    ' For Control_PL_Selector an item is added only
                                                    ' while tracks are shown, using the control's
                                                    ' LastArtist and LastAlbum with the selected track.
                                                    ' The artist and album list types pass the selected
                                                    ' item in the first or second slot instead.
                                                    If HSB1.music_display_mode = music_display_mode_values.display_tracks Then
                                                        ' we only add to a playlist if we display tracks only
                                                        Util.MusicAddTrackToPlaylist(tMusicInfo.a0_PlugName.Trim, tMusicInfo.a0_APINum, HSB1.LastArtist, HSB1.LastAlbum, HSB1.ControlListBox.SelectedItem)
                                                    End If
                                                Case util2.Music_Control.Control_PL_Artist ' Genre
                                                    Util.MusicAddTrackToPlaylist(tMusicInfo.a0_PlugName.Trim, tMusicInfo.a0_APINum, HSB1.ControlListBox.SelectedItem, "", "")
                                                Case util2.Music_Control.Control_PL_Album ' in HTPC, -402 is artists
                                                    Util.MusicAddTrackToPlaylist(tMusicInfo.a0_PlugName.Trim, tMusicInfo.a0_APINum, "", HSB1.ControlListBox.SelectedItem, "")
                                                Case util2.Music_Control.Control_PL_Playlist ' Album
                                                    ' do not handle
                                            End Select

                                        Catch ex As Exception

                                        End Try

                                    Case util2.Actions.Music_Shuffle_Shuffle ' Shuffle
                                        ' Shuffle and repeat actions send ActValue as the command
                                        ' with a fixed argument string. The three shuffle choices
                                        ' use "1" to "3", and the three repeat choices use "0" to
                                        ' "2".
                                        Util.MusicCommand(tMusicInfo.a0_PlugName.Trim, tMusicInfo.a0_APINum, ThisTouchAction.ActValue, "1")
                                    Case util2.Actions.Music_Shuffle_Order ' Order
                                        Util.MusicCommand(tMusicInfo.a0_PlugName.Trim, tMusicInfo.a0_APINum, ThisTouchAction.ActValue, "2")
                                    Case util2.Actions.Music_Shuffle_Sort ' Sort
                                        Util.MusicCommand(tMusicInfo.a0_PlugName.Trim, tMusicInfo.a0_APINum, ThisTouchAction.ActValue, "3")
                                    Case util2.Actions.Music_Repeat_Off ' repeat Off
                                        Util.MusicCommand(tMusicInfo.a0_PlugName.Trim, tMusicInfo.a0_APINum, ThisTouchAction.ActValue, "0")
                                    Case util2.Actions.Music_Repeat_One ' repeat One
                                        Util.MusicCommand(tMusicInfo.a0_PlugName.Trim, tMusicInfo.a0_APINum, ThisTouchAction.ActValue, "1")
                                    Case util2.Actions.Music_Repeat_All ' repeat All
                                        Util.MusicCommand(tMusicInfo.a0_PlugName.Trim, tMusicInfo.a0_APINum, ThisTouchAction.ActValue, "2")
                                    Case util2.Actions.Music_Mute_On, util2.Actions.Music_Mute_Off, util2.Actions.Music_Play, util2.Actions.Music_Pause, util2.Actions.Music_PlayIfPaused, util2.Actions.Music_PauseIfPlaying, util2.Actions.Music_Stop, util2.Actions.Music_Next_Track, util2.Actions.Music_Prev_Track, util2.Actions.Music_Volume_Up, util2.Actions.Music_Volume_Down ' RaiseLower
                                        ' ActValue must be 1 to 12, or this entry is skipped.
                                        ' After the command is sent, Exit For ends the whole list,
                                        ' so any actions placed after one of these are not run.
                                        If ThisTouchAction.ActValue < 1 Or ThisTouchAction.ActValue > 12 Then Continue For ' no action selected
                                        Util.MusicCommand(tMusicInfo.a0_PlugName.Trim, tMusicInfo.a0_APINum, ThisTouchAction.ActValue, "")
                                        Exit For
                                    Case util2.Actions.Music_Set_Selector_Back
                                        HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                                        If HSB Is Nothing = False Then
                                            ' BackTo names the level to show now. Each step shows
                                            ' that level with its saved scroll position and
                                            ' filter, where those are kept, then sets BackTo one
                                            ' level higher. For example, BackTo = display_artists
                                            ' shows artists at ListArtistTopIndex filtered by
                                            ' ListArtistFilter, then BackTo becomes display_genres
                                            ' for the next Back. At categories, BackTo becomes
                                            ' MUSIC_NOTHING_SET.
                                            Select Case HSB.BackTo
                                                Case music_display_mode_values.display_albums
                                                    HSB.BackTo = music_display_mode_values.display_artists
                                                    HSB.music_display_mode = music_display_mode_values.display_albums
                                                    HSB.ListPlaylist = ""
                                                    HSB.ControlListBox.SelectedIndex = -1
                                                    HSB.ControlListBox.TopIndex = HSB.ListAlbumTopIndex
                                                    HSB.Data.wp_ListBox._Filter = HSB.ListAlbumFilter
                                                    HSB.Draw(1, 1, 1, 1, False)
                                                Case music_display_mode_values.display_playlists
                                                    HSB.BackTo = music_display_mode_values.display_categories

                                                    HSB.music_display_mode = music_display_mode_values.display_playlists
                                                    HSB.ControlListBox.SelectedIndex = -1
                                                    HSB.ControlListBox.TopIndex = 0
                                                    HSB.Data.wp_ListBox._Filter = ""
                                                    HSB.Draw(1, 1, 1, 1, False)

                                                Case music_display_mode_values.display_artists

                                                    HSB.BackTo = music_display_mode_values.display_genres
                                                    HSB.ListPlaylist = ""
                                                    HSB.ListAlbum = ""
                                                    HSB.music_display_mode = music_display_mode_values.display_artists
                                                    HSB.ControlListBox.SelectedIndex = -1
                                                    HSB.ControlListBox.TopIndex = HSB.ListArtistTopIndex
                                                    HSB.Data.wp_ListBox._Filter = HSB.ListArtistFilter
                                                    HSB.Draw(1, 1, 1, 1, False)
                                                Case music_display_mode_values.display_genres
                                                    HSB.BackTo = music_display_mode_values.display_categories

                                                    HSB.ListPlaylist = ""
                                                    HSB.music_display_mode = music_display_mode_values.display_genres
                                                    HSB.ControlListBox.TopIndex = HSB.ListGenreTopIndex
                                                    HSB.Data.wp_ListBox._Filter = HSB.ListGenreFilter
                                                    HSB.Draw(1, 1, 1, 1, False)

                                                Case music_display_mode_values.display_categories
                                                    ' this should be top, no action

                                                    HSB.BackTo = music_display_mode_values.MUSIC_NOTHING_SET

                                                    HSB.music_display_mode = music_display_mode_values.display_categories
                                                    HSB.ControlListBox.TopIndex = 0
                                                    HSB.Data.wp_ListBox._Filter = ""
                                                    HSB.Draw(1, 1, 1, 1, False)
                                            End Select
                                        End If
                                    Case util2.Actions.Music_Set_Selector_Mode
                                        HSB = Util.Get_HSButton_By_ID(ThisTouchAction.ActControlID, Nothing)
                                        ' Every mode change starts fresh: the album, artist and
                                        ' genre choices reset to their All names with top index 0
                                        ' and no selection. Artists then clears ListGenre, and
                                        ' albums clears ListArtist. The ControlListBox checks
                                        ' allow for a control whose list box does not exist yet.
                                        If HSB Is Nothing = False Then
                                            ' no sync needed
                                            HSB.ListAlbum = "All Albums"
                                            HSB.ListAlbumTopIndex = 0
                                            HSB.ListArtist = "All Artists"
                                            HSB.ListArtistTopIndex = 0
                                            HSB.ListGenre = "All Genres"
                                            HSB.ListGenreTopIndex = 0
                                            HSB.Data.wp_ListBox.SelectedIndex = -1
                                            If HSB.ControlListBox Is Nothing = False Then
                                                HSB.ControlListBox.TopIndex = 0
                                            End If

                                            Select Case ThisTouchAction.ActString.ToLower
                                                Case "categories"
                                                    HSB.music_display_mode = music_display_mode_values.display_categories
                                                    HSB.Draw(1, 1, 1, 1, False)
                                                Case "genres"
                                                    HSB.music_display_mode = music_display_mode_values.display_genres
                                                    HSB.Draw(1, 1, 1, 1, False)
                                                Case "artists"
                                                    HSB.ListGenre = ""
                                                    HSB.music_display_mode = music_display_mode_values.display_artists
                                                    If HSB.ControlListBox Is Nothing = False Then
                                                        HSB.ControlListBox.SelectedIndex = -1
                                                    End If
                                                    HSB.Draw(1, 1, 1, 1, False)

                                                Case "albums"
                                                    HSB.ListArtist = ""
                                                    HSB.music_display_mode = music_display_mode_values.display_albums
                                                    If HSB.ControlListBox Is Nothing = False Then
                                                        HSB.ControlListBox.SelectedIndex = -1
                                                    End If
                                                    HSB.Draw(1, 1, 1, 1, False)

                                                Case "tracks"
                                                    HSB.music_display_mode = music_display_mode_values.display_tracks
                                                    If HSB.ControlListBox Is Nothing = False Then
                                                        HSB.ControlListBox.SelectedIndex = -1
                                                    End If
                                                    HSB.Draw(1, 1, 1, 1, False)
                                                Case "playlists"
                                                    HSB.music_display_mode = music_display_mode_values.display_playlists
                                                    HSB.Draw(1, 1, 1, 1, False)
                                            End Select

                                            ' SyncSlidersToListBox runs even when ActString
                                            ' matched no mode.
                                            SyncSlidersToListBox(HSB.ControlListBox)
                                        End If

                                End Select
                            End If

                        Case util2.Actions.Therm_Set_Heat_Setpoint, util2.Actions.Therm_Set_Cool_Setpoint, util2.Actions.Therm_Set_Mode, util2.Actions.Therm_Set_Fan, util2.Actions.Therm_Raise_Lower_Cool_Setpoint To util2.Actions.Therm_Set_Hold, util2.Actions.Therm_Next_Mode, util2.Actions.Therm_Next_Fan, util2.Actions.Therm_Raise_Lower_Setpoint

                            ' we have a therm_xxx action

                            '             Act_sKey - device name
                            '             Act_iKey1 - thermostat index
                            '             Act_iKey2 - sensor index
                            '             ActValue - command, for mode (0 - 4), fan (0 - 1),
                            '               raise/lower (-10 to 10)
                            '             ActDouble - setpoint, for setpoint set

                            '        THERMOSTATCOMMAND <name>|<tindex>|<sindex>|
                            '            <heatset>|<coolset>|<mode>|<fan>|<hold>



                            If ThisTouchAction.Act_sKey Is Nothing Then ThisTouchAction.Act_sKey = ""
                            ' Act_sKey names the thermostat device, and an empty name skips the
                            ' action.
                            If ThisTouchAction.Act_sKey.Trim <> "" Then

                                ' first, find thermostat and sensor
                                Dim therm As Thermostat = Nothing
                                Dim sense As ThermSensor = Nothing

                                Try
                                    ' Thermostats are looked up by the device name and thermostat
                                    ' index joined with an underscore, so "Den" and 1 give
                                    ' "Den_1". The sensor inside is found by "K" plus the sensor
                                    ' index, so 2 gives "K2". A failed lookup, or a thermostat
                                    ' with no sensors, ends this action.
                                    therm = CType(Util.HSThermostats(ThisTouchAction.Act_sKey.Trim & "_" & ThisTouchAction.Act_iKey1.ToString), Thermostat)
                                Catch ex As Exception
                                    therm = Nothing
                                End Try

                                If therm Is Nothing Then Exit Select
                                If therm.Sensors Is Nothing Then Exit Select
                                If therm.Sensors.Count = 0 Then Exit Select

                                Try
                                    ' sensor is K##
                                    sense = CType(therm.Sensors("K" & ThisTouchAction.Act_iKey2.ToString), ThermSensor)
                                Catch ex As Exception
                                    sense = Nothing
                                End Try

                                If sense Is Nothing Then Exit Select

                                ' we got it, now create our command.

                                Dim res As String = ""

                                ' build command, set everything to no change, and override with the action taken
                                '            <name>|<tindex>|<sindex>|  (<heatset>|<coolset>|<mode>|<fan>|<hold>)

                                Dim comStr As String = ThisTouchAction.Act_sKey.Trim & "|" & ThisTouchAction.Act_iKey1.ToString & "|" & ThisTouchAction.Act_iKey2.ToString ' always same

                                ' add values only

                                Dim rStr(4) As String

                                Dim ii As Integer

                                ' rStr holds five command fields in this order: heat setpoint,
                                ' cool setpoint, mode, fan and hold. Each starts at "-1", meaning
                                ' no change, and all are appended after the name and the two
                                ' indexes. Therm_Set_Mode with ActValue 2 for "Den", 1, 2 sends
                                ' "Den|1|2|-1|-1|2|-1|-1".
                                For ii = 0 To 4
                                    rStr(ii) = "-1" ' default to no change
                                Next

                                Select Case CType(ThisTouchAction.Action, util2.Actions)
                                    ' These actions never change a setpoint that is below 10. Exit
                                    ' Select here leaves only this inner Select, so every field
                                    ' stays "-1" and nothing is sent.
                                    Case util2.Actions.Therm_Raise_Lower_Cool_Setpoint

                                        ' do not touch < 10
                                        If sense.Current_CoolSet < 10 Then Exit Select ' cannot do this

                                        ' no more than -10 to 10
                                        If (ThisTouchAction.ActValue > -11 And ThisTouchAction.ActValue < 11) = True Then

                                            ' The step must be -10 to 10, and the result must be
                                            ' above -41 and below 91. A cool setpoint of 74 with
                                            ' ActValue -2 gives 72, which is sent in the cool
                                            ' field.
                                            Dim nSet As Double = sense.Current_CoolSet + ThisTouchAction.ActValue

                                            ' can never go above max or below min
                                            If nSet > -41 And nSet < 91 Then
                                                rStr(1) = nSet.ToString
                                            End If

                                        End If

                                    Case util2.Actions.Therm_Raise_Lower_Heat_Setpoint
                                        ' do not touch < 10
                                        If sense.Current_HeatSet < 10 Then Exit Select ' cannot do this

                                        If (ThisTouchAction.ActValue > -11 And ThisTouchAction.ActValue < 11) = True Then

                                            ' Moves the heat setpoint by ActValue in the range -10
                                            ' to 10, so 68 with 3 gives 71, which is sent in the
                                            ' heat field.
                                            Dim nSet As Double = sense.Current_HeatSet + ThisTouchAction.ActValue

                                            rStr(0) = nSet.ToString

                                        End If

                                    Case util2.Actions.Therm_Raise_Lower_Setpoint

                                        ' do not touch < 10
                                        If sense.Current_HeatSet < 10 Then Exit Select ' cannot do this

                                        If (ThisTouchAction.ActValue > -11 And ThisTouchAction.ActValue < 11) = True Then


                                            ' Adjusts whichever setpoint matches the current mode,
                                            ' heat or cool. In any other mode no field is set.
                                            If sense.Current_Set_Mode = ThermSensor.Mode.Heat Then
                                                ' must be mode heat
                                                Dim nSet As Double = sense.Current_HeatSet + ThisTouchAction.ActValue
                                                rStr(0) = nSet.ToString
                                            ElseIf sense.Current_Set_Mode = ThermSensor.Mode.Cool Then
                                                ' must be mode cool
                                                Dim nSet As Double = sense.Current_CoolSet + ThisTouchAction.ActValue
                                                rStr(1) = nSet.ToString
                                            End If
                                        End If

                                    Case util2.Actions.Therm_Set_Cool_Setpoint
                                        ' do not touch < 10
                                        If sense.Current_CoolSet < 10 Then Exit Select ' cannot do this
                                        ' The absolute setpoint comes from ActDouble, not from
                                        ' ActValue.
                                        rStr(1) = ThisTouchAction.ActDouble.ToString

                                    Case util2.Actions.Therm_Set_Heat_Setpoint
                                        ' do not touch < 10
                                        If sense.Current_HeatSet < 10 Then Exit Select ' cannot do this
                                        rStr(0) = ThisTouchAction.ActDouble.ToString

                                    Case util2.Actions.Therm_Set_Fan
                                        If ThisTouchAction.ActValue >= 0 And ThisTouchAction.ActValue <= 1 Then
                                            ' 0 = auto, 1 = fan on
                                            rStr(3) = ThisTouchAction.ActValue.ToString
                                        End If

                                    Case util2.Actions.Therm_Set_Hold
                                        If ThisTouchAction.ActValue >= 0 And ThisTouchAction.ActValue <= 1 Then
                                            ' 0 = off, 1 = on
                                            rStr(4) = ThisTouchAction.ActValue.ToString
                                        End If

                                    Case util2.Actions.Therm_Set_Mode
                                        ' Mode accepts 0 to 4, and any other value leaves the
                                        ' field at no change.
                                        If ThisTouchAction.ActValue >= 0 And ThisTouchAction.ActValue <= 4 Then
                                            rStr(2) = ThisTouchAction.ActValue.ToString

                                        End If

                                    Case util2.Actions.Therm_Next_Mode
                                        ' Steps the current mode by one and wraps after 3, so mode
                                        ' 3 sends 0.
                                        Dim tVal As Integer = CType(sense.Current_Set_Mode, Integer) + 1
                                        If tVal > 3 Then tVal = 0
                                        rStr(2) = tVal

                                    Case util2.Actions.Therm_Next_Fan
                                        ' Flips the fan: on becomes "0", and any other fan setting
                                        ' becomes "1".
                                        If sense.Current_Fan_Set = ThermSensor.FanMode.Fan_On Then
                                            rStr(3) = "0"
                                        Else
                                            rStr(3) = "1"
                                        End If
                                End Select

                                ' Now, see if we have set a real value anywhere
                                Dim AddSomething As Boolean = False

                                ' The command is sent only if at least one field differs from
                                ' "-1", so rejected or guarded actions send nothing.
                                For ii = 0 To 4
                                    If rStr(ii) <> "-1" Then
                                        AddSomething = True ' SOME value is not default
                                        Exit For
                                    End If
                                Next

                                If AddSomething = True Then
                                    ' Sends THERMOSTATCOMMAND through Util.MyHSClient and waits
                                    ' for the reply through GetResponse, with 20 as its second
                                    ' argument. No reply, OK or otherwise, leads to any further
                                    ' step.
                                    Dim sid As Integer = Util.MyHSClient.ServerCmd(HSClient.ServerCommand.COMMAND, "THERMOSTATCOMMAND", comStr & "|" & Join(rStr, "|"))
                                    res = Util.MyHSClient.GetResponse(sid, 20)

                                    If res Is Nothing = False Then ' we got something
                                        If res.Trim <> "" Then
                                            If res.Trim.ToUpper = "OK" Then
                                                ' ignore
                                            Else
                                                Try
                                                Catch ex As Exception

                                                End Try
                                            End If
                                        End If
                                    End If
                                End If

                            End If

                    End Select
                End If
            Next

' Reached after the last action, by the GoTo jumps from the checks above, by Exit For from an
' action, or on shutdown during a pause. The busy flag is cleared here so the next press is
' accepted.
Handle_None:

            Util.ActionBusy = False

        Catch ex As Exception
            ' Any exception that an action's own Try does not catch ends the remaining actions,
            ' clears the flag and shows its message in a box.
            Util.ActionBusy = False
            MsgBox("HandleAction Exception: " & ex.Message & " at " & Erl.ToString)
        End Try

    End Sub


#End Region

End Class
