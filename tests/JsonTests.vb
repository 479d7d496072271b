Public Class JsonTests
    <Fact>
    Public Sub ReadsNestedDocumentByPath()
        Dim data As New json
        data.Text = "{ ""Title"": ""Roof, south: 1"", ""Count"": 3, ""Ratio"": 0.5, ""On"": true, ""Off"": FALSE, ""None"": [], ""Nothing"": {}, " &
                    """Groups"": [ { ""Name"": ""A"", ""Panels"": [ 10, 20 ] }, { ""Name"": ""B"" } ] }"

        Assert.Equal(8, data.Count())
        Assert.Equal("Roof, south: 1", data.Value({"title"}, True).ToText)
        Assert.Equal(3, data.Value({"COUNT"}, True).ToInteger)
        Assert.Equal(0.5, data.Value({"Ratio"}, True).ToDouble)
        Assert.True(data.Value({"On"}, True).ToBool)
        Assert.Equal(json_type.bool, data.Value({"Off"}, True).TYPE)
        Assert.Empty(data.Value({"None"}, True).VALUES)
        Assert.Empty(data.Value({"Nothing"}, True).VALUES)
        Assert.Equal(20.0, data.Value({"groups", "0", "panels", "1"}, True).VALUE)
        Assert.Equal("B", data.Value({"Groups", "1", "Name"}, True).ToText)
        Assert.Equal("B", data.Value({"Groups", "1", "Name", "Name"}, True).ToText)

        ' Conversions fall back to the type's default, and a missing path gives Nothing.
        Assert.Equal(0, data.Value({"Title"}, True).ToInteger)
        Assert.Equal("", data.Value({"Groups"}, True).ToText)
        Assert.Null(data.Value({"title"}))
        Assert.Null(data.Value({"Groups", "5", "Name"}, True))

        data.Text = "[ 1, 2 ]"
        Assert.Equal(2, data.Count())
        Assert.Equal(2, data.Value({"1"}).ToInteger)
        data.Text = ""
        Assert.Equal(0, data.Count())
    End Sub

    <Fact>
    Public Sub InstallerCheckPrintsTheElementCount()
        Dim folder As String = WorkFolder()
        Directory.CreateDirectory("C:")
        File.WriteAllText("C:/installer.json", "[ { ""type"": ""PCU"", ""devices"": [ { ""serial_num"": ""122011000001"" } ] }," & vbLf &
                          "  { ""type"": ""ACB"", ""devices"": [] }, { ""type"": ""NSRB"", ""devices"": [] } ]")
        Dim start As New Diagnostics.ProcessStartInfo("mono", """" & Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../installer/bin/Debug/net48/installer.exe")) & """") With {
            .WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using check = Diagnostics.Process.Start(start)
            Assert.Equal("3", check.StandardOutput.ReadToEnd().Trim())
        End Using
    End Sub
End Class
