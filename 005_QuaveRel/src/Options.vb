' Shows the current root path in a label when the form loads and lets the user replace it through
' a folder browser. RootPathEntered reads back whatever the label holds, and the OK and Cancel
' buttons set the dialog result and close the form.
Imports VB = Microsoft.VisualBasic

Public Class Options

    ''' <summary>
    ''' Gives the loaded RootPath until a folder is picked in the browser.
    ''' </summary>
    Public ReadOnly Property RootPathEntered() As String
        Get
            Return lblRootPath.Text
        End Get
    End Property

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub


    Private Sub Options_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        lblRootPath.Text = RootPath

    End Sub

  
    Private Sub butRootPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butRootPath.Click
        ' An error while preparing the start folder is ignored, and the browser still opens.
        Try
            Dim sDefaultPath As String = RootPath
            ' Nothing becomes an empty string so the Trim test below cannot fail on a null.
            If sDefaultPath Is Nothing Then sDefaultPath = ""

            ' A blank or missing root path starts the browser in QuaveRel\Skins under the user's
            ' Documents folder.
            If sDefaultPath.Trim = "" Then
                sDefaultPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\QuaveRel\Skins"
            End If

            If sDefaultPath Is Nothing Then sDefaultPath = ""

            FBD.SelectedPath = sDefaultPath
        Catch ex As Exception
        End Try

        If FBD.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' The chosen folder is saved by the caller on OK, so Cancel discards it.
            lblRootPath.Text = FBD.SelectedPath
        End If

    End Sub
End Class
