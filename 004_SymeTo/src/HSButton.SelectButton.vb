' Applies the selected or unselected look to an HSButton, whether it is shown as a button control
' or as a picture box. Both methods return at once during shutdown, then call Check_ActsAsOne with
' the new state, then copy the matching set of properties from Data.wp_Button or Data.wp_Image
' onto the control. A status type chosen separately for each state can then replace the text or
' image with a status value. The picture box path keeps built images in SelectedImage and
' UnSelectedImage, with their URLs, and reuses them until the URL changes; it also runs
' ImageUpdateTimer for video images.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Imaging
Partial Class HSButton

    ''' <summary>
    ''' Does nothing past Check_ActsAsOne when ControlButton is Nothing. Static font, text, colours
    ''' and background image are set first, and a status type may then overwrite the text or image,
    ''' so the status always wins over the configured value.
    ''' </summary>
    Private Sub Select_Button(ByVal Selected As Boolean)
        ' Returns before Check_ActsAsOne and before any control is touched while the utility flag
        ' reports shutdown.
        If Util.ShuttingDown Then Exit Sub

0:      Try
1:          Check_ActsAsOne(Selected)

2:          If ControlButton Is Nothing = False Then
3:              With ControlButton
4:                  With Data.wp_Button
5:                      ControlButton.SuspendLayout()
6:                      If Selected = True Then
                            ' A new Font is built on every call from the selected name, size and
                            ' style, and ReplaceFont puts it on the control.
                            Dim Fontx As New Font(.FontNameSelected, .FontSizeSelected, .FontStyleSelected)
                            ReplaceFont(ControlButton, Fontx)
                            ' The configured text goes on first, so a status type that matches no
                            ' Case below leaves this text showing.
                            ControlButton.Text = .Text
                            SetColor(.FontColorSelected, ControlButton.ForeColor, Color.Black)
                            SetColor(.BackColorSelected, ControlButton.BackColor, Color.Gray)
                            Util.SetImage(.BackImageFileSelected, ControlButton.BackgroundImage)
                            ' The selected-state status type decides the override: Status_Text and
                            ' Value rebuild the text from .Text, and Status_Image swaps the
                            ' background image, using the one just set as input.
                            Select Case Data.HS_Status_Type_Sel
                                Case StatusType.Status_Text
                                    ControlButton.Text = GetStatus_Text(.Text, Selected)
                                Case StatusType.Status_Image
                                    Dim myImage As Image = Nothing
                                    ' With False as the third argument the result is used as an
                                    ' Image; Select_Image passes True where it needs a file name
                                    ' string instead.
                                    myImage = GetStatus_Image(ControlButton.BackgroundImage, Selected, False)
                                    ControlButton.BackgroundImage = myImage
                                Case StatusType.Value
                                    ControlButton.Text = GetStatus_ValueString(.Text, Selected)
                            End Select
                        Else
                            'DeSelected
                            Dim Fontx As New Font(.FontName, .FontSize, .FontStyle)
                            ReplaceFont(ControlButton, Fontx)
                            ControlButton.Text = .Text
                            SetColor(.FontColor, ControlButton.ForeColor, Color.Black)
                            SetColor(.BackColor, ControlButton.BackColor, Color.Gray)
                            Util.SetImage(.BackImageFile, ControlButton.BackgroundImage)
                            ' Same dispatch as the selected branch, but driven by the unselected
                            ' status type, with Selected passed as False.
                            Select Case Data.HS_Status_Type_DeSel
                                Case StatusType.Status_Text
                                    ControlButton.Text = GetStatus_Text(.Text, Selected)
                                Case StatusType.Status_Image
                                    Dim myImage As Image = Nothing
                                    ' Only this unselected image path makes sure MyName is not
                                    ' Nothing, setting it to a single space before the status
                                    ' image is looked up.
                                    If Data.MyName Is Nothing = True Then
                                        Data.MyName = " "
                                    End If
                                    myImage = GetStatus_Image(ControlButton.BackgroundImage, Selected, False)
                                    ControlButton.BackgroundImage = myImage
                                Case StatusType.Value
                                    ControlButton.Text = GetStatus_ValueString(.Text, Selected)
                            End Select
                        End If
7:                      ControlButton.ResumeLayout()
                    End With
8:                  ControlButton.Refresh()
9:                  Application.DoEvents()
10:                 Dim X, Y As Integer
11:                 X = .Left
12:                 Y = .Top

13:             End With
            End If
        Catch ex As Exception
            ' The error is shown and then swallowed, so the caller carries on. Erl gives the last
            ' numbered label reached (0 to 13), which tells which step failed, and the Selected
            ' flag tells which branch it was in.
            MsgBox("Exception selecting button (" & Selected.ToString & "/" & Erl.ToString & "): " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Picture box counterpart of Select_Button. It chooses the selected or unselected image from a
    ''' status lookup, a local file or a URL, sizes the control, and turns the video refresh timer
    ''' on or off.
    ''' </summary>
    Private Sub Select_Image(ByVal Selected As Boolean)
        If Util.ShuttingDown Then Exit Sub

0:      Try
1:          Check_ActsAsOne(Selected)

2:          If ControlPictureBox Is Nothing = False Then
3:              With ControlPictureBox
                    ' An image marked NoPress refuses selection: IsSelected is forced False and
                    ' the method returns before any colour, image, size or timer change, even
                    ' though Check_ActsAsOne has already run.
                    If Selected = True And Data.wp_Image.NoPress Then
                        IsSelected = False
                        Exit Sub
                    End If
                    With Data.wp_Image
                        If Selected = True Then
                            'Is Selected
                            SetColor(.BackColorSelected, ControlPictureBox.BackColor, Color.Gray)
                            Select Case Data.HS_Status_Type_Sel
                                Case StatusType.Status_Image
                                    ' Any failure while getting the status image is ignored, so
                                    ' the control is still sized from .Width and .Height
                                    ' afterwards.
                                    Try
                                        ' A positive status reference means GetStatus_Image
                                        ' returns a file name, which goes through Util.GF into
                                        ' PreBuildImage along with the current image. Otherwise an
                                        ' Image is returned and used directly, and the current
                                        ' picture is kept if it is Nothing.
                                        If Data.HS_Status_Ref_Sel > 0 Then
                                            Dim myImageFile As String = GetStatus_Image(ControlPictureBox.Image, Selected, True)
                                            NetUtil.PreBuildImage(Util.GF(myImageFile), .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColorSelected, ControlPictureBox.Image)
                                        Else
                                            Dim tempImage As Image = GetStatus_Image(ControlPictureBox.Image, Selected, False)
                                            If tempImage Is Nothing Then
                                            Else
                                                ControlPictureBox.Image = tempImage
                                            End If
                                        End If
                                    Catch
                                    End Try
                                Case Else
                                    ' ImageFile is recorded on the control whichever source below
                                    ' ends up supplying the picture.
                                    ControlPictureBox.ImageFile = .ImageFileSelected
                                    ' Sources are tried in order: the local file, then the URL,
                                    ' and with neither the picture is cleared.
                                    If .ImageFileSelected = "" = False Then
                                        ' The first call builds the image and stores it in
                                        ' SelectedImage; later calls show that stored image
                                        ' without building it again, for as long as it exists.
                                        If SelectedImage Is Nothing Then
                                            SelectedImage = NetUtil.PreBuildImage(Util.GF(.ImageFileSelected), .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColorSelected, ControlPictureBox.Image)
                                        Else
                                            ControlPictureBox.Image = SelectedImage
                                        End If
                                    ElseIf .ImageFileSelectedURL = "" = False Then
                                        ' The URL is expanded through ReplacementVars on each
                                        ' call, and the image is rebuilt only when the expanded
                                        ' URL differs from the last one. For example, a variable
                                        ' that changes the result from a ?v=1 address to a ?v=2
                                        ' address forces a rebuild; an unchanged URL shows the
                                        ' stored image.
                                        Dim url As String = util2.ReplacementVars(.ImageFileSelectedURL)
                                        If SelectedImage Is Nothing Or SelectedImageURL <> url Then
                                            SelectedImage = NetUtil.PreBuildImage(url, .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColorSelected, ControlPictureBox.Image)
                                            SelectedImageURL = url
                                        Else
                                            ControlPictureBox.Image = SelectedImage
                                        End If
                                    Else
                                        ControlPictureBox.Image = Nothing
                                    End If
                                    ' A zero width or height in the settings is replaced by the
                                    ' image's own size and written back into Data.wp_Image, so
                                    ' later calls keep it. For example, Width 0 and Height 50 with
                                    ' a 120x80 image becomes 120x80, because both values are
                                    ' overwritten.
                                    If (.Width = 0 Or .Height = 0) AndAlso ControlPictureBox.Image Is Nothing = False Then
                                        .Width = ControlPictureBox.Image.Width
                                        .Height = ControlPictureBox.Image.Height
                                    End If
                            End Select
                            ' Sizing runs after every source path, including the status image
                            ' paths, which do not fill in zero sizes.
                            ControlPictureBox.Width = .Width
                            ControlPictureBox.Height = .Height
                        Else
                            'DeSelected
                            SetColor(.BackColor, ControlPictureBox.BackColor, Color.Gray)
                            Select Case Data.HS_Status_Type_DeSel
                                Case StatusType.Status_Image
                                    Try
                                        If Data.HS_Status_Ref_DeSel > 0 Then
                                            Dim myImageFile As String = GetStatus_Image(ControlPictureBox.Image, Selected, True)
                                            NetUtil.PreBuildImage(Util.GF(myImageFile), .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColor, ControlPictureBox.Image)
                                        Else
                                            Dim tempImage As Image = GetStatus_Image(ControlPictureBox.Image, Selected, False)
                                            If tempImage Is Nothing Then
                                            Else
                                                ControlPictureBox.Image = tempImage
                                            End If
                                        End If
                                    Catch
                                    End Try
                                Case Else
                                    ControlPictureBox.ImageFile = .ImageFile
                                    If .ImageFile = "" = False Then
                                        ' A local entry that starts with http is not loaded while
                                        ' the picture box is hidden, so the current picture stays;
                                        ' a later unselect call made while the box is visible
                                        ' loads it.
                                        If .ImageFile.ToLower.StartsWith("http") = True And ControlPictureBox.Visible = False Then
                                        Else
                                            If UnSelectedImage Is Nothing Then
                                                UnSelectedImage = NetUtil.PreBuildImage(Util.GF(.ImageFile), .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColor, ControlPictureBox.Image)
                                            Else
                                                ControlPictureBox.Image = UnSelectedImage
                                            End If
                                        End If
                                    ElseIf .ImageFileURL = "" = False Then
                                        ' Video URLs are not built here; the timer below refreshes
                                        ' those.
                                        If ._IsVideo = False Then
                                            Dim url As String = util2.ReplacementVars(.ImageFileURL)
                                            If UnSelectedImage Is Nothing Or UnSelectedImageURL <> url Then
                                                UnSelectedImage = NetUtil.PreBuildImage(url, .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColor, ControlPictureBox.Image)
                                                UnSelectedImageURL = url
                                            Else
                                                ControlPictureBox.Image = UnSelectedImage
                                            End If
                                        End If
                                    Else
                                        ControlPictureBox.Image = Nothing
                                    End If
                                    If (.Width = 0 Or .Height = 0) AndAlso ControlPictureBox.Image Is Nothing = False Then
                                        .Width = ControlPictureBox.Image.Width
                                        .Height = ControlPictureBox.Image.Height
                                    End If
                            End Select
                            ' Alpha is applied only in the unselected state; selecting keeps
                            ' whatever alpha the control already has.
                            ControlPictureBox.Alpha = .AlphaValue
                            ControlPictureBox.Width = .Width
                            ControlPictureBox.Height = .Height
                        End If
                    End With
                    ' The timer runs exactly when the image is a video. The 100 ms interval is set
                    ' only when that state flips, so repeated calls do not restart a timer that is
                    ' already running.
                    If ImageUpdateTimer.Enabled <> Data.wp_Image._IsVideo Then
                        ImageUpdateTimer.Interval = 100
                        ImageUpdateTimer.Enabled = Data.wp_Image._IsVideo
                    End If

                End With
            End If
        Catch ex As Exception
            ' Same handling as the button method: the message shows the Selected flag and the Erl
            ' label step, and the exception goes no further.
            MsgBox("Exception selecting image (" & Selected.ToString & "/" & Erl.ToString & "): " & ex.Message)
        End Try
    End Sub

End Class
