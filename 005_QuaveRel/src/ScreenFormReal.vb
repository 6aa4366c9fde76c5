' Implements a screen window that paints its own background, carries a context menu of application
' commands and shows brief status messages. BuildBackground combines the wallpaper and any image
' widgets flagged for background drawing into one bitmap kept in RealBackgroundImage. The
' overridden BackgroundImage getter and OnPaint then use that bitmap in place of the wallpaper.
' Each activation draws any undrawn HSButton and makes sure a hidden status label sits at the
' bottom; DrawMessage shows that label and MessageTimer hides it. Closing a non-main screen hides
' it, and moving a screen shifts the others in Util.ScreenCollectionReal by the same offset from
' their initial positions.
Option Strict Off
Option Explicit On 
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Math

<Serializable()> _
Public Class ScreenFormReal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shows the network options dialog. The client session is ended (if connected) and restarted
    ''' only when the dialog returns OK and reports changed settings. Error text from either the
    ''' restart or a thrown exception is shown in a single critical message box.
    ''' </summary>
    Private Sub ClientConfig()
        Dim dr As DialogResult
        Dim c As New NetConfig
        dr = c.ShowDialog
        If dr = Windows.Forms.DialogResult.OK Then
            Dim errStr As String = ""
            Try
                If c.NetConfigChanged Then
                    'there were changes to the boss or HS options... reconnect to be safe
                    If NetUtil.Connected Then
                        'End session
                        NetUtil.End_Client_Connection()
                    End If
                    ' Blocks the UI thread for two seconds between ending and restarting the
                    ' session, so the form does not repaint during the wait.
                    System.Threading.Thread.Sleep(2000)

                    'Re-start session
                    errStr = NetUtil.Start_Client_Connection()
                End If
            Catch ex As Exception
                errStr = "StartClientConnection: " & ex.Message
            End Try
            ' Start_Client_Connection may return Nothing; turning that into an empty string keeps
            ' Trim from throwing. A blank result means the reconnect succeeded.
            If errStr Is Nothing Then
                errStr = ""
            End If
            If errStr.Trim <> "" Then
                MsgBox("Error reconnecting to BravoBex - please check your network connection. " & errStr, MsgBoxStyle.Critical)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the context menu from scratch with five commands, each handled in Util. The new
    ''' menu is assigned before the shutdown check, so during shutdown the form is left with an
    ''' empty menu.
    ''' </summary>
    Public Sub PrepareScreen()
        Dim mi As MenuItem
        Try
            ContextMenu = New ContextMenu
            If Util.ShuttingDown Then Exit Sub
            ' File menu
            mi = New MenuItem
            mi.Enabled = True
            mi.Text = "Exit"
            AddHandler mi.Click, AddressOf Util.MHandler_Exit
            ContextMenu.MenuItems.Add(mi)

            mi = New MenuItem
            mi.Enabled = True
            mi.Text = "Open..."
            AddHandler mi.Click, AddressOf Util.MHandler_ShowOpen
            ContextMenu.MenuItems.Add(mi)

            mi = New MenuItem
            mi.Enabled = True
            mi.Text = "Root Path..."
            AddHandler mi.Click, AddressOf Util.MHandler_ChangeRootPath
            ContextMenu.MenuItems.Add(mi)

            mi = New MenuItem
            mi.Enabled = True
            mi.Text = "Client Options..."
            AddHandler mi.Click, AddressOf Util.MHandler_ClientConfig
            ContextMenu.MenuItems.Add(mi)

            mi = New MenuItem
            mi.Enabled = True
            mi.Text = "Client Position..."
            AddHandler mi.Click, AddressOf Util.MHandler_ClientPosition
            ContextMenu.MenuItems.Add(mi)
        Catch ex As Exception

        End Try

        ' Removing the handler before adding it keeps exactly one GlobalScreenMouseUp handler
        ' attached, even when PrepareScreen runs more than once. RemoveHandler does nothing for a
        ' handler that is not attached.
        Try
            RemoveHandler Me.MouseUp, AddressOf Util.GlobalScreenMouseUp
        Catch ex As Exception

        End Try

        Try
            AddHandler Me.MouseUp, AddressOf Util.GlobalScreenMouseUp
        Catch ex As Exception

        End Try

    End Sub

    Public ScreenData As ScreenData
    Public HSControls As New System.Collections.ArrayList
    Private WithEvents DownTimer As System.Windows.Forms.Timer
    Private LeftDown As Date
    Private WithEvents MessageTimer As New System.Windows.Forms.Timer

    ''' <summary>
    ''' Baseline position for the linked move in ScreenFormReal_LocationChanged; offsets are
    ''' measured from these values, not from the previous location.
    ''' </summary>
    Public InitialLeft, InitialTop As Integer  
    Friend messageForm As FrmMessage4
    ''' <summary>
    ''' Compared with ImageLayout values in BuildBackground, NeedToDrawOnBackground and OnPaint;
    ''' this field, rather than the base form's layout property, decides how the wallpaper is drawn.
    ''' </summary>
    Public BackgroundImageLayout As Integer
    Public SF As ScreenForm = Nothing
    Private MyMenu As ContextMenu

    Private MessageLabel As System.Windows.Forms.Label


    ''' <summary>
    ''' Skipping the base erase leaves all background painting to OnPaint, which covers the area
    ''' with the composite, the wallpaper or BackColor.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        'don't call the base
    End Sub

    ''' <summary>
    ''' Runs only when NeedToDrawOnBackground says a composite is needed; otherwise any earlier
    ''' composite stays in use.
    ''' </summary>
    Public Sub BuildBackground(ByVal scc As System.Collections.ArrayList)


        If (NeedToDrawOnBackground(scc) = False) Then Return

        Dim g As Graphics
        Dim bm As Image
        ' The wallpaper itself, not an earlier composite (which the getter would return).
        bm = MyBase.BackgroundImage
        Try
            ' A zero client width or height makes the Bitmap constructor throw. The previous
            ' composite, if any, is then kept; else it is disposed once replaced.
            Dim oldComposite As Image = RealBackgroundImage
            RealBackgroundImage = New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height)
            If oldComposite IsNot Nothing Then oldComposite.Dispose()
        Catch ex As Exception

        End Try

        Try
            ' If no composite could be created, FromImage throws here and the whole drawing step
            ' is abandoned through the catch below.
            g = Graphics.FromImage(RealBackgroundImage)
            g.Clear(Me.BackColor)
            Dim xCenter As Integer
            Dim yCenter As Integer
            If bm Is Nothing = False Then
                If BackgroundImageLayout = ImageLayout.Center Then
                    ' The Double result is rounded into the Integer, so banker's rounding applies:
                    ' a width of 801 with a 600-pixel image gives 100.5, which rounds to 100.
                    xCenter = (Me.Width - bm.Width) / 2
                    yCenter = (Me.Height - bm.Height) / 2
                    g.DrawImage(bm, xCenter, yCenter)
                ElseIf BackgroundImageLayout = ImageLayout.Stretch Then
                    g.DrawImage(bm, Me.ClientRectangle, New Rectangle(0, 0, bm.Width, bm.Height), GraphicsUnit.Pixel)
                Else
                    ' Other layouts copy the wallpaper's top-left region at 1:1, cropped to the
                    ' form's outer size.
                    g.DrawImage(bm, New Rectangle(0, 0, Me.Width, Me.Height), New Rectangle(0, 0, Me.Width, Me.Height), GraphicsUnit.Pixel)
                End If

            End If

            If scc Is Nothing = False Then
                If scc.Count > 0 Then
                    ' Flagged image widgets are painted in list order, so a later widget overlaps
                    ' an earlier one where they meet.
                    For Each b As HSButton In scc
                        If Not b Is Nothing AndAlso b.Data.WidgetType = widget_types.HS_Image AndAlso b.Data.wp_Image._DrawOnBackground Then
                            Dim ip As WidgetProp_Image
                            Dim img As System.Drawing.Image


                            ip = b.Data.wp_Image
                            ' A widget with no image file becomes a solid block of its BackColor,
                            ' stored as an ARGB integer, at the widget's own width and height.
                            If ip.ImageFile = "" Then
                                img = New Bitmap(ip.Width, ip.Height)
                                Dim G2 As Graphics = Graphics.FromImage(img)
                                G2.Clear(Color.FromArgb(ip.BackColor))
                                G2.Dispose()

                            Else
                                ' img is passed to PreBuildImage and tested for Nothing
                                ' afterwards, so a widget whose image yields nothing is skipped.
                                NetUtil.PreBuildImage(Util.GF(ip.ImageFile), ip.Left, ip.Top, ip.Width, ip.Height, Me, ip.ImageFormatSelected, ip.BackColor, img)
                            End If


                            ip = Nothing
                            If (img Is Nothing = False) Then
                                ' Drawn at natural size at the widget's Left and Top, in the
                                ' composite's client coordinates.
                                g.DrawImage(img, b.Data.wp_Image.Left, b.Data.wp_Image.Top)
                            End If

                        End If
                    Next

                End If
            End If

            g.Dispose()

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Returns True when at least one flagged image widget exists or the wallpaper is stretched. A
    ''' centered or other layout with no flagged widget is painted straight from the wallpaper by
    ''' OnPaint.
    ''' </summary>
    Private Function NeedToDrawOnBackground(ByVal scc As System.Collections.ArrayList) As Boolean

        Dim b As HSButton

        If scc Is Nothing = False Then
            If scc.Count > 0 Then
                For Each b In scc
                    If Not b Is Nothing AndAlso b.Data.WidgetType = widget_types.HS_Image AndAlso b.Data.wp_Image._DrawOnBackground Then
                        Return True
                    End If
                Next
            End If
        End If

        If Me.BackgroundImageLayout = ImageLayout.Stretch Then 'wallpaper
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' The composite built by BuildBackground. It is Nothing until the first successful build; once
    ''' set, OnPaint and the BackgroundImage getter use it in preference to the wallpaper.
    ''' </summary>
    Dim RealBackgroundImage As Image = Nothing

    ''' <summary>
    ''' The getter returns the composite whenever one exists. The setter changes only the base
    ''' wallpaper and leaves an existing composite in place, which OnPaint keeps drawing.
    ''' </summary>
    Public Overrides Property BackgroundImage As System.Drawing.Image
        Get
            If RealBackgroundImage Is Nothing Then Return MyBase.BackgroundImage
            Return RealBackgroundImage
        End Get
        Set(value As System.Drawing.Image)
            MyBase.BackgroundImage = value
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        If Util.ShuttingDown Then Exit Sub
        Dim G As Graphics = e.Graphics
        If Me.RealBackgroundImage Is Nothing = False Then
            ' Copying the clip rectangle at 1:1 redraws only the invalidated area. The composite
            ' is sized to the client area, so it lines up with client coordinates.
            G.DrawImage(Me.RealBackgroundImage, e.ClipRectangle, e.ClipRectangle, GraphicsUnit.Pixel)
        Else
            Try
                If Me.BackgroundImage Is Nothing = False Then
                    ' A wallpaper narrower or shorter than the form would leave uncovered margins,
                    ' so those are filled with BackColor first.
                    If Me.BackgroundImage.Width < Me.Width Or Me.BackgroundImage.Height < Me.Height Then
                        G.Clear(Me.BackColor)
                    End If


                    Dim xCenter As Integer
                    Dim yCenter As Integer
                    If BackgroundImageLayout = ImageLayout.Center Then
                        xCenter = (Me.Width - Me.BackgroundImage.Width) / 2
                        yCenter = (Me.Height - Me.BackgroundImage.Height) / 2
                        G.DrawImage(Me.BackgroundImage, xCenter, yCenter)
                    ElseIf BackgroundImageLayout = ImageLayout.Stretch Then
                        G.DrawImage(Me.BackgroundImage, Me.ClientRectangle, New Rectangle(0, 0, Me.BackgroundImage.Width, Me.BackgroundImage.Height), GraphicsUnit.Pixel)
                    Else
                        G.DrawImage(Me.BackgroundImage, e.ClipRectangle, e.ClipRectangle, GraphicsUnit.Pixel)
                    End If
                Else
                    G.Clear(Me.BackColor)
                End If
            Catch ex As Exception
                Util.Log("CFQuaveRel_Exception.log", "Exception OP-2: " & ex.Message)
            End Try
        End If
        ' Calling the base after drawing raises the Paint event, so any handlers draw on top of
        ' the background.
        MyBase.OnPaint(e)
    End Sub

    ''' <summary>
    ''' Runs on every activation. The status label is looked up by name, so repeated activations
    ''' reuse it instead of adding another.
    ''' </summary>
    Private Sub ScreenFormReal_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If HSControls Is Nothing = False Then
            If HSControls.Count > 0 Then
                Try
                    Dim btn As HSButton
                    For Each btn In HSControls
                        If btn.Drawn = False Then
                            btn.Draw(1, 1, 1, 1, False)
                        End If
                    Next
                Catch ex As Exception

                End Try

            End If

            Dim c As System.Windows.Forms.Control
            Dim fExists As Boolean = False
            For Each c In Controls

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
                'Add our message label
                Dim mlabel As New System.Windows.Forms.Label
                mlabel.Name = "status_text_message"
                mlabel.BackColor = Color.Yellow
                mlabel.ForeColor = Color.Navy
                mlabel.Font = New Font("Arial", 10, FontStyle.Bold)
                ' For an 800x600 client area the label is 796 wide with its top at 580, leaving a
                ' 4-pixel gap below its 16-pixel height.
                mlabel.Width = ClientSize.Width - 4
                mlabel.Height = 16
                mlabel.Top = ClientSize.Height - 20
                mlabel.Visible = False
                Me.Controls.Add(mlabel)
                MessageLabel = mlabel
            End If
            ' Repeated on every activation so the label stays above any controls added since the
            ' last one.
            SetZOrder()

        End If
    End Sub
    Public Sub SetZOrder()
        Try
            ' Child index 0 is the front of the z-order. Before a label exists MessageLabel is
            ' Nothing, and the resulting error is swallowed.
            Me.Controls.SetChildIndex(MessageLabel, 0)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Turning the timer off before setting the interval restarts the countdown, so a new message
    ''' gets its full duration even if an older one is still showing. An interval below one
    ''' millisecond throws and is caught; the timer then stays off and the label stays visible.
    ''' </summary>
    Public Sub DrawMessage(ByVal msg As String, ByVal Duration As TimeSpan)
        Try
            MessageLabel.Visible = True
            MessageLabel.Text = msg
            MessageTimer.Enabled = False
            MessageTimer.Interval = Duration.TotalMilliseconds
            MessageTimer.Enabled = True
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Acts as a one-shot: the first tick hides the label and stops the timer.
    ''' </summary>
    Private Sub MessageTimer_Tick(sender As Object, e As System.EventArgs) Handles MessageTimer.Tick
        MessageLabel.Visible = False
        MessageTimer.Enabled = False
    End Sub

    Private Sub ScreenForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub ScreenForm_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        ' When a composite exists, the getter returns it, so that is the image disposed; the
        ' assignment that follows clears only the base wallpaper reference.
        If Me.BackgroundImage Is Nothing = False Then
            Try
                Me.BackgroundImage.Dispose()
                Me.BackgroundImage = Nothing
            Catch ex As Exception

            End Try
        End If

    End Sub

    Delegate Sub Show_Delegate()


    Public Sub DisplayScreenContextMenu()
    End Sub


    Private Sub ScreenForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Only closes started by the user are handled here. Other close reasons, and a screen shown
        ' as a dialog closing through its DialogResult, proceed normally.
        If e.CloseReason = CloseReason.UserClosing And Not Me.Modal Then
            If Util.ShuttingDown Then Exit Sub
            ' Closing the main screen exits the application.
            If Me.ScreenData.IsMain Then
                Try
                    Util.MHandler_Exit(sender, e)
                Catch ex As Exception

                End Try
            Else
                ' Hidden before the scan so this screen does not count as a visible form.
                Me.Visible = False
                Dim other As ScreenForm
                Dim stillVisible As Boolean = False
                ' The lock keeps the shared collection from changing during the enumeration; an
                ' error on any single entry is swallowed and the scan continues.
                SyncLock Util.screenLockObj
                    For Each other In Util.ScreenCollection
                        Try
                            If other.ActiveForm.Visible Then
                                stillVisible = True
                                Exit For
                            End If
                        Catch ex As Exception

                        End Try
                    Next
                End SyncLock
                If Not stillVisible Then
                    'none others were visible
                    Try
                        Util.MHandler_Exit(sender, e)
                    Catch ex As Exception

                    End Try
                Else
                    ' Cancelling keeps the form object alive while it stays hidden, so it can be
                    ' shown again later.
                    e.Cancel = True
                End If
            End If

        End If
    End Sub

    Private Sub ScreenFormReal_Click(sender As Object, e As System.EventArgs) Handles MyBase.Click
        ' Records the time of the latest click on the form surface in shared state.
        Util.LastPress = Now
    End Sub

    ''' <summary>
    ''' Moves each other screen by this screen's offset from its initial position. For example, if
    ''' this screen started at top 100 and is now at 130, a screen whose InitialTop is 50 is moved
    ''' to 80.
    ''' </summary>
    Private Sub ScreenFormReal_LocationChanged(sender As Object, e As System.EventArgs) Handles MyBase.LocationChanged

        Dim newtop, newleft, diffy, diffx As Integer
        newtop = Me.Top
        newleft = Me.Left
        Dim other As ScreenFormReal
        diffy = Me.Top - InitialTop
        diffx = Me.Left - InitialLeft
        For Each other In Util.ScreenCollectionReal
            ' Screens are matched by title, so any screen whose title equals this one's, including
            ' this screen itself, is left where it is.
            If other.ScreenData.ScreenTitle <> Me.ScreenData.ScreenTitle Then
                other.Top = other.InitialTop + diffy
                other.Left = other.InitialLeft + diffx
            End If
        Next

    End Sub
End Class
