''' <summary>
''' Exercises the HSColor picker through its Color, Transparent, AllowTransparency and custom-colour
''' properties, its ColorChanged event and its two inner buttons, butColor and butTrans. Each test
''' builds a fresh control, so no state carries over. What is assigned and what is read back or
''' raised often differ: the control swaps colours, pads lists and grows its size.
''' </summary>
Public Class HSColorTests
    <Fact>
    Public Sub Color_TakesArgb16777215AsTransparent_UnlessNotAllowed()
        Dim h As New HSColor.HSColor, seen As Color
        ' The handler records what the control reports, which is not the value assigned on the
        ' next line.
        AddHandler h.ColorChanged, Sub(c) seen = c
        h.Color = Color.FromArgb(16777215)
        Assert.Equal(Color.Transparent, seen)
        Assert.True(h.Transparent)
        ' With transparency forbidden, the same value is refused and the earlier Red is kept.
        Dim n As New HSColor.HSColor With {.AllowTransparency = False, .Color = Color.Red}
        n.Color = Color.FromArgb(16777215)
        Assert.Equal(Color.Red, n.Color)
        Assert.False(n.Transparent)
    End Sub

    <Fact>
    Public Sub ButtonText_IsKnownNameElseRGB_WithReadableTextColour()
        ' Red has a known name, so the caption shows the name after three spaces, in white text;
        ' 201,202,203 has no name, so the caption shows its components, in black text.
        Dim h As New HSColor.HSColor With {.Color = Color.FromArgb(255, 0, 0)}
        Assert.Equal("   Red", h.butColor.Text)
        Assert.Equal(Color.White, h.butColor.ForeColor)
        h.Color = Color.FromArgb(201, 202, 203)
        Assert.Equal("   201,202,203", h.butColor.Text)
        Assert.Equal(Color.Black, h.butColor.ForeColor)
    End Sub

    <Fact>
    Public Sub CornerButton_TogglesTransparent()
        Dim h As New HSColor.HSColor With {.Color = Color.Red}, seen As Color
        AddHandler h.ColorChanged, Sub(c) seen = c
        h.butTrans.PerformClick()
        Assert.Equal(Color.Transparent, h.Color)
        Assert.False(h.butColor.Enabled)
        ' The second click brings back the colour held before the first click and raises
        ' ColorChanged with it.
        h.butTrans.PerformClick()
        Assert.Equal(Color.Red, h.Color)
        Assert.Equal(Color.Red, seen)
        Assert.True(h.butColor.Enabled)
        h.Transparent = True
        h.Color = Color.Blue
        Assert.Equal(Color.Blue, h.Color)
        Assert.Equal(Color.Blue, seen)
    End Sub

    <Fact>
    Public Sub AllowTransparencyOff_FallsBackToNavy()
        Dim h As New HSColor.HSColor With {.Color = Color.Transparent}
        h.AllowTransparency = False
        Assert.Equal(Color.Navy, h.Color)
        Assert.False(h.Transparent)
        Assert.False(h.butTrans.Visible)
        Dim t As New HSColor.HSColor With {.Color = Color.Red}
        t.butTrans.PerformClick()
        t.AllowTransparency = False
        Assert.Equal(Color.Navy, t.Color)
        Assert.True(t.butColor.Enabled)
    End Sub

    <Fact>
    Public Sub CustomColors_Always15_AndConvertedIntoEachOther()
        ' The list is padded or cut to 15 entries. The OLE integer 255 reads back as Red, and Blue
        ' converts to &HFF0000, so red sits in the low byte and blue in the high one.
        Dim h As New HSColor.HSColor With {.CustomColors_OLEInteger = {255}}
        Assert.Equal(15, h.CustomColors_OLEInteger.Length)
        Assert.Equal(Color.Red.ToArgb, h.CustomColors_Color(0).ToArgb)
        h.CustomColors_Color = Enumerable.Repeat(Color.Blue, 20).ToArray
        Assert.Equal(15, h.CustomColors_Color.Length)
        Assert.Equal(&HFF0000, h.CustomColors_OLEInteger(14))
    End Sub

    <Fact>
    Public Sub Resize_KeepsMinimumSize_AndSquareCornerButton()
        ' 50x10 is below the minimum, so the control grows to 84x26. The corner button stays
        ' square at the control's height minus 12: 14 at height 26, 20 at height 52.
        Dim h As New HSColor.HSColor With {.Size = New Size(50, 10)}
        Assert.Equal(New Size(84, 26), h.Size)
        Assert.Equal(New Size(14, 14), h.butTrans.Size)
        h.Size = New Size(120, 52)
        Assert.Equal(New Size(120, 52), h.butColor.Size)
        Assert.Equal(New Size(20, 20), h.butTrans.Size)
    End Sub
End Class
