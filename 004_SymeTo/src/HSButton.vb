' Implements one configurable widget on screen. The serializable HSWidgetData in Data describes
' the widget, and separate fields hold whichever concrete control was built for it. Text read-back
' properties turn the live control state into strings, falling back to the configured text.
' Refresh and status lookups do nothing while Util.ShuttingDown is set or NetUtil.Connected is
' False. Each status helper picks either the Selected or DeSelected settings from Data and routes
' the reference number by its association kind to Util.Get_ItemStatus_to_Object. DisposeMe tears
' everything down, and Data must be set before most members are used.
Imports OpenNETCF
Imports OpenNETCF.Windows
Imports OpenNETCF.Windows.Forms
Imports OpenNETCF.Drawing
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Microsoft


<Serializable()> _
Partial Public Class HSButton

#Region "HSButton Property"
    ''' <summary>
    ''' Holds the widget's configuration, including the Sel/DeSel status references, key values and
    ''' RSS settings read by every GetStatus_* helper. DisposeMe sets it to Nothing, after which
    ''' GetTextValue and GetTextValueValue return "".
    ''' </summary>
    Public Data As HSWidgetData
    ''' <summary>
    ''' Cleared, not disposed, by DisposeMe; the control it points at is disposed through its own
    ''' typed field, if any.
    ''' </summary>
    Public RealControl As System.Windows.Forms.Control


    ''' <summary>
    ''' Fields marked NonSerialized are skipped when an HSButton is serialized, so the live control
    ''' object is not stored alongside Data.
    ''' </summary>
    <NonSerialized()> _
    Private ControlButton As HSLabel
    <NonSerialized()> _
    Private ControlLabel As HSLabel
    <NonSerialized()> _
    Private ControlPictureBox As HSImage

    <NonSerialized()> _
    Private ControlTrackBar As HSTrackBar
    Private ControlProgressBar As HSProgressBar

    <NonSerialized()> _
    Private ControlFrame As OpenNETCF.Windows.Forms.GroupBox
    <NonSerialized()> _
    Private ControlTextBox As HSTextBox
    Private ControlDropList As OpenNETCF.Windows.Forms.ComboBox2
    <NonSerialized()> _
    Private ControlListBox As HSListBox

    ''' <summary>
    ''' Friend so other code can reach the container; DisposeMe disposes each child control before
    ''' disposing the panel itself.
    ''' </summary>
    <NonSerialized()> _
    Friend ControlGroup As HSPanel
    <NonSerialized()> _
    Private ControlGroupMember As HSPanel
    Public IsSample As Boolean = False
    Public IsSamplePress As Boolean = False
    Private IsSelected As Boolean = False

    Friend DoingSelect As Boolean = False
    Friend DoingDeSelect As Boolean = False
    Public Music_CurrentPlaylist_Updated As Date = Date.MinValue
    Public Drawn As Boolean = False
    Public MyParent As Object = Nothing

    Private bLockOutTrackBarChange As Boolean = False
    Private bInListBoxChange As Boolean = False
    Private bLockOutListBoxChange As Boolean = False
    Private bInTextBoxChange As Boolean = False
    Private bLockOutTextBoxChange As Boolean = False

    Public SelectedImage As System.Drawing.Image = Nothing
    Public UnSelectedImage As System.Drawing.Image = Nothing
    Public SelectedImageURL As String
    Public UnSelectedImageURL As String
    Public UpdateOnlyIfStatusChanged As Boolean
    Public CEBrowserScrollBar As NetUtil.ScrollBarHelper
    Private SelectedPointerImage As System.Drawing.Image = Nothing

    Private music_display_mode As music_display_mode_values = music_display_mode_values.display_artists
    Private BackTo As music_display_mode_values = music_display_mode_values.display_categories
    Private ListGenre As String = "All Genres"
    Private ListGenreFilter As String
    Private ListGenreTopIndex As Integer
    Private ListArtist As String = "All Artists"
    Private ListArtistFilter As String
    Private ListArtistTopIndex As Integer
    Private ListAlbum As String = "All Albums"
    Private ListAlbumFilter As String
    Private ListAlbumTopIndex As Integer
    Private ListPlaylist As String
    Private tracks() As String
    Private LastArtist As String = "_"
    Private LastAlbum As String = "_"
    Private LastGenre As String = "_"

    Public device_display_mode As device_display_mode_values
    Public ListLocation2 As String = ""
    Public ListLocation1 As String = ""
    Private ListDeviceRef As String = ""
    Private ListDeviceIndex As Integer
    Private ListLocation1Index As Integer
    Private ListEventGroup As String = ""
    Private events_display_mode As events_display_mode_values

    Private ImgPanel As System.Drawing.Image
    ''' <summary>
    ''' WithEvents lets Tick handlers be bound by Handles clauses; DisposeMe disables it before
    ''' dropping the reference so no further ticks arrive.
    ''' </summary>
    Private WithEvents ImageUpdateTimer As System.Windows.Forms.Timer
    Private font_label_selected As System.Drawing.Font
    Private font_label_normal As System.Drawing.Font
    Private BrowserObj As System.Windows.Forms.WebBrowser

    Private inMouseDown As Boolean = False
    Private IgnoreMouseUp As Boolean
    Private inMouseUp As Boolean = False
    Private MouseUpPending As Boolean

    ''' <summary>
    ''' Declares ShowWindow from coredll.dll, the Windows CE core library; nCmdShow is passed as an
    ''' unsigned show command.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="ShowWindow")> _
    Private Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As UInteger) As Boolean
    End Function

#End Region

#Region "HSButton Methods"

    ''' <summary>
    ''' Requires Data to be set; lists that display HSButton objects show the widget's configured
    ''' name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Data.MyName
    End Function

    ''' <summary>
    ''' Leaves Data as Nothing; the read-back properties below check for that and return "".
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns the user-visible text for drop lists, list boxes and text boxes; other widget types,
    ''' a missing Data or a missing control all give "". As a side effect it replaces Nothing text
    ''' in Data (and in the text box) with "", so later reads never see Nothing.
    ''' </summary>
    Friend ReadOnly Property GetTextValue() As String
        Get
            If Data Is Nothing Then
                Return ""
            End If
            If Data.WidgetType = widget_types.HS_DropList Then
                If ControlDropList Is Nothing Then
                    Return ""
                End If
                If Data.wp_DropList.Text Is Nothing Then Data.wp_DropList.Text = ""
                ' SelectedIndex is -1 when nothing is picked. For example, with no selection and
                ' wp_DropList.Text = "Off", the result is "Off".
                If ControlDropList.SelectedIndex > -1 Then
                    If ControlDropList.SelectedItem Is Nothing Then
                        Return Data.wp_DropList.Text
                    Else
                        Return ControlDropList.SelectedItem.ToString
                    End If
                Else
                    Return Data.wp_DropList.Text
                End If
            End If

            If Data.WidgetType = widget_types.HS_ListBox Then
                If ControlListBox Is Nothing Then
                    Return ""
                End If
                If Data.wp_ListBox.Text Is Nothing Then Data.wp_ListBox.Text = ""
                If ControlListBox.SelectedIndex > -1 Then
                    ' A selected slot that holds Nothing falls back to the configured text instead
                    ' of throwing on ToString.
                    If ControlListBox.items(ControlListBox.SelectedIndex) Is Nothing Then
                        Return Data.wp_ListBox.Text
                    Else
                        Return ControlListBox.items(ControlListBox.SelectedIndex).ToString
                    End If
                Else
                    Return Data.wp_ListBox.Text
                End If
            End If
            If Data.WidgetType = widget_types.HS_TextBox Then
                If ControlTextBox Is Nothing Then
                    Return ""
                End If
                If ControlTextBox.Text Is Nothing Then ControlTextBox.Text = ""
                If Data.wp_TextBox.Text Is Nothing Then Data.wp_TextBox.Text = ""
                ' Configured text takes priority over what is typed in the control. Only when the
                ' configured text is blank after trimming, for example "  ", is the control's live
                ' Text returned.
                If Data.wp_TextBox.Text.Trim <> "" Then
                    Return Data.wp_TextBox.Text
                Else
                    Return ControlTextBox.Text
                End If
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Returns the value paired with the selection (SelectValue at the selected index) rather than
    ''' the displayed text. An unselected drop list gives its configured Text, while an unselected
    ''' list box gives "". Any exception during the lookup is swallowed and yields "".
    ''' </summary>
    Friend ReadOnly Property GetTextValueValue() As String
        Get

            Try
                If Data Is Nothing Then Return ""
                If Data.WidgetType = widget_types.HS_DropList Then
                    If ControlDropList Is Nothing Then
                        Return ""
                    Else
                        If ControlDropList.SelectedIndex > -1 Then
                            Return Data.wp_DropList.SelectValue(ControlDropList.SelectedIndex)
                        Else
                            Return Data.wp_DropList.Text
                        End If

                    End If
                End If

                If Data.WidgetType = widget_types.HS_ListBox Then
                    If ControlListBox Is Nothing Then
                        Return ""
                    Else
                        If ControlListBox.SelectedIndex > -1 Then
                            Return Data.wp_ListBox.SelectValue(ControlListBox.SelectedIndex)
                        Else
                            Return ""
                        End If
                    End If
                End If

                Return ""
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Dispose HSButton and all embedded actual UI elements.
    ''' </summary>
    Public Sub DisposeMe()
        ' The teardown order is: timer, browser, RealControl, the mouse-wired controls, the other
        ' controls, the group panel and finally Data. The outer Try ends the sequence silently at
        ' the first exception, leaving later fields as they were.
        Try
            If ImageUpdateTimer IsNot Nothing Then
                Try
                    ImageUpdateTimer.Enabled = False
                    ImageUpdateTimer = Nothing
                Catch ex As Exception
                End Try
            End If

            If BrowserObj IsNot Nothing Then
                BrowserObj.Dispose()
                BrowserObj = Nothing
            End If


            RealControl = Nothing

            ' Each RemoveHandler has its own Try, so failing to detach MouseDown still lets
            ' MouseUp be detached before the control is disposed.
            If ControlButton IsNot Nothing Then
                Try
                    RemoveHandler ControlButton.MouseDown, AddressOf Global_ControlMouseDown
                Catch ex As Exception
                End Try
                Try
                    RemoveHandler ControlButton.MouseUp, AddressOf Global_ControlMouseUp
                Catch ex As Exception
                End Try
                ControlButton.Enabled = False
                ControlButton.Dispose()
                ControlButton = Nothing
            End If
            If ControlLabel IsNot Nothing Then
                Try
                    RemoveHandler ControlLabel.MouseDown, AddressOf Global_ControlMouseDown
                Catch ex As Exception

                End Try
                Try
                    RemoveHandler ControlLabel.MouseUp, AddressOf Global_ControlMouseUp
                Catch ex As Exception

                End Try
                ControlLabel.Enabled = False
                ControlLabel.Dispose()
                ControlLabel = Nothing
            End If
            If ControlPictureBox IsNot Nothing Then
                Try
                    RemoveHandler ControlPictureBox.MouseDown, AddressOf Global_ControlMouseDown
                Catch ex As Exception
                End Try
                Try
                    RemoveHandler ControlPictureBox.MouseUp, AddressOf Global_ControlMouseUp
                Catch ex As Exception
                End Try
                ControlPictureBox.Enabled = False
                ControlPictureBox.Dispose()
                ControlPictureBox = Nothing
            End If

            ' These controls are disabled, disposed and released without any handler removal here.
            If ControlTrackBar IsNot Nothing Then
                ControlTrackBar.Enabled = False
                ControlTrackBar.Dispose()
                ControlTrackBar = Nothing
            End If
            If ControlProgressBar IsNot Nothing Then
                ControlProgressBar.Enabled = False
                ControlProgressBar.Dispose()
                ControlProgressBar = Nothing
            End If
            If ControlFrame IsNot Nothing Then
                ControlFrame.Enabled = False
                ControlFrame.Dispose()
                ControlFrame = Nothing
            End If
            If ControlTextBox IsNot Nothing Then
                ControlTextBox.Enabled = False
                ControlTextBox.Dispose()
                ControlTextBox = Nothing
            End If
            If ControlDropList IsNot Nothing Then
                ControlDropList.Enabled = False
                ControlDropList.Dispose()
                ControlDropList = Nothing
            End If
            If ControlListBox IsNot Nothing Then
                ControlListBox.Enabled = False
                ControlListBox.Dispose()
                ControlListBox = Nothing
            End If
            ' Children are disposed one by one, the collection is cleared, and only then is the
            ' panel itself disposed.
            If ControlGroup IsNot Nothing Then

                If ControlGroup.Controls IsNot Nothing Then
                    Dim VarObject As Object = Nothing
                    For Each VarObject In ControlGroup.Controls

                        ' The Control2 branch is only reached for items that are not
                        ' System.Windows.Forms.Control instances; any other item is left
                        ' undisposed but is still cleared from the collection below.
                        If TypeOf VarObject Is System.Windows.Forms.Control Then
                            Dim Control As System.Windows.Forms.Control = VarObject
                            Control.Enabled = False
                            Control.Dispose()
                        ElseIf TypeOf VarObject Is OpenNETCF.Windows.Forms.Control2 Then
                            Dim Control As OpenNETCF.Windows.Forms.Control2 = VarObject
                            Control.Enabled = False
                            Control.Dispose()
                        End If
                        VarObject = Nothing
                    Next
                    ControlGroup.Controls.Clear()
                End If

                ControlGroup.Enabled = False
                ControlGroup.Dispose()
                ControlGroup = Nothing
            End If

            ' Cleared last because the steps above do not read it; afterwards the read-back
            ' properties return "".
            Data = Nothing

            Try
                Finalize()
            Catch ex As Exception
            End Try

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Creates fresh configuration for the given widget type; the concrete control fields stay
    ''' Nothing until something builds them.
    ''' </summary>
    Sub New(ByVal Widget As widget_types)
        Data = New HSWidgetData(Widget)
    End Sub


    ''' <summary>
    ''' Event-handler form of the refresh. Like ControlRefresh_Util, it skips work while shutting
    ''' down or disconnected and otherwise delegates to ControlRefreshReal.
    ''' </summary>
    Private Sub ControlRefresh(ByVal sender As Object, ByVal e As EventArgs)
        If Util.ShuttingDown Then Exit Sub
        If NetUtil.Connected = False Then Exit Sub

        ControlRefreshReal()
    End Sub

    ''' <summary>
    ''' Non-event entry point for other code in the assembly; it applies the same shutdown and
    ''' connection guard as the event handler.
    ''' </summary>
    Friend Sub ControlRefresh_Util()
        If Util.ShuttingDown Then Exit Sub
        If NetUtil.Connected = False Then Exit Sub

        ControlRefreshReal()
    End Sub

    ''' <summary>
    ''' Refreshes whichever typed controls exist. An exception stops the remaining refreshes, and
    ''' its message is appended to QuaveRel_Exception.log instead of propagating.
    ''' </summary>
    Private Sub ControlRefreshReal()
        Try
            If ControlButton IsNot Nothing Then ControlButton.Refresh()
            If ControlLabel IsNot Nothing Then ControlLabel.Refresh()
            If ControlPictureBox IsNot Nothing Then ControlPictureBox.Refresh()

            If ControlTrackBar IsNot Nothing Then ControlTrackBar.Refresh()
            If ControlProgressBar IsNot Nothing Then ControlProgressBar.Refresh()
            If ControlFrame IsNot Nothing Then ControlFrame.Refresh()
            If ControlTextBox IsNot Nothing Then ControlTextBox.Refresh()
            If ControlDropList IsNot Nothing Then ControlDropList.Refresh()
            If ControlListBox IsNot Nothing Then ControlListBox.Refresh()
            If ControlGroup IsNot Nothing Then ControlGroup.Refresh()
            If ControlGroupMember IsNot Nothing Then
            End If
        Catch ex As Exception
            Util.Log("QuaveRel_Exception.log", "Exception in ControlRefresh: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Shared Methods"


    ''' <summary>
    ''' Both colour arguments are ByRef. A stored 0 counts as unset and is overwritten in the
    ''' caller's storage with DefColor's ARGB value. For example, DataColor 0 with DefColor Black
    ''' becomes -16777216, and ObjColor becomes Black. The stored value 16777215 is mapped to
    ''' Color.Transparent, and any other value goes through Color.FromArgb. If either conversion
    ''' throws, DefColor is used.
    ''' </summary>
    Private Sub SetColor(ByRef DataColor As Integer, ByRef ObjColor As System.Drawing.Color, ByVal DefColor As System.Drawing.Color)
        If DataColor = 0 Then
            DataColor = DefColor.ToArgb
        End If

        If DataColor = 16777215 Then
            Try
                ObjColor = System.Drawing.Color.Transparent
            Catch ex As Exception
                ObjColor = DefColor
            End Try
        Else
            Try
                ObjColor = System.Drawing.Color.FromArgb(DataColor)
            Catch ex As Exception
                ObjColor = DefColor
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads only the DeSelected reference and key settings. Whatever the guard and lookup find,
    ''' the single return statement hands back DefText wrapped in a one-element array.
    ''' </summary>
    Private Function GetStatus_Music_List(ByVal DefText As String) As String()
        Dim X As Integer = Data.HS_Status_Ref_DeSel
        Dim StatusString As String = Data.HS_Status_DeSel_KeyString
        Dim Keynum1 As Integer = Data.HS_Status_DeSel_KeyNum1
        Dim Keynum2 As Integer = Data.HS_Status_DeSel_KeyNum2
        If X = 0 Or Util.Assoc_Music_Control(X) = False Or Util.ShuttingDown Or NetUtil.Connected = False Or Util.HSMusic Is Nothing OrElse Util.HSMusic.Count = 0 Or StatusString Is Nothing Then
        Else
            Dim MI As MusicInfo = Nothing
            MI = Nothing
            MI = Util.GetMusicInfo(StatusString.Trim, Keynum2)
            If MI IsNot Nothing Then
                Select Case X
                    Case util2.Music_Control.Control_PL_Artist
                    Case util2.Music_Control.Control_PL_Album
                    Case util2.Music_Control.Control_PL_Track
                    Case util2.Music_Control.Control_PL_Playlist
                    Case util2.Music_Control.Control_PL_CurrentPlaylist
                End Select
            End If
        End If

        Return New String() {DefText}
    End Function

    ''' <summary>
    ''' Chooses the Selected or DeSelected settings, then routes by association. Device references
    ''' ignore the key values. Thermostat and music-status references pass StatusString with both
    ''' key numbers. The RSS reference passes the URL after ReplacementVars, plus table, item, row
    ''' and credentials. Shutdown, disconnection or a zero reference return DefText, but an
    ''' unrecognised non-zero reference returns "".
    ''' </summary>
    Private Function GetStatus_Text(ByVal DefText As String, ByVal Selected As Boolean) As String
        If DefText Is Nothing Then DefText = ""
        Dim X As Integer
        Dim Keynum1 As Integer
        Dim Keynum2 As Integer
        Dim RSS As String
        Dim Table As String
        Dim Item As String
        Dim RSSRow As Integer
        Dim User As String
        Dim Pass As String
        Dim StatusString As String
        Dim IT As Object = Nothing

        If Util.ShuttingDown Then Return DefText
        If NetUtil.Connected = False Then Return DefText

        If Selected = True Then
            X = Data.HS_Status_Ref_Sel
            StatusString = Data.HS_Status_Sel_KeyString
            Keynum1 = Data.HS_Status_Sel_KeyNum1
            Keynum2 = Data.HS_Status_Sel_KeyNum2
            RSS = Data.RSSURLSel
            Table = Data.RSSTableSel
            Item = Data.RSSItemSel
            RSSRow = Data.RSSRowSel
            User = Data.RSSUserSel
            Pass = Data.RSSPassSel
        Else
            X = Data.HS_Status_Ref_DeSel
            StatusString = Data.HS_Status_DeSel_KeyString
            Keynum1 = Data.HS_Status_DeSel_KeyNum1
            Keynum2 = Data.HS_Status_DeSel_KeyNum2
            RSS = Data.RSSURLDeSel
            Table = Data.RSSTableDeSel
            Item = Data.RSSItemDeSel
            RSSRow = Data.RSSRowDeSel
            User = Data.RSSUserDeSel
            Pass = Data.RSSPassDeSel
        End If

        If X = 0 Then Return DefText

        If Util.Assoc_Device(X) Then
            IT = Util.Get_ItemStatus_to_Object(X, "", 0, 0, StatusType.Status_Text)
            If IT Is Nothing Then Return DefText
            Return IT.ToString

        ElseIf Util.Assoc_Therm(X) Or Util.Assoc_Music_Status(X) Then
            IT = Util.Get_ItemStatus_to_Object(X, StatusString, Keynum1, Keynum2, StatusType.Status_Text)
            If IT Is Nothing Then Return DefText
            Return IT.ToString

        ElseIf util2.RSSDataAssoc = X Then
            IT = Util.Get_ItemStatus_to_Object(X, "", 0, 0, StatusType.Status_Text, util2.ReplacementVars(RSS), Table, Item, RSSRow, User, Pass)
            If IT Is Nothing Then Return DefText
            ' Comparison is case-insensitive, so "WFR Timeout" also falls back to DefText.
            If IT.ToString.ToLower = "wfr timeout" Then Return DefText
            ' A "no row" answer means the configured row index is reset to 0 in Data, so the reset
            ' persists, and the query is retried once. For example, with RSSRowSel = 5 the retry
            ' reads row 0. If the retry also answers "no row", that text itself is returned.
            If IT.ToString.ToLower = "no row" Then
                If Selected = True Then
                    Data.RSSRowSel = 0
                    RSSRow = 0
                Else
                    Data.RSSRowDeSel = 0
                    RSSRow = 0
                End If
                IT = Util.Get_ItemStatus_to_Object(X, "", 0, 0, StatusType.Status_Text, util2.ReplacementVars(RSS), Table, Item, RSSRow, User, Pass)
                If IT Is Nothing Then Return DefText
                If IT.ToString.ToLower = "wfr timeout" Then Return DefText
            End If
            Return IT.ToString
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Uses the same Sel/DeSel selection as GetStatus_Text, always requesting Status_Text. It has
    ''' no RSS route but does accept music-control references. Shutdown, disconnection or a zero
    ''' reference return DefValue, while an unrecognised reference or any exception returns "".
    ''' </summary>
    Private Function GetStatus_ValueString(ByVal DefValue As String, ByVal Selected As Boolean) As String
        Dim X As Integer
        Dim Keynum1 As Integer
        Dim Keynum2 As Integer
        Dim StatusString As String
        Dim IT As Object = Nothing

        If Util.ShuttingDown Then Return DefValue
        If NetUtil.Connected = False Then Return DefValue

        Try
            If Selected = True Then

                X = Data.HS_Status_Ref_Sel
                StatusString = Data.HS_Status_Sel_KeyString
                Keynum1 = Data.HS_Status_Sel_KeyNum1
                Keynum2 = Data.HS_Status_Sel_KeyNum2
            Else
                X = Data.HS_Status_Ref_DeSel
                StatusString = Data.HS_Status_DeSel_KeyString
                Keynum1 = Data.HS_Status_DeSel_KeyNum1
                Keynum2 = Data.HS_Status_DeSel_KeyNum2
            End If
            If X = 0 Then Return DefValue

            If Util.Assoc_Device(X) Then
                IT = Util.Get_ItemStatus_to_Object(X, "", 0, 0, StatusType.Status_Text)
                If IT Is Nothing Then Return DefValue
                Return IT.ToString
            ElseIf Util.Assoc_Therm(X) Then
                IT = Util.Get_ItemStatus_to_Object(X, StatusString, Keynum1, Keynum2, StatusType.Status_Text)
                If IT Is Nothing Then Return DefValue
                Return IT.ToString
            ElseIf Util.Assoc_Music_Status(X) Then
                IT = Util.Get_ItemStatus_to_Object(X, StatusString, Keynum1, Keynum2, StatusType.Status_Text)
                If IT Is Nothing Then Return DefValue
                Return IT.ToString
            ElseIf Util.Assoc_Music_Control(X) Then
                IT = Util.Get_ItemStatus_to_Object(X, StatusString, Keynum1, Keynum2, StatusType.Status_Text)
                If IT Is Nothing Then Return DefValue
                Return IT.ToString
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' RefOverRide replaces only the reference number; the keys and RSS settings still come from
    ''' the Selected or DeSelected set. For example, with Selected False, HS_Status_Ref_DeSel = 0
    ''' and RefOverRide = 12, the lookup runs for 12 instead of returning DefValue. Every failure,
    ''' including an unrecognised reference, ends in DefValue.
    ''' </summary>
    Private Function GetStatus_Value(ByVal DefValue As Double, ByVal Selected As Boolean, Optional ByVal RefOverRide As Integer = 0) As Double
        Dim X As Integer
        Dim Keynum1 As Integer
        Dim Keynum2 As Integer
        Dim StatusString As String
        Dim IT As Object = Nothing

        If Util.ShuttingDown Then Return DefValue
        If NetUtil.Connected = False Then Return DefValue

        Try
            Dim RSS As String
            Dim Table As String
            Dim Item As String
            Dim RSSRow As Integer
            Dim User As String
            Dim Pass As String


            If Selected = True Then

                X = Data.HS_Status_Ref_Sel
                StatusString = Data.HS_Status_Sel_KeyString
                Keynum1 = Data.HS_Status_Sel_KeyNum1
                Keynum2 = Data.HS_Status_Sel_KeyNum2
                RSS = Data.RSSURLSel
                Table = Data.RSSTableSel
                Item = Data.RSSItemSel
                RSSRow = Data.RSSRowSel
                User = Data.RSSUserSel
                Pass = Data.RSSPassSel
            Else
                X = Data.HS_Status_Ref_DeSel
                StatusString = Data.HS_Status_DeSel_KeyString
                Keynum1 = Data.HS_Status_DeSel_KeyNum1
                Keynum2 = Data.HS_Status_DeSel_KeyNum2
                RSS = Data.RSSURLDeSel
                Table = Data.RSSTableDeSel
                Item = Data.RSSItemDeSel
                RSSRow = Data.RSSRowDeSel
                User = Data.RSSUserDeSel
                Pass = Data.RSSPassDeSel
            End If
            If RefOverRide <> 0 Then
                X = RefOverRide
            End If
            If X = 0 Then Return DefValue

            If Util.Assoc_Device(X) Then
                IT = Util.Get_ItemStatus_to_Object(X, "", 0, 0, StatusType.Value)
                If IT Is Nothing Then Return DefValue
                ' CDbl throws on non-numeric results, and the Catch below turns that into
                ' DefValue.
                Return CDbl(IT)
            ElseIf Util.Assoc_Therm(X) Then
                IT = Util.Get_ItemStatus_to_Object(X, StatusString, Keynum1, Keynum2, StatusType.Value)
                If IT Is Nothing Then Return DefValue
                Return CDbl(IT)
            ElseIf Util.Assoc_Music_Status(X) Then
                IT = Util.Get_ItemStatus_to_Object(X, StatusString, Keynum1, Keynum2, StatusType.Value)
                If IT Is Nothing Then Return DefValue
                Return CDbl(IT)
            ElseIf Util.Assoc_Music_Control(X) Then
                IT = Util.Get_ItemStatus_to_Object(X, StatusString, Keynum1, Keynum2, StatusType.Value)
                If IT Is Nothing Then Return DefValue
                Return CDbl(IT)

            ElseIf util2.RSSDataAssoc = X Then
                ' The RSS route asks for text and converts it, so a feed value of "21.5" becomes
                ' 21.5, while text such as "wfr timeout" fails CDbl and yields DefValue.
                IT = Util.Get_ItemStatus_to_Object(X, "", 0, 0, StatusType.Status_Text, util2.ReplacementVars(RSS), Table, Item, RSSRow, User, Pass)
                If IT Is Nothing Then Return DefValue
                Return CDbl(IT)

            Else
                Return DefValue
            End If
        Catch ex As Exception
            Return DefValue
        End Try
    End Function

#End Region

End Class
