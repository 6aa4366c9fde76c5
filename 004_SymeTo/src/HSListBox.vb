''' <summary>
''' List widget for touch screens: rows of items drawn by the control, one font line high plus a
''' margin, each with a picture at the left and a sub-text at the right when the owner supplies
''' them while painting (NeedImage, NeedSubText). A tap on a row selects it and raises
''' SelectedIndexChanged; selecting in code raises nothing. TopIndex is the first row shown
''' (kept so the last page stays full); ScrollRelative(n) moves n rows towards the top, or away
''' from it when n is negative.
''' </summary>
Public Class HSListBox
    Inherits System.Windows.Forms.Control

    Public items As New List(Of String)
    Public SelectBackColor As Color = Color.Yellow
    Public SelectForeColor As Color = Color.Crimson
    Public BorderStyle As BorderStyle
    Private mvarSelectedIndex As Integer = -1
    Private mvarTopIndex As Integer

    Public Event SelectedIndexChanged As EventHandler
    Public Event NeedImage(ByVal index As Integer, ByRef im As Image)
    Public Event NeedSubText(ByVal index As Integer, ByRef txt As String)

    Public Sub New()
        SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
    End Sub

    ''' <summary>
    ''' -1 for none; an index past the items gives -1.
    ''' </summary>
    Public Property SelectedIndex() As Integer
        Get
            If mvarSelectedIndex >= items.Count Then Return -1
            Return mvarSelectedIndex
        End Get
        Set(ByVal value As Integer)
            If value < 0 Or value >= items.Count Then value = -1
            mvarSelectedIndex = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' The selected row's text, Nothing for none; setting selects the first row with that text.
    ''' </summary>
    Public Property SelectedItem() As String
        Get
            If SelectedIndex < 0 Then Return Nothing
            Return items(SelectedIndex)
        End Get
        Set(ByVal value As String)
            SelectedIndex = items.IndexOf(value)
        End Set
    End Property

    Public Property TopIndex() As Integer
        Get
            Return mvarTopIndex
        End Get
        Set(ByVal value As Integer)
            mvarTopIndex = Math.Max(0, value)
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' The number of whole rows the control shows.
    ''' </summary>
    Public ReadOnly Property MaxRows() As Integer
        Get
            Return Math.Max(1, ClientSize.Height \ RowHeight())
        End Get
    End Property

    Public Sub ScrollRelative(ByVal rows As Integer)
        TopIndex = Math.Min(Math.Max(0, FirstRow() - rows), Math.Max(0, items.Count - MaxRows))
    End Sub

    Private Function RowHeight() As Integer
        Return Font.Height + 8
    End Function

    Private Function FirstRow() As Integer
        Return Math.Min(mvarTopIndex, Math.Max(0, items.Count - MaxRows))
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g As Graphics = e.Graphics
        Dim h As Integer = RowHeight()
        Dim first As Integer = FirstRow()
        Dim sf As New StringFormat(StringFormatFlags.NoWrap)
        sf.LineAlignment = StringAlignment.Center
        sf.Trimming = StringTrimming.EllipsisCharacter
        For i As Integer = first To Math.Min(items.Count, first + MaxRows) - 1
            Dim row As New Rectangle(0, (i - first) * h, ClientSize.Width, h)
            Dim fore As Color = ForeColor
            If i = SelectedIndex Then
                Using b As New SolidBrush(SelectBackColor)
                    g.FillRectangle(b, row)
                End Using
                fore = SelectForeColor
            End If
            Dim im As Image = Nothing
            Dim subtext As String = ""
            RaiseEvent NeedImage(i, im)
            RaiseEvent NeedSubText(i, subtext)
            Dim x As Integer = 4
            If im IsNot Nothing Then
                g.DrawImage(im, 2, row.Top + 2, h - 4, h - 4)
                x = h + 2
            End If
            Dim subWidth As Integer = 0
            If subtext <> "" Then subWidth = CInt(g.MeasureString(subtext, Font).Width) + 4
            Using b As New SolidBrush(fore)
                g.DrawString(items(i), Font, b, New RectangleF(x, row.Top, row.Width - x - subWidth - 4, h), sf)
                If subWidth > 0 Then g.DrawString(subtext, Font, b, New RectangleF(row.Width - subWidth - 4, row.Top, subWidth, h), sf)
            End Using
        Next
        sf.Dispose()
        If BorderStyle = Windows.Forms.BorderStyle.FixedSingle Then
            Using p As New Pen(ForeColor)
                g.DrawRectangle(p, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
            End Using
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If Not ClientRectangle.Contains(e.Location) Then Exit Sub
        Dim i As Integer = FirstRow() + e.Y \ RowHeight()
        If i >= items.Count Then Exit Sub
        SelectedIndex = i
        RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
    End Sub
End Class
