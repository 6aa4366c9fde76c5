' Stand-in for the Windows Media Player control that QuaveRel's PlayAudio makes with
' CreateObject("WMPlayer.ocx") (a COM control, Windows only; QuaveRel compiles this file, so
' CreateObject finds it by its ProgId). It plays what System.Media can play (WAV files) and keeps
' the player's playstate: 3 while playing, 1 when stopped, 10 when it can't play the file (no
' decoder here for MP3 and the like).
<Runtime.InteropServices.ProgId("WMPlayer.ocx")>
Public Class WMPlayer
    Private _URL As String = ""
    Public playstate As Integer = 10

    Public Property URL As String
        Get
            Return _URL
        End Get
        Set(ByVal value As String)
            _URL = value
            Dim sound As New System.Media.SoundPlayer(value)
            Try
                sound.Load()
            Catch ex As Exception
                playstate = 10
                Exit Property
            End Try
            playstate = 3
            Dim t As New Threading.Thread(Sub()
                                              Try
                                                  sound.PlaySync()
                                              Catch ex As Exception
                                              End Try
                                              playstate = 1
                                          End Sub)
            t.IsBackground = True
            t.Start()
        End Set
    End Property
End Class
