Partial Public Class HSButton

#Region "Draw"

    ' Each Draw_* makes the widget's control once (again after Reset or once it was disposed),
    ' sets what the Select_* routines leave alone, places it on MyParent and then shows its
    ' status through Selected.

    Private Sub Draw_Button(ByVal wF As Double, ByVal hF As Double, ByVal OrigW As Integer, ByVal OrigH As Integer, ByVal CurrW As Integer, ByVal CurrH As Integer, ByVal Reset As Boolean)
        Dim IsNew As Boolean = NewControl(ControlButton, Reset)
        If IsNew Then JoinMouse(ControlButton)
        ControlButton.ControlType = HSLabel.HSLabelType.Type_Button
        ControlButton.TextAlign = Data.wp_Button.TextAlign
        PlaceControl(ControlButton, Data.wp_Button, wF, hF, IsNew)
        Selected = IsSelected
    End Sub

    Private Sub Draw_Label(ByVal wF As Double, ByVal hF As Double, ByVal OrigW As Integer, ByVal OrigH As Integer, ByVal CurrW As Integer, ByVal CurrH As Integer, ByVal Reset As Boolean)
        Dim IsNew As Boolean = NewControl(ControlLabel, Reset)
        If IsNew Then JoinMouse(ControlLabel)
        With Data.wp_Label
            ControlLabel.ControlType = HSLabel.HSLabelType.Type_Label
            ControlLabel.TextAlign = .TextAlign
            ' Select_Label takes its two fonts from here.
            font_label_normal = New Font(.FontName, .FontSize, .FontStyle)
            font_label_selected = New Font(.FontNameSelected, .FontSizeSelected, .FontStyleSelected)
        End With
        PlaceControl(ControlLabel, Data.wp_Label, wF, hF, IsNew)
        Selected = IsSelected
    End Sub

    Private Sub Draw_Image(ByVal wF As Double, ByVal hF As Double, ByVal OrigW As Integer, ByVal OrigH As Integer, ByVal CurrW As Integer, ByVal CurrH As Integer, ByVal Reset As Boolean)
        Dim IsNew As Boolean = NewControl(ControlPictureBox, Reset)
        If IsNew Then JoinMouse(ControlPictureBox)
        ' Select_Image switches this timer on for video.
        If ImageUpdateTimer Is Nothing Then ImageUpdateTimer = New System.Windows.Forms.Timer
        PlaceControl(ControlPictureBox, Data.wp_Image, wF, hF, IsNew)
        ControlPictureBox.Visible = Data.wp_Image._Visible
        Selected = IsSelected
    End Sub

    Private Sub Draw_Progress(ByVal wF As Double, ByVal hF As Double, ByVal OrigW As Integer, ByVal OrigH As Integer, ByVal CurrW As Integer, ByVal CurrH As Integer, ByVal Reset As Boolean)
        Dim IsNew As Boolean = NewControl(ControlProgressBar, Reset)
        PlaceControl(ControlProgressBar, Data.wp_ProgressBar, wF, hF, IsNew)
        Selected = IsSelected
    End Sub

    Private Sub Draw_TrackBar(ByVal wF As Double, ByVal hF As Double, ByVal OrigW As Integer, ByVal OrigH As Integer, ByVal CurrW As Integer, ByVal CurrH As Integer, ByVal Reset As Boolean)
        Dim IsNew As Boolean = NewControl(ControlTrackBar, Reset)
        With Data.wp_TrackBar
            If IsNew Then
                ControlTrackBar.Maximum = .Maximum
                ControlTrackBar.Minimum = .Minimum
                ControlTrackBar.Value = ._InitialValue
                AddHandler ControlTrackBar.ValueChanged, AddressOf MeValueChange
            End If
            ControlTrackBar.Orientation = ._Orientation
            ControlTrackBar.SmallChange = ._SmallChange
            ControlTrackBar.TickFrequency = ._TickFrequency
            ControlTrackBar.TickStyle = ._TickStyle
            ControlTrackBar.InvertMinMax = ._InvertMinMax
            ControlTrackBar.UpLimit = ._UpLimit
            ControlTrackBar.DnLimit = ._DnLimit
            SetColor(.ForeColor, ControlTrackBar.ForeColor, Color.Black)
            SetColor(.BackColor, ControlTrackBar.BackColor, Color.Gray)
        End With
        PlaceControl(ControlTrackBar, Data.wp_TrackBar, wF, hF, IsNew)
        Selected = IsSelected
    End Sub

    Private Sub Draw_Frame(ByVal wF As Double, ByVal hF As Double, ByVal OrigW As Integer, ByVal OrigH As Integer, ByVal CurrW As Integer, ByVal CurrH As Integer, ByVal Reset As Boolean)
        Dim IsNew As Boolean = NewControl(ControlFrame, Reset)
        Util.SetImage(Data.wp_Frame.BackImageFile, ControlFrame.BackgroundImage)
        PlaceControl(ControlFrame, Data.wp_Frame, wF, hF, IsNew)
        ' A frame surrounds other widgets, so it stays behind them.
        If IsNew Then ControlFrame.SendToBack()
        Selected = IsSelected
    End Sub

    Private Sub Draw_TextBox(ByVal wF As Double, ByVal hF As Double, ByVal OrigW As Integer, ByVal OrigH As Integer, ByVal CurrW As Integer, ByVal CurrH As Integer, ByVal Reset As Boolean)
        Dim IsNew As Boolean = NewControl(ControlTextBox, Reset)
        If IsNew Then AddHandler ControlTextBox.TextChanged, AddressOf MeValueChange
        With Data.wp_TextBox
            ControlTextBox.Multiline = .MultiLine
            ControlTextBox.WordWrap = .WordWrap
            ControlTextBox.MaxLength = .LengthMax
            If .UsePasswordChar AndAlso .PasswordChar <> "" Then ControlTextBox.PasswordChar = .PasswordChar.Chars(0)
            ControlTextBox.Font = New Font(.FontName, .FontSize, .FontStyle)
            ' TextAlign is a ContentAlignment: the centre column is &H222, the right one &H444.
            If (.TextAlign And &H222) <> 0 Then
                ControlTextBox.TextAlign = HorizontalAlignment.Center
            ElseIf (.TextAlign And &H444) <> 0 Then
                ControlTextBox.TextAlign = HorizontalAlignment.Right
            Else
                ControlTextBox.TextAlign = HorizontalAlignment.Left
            End If
            SetColor(.FontColor, ControlTextBox.ForeColor, Color.Black)
            SetColor(.BackColor, ControlTextBox.BackColor, Color.White)
        End With
        PlaceControl(ControlTextBox, Data.wp_TextBox, wF, hF, IsNew)
        ' The text Select_TextBox puts in is no user change; it clears the flag after that.
        bLockOutTextBoxChange = True
        Selected = IsSelected
    End Sub

    Private Sub Draw_DropList(ByVal wF As Double, ByVal hF As Double, ByVal OrigW As Integer, ByVal OrigH As Integer, ByVal CurrW As Integer, ByVal CurrH As Integer, ByVal Reset As Boolean)
        Dim IsNew As Boolean = NewControl(ControlDropList, Reset)
        ' MeValueChange acts only when the index differs from the stored one, which
        ' Select_Droplist keeps in step when it fills the list.
        If IsNew Then AddHandler ControlDropList.SelectedIndexChanged, AddressOf MeValueChange
        PlaceControl(ControlDropList, Data.wp_DropList, wF, hF, IsNew)
        Selected = IsSelected
    End Sub

    Private Sub Draw_ListBox(ByVal wF As Double, ByVal hF As Double, ByVal OrigW As Integer, ByVal OrigH As Integer, ByVal CurrW As Integer, ByVal CurrH As Integer, ByVal Reset As Boolean)
        Dim IsNew As Boolean = NewControl(ControlListBox, Reset)
        If IsNew Then
            AddHandler ControlListBox.SelectedIndexChanged, AddressOf ListBoxChange
            AddHandler ControlListBox.NeedImage, AddressOf SupplyGraphicForIndex
            AddHandler ControlListBox.NeedSubText, AddressOf SupplySubTextForIndex
        End If
        PlaceControl(ControlListBox, Data.wp_ListBox, wF, hF, IsNew)
        Selected = False
    End Sub

    Private Sub Draw_WidgetGroup(ByVal wF As Double, ByVal hF As Double, ByVal OrigW As Integer, ByVal OrigH As Integer, ByVal CurrW As Integer, ByVal CurrH As Integer, ByVal Reset As Boolean)
        Dim IsNew As Boolean = NewControl(ControlGroup, Reset)
        Data.wp_Group.PanelControl = ControlGroup
        PlaceControl(ControlGroup, Data.wp_Group, wF, hF, IsNew)
        ' Only the deselected look draws the panel (colour, image); then the members go on it.
        Selected = False
        For Each b As HSButton In Data.wp_Group.WidgetCollection
            b.MyParent = ControlGroup
            b.Draw(OrigW, OrigH, CurrW, CurrH, Reset)
        Next
    End Sub

    ''' <summary>
    ''' Makes a new control in c when there is none, it was disposed, or Reset asks for a fresh one
    ''' (the old one is disposed); True when c is new. The field's own type picks the class.
    ''' </summary>
    Private Function NewControl(Of T As {Control, New})(ByRef c As T, ByVal Reset As Boolean) As Boolean
        If c IsNot Nothing AndAlso Not c.IsDisposed AndAlso Not Reset Then Return False
        If c IsNot Nothing Then c.Dispose()
        c = New T
        Return True
    End Function

    ''' <summary>
    ''' Sets the control's place and size from wp (scaled by wF/hF), makes it RealControl and puts
    ''' it on MyParent: the screen, or the group's panel for a group member. A new control goes in
    ''' front of the ones drawn before it, or to the back when its ZOrder says so.
    ''' </summary>
    Private Sub PlaceControl(ByVal c As Control, ByVal wp As WidgetProps, ByVal wF As Double, ByVal hF As Double, ByVal IsNew As Boolean)
        SetDimensionAndLocation(CInt(wp.Left * wF), CInt(wp.Top * hF), CInt(wp.Width * wF), CInt(wp.Height * hF), c)
        RealControl = c
        If c.Parent IsNot MyParent Then CType(MyParent, Control).Controls.Add(c)
        If IsNew Then
            If wp.ZOrder = ZOrder.Back Then
                c.SendToBack()
            Else
                c.BringToFront()
            End If
        End If
    End Sub

    Private Sub JoinMouse(ByVal c As Control)
        AddHandler c.MouseDown, AddressOf Global_ControlMouseDown
        AddHandler c.MouseUp, AddressOf Global_ControlMouseUp
    End Sub

#End Region

#Region "Taps and changes"

    ''' <summary>
    ''' A press on a button, label or image: shows the widget selected and runs Actions_Active.
    ''' The Select_* routines call DoEvents, so the release can come in while the press is still
    ''' being handled; it is then kept and handled after it.
    ''' </summary>
    Private Sub Global_ControlMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        If ShuttingDown Or inMouseDown Then Exit Sub
        LastPress = Now
        inMouseDown = True
        MouseUpPending = False
        Try
            Selected = True
            HandleAction(True, False)
        Finally
            inMouseDown = False
        End Try
        If MouseUpPending Then Global_ControlMouseUp(sender, e)
    End Sub

    ''' <summary>
    ''' The release: shows the widget deselected and runs Actions_DeActive.
    ''' </summary>
    Private Sub Global_ControlMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        If ShuttingDown Then Exit Sub
        If inMouseDown Then
            MouseUpPending = True
            Exit Sub
        End If
        MouseUpPending = False
        Selected = False
        HandleAction(False, False)
    End Sub

    ''' <summary>
    ''' A row the user tapped: stored as the list's choice, handled by Process_ListBox (through
    ''' MeValueChange), then the change actions run; a browsing list (music selector, devices,
    ''' events) then shows the level it moved to. Other lists keep the choice for the actions that
    ''' read it (play or add the selection), as a redraw selects the row of the status.
    ''' </summary>
    Private Sub ListBoxChange(ByVal sender As Object, ByVal e As EventArgs)
        LastPress = Now
        Data.wp_ListBox.SelectedIndex = ControlListBox.SelectedIndex
        MeValueChange(sender, e)
        HandleAction(True, True)
        If Data.HS_Status_Ref_DeSel = Music_Control.Control_PL_Selector Or Data.HS_Status_Ref_DeSel <= DeviceControlAssoc Then Selected = False
    End Sub

    ''' <summary>
    ''' Shows the next video frame from ImageFileURL while Select_Image keeps the timer on.
    ''' </summary>
    Private Sub ImageUpdateTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles ImageUpdateTimer.Tick
        If ShuttingDown Or ControlPictureBox Is Nothing Then Exit Sub
        If Not ControlPictureBox.Visible Then Exit Sub
        ImageUpdateTimer.Enabled = False
        Dim old As Image = ControlPictureBox.Image
        With Data.wp_Image
            NetUtil.PreBuildImage(util2.ReplacementVars(.ImageFileURL), .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColor, ControlPictureBox.Image)
        End With
        If old IsNot Nothing AndAlso old IsNot ControlPictureBox.Image AndAlso old IsNot SelectedImage AndAlso old IsNot UnSelectedImage Then old.Dispose()
        ImageUpdateTimer.Enabled = Data.wp_Image._IsVideo
    End Sub

    ''' <summary>
    ''' Control_TriggerChange: takes the text box's text as entered and runs its change actions.
    ''' </summary>
    Friend Sub ForceTextChange()
        If ControlTextBox Is Nothing Then Exit Sub
        Data.wp_TextBox.Text = ControlTextBox.Text
        ActionBusy = False
        HandleAction(True, True)
    End Sub

    ''' <summary>
    ''' Control_Append_Text: adds the text at the end, as if typed.
    ''' </summary>
    Friend Sub AppendText(ByVal Text As String)
        If ControlTextBox IsNot Nothing Then ControlTextBox.Text &= Text
    End Sub

    ''' <summary>
    ''' Control_Clear_Text: empties the text box and the text it stored.
    ''' </summary>
    Friend Sub ClearText()
        If ControlTextBox Is Nothing Then Exit Sub
        Data.wp_TextBox.Text = ""
        ControlTextBox.Text = ""
    End Sub

#End Region

    ''' <summary>
    ''' The members of the widget's group: of the group itself, or of the group (on the same
    ''' screen) that a member names. Empty when there is none.
    ''' </summary>
    Private Function Get_WidgetGroup_Members(ByVal d As HSWidgetData) As List(Of HSButton)
        Dim l As New List(Of HSButton)
        Dim wpg As WidgetProp_Group = d.wp_Group
        If wpg Is Nothing Then
            Dim g As HSButton = Get_HSButton_By_Name(d.ScreenName, Get_MemberOfGroupName(d))
            If g IsNot Nothing Then wpg = g.Data.wp_Group
        End If
        If wpg IsNot Nothing AndAlso wpg.WidgetCollection IsNot Nothing Then
            For Each b As HSButton In wpg.WidgetCollection
                l.Add(b)
            Next
        End If
        Return l
    End Function

    ''' <summary>
    ''' True when the device has a control of the Values kind.
    ''' </summary>
    Private Function HasValues(ByVal c As List(Of CAPIControl)) As Boolean
        If c Is Nothing Then Return False
        For Each x As CAPIControl In c
            If x.ControlType = CAPIControlType.Values Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' True would keep a slider pointer off the imaging (IImage) path that alpha-blends it; no
    ''' setting of this client turns blending off, and the imaging stand-in draws it.
    ''' </summary>
    Private Function NoAlphaBlendSupport() As Boolean
        Return False
    End Function

End Class
