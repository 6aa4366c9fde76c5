Partial Module Util

    ''' <summary>
    ''' Locks the screens at the position of the screen the menu came from (LockTop, LockLeft), or
    ''' unlocks them.
    ''' </summary>
    Public Sub MHandler_ClientPosition(ByVal sender As Object, ByVal e As EventArgs)
        Dim f As Control = CType(sender, MenuItem).GetContextMenu.SourceControl
        Select Case MsgBox("Lock the screens at this position?" & vbNewLine & "No unlocks them.", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "Client Position")
            Case MsgBoxResult.Yes
                Settings("LockTop") = f.Top.ToString
                Settings("LockLeft") = f.Left.ToString
                Settings("LockPosition") = "True"
            Case MsgBoxResult.No
                Settings("LockPosition") = "False"
        End Select
    End Sub
End Module
