Option Strict Off
Option Explicit On

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text


''' <summary>
''' Joins the SSDP multicast group and polls it from a UI timer, storing in BravoBexIP the host
''' taken from the LOCATION header of a reply whose SERVER header names the wanted server.
''' StartListening must run before the timer ticks, and StopListening closes the sockets.
''' </summary>
Public Class UPNP
    Public BravoBexIP As String

    Dim udc As UdpClient
    Dim m_GroupAddress As IPAddress
    Dim m_LocalHost As IPHostEntry
    Dim m_RemoteEP As IPEndPoint
    Dim Listener As Socket
    Private WithEvents UPNPTimer As New System.Windows.Forms.Timer

    Const BUF_SIZE As Integer = 1024

    Public Sub StartListening()
        Try
            m_GroupAddress = IPAddress.Parse("239.255.255.250")
            m_RemoteEP = New IPEndPoint(m_GroupAddress, 1900)

            Listener = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Listener.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)

            Listener.Bind(New IPEndPoint(IPAddress.Any, 1900))

            Dim multicastOption As New MulticastOption(m_GroupAddress)
            Listener.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership, multicastOption)

            udc = New UdpClient
            UPNPTimer.Interval = 500
            UPNPTimer.Enabled = True

        Catch ex As Exception

        End Try
    End Sub
    Public Sub StopListening()
        Try
            UPNPTimer.Enabled = False
            Listener.Close()
            udc.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reads at most one datagram per 500 ms tick and only when data is waiting, so the UI thread
    ''' never blocks; the text is split into header lines on carriage returns.
    ''' </summary>
    Private Sub UPNPTimer_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles UPNPTimer.Tick

        Dim bytes(BUF_SIZE) As Byte

        Dim sCmd As String
        If Listener.Available > 0 Then
            Try
                Dim rdata As Integer
                Dim from As IPEndPoint = Nothing

                rdata = Listener.Receive(bytes, BUF_SIZE, SocketFlags.None)

                sCmd = System.Text.Encoding.ASCII.GetString(bytes, 0, bytes.Length)

                Dim lines() As String = sCmd.Split(Chr(13))
                Dim line As Integer

                For line = 0 To UBound(lines)
                    If lines(line).IndexOf("SERVER") <> -1 Then
                        If lines(line).IndexOf("BravoBex") <> -1 Then
                            Dim j As Integer
                            For j = 0 To UBound(lines)
                                If lines(j).IndexOf("LOCATION") <> -1 Then
                                    ' With a port, LastIndexOf finds the colon before it, since
                                    ' the header's own colon and the scheme colon both lie before
                                    ' "//", so the text between "//" and that colon is the host.
                                    Dim start As Integer = lines(j).IndexOf("//")
                                    If start <> -1 Then
                                        Dim last As Integer = lines(j).LastIndexOf(":")
                                        ' Without a port the host ends at the path (or the line's end).
                                        If last < start Then last = (lines(j) & "/").IndexOf("/", start + 2)
                                        If last <> -1 Then
                                            start = start + 2
                                            BravoBexIP = lines(j).Substring(start, last - start)
                                            ' The first match in a packet wins; later packets may
                                            ' overwrite the field with another host.
                                            Exit Sub
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            Catch ex As Exception

            End Try
        End If
    End Sub

End Class
