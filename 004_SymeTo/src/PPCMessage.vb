Public Class PPCMessage
    Private _message As String = ""
    Private _notificationHTML As String
    Private _showBubble As Boolean = False
    Private _closeTime As Integer = 3
    Private _notification As New MyCENotification.Notification
    Private _hIcon As IntPtr 'Icon
    Private Const TITLE As String = "QuaveRel Notification"

    Public Property CloseTime() As Integer
        Get
            Return _closeTime
        End Get
        Set(ByVal Value As Integer)
            ' A CloseTime of 0 is stored as 999, so setting 0 reads back 999. Any other value,
            ' negatives included, is kept as given.
            If Value = 0 Then
                _closeTime = 999
            Else
                _closeTime = Value
            End If
        End Set
    End Property
    ' a Message that you want to display
    Public Property Message() As String
        Get
            Return _message
        End Get
        Set(ByVal Value As String)
            _message = Value
            ' The bubble HTML is rebuilt on every set. If Message is never set, Show passes
            ' Nothing as the HTML.
            _notificationHTML = "<html><body>" & _message & "<p><input type=button value=Dismiss name=cmd:202></body><html>"
        End Set
    End Property
    Sub New()
        Dim hIcon As IntPtr
        Dim path As String = System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName
        ' Takes one small icon (index 0) from this executable, requests no large icon, and keeps
        ' the handle for the object's lifetime.
        Try
            ExtractIconEx(path, 0, 0, hIcon, 1)
        Catch ex As Exception
            ' Not on a device: the bubble has no icon.
        End Try
        _hIcon = hIcon
    End Sub
    Public Property ShowBubble() As Boolean
        Get
            Return _showBubble
        End Get
        Set(ByVal Value As Boolean)
            _showBubble = Value
        End Set
    End Property
    ' Show the bubble in the lower right hand corner of the device, near the system tray
    Public Sub Show()
        ' Show sets ShowBubble itself, so the check below always passes, even after ShowBubble was
        ' set to False.
        _showBubble = True
        If _showBubble Then
            _notification.Add(_notificationHTML, TITLE, _closeTime, _hIcon)
        End If
    End Sub

    'extact any icon from and aplication / resource DLL by specifying the DLL & icon index number;
    'If you just want to get the applications main icon , make the iconIndex value = 0 and
    'pass the dll path and past 1 for the ouyReturn icon count parameter.
    'if the function succeeded it returns the number of icons associated with the file specified.
    'you then should release the icon by calling DestroyIcon(NewIcon)
    Private Declare Function ExtractIconEx Lib "coredll" _
    (ByVal lpszFile As String, _
     ByVal nIconIndex As Integer, _
     ByVal hiconLarge As Integer, _
     ByRef hIcon As IntPtr, _
     ByVal nIcons As Integer) As IntPtr
End Class
