' Applies the selected or unselected look to an HSButton's control, and each of the two routines
' handles one kind of control. Select_Button styles the HSLabel in ControlButton from
' Data.wp_Button, and Select_Image fills the HSImage in ControlPictureBox from Data.wp_Image. Both
' do nothing once Util.ShuttingDown is set. Both call Check_ActsAsOne before touching the control.
' Both pick the property set from the Selected flag, then let the matching status type
' (HS_Status_Type_Sel or HS_Status_Type_DeSel) override the text or image. Select_Image keeps
' built images in SelectedImage and UnSelectedImage, so later calls reuse them instead of building
' again.
Imports System.Drawing.Design
Imports System.Net.Sockets
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Math
Imports System.Windows.Forms
Imports System.Drawing

Partial Public Class HSButton



	''' <summary>
	''' Restyles the label in full on every call. It sets the font, text, colours and background
	''' from the selected or plain properties, and the status value can then replace the text or
	''' background image. Nothing happens when ControlButton is Nothing.
	''' </summary>
	Private Sub Select_Button(ByVal Selected As Boolean)
		If Util.ShuttingDown Then Exit Sub

		Dim Y As Integer
		Dim X As Integer
		Dim myLabel As HSLabel
		Dim myfont As Font
		Dim myImage As Image
		Try
			Check_ActsAsOne(Selected)

			If ControlButton IsNot Nothing Then

				myLabel = ControlButton

                With Data.wp_Button
                    myLabel.SuspendLayout()

                    ' Both branches follow the same steps with different properties. A change to
                    ' one branch usually needs the same change in the other.
                    If Selected Then
                        myfont = New Font(.FontNameSelected, .FontSizeSelected, .FontStyleSelected)
                        ReplaceFont(myLabel, myfont)
                        myLabel.Text = .Text
                        ' SetColor is given Color.Black for the fore colour and Color.Gray for the
                        ' back colour as its third argument, in both states.
                        SetColor(.FontColorSelected, myLabel.ForeColor, Color.Black)
                        SetColor(.BackColorSelected, myLabel.BackColor, Color.Gray)
                        Util.SetImage(.BackImageFileSelected, myLabel.BackgroundImage)

                        ' This runs after the plain text and background image are set, so a status
                        ' type replaces them. For example, Status_Text turns .Text into
                        ' GetStatus_Text's result. Any other status type keeps .Text as it is.
                        Select Case Data.HS_Status_Type_Sel
                            Case StatusType.Status_Text
                                myLabel.Text = GetStatus_Text(.Text, Selected)
                            Case StatusType.Status_Image
                                myImage = Nothing
                                myImage = GetStatus_Image(myLabel.BackgroundImage, Selected, False)
                                myLabel.BackgroundImage = myImage
                            Case StatusType.Value
                                myLabel.Text = GetStatus_ValueString(.Text, Selected)
                            Case Else

                        End Select
                    Else
                        myfont = New Font(.FontName, .FontSize, .FontStyle)
                        ReplaceFont(myLabel, myfont)
                        myLabel.Text = .Text
                        SetColor(.FontColor, myLabel.ForeColor, Color.Black)
                        SetColor(.BackColor, myLabel.BackColor, Color.Gray)
                        Util.SetImage(.BackImageFile, myLabel.BackgroundImage)
                        Select Case Data.HS_Status_Type_DeSel
                            Case StatusType.Status_Text
                                myLabel.Text = GetStatus_Text(.Text, Selected)
                            Case StatusType.Status_Image
                                myImage = Nothing
                                ' Data.MyName is set to a single space when it is Nothing, before
                                ' the unselected status image is fetched. The selected branch does
                                ' not do this.
                                If Data.MyName Is Nothing Then Data.MyName = " "
                                myImage = GetStatus_Image(myLabel.BackgroundImage, Selected, False)
                                myLabel.BackgroundImage = myImage
                            Case StatusType.Value
                                myLabel.Text = GetStatus_ValueString(.Text, Selected)
                        End Select
                    End If

                    ' Layout stays suspended from before the font change until here, so the new
                    ' font, text and colours take effect in one layout pass. Refresh and DoEvents
                    ' then repaint the label at once rather than waiting for the message loop.
                    myLabel.ResumeLayout()
                End With


                myLabel.Refresh()


				Application.DoEvents()
				X = myLabel.Left
				Y = myLabel.Top
			End If
		Catch ex As Exception
            ' Errors are shown in a message box with the Selected flag, not rethrown, so the
            ' caller carries on after a failed restyle.
            MsgBox("Exception selecting button (" + Selected.ToString + "/" + Erl.ToString + "): " + ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Sets the picture box's back colour, image and size from Data.wp_Image for the given state,
	''' and starts or stops the refresh timer for video. Nothing happens when ControlPictureBox is
	''' Nothing.
	''' </summary>
	Private Sub Select_Image(ByVal Selected As Boolean)
		If Util.ShuttingDown Then Exit Sub
		Dim myPictureBox As HSImage
		Try
			Check_ActsAsOne(Selected)

			If ControlPictureBox IsNot Nothing Then

				myPictureBox = ControlPictureBox

				' With NoPress set, a select request clears IsSelected and returns before any
				' image, size or timer change, so the control keeps its unselected look.
				If Selected And Data.wp_Image.NoPress Then
					IsSelected = False
					Exit Sub
				End If

                With Data.wp_Image
                    If Selected Then


                        SetColor(.BackColorSelected, myPictureBox.BackColor, Color.Gray)
                        Select Case Data.HS_Status_Type_Sel
                            Case StatusType.Status_Image
                                Try
                                    ' A status reference above zero makes GetStatus_Image return a
                                    ' file name (third argument True), which is built through
                                    ' PreBuildImage. Otherwise it returns an Image, which is used
                                    ' only when it is not Nothing, so the current image stays in
                                    ' place. Errors in either path are swallowed.
                                    If Data.HS_Status_Ref_Sel > 0 Then
                                        Dim myImageFile As String = GetStatus_Image(myPictureBox.Image, Selected, True)
                                        NetUtil.PreBuildImage(Util.GF(myImageFile), .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColorSelected, myPictureBox.Image)
                                    Else
                                        Dim tempImage As Image = GetStatus_Image(myPictureBox.Image, Selected, False)
                                        If tempImage IsNot Nothing Then myPictureBox.Image = tempImage
                                    End If
                                Catch exStatusBmp As Exception
                                    'Status bitmap trouble
                                End Try
                            Case Else
                                myPictureBox.ImageFile = .ImageFileSelected
                                ' A local file is built once and kept in SelectedImage. Later
                                ' selections show the cached image and do not read the file again.
                                If .ImageFileSelected <> "" Then
                                    If SelectedImage Is Nothing Then
                                        SelectedImage = NetUtil.PreBuildImage(Util.GF(.ImageFileSelected), .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColorSelected, myPictureBox.Image)
                                    Else
                                        myPictureBox.Image = SelectedImage
                                    End If
                                ElseIf .ImageFileSelectedURL <> "" Then
                                    ' The URL is expanded first, and the image is rebuilt when
                                    ' there is no cache or when the expanded URL differs from
                                    ' SelectedImageURL. So a replacement variable that changes the
                                    ' URL brings a fresh image, while an unchanged URL reuses the
                                    ' cache.
                                    Dim url As String = util2.ReplacementVars(.ImageFileSelectedURL)
                                    If SelectedImage Is Nothing Or SelectedImageURL <> url Then
                                        SelectedImage = NetUtil.PreBuildImage(url, .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColorSelected, myPictureBox.Image)
                                        SelectedImageURL = url
                                    Else
                                        myPictureBox.Image = SelectedImage
                                    End If
                                Else
                                    ' With no file and no URL, the picture box is left empty.
                                    myPictureBox.Image = Nothing
                                End If

                                ' A zero width or height is replaced by the image's size and
                                ' written back to Data.wp_Image, so later calls keep it. For
                                ' example, Width 0 with a 64×48 image gives Width 64 and Height
                                ' 48, and the box is then sized to that.
                                If (.Width = 0 Or .Height = 0) AndAlso myPictureBox.Image IsNot Nothing Then
                                    .Width = myPictureBox.Image.Width
                                    .Height = myPictureBox.Image.Height
                                End If

                        End Select

                        myPictureBox.Width = .Width
                        myPictureBox.Height = .Height
                    Else
                        SetColor(.BackColor, myPictureBox.BackColor, Color.Gray)
                        Select Case Data.HS_Status_Type_DeSel
                            Case StatusType.Status_Image
                                Try
                                    ' This mirrors the selected status path, but it uses the
                                    ' unselected reference and .BackColor. It still passes
                                    ' .ImageFormatSelected as the format.
                                    If Data.HS_Status_Ref_DeSel > 0 Then
                                        Dim myImageFile As String = GetStatus_Image(myPictureBox.Image, Selected, True)
                                        If myImageFile.ToLower.EndsWith(".gif") Then
                                            ' GIF status images are loaded straight from file
                                            ' rather than prebuilt, through a stream of the file
                                            ' that stays open for the animation.
                                            myPictureBox.Image = Image.FromStream(IO.File.OpenRead(Util.GF(myImageFile)))
                                        Else
                                            NetUtil.PreBuildImage(Util.GF(myImageFile), .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColor, myPictureBox.Image)
                                        End If
                                    Else
                                        Dim tempImage As Image = GetStatus_Image(myPictureBox.Image, Selected, False)
                                        If tempImage IsNot Nothing Then myPictureBox.Image = tempImage
                                    End If
                                Catch exStatusBmp As Exception
                                    'Status bitmap trouble
                                End Try
                            Case Else
                                myPictureBox.ImageFile = .ImageFile
                                If .ImageFile <> "" Then
                                    ' A file path that starts with "http" is not loaded while the
                                    ' control is hidden, and the current image stays as it is.
                                    If .ImageFile.ToLower.StartsWith("http") And Not ControlPictureBox.Visible Then
                                    Else
                                        If UnSelectedImage Is Nothing Then
                                            UnSelectedImage = NetUtil.PreBuildImage(Util.GF(.ImageFile), .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColor, myPictureBox.Image)
                                        Else
                                            myPictureBox.Image = UnSelectedImage
                                        End If
                                    End If
                                ElseIf .ImageFileURL <> "" Then
                                    ' Video sources skip image building here. The update timer
                                    ' below handles them instead.
                                    If Not ._IsVideo Then
                                        Dim url As String = util2.ReplacementVars(.ImageFileURL)
                                        If UnSelectedImage Is Nothing Or UnSelectedImageURL <> url Then
                                            UnSelectedImage = NetUtil.PreBuildImage(url, .Left, .Top, .Width, .Height, MyParent, .ImageFormatSelected, .BackColor, myPictureBox.Image)
                                            UnSelectedImageURL = url
                                        Else
                                            myPictureBox.Image = UnSelectedImage
                                        End If
                                    End If
                                Else
                                    myPictureBox.Image = Nothing
                                End If
                                If (.Width = 0 Or .Height = 0) AndAlso myPictureBox.Image IsNot Nothing Then
                                    .Width = myPictureBox.Image.Width
                                    .Height = myPictureBox.Image.Height
                                End If

                        End Select

                        ' Only the unselected state applies AlphaValue. A selected image keeps
                        ' whatever Alpha was set before.
                        myPictureBox.Alpha = .AlphaValue
                        myPictureBox.Width = .Width
                        myPictureBox.Height = .Height
                    End If
                End With

                ' The timer is changed only when its state differs from _IsVideo. A video source
                ' gets a 100 ms interval and the timer is turned on. A non-video source turns it
                ' off. Repeated calls in the same state leave a running timer alone.
                If ImageUpdateTimer.Enabled <> Data.wp_Image._IsVideo Then
                    ImageUpdateTimer.Interval = 100
                    ImageUpdateTimer.Enabled = Data.wp_Image._IsVideo
                End If


			End If
        Catch ex As Exception
            ' Errors outside the status-image blocks end up here and are reported in a message box
            ' with the Selected flag, not rethrown.
            MsgBox("Exception selecting image (" + Selected.ToString + "/" + Erl.ToString + "): " + ex.Message)
        End Try
    End Sub

End Class
