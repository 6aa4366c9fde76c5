''' <summary>
''' The clients' settings as Mono keeps them under HOME: the values.xml of their registry key.
''' </summary>
Public Module ClientRegistry
    Private Function Values(ByVal home As String) As String
        Return Path.Combine(home, ".mono/registry/CurrentUser/software/bravobex technologies llc/quaverel/values.xml")
    End Function

    Public Sub Write(ByVal home As String, ByVal settings As IEnumerable(Of KeyValuePair(Of String, String)))
        Directory.CreateDirectory(Path.GetDirectoryName(Values(home)))
        File.WriteAllText(Values(home), "<values>" & String.Concat(settings.Select(Function(e) $"<value name=""{e.Key}"" type=""string"">{e.Value}</value>")) & "</values>")
    End Sub

    ''' <summary>
    ''' A setting as the client saved it; Nothing when there is none (or the file is being written).
    ''' </summary>
    Public Function Read(ByVal home As String, ByVal name As String) As String
        Dim m = Text.RegularExpressions.Regex.Match(If(File.Exists(Values(home)), File.ReadAllText(Values(home)), ""), "name=""" & name & """\s+type=""string"">([^<]*)<")
        Return If(m.Success, m.Groups(1).Value, Nothing)
    End Function
End Module
