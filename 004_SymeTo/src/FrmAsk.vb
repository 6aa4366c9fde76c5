''' <summary>
''' Two-button dialog where Button1 sets DialogResult to Yes and Button2 to No, which closes a form
''' shown with ShowDialog and returns that value to the caller.
''' </summary>
Public Class FrmAsk

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.DialogResult = Windows.Forms.DialogResult.Yes
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.DialogResult = Windows.Forms.DialogResult.No
    End Sub

End Class
