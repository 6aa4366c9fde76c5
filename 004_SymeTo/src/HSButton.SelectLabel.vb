' Applies an HSButton's selected or normal look to its hosted label or progress bar, using the
' settings in Data and live values from status helpers and the device table. Select_Label takes
' the style set that matches the Selected flag. It reuses background images it cached on an
' earlier call, then picks the label's text, value or image by status type and hands web or HTML
' text to SetTextUsingBrowser. That routine puts such text in a WebBrowser child of the label,
' created the first time it is needed. Select_ProgressBar only reacts to deselection and sets the
' bar's range and value. Both routines share the ShuttingDown guard, the Check_ActsAsOne call and
' the one-shot UpdateOnlyIfStatusChanged flag.
Partial Public Class HSButton


    ''' <summary>
    ''' Restyles ControlLabel for the given state. Any exception not caught by an inner Try ends in
    ''' the message box at the bottom of the routine, not in the caller.
    ''' </summary>
    Private Sub Select_Label(ByVal Selected As Boolean)
        Dim AlreadySet As Boolean = False
        ' The shutdown check comes before the Try, so a call made during shutdown touches nothing,
        ' not even Check_ActsAsOne.
        If ShuttingDown Then Exit Sub
        Try
            ' Check_ActsAsOne gets the requested state before the ControlLabel check, so it runs
            ' even when the button has no label.
            Check_ActsAsOne(Selected)
            If ControlLabel Is Nothing = False Then
                Dim curLabel As HSLabel
                curLabel = ControlLabel
                ' For a NoPress label, a request to select only clears IsSelected and returns, so
                ' the label keeps its current look.
                If Selected And Data.wp_Label.NoPress Then

                    Me.IsSelected = False
                    Exit Sub
                End If

                With Data.wp_Label()
                    If Selected Then
                        curLabel.Font = font_label_selected
                        Me.SetColor(.FontColorSelected, curLabel.ForeColor, Color.Black)
                        Me.SetColor(.BackColorSelected, curLabel.BackColor, Color.Gray)
                        ' A local file takes priority over a URL, and only the local file name
                        ' goes through GF. The first selected call builds the image with
                        ' PreBuildImage and caches the result in SelectedImage. Later calls assign
                        ' the cached image directly, so a changed BackImageFileSelected has no
                        ' effect until SelectedImage is set back to Nothing.
                        If .BackImageFileSelected <> "" Then
                            If SelectedImage Is Nothing Then
                                SelectedImage = PreBuildImage(GF(.BackImageFileSelected), .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColorSelected, curLabel.BackgroundImage)
                            Else
                                curLabel.BackgroundImage = SelectedImage
                            End If

                        ElseIf .BackImageFileSelectedURL <> "" Then
                            If SelectedImage Is Nothing Then
                                SelectedImage = PreBuildImage(.BackImageFileSelectedURL, .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColorSelected, curLabel.BackgroundImage)
                            Else
                                curLabel.BackgroundImage = SelectedImage
                            End If
                        Else
                            ' With neither a file nor a URL configured, any background image from
                            ' the other state is removed.
                            curLabel.BackgroundImage = Nothing
                        End If
                        ' If either dimension is zero, both are taken from the background image.
                        ' For example, Width 0, Height 30 and a 120x40 image give Width 120 and
                        ' Height 40. With no image, the zeros stay.
                        If .Width = 0 Or .Height = 0 Then
                            If Not curLabel.BackgroundImage Is Nothing Then
                                .Width = curLabel.BackgroundImage.Width
                                .Height = curLabel.BackgroundImage.Height
                            End If
                        End If
                        ' The selected state has its own status type, separate from the one used
                        ' when deselected, and that type decides where the label text comes from.
                        Select Case Data.HS_Status_Type_Sel
                            Case StatusType.Status_Text
                                ' GetStatus_Text gets the configured text and the state. The
                                ' result then goes through ReplacementVars before it is compared
                                ' with the current text.
                                Dim tmp_Text As String = GetStatus_Text(.Text, Selected)
                                tmp_Text = util2.ReplacementVars(tmp_Text)
                                ' UpdateOnlyIfStatusChanged is a one-shot flag. When the text is
                                ' unchanged, the call ends here and the flag is cleared. The
                                ' border, visibility and Refresh steps below are skipped.
                                If tmp_Text = curLabel.Text And UpdateOnlyIfStatusChanged = True Then
                                    UpdateOnlyIfStatusChanged = False
                                    Exit Sub
                                End If
                                curLabel.Text = tmp_Text
                                ' Dependent elements are checked only after the text has changed,
                                ' named by screen and element.
                                Util.CheckDependentElements(Data.ScreenName, Data.MyName)
                                ' Web or HTML text is passed on so it can be shown in the embedded
                                ' browser, not as plain label text.
                                Me.SetTextUsingBrowser(tmp_Text, curLabel, ._IsHTML)
                            Case StatusType.Value
                                ' The selected value is shown as returned. The multiply and divide
                                ' modifier and the status colors are applied only in the
                                ' deselected branch.
                                Dim txt_Val As String = GetStatus_Value(0, Selected, 0).ToString
                                If txt_Val = curLabel.Text And UpdateOnlyIfStatusChanged = True Then
                                    UpdateOnlyIfStatusChanged = False
                                    Exit Sub
                                End If
                                curLabel.Text = txt_Val
                            ' In image mode the label text stays the configured static text, and
                            ' only the background image follows the status.
                            Case StatusType.Status_Image
                                curLabel.Text = .Text
                                Try
                                    ' With a positive reference, GetStatus_Image called with True
                                    ' yields a name. An http name triggers a second call with
                                    ' False that returns the Image itself. A local name is fetched
                                    ' with RetrieveImageFromFile when the file is missing, then
                                    ' built if it now exists. This branch ends with Exit Sub, so
                                    ' the border, flag reset, visibility and Refresh steps at the
                                    ' end are skipped.
                                    If Data.HS_Status_Ref_Sel > 0 Then
                                        Dim img_name As String = GetStatus_Image(curLabel.BackgroundImage, Selected, True)
                                        If img_name.ToLower.StartsWith("http") Then
                                            Dim img As Image = CType(GetStatus_Image(curLabel.BackgroundImage, Selected, False), Image)
                                            ' No image came back, so the previous background stays
                                            ' and the call ends.
                                            If img Is Nothing Then Exit Sub
                                            curLabel.BackgroundImage = img
                                        Else
                                            If IO.File.Exists(GF(img_name)) = False Then
                                                Util.RetrieveImageFromFile(curLabel.BackgroundImage, img_name)
                                            End If
                                            If IO.File.Exists(GF(img_name)) = True Then
                                                PreBuildImage(GF(img_name), .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColorSelected, curLabel.BackgroundImage)
                                            End If
                                        End If
                                        Exit Sub
                                    Else
                                        ' With no positive reference, the helper may return either
                                        ' a file name or a ready Image, so the type is tested
                                        ' before use.
                                        Dim img_Ref As Object = GetStatus_Image(curLabel.BackgroundImage, Selected, True)

                                        If TypeOf img_Ref Is String Then
                                            If IO.File.Exists(GF(CStr(img_Ref))) Then
                                                PreBuildImage(GF(CStr(img_Ref)), .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColorSelected, curLabel.BackgroundImage)
                                            End If
                                        ElseIf img_Ref Is Nothing = False Then
                                            curLabel.BackgroundImage = CType(img_Ref, Image)
                                        End If
                                    End If
                                Catch ex As Exception
                                End Try
                            ' Any other status type shows the static text after variable
                            ' replacement. This early return leaves UpdateOnlyIfStatusChanged set.
                            Case Else
                                Dim txt_Text As String = .Text
                                txt_Text = util2.ReplacementVars(txt_Text)
                                If curLabel.Text = txt_Text And UpdateOnlyIfStatusChanged = True Then Exit Sub
                                curLabel.Text = txt_Text
                        End Select
                    Else
                        ' Only the normal state applies the marquee settings, along with the
                        ' normal font and colors.
                        curLabel.Font = font_label_normal
                        Me.SetColor(.FontColor, curLabel.ForeColor, Color.Black)
                        Me.SetColor(.BackColor, curLabel.BackColor, Color.Gray)
                        curLabel.AutoMarquee = .MarqueeText
                        curLabel.AutoMarqueeSpeed = .MarqueeTextSpeed
                        curLabel.AutoMarqueeIncrement = .MargueeTextIncrement
                        ' Uses the same caching scheme as the selected state, with UnSelectedImage
                        ' and the normal BackColor. The image format is still read from
                        ' ImageFormatSelected.
                        If .BackImageFile <> "" Then
                            If UnSelectedImage Is Nothing Then
                                UnSelectedImage = PreBuildImage(GF(.BackImageFile), .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColor, curLabel.BackgroundImage)
                            Else
                                curLabel.BackgroundImage = UnSelectedImage
                            End If
                        ElseIf .BackImageFileURL <> "" Then
                            If UnSelectedImage Is Nothing Then
                                UnSelectedImage = PreBuildImage(.BackImageFileURL, .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColor, curLabel.BackgroundImage)
                            Else
                                curLabel.BackgroundImage = UnSelectedImage
                            End If
                        Else
                            curLabel.BackgroundImage = Nothing
                        End If
                        If .Width = 0 Or .Height = 0 Then
                            If Not curLabel.BackgroundImage Is Nothing Then
                                .Width = curLabel.BackgroundImage.Width
                                .Height = curLabel.BackgroundImage.Height
                            End If
                        End If
                        Select Case Data.HS_Status_Type_DeSel
                            Case StatusType.Status_Text
                                ' Starting from the static text means a failing GetStatus_Text
                                ' call still leaves a usable template for ReplacementVars.
                                Dim tmp_Text As String = .Text
                                Try
                                    tmp_Text = GetStatus_Text(.Text, Selected)
                                Catch ex As Exception
                                End Try
                                tmp_Text = util2.ReplacementVars(tmp_Text)

                                Dim dev As DeviceInfo = Nothing
                                Dim curValue As Double
                                ' Devices are looked up by "K" plus the reference number, so
                                ' reference 12 reads key "K12". A failed lookup or cast leaves dev
                                ' as Nothing, and the status-color rules are then skipped.
                                If Data.HS_Status_Ref_DeSel > 0 Then
                                    Try
                                        dev = CType(Util.HSDevices("K" & Data.HS_Status_Ref_DeSel), DeviceInfo)
                                        curValue = dev.Value
                                    Catch ex As Exception
                                        dev = Nothing
                                    End Try
                                End If


                                If dev Is Nothing = False Then
                                    If Data.StatusColors.Count > 0 Then
                                        ' Rules are tried in list order and the first match wins.
                                        ' A MatchStatus rule matches when the text starts with
                                        ' SCStatus, ignoring case, so "On 75%" matches "on". Every
                                        ' rule, including a MatchStatus rule whose prefix failed,
                                        ' then also matches when the device value equals SCValue.
                                        ' A match sets the colors and can replace the shown text
                                        ' with SCAltText.
                                        For Each sc As StatusColor In Data.StatusColors
                                            If sc.SCMatchMode = StatusModes.MatchStatus Then
                                                If tmp_Text.ToLower.StartsWith(sc.SCStatus.ToString.ToLower) = True Then
                                                    Me.SetColor(sc.SCFontColor, ControlLabel.ForeColor, Color.FromArgb(.FontColor))
                                                    Me.SetColor(sc.SCBackColor, ControlLabel.BackColor, Color.FromArgb(.BackColor))
                                                    If sc.SCAltText <> "" Then
                                                        tmp_Text = sc.SCAltText
                                                    End If
                                                    Exit For
                                                End If
                                            End If
                                            If curValue = sc.SCValue Then
                                                Me.SetColor(sc.SCFontColor, ControlLabel.ForeColor, Color.FromArgb(.FontColor))
                                                Me.SetColor(sc.SCBackColor, ControlLabel.BackColor, Color.FromArgb(.BackColor))
                                                If sc.SCAltText <> "" Then
                                                    tmp_Text = sc.SCAltText
                                                End If
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                                ' Unlike the other unchanged checks, this one also requires
                                ' non-HTML content, so HTML text is always pushed to the browser
                                ' again.
                                If tmp_Text = curLabel.Text And UpdateOnlyIfStatusChanged = True And ._IsHTML = False Then
                                    UpdateOnlyIfStatusChanged = False
                                    Exit Sub
                                End If
                                curLabel.Text = tmp_Text
                                Util.CheckDependentElements(Data.ScreenName, Data.MyName)
                                Me.SetTextUsingBrowser(tmp_Text, curLabel, ._IsHTML)
                            Case StatusType.Value
                                ' A numeric value can be scaled before display. For example, "50"
                                ' with Multiply 2 shows "100", and with Divide 4 it shows "12.5".
                                ' Divide with a modifier of 0 gives Infinity, or NaN for 0/0, as
                                ' the text. Text that is not numeric is shown unchanged.
                                Dim txt_Val As String = GetStatus_Value(0, Selected, 0).ToString
                                Dim tmp_val As Double
                                If IsNumeric(txt_Val) Then
                                    tmp_val = CDbl(txt_Val)
                                    Select Case Data.ValueStatusModifierType
                                        Case HSWidgetData.ValueModiferTypes.None
                                        Case HSWidgetData.ValueModiferTypes.Multiply
                                            tmp_val *= Data.ValueStatusModifierNumber
                                            txt_Val = tmp_val.ToString
                                        Case HSWidgetData.ValueModiferTypes.Divide
                                            Try
                                                tmp_val /= Data.ValueStatusModifierNumber
                                            Catch ex As Exception
                                            End Try
                                            txt_Val = tmp_val.ToString
                                    End Select
                                End If
                                If txt_Val = curLabel.Text And UpdateOnlyIfStatusChanged = True Then
                                    UpdateOnlyIfStatusChanged = False
                                    Exit Sub
                                End If
                                curLabel.Text = txt_Val
                                ' Here the device is looked up on every call, whatever the sign of
                                ' the reference. A matching rule writes SCAltText straight to the
                                ' label, so on the next call the unchanged check above compares
                                ' the new value against that alternative text.
                                If Data.StatusColors.Count > 0 Then
                                    Dim dev As DeviceInfo = Nothing
                                    Dim curValue As Double
                                    Try
                                        dev = CType(Util.HSDevices("K" & Data.HS_Status_Ref_DeSel), DeviceInfo)
                                        curValue = dev.Value
                                    Catch ex As Exception
                                        dev = Nothing
                                    End Try
                                    If dev Is Nothing = False Then
                                        For Each sc As StatusColor In Data.StatusColors
                                            If sc.SCMatchMode = StatusModes.MatchStatus Then
                                                If txt_Val.ToLower.StartsWith(sc.SCStatus.ToString.ToLower) = True Then
                                                    Me.SetColor(sc.SCFontColor, ControlLabel.ForeColor, Color.FromArgb(.FontColor))
                                                    Me.SetColor(sc.SCBackColor, ControlLabel.BackColor, Color.FromArgb(.BackColor))
                                                    If sc.SCAltText <> "" Then
                                                        ControlLabel.Text = sc.SCAltText
                                                    End If
                                                    Exit For
                                                End If
                                            End If
                                            If curValue = sc.SCValue Then
                                                Me.SetColor(sc.SCFontColor, ControlLabel.ForeColor, Color.FromArgb(.FontColor))
                                                Me.SetColor(sc.SCBackColor, ControlLabel.BackColor, Color.FromArgb(.BackColor))
                                                If sc.SCAltText <> "" Then
                                                    ControlLabel.Text = sc.SCAltText
                                                End If
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                            Case StatusType.Status_Image
                                ' Works like the selected image branch but builds with the normal
                                ' BackColor, and it too returns early once a reference is set.
                                curLabel.Text = .Text
                                Try
                                    If Data.HS_Status_Ref_DeSel > 0 Then
                                        Dim img_name As String = GetStatus_Image(curLabel.BackgroundImage, Selected, True)
                                        If img_name.ToLower.StartsWith("http") Then
                                            Dim img As Image = CType(GetStatus_Image(curLabel.BackgroundImage, Selected, False), Image)
                                            If img Is Nothing Then Exit Sub
                                            curLabel.BackgroundImage = img
                                        Else
                                            If IO.File.Exists(GF(img_name)) = False Then
                                                Util.RetrieveImageFromFile(curLabel.BackgroundImage, img_name)
                                            End If
                                            If IO.File.Exists(GF(img_name)) = True Then
                                                PreBuildImage(GF(img_name), .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColor, curLabel.BackgroundImage)
                                            End If
                                        End If
                                        Exit Sub
                                    Else
                                        Dim img_Ref As Object = GetStatus_Image(curLabel.BackgroundImage, Selected, True)

                                        If TypeOf img_Ref Is String Then
                                            If IO.File.Exists(GF(CStr(img_Ref))) Then
                                                PreBuildImage(GF(CStr(img_Ref)), .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColor, curLabel.BackgroundImage)
                                            End If
                                        ElseIf img_Ref Is Nothing = False Then
                                            curLabel.BackgroundImage = CType(img_Ref, Image)
                                        End If
                                    End If
                                Catch ex As Exception
                                End Try
                            ' Unlike the selected branch, this path does not return when the text
                            ' is unchanged. It skips only the assignment, so the border,
                            ' visibility and Refresh steps still run.
                            Case Else
                                Dim txt_Text As String = .Text
                                txt_Text = util2.ReplacementVars(txt_Text)
                                If curLabel.Text = txt_Text And UpdateOnlyIfStatusChanged = True Then
                                Else
                                    curLabel.Text = txt_Text
                                End If
                        End Select
                    End If

                    ' Reached only by paths that did not return early, so the border style is not
                    ' reapplied after an early exit.
                    curLabel.BorderStyle = ._BorderStyle
                End With
                ' The flag is cleared for every pass that reaches here, making it last for one
                ' update at most.
                UpdateOnlyIfStatusChanged = False
                curLabel.Visible = Me.Data.wp_Label._Visible

                ' Refresh makes the label repaint right away rather than waiting for normal
                ' invalidation.
                curLabel.Refresh()
            End If
        Catch ex As Exception
            MsgBox("Exception selecting label (" & Selected.ToString & "/" & Erl.ToString & "): " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Text starting with "http", in any case and so including https, or flagged as HTML, goes to a
    ''' WebBrowser hosted inside ControlLabel, which is created on first use. Other text hides that
    ''' browser and is set as plain text. Showing and hiding go through ctrl.Controls(0), so they
    ''' rely on the browser being the label's first child control.
    ''' </summary>
    Private Sub SetTextUsingBrowser(ByVal txt As String, ByRef ctrl As HSLabel, ByVal IsHTML As Boolean)
        Try

            If txt.ToLower.StartsWith("http") = True Or IsHTML = True Then
                If BrowserObj Is Nothing Then
                    Try
                        BrowserObj = New System.Windows.Forms.WebBrowser
                        ControlLabel.Controls.Add(BrowserObj)
                    Catch ex As Exception

                    End Try
                Else
                    Try
                        ' Makes an existing browser visible again after earlier plain text hid it.
                        ctrl.Controls(0).Visible = True
                    Catch ex As Exception
                    End Try
                End If
                If BrowserObj Is Nothing = False Then
                    ' A web address is navigated to. A malformed address makes the Uri constructor
                    ' throw, and the error is swallowed, so nothing new is displayed. Any other
                    ' HTML is loaded as DocumentText.
                    If txt.ToLower.StartsWith("http") = True Then
                        Try
                            Dim url As New System.Uri(txt)
                            BrowserObj.Navigate(url)
                        Catch ex As Exception
                        End Try
                    Else
                        BrowserObj.DocumentText = txt
                    End If
                    ' The browser is resized to the label on every call, so a label resized in
                    ' between is covered again.
                    BrowserObj.Width = ctrl.Width
                    BrowserObj.Height = ctrl.Height
                    Exit Sub
                End If
            Else
                If BrowserObj Is Nothing = False Then
                    Try
                        ctrl.Controls(0).Visible = False
                    Catch ex As Exception
                    End Try
                End If
                ctrl.Text = txt
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets up the progress bar from Data.wp_ProgressBar. A call that asks to select returns at
    ''' once, before Check_ActsAsOne, so only the deselected state updates the bar.
    ''' </summary>
    Private Sub Select_ProgressBar(ByVal Selected As Boolean)
        If ShuttingDown Then Exit Sub
        Try
            If Selected = True Then Exit Sub

            Check_ActsAsOne(Selected)

            If ControlProgressBar Is Nothing = False Then
                Dim prog As HSProgressBar
                prog = Me.ControlProgressBar

                With Data.wp_ProgressBar()
                    ' Layout is suspended while the colors, orientation, border and size change,
                    ' then resumed once before the Refresh below.
                    prog.SuspendLayout()
                    Me.SetColor(.ForeColor, prog.ForeColor, System.Drawing.Color.Green)
                    Dim tempColor As Color = Color.FromArgb(.BackColor)
                    If tempColor.ToArgb = &HFFFFFF Then
                    End If

                    Me.SetColor(.BackColor, prog.BackColor, System.Drawing.Color.Gray)
                    If ._Orientation = Orientation.Horizontal Then
                        prog.Horizontal = True
                    Else
                        prog.Horizontal = False
                    End If
                    prog.BorderStyle = ._BorderStyle
                    prog.Height = .Height
                    prog.Width = .Width
                    Dim statusref As Integer
                    If Selected Then
                        statusref = Me.Data.HS_Status_Ref_Sel
                    Else
                        statusref = Me.Data.HS_Status_Ref_DeSel
                    End If

                    ' A Maximum of 0 counts as unset and is replaced with 100, in the settings as
                    ' well as on the bar. Preview mode shows half of Maximum: 100 gives 50, while
                    ' 1 gives 0.5, which rounds to 0 and is then raised to 1 so the bar is never
                    ' empty.
                    If statusref = 0 Then  'Just basic bar, no ref information
                        If .Maximum = 0 Then
                            .Maximum = 100
                        End If
                        prog.Maximum = .Maximum
                        prog.Minimum = .Minimum
                        If Me.IsSample Or Me.IsSamplePress Then
                            prog.Value = .Maximum / 2
                            If prog.Value = 0 Then prog.Value = 1
                        Else
                            ' Without a status reference, the live bar simply shows the stored
                            ' Value.
                            prog.Value = .Value
                        End If
                    Else
                        If .Maximum = 0 Then
                            .Maximum = 100
                        End If
                        prog.Maximum = .Maximum
                        prog.Minimum = .Minimum
                        If Me.IsSample Or Me.IsSamplePress Then
                            prog.Value = .Maximum / 2
                            If prog.Value = 0 Then prog.Value = 1
                        Else
                            'find status type
                            Dim st As StatusType
                            If Selected = True Then
                                st = CType(Me.Data.HS_Status_Type_Sel, StatusType)
                            Else
                                st = CType(Me.Data.HS_Status_Type_DeSel, StatusType)
                            End If

                            ' Only the Value status type moves the bar. The text and image types
                            ' leave its value as it was.
                            Select Case st
                                Case StatusType.Status_Text

                                Case StatusType.Status_Image

                                Case StatusType.Value
                                    ' A positive reference reads the device directly and clamps
                                    ' its value into the Minimum to Maximum range. For example,
                                    ' with a range of 0 to 100, 150 shows 100 and -5 shows 0. CInt
                                    ' rounds halves to even, so 42.5 shows 42. A missing device
                                    ' shows half of Maximum, as in preview mode.
                                    If statusref > 0 Then
                                        Dim dev As DeviceInfo = Nothing
                                        Try
                                            dev = CType(Util.HSDevices("K" & statusref.ToString), DeviceInfo)
                                        Catch ex As Exception
                                            dev = Nothing
                                        End Try

                                        If dev Is Nothing = True Then
                                            prog.Value = .Maximum / 2
                                            If prog.Value = 0 Then prog.Value = 1
                                        Else
                                            If dev.Value < .Minimum Then
                                                prog.Value = .Minimum
                                            ElseIf dev.Value > .Maximum Then
                                                prog.Value = .Maximum
                                            Else
                                                prog.Value = CInt(dev.Value)
                                            End If
                                        End If
                                    Else
                                        Try
                                            ' When the deselected ref is -225, the bar's maximum
                                            ' is read from GetStatus_Value with -230 and written
                                            ' back to Data, before Value is capped against it.
                                            If Data.HS_Status_Ref_DeSel = -225 Then
                                                Dim tmpi As Integer = GetStatus_Value(0, False, -230)
                                                If prog.Maximum <> tmpi Then
                                                    prog.Maximum = tmpi
                                                    .Maximum = tmpi
                                                End If
                                            End If
                                            ' The processed value is capped only at the top.
                                            ' Unlike the device path, it is not raised to Minimum.
                                            ' Any failure here is swallowed and leaves the bar's
                                            ' value unchanged.
                                            Dim devProcessedValue As Double = GetStatus_Value(0, Selected, 0)
                                            If devProcessedValue > prog.Maximum Then
                                                devProcessedValue = prog.Maximum
                                            End If

                                            prog.Value = CInt(devProcessedValue)

                                        Catch ex As Exception
                                        End Try
                                    End If
                            End Select
                        End If
                    End If
                    prog.ResumeLayout()
                End With
                ' After the repaint, DoEvents processes pending window messages right away, so
                ' other event handlers can run before this routine returns.
                prog.Refresh()
                Application.DoEvents()
            End If
        Catch ex As Exception
            ' Errors are reported in a message box that includes the requested state and Erl, then
            ' the routine returns normally.
            MsgBox("Exception selecting ProgressBar (" & Selected.ToString & " at " & Erl.ToString & "): " & ex.Message)
        End Try
    End Sub

End Class
