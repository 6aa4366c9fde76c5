''' <summary>
''' Moves each of a fixed set of configuration XML files in a project folder under the user's
''' Documents aside by copying it to a ".bak.xml" name and then deleting it. It shows one notice if
''' any were backed up, then ends the program. The path and count fields carry state from the load
''' handler into every BackUpFile call.
''' </summary>
Public Class Form1
    Dim path As String
    Dim count As Integer

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        path = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\My QuaveRel Projects"
        BackUpFile("Android-480x800.xml")
        BackUpFile("Android-480x854.xml")
        BackUpFile("iPad.xml")
        BackUpFile("iPad2.xml")
        BackUpFile("iPhone.xml")
        BackUpFile("iPhone2.xml")
        BackUpFile("SampleBlue800x600.xml")
        BackUpFile("SampleBlue1024x768.xml")
        BackUpFile("standard 800x480.xml")

        If count > 0 Then
            MsgBox("Your original QuaveRel configurations have been backed up and updated ones will be installed.", MsgBoxStyle.Information, "Configuration Backup")
        End If

        End

    End Sub

    Private Sub BackUpFile(ByVal fname As String)
        Dim file As String
        ' Lowercasing makes "iPad.xml" give "...\ipad.xml" and a backup named "...\ipad.bak.xml".
        file = (path & "\" & fname).ToLower
        If (IO.File.Exists(file)) Then
            count = count + 1
            Try
                ' File.Copy without overwrite throws if the target exists, so any old backup is
                ' removed first.
                IO.File.Delete(file.Replace(".xml", ".bak.xml"))
            Catch ex As Exception
            End Try
            Try
                IO.File.Copy(file, file.Replace(".xml", ".bak.xml"))
            Catch ex As Exception
                ' Not backed up: the original stays and is not counted in the message.
                count = count - 1
                Exit Sub
            End Try
            Try
                ' Reached only after a successful copy, so the original is never lost.
                IO.File.Delete(file)
            Catch ex As Exception
            End Try
        End If

    End Sub
End Class
