' Stand-in for the parts of the OpenNETCF Smart Device Framework and of Microsoft.WindowsCE.Forms
' that the Windows CE client calls. Those libraries exist only for the .NET Compact Framework on a
' device; here each member hands on to WinForms, System.Drawing, System.Media and
' System.Diagnostics, so the client runs as a desktop program under Mono.

Namespace OpenNETCF.Windows.Forms
    Public Class GroupBox : Inherits System.Windows.Forms.GroupBox
    End Class

    Public Class ComboBox2 : Inherits System.Windows.Forms.ComboBox
    End Class

    Public Class Control2 : Inherits System.Windows.Forms.Control
    End Class
End Namespace

Namespace OpenNETCF.Drawing.Imaging
    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer

        Public Shared Function FromXYWH(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer) As RECT
            Dim r As RECT
            r.Left = x : r.Top = y : r.Right = x + width : r.Bottom = y + height
            Return r
        End Function
    End Structure

    Public Interface IImage
        Sub Draw(ByVal hdc As System.IntPtr, ByRef dstRect As RECT, ByVal srcRect As Object)
    End Interface

    Public Interface ImagingFactory
        Sub CreateImageFromFile(ByVal filename As String, ByRef image As IImage)
    End Interface

    ''' <summary>Loads image files into IImage objects drawn with System.Drawing.</summary>
    Public Class ImagingFactoryClass : Implements ImagingFactory
        Public Sub CreateImageFromFile(ByVal filename As String, ByRef image As IImage) Implements ImagingFactory.CreateImageFromFile
            Using s As New System.IO.FileStream(filename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                image = New BitmapImage(New System.Drawing.Bitmap(s))
            End Using
        End Sub

        Private Class BitmapImage : Implements IImage
            Private ReadOnly bmp As System.Drawing.Bitmap

            Public Sub New(ByVal b As System.Drawing.Bitmap)
                bmp = b
            End Sub

            Public Sub Draw(ByVal hdc As System.IntPtr, ByRef dstRect As RECT, ByVal srcRect As Object) Implements IImage.Draw
                Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromHdc(hdc)
                    g.DrawImage(bmp, New System.Drawing.Rectangle(dstRect.Left, dstRect.Top, dstRect.Right - dstRect.Left, dstRect.Bottom - dstRect.Top))
                End Using
            End Sub
        End Class
    End Class
End Namespace

Namespace OpenNETCF.ToolHelp
    ''' <summary>A running process, as System.Diagnostics sees it.</summary>
    Public Class ProcessEntry
        Private ReadOnly proc As System.Diagnostics.Process

        Private Sub New(ByVal p As System.Diagnostics.Process)
            proc = p
        End Sub

        Public Shared Function GetProcesses() As ProcessEntry()
            Return System.Array.ConvertAll(System.Diagnostics.Process.GetProcesses(), Function(p) New ProcessEntry(p))
        End Function

        Public ReadOnly Property ProcessID() As Integer
            Get
                Return proc.Id
            End Get
        End Property

        ''' <summary>The program file's name; for a program run by mono, the .exe it runs.</summary>
        Public ReadOnly Property ExeFile() As String
            Get
                Try
                    Dim args() As String = System.IO.File.ReadAllText("/proc/" & proc.Id & "/cmdline").Split(ChrW(0))
                    If Not System.IO.Path.GetFileName(args(0)).StartsWith("mono") Then Return System.IO.Path.GetFileName(args(0))
                    For Each arg As String In args
                        If arg.EndsWith(".exe", System.StringComparison.OrdinalIgnoreCase) Then Return System.IO.Path.GetFileName(arg)
                    Next
                Catch ex As System.Exception
                End Try
                Return proc.ProcessName & ".exe"
            End Get
        End Property

        Public Sub Kill()
            proc.Kill()
        End Sub
    End Class
End Namespace

Namespace OpenNETCF.Diagnostics
    Public Class ProcessHelper
        Public Shared Function GetCurrentProcessID() As Integer
            Return System.Diagnostics.Process.GetCurrentProcess.Id
        End Function

        Public Shared Function GetCurrentThreadID() As Integer
            Return System.Threading.Thread.CurrentThread.ManagedThreadId
        End Function
    End Class
End Namespace

Namespace OpenNETCF.WindowsCE
    Public Class MemoryManagement
        ''' <summary>Free physical memory in bytes, from /proc/meminfo, at most Integer.MaxValue.</summary>
        Public Shared ReadOnly Property AvailablePhysicalMemory() As Integer
            Get
                For Each line As String In System.IO.File.ReadAllLines("/proc/meminfo")
                    If line.StartsWith("MemAvailable:") Then
                        Dim kB As Long = CLng(line.Split(New Char() {" "c}, System.StringSplitOptions.RemoveEmptyEntries)(1))
                        Return CInt(System.Math.Min(kB * 1024, Integer.MaxValue))
                    End If
                Next
                Return 0
            End Get
        End Property
    End Class
End Namespace

Namespace OpenNETCF.Media
    Public Class SoundPlayer : Inherits System.Media.SoundPlayer
        Public Sub New()
        End Sub

        Public Sub New(ByVal soundLocation As String)
            MyBase.New(soundLocation)
        End Sub
    End Class
End Namespace

Namespace Microsoft.WindowsCE.Forms
    ''' <summary>The device's soft input panel; a desktop has a real keyboard, so only its state is kept.</summary>
    Public Class InputPanel
        Public Property Enabled As Boolean
    End Class
End Namespace
