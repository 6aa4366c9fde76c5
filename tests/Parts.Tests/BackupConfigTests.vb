Public Class BackupConfigTests
    ' Starts BackupConfig.exe as a user would, HOME at a new folder holding the given files in
    ' "my quaverel projects" (the program lowercases the path). True when its message window shows.
    Private Shared Function Run(home As String, ParamArray files() As String) As Boolean
        Dim dir = Path.Combine(home, "my quaverel projects")
        Directory.CreateDirectory(dir)
        For Each f In files
            File.WriteAllText(Path.Combine(dir, f), f)
        Next
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BackupConfig.exe") & """") With {.UseShellExecute = False}
        psi.EnvironmentVariables("HOME") = home
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p = Process.Start(psi)
            For i = 1 To 60
                If p.WaitForExit(500) Then Return False
                Dim x As New ProcessStartInfo("xwininfo", "-root -tree") With {.UseShellExecute = False, .RedirectStandardOutput = True}
                If Process.Start(x).StandardOutput.ReadToEnd.Contains("""Configuration Backup""") Then p.Kill() : Return True
            Next
            p.Kill()
            Throw New TimeoutException("BackupConfig neither ended nor showed its message")
        End Using
    End Function

    <Fact>
    Public Sub BacksUpPresentConfigurations_AndTellsOnlyWhenThereWereAny()
        Dim home = Path.Combine(Path.GetTempPath(), "bc" & Guid.NewGuid.ToString("N"))
        Dim dir = Path.Combine(home, "my quaverel projects")
        File.WriteAllText(Directory.CreateDirectory(dir).FullName & "/iphone.bak.xml", "old")
        Assert.True(Run(home, "ipad.xml", "iphone.xml", "standard 800x480.xml", "other.xml"))
        Assert.Equal({"ipad.bak.xml", "iphone.bak.xml", "other.xml", "standard 800x480.bak.xml"},
                     Directory.GetFiles(dir).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f, StringComparer.Ordinal))
        Assert.Equal("iphone.xml", File.ReadAllText(Path.Combine(dir, "iphone.bak.xml")))
        Assert.False(Run(home))
        ' A backup that can't be made (a folder holding a file of that name stands where it goes) keeps
        ' the original and tells nothing.
        File.Delete(Path.Combine(dir, "iphone.bak.xml"))
        File.WriteAllText(Directory.CreateDirectory(Path.Combine(dir, "iphone.bak.xml")).FullName & "/iphone.xml", "x")
        Assert.False(Run(home, "iphone.xml"))
        Assert.True(File.Exists(Path.Combine(dir, "iphone.xml")))
        Directory.Delete(home, True)
    End Sub
End Class
