Imports System.Xml

Public Class OpenXML

    Public Sub ShowOpen()
        OKToHide = False  'turn off ability to hide
        Me.Show()
    End Sub

    Private Sub butEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butEnd.Click
        ' Abort lets the caller tell End Program apart from Cancel.
        Me.DialogResult = DialogResult.Abort
    End Sub

    Private Sub butCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' A saved configuration is loaded only after the current screens are cleared; a cancel or a
    ''' failure puts them back.
    ''' </summary>
    Private Sub OpenButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenButton.Click
        Dim sFile As String = ""
        Dim theScreenForm As ScreenForm
        Dim colScreenForms As Collection
        Dim ex As Exception
        Try
            OpenFileDialog1.Filter = "QuaveRel Design files (*.xml)|*.xml"

            ' A blank LastProject setting falls back to default.xml as the proposed file name.
            If Settings("LastProject", False, "False").Trim <> "" Then
                sFile = Settings("LastProject", False, "False")
            End If

            If sFile.Trim = "" Then
                sFile = "default.xml"
            End If


            colScreenForms = New Collection
            SyncLock (Util.screenLockObj)
                For Each theScreenForm In Util.ScreenCollection
                    colScreenForms.Add(theScreenForm)
                Next
            End SyncLock
            ' The screen list is emptied before the file dialog opens; the saved copy goes back
            ' below on a cancel or a failure.
            Util.ScreenCollection.Clear()


            OpenFileDialog1.InitialDirectory = WindowsDefaultProjectFolderPath
            OpenFileDialog1.FileName = sFile
            ' Cancel loads nothing.
            If OpenFileDialog1.ShowDialog() <> DialogResult.OK Then Exit Try

            sFile = OpenFileDialog1.FileName
            ' The old project's forms go as well, else Show_Screens would show them again by title.
            gStartup.CloseAllScreens()
            LoadConfigFromFile(sFile, False)


            ' Only reached when loading does not throw; on an error the message shows and this
            ' form stays open.
            Me.DialogResult = DialogResult.OK
        Catch ex

            MsgBox("Error loading project: " & ex.Message)
        End Try
        ' Unless a project was loaded, the current screens go back in place.
        If Me.DialogResult <> DialogResult.OK And Not colScreenForms Is Nothing Then
            Util.ScreenCollection.Clear()
            For Each theScreenForm In colScreenForms
                Util.ScreenCollection.Add(theScreenForm)
            Next
        End If

    End Sub

    Private Sub OpenXML_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        gOpen = Me
    End Sub
End Class
