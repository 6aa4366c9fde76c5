''' <summary>
''' Holds one screen's data, control list, background and optional live form; instances are kept in
''' Util.ScreenCollection.
''' </summary>
Public Class ScreenForm
    Public ScreenData As ScreenData
    Public HSControls As New ArrayList
    Public backgroundImage As System.Drawing.Image
    Public BackgroundImageLayout As Integer

    Public ActiveForm As ScreenFormReal = Nothing
    Public SFDevicesUsed As New SortedList

End Class
