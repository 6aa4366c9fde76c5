''' <summary>
''' Picture widget: draws Image centred over BackColor, blended by Alpha (255 opaque, 0 unseen).
''' ImageFile names the file the picture came from.
''' </summary>
Public Class HSImage
    Inherits System.Windows.Forms.Control

    Public ImageFile As String
    Private mvarImage As Image
    Private mvarAlpha As Integer = 255

    Public Sub New()
        SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
    End Sub

    ''' <summary>
    ''' Setting repaints, so a picture handed in ByRef (as PreBuildImage does) shows at once.
    ''' </summary>
    Public Property Image() As Image
        Get
            Return mvarImage
        End Get
        Set(ByVal value As Image)
            mvarImage = value
            Invalidate()
        End Set
    End Property

    Public Property Alpha() As Integer
        Get
            Return mvarAlpha
        End Get
        Set(ByVal value As Integer)
            mvarAlpha = Math.Max(0, Math.Min(255, value))
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If mvarImage Is Nothing Then Exit Sub
        Dim dest As New Rectangle((Width - mvarImage.Width) \ 2, (Height - mvarImage.Height) \ 2, mvarImage.Width, mvarImage.Height)
        If mvarAlpha = 255 Then
            e.Graphics.DrawImage(mvarImage, dest)
        Else
            Dim cm As New System.Drawing.Imaging.ColorMatrix
            cm.Matrix33 = mvarAlpha / 255.0F
            Using ia As New System.Drawing.Imaging.ImageAttributes
                ia.SetColorMatrix(cm)
                e.Graphics.DrawImage(mvarImage, dest, 0, 0, mvarImage.Width, mvarImage.Height, GraphicsUnit.Pixel, ia)
            End Using
        End If
    End Sub
End Class
