''' <summary>
''' Checks the json reader by setting Text and then reading values along paths of member names and
''' array indexes, and checks the installer program by running it against a small installer.json.
''' The True passed to Value lets keys match in any case: "title" finds Title with it and gives
''' Nothing without it.
''' </summary>
Public Class JsonTests
    <Fact>
    Public Sub ReadsNestedDocumentByPath()
        Dim data As New json
        data.Text = "{ ""Title"": ""Roof, south: 1"", ""Count"": 3, ""Ratio"": 0.5, ""On"": true, ""Off"": FALSE, ""None"": [], ""Nothing"": {}, " &
                    """Groups"": [ { ""Name"": ""A"", ""Panels"": [ 10, 20 ] }, { ""Name"": ""B"" } ] }"

        ' Eight top-level members: Title, Count, Ratio, On, Off, None, Nothing and Groups.
        Assert.Equal(8, data.Count())
        ' The comma and colon inside the quoted value must not split it into further members.
        Assert.Equal("Roof, south: 1", data.Value({"title"}, True).ToText)
        Assert.Equal(3, data.Value({"COUNT"}, True).ToInteger)
        Assert.Equal(0.5, data.Value({"Ratio"}, True).ToDouble)
        Assert.True(data.Value({"On"}, True).ToBool)
        ' FALSE in capitals is still read as a bool.
        Assert.Equal(json_type.bool, data.Value({"Off"}, True).TYPE)
        Assert.Empty(data.Value({"None"}, True).VALUES)
        Assert.Empty(data.Value({"Nothing"}, True).VALUES)
        ' Array indexes are passed as strings, and numbers come back as Double, so 20 compares
        ' equal to 20.0.
        Assert.Equal(20.0, data.Value({"groups", "0", "panels", "1"}, True).VALUE)
        Assert.Equal("B", data.Value({"Groups", "1", "Name"}, True).ToText)
        ' Path parts left over after reaching a plain value are ignored, so the value itself is
        ' returned.
        Assert.Equal("B", data.Value({"Groups", "1", "Name", "Name"}, True).ToText)

        ' Conversions fall back to the type's default, and a missing path gives Nothing.
        Assert.Equal(0, data.Value({"Title"}, True).ToInteger)
        Assert.Equal("", data.Value({"Groups"}, True).ToText)
        Assert.Null(data.Value({"title"}))
        Assert.Null(data.Value({"Groups", "5", "Name"}, True))
        Assert.Null(data.Value({"Missing", "Title"}, True))

        ' Pretty-printed text with tabs and line breaks, escapes, nulls, and numbers read under a
        ' culture that writes a decimal comma.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' Under de-DE, 0.5 is written 0,5, so this checks that numbers are parsed without the
        ' current culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            data.Text = "{" & vbLf & vbTab & """Say"": ""a \""b\"", c:\\d"", ""Ratio"": 0.5," & vbCrLf & vbTab & """None"": null," & vbLf &
                        vbTab & """List"": [ 1.5," & vbTab & "null ]" & vbLf & "}"
        Finally
            ' Restored in Finally so that a failed parse cannot leave other tests running under
            ' de-DE.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' Four members: Say, Ratio, None and List.
        Assert.Equal(4, data.Count())
        ' \" becomes a quote and \\ becomes one backslash.
        Assert.Equal("a ""b"", c:\d", data.Value({"Say"}).ToText)
        Assert.Equal(0.5, data.Value({"Ratio"}).ToDouble)
        Assert.Equal(json_type.null, data.Value({"None"}).TYPE)
        Assert.Equal(1.5, data.Value({"List", "0"}).VALUE)
        Assert.Equal(json_type.null, data.Value({"List", "1"}).TYPE)

        ' Text cut off where a value is due keeps what came before it.
        data.Text = "{ ""A"": 1, ""B"":"
        Assert.Equal(1, data.Value({"A"}).ToInteger)

        data.Text = "[ 1, 2 ]"
        ' At the top level, an array counts its elements.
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
        ' Climbs four folders from the test output to the installer build. The path is quoted so
        ' that spaces in it do not split the argument.
        Dim start As New Diagnostics.ProcessStartInfo("mono", """" & Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../installer/bin/Debug/net48/installer.exe")) & """") With {
            .WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardOutput = True}
        ' Asks Mono to map Windows-style paths, such as the C:/installer.json written above.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using check = Diagnostics.Process.Start(start)
            ' Three top-level elements (PCU, ACB and NSRB); Trim drops the trailing line break.
            Assert.Equal("3", check.StandardOutput.ReadToEnd().Trim())
        End Using
    End Sub
End Class
