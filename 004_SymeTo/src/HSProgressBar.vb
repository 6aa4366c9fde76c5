''' <summary>
''' Bar widget: fills the share (Value - Minimum) / (Maximum - Minimum) with ForeColor over
''' BackColor, from the left when Horizontal, else from the bottom. The fields take effect at the
''' next paint (Select_ProgressBar refreshes after setting them).
''' </summary>
Public Class HSProgressBar
    Inherits System.Windows.Forms.Control

    Public Horizontal As Boolean = True
    Public BorderStyle As BorderStyle
    Public Minimum As Integer = 0
    Public Maximum As Integer = 100
    Public Value As Integer

    Public Sub New()
        SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim share As Double = 0
        If Maximum > Minimum Then share = Math.Max(0, Math.Min(1, (Value - Minimum) / (Maximum - Minimum)))
        Dim bar As Rectangle = ClientRectangle
        If Horizontal Then
            bar.Width = CInt(bar.Width * share)
        Else
            bar.Height = CInt(bar.Height * share)
            bar.Y = ClientSize.Height - bar.Height
        End If
        Using b As New SolidBrush(ForeColor)
            e.Graphics.FillRectangle(b, bar)
        End Using
        If BorderStyle = Windows.Forms.BorderStyle.FixedSingle Then e.Graphics.DrawRectangle(Pens.Black, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
    End Sub
End Class
