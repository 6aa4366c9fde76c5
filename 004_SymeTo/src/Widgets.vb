' Declares the enumerations shared by the widget and screen code and defines HSTrackBar, an
' owner-drawn track bar that turns touch or mouse drags into a clamped integer value. While the
' pointer is captured, the mouse handlers map the touch position through the track geometry into
' SetNewValue and raise ValueChanged with a TrackEventArgs. Calls from code through Value or
' SetValueNoEvent are dropped during a drag so they cannot fight the finger. Every paint is built
' in a cached off-screen bitmap and then copied to the screen in one step. The bitmap holds the
' background image, or a plain color with tick marks, then a pointer image or a filled bar.
' UpLimit and DnLimit reserve pixels at the two ends of the track, and InvertMinMax mirrors the
' public Value as Maximum minus the stored value.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.io
Imports OpenNETCF.Drawing.Imaging
Imports OpenNETCF.Drawing
Imports OpenNETCF.Windows.Forms
Imports Microsoft.WindowsCE.Forms

#Region "Enumerations"

''' <summary>
''' Members take implicit values from zero in order, so None is 0 and Center is 10.
''' </summary>
Public Enum AnimateStyles
    None
    Fade
    SlideRight
    SlideLeft
    SlideUp
    SlideDown
    RollRight
    RollLeft
    RollUp
    RollDown
    Center
End Enum

''' <summary>
''' Undefined through HS_ListBox take 0 to 8 in order, while HS_Frame (10) and WidgetGroup (100) are
''' explicit, so HS_Frame sorts below WidgetGroup even though it is listed after it.
''' </summary>
<Serializable()> _
 Public Enum widget_types
    Undefined
    HS_Button
    HS_Label
    HS_Image
    HS_TrackBar
    HS_Progress
    HS_TextBox
    HS_DropList
    HS_ListBox
    WidgetGroup = 100
    HS_Frame = 10
End Enum

Public Enum CAPIControlType
    Status = 1
    Values = 2
    Button = 3
    IRButton = 4
End Enum

''' <summary>
''' Undefined is 0, so a field of this type that was never assigned reads as Undefined.
''' </summary>
<Serializable()> _
Public Enum background_modes
    Undefined = 0
    BACK_COLOR = 1
    BACK_IMAGE = 2
End Enum

<Serializable()> _
Public Enum ImageFormatTypes
    Normal = 0
    Stretched
End Enum


''' <summary>
''' Numbering starts at 1, so the default value 0 of an unassigned field has no named member here.
''' </summary>
<Serializable()> _
Public Enum HSTMenuLocation
    UpperLeft = 1
    LowerLeft
    UpperRight
    LowerRight
End Enum

<Serializable()> _
Public Enum OrientationStyles
    Landscape = 1
    Portrait
End Enum

<Serializable()> _
Public Enum StatusType
    Status_Text = 1
    Status_Image = 2
    Value = 3
End Enum

''' <summary>
''' The explicit values are not contiguous, so casting an arbitrary integer to this type can give an
''' unnamed value.
''' </summary>
<Serializable()> _
Public Enum StatusValues
    [On] = 2
    Off = 3
    [Dim] = 4
    Unknown = 17
End Enum

<Serializable()> _
Public Enum StatusModes
    MatchStatus = 0
    MatchValue = 1
End Enum

<Serializable()> _
Public Enum MySerialObjectType
    ScreenData = 1
    HSWidgetData = 2
    AppData = 3
End Enum

<Serializable()> _
Public Enum ZOrder
    Front = 0
    Back = 1
End Enum

#End Region

''' <summary>
''' Owner-drawn track bar whose stored value m_Value follows the pointer position; the public Value
''' is mirrored when InvertMinMax is set.
''' </summary>
Public Class HSTrackBar

    ' events
    Public Event ValueChanged(ByVal sender As Object, ByVal e As EventArgs)

    ' properties
    Protected m_BackgroundImage As Image
    ''' <summary>
    ''' The default range is 0 to 100, and the setters below keep m_Value inside it.
    ''' </summary>
    Protected m_Maximum As Integer = 100
    Protected m_Minimum As Integer = 0
    Protected m_Orientation As Orientation = Orientation.Horizontal
    Protected m_PointerImage As Image
    Protected m_Precision As Integer = 0
    Protected m_SmallChange As Integer = 1
    ''' <summary>
    ''' Ticks are drawn only when this is positive and smaller than the range; it also caps the
    ''' thickness of the plain bar.
    ''' </summary>
    Protected m_TickFrequency As Integer = 1
    Protected m_TickStyle As TickStyle = TickStyle.Both
    Protected m_Value As Integer = 0
    Protected m_AutoSize As Boolean = False
    ''' <summary>
    ''' True from MouseDown to MouseUp; while set, the Value setter and SetValueNoEvent return
    ''' without changing anything.
    ''' </summary>
    Public MouseInUse As Boolean

    ' mouse state
    Protected PointerRect As Rectangle
    Protected PointerTextRect As Rectangle
    Protected PointerValue As Integer
    Protected MouseDownValue As Integer

    Protected _InvertMinMax As Boolean
    ''' <summary>
    ''' Pixels kept free at the start and end of the track, so the pointer travels over size minus
    ''' pointer size minus both limits.
    ''' </summary>
    Protected _UpLimit As Integer
    Protected _DnLimit As Integer
    ''' <summary>
    ''' When set, the pointer is drawn through this image's Draw method, while m_PointerImage must
    ''' still be set because it supplies the pointer size.
    ''' </summary>
    Public _PointerIImage As IImage

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    ' mouse handlers
    Protected Sub MouseDownHandler(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseDown
        ' Capture keeps move events coming when the finger leaves the control, and calling the
        ' move handler makes a plain tap jump straight to the tapped position.
        Me.Capture = True
        Me.MouseInUse = True
        MouseDownValue = Value ' save down value
        MouseMoveHandler(sender, e)
    End Sub

    Protected Sub MouseMoveHandler(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseMove
        ' update value to match mouse location
        If Me.MouseInUse Then
            Dim newValue As Integer
            Dim trackHeight As Integer
            Dim trackWidth As Integer

            Try
                ' update value
                If m_Orientation = Orientation.Horizontal Then
                    Dim xPos As Integer = e.X
                    If Not m_PointerImage Is Nothing Then
                        ' Example: width 200, pointer 20, limits 10 and 10 give trackWidth 160 and
                        ' xPos = e.X - 20, so e.X 100 gives 80 / 160 * 100 = 50 with range 0 to
                        ' 100.
                        trackWidth = Me.Width - (m_PointerImage.Width + (_UpLimit + _DnLimit))
                        xPos = xPos - (m_PointerImage.Width + UpLimit)
                        xPos += m_PointerImage.Width / 2
                    Else
                        ' Without a pointer image the whole width maps onto the range; a width of
                        ' zero makes the conversion overflow, and the empty Catch drops that move.
                        trackWidth = Me.Width
                    End If
                    newValue = xPos / trackWidth * (m_Maximum - m_Minimum)
                Else
                    Dim yPos As Integer = e.Y
                    If Not m_PointerImage Is Nothing Then
                        trackHeight = Me.Height - (m_PointerImage.Height + (_UpLimit + _DnLimit))
                        yPos = yPos - (m_PointerImage.Height + UpLimit)
                        yPos += m_PointerImage.Height / 2
                    Else
                        trackHeight = Me.Height
                    End If
                    ' Y grows downward, so the value is taken from Maximum: height 100 with no
                    ' pointer and e.Y 25 gives 100 - 25 = 75, with the top meaning Maximum.
                    newValue = m_Maximum - yPos / trackHeight * (m_Maximum - m_Minimum)
                End If

                ' SetNewValue mirrors again when InvertMinMax is set, so the two mirrorings cancel
                ' and m_Value stays the position under the finger.
                If _InvertMinMax Then
                    SetNewValue(m_Maximum - newValue)
                Else
                    SetNewValue(newValue)
                End If

                ' The event fires during a drag only when the stored value moves, and MouseIsDown
                ' is true.
                If m_Value <> LastValue Then
                    LastValue = m_Value
                    RaiseEvent ValueChanged(Me, New TrackEventArgs(Me.MouseInUse))
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Starts at -1, so the first move of a non-negative value raises ValueChanged even if the
    ''' value is unchanged.
    ''' </summary>
    Dim LastValue As Integer = -1

    Protected Sub MouseUpHandler(ByVal sender As Object, ByVal e As MouseEventArgs) Handles MyBase.MouseUp
        ' Always raises ValueChanged, with MouseIsDown false, even when the value did not change,
        ' so listeners get one final notice when the drag ends.
        Me.MouseInUse = False
        Me.Capture = False
        RaiseEvent ValueChanged(Me, New TrackEventArgs(Me.MouseInUse))
    End Sub

    ' paint handlers
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        ' do nothing to ignore background changes
    End Sub

    ''' <summary>
    ''' Off-screen frame buffer kept between paints and rebuilt only when the control size changes.
    ''' </summary>
    Private offbmp As Bitmap
    ''' <summary>
    ''' Scratch bitmaps for composing an IImage pointer in horizontal (bmp) and vertical (bmp2)
    ''' mode.
    ''' </summary>
    Private bmp As Bitmap
    Private bmp2 As Bitmap


    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        '************************************************************************
        ' draw background elements into off screen buffer
        '************************************************************************
        ' create off screen bitmap and graphics control
        If Me.Width = 0 Then Me.Width = 1
        ' A Bitmap needs positive dimensions, so a zero width or height resizes the control itself
        ' to 1.
        If Me.Height = 0 Then Me.Height = 1
        If offbmp Is Nothing Then offbmp = New Bitmap(Me.Width, Me.Height)
        ' The old buffer is disposed before a new one of the current size replaces it.
        If ((offbmp.Width <> Me.Width) Or (offbmp.Height <> Me.Height)) Then offbmp.Dispose() : offbmp = New Bitmap(Me.Width, Me.Height)
        Dim g As Graphics = Graphics.FromImage(offbmp)

        '********************************************************
        ' draw background if it exists
        If Not m_BackgroundImage Is Nothing Then
            ' The background image is stretched over the whole control, and ticks are drawn only
            ' on the plain color background.
            Try
                g.DrawImage(m_BackgroundImage, New Rectangle(0, 0, Me.Width, Me.Height), New Rectangle(0, 0, m_BackgroundImage.Width, m_BackgroundImage.Height), GraphicsUnit.Pixel)
            Catch ex As Exception
            End Try
        Else
            ' no background image
            If BackColor = Color.Transparent Then
                ' make background background color
                g.Clear(Color.Gray)
            Else
                ' make background background color
                g.Clear(BackColor)
            End If

            ' Example: range 0 to 100 with frequency 10 gives marks 0, 10, ... 110, because the
            ' loop bound is one step past Maximum, and marks beyond the range fall outside the
            ' bitmap.
            If (m_TickFrequency > 0) And (m_TickFrequency < (m_Maximum - m_Minimum)) Then
                ' we are not drawing ticks for smallchanges and pagechanges
                ' so the frequency must be less than the range
                Dim mark As Single
                Dim tickpen As New Pen(Me.ForeColor)
                For mark = m_Minimum To m_Maximum + m_TickFrequency Step m_TickFrequency
                    Try
                        ' Horizontal marks sit at (mark - Minimum) / range * (Width - 1); for
                        ' example, Width 101 puts mark 50 at x 50, with top ticks over the upper
                        ' quarter and bottom ticks over the lower quarter.
                        If m_Orientation = Orientation.Horizontal Then
                            ' draw ticks horizontally
                            If (TickStyle = Windows.Forms.TickStyle.TopLeft) Or (TickStyle = Windows.Forms.TickStyle.Both) Then
                                ' draw TopLeft ticks 
                                g.DrawLine(tickpen, CInt((mark - m_Minimum) / (m_Maximum - m_Minimum) * (Me.Width - 1)), CInt(Me.Height * 0.25), CInt((mark - m_Minimum) / (m_Maximum - m_Minimum) * (Me.Width - 1)), 0)
                            End If
                            If (TickStyle = TickStyle.BottomRight) Or (TickStyle = TickStyle.Both) Then
                                ' draw BottomRight ticks
                                g.DrawLine(tickpen, CInt((mark - m_Minimum) / (m_Maximum - m_Minimum) * (Me.Width - 1)), CInt(Me.Height * 0.75), CInt((mark - m_Minimum) / (m_Maximum - m_Minimum) * (Me.Width - 1)), Me.Height)
                            End If

                        Else
                            ' draw ticks vertically
                            If (TickStyle = Windows.Forms.TickStyle.TopLeft) Or (TickStyle = Windows.Forms.TickStyle.Both) Then
                                ' draw TopLeft ticks
                                g.DrawLine(tickpen, CInt(Me.Width * 0.25), CInt((m_Maximum - mark) / (m_Maximum - m_Minimum) * (Me.Height - 1)), 0, CInt((m_Maximum - mark) / (m_Maximum - m_Minimum) * (Me.Height - 1)))
                            End If
                            ' Vertical marks use (Maximum - mark), so Maximum is at the top; left
                            ' ticks span x 0 to a quarter of the width and right ticks span three
                            ' quarters to the full width.
                            If (TickStyle = TickStyle.BottomRight) Or (TickStyle = TickStyle.Both) Then
                                ' draw BottomRight ticks
                                g.DrawLine(tickpen, CInt(Me.Width * 0.75), CInt((m_Maximum - mark) / (m_Maximum - m_Minimum) * (Me.Height - 1)), Me.Width, CInt((m_Maximum - mark) / (m_Maximum - m_Minimum) * (Me.Height - 1)))
                            End If

                        End If
                    Catch ex As Exception
                    End Try
                Next
                tickpen.Dispose()
            End If
        End If

        '********************************************************
        ' draw pointer if it exists
        If Not m_PointerImage Is Nothing Then
            If m_Orientation = Orientation.Horizontal Then
                Dim x As Integer
                Dim y As Integer
                Try
                    ' HORIZONTAL SCROLL BAR PROCESSING
                    ' get x offset to pointer image and draw it.
                    x = Me.Width - m_PointerImage.Width
                    x = x - (_UpLimit + _DnLimit)
                    ' A Maximum of zero puts the pointer at the track start instead of dividing by
                    ' zero.
                    If m_Maximum = 0 Then
                        x = 0
                    Else
                        ' With width 200, pointer 20, limits 10, travel is 160, so value 50 of 100
                        ' gives x 80 + 10 = 90, and the pointer's center at 100 matches the press
                        ' in the move example.
                        x = x * (m_Value / m_Maximum)
                    End If

                    x = x + UpLimit
                    ' Int floors half the pointer height, which centers the pointer across the
                    ' bar.
                    y = Me.Height / 2 - Int(m_PointerImage.Height / 2)

                Catch ex As Exception
                End Try
                Try
                    ' For an IImage pointer, the patch of background image under the pointer is
                    ' copied into bmp first, so the IImage is drawn over the real background
                    ' before bmp is copied into the frame.
                    If _PointerIImage Is Nothing Then
                        g.DrawImage(m_PointerImage, x, y)
                    Else
                        If bmp Is Nothing Then bmp = New Bitmap(m_PointerImage.Width, m_PointerImage.Height)
                        If ((bmp.Width <> m_PointerImage.Width) Or (bmp.Height <> m_PointerImage.Height)) Then bmp.Dispose() : bmp = New Bitmap(m_PointerImage.Width, m_PointerImage.Height)
                        Dim gbmp As Graphics = Graphics.FromImage(bmp)
                        Dim iback As Image = Nothing
                        iback = m_BackgroundImage
                        If Not iback Is Nothing Then
                            Dim bmprect As Rectangle = New Rectangle(x, y, m_PointerImage.Width, m_PointerImage.Height)
                            gbmp.DrawImage(iback, New Rectangle(0, 0, m_PointerImage.Width, m_PointerImage.Height), bmprect, GraphicsUnit.Pixel)
                        End If
                        ' IImage.Draw needs a native device context, which must be released before
                        ' gbmp is disposed.
                        Dim hDC As IntPtr = gbmp.GetHdc()
                        Dim rect As OpenNETCF.Drawing.Imaging.RECT = RECT.FromXYWH(0, 0, m_PointerImage.Width, m_PointerImage.Height)
                        _PointerIImage.Draw(hDC, rect, Nothing)
                        gbmp.ReleaseHdc(hDC)
                        gbmp.Dispose()
                        g.DrawImage(bmp, x, y)
                    End If
                Catch ex As Exception
                End Try
            Else
                ' VERTICAL SCROLL BAR PROCESSING
                ' get y offset to pointer image and draw it.
                Dim x As Integer
                Dim y As Integer
                Try
                    y = Me.Height - m_PointerImage.Height
                    y = y - (_UpLimit + _DnLimit)
                    x = Me.Width / 2 - Int(m_PointerImage.Width / 2)
                    If m_Maximum = 0 Then
                        y = 0
                    Else
                        ' Inverted so Maximum is at the top: height 200, pointer 20, limits 10 and
                        ' value 25 of 100 give 160 * 0.75 + 10 = 130, with center 140, the same
                        ' touch that yields 25 in the move handler.
                        y = y * (1 - (m_Value / m_Maximum))
                    End If
                    y = y + _UpLimit

                Catch ex As Exception
                End Try

                Try
                    If _PointerIImage Is Nothing Then
                        g.DrawImage(m_PointerImage, x, y)
                    Else
                        ' Same composition as the horizontal branch, using its own scratch bitmap.
                        If bmp2 Is Nothing Then bmp2 = New Bitmap(m_PointerImage.Width, m_PointerImage.Height)
                        If ((bmp2.Width <> m_PointerImage.Width) Or (bmp2.Height <> m_PointerImage.Height)) Then bmp2.Dispose() : bmp2 = New Bitmap(m_PointerImage.Width, m_PointerImage.Height)
                        Dim gbmp As Graphics = Graphics.FromImage(bmp2)
                        Dim iback As Image = Nothing
                        iback = m_BackgroundImage
                        If Not iback Is Nothing Then
                            Dim bmprect As Rectangle = New Rectangle(x, y, m_PointerImage.Width, m_PointerImage.Height)
                            gbmp.DrawImage(iback, New Rectangle(0, 0, m_PointerImage.Width, m_PointerImage.Height), bmprect, GraphicsUnit.Pixel)
                        End If
                        Dim hDC As IntPtr = gbmp.GetHdc()
                        Dim rect As OpenNETCF.Drawing.Imaging.RECT = RECT.FromXYWH(0, 0, m_PointerImage.Width, m_PointerImage.Height)
                        _PointerIImage.Draw(hDC, rect, Nothing)
                        gbmp.ReleaseHdc(hDC)
                        gbmp.Dispose()
                        g.DrawImage(bmp2, x, y)
                    End If

                Catch ex As Exception
                End Try

            End If
        Else
            ' No pointer image
            Try
                ' Thickness is min(SmallChange * 3, TickFrequency); the defaults 1 and 1 give 1
                ' pixel, SmallChange 2 with frequency 10 gives 6, and frequency 0 gives an
                ' invisible bar.
                Dim barThickness As Integer = Math.Min(m_SmallChange * 3, m_TickFrequency)
                Dim barbrush As New SolidBrush(ForeColor)
                If m_Orientation = Orientation.Horizontal Then
                    ' The bar is centered on (Width - 1) / range * (Value - Minimum) and covers
                    ' the middle half of the height; the vertical branch measures from Maximum so
                    ' high values sit at the top.
                    g.FillRectangle(barbrush, CInt(((Me.Width - 1) / (m_Maximum - m_Minimum) * (m_Value - m_Minimum)) - Int(barThickness / 2)), CInt(Me.Height / 4), barThickness, CInt(Me.Height / 2))
                Else
                    g.FillRectangle(barbrush, CInt(Me.Width / 4), CInt(((Me.Height - 1) / (m_Maximum - m_Minimum) * (m_Maximum - m_Value)) - Int(barThickness / 2)), CInt(Me.Width / 2), barThickness)
                End If
                barbrush.Dispose()
            Catch ex As Exception
            End Try
        End If
        Try
            ' The finished frame is copied in one step, and the whole buffer is drawn regardless
            ' of the clip rectangle, which the repaint calls below leave empty.
            e.Graphics.DrawImage(offbmp, 0, 0)
        Catch ex As Exception
        End Try


        Try
            ' Only the Graphics is disposed; offbmp is kept for the next paint.
            g.Dispose()
        Catch ex As Exception
        End Try
    End Sub


    '*******************************************************************************************
    ' properties
    '*******************************************************************************************

    Public Property UpLimit() As Integer
        Get
            Return _UpLimit
        End Get
        Set(ByVal Value As Integer)
            ' None of these layout setters repaint; a change shows on the next paint or the next
            ' value change.
            _UpLimit = Value
        End Set
    End Property

    Public Property DnLimit() As Integer
        Get
            Return _DnLimit
        End Get
        Set(ByVal Value As Integer)
            _DnLimit = Value
        End Set
    End Property

    Public Property InvertMinMax() As Boolean
        Get
            Return _InvertMinMax
        End Get
        Set(ByVal Value As Boolean)
            ' Toggling does not change m_Value, so the pointer stays put and the reported Value
            ' flips to Maximum minus it.
            _InvertMinMax = Value
        End Set
    End Property

    ''' <summary>
    ''' Shadows the base property: it always reads False and ignores assignments.
    ''' </summary>
    Public Shadows Property AutoSize() As Boolean
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

    Public Overrides Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal Value As Color)
            MyBase.BackColor = Value
        End Set
    End Property

    Public Property BackgroundImage() As Image
        Get
            Return m_BackgroundImage
        End Get
        Set(ByVal Value As Image)
            m_BackgroundImage = Value
        End Set
    End Property

    Public Overrides Property Font() As Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal Value As Font)
            MyBase.Font = Value

        End Set
    End Property

    Public Overrides Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal Value As Color)
            MyBase.ForeColor = Value
        End Set
    End Property

    Public Property PointerImage() As Image
        Get
            Return m_PointerImage
        End Get
        Set(ByVal Value As Image)

            ' Setting Nothing switches painting to the plain bar and makes mouse mapping use the
            ' full control size.
            m_PointerImage = Value

        End Set
    End Property

    Public Property Maximum() As Integer
        Get
            Return m_Maximum
        End Get
        Set(ByVal Value As Integer)
            m_Maximum = Value
            ' A value above the new Maximum is brought down to it; Minimum is left alone.
            If m_Value > m_Maximum Then m_Value = m_Maximum
        End Set
    End Property

    Public Property Minimum() As Integer
        Get
            Return m_Minimum
        End Get
        Set(ByVal Value As Integer)
            ' Clamping against Maximum comes first, so a Minimum above Maximum leaves the value at
            ' the new Minimum: with Maximum 100, setting Minimum 150 moves the value to 150.
            m_Minimum = Value
            If m_Value > m_Maximum Then m_Value = m_Maximum
            If m_Value < m_Minimum Then m_Value = m_Minimum
        End Set
    End Property

    ''' <summary>
    ''' Minimum is set before Maximum, so from 0 to 100 with value 50, SetRange(-50, -10) first
    ''' keeps 50, then Maximum pulls the value down to -10; neither step repaints.
    ''' </summary>
    Public Sub SetRange(ByVal minValue As Integer, ByVal maxValue As Integer)
        Me.Minimum = minValue
        Me.Maximum = maxValue
    End Sub

    Public Property Orientation() As Orientation
        Get
            Return m_Orientation
        End Get
        Set(ByVal Value As Orientation)
            m_Orientation = Value
        End Set
    End Property

    Public Property Precision() As Integer
        Get
            Return m_Precision
        End Get
        Set(ByVal Value As Integer)
            ' Math.Abs throws an OverflowException for Integer.MinValue, and the setter does not
            ' catch it.
            m_Precision = Math.Abs(Value)
        End Set
    End Property

    Public Property SmallChange() As Integer
        Get
            Return m_SmallChange
        End Get
        Set(ByVal Value As Integer)
            m_SmallChange = Value
        End Set
    End Property

    Public Property TickFrequency() As Integer
        Get
            Return m_TickFrequency
        End Get
        Set(ByVal Value As Integer)
            ' Stored as a magnitude; zero turns tick drawing off and gives a zero-thickness bar.
            m_TickFrequency = Math.Abs(Value)
        End Set
    End Property

    Public Property TickStyle() As TickStyle
        Get
            Return m_TickStyle
        End Get
        Set(ByVal Value As TickStyle)
            m_TickStyle = Value
        End Set
    End Property


    ''' <summary>
    ''' Works like the Value setter: it is ignored during a drag, mirrored, clamped and repainted
    ''' only on change, and neither path raises ValueChanged, which only the mouse handlers raise.
    ''' </summary>
    Public Sub SetValueNoEvent(ByVal NewValue As Integer)
        Try
            If MouseInUse Then Exit Sub
            If _InvertMinMax Then
                ' Mirroring comes before clamping: with Maximum 100, NewValue 30 is stored as 70
                ' and Value reads back 30.
                NewValue = m_Maximum - NewValue
            End If

            ' enforce min/max limits
            If NewValue > m_Maximum Then
                NewValue = m_Maximum
            ElseIf NewValue < m_Minimum Then
                NewValue = m_Minimum
            End If

            ' apply new value
            If NewValue <> m_Value Then
                m_Value = NewValue

                ' Repaints at once by calling OnPaint on a fresh Graphics instead of invalidating,
                ' so the new position shows even while the UI thread stays busy.
                Using cg As Graphics = Me.CreateGraphics
                    Me.OnPaint(New PaintEventArgs(cg, New Rectangle))
                End Using
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Property Value() As Integer
        Get
            If _InvertMinMax Then
                Return m_Maximum - m_Value
            Else
                Return m_Value
            End If
        End Get
        Set(ByVal Value As Integer)
            Try
                ' A value set during a drag is dropped silently, so the finger position wins.
                If MouseInUse Then Exit Property
                SetNewValue(Value)
            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Shared by the Value setter and the move handler; it clamps in stored form and repaints only
    ''' when m_Value really changes.
    ''' </summary>
    Private Sub SetNewValue(ByVal NewValue As Integer)
        ' set value, making sure it falls within Min/Max
        Try
            If _InvertMinMax Then
                NewValue = m_Maximum - NewValue
            End If

            ' enforce min/max limits
            If NewValue > m_Maximum Then
                NewValue = m_Maximum
            ElseIf NewValue < m_Minimum Then
                NewValue = m_Minimum
            End If

            ' apply new value
            If NewValue <> m_Value Then
                m_Value = NewValue

                Using cg As Graphics = Me.CreateGraphics
                    Me.OnPaint(New PaintEventArgs(cg, New Rectangle))
                End Using
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sent as the e of ValueChanged; listeners cast it to read whether the drag is still in
    ''' progress.
    ''' </summary>
    Public Class TrackEventArgs
        Inherits EventArgs
        Public MouseIsDown As Boolean

        Public Sub New(ByVal MouseDown As Boolean)
            Me.MouseIsDown = MouseDown
        End Sub

    End Class

End Class

''' <summary>
''' Exposes painting and background painting as callable members, so other code can drive an
''' implementer's drawing with its own PaintEventArgs.
''' </summary>
Public Interface IPaintControl
    Sub InvokePaint(ByVal e As PaintEventArgs)
    Sub InvokePaintBackground(ByVal e As PaintEventArgs)
End Interface
