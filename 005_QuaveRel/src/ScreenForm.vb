Imports System.Collections.Generic
Imports System.Drawing.Image

''' <summary>
''' One screen's data, controls and background; ActiveForm stays Nothing until a live form is
''' assigned.
''' </summary>
Public Class ScreenForm

    Public ScreenData As ScreenData
    Public HSControls As New ArrayList

    Public backgroundImage As Image
    Public BackgroundImageLayout As Integer
    Public ActiveForm As ScreenFormReal = Nothing

    Public SFDevicesUsed As New SortedList    'the name is the Key, name and is the Value,  Interface + "-" +  "P" + port + "-"  + "S" + subaddress + "-" + "L" + "Load"


End Class
