' Shows a color on a large button (butColor) with a small toggle button (butTrans) in front of it,
' and raises ColorChanged when the chosen color or transparency changes. The Color and Transparent
' setters call each other: setting an opaque color while transparent ends transparency, and
' setting Color.Transparent turns it on. _Color holds the opaque color behind the transparent
' state. Clicking butColor opens a ColorDialog seeded with the current color and fifteen custom
' colors, which are kept as two parallel 15-entry arrays (OLE integers and Color values)
' synchronized by ColorsI2C and ColorsC2I.
Imports System.Windows.Forms
Imports System.Drawing

Public Class HSColor

    Public Event ColorChanged(ByVal NewColor As Color)
    Dim _TransOK As Boolean = True
    Dim _Color As Color
    Dim _Trans As Boolean = False

    Public Property AllowTransparency() As Boolean
        Get
            Return _TransOK
        End Get
        Set(ByVal value As Boolean)
            _TransOK = value
            If _TransOK = False Then
                Me.butTrans.Visible = False
                Me.butTrans.Enabled = False
            Else
                Me.butTrans.Enabled = True
                Me.butTrans.Visible = True
                Me.butTrans.BringToFront()
                System.Windows.Forms.Application.DoEvents()
            End If
            ' Turning transparency off while transparent first restores _Color (which raises
            ' ColorChanged) and then sets Navy, which raises it again if _Color was not Navy.
            If _TransOK = False And _Trans Then
                Transparent = False
                Color = Color.Navy
            End If
        End Set
    End Property

    Public Property Color() As Color
        Get
            If _Trans = True Then
                Return Color.Transparent
            Else
                Return _Color
            End If
        End Get

        Set(ByVal NewColor As Color)
            ' Color equality also compares known-color identity, so FromArgb(0,255,255,255) would
            ' not equal Color.Transparent below; matching ARGB normalizes it first.
            If NewColor.ToArgb = Color.Transparent.ToArgb Then
                NewColor = Color.Transparent
            End If
            ' A transparent request is dropped entirely, with no repaint or event, when
            ' transparency is disallowed.
            If NewColor = Color.Transparent And _TransOK = False Then
                Exit Property
            End If
            butColor.BackColor = NewColor

            butTrans.BackColor = getOpposite(NewColor)
            butTrans.FlatAppearance.BorderColor = TextColor(NewColor)
            butTrans.BringToFront()
            butColor.Text = ColorString(NewColor)
            butColor.ForeColor = TextColor(NewColor)
            System.Windows.Forms.Application.DoEvents()
            ' ColorChanged fires only when the value differs from _Color. While transparent,
            ' _Color keeps the last opaque color so it can be restored later; an opaque color set
            ' meanwhile takes its place below and is told when transparency ends.
            If _Color <> NewColor Then
                If _Trans = False Then
                    _Color = NewColor
                    RaiseEvent ColorChanged(_Color)
                ElseIf NewColor = Color.Transparent Then
                    RaiseEvent ColorChanged(Color.Transparent)
                End If
            End If
            ' If Color.Transparent was assigned while opaque, the block above already stored it in
            ' _Color, and the Transparent setter's re-entry into this setter then finds the values
            ' equal and raises nothing more.
            If _Trans = True And NewColor <> Color.Transparent Then
                _Color = NewColor
                Transparent = False
            ElseIf _Trans = False And NewColor = Color.Transparent Then
                Transparent = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' Half the channel sum decides the text color: Navy (0,0,128) gives 64, so White; Yellow
    ''' (255,255,0) gives 255, so White; White gives CInt(382.5)=382, so Black.
    ''' </summary>
    Private Function TextColor(ByVal cIn As Color) As Color
        Dim ci As Integer = cIn.R
        ci += cIn.G
        ci += cIn.B
        ci = CInt(ci / 2)
        If ci < 301 Then Return Color.White
        Return Color.Black
    End Function

    Public Property Transparent() As Boolean
        Get
            Return _Trans
        End Get
        Set(ByVal value As Boolean)
            ' Captured before _Trans changes so that the event below fires only on a real
            ' transparent-to-opaque transition.
            Dim WasTrans As Boolean = _Trans
            _Trans = value
            If value = True Then
                If _TransOK Then
                    Color = Color.Transparent
                    butColor.Enabled = False
                End If
            Else
                butColor.Enabled = True
                butColor.Visible = True
                ' _Color is Transparent when transparency began through the Color setter, so Navy
                ' is used as the opaque color to return to.
                If _Color = Color.Transparent Then _Color = Color.Navy
                Color = _Color
                ' The restored color equals _Color, so the setter raised nothing: leaving
                ' transparency is told here.
                If WasTrans Then RaiseEvent ColorChanged(_Color)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the text for butColor with three leading spaces: a known-color name such as "
    ''' Navy", or for other colors the RGB values, e.g. FromArgb(255,10,20,30) becomes "   10,20,30"
    ''' with alpha dropped.
    ''' </summary>
    Private Function ColorString(ByVal c As Drawing.Color) As String
        Dim s As String = ""
        Dim s2 As String = ""
        Dim sColor As String
        sColor = GetKnownColor(c)
        If sColor = "" Then
            s = "   " & c.ToString
        Else
            s = "   " & sColor
        End If
        If s.Contains("[A=") Then
            'Okay, you insisted, so here's ARGB format
            Try
                Dim inner As String = s.Trim
                Dim i As Integer = InStr(inner, "[")
                inner = Mid(inner, i + 1)
                i = InStr(inner, "]")
                inner = Microsoft.VisualBasic.Left(inner, i - 1)
                inner = Replace(inner, " ", "")
                Dim sSplit() As String = Split(inner, ",")
                s2 = "   "
                For i = 0 To UBound(sSplit)
                    Dim sSplit2() As String = Split(sSplit(i), "=")
                    If sSplit2(0).Trim.ToUpper <> "A" Then
                        ' s2 holds only padding until the first value is added, so no comma
                        ' precedes it.
                        If s2.Trim <> "" Then s2 &= ","
                        s2 &= sSplit2(1).Trim
                    End If
                Next
                s = s2
            Catch ex As Exception
                Return s
            End Try
        Else
            ' Handles ToString results without ARGB fields, e.g. "Color [Empty]" becomes "
            ' Empty".
            s = Replace(s, "Color ", "")
            s = Replace(s, "[", "")
            s = Replace(s, "]", "")
        End If
        Return s
    End Function
    Private Function GetKnownColor(ByVal c As Drawing.Color) As String

        ' Linear scan in enum order; the first KnownColor with the same ARGB wins, and the enum
        ' includes system colors whose values follow the current theme.
        For Each kc As KnownColor In System.[Enum].GetValues(GetType(KnownColor))
            If Color.FromKnownColor(kc).ToArgb = c.ToArgb Then
                Return kc.ToString
            End If
        Next
        Return ""
    End Function

    Private Sub butTrans_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles butTrans.Click
        Transparent = Not _Trans
    End Sub

    ''' <summary>
    ''' Shifts each RGB channel by 128 and keeps alpha, e.g. Navy (0,0,128) becomes (128,128,0),
    ''' giving butTrans a contrasting background.
    ''' </summary>
    Private Function getOpposite(ByVal colorIN As Color) As Color
        Dim A As Byte = colorIN.A
        Dim R As Byte = colorIN.R
        Dim G As Byte = colorIN.G
        Dim B As Byte = colorIN.B
        Try
            R = getOppositeInteger(R)
            G = getOppositeInteger(G)
            B = getOppositeInteger(B)
            Return Color.FromArgb(A, R, G, B)
        Catch ex As Exception
            Return colorIN
        End Try

    End Function


    Private Function getOppositeInteger(ByVal value As Byte) As Byte
        Try
            ' The branch keeps the result within 0 to 255, so the Byte arithmetic never overflows.
            If value >= 128 Then
                value = value - 128
            Else
                value = value + 128
            End If
            Return value
        Catch ex As Exception
            Return value
        End Try
    End Function

    ''' <summary>
    ''' Enforces a minimum size of 84 by 26 and makes butTrans a square whose side is the smaller of
    ''' width/6 and height*14/26, never below 14; at 120 by 52 that gives 20 by 20.
    ''' </summary>
    Private Sub ResizeMe(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If Me.Width < 84 Then
            Me.Width = 84
        End If

        If Me.Height < 26 Then
            Me.Height = 26
        End If
        butColor.Width = Me.Width
        butColor.Height = Me.Height
        Dim x As Integer = CInt(Me.Width / 6)
        If x < 14 Then x = 14
        Dim y As Integer = CInt(Me.Height / (26 / 14))
        If y < 14 Then y = 14
        If y < x Then x = y
        If x < y Then y = x
        Me.butTrans.Width = x
        Me.butTrans.Height = y
    End Sub

    ''' <summary>
    ''' OLE copy of the fifteen custom colors; _CustomColorsC holds the same entries as Color
    ''' values.
    ''' </summary>
    Dim _CustomColorsI(14) As Integer
    ''' <summary>
    ''' Get/Set the color list, using OLE Integer values
    ''' </summary>
    ''' <value>15 member array of Integers; default has 15 members</value>
    ''' <returns>15 member array of Integers</returns>
    ''' <remarks>Internal array is always 15 members</remarks>
    Public Property CustomColors_OLEInteger() As Integer()
        Get
            Return _CustomColorsI
        End Get
        Set(ByVal value As Integer())
            ' Pads or truncates the incoming array to exactly fifteen entries before it is stored.
            ReDim Preserve value(14)
            _CustomColorsI = value
            ColorsI2C()
        End Set
    End Property
    ''' <summary>
    ''' An exception stops conversion at that entry, so later Color entries keep their previous
    ''' values.
    ''' </summary>
    Private Sub ColorsI2C()
        Try
            For c As Integer = 0 To 14
                _CustomColorsC(c) = ColorTranslator.FromOle(_CustomColorsI(c))
            Next
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

    Dim _CustomColorsC(14) As Color
    ''' <summary>
    ''' Get/Set the color list, using System.Drawing.Color values
    ''' </summary>
    ''' <value>15 member array of Color(); default has 15 members</value>
    ''' <returns>15 member array of Color()</returns>
    ''' <remarks>Internal array is always 15 members</remarks>
    Public Property CustomColors_Color() As Color()
        Get
            ' Returns the stored array itself, so edits made through it do not reach the OLE array
            ' until this setter runs.
            Return _CustomColorsC
        End Get
        Set(ByVal value As Color())
            ReDim Preserve value(14)
            _CustomColorsC = value
            ColorsC2I()
        End Set
    End Property
    Private Sub ColorsC2I()
        Try
            For c As Integer = 0 To 14
                _CustomColorsI(c) = ColorTranslator.ToOle(_CustomColorsC(c))
            Next
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

    Private Sub butColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butColor.Click
        Dim dlg As New ColorDialog
        dlg.Color = _Color
        ' Sixteen slots: slot 0 carries the current color, slots 1 to 15 the stored custom colors;
        ' on OK only slots 1 to 15 are read back.
        Dim CustomColors(15) As Integer
        CustomColors(0) = ColorTranslator.ToOle(_Color)
        For c As Integer = 1 To 15
            CustomColors(c) = _CustomColorsI(c - 1)
        Next
        dlg.CustomColors = CustomColors
        If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            For c As Integer = 1 To 15
                _CustomColorsI(c - 1) = dlg.CustomColors(c)
            Next
            ColorsI2C()
            ' Assigned through the property so the buttons repaint and ColorChanged fires; when
            ' transparent, an opaque pick also ends transparency.
            Color = dlg.Color
        End If
    End Sub

End Class
