Imports System.Xml
''' <summary>
''' Serializable data classes that describe screens and widgets, plus a wrapper that tags a stored
''' object with its kind. SerializeContainer keeps an object beside a MySerialObjectType, and GetIt
''' casts the object back by that tag. HSWidgetData pairs a widget_types value with a property
''' object in wp whose class matches that type; its typed constructor creates that object, and each
''' wp_ accessor returns it already cast. WidgetProps gives its subclasses position, size and
''' ZOrder. Because obj and wp are typed Object, the XmlInclude attributes name the concrete types
''' the XmlSerializer must know in order to write and read them.
''' </summary>
<Serializable()> _
Public Class SerializeContainer
    ''' <summary>
    ''' GetIt picks its cast from this tag, so it must match the real class of obj; a mismatch makes
    ''' CType throw InvalidCastException, while an obj of Nothing simply comes back as Nothing.
    ''' </summary>
    Public objtype As MySerialObjectType
    Public obj As Object
    ''' <summary>
    ''' The XmlSerializer needs a parameterless constructor, because it creates the object first and
    ''' fills the fields afterwards.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' The method only reads o, so ByRef changes nothing for the caller; obj refers to the same
    ''' object that was passed in.
    ''' </summary>
    Public Sub New(ByVal otype As MySerialObjectType, ByRef o As Object)
        obj = o
        objtype = otype
    End Sub
    ''' <summary>
    ''' ScreenData and HSWidgetData tags cast to their own classes and the AppData tag casts to
    ''' QuaveRelData; any other tag gives Nothing.
    ''' </summary>
    <Xml.Serialization.XmlInclude(GetType(HSWidgetData))> _
        <Xml.Serialization.XmlInclude(GetType(ScreenData))> _
        <Xml.Serialization.XmlInclude(GetType(QuaveRelData))> _
   Public Function GetIt() As SerializeSDBD
        If objtype = MySerialObjectType.ScreenData Then Return CType(obj, ScreenData)
        If objtype = MySerialObjectType.HSWidgetData Then Return CType(obj, HSWidgetData)
        If objtype = MySerialObjectType.AppData Then Return CType(obj, QuaveRelData)
        Return Nothing
    End Function
End Class

#Region "Screen Data Structures"

''' <summary>
''' Settings for one screen, stored in a SerializeContainer under the ScreenData tag.
''' </summary>
<Serializable()> _
Public Class ScreenData
    Inherits SerializeSDBD
    Public Screen_Text As String = ""
    Public ID As Double
    Public ScreenTitle As String = ""
    Public IsMain As Boolean
    Public Passcode As String = ""
    ''' <summary>
    ''' Colours are kept as ARGB integers made with ToArgb, and Color.FromArgb turns them back, as
    ''' PreBuildImage does with its back colour.
    ''' </summary>
    Public Screen_BackgroundColor As Integer = Color.Gray.ToArgb
    Public Screen_BackgroundMode As Integer
    Public Screen_BackgroundImage As String = ""
    Public Screen_BackgroundImageLayout As Integer
    Public Width As Integer
    Public Height As Integer
    Public Top As Integer = 0
    Public Left As Integer = 0
    Public Animate_Style As AnimateStyles
    Public Animate_Delay As Integer   ' Delay while animation loops in milliseconds.
    Public LinkedScreen As String  'Name of screen to go to after animation is done.
    Public Orientation As OrientationStyles
    Public Device_Types As String
    ''' <summary>
    ''' Defaults to 255, the opaque end of the 0 to 255 range that HSImage.Alpha clamps to.
    ''' </summary>
    Public AlphaValue As Integer = 255
End Class
#End Region

#Region "Widget Data Structures"

''' <summary>
''' Ties one picture file to a status and a value; SIMatchMode defaults to MatchStatus.
''' </summary>
<Serializable()> _
Public Class StatusImage
    Public SIFilename As String
    Public SIStatus As StatusValues = StatusValues.On
    Public SIValue As Integer
    Public SIMatchMode As StatusModes = StatusModes.MatchStatus
End Class

''' <summary>
''' Ties font and back colours, plus an optional alternative text, to a status and a value, in the
''' same way StatusImage ties a picture.
''' </summary>
<Serializable()> _
Public Class StatusColor
    Public SCFontColor As Integer
    Public SCBackColor As Integer
    Public SCStatus As StatusValues = StatusValues.On
    Public SCValue As Integer
    Public SCAltText As String = ""
    Public SCMatchMode As StatusModes
End Class

<Serializable()> _
Public Class TouchAction
    Public Action As Integer = 0    ' 1=Send Key, 2=Hmongo, 3=WindowsTask, 4=SendMessage, 5=RSS Add Key
    Public ActString As String = ""    ' KeySend, RSS Add Key
    Public ActScriptProc As String = ""
    ''' <summary>
    ''' Declared with upper bound 9, so the array has ten slots, indexes 0 to 9, and exists as soon
    ''' as the action is created.
    ''' </summary>
    Public ActScriptParmControls(9) As Double   ' Script Parameter Controls
    Public ActValue As Int32
    Public ActDouble As Double
    Public ActControlID As Double
    Public ActDvEvRef As Integer
    Public Act_sKey As String = ""
    Public Act_iKey1 As Integer = 0
    Public Act_iKey2 As Integer = 0
    Public ActControl_Label As String = ""
    Public ActControl_Type As Integer
    Public ActControl_Value As Object = Nothing
    Public ActControl_Data As Object = Nothing
End Class


''' <summary>
''' The XmlInclude list names every type that may sit in the Object-typed wp field; a new property
''' class must be added here, or the serializer fails on it.
''' </summary>
<Serializable()> _
<Xml.Serialization.XmlInclude(GetType(WidgetProp_Label))> _
<Xml.Serialization.XmlInclude(GetType(WidgetProp_Frame))> _
<Xml.Serialization.XmlInclude(GetType(ArrayList))> _
<Xml.Serialization.XmlInclude(GetType(widget_types))> _
<Xml.Serialization.XmlInclude(GetType(WidgetProps))> _
<Xml.Serialization.XmlInclude(GetType(WidgetProp_ListBox))> _
<Xml.Serialization.XmlInclude(GetType(WidgetProp_DropList))> _
<Xml.Serialization.XmlInclude(GetType(WidgetProp_TrackBar))> _
<Xml.Serialization.XmlInclude(GetType(WidgetProp_Image))> _
<Xml.Serialization.XmlInclude(GetType(WidgetProp_ProgressBar))> _
<Xml.Serialization.XmlInclude(GetType(WidgetProp_Group))> _
<Xml.Serialization.XmlInclude(GetType(HSWidgetData))> _
<Xml.Serialization.XmlInclude(GetType(WidgetProp_TextBox))> _
<Xml.Serialization.XmlInclude(GetType(WidgetProp_Button))> _
Public Class HSWidgetData
    Inherits SerializeSDBD
    Public WidgetType As widget_types = widget_types.Undefined
    Public ScreenName As String = ""
    Public MyName As String = ""
    Public ID As Double
    ''' <summary>
    ''' XmlIgnore keeps this field out of the XML, so after loading it is always 0.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public OLD_ID As Double
    ''' <summary>
    ''' Holds the property object, whose class must agree with WidgetType. The wp_ accessors check
    ''' only WidgetType before they cast, so a wp of another class makes the cast throw.
    ''' </summary>
    Public wp As Object = Nothing
    Public HS_Status_Ref_Sel As Int32
    Public HS_Status_Ref_Sel_SubType As Int32
    Public HS_Status_Type_Sel As Integer = 1
    Public HS_Status_Sel_KeyString As String
    Public HS_Status_Sel_KeyNum1 As Integer
    Public HS_Status_Sel_KeyNum2 As Integer

    Public RSSURLSel As String
    Public RSSTableSel As String
    Public RSSItemSel As String
    Public RSSRowSel As Integer
    Public RSSUserSel As String
    Public RSSPassSel As String
    Public RSSURLDeSel As String
    Public RSSTableDeSel As String
    Public RSSItemDeSel As String
    Public RSSRowDeSel As Integer
    Public RSSUserDeSel As String
    Public RSSPassDeSel As String



    Public HS_Status_Ref_DeSel As Int32
    Public HS_Status_Type_DeSel As Integer = 1
    Public HS_Status_DeSel_KeyString As String
    Public HS_Status_DeSel_KeyNum1 As Integer
    Public HS_Status_DeSel_KeyNum2 As Integer

    Public HS_Status_DeSel_ID As Double

    Public ValueStatusModifierType As ValueModiferTypes
    Public ValueStatusModifierNumber As Double

    ''' <summary>
    ''' All three lists are created with the instance, so actions can be added without a null check.
    ''' </summary>
    Public Actions_Active As New List(Of TouchAction)
    Public Actions_DeActive As New List(Of TouchAction)
    Public Actions_Change As New List(Of TouchAction)

    Public StatusImages As New List(Of StatusImage)
    Public StatusColors As New List(Of StatusColor)

    Public SuppressAssociationAction As Boolean

    Public Enum ValueModiferTypes
        None = 0
        Multiply = 1
        Divide = 2
    End Enum

    ''' <summary>
    ''' Leaves WidgetType Undefined and wp Nothing; the serializer uses this constructor and then
    ''' fills the fields from the XML.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Example: New HSWidgetData(widget_types.HS_Label) sets WidgetType to HS_Label and wp to a new
    ''' WidgetProp_Label. A value that has no Case here, such as Undefined, leaves both fields at
    ''' their defaults.
    ''' </summary>
    Public Sub New(ByVal Widget As widget_types)
        Select Case Widget
            Case widget_types.HS_Button
                wp = New WidgetProp_Button
                WidgetType = Widget
            Case widget_types.HS_Image
                wp = New WidgetProp_Image
                WidgetType = Widget
            Case widget_types.HS_Label
                wp = New WidgetProp_Label
                WidgetType = Widget
            Case widget_types.HS_Progress
                wp = New WidgetProp_ProgressBar
                WidgetType = Widget
            Case widget_types.HS_TrackBar
                wp = New WidgetProp_TrackBar
                WidgetType = Widget
            Case widget_types.HS_Frame
                wp = New WidgetProp_Frame
                WidgetType = Widget
            Case widget_types.HS_TextBox
                wp = New WidgetProp_TextBox
                WidgetType = Widget
            Case widget_types.WidgetGroup
                wp = New WidgetProp_Group
                WidgetType = Widget
            Case widget_types.HS_DropList
                wp = New WidgetProp_DropList
                WidgetType = Widget
            Case widget_types.HS_ListBox
                wp = New WidgetProp_ListBox
                WidgetType = Widget
        End Select
    End Sub

    ''' <summary>
    ''' Every accessor follows the same pattern. When WidgetType matches, it returns wp cast to the
    ''' class, and first creates a fresh property object if wp is Nothing. When WidgetType differs,
    ''' it returns Nothing and leaves wp untouched.
    ''' </summary>
    Public Function wp_Button() As WidgetProp_Button
        If WidgetType = widget_types.HS_Button Then
            If wp Is Nothing Then
                wp = New WidgetProp_Button
                Return CType(wp, WidgetProp_Button)
            Else
                Return CType(wp, WidgetProp_Button)
            End If
        Else
            Return Nothing
        End If
    End Function
    Public Function wp_Image() As WidgetProp_Image
        If WidgetType = widget_types.HS_Image Then
            If wp Is Nothing Then
                wp = New WidgetProp_Image
                Return CType(wp, WidgetProp_Image)
            Else
                Return CType(wp, WidgetProp_Image)
            End If
        Else
            Return Nothing
        End If
    End Function
    Public Function wp_Label() As WidgetProp_Label
        If WidgetType = widget_types.HS_Label Then
            If wp Is Nothing Then
                wp = New WidgetProp_Label
                Return CType(wp, WidgetProp_Label)
            Else
                Return CType(wp, WidgetProp_Label)
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' The check is against widget_types.HS_Progress, the same value the constructor pairs with
    ''' WidgetProp_ProgressBar.
    ''' </summary>
    Public Function wp_ProgressBar() As WidgetProp_ProgressBar
        If WidgetType = widget_types.HS_Progress Then
            If wp Is Nothing Then
                wp = New WidgetProp_ProgressBar
                Return CType(wp, WidgetProp_ProgressBar)
            Else
                Return CType(wp, WidgetProp_ProgressBar)
            End If
        Else
            Return Nothing
        End If
    End Function
    Public Function wp_TrackBar() As WidgetProp_TrackBar
        If WidgetType = widget_types.HS_TrackBar Then
            If wp Is Nothing Then
                wp = New WidgetProp_TrackBar
                Return CType(wp, WidgetProp_TrackBar)
            Else
                Return CType(wp, WidgetProp_TrackBar)
            End If
        Else
            Return Nothing
        End If
    End Function
    Public Function wp_Frame() As WidgetProp_Frame
        If WidgetType = widget_types.HS_Frame Then
            If wp Is Nothing Then
                wp = New WidgetProp_Frame
                Return CType(wp, WidgetProp_Frame)
            Else
                Return CType(wp, WidgetProp_Frame)
            End If
        Else
            Return Nothing
        End If
    End Function
    Public Function wp_TextBox() As WidgetProp_TextBox
        If WidgetType = widget_types.HS_TextBox Then
            If wp Is Nothing Then
                wp = New WidgetProp_TextBox
                Return CType(wp, WidgetProp_TextBox)
            Else
                Return CType(wp, WidgetProp_TextBox)
            End If
        Else
            Return Nothing
        End If
    End Function
    Public Function wp_Group() As WidgetProp_Group
        ' A group is recognised by widget_types.WidgetGroup, which has no HS_ prefix, unlike the
        ' other types.
        If WidgetType = widget_types.WidgetGroup Then
            If wp Is Nothing Then
                wp = New WidgetProp_Group
                Return CType(wp, WidgetProp_Group)
            Else
                Return CType(wp, WidgetProp_Group)
            End If
        Else
            Return Nothing
        End If
    End Function
    Public Function wp_DropList() As WidgetProp_DropList
        If WidgetType = widget_types.HS_DropList Then
            If wp Is Nothing Then
                wp = New WidgetProp_DropList
                Return CType(wp, WidgetProp_DropList)
            Else
                Return CType(wp, WidgetProp_DropList)
            End If
        Else
            Return Nothing
        End If
    End Function
    Public Function wp_ListBox() As WidgetProp_ListBox
        If WidgetType = widget_types.HS_ListBox Then
            If wp Is Nothing Then
                wp = New WidgetProp_ListBox
                Return CType(wp, WidgetProp_ListBox)
            Else
                Return CType(wp, WidgetProp_ListBox)
            End If
        Else
            Return Nothing
        End If
    End Function
End Class

''' <summary>
''' MustInherit, so it is never created alone; a wp built by HSWidgetData always holds one of its
''' subclasses.
''' </summary>
<Serializable()> _
Public MustInherit Class WidgetProps
    Public Left As Integer
    Public Top As Integer
    Public Width As Integer
    Public Height As Integer
    Public ZOrder As ZOrder

    Public Sub New()

    End Sub
End Class

<Serializable()> _
Public Class WidgetProp_DropList
    Inherits WidgetProps
    Public Text As String = "Select Item"
    Public MemberOfGroupName As String = ""
    ''' <summary>
    ''' SelectText and SelectValue stay Nothing until they are assigned, so code that reads them
    ''' must allow for an empty list.
    ''' </summary>
    Public SelectText() As String
    Public SelectValue() As String
    Public FontName As String = "Arial"
    Public FontSize As Single = 10.0F
    Public FontStyle As System.Drawing.FontStyle = System.Drawing.FontStyle.Regular
    Public FontColor As Integer = Color.Black.ToArgb
    ''' <summary>
    ''' XmlIgnore keeps the selection out of the XML, so every load starts at index 0.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public SelectedIndex As Integer = 0
    Public FontColorSelected As Integer = Color.Crimson.ToArgb
    Public FontStyleSelected As System.Drawing.FontStyle = System.Drawing.FontStyle.Bold
    Public FontSizeSelected As Single = 10.0F
    Public FontNameSelected As String = "Arial"
    ''' <summary>
    ''' A back colour of 0 counts as transparent in PreBuildImage, which then paints the parent's
    ''' colour and background image behind the picture.
    ''' </summary>
    Public BackColor As Integer = 0
    Public BackColorSelected As Integer = 0
End Class

<Serializable()> _
Public Class WidgetProp_ListBox
    Inherits WidgetProps
    Public _MaxRows As Integer
    Public Text As String = "Select Item"
    ''' <summary>
    ''' Not saved, so it is blank after loading.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public DeviceTypeFilter As String = ""
    Public MemberOfGroupName As String = ""
    Public SelectText() As String
    Public SelectValue() As String
    Public FontName As String = "Arial"
    Public FontSize As Single = 14.0F
    Public FontStyle As System.Drawing.FontStyle = System.Drawing.FontStyle.Bold
    Public FontColor As Integer = Color.Black.ToArgb
    <Xml.Serialization.XmlIgnore()> Public SelectedIndex As Integer = 0
    ''' <summary>
    ''' The defaults Crimson and Yellow for the selected row match the defaults of
    ''' HSListBox.SelectForeColor and SelectBackColor.
    ''' </summary>
    Public _FontColorSelected As Integer = Color.Crimson.ToArgb
    Public FontStyleSelected As System.Drawing.FontStyle = System.Drawing.FontStyle.Bold
    Public FontSizeSelected As Single = 14.0F
    Public FontNameSelected As String = "Arial"
    Public BackImageFile As String = ""
    Public BackColor As Integer = 0
    Public BackColorSelected As Integer = Color.Yellow.ToArgb
    Public _Filter As String = ""
    ''' <summary>
    ''' HSListBox draws its border only for FixedSingle, so the default None gives no frame.
    ''' </summary>
    Public _BorderStyle As System.Windows.Forms.BorderStyle = System.Windows.Forms.BorderStyle.None
    Public _KeepSelectionVisible As Boolean = False
    Public LinkedListID As Double = 0
End Class

<Serializable()> _
Public Class WidgetProp_Label
    Inherits WidgetProps
    Public Text As String = ""
    Public MemberOfGroupName As String = ""
    Public FontName As String = "Arial"
    Public FontSize As Single = 10.0F
    Public FontStyle As System.Drawing.FontStyle = System.Drawing.FontStyle.Bold
    Public FontColor As Integer = Color.Black.ToArgb
    Public TextAlign As Integer = ContentAlignment.MiddleCenter
    Public FontColorSelected As Integer = Color.Black.ToArgb
    Public FontStyleSelected As System.Drawing.FontStyle = System.Drawing.FontStyle.Bold
    Public FontSizeSelected As Single = 10.0F
    Public FontNameSelected As String = "Arial"
    Public NoPress As Boolean = False
    Public MarqueeText As Boolean = False
    Public MarqueeTextSpeed As Integer = 200
    Public MargueeTextIncrement As Integer = 10
    Public ImageFile As String = ""
    Public ImageFileSelected As String = ""
    Public BackImageFile As String = ""
    Public BackImageFileSelected As String = ""
    ''' <summary>
    ''' In PreBuildImage, Stretched fills the whole area and any other format centres the picture at
    ''' its own size; labels default to Stretched, while images default to Normal.
    ''' </summary>
    Public ImageFormatSelected As ImageFormatTypes = ImageFormatTypes.Stretched
    Public BackColor As Integer = Color.Silver.ToArgb
    Public BackColorSelected As Integer = Color.Yellow.ToArgb
    Public _BorderStyle As System.Windows.Forms.BorderStyle = System.Windows.Forms.BorderStyle.None
    Public _IsHTML As Boolean
    Public _AllowNavigation As Boolean
    Public _HonorAllReleases As Boolean
    Public _Visible As Boolean = True
    Public BackImageFileURL As String
    Public BackImageFileSelectedURL As String

    ''' <summary>
    ''' The serializer also runs this constructor when it loads a label. Values found in the XML
    ''' then overwrite these defaults, so the Android font choice applies only to fields the XML
    ''' leaves out.
    ''' </summary>
    Public Sub New()
        If Util.AppData.DefaultScreenType = QuaveRelData.TYPE_ANDROID Then
            FontName = "Droid Sans"
            FontNameSelected = "Droid Sans"
            FontSize = 14.0F
            FontSizeSelected = 14.0F
        End If
    End Sub
End Class

<Serializable()> _
Public Class WidgetProp_Button
    Inherits WidgetProps
    Public Text As String = ""
    Public MemberOfGroupName As String = ""
    Public FontName As String = "Arial"
    Public FontSize As Single = 10.0F
    Public FontStyle As System.Drawing.FontStyle = System.Drawing.FontStyle.Regular
    Public FontColor As Integer = Color.Black.ToArgb
    Public TextAlign As Integer = ContentAlignment.MiddleCenter
    Public FontColorSelected As Integer = Color.Crimson.ToArgb
    Public FontStyleSelected As System.Drawing.FontStyle = System.Drawing.FontStyle.Bold
    Public FontSizeSelected As Single = 10.0F
    Public FontNameSelected As String = "Arial"
    Public ImageFile As String = ""
    Public ImageFileSelected As String = ""
    Public BackImageFile As String = ""
    Public BackImageFileSelected As String = ""
    ''' <summary>
    ''' 0 here means transparent when PreBuildImage builds the button picture, so the parent shows
    ''' through.
    ''' </summary>
    Public BackColor As Integer = 0
    Public BackColorSelected As Integer = 0
End Class

<Serializable()> _
Public Class WidgetProp_Image
    Inherits WidgetProps
    Public MemberOfGroupName As String = ""
    Public ImageFileURL As String = ""
    Public ImageFile As String = ""
    Public ImageFileSelectedURL As String = ""
    Public ImageFileSelected As String = ""
    Public BackColor As Integer = 0
    Public BackColorSelected As Integer = 0
    Public NoPress As Boolean = False
    Public ImageFormatSelected As ImageFormatTypes = ImageFormatTypes.Normal
    Public _IsVideo As Boolean = False
    Public _DrawOnBackground As Boolean = False
    Public _IsVideoRefreshRate As Double = 0
    Public _Visible As Boolean = True
    ''' <summary>
    ''' The same 0 to 255 scale as HSImage.Alpha, which clamps values outside that range; 255 draws
    ''' the picture opaque with no colour matrix.
    ''' </summary>
    Public AlphaValue As Integer = 255
End Class
#End Region
