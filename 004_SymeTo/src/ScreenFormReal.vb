Option Strict Off
Option Explicit On

Partial Public Class ScreenFormReal

	Public ScreenData As ScreenData

    Public HSControls As New ArrayList
	Friend messageForm As PPCMessage
	Public BackgroundImageLayout As Integer
    Public SF As ScreenForm = Nothing

    Private MyMenu As ContextMenu

	''' <summary>
	''' The time the left button went down, or Date.MaxValue when no press is pending; with MaxValue
	''' the elapsed time measured in DownTimer_Elapse is negative, so a stale value can never open
	''' the menu.
	''' </summary>
	Dim LeftDown As Date
    ''' <summary>
    ''' Created on the first left press in SFR_MouseEvDown; being WithEvents, its Tick is routed to
    ''' DownTimer_Elapse as soon as it is assigned.
    ''' </summary>
    Private WithEvents DownTimer As System.Windows.Forms.Timer

	Private WithEvents MessageTimer As New System.Windows.Forms.Timer
	Private MessageLabel As System.Windows.Forms.Label

	''' <summary>
	''' Composite bitmap made by BuildBackground; once set, the BackgroundImage getter, OnPaint and
	''' disposal all use it in place of _BackgroundImage.
	''' </summary>
	Private RealBackgroundImage As Image = Nothing
	Private _BackgroundImage As Image

    ''' <summary>
    ''' The connection is restarted only when the dialog returns OK and reports a changed
    ''' configuration; an error string from the restart or an exception message ends in one message
    ''' box.
    ''' </summary>
    Private Sub ClientConfig()
        Dim dr As System.Windows.Forms.DialogResult
        Dim o As New NetConfig
        dr = o.ShowDialog

        If dr = System.Windows.Forms.DialogResult.OK Then
            Dim sError As String = ""
            Try
                If o.NetConfigChanged Then
                    If NetUtil.Connected Then
                        'Disconnect from HS
                        NetUtil.End_Client_Connection()
                    End If
                    ' This runs from a menu click on the UI thread, so the form does not respond
                    ' during the two-second wait.
                    System.Threading.Thread.Sleep(2000)
                    sError = NetUtil.Start_Client_Connection
                End If
            Catch ex As Exception
                sError = "StartClientConnection: " & ex.Message
            End Try

            ' The restart may return Nothing; turning it into an empty string keeps Trim below
            ' from throwing.
            If sError Is Nothing Then sError = ""
            If sError.Trim <> "" Then
                MsgBox("Error reconnecting to HomeSeer - please check your network connection. " & sError, MsgBoxStyle.Critical)
            End If
        End If
    End Sub

    ' Prepare
    Public Sub PrepareScreen()
        ' Builds the menu held in MyMenu, shown later by ScreenFormRealCMPopup, then reattaches
        ' the mouse handlers; removing before adding keeps repeated calls from attaching a handler
        ' twice and firing it twice per event.
        Try
            MyMenu = New ContextMenu

            ' Exit Sub leaves the whole method, so during shutdown the menu stays empty and the
            ' mouse handlers are not reattached.
            If ShuttingDown Then Exit Sub

            Dim NewItem As MenuItem
            NewItem = New MenuItem
            NewItem.Enabled = True
            NewItem.Text = "Exit"
            AddHandler NewItem.Click, AddressOf MHandler_Exit
            MyMenu.MenuItems.Add(NewItem)

            NewItem = New MenuItem
            NewItem.Enabled = True
            NewItem.Text = "Open..."
            AddHandler NewItem.Click, AddressOf MHandler_ShowOpen
            MyMenu.MenuItems.Add(NewItem)

            NewItem = New MenuItem
            NewItem.Enabled = True
            NewItem.Text = "Root Path..."
            AddHandler NewItem.Click, AddressOf MHandler_ChangeRootPath
            MyMenu.MenuItems.Add(NewItem)

            NewItem = New MenuItem
            NewItem.Enabled = True
            NewItem.Text = "Client Options..."
            ' ClientConfig takes no parameters; with Option Strict Off, VB's relaxed delegate
            ' conversion lets it handle Click anyway.
            AddHandler NewItem.Click, AddressOf ClientConfig
            MyMenu.MenuItems.Add(NewItem)

            NewItem = New MenuItem
            NewItem.Enabled = True
            NewItem.Text = "About..."
            AddHandler NewItem.Click, AddressOf MHandler_About
            MyMenu.MenuItems.Add(NewItem)
        Catch ex As Exception

        End Try

        Try
            ' Removing a handler that was never attached does nothing, so the first call is fine.
            RemoveHandler MouseDown, AddressOf SFR_MouseEvDown
        Catch ex As Exception
        End Try
        Try
            RemoveHandler MouseUp, AddressOf SFR_MouseEvUp
        Catch ex As Exception
        End Try
        Try
            RemoveHandler Me.Click, AddressOf SFR_MouseClick
        Catch ex As Exception
        End Try

        'Assignment of MouseDown and Up events
        Try
            AddHandler MouseDown, AddressOf SFR_MouseEvDown
        Catch ex As Exception
        End Try
        Try
            AddHandler MouseUp, AddressOf SFR_MouseEvUp
        Catch ex As Exception
        End Try
        Try
            AddHandler Me.Click, AddressOf SFR_MouseClick
        Catch ex As Exception
        End Try
    End Sub

	''' <summary>
	''' Releasing the button clears the pending press; setting a new menu and then Nothing leaves
	''' the form with no context menu, detaching MyMenu if the popup had attached it.
	''' </summary>
	Private Sub SFR_MouseEvUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
		LeftDown = Date.MaxValue
		Me.ContextMenu = New ContextMenu
		Me.ContextMenu = Nothing
	End Sub
	Private Sub SFR_MouseEvDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        ' While RestoreDimLevel is set, presses do not start long-press timing.
        If gStartup.RestoreDimLevel Then Exit Sub

        If e.Button = MouseButtons.Left Then
            LeftDown = Now
            If DownTimer Is Nothing Then
                DownTimer = New System.Windows.Forms.Timer
            End If
            DownTimer.Interval = 1000
            DownTimer.Enabled = True
        End If
	End Sub

    ''' <summary>
    ''' Long-press detection: with the press at 0 ms and a tick near 1000 ms the button is still
    ''' down and more than 999 ms have passed, so the popup runs; if a tick comes slightly early,
    ''' the timer keeps running and the next tick opens it. If the button is up by a tick, timing
    ''' stops.
    ''' </summary>
    Private Sub DownTimer_Elapse(ByVal sender As Object, ByVal e As System.EventArgs) Handles DownTimer.Tick
        If MouseButtons = System.Windows.Forms.MouseButtons.Left Then
            If Now.Subtract(LeftDown).TotalMilliseconds > 999 Then
                DownTimer.Enabled = False
                LeftDown = Date.MaxValue
                ScreenFormRealCMPopup()
            End If
        Else
            DownTimer.Enabled = False
            LeftDown = Date.MaxValue
            Me.ContextMenu = New ContextMenu
            Me.ContextMenu = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A completed click cancels any long press in progress and detaches the menu.
    ''' </summary>
    Private Sub SFR_MouseClick(ByVal sender As Object, ByVal e As System.EventArgs)
        If DownTimer IsNot Nothing Then DownTimer.Enabled = False
        LeftDown = Date.MaxValue
        Me.ContextMenu = New ContextMenu
        Me.ContextMenu = Nothing
    End Sub

    ''' <summary>
    ''' The menu opens only if the press lies inside a square of side MenuSelectSize at the chosen
    ''' corner. maxx and maxy take the smaller of form and working area, so the corner is on screen:
    ''' a form 800 wide on a 640-wide working area with MenuSelectSize 40 trips UpperRight at X
    ''' &gt;= 600 and Y &lt;= 40.
    ''' </summary>
    Public Sub ScreenFormRealCMPopup()

        Dim touchPoint As System.Drawing.Point = PointToClient(MousePosition)
        Dim Tripped As Boolean = False

        If AppData Is Nothing Then Exit Sub

        Dim maxx As Integer = Screen.PrimaryScreen.WorkingArea.Width
        If Me.Width < maxx Then maxx = Me.Width
        Dim maxy As Integer = Screen.PrimaryScreen.WorkingArea.Height
        If Me.Height < maxy Then maxy = Me.Height

        Select Case AppData.MenuPopupLocation
            Case HSTMenuLocation.UpperLeft
                If touchPoint.X <= AppData.MenuSelectSize And touchPoint.Y <= AppData.MenuSelectSize Then
                    Tripped = True
                End If
            Case HSTMenuLocation.UpperRight
                If touchPoint.X >= maxx - AppData.MenuSelectSize And touchPoint.Y <= AppData.MenuSelectSize Then
                    Tripped = True
                End If
            Case HSTMenuLocation.LowerLeft
                If touchPoint.X <= AppData.MenuSelectSize And touchPoint.Y >= maxy - AppData.MenuSelectSize Then
                    Tripped = True
                End If
            Case HSTMenuLocation.LowerRight
                If touchPoint.X >= maxx - AppData.MenuSelectSize And touchPoint.Y >= maxy - AppData.MenuSelectSize Then
                    Tripped = True
                End If
            ' Any other setting is treated as the upper-right corner.
            Case Else
                If touchPoint.X >= maxx - AppData.MenuSelectSize And touchPoint.Y <= AppData.MenuSelectSize Then
                    Tripped = True
                End If
        End Select

        If Tripped Then
            Me.ContextMenu = MyMenu
            MyMenu.Show(Me, touchPoint)
        Else
            Me.ContextMenu = New ContextMenu
            Me.ContextMenu = Nothing
        End If

    End Sub
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Overriding to stop auto paint of background. this interferes with double-buffering by winform class.
        ' if you want to paint back ground, do it in onpaint().
    End Sub
    ''' <summary>
    ''' Composes RealBackgroundImage at client size: back color, then BackgroundImage by layout,
    ''' then each image widget flagged to draw on the background at its Left and Top. When
    ''' NeedToDrawOnBackground is False, any earlier composite stays.
    ''' </summary>
    Public Sub BuildBackground(ByVal scc As ArrayList)

        If Not NeedToDrawOnBackground(scc) Then Exit Sub

        Try
            ' Read through the property, so after an earlier build this is the previous composite,
            ' not the image given to the setter.
            Dim Bkg As Image = BackgroundImage
            Try
                ' If the bitmap cannot be made, such as for a zero-size client area, the earlier
                ' value stays; if that is Nothing, FromImage throws and the outer Catch ends the
                ' build.
                RealBackgroundImage = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height)
            Catch ex As Exception
            End Try
            Dim g As Graphics = Graphics.FromImage(RealBackgroundImage)
            g.Clear(Me.BackColor)

            If Not Bkg Is Nothing Then
                If BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center Then
                    ' A form of 800 by 600 and an image of 640 by 480 give X = 80 and Y = 60.
                    Dim X As Integer = ((Me.Width - Bkg.Width) / 2)
                    Dim Y As Integer = ((Me.Height - Bkg.Height) / 2)
                    g.DrawImage(Bkg, X, Y)
                ElseIf BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch Then
                    g.DrawImage(Bkg, Me.ClientRectangle, New Rectangle(0, 0, Bkg.Width, Bkg.Height), GraphicsUnit.Pixel)
                Else
                    ' Other layouts copy a form-sized region from the image's top-left unscaled;
                    ' parts the image does not cover keep the back color.
                    g.DrawImage(Bkg, New Rectangle(0, 0, Me.Width, Me.Height), New Rectangle(0, 0, Me.Width, Me.Height), GraphicsUnit.Pixel)
                End If
            End If

            If (Not scc Is Nothing) AndAlso (scc.Count > 0) Then
                ' Each element is cast to HSButton; any other type throws and the outer Catch ends
                ' the whole build.
                For Each c As HSButton In scc
                    If c IsNot Nothing AndAlso c.Data.WidgetType = widget_types.HS_Image AndAlso c.Data.wp_Image._DrawOnBackground Then
                        Dim ip As WidgetProp_Image = c.Data.wp_Image
                        Dim img As Image 'to redraw transparant button properly
                        ' No file means a solid rectangle in the widget's back color, stored as an
                        ' ARGB integer.
                        If ip.ImageFile = "" Then ' just bk color
                            img = New Bitmap(ip.Width, ip.Height)
                            Dim gr As Graphics = Graphics.FromImage(img)
                            gr.Clear(System.Drawing.Color.FromArgb(ip.BackColor))
                            gr.Dispose()
                        Else
                            NetUtil.PreBuildImage(Util.GF(ip.ImageFile), ip.Left, ip.Top, ip.Width, ip.Height, Me, ip.ImageFormatSelected, ip.BackColor, img)
                        End If

                        ' img is checked because PreBuildImage is passed it as its last argument
                        ' and may leave it Nothing; then nothing is drawn for that widget.
                        If img IsNot Nothing Then
                            g.DrawImage(img, c.Data.wp_Image.Left, c.Data.wp_Image.Top)
                        End If
                    End If
                Next c
            End If

            g.Dispose()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' True when any image widget must be drawn on the background, or when the layout is Stretch;
    ''' otherwise OnPaint draws the source image directly.
    ''' </summary>
    Private Function NeedToDrawOnBackground(ByVal scc As ArrayList) As Boolean
        If (Not scc Is Nothing) AndAlso (scc.Count > 0) Then
            For Each c As HSButton In scc
                If c IsNot Nothing AndAlso c.Data.WidgetType = widget_types.HS_Image AndAlso c.Data.wp_Image._DrawOnBackground Then
                    NeedToDrawOnBackground = True
                    Exit Function
                End If
            Next c
        End If
        If Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' The setter only stores the source image; the getter returns the composite whenever one
    ''' exists.
    ''' </summary>
    Public Property BackgroundImage() As System.Drawing.Image
        Get
            If RealBackgroundImage Is Nothing Then Return _BackgroundImage
            Return RealBackgroundImage
        End Get
        Set(ByVal Value As System.Drawing.Image)
            _BackgroundImage = Value
        End Set
    End Property
	''' <summary>
	''' With a composite, only the invalid clip rectangle is copied 1:1. Without one, the source is
	''' drawn by layout, and the back color is cleared first when the image is smaller than the
	''' form, since OnPaintBackground paints nothing. MyBase.OnPaint runs last so Paint handlers
	''' draw on top.
	''' </summary>
	Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
		If ShuttingDown Then Exit Sub
		Dim g As Graphics = e.Graphics

		If Not RealBackgroundImage Is Nothing Then
			g.DrawImage(RealBackgroundImage, e.ClipRectangle, e.ClipRectangle, System.Drawing.GraphicsUnit.Pixel)
		Else
			Try
				If Not BackgroundImage Is Nothing Then
					If (BackgroundImage.Width < Me.Width) Or (BackgroundImage.Height < Me.Height) Then g.Clear(Me.BackColor)

					If BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center Then
						Dim X As Integer = ((Me.Width - BackgroundImage.Width) / 2)
						Dim Y As Integer = ((Me.Height - BackgroundImage.Height) / 2)
						g.DrawImage(BackgroundImage, X, Y)
					ElseIf BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch Then
						g.DrawImage(BackgroundImage, Me.ClientRectangle, New Rectangle(0, 0, BackgroundImage.Width, BackgroundImage.Height), GraphicsUnit.Pixel)
					Else
						' Other layouts anchor the image at the top-left unscaled, copying just
						' the clip region.
						g.DrawImage(BackgroundImage, e.ClipRectangle, e.ClipRectangle, System.Drawing.GraphicsUnit.Pixel)
					End If
				Else
					g.Clear(Me.BackColor)
				End If
			Catch ex As Exception
				Log("CFQuaveRel_Exception.log", "Exception OP-2: " & ex.Message)
			End Try
		End If
		MyBase.OnPaint(e)
	End Sub


	''' <summary>
	''' Draws any buttons not yet drawn, then finds or creates the status label; looking it up by
	''' name first keeps a later activation from adding a second label.
	''' </summary>
	Private Sub ScreenFormReal_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
		Dim c As Control
		Dim fExists As Boolean

		If HSControls Is Nothing Then Exit Sub

		If HSControls.Count > 0 Then
			Try
                ' An exception from one button ends the loop, leaving the rest undrawn until the
                ' next activation.
                For Each btn As HSButton In HSControls
					If Not btn.Drawn Then btn.Draw(1, 1, 1, 1, False)
				Next
			Catch ex As Exception
			End Try
		End If

		fExists = False
        For Each c In Me.Controls
			Try
				If c.Name = "status_text_message" Then
					fExists = True
					MessageLabel = c
					Exit For
				End If
			Catch ex As Exception
			End Try
        Next

		If Not fExists Then
			Dim NewLabel As New Label
			NewLabel.Name = "status_text_message"
			NewLabel.BackColor = Color.Yellow
			NewLabel.ForeColor = Color.Navy
			NewLabel.Font = New Font("Arial", 10, FontStyle.Bold)
			' On a 320 by 240 client area the label is 316 wide with its top at 220 and its bottom
			' at 236.
			NewLabel.Width = Me.ClientSize.Width - 4
			NewLabel.Height = 16
			NewLabel.Top = Me.ClientSize.Height - 20
			NewLabel.Visible = False

			Me.Controls.Add(NewLabel)
			MessageLabel = NewLabel
		End If
		SetZOrder()
	End Sub
	''' <summary>
	''' Child index 0 is the front of the z-order, so the label is drawn above the buttons; if no
	''' label exists yet, the error is swallowed.
	''' </summary>
	Public Sub SetZOrder()
		Try
			Me.Controls.SetChildIndex(MessageLabel, 0)
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Shows the text and restarts the timer so each new message gets its full duration; disabling
	''' first resets a countdown already running. Before Activated has created the label, the call
	''' has no effect, since the error is swallowed.
	''' </summary>
	Public Sub DrawMessage(ByVal msg As String, ByVal Duration As System.TimeSpan)
		Try

            MessageLabel.Visible = True
            MessageLabel.Text = msg

            MessageTimer.Enabled = False
            ' The interval must be at least 1 ms; a zero duration throws into the Catch after the
            ' label is already shown.
            MessageTimer.Interval = Duration.TotalMilliseconds
            MessageTimer.Enabled = True


		Catch ex As Exception
		End Try
	End Sub

	Private Sub MessageTimer_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MessageTimer.Tick
		MessageLabel.Visible = False
		MessageLabel.Enabled = False
	End Sub
	Private Sub ScreenForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
	End Sub
	''' <summary>
	''' Because of the getter, the composite is disposed when one exists, otherwise the source
	''' image.
	''' </summary>
	Private Sub ScreenForm_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
		If Not BackgroundImage Is Nothing Then
			Try
				BackgroundImage.Dispose()
				BackgroundImage = Nothing
			Catch ex As Exception
			End Try
		End If
	End Sub

	Public Sub DisplayScreenContextMenu()

	End Sub

	Private Sub ScreenFormReal_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

	End Sub

	''' <summary>
	''' Runs together with SFR_MouseClick, which PrepareScreen also attaches to Click.
	''' </summary>
	Private Sub ScreenFormReal_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
		LastPress = Now
	End Sub

    Public Delegate Sub Show_Delegate()


End Class
