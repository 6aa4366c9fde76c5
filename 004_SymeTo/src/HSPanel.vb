Imports System.Drawing

''' <summary>
''' Panel that paints its own background, either a solid colour or the part of the parent's image
''' behind it so it looks transparent, then draws its own image and border.
''' </summary>
Public Class HSPanel
    ''' <summary>
    ''' Plain field, so changing it does not repaint; it takes effect on the next OnPaint.
    ''' </summary>
    Public BorderStyle As Windows.Forms.BorderStyle

    ''' <summary>
    ''' Raised on each set of ParentHasImage or BackgroundImage, even when the value is unchanged.
    ''' </summary>
    Public Event ImageChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    Dim bParentHasImage As Boolean = False
    Dim backgroundImg As Image = Nothing
    Private mvarBackColor As Color = Color.Transparent
    ''' <summary>
    ''' Set once the panel is disposed; the setters then ignore new values and raise no event.
    ''' </summary>
    Private GoingAway As Boolean = False
    Private _BackgroundImageLayout As ImageFormatTypes

    Public Property BackgroundImageLayout() As ImageFormatTypes
        Get
            Return _BackgroundImageLayout
        End Get
        Set(ByVal value As ImageFormatTypes)
            _BackgroundImageLayout = value
        End Set
    End Property


    Public Property ParentHasImage() As Boolean
        Get

            Return bParentHasImage
        End Get
        Set(ByVal value As Boolean)
            If GoingAway Then Return
            bParentHasImage = value
            RaiseEvent ImageChanged(Me, New System.EventArgs)
        End Set
    End Property
    Public Property BackgroundImage() As Image
        Get
            Return backgroundImg
        End Get
        Set(ByVal value As Image)
            If GoingAway Then Return
            backgroundImg = value
            RaiseEvent ImageChanged(Me, New System.EventArgs)
        End Set
    End Property

    Public Overrides Property BackColor() As Color
        Get
            Return mvarBackColor
        End Get
        Set(ByVal value As Color)
            If GoingAway Then Return
            mvarBackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Left empty so the base background is not painted; OnPaint does all background drawing.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    End Sub

    Private offbmp As Bitmap
    Private offBitmap As Bitmap
    Private image_drawn As Boolean
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim bmp As Image = backgroundImg
        Dim g As Graphics
        ' Keeps the panel at least 1x1 before rectangles are built from its size.
        If Me.Width = 0 Then Me.Width = 1
        If Me.Height = 0 Then Me.Height = 1
        g = e.Graphics

        Try
            If Not mvarBackColor.ToArgb = Color.Transparent.ToArgb Then
                ' With an own image nothing is cleared here, and the image is drawn over whatever
                ' remains.
                If bmp Is Nothing Then g.Clear(mvarBackColor)
            Else
                Dim bStrech As Boolean
                Dim myscr As ScreenFormReal = Nothing
                Dim myhsp As HSPanel = Nothing
                Dim parentimage As Image = Nothing

                If TypeOf Me.Parent Is ScreenFormReal Then
                    myscr = CType(Me.Parent, ScreenFormReal)
                    parentimage = myscr.BackgroundImage

                ElseIf TypeOf Me.Parent Is HSPanel Then
                    myhsp = CType(Me.Parent, HSPanel)
                    If myhsp.BackgroundImageLayout = ImageFormatTypes.Stretched Then bStrech = True

                    parentimage = myhsp.BackgroundImage
                End If
                If parentimage Is Nothing Then g.Clear(Me.Parent.BackColor)
                Dim crect As Rectangle

                ' Panel bounds in parent coordinates, used as the source region copied from the
                ' parent's image.
                crect = New Rectangle(Me.Left, Me.Top, Me.Width, Me.Height)

                ' Only a Stretched HSPanel parent sets this; its image is first scaled into a
                ' parent-sized bitmap so the slice matches what the parent shows.
                If bStrech Then
                    If offBitmap Is Nothing Then offBitmap = New Bitmap(Me.Parent.Width, Me.Parent.Height)
                    ' The cached bitmap is rebuilt only when the parent's size has changed.
                    If offBitmap.Width <> Me.Parent.Width Or offBitmap.Height <> Me.Parent.Height Then
                        offBitmap.Dispose()
                        offBitmap = New Bitmap(Me.Parent.Width, Me.Parent.Height)
                    End If
                    Using gc = Graphics.FromImage(offBitmap)
                        gc.DrawImage(parentimage, Me.Parent.ClientRectangle, New System.Drawing.Rectangle(0, 0, parentimage.Width, parentimage.Height), GraphicsUnit.Pixel)
                        g.DrawImage(offBitmap, Me.ClientRectangle, crect, GraphicsUnit.Pixel)
                    End Using
                Else
                    ' The slice is taken 1:1 from image pixels, e.g. a 50x30 panel at (10,20)
                    ' shows pixels 10–59 by 20–49.
                    g.DrawImage(parentimage, Me.ClientRectangle, crect, GraphicsUnit.Pixel)
                End If

            End If
        Catch ex As Exception
        End Try

        Try
            If Not bmp Is Nothing Then
                Dim bstrch As Boolean
                Dim myRect As Rectangle
                ' Stretched scales the image to the panel; otherwise it is drawn at natural size
                ' from the top-left and clipped.
                If _BackgroundImageLayout = ImageFormatTypes.Stretched Then bstrch = True
                If bstrch Then
                    myRect = New Rectangle(0, 0, Me.Width, Me.Height)
                Else
                    myRect = New Rectangle(0, 0, bmp.Width, bmp.Height)
                End If
                g.DrawImage(bmp, myRect, New System.Drawing.Rectangle(0, 0, bmp.Width, bmp.Height), GraphicsUnit.Pixel)
            End If
        Catch ex As Exception
            ' Failures here are logged, unlike the background block, whose errors are discarded.
            Util.Log("QuaveRel_Exception.log", "HSLabel OnPaint-2 Exception (" & Erl.ToString & ") Message:" & ex.Message & " Stack:" & ex.StackTrace)
        End Try




        Select Case BorderStyle
            Case Windows.Forms.BorderStyle.None

            Case Windows.Forms.BorderStyle.FixedSingle
                ' One is subtracted because DrawRectangle covers width+1 pixels, keeping the
                ' outline inside.
                g.DrawRectangle(Pens.Black, 0, 0, Me.ClientSize.Width - 1, Me.ClientSize.Height - 1)
            Case Windows.Forms.BorderStyle.Fixed3D
        End Select

        Try
        Catch ex As Exception

        End Try


        MyBase.OnPaint(e)
    End Sub
    Private Sub HSPanel_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        GoingAway = True
        Try
            backgroundImg = Nothing
            ' Disposes the cached stretch bitmap; the own image reference is dropped but not
            ' disposed.
            If offBitmap IsNot Nothing Then offBitmap.Dispose()
        Catch ex As Exception

        End Try
    End Sub
End Class
