' Example: an HSColor on a form; the label shows the colour that ColorChanged reports.
Module Example
    Sub Main()
        Dim f As New Form With {.Text = "HSColor example", .ClientSize = New Size(260, 90)}
        Dim pick As New HSColor.HSColor With {.Location = New Point(10, 10), .Size = New Size(120, 30)}
        Dim lbl As New Label With {.Location = New Point(10, 55), .AutoSize = True, .Text = "No colour yet"}
        AddHandler pick.ColorChanged, Sub(c) lbl.Text = "ColorChanged: " & c.ToString()
        f.Controls.Add(pick)
        f.Controls.Add(lbl)
        pick.Color = Color.SeaGreen
        Application.Run(f)
    End Sub
End Module
