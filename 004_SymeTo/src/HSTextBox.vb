''' <summary>
''' Text box widget: a plain WinForms text box; HSButton feeds its TextChanged to MeValueChange.
''' </summary>
Public Class HSTextBox
    Inherits System.Windows.Forms.TextBox
End Class
