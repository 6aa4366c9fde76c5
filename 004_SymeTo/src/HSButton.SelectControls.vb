Imports OpenNETCF.Drawing
Imports OpenNETCF.Drawing.Imaging
Imports OpenNETCF.Windows.Forms
Imports Microsoft
Imports OpenNETCF
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Partial Public Class HSButton

    Private Sub Select_TrackBar(ByVal Selected As Boolean) 'Set the status of the trackbar widget from the trackbar data from the "Selected status"
        If ShuttingDown Then Exit Sub
        Try
            ' ActsAsOne handling runs before the control check, so it happens even when this
            ' button has no trackbar.
            Check_ActsAsOne(Selected)
            If ControlTrackBar Is Nothing Then Exit Sub
            With ControlTrackBar
                ' While the user is dragging the slider, a status refresh returns early so it does
                ' not move the thumb under the finger.
                If .MouseInUse = True Then Exit Sub
                Dim wp As WidgetProp_TrackBar = Data.wp_TrackBar
                Dim imgListImage As Image = Nothing
                Dim PointerImageFile As String = wp.PointerImageFile
                Dim BackImageFile As String = wp.BackImageFile
                ' The Apple slider images are used only when no image is configured, the screen
                ' type is iPhone or iPad, and the default file exists.
                If PointerImageFile = "" And (AppData.DefaultScreenType = "iPhone/iPod Touch" Or AppData.DefaultScreenType = "iPad") Then
                    If File.Exists(GF("\Default\Sliders\apple-slider-button.png")) Then
                        PointerImageFile = "\Default\Sliders\apple-slider-button.png"
                    End If
                End If
                If BackImageFile = "" And (AppData.DefaultScreenType = "iPhone/iPod Touch" Or AppData.DefaultScreenType = "iPad") Then
                    If File.Exists(GF("\Default\Sliders\apple-slider-background.png")) Then
                        BackImageFile = "\Default\Sliders\apple-slider-background.png"
                    End If
                End If
                If PointerImageFile <> "" Then
                    If File.Exists(GF(PointerImageFile)) Then
                        'Load the image if not blocked by a user preference (alpha blending disabled in device info) 
                        If ._PointerIImage Is Nothing Then
                            'Check to see if alpha blending is disabled
                            If NoAlphaBlendSupport Then
                                'Do nothing because alpha blending is disabled 
                            Else
                                Try
                                    Dim ImageFactory As OpenNETCF.Drawing.Imaging.ImagingFactory = New OpenNETCF.Drawing.Imaging.ImagingFactoryClass
                                    ImageFactory.CreateImageFromFile(GF(PointerImageFile), ._PointerIImage)
                                Catch ex As Exception
                                End Try
                            End If
                            Util.SetImage(PointerImageFile, .PointerImage)
                        End If
                    End If
                End If
                ' The background is prebuilt once, on the first select that has a back image file,
                ' and cached in SelectedImage. Later selects only reassign the cached image.
                If SelectedImage Is Nothing And BackImageFile <> "" Then 'Load the background trackbar image (Clear the background from the normal frame area and add the image)
                    SelectedImage = NetUtil.PreBuildImage(GF(BackImageFile), wp.Left, wp.Top, wp.Width, wp.Height, Me.MyParent, ImageFormatTypes.Stretched, wp.BackColor, .BackgroundImage)
                Else
                    .BackgroundImage = SelectedImage
                End If
                ' The feedback reference always comes from the deselected data, even when Selected
                ' is True. Only the status type below depends on Selected.
                Dim StatusRef As Integer = Data.HS_Status_Ref_DeSel
                Select Case StatusRef
                    Case 0 'No Update From FEEDBACK
                        .Maximum = wp.Maximum
                        .Minimum = wp.Minimum
                        If IsSample Or IsSamplePress Then
                            ' Sample buttons show the midpoint of the range. A Maximum of 100
                            ' gives 50, and a Maximum of 5 gives CInt(2.5) = 2 because of
                            ' round-half-to-even.
                            .Value = CInt(wp.Maximum / 2)
                        Else
                            'Do Nothing because the feedback status are all set to "0"
                        End If
                    Case Else
                        .Maximum = wp.Maximum
                        .Minimum = wp.Minimum
                        If IsSample Or IsSamplePress Then
                            .Value = CInt(wp.Maximum / 2)
                        Else
                            Dim status_Type As StatusType
                            If Selected Then
                                status_Type = CType(Data.HS_Status_Type_Sel, HSPI_CEPPCH.StatusType)
                            Else
                                status_Type = CType(Data.HS_Status_Type_DeSel, HSPI_CEPPCH.StatusType)
                            End If
                            Dim CurDeviceInfo As DeviceInfo
                            Select Case status_Type
                                Case StatusType.Status_Text
                                Case StatusType.Status_Image
                                Case StatusType.Value
                                    If StatusRef > 0 Then
                                        Dim CurValue As Integer
                                        CurDeviceInfo = Nothing
                                        Try
                                            ' Devices are looked up by "K" plus the reference, so
                                            ' reference 12 reads "K12". A missing key or a failed
                                            ' cast is treated as no device.
                                            CurDeviceInfo = CType(HSDevices.Item("K" & StatusRef.ToString), DeviceInfo)
                                        Catch ex As Exception
                                            CurDeviceInfo = Nothing
                                        End Try
                                        If CurDeviceInfo Is Nothing Then
                                            ' When there is no device, the slider goes to the
                                            ' midpoint, and CInt rounds halves to even. A Maximum
                                            ' of 1 gives CInt(0.5) = 0, which is then raised to 1.
                                            .Value = CInt(wp.Maximum / 2)
                                            If .Value = 0 Then .Value = 1
                                        Else
                                            ' The device value is clamped into the slider range
                                            ' before the comparison. With range 0-100, a device
                                            ' value of 150 shows as 100, and HandleAction runs
                                            ' only when the clamped value differs from the value
                                            ' shown.
                                            CurValue = CInt(CurDeviceInfo.Value)
                                            If CurValue < wp.Minimum Then CurValue = wp.Minimum
                                            If CurValue > wp.Maximum Then CurValue = wp.Maximum
                                            If CurValue <> .Value Then
                                                .Value = CurValue
                                                HandleAction(True, True)
                                            End If
                                        End If
                                    Else
                                        ' Non-positive references are special sources read through
                                        ' GetStatus_Value rather than a device. Any other
                                        ' reference at or below zero leaves the slider as it is.
                                        Select Case Data.HS_Status_Ref_DeSel
                                            Case -220 'From HSPI_CEPPCH
                                                Try
                                                    ' A failure here is ignored and the slider keeps its
                                                    ' previous value.
                                                    .Value = CInt(GetStatus_Value(0, False, -220))
                                                Catch ex As Exception
                                                End Try
                                            Case -225 'TOUCHSCREEN SUPPORT (New Features)
                                                Try
                                                    'Set the range before the value so that the value can be properly set.
                                                    wp.Maximum = CInt(GetStatus_Value(0, False, -230))
                                                    .Maximum = wp.Maximum
                                                    Dim CurValue As Integer = CInt(GetStatus_Value(0, False, -225))
                                                    .SetValueNoEvent(CurValue)
                                                Catch ex As Exception
                                                End Try
                                        End Select
                                    End If
                                Case Else
                                    'Do nothing because the feedback status are all set to "0"
                            End Select
                        End If
                End Select
                Dim MyParent As Control = .Parent
                wp = Nothing
                .Refresh() 'Handles the clearing of the background and forces a total refresh of the control
                .Invalidate() 'forces the system to think that there is new information on the control (Causes slider to be drawn)
            End With
        Catch ex As Exception
            MsgBox("Exception selecting TrackBar (" & Selected.ToString & "/" & Erl.ToString & "): " & ex.Message)
        End Try
    End Sub
    Private Sub Select_Frame(ByVal Selected As Boolean)
        'Make sure that we take in a locally defined form group box because it is the OpenNETCF form group box that has
        'transparent properties
        If ShuttingDown Then Exit Sub
        Try
            Check_ActsAsOne(Selected)
            If ControlFrame Is Nothing = False Then
                With ControlFrame
                    Dim wp As WidgetProp_Frame = Data.wp_Frame
                    .SuspendLayout()
                    If Selected = True Then
                        .Text = wp.Text
                        ' The switch reads the deselected status type in both branches and passes
                        ' Selected on to the status helpers. Any other status type keeps the plain
                        ' wp.Text set above.
                        Select Case Data.HS_Status_Type_DeSel
                            Case HSPI_CEPPCH.StatusType.Status_Text 'No Update From FEEDBACK
                                .Text = GetStatus_Text(wp.Text, Selected)
                            Case HSPI_CEPPCH.StatusType.Value
                                .Text = GetStatus_ValueString(wp.Text, Selected)
                        End Select
                        Dim cFont As Font = New Font(wp.FontNameSelected, wp.FontSizeSelected, wp.FontStyleSelected)
                        ReplaceFont(ControlFrame, cFont)
                        SetColor(wp.FontColorSelected, .ForeColor, System.Drawing.Color.Black)
                        SetColor(wp.BackColorSelected, .BackColor, System.Drawing.Color.Gray)
                    Else
                        .Text = wp.Text
                        Select Case Data.HS_Status_Type_DeSel
                            Case HSPI_CEPPCH.StatusType.Status_Text 'No Update From FEEDBACK
                                .Text = GetStatus_Text(wp.Text, Selected)
                            Case HSPI_CEPPCH.StatusType.Value
                                .Text = GetStatus_ValueString(wp.Text, Selected)
                        End Select
                        Dim cFont As Font = New Font(wp.FontName, wp.FontSize, wp.FontStyle)
                        ReplaceFont(ControlFrame, cFont)
                        SetColor(wp.FontColor, .ForeColor, System.Drawing.Color.Black)
                        SetColor(wp.BackColor, .BackColor, System.Drawing.Color.Gray)
                    End If
                    .ResumeLayout()
                    wp = Nothing
                    .Refresh() 'Handles the clearing of the background and forces a total refresh of the control
                    ' DoEvents processes pending messages now, so other handlers, including
                    ' another select, can run before this method returns.
                    Application.DoEvents()
                End With
            End If
        Catch ex As Exception
            MsgBox("Exception selecting Frame (" & Selected.ToString & "/" & Erl.ToString & "): " & ex.Message)
        End Try
    End Sub
    Private Sub Select_TextBox(ByVal Selected As Boolean)
        If ShuttingDown Then Exit Sub
        Try
            Check_ActsAsOne(Selected)
            If ControlTextBox Is Nothing = False Then
                With ControlTextBox
                    Dim wp As WidgetProp_TextBox = Data.wp_TextBox
                    .SuspendLayout()
                    Dim strText As String = ""
                    ' For any status type other than text or value, strText stays "", so the text
                    ' box is cleared.
                    Select Case Data.HS_Status_Type_DeSel
                        Case HSPI_CEPPCH.StatusType.Status_Text 'No Update From FEEDBACK
                            strText = GetStatus_Text(wp.Text, Selected)
                        Case HSPI_CEPPCH.StatusType.Value
                            strText = GetStatus_ValueString(wp.Text, Selected)
                    End Select
                    .ResumeLayout()
                    ' The text is written only when it differs from what is shown, and the
                    ' lock-out flag is cleared only after that write.
                    If .Text <> strText Then .Text = strText
                    bLockOutTextBoxChange = False
                    wp = Nothing
                    .Refresh() 'Handles the clearing of the background and forces a total refresh of the control
                    Application.DoEvents()
                End With
            End If
        Catch ex As Exception
            MsgBox("Exception selecting TextBox (" & Selected.ToString & "/" & Erl.ToString & "): " & ex.Message)
        End Try
    End Sub
    Private Sub Select_Droplist(ByVal Selected As Boolean) 'Set the status of the combobox widget from the combobox data from the "Selected status" and set the value in HS
        If ShuttingDown Then Exit Sub
        Try
            Dim c As Integer, CurValue As String
            Check_ActsAsOne(Selected)
            If ControlDropList Is Nothing = False Then
                With ControlDropList
                    Dim wp As WidgetProp_DropList = Data.wp_DropList
                    .SuspendLayout()
                    ' Nothing is changed while the list is dropped down, so the items are not
                    ' rebuilt under the user's open list.
                    If .DroppedDown = False Then
                        .Text = wp.Text
                        If Selected = True Then
                            Dim cFont As Font = New Font(wp.FontNameSelected, wp.FontSizeSelected, wp.FontStyleSelected)
                            ReplaceFont(ControlDropList, cFont)
                        Else
                            Dim cFont As Font = New Font(wp.FontName, wp.FontSize, wp.FontStyle)
                            ReplaceFont(ControlDropList, cFont)
                        End If

                        If Selected = True Then
                            ' If the configured colour cannot be applied, black is used for the
                            ' text and gray for the background.
                            Try
                                SetColor(wp.FontColorSelected, .ForeColor, System.Drawing.Color.Black)
                            Catch ex As Exception
                                SetColor(System.Drawing.Color.Black.ToArgb, .ForeColor, System.Drawing.Color.Black)
                            End Try
                        Else
                            Try
                                SetColor(wp.FontColor, .ForeColor, System.Drawing.Color.Black)
                            Catch ex As Exception
                                SetColor(System.Drawing.Color.Black.ToArgb, .ForeColor, System.Drawing.Color.Black)
                            End Try
                        End If

                        If Selected = True Then
                            Try
                                SetColor(wp.BackColorSelected, .BackColor, System.Drawing.Color.Gray)
                            Catch ex As Exception
                                SetColor(System.Drawing.Color.Gray.ToArgb, .BackColor, System.Drawing.Color.Gray)
                            End Try
                        Else
                            Try
                                SetColor(wp.BackColor, .BackColor, System.Drawing.Color.Gray)
                            Catch ex As Exception
                                SetColor(System.Drawing.Color.Gray.ToArgb, .BackColor, System.Drawing.Color.Gray)
                            End Try
                        End If
                        If IsSample Or IsSamplePress Then 'This version only shows some sample values for layout. The actual values do not get assigned until an update for the drop list occurs 
                            'If sample then make the drop list a sample 
                            Dim bUsedCustomDefaultDropList As Boolean = False
                            ' Sample buttons show the configured SelectText entries, or three
                            ' placeholder items when none are configured.
                            If wp.SelectText IsNot Nothing Then
                                bUsedCustomDefaultDropList = True
                                .Items.Clear()
                                For c = 0 To wp.SelectText.Length - 1
                                    .Items.Add(wp.SelectText(c))
                                Next
                            End If
                            If bUsedCustomDefaultDropList = False Then
                                .Items.Clear()
                                .Items.Add("Sample 1")
                                .Items.Add("Sample 2")
                                .Items.Add("Sample 3")
                            End If
                        Else 'This is the real thing that assigns the values in the drop list
                            'This is really a bug fix to make sure that we use the value in the dropdown list and not the global data because the 
                            'global data could have been bad.
                            CurValue = CStr(.SelectedItem)
                            Dim status_Type As HSPI_CEPPCH.StatusType
                            If Selected Then
                                status_Type = CType(Data.HS_Status_Type_Sel, HSPI_CEPPCH.StatusType)
                            Else
                                status_Type = CType(Data.HS_Status_Type_DeSel, HSPI_CEPPCH.StatusType)
                            End If
                            Select Case status_Type
                                Case HSPI_CEPPCH.StatusType.Value
                                    'Find matches in list box with what is in value and then use the text in the "Selvaltxt" to set the drop list 
                                    Dim ValueArray(0) As Util.Pair
                                    ValueArray(0).Name = "Nothing"
                                    ValueArray(0).Value = "0"
                                    Dim ValuePairs As Util.Pair() = GetStatus_ValueArray(ValueArray, Selected, music_display_mode)
                                    .Items.Clear() 'Remove all values so that we can rebuild the array
                                    ' Both lists are reset to one entry first, so a failed or
                                    ' empty lookup cannot leave stale entries behind.
                                    ReDim wp.SelectText(0)
                                    wp.SelectText(0) = ""
                                    ReDim wp.SelectValue(0)
                                    wp.SelectValue(0) = "0"
                                    If ValuePairs Is Nothing = False Then 'The array has not been built and needs to be
                                        'Each pair carries a specific value via Value and display text via the name 
                                        ReDim wp.SelectText(UBound(ValuePairs))
                                        ReDim wp.SelectValue(UBound(ValuePairs))
                                        'First populate the listbox 
                                        For c = 0 To UBound(ValuePairs)
                                            wp.SelectText(c) = ValuePairs(c).Name
                                            wp.SelectValue(c) = ValuePairs(c).Value
                                            .Items.Add(wp.SelectText(c))
                                        Next
                                        ' Now see if the value in Select actually matches one of the selectvalues
                                        If Data.HS_Status_Ref_DeSel < 0 Then
                                            CurValue = GetStatus_ValueString("Unknown", Selected) 'We have an error condition and display unknown instead of 0
                                        Else
                                            CurValue = GetStatus_ValueString("0", Selected)
                                        End If
                                        ' Matching compares trimmed display text, not values. The
                                        ' first match sets both the stored index and the combo
                                        ' index, and if nothing matches both indexes stay
                                        ' unchanged.
                                        For c = 0 To UBound(wp.SelectText) 'See if there are excerpt matches available in the MusicServerButton's pool
                                            If CurValue.Trim = wp.SelectText(c).Trim Then
                                                For itemIndex As Integer = 0 To .Items.Count - 1  'Look to see if the value actually exists in the combo box
                                                    If .Items(itemIndex).ToString.Trim = wp.SelectText(c).Trim Then
                                                        'Select the proper match from the list box 
                                                        wp.SelectedIndex = itemIndex
                                                        .SelectedIndex = itemIndex
                                                        Exit For
                                                    End If
                                                Next
                                                Exit For
                                            End If
                                        Next
                                        'End by Selecting the pool item that most closely matches what is currently in the MusicServerButton value
                                    Else
                                        ' Only the text list is replaced here, and SelectValue
                                        ' keeps the single "0" set above.
                                        ReDim wp.SelectText(0) 'the array hasn't been built yet so set value to "Nothing"
                                        wp.SelectText(0) = "Nothing"
                                        .Items.Add(wp.SelectText(0)) 'Add item to listbox 
                                    End If
                                Case HSPI_CEPPCH.StatusType.Status_Text
                                    .Items.Clear()
                                    ' With no stored texts the list is left empty, and the index
                                    ' sync below then clears the selection.
                                    If wp.SelectText Is Nothing Then Exit Select
                                    For c = 0 To UBound(wp.SelectText)
                                        .Items.Add(wp.SelectText(c))
                                    Next
                                    If wp.SelectedIndex < .Items.Count Then .SelectedIndex = wp.SelectedIndex
                                Case Else
                                    'Do nothing because the feedback status are all set to "0"
                                    If Not wp.SelectText Is Nothing Then
                                        .Items.Clear()
                                        For itemIndex As Integer = 0 To wp.SelectText.Length - 1
                                            .Items.Add(wp.SelectText(itemIndex))
                                        Next
                                    End If
                            End Select
                        End If 'This only sets the actual values in the DL without sample. If the value is not in UCL, we set it to ""
                        ' The stored index is applied only when the list is long enough for it.
                        ' With three items, a stored index of 3 sets -1 and clears the selection.
                        If .SelectedIndex <> wp.SelectedIndex Then
                            If .Items.Count > wp.SelectedIndex Then
                                .SelectedIndex = wp.SelectedIndex
                            Else
                                .SelectedIndex = -1
                            End If
                        End If
                    End If
                    .ResumeLayout()
                    wp = Nothing
                    .Refresh() 'Handles the clearing of the background and forces a total refresh of the control
                    Application.DoEvents()
                End With
            End If
        Catch ex As Exception
            MsgBox("Exception selecting Drop List (" & Selected.ToString & "/" & Erl.ToString & "): " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Puts f on c and disposes the font it replaces, unless that was the parent's (ambient) one.
    ''' </summary>
    Private Sub ReplaceFont(ByVal c As Control, ByVal f As Font)
        Dim old As Font = c.Font
        c.Font = f
        ' A control keeps its font when the new one is equal to it; then the new one goes.
        If c.Font IsNot f Then old = f
        If c.Parent IsNot Nothing AndAlso old IsNot c.Parent.Font Then old.Dispose()
    End Sub
End Class
