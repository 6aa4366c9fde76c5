Public Class OpenXML
    Sub ShowOpen()
        OKToHide = False 'This form is to stay up until a button is explicitly pressed
        Me.Show()
    End Sub

    Private Sub butEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butEnd.Click
        ' Abort marks End Program, so the caller can tell it apart from Cancel.
        Me.DialogResult = Windows.Forms.DialogResult.Abort
    End Sub
    Private Sub butCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub OpenButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenButton.Click
        Dim path As String = ""

        Try
            OpenFileDialog1.Filter = "QuaveRel Design files (*.xml)|*.xml"
            ' Preselect the last project, or default.xml when the setting is blank.
            If Settings("LastProject", False, "False").Trim <> "" Then path = Settings("LastProject", False, "False")
            If path.Trim = "" Then path = "default.xml"

            'Blow away the screenCollection object
            'since it sometimes gets screwed up

            'Remember them FIRST
            Dim tmpColl As New Collection
            ' Copy the screens while holding screenLockObj, so the list cannot change during the
            ' loop.
            SyncLock Util.screenLockObj
                For Each sf As ScreenForm In Util.ScreenCollection
                    tmpColl.Add(sf)
                Next

            End SyncLock
            ' The clear runs before the dialog opens, so the screen list stays empty if the load
            ' below throws.
            Util.ScreenCollection.Clear()
            ' The dialog starts in the folder of the running executable.
            OpenFileDialog1.InitialDirectory = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName)
            OpenFileDialog1.FileName = path
            ' Cancel loads nothing: the remembered screens go back and this form stays up.
            If OpenFileDialog1.ShowDialog() <> Windows.Forms.DialogResult.OK Then
                For Each sf As ScreenForm In tmpColl
                    Util.ScreenCollection.Add(sf)
                Next
                Exit Sub
            End If

            path = OpenFileDialog1.FileName
            gStartup.CloseAllScreens()
            LoadConfigFromFile(path, False)
            ' OK is set only when LoadConfigFromFile returns without throwing. On error the form
            ' stays up with no result.
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Catch ex As Exception
            MsgBox("Error loading project: " & ex.Message)
        End Try
    End Sub

    Private Sub OpenXML_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        gOpen = Me
    End Sub
End Class
