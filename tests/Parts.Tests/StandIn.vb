''' <summary>
''' The stand-in BravoBex server (stubs/BravoBex) as a process of its own on a free port: its
''' console takes the server's pushes, its output tells what it was asked.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public ReadOnly Port As Integer
    Private ReadOnly P As Process
    Private ReadOnly Lines As New List(Of String)
    Private Seen As Integer

    Public Sub New()
        Me.New(FreePort())
    End Sub

    ''' <summary>
    ''' A stand-in on a port chosen beforehand (it announces itself on the LAN when it starts).
    ''' </summary>
    Friend Sub New(ByVal onPort As Integer)
        Port = onPort
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BravoBex.exe") & """ " & Port) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        P = Process.Start(psi)
        AddHandler P.OutputDataReceived, Sub(s, e)
                                             SyncLock Lines
                                                 If e.Data IsNot Nothing Then Lines.Add(e.Data)
                                             End SyncLock
                                         End Sub
        P.BeginOutputReadLine()
        WaitFor("stand-in on")
    End Sub

    ''' <summary>
    ''' Types a line on the server's console (BROADCAST, CLOSE, ...).
    ''' </summary>
    Public Sub Send(ByVal line As String)
        P.StandardInput.WriteLine(line)
    End Sub

    ''' <summary>
    ''' Waits, pumping the client, until a line of the server's output after those already waited
    ''' for (or skipped) holds text; returns it.
    ''' </summary>
    Public Function WaitFor(ByVal text As String) As String
        Dim found As String = Nothing
        Pump.Until(Function()
                       SyncLock Lines
                           Dim i = Lines.FindIndex(Seen, Function(x) x.Contains(text))
                           If i >= 0 Then found = Lines(i) : Seen = i + 1
                       End SyncLock
                       Return found IsNot Nothing
                   End Function)
        Return found
    End Function

    ''' <summary>
    ''' Leaves the output so far to earlier tests.
    ''' </summary>
    Public Sub Skip()
        SyncLock Lines
            Seen = Lines.Count
        End SyncLock
    End Sub

    ''' <summary>
    ''' How many lines of the server's output so far hold text.
    ''' </summary>
    Public Function Count(ByVal text As String) As Integer
        SyncLock Lines
            Return Lines.Where(Function(x) x.Contains(text)).Count
        End SyncLock
    End Function

    Public Shared Function FreePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not P.HasExited Then P.Kill()
    End Sub
End Class

Public Module Pump
    ''' <summary>
    ''' What the clients' timers would do between two checks (their device-change ticks).
    ''' </summary>
    Public Tick As Action = Sub()
                            End Sub

    ''' <summary>
    ''' Handles window messages and client ticks until cond holds; fails after 20 seconds.
    ''' </summary>
    Public Sub Until(ByVal cond As Func(Of Boolean))
        Dim t0 = Now
        Do Until cond()
            If (Now - t0).TotalSeconds > 20 Then Throw New TimeoutException("condition not met")
            Application.DoEvents()
            Tick()
            Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' Runs act, closing each message box it opens; returns how many it closed.
    ''' </summary>
    Public Function Boxes(ByVal act As Action) As Integer
        Dim n As Integer, tm As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler tm.Tick, Sub()
                                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                                    If f.Visible AndAlso f.GetType.Name = "MessageBoxForm" Then f.Close() : n += 1
                                Next
                            End Sub
        tm.Start()
        Try
            act()
        Finally
            tm.Dispose()
        End Try
        Return n
    End Function
End Module
