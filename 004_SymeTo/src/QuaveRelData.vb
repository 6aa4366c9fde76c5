''' <summary>
''' Serializable settings objects: QuaveRelData carries defaults for screen size, skin, background,
''' connection login, timeouts, font scaling and layout, on top of an empty serializable base, and
''' SSAL is a serializable ArrayList.
''' </summary>
<Serializable()> _
Public Class SerializeSDBD
    Sub New()

    End Sub
End Class

''' <summary>
''' The Serializable attribute is not inherited, so this ArrayList subclass needs its own.
''' </summary>
<Serializable()> _
Public Class SSAL
    Inherits ArrayList
    Sub New()

    End Sub
End Class

''' <summary>
''' Every class in this chain carries the attribute, as serialization requires for each type in the
''' hierarchy.
''' </summary>
<Serializable()> _
Public Class QuaveRelData
    Inherits SerializeSDBD

    Public MenuPopupLocation As HSTMenuLocation
    Public MenuSelectSize As Int32
    Public DefaultSkin As String = "Default"
    Public DefaultWidth As Integer = 800
    Public DefaultHeight As Integer = 480
    Public DefaultScreenType As String
    ''' <summary>
    ''' Constants are not instance data, so these names are not part of the serialized state.
    ''' </summary>
    Public Const TYPE_WIN As String = "Windows"
    Public Const TYPE_WINCE As String = "Windows CE/PocketPC"
    Public Const TYPE_IPHONE As String = "iPhone/iPod Touch"
    Public Const TYPE_IPHONE5 As String = "iPhone 5"
    Public Const TYPE_IPAD As String = "iPad"
    Public Const TYPE_ANDROID As String = "Android"

    Public DefaultBackMode As background_modes = background_modes.BACK_COLOR
    Public DefaultBackColor As Integer
    Public DefaultBackImage As String
    Public DefaultNotes As String
    Public DefaultName As String
    Public DefaultIPAddress As String = ""
    Public DefaultUser As String = ""
    Public DefaultPass As String = ""
    Public MainScreenTimeout As Integer = 5
    Public MainScreenReturn As Boolean = False  'If true, return to main screen automatically on timeout.
    Public PasscodeTimeout As Integer = 5
    Public FontScaling As Single = 1.0F 'Scale the fonts up or down by this factor
    Public MaxImageWidth As Integer = 0
    Public MaxImageHeight As Integer = 0
    Public Zipcode As String = "03110"
    Public Orientation As String = "Portrait"
    Public AutoScale As Boolean = False

    Sub New()

    End Sub
End Class
