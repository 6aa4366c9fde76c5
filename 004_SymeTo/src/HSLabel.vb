' A Windows Forms control that draws a label or button face into a cached off-screen bitmap and
' copies it to the screen in one step. When BackColor is transparent, it fakes transparency by
' copying the matching area of its parent's or grandparent's background image or colour. It then
' draws an optional image, the text and a frame. When AutoMarquee is on and the scaled text is
' wider than the control, OnPaint starts a timer, and each tick shifts ScrollOffset left and
' repaints. OnPaint must run first, since it creates the timer and sets txtsizemarquee, which the
' tick uses to wrap.
Imports System.Drawing.Text

Partial Public Class HSLabel
    Inherits System.Windows.Forms.Control
    ''' <summary>
    ''' Only read in OnPaint; even when True, scrolling starts only once the measured text is wider
    ''' than the control.
    ''' </summary>
    Public AutoMarquee As Boolean = False
    ''' <summary>
    ''' Timer interval in milliseconds, read when the timer starts and reapplied after every tick,
    ''' so a change takes effect on the next tick.
    ''' </summary>
    Public AutoMarqueeSpeed As Integer = 20
    ''' <summary>
    ''' Pixels subtracted from ScrollOffset per tick; with the defaults (1 pixel every 20 ms) that
    ''' is nominally 50 pixels per second.
    ''' </summary>
    Public AutoMarqueeIncrement As Integer = 1
    ''' <summary>
    ''' X position of the scrolling text; it is zero or negative and goes back to 0 once its
    ''' magnitude reaches txtsizemarquee.Width.
    ''' </summary>
    Private ScrollOffset As Integer
    ''' <summary>
    ''' Measured on every paint with the scaled font; it drives both the right-alignment fallback
    ''' and the decision to scroll.
    ''' </summary>
    Private txtsize As SizeF
    ''' <summary>
    ''' Width of Text &amp; "..." is one full scroll cycle; it is only updated while the marquee is
    ''' active.
    ''' </summary>
    Private txtsizemarquee As SizeF
    ''' <summary>
    ''' Only FixedSingle draws anything; every other value adds no frame.
    ''' </summary>
    Public BorderStyle As BorderStyle
    Private backgroundImg As Image = Nothing
    ''' <summary>
    ''' Stretched fills the whole control; any other value centres the image at its natural size,
    ''' cropping it when it is larger.
    ''' </summary>
    Public ImageFormatSelected As ImageFormatTypes

    ''' <summary>
    ''' Stored as an Integer and matched against ContentAlignment values; anything unmatched is
    ''' drawn centred.
    ''' </summary>
    Public TextAlign As Integer = ContentAlignment.MiddleCenter

    Enum HSLabelType
        Type_Button
        Type_Label
    End Enum
    ''' <summary>
    ''' Type_Button adds a one-pixel ForeColor frame; Type_Label does not.
    ''' </summary>
    Dim LabelType As HSLabelType = HSLabelType.Type_Button

    ''' <summary>
    ''' The Transparent default selects the parent-background path in OnPaint, compared by ARGB
    ''' value.
    ''' </summary>
    Private mvarBackColor As Color = Color.Transparent

    ''' <summary>
    ''' Created lazily by OnPaint the first time the text needs to scroll.
    ''' </summary>
    Dim WithEvents ScrollTimer As Timer

    Event ImageChanged(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Each release sits in its own Try because any of these fields may still be Nothing, for
    ''' example a bitmap whose paint path never ran; the resulting exception is swallowed.
    ''' </summary>
    Private Sub HSLabel_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Try
            backgroundImg = Nothing
            If ScrollTimer IsNot Nothing Then
                Try
                    ScrollTimer.Enabled = False
                    ScrollTimer.Dispose()
                Catch exc As Exception

                End Try
                Try
                    ScrollTimer = Nothing
                Catch exc As Exception

                End Try
            End If
            Try
                offBitmap.Dispose()
            Catch ex As Exception
            End Try

            Try
                offBitmap2.Dispose()
            Catch ex As Exception
            End Try

            Try
                offbmp.Dispose()
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try
    End Sub

    Public Property ControlType() As HSLabelType
        Get
            Return LabelType
        End Get
        Set(ByVal value As HSLabelType)
            LabelType = value
        End Set
    End Property

    ''' <summary>
    ''' The setter raises ImageChanged but does not repaint the control itself.
    ''' </summary>
    Public Property BackgroundImage() As Image
        Get
            Return backgroundImg
        End Get
        Set(ByVal Value As Image)
            backgroundImg = Value
            RaiseEvent ImageChanged(Me, New EventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The value is kept only in mvarBackColor and never passed to the base class; OnPaint reads
    ''' this field directly.
    ''' </summary>
    Public Overrides Property BackColor() As Color
        Get
            Return mvarBackColor
        End Get
        Set(ByVal value As Color)
            mvarBackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Back buffer the size of the control, reused across paints.
    ''' </summary>
    Private offbmp As Bitmap
    ''' <summary>
    ''' Stretched copy of the grandparent form's image, the size of the grandparent.
    ''' </summary>
    Private offBitmap As Bitmap
    ''' <summary>
    ''' Stretched copy of the parent's image, the size of the parent.
    ''' </summary>
    Private offBitmap2 As Bitmap

    ''' <summary>
    ''' Left empty so nothing is erased before OnPaint, which covers the whole control with offbmp.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        'NONE
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim mustStretch As Boolean = False
        ' The buffer is recreated whenever the control's size changes, for example when it grows
        ' from 100x30 to 120x30.
        If offbmp Is Nothing Then offbmp = New Bitmap(Me.Width, Me.Height)
        If Not offbmp.Width = Me.Width Or Not offbmp.Height = Me.Height Then
            offbmp.Dispose()
            offbmp = New Bitmap(Me.Width, Me.Height)
        End If
        Dim g As Graphics = Graphics.FromImage(offbmp)
        Dim bckImg As Image = backgroundImg
        ' Any failure in this background stage, such as Parent being Nothing or the cast of
        ' Parent.Parent failing, is swallowed, and the buffer keeps what the previous paint left
        ' in it.
        Try
            If mvarBackColor.ToArgb = Color.Transparent.ToArgb Then
                If bckImg Is Nothing Then
                    Dim myForm As ScreenFormReal = Nothing
                    Dim myPanel As HSPanel = Nothing
                    Dim parentimg As Image = Nothing

                    ' Only these two parent types can supply an image; for any other parent,
                    ' parentimg stays Nothing.
                    If TypeOf Parent Is ScreenFormReal Then
                        myForm = Parent
                        parentimg = myForm.BackgroundImage
                    ElseIf TypeOf Parent Is HSPanel Then
                        myPanel = Parent
                        ' If the panel stretches its image, the label must stretch it the same way
                        ' so the copied pixels line up.
                        If myPanel.BackgroundImageLayout = ImageFormatTypes.Stretched Then mustStretch = True
                        parentimg = myPanel.BackgroundImage
                    End If

                    If parentimg Is Nothing Then
                        If Parent.BackColor = Color.Transparent Then
                            If TypeOf Parent Is HSPanel Then
                                ' A transparent HSPanel without an image defers to its own parent,
                                ' which is assumed to be a ScreenFormReal.
                                Dim myForm2 As ScreenFormReal = Parent.Parent
                                If Not myForm2.BackgroundImage Is Nothing Then
                                    parentimg = myForm2.BackgroundImage
                                    ' Adds the panel's offset to get the label's position in form
                                    ' coordinates; a label at (10,5) in a panel at (200,100)
                                    ' samples from (210,105).
                                    Dim imgrect As New Rectangle(Me.Left + Parent.Left, Me.Top + Parent.Top, Me.Width, Me.Height)
                                    If mustStretch Then
                                        If offBitmap Is Nothing Then offBitmap = New Bitmap(Parent.Parent.Width, Parent.Parent.Height)
                                        If Not offBitmap.Width = Parent.Parent.Width Or Not offBitmap.Height = Parent.Parent.Height Then
                                            offBitmap.Dispose()
                                            offBitmap = New Bitmap(Parent.Parent.Width, Parent.Parent.Height)
                                        End If
                                        Dim grb As Graphics = Graphics.FromImage(offBitmap)
                                        ' Stretches the whole image over the form's client area,
                                        ' so pixel coordinates match control positions before the
                                        ' label's rectangle is cut out.
                                        grb.DrawImage(parentimg, Parent.Parent.ClientRectangle, New Rectangle(0, 0, parentimg.Width, parentimg.Height), GraphicsUnit.Pixel)
                                        g.DrawImage(offBitmap, Me.ClientRectangle, imgrect, GraphicsUnit.Pixel)
                                        grb.Dispose()
                                    Else
                                        ' Without stretching, imgrect indexes the image's own
                                        ' pixels, as if it were drawn at natural size from the
                                        ' top-left corner.
                                        g.DrawImage(parentimg, Me.ClientRectangle, imgrect, GraphicsUnit.Pixel)
                                    End If
                                Else
                                    g.Clear(Parent.Parent.BackColor)
                                End If
                            Else
                                ' A transparent parent that is not an HSPanel falls back to plain
                                ' gray.
                                g.Clear(Color.Gray)
                            End If
                        Else
                            g.Clear(Parent.BackColor)
                        End If
                    Else
                        ' The label's bounds are already in the parent's coordinates, so no offset
                        ' is needed here.
                        Dim imgrect As New Rectangle(Me.Left, Me.Top, Me.Width, Me.Height)
                        If mustStretch Then
                            If offBitmap2 Is Nothing Then offBitmap2 = New Bitmap(Parent.Width, Parent.Height)
                            If Not offBitmap2.Width = Parent.Width Or Not offBitmap2.Height = Parent.Height Then
                                offBitmap2.Dispose()
                                offBitmap2 = New Bitmap(Parent.Width, Parent.Height)
                            End If
                            Dim grb2 As Graphics = Graphics.FromImage(offBitmap2)
                            grb2.DrawImage(parentimg, Parent.ClientRectangle, New Rectangle(0, 0, parentimg.Width, parentimg.Height), GraphicsUnit.Pixel)
                            g.DrawImage(offBitmap2, Me.ClientRectangle, imgrect, GraphicsUnit.Pixel)
                            grb2.Dispose()
                        Else
                            g.DrawImage(parentimg, Me.ClientRectangle, imgrect, GraphicsUnit.Pixel)
                        End If
                    End If
                Else
                    ' With its own image set, the label fills with the parent's colour, not the
                    ' parent's image, before drawing its image over it.
                    g.Clear(Parent.BackColor)
                End If
            Else
                ' Both branches fill with the same colour; the image is drawn in the next stage.
                If bckImg Is Nothing Then
                    g.Clear(mvarBackColor)
                Else
                    g.Clear(mvarBackColor)
                End If
            End If
        Catch ex As Exception
        End Try
        Try
            If Not bckImg Is Nothing Then
                Dim destRect As Rectangle
                If ImageFormatSelected = ImageFormatTypes.Stretched Then
                    destRect = New Rectangle(0, 0, Me.Width, Me.Height)
                Else
                    ' The / operator gives a Double that is rounded to even on conversion; width
                    ' 100 and image 41 give 29.5, which becomes 30. An image wider than the
                    ' control gives a negative value and is cropped equally on both sides.
                    Dim x As Integer = ((Me.Width - bckImg.Width) / 2)
                    Dim y As Integer = ((Me.Height - bckImg.Height) / 2)
                    destRect = New Rectangle(x, y, bckImg.Width, bckImg.Height)
                End If
                g.DrawImage(bckImg, destRect, New Rectangle(0, 0, bckImg.Width, bckImg.Height), GraphicsUnit.Pixel)
            End If
        Catch ex As Exception
            Util.Log("QuaveRel_Exception.log", "HSLabel OnPaint-2 Exception (" & Erl().ToString & ") Message:" & ex.Message & " Stack:" & ex.StackTrace)
        End Try
        Try
            If Text.Length > 0 Then
                Try
                    Dim fontstring As New StringFormat
                    ' The font is scaled by Util.AppData.FontScaling on every paint and disposed
                    ' after drawing, together with the brush and the StringFormat.
                    Dim scaledFont As New Font(Font.Name, Font.Size * Util.AppData.FontScaling, Font.Style)
                    fontstring.FormatFlags = StringFormatFlags.NoClip
                    txtsize = g.MeasureString(Text, scaledFont)
                    Select Case TextAlign
                        Case ContentAlignment.MiddleCenter
                            fontstring.Alignment = StringAlignment.Center
                            fontstring.LineAlignment = StringAlignment.Center
                        Case ContentAlignment.MiddleLeft
                            fontstring.Alignment = StringAlignment.Near
                            fontstring.LineAlignment = StringAlignment.Center
                        Case ContentAlignment.MiddleRight
                            fontstring.Alignment = StringAlignment.Far
                            fontstring.LineAlignment = StringAlignment.Center
                            ' Text wider than the control would lose its start under Far
                            ' alignment, so it is switched to Near, which keeps the beginning at
                            ' the left edge.
                            If txtsize.Width > Width Then
                                fontstring.Alignment = StringAlignment.Near
                            End If
                        Case ContentAlignment.TopCenter
                            fontstring.Alignment = StringAlignment.Center
                            fontstring.LineAlignment = StringAlignment.Near
                        Case ContentAlignment.TopLeft
                            fontstring.Alignment = StringAlignment.Near
                            fontstring.LineAlignment = StringAlignment.Near
                        Case ContentAlignment.TopRight
                            fontstring.Alignment = StringAlignment.Far
                            fontstring.LineAlignment = StringAlignment.Near
                            If txtsize.Width > Width Then
                                fontstring.Alignment = StringAlignment.Near
                            End If
                        Case ContentAlignment.BottomCenter
                            fontstring.Alignment = StringAlignment.Center
                            fontstring.LineAlignment = StringAlignment.Far
                        Case ContentAlignment.BottomLeft
                            fontstring.Alignment = StringAlignment.Near
                            fontstring.LineAlignment = StringAlignment.Far
                        Case ContentAlignment.BottomRight
                            fontstring.Alignment = StringAlignment.Far
                            fontstring.LineAlignment = StringAlignment.Far
                            If txtsize.Width > Width Then
                                fontstring.Alignment = StringAlignment.Near
                            End If
                        Case Else
                            fontstring.Alignment = StringAlignment.Center
                            fontstring.LineAlignment = StringAlignment.Center
                    End Select
                    Dim scrolling As Boolean
                    If AutoMarquee = True Then
                        If txtsize.Width > Width Then
                            If ScrollTimer Is Nothing Then
                                ScrollTimer = New Timer()
                            End If
                            ' The timer is started only when disabled, so repaints during
                            ' scrolling keep the current offset; starting it resets the offset to
                            ' 0.
                            If ScrollTimer.Enabled = False Then
                                ScrollTimer.Interval = AutoMarqueeSpeed
                                ScrollTimer.Enabled = True
                                ScrollOffset = 0
                            End If
                            scrolling = True
                        Else
                            scrolling = False
                            ' The text now fits, so scrolling stops and the text returns to its
                            ' aligned position.
                            If ScrollTimer IsNot Nothing Then
                                ScrollTimer.Enabled = False
                                ScrollOffset = 0
                            End If
                        End If
                    Else
                        scrolling = False
                        ScrollOffset = 0
                    End If
                    Dim txtscroll As String = Text
                    ' The drawn string is Text, "..." and Text again, and one cycle is the width
                    ' of Text & "...". If "Hello..." is 55 wide, at offset -55 the second copy
                    ' sits at x=0, so wrapping back to 0 shows no jump.
                    If (AutoMarquee And txtsize.Width > Width) Then
                        txtscroll &= "..." & Text
                        txtsizemarquee = g.MeasureString(Text & "...", scaledFont)
                    End If
                    Dim txtbrush As New SolidBrush(ForeColor)
                    If scrolling Then
                        ' Scrolling ignores TextAlign; the text is centred vertically, so height
                        ' 30 and text height 14 give y=8.
                        g.DrawString(txtscroll, scaledFont, txtbrush, ScrollOffset, (Me.Height / 2) - (txtsize.Height / 2))
                    Else
                        g.DrawString(txtscroll, scaledFont, txtbrush, ClientRectangle, fontstring)
                    End If
                    txtbrush.Dispose() : scaledFont.Dispose() : fontstring.Dispose()
                    Try
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception
            Util.Log("QuaveRel_Exception.log", "HSLabel OnPaint-3 Exception (" & Erl().ToString & ") :" & ex.Message)
        End Try
        Try
            If LabelType = HSLabelType.Type_Button Then
                Try
                    Using p As New Pen(ForeColor)
                        ' The width and height are reduced by 1 because a one-pixel pen drawn at
                        ' the full width would fall just outside the client area.
                        g.DrawRectangle(p, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
                    End Using
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception
            Util.Log("QuaveRel_Exception.log", "HSLabel OnPaint-4 Exception (" & Erl().ToString & ") :" & ex.Message)
        End Try
        ' FixedSingle draws the same frame as Type_Button, so with both set it is drawn twice in
        ' the same place.
        Select Case BorderStyle
            Case Windows.Forms.BorderStyle.FixedSingle
                Using p As New Pen(ForeColor)
                    g.DrawRectangle(p, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
                End Using
            Case BorderStyle.Fixed3D
        End Select
        ' The finished buffer reaches the screen in one draw, which avoids visible partial
        ' painting.
        e.Graphics.DrawImage(offbmp, 0, 0)
        Try
            g.Dispose()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ScrollTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles ScrollTimer.Tick
        Try
            Try
                ' Ticks do nothing while the label or its parent is hidden or the application is
                ' starting up; an exception here, such as Parent being Nothing, also skips the
                ' tick.
                If Not Me.Visible Or Not Parent.Visible Or Util.StartingUp Then Exit Sub
            Catch ex As Exception
                Exit Sub
            End Try
            ScrollOffset -= AutoMarqueeIncrement
            ' Wraps after one full cycle of Text & "...", the width stored by OnPaint.
            If Math.Abs(ScrollOffset) >= txtsizemarquee.Width Then
                ScrollOffset = 0
            End If
            ' Paints at once through a Graphics of the control's own, with an empty clip
            ' rectangle, so each tick draws this frame without waiting for the message queue.
            Using tickGraphics As Graphics = CreateGraphics()
                Me.OnPaint(New System.Windows.Forms.PaintEventArgs(tickGraphics, New Rectangle))
            End Using
            ' Also queues a normal repaint, so each tick draws the control twice.
            Invalidate()
            ScrollTimer.Interval = AutoMarqueeSpeed
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' InitializeComponent is in the designer-generated part of this partial class.
    ''' </summary>
    Public Sub New()

        ' Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()
        ' Aggiungere il codice di inizializzazione dopo la chiamta a InitializeComponent

    End Sub


End Class
