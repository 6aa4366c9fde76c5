Imports System.IO
Imports System.Net

''' <summary>
''' The client's connection to BravoBex: its state, start and end, and the image helpers that
''' widgets use for files and http URLs.
''' </summary>
Public Module NetUtil

    Public Connected As Boolean = False
    ''' <summary>
    ''' Set while a file is received; HSClient sends no commands and the device queues wait.
    ''' </summary>
    Public DisableMainTimer As Boolean = False
    Public dteDisconnect As Date
    ''' <summary>
    ''' Sent in the CONNECT string: the kind of client and the platform it runs on.
    ''' </summary>
    Public Client_Type As Integer = 1
    Public Client_Platform As PlatformID = Environment.OSVersion.Platform

    ''' <summary>
    ''' Connects to ServerLocation:ServerPort and starts the broadcast monitor. Returns "" on
    ''' success, else the error text.
    ''' </summary>
    Public Function Start_Client_Connection() As String
        Try
            If ServerLocation Is Nothing OrElse ServerLocation.Trim = "" Then Return "No server location set."
            If MyHSClient Is Nothing Then MyHSClient = New HSClient
            ' Replies are awaited only while Connected is True, so it is set before the CONNECT
            ' request and taken back if that fails.
            Connected = True
            MyHSClient.ConnectToServer(ServerLocation.Trim, ServerPort, ClientName)
            If MyHSClient.LastError <> "" Then
                Connected = False
                Return MyHSClient.LastError
            End If
            DisableMainTimer = False
            StartBroadcastMonitor()
            Return ""
        Catch ex As Exception
            Connected = False
            Return "Error connecting: " & ex.Message
        End Try
    End Function

    Public Sub End_Client_Connection()
        Connected = False
        dteDisconnect = Now
        If MyHSClient IsNot Nothing Then MyHSClient.DisconnectFromServer()
    End Sub

    ''' <summary>
    ''' Loads file (a path or an http URL) and draws it into a Width x Height image over the back
    ''' colour, or over the parent's background where the colour is transparent; Stretched fills
    ''' the area, Normal centres the picture. The result is also put in img. A file that can't be
    ''' read gives Nothing and leaves img alone.
    ''' </summary>
    Public Function PreBuildImage(ByVal file As String, ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer, ByVal parent As Object, ByVal format As ImageFormatTypes, ByVal backColor As Integer, ByRef img As Image) As Image
        Dim src As Image = LoadImage(file)
        If src Is Nothing Then Return Nothing
        If width <= 0 Then width = src.Width
        If height <= 0 Then height = src.Height
        Dim bmp As New Bitmap(width, height)
        Using g As Graphics = Graphics.FromImage(bmp)
            If backColor = 0 Or backColor = Color.Transparent.ToArgb Then
                If TypeOf parent Is Control Then
                    Dim p As Control = CType(parent, Control)
                    If p.BackColor.A = 0 Then
                        g.Clear(Color.Gray)
                    Else
                        g.Clear(p.BackColor)
                    End If
                    If parent.BackgroundImage IsNot Nothing Then g.DrawImage(CType(parent.BackgroundImage, Image), New Rectangle(0, 0, width, height), New Rectangle(left, top, width, height), GraphicsUnit.Pixel)
                End If
            Else
                g.Clear(Color.FromArgb(backColor))
            End If
            If format = ImageFormatTypes.Stretched Then
                g.DrawImage(src, 0, 0, width, height)
            Else
                g.DrawImage(src, (width - src.Width) \ 2, (height - src.Height) \ 2, src.Width, src.Height)
            End If
        End Using
        src.Dispose()
        img = bmp
        Return bmp
    End Function

    ''' <summary>
    ''' Reads an image from a file through a stream (so "\" paths map as file paths do) or from an
    ''' http URL; Nothing when it can't be had.
    ''' </summary>
    Friend Function LoadImage(ByVal file As String) As Image
        If file Is Nothing OrElse file.Trim = "" Then Return Nothing
        Try
            If file.Trim.ToLower.StartsWith("http") Then
                Using wc As New WebClient
                    Return New Bitmap(New MemoryStream(wc.DownloadData(file.Trim)))
                End Using
            End If
            If Not IO.File.Exists(file) Then Return Nothing
            Return MyImageFromFile(file)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Scrolls the page of a label's web browser one line at a time.
    ''' </summary>
    Public Class ScrollBarHelper
        Private ReadOnly Browser As WebBrowser
        Private Const LineHeight As Integer = 20

        Public Sub New(ByVal b As WebBrowser)
            Browser = b
        End Sub

        Public Sub LineUp()
            ScrollBy(-LineHeight)
        End Sub

        Public Sub LineDown()
            ScrollBy(LineHeight)
        End Sub

        Private Sub ScrollBy(ByVal dy As Integer)
            If Browser.Document Is Nothing OrElse Browser.Document.Body Is Nothing Then Exit Sub
            Browser.Document.Window.ScrollTo(0, Math.Max(0, Browser.Document.Body.ScrollTop + dy))
        End Sub
    End Class
End Module
