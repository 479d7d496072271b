Imports System.Windows.Forms

Public Class WindowTests
    ''' <summary>
    ''' The blue outlines in the panel diagram, each a separate group of touching pixels.
    ''' </summary>
    Private Shared Function PanelOutlines(Image As String) As Integer
        ' Counts groups of touching blue pixels with a flood fill from every pixel. Pixels are
        ' joined only left, right, up and down, so two blue pixels touching only at a corner count
        ' as two outlines.
        Using bmp As New Drawing.Bitmap(Image)
            ' Set for each pixel that has been visited, blue or not, so that no pixel starts or
            ' joins a second group.
            Dim seen(bmp.Width - 1, bmp.Height - 1) As Boolean
            Dim count As Integer = 0
            For x0 As Integer = 0 To bmp.Width - 1
                For y0 As Integer = 0 To bmp.Height - 1
                    Dim todo As New Stack(Of Drawing.Point)({New Drawing.Point(x0, y0)})
                    Dim found As Boolean = False
                    Do While todo.Count > 0
                        Dim p = todo.Pop()
                        ' Neighbours pushed from the image edge fall outside it and are dropped
                        ' here, before seen is indexed.
                        If p.X < 0 Or p.Y < 0 Or p.X >= bmp.Width Or p.Y >= bmp.Height Then Continue Do
                        If seen(p.X, p.Y) Then Continue Do
                        seen(p.X, p.Y) = True
                        Dim c = bmp.GetPixel(p.X, p.Y)
                        ' Blue means B at least 200 with R and G at most 80. For example, (40, 40,
                        ' 230) counts and (120, 120, 255) does not.
                        If c.B < 200 Or c.R > 80 Or c.G > 80 Then Continue Do
                        found = True
                        For Each d In {New Drawing.Point(1, 0), New Drawing.Point(-1, 0), New Drawing.Point(0, 1), New Drawing.Point(0, -1)}
                            todo.Push(p + New Drawing.Size(d))
                        Next
                    Loop
                    ' Only a start pixel that is blue and not yet seen opens a new group.
                    If found Then count += 1
                Next
            Next
            Return count
        End Using
    End Function

    <Fact>
    Public Sub WindowStartsFromTheSampleConfiguration()
        WorkFolder("envoy.json", "template.html")
        Using form As New frmMain
            form.Show()
            Assert.True(WaitFor(Function() File.Exists("panels.png")))
            ' Before anything runs, the toggle still offers to start.
            Assert.Equal("Start", form.Controls("chkThread").Text)
            ' Nine outlines, one per panel, matching the nine serials checked in
            ' PageIsWrittenAndUploaded.
            Assert.Equal(9, PanelOutlines("panels.png"))
        End Using
    End Sub

    <Fact>
    Public Sub PageIsWrittenAndUploaded()
        Dim ftp As String = Path.Combine(WorkFolder("envoy.json", "template.html"), "ftp")
        Directory.CreateDirectory(Path.Combine(ftp, "site"))
        ' Renames the page in the configuration, so it is written locally as index.html but is
        ' expected on the server as home.html.
        File.WriteAllText("envoy.json", File.ReadAllText("envoy.json").Replace("""index.html""", """home.html"""))
        ' Roof, south: 200 to 250 W, 1350 W in all; Garage: 100 to 120 W, 330 W in all.
        Using gateway As New TestGateway(8085, "345678", TestGateway.Answers(SampleSerials, Function(i) If(i < 6, 200 + 10 * i, 40 + 10 * i)))
            Using form As New frmMain
                form.Show()
                Dim start = CType(form.Controls("chkThread"), CheckBox)
                start.Checked = True
                Assert.True(WaitFor(Function() File.Exists("index.html") AndAlso File.ReadAllText("index.html").Contains("1.350 kW")))
                Dim page As String = File.ReadAllText("index.html")
                Assert.Contains("1.500 kW", page)
                Assert.Contains("-0.900 kW", page)
                Assert.Contains("Meter [ Exporting ... ]", page)
                For i As Integer = 0 To 8
                    Assert.Contains("<td align=center>" & SampleSerials(i) & "</td>", page)
                    Assert.Contains(">" & If(i < 6, 200 + 10 * i, 40 + 10 * i) & " W (", page)
                Next
                Assert.Equal(9, Text.RegularExpressions.Regex.Matches(page, "<td align=center>1220").Count)
                ' 225 W is the average over the six roof panels: 1350 / 6.
                Assert.Contains("<td rowspan=""6"" align=right>225 W</td>", page)
                ' 110 W is the average over the three garage panels: 330 / 3.
                Assert.Contains("<td rowspan=""3"" align=right>110 W</td>", page)
                Assert.Contains("<td rowspan=""3"" align=right>0.330 kW</td>", page)
                Assert.Contains("Battery", page)
                Assert.DoesNotContain("<!", page)
                Assert.True(File.Exists("panels.png"))

                ' Started again with an FTP server listening, the page and the diagram are uploaded,
                ' the page under the configured name.
                start.Checked = False
                ' A local FTP server with write access, user and password monitor, serving the ftp
                ' folder.
                Using server = Diagnostics.Process.Start("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p 2121 -w -u monitor -P monitor -d """ & ftp & """")
                    Try
                        ' Gives the server time to listen before the upload is attempted.
                        Threading.Thread.Sleep(1000)
                        start.Checked = True
                        Dim uploaded As String = Path.Combine(ftp, "site", "home.html")
                        Assert.True(WaitFor(Function() File.Exists(Path.Combine(ftp, "site", "panels.png")) AndAlso File.Exists(uploaded) AndAlso
                                            File.ReadAllText(uploaded).Contains("0.330 kW")))
                        start.Checked = False
                    Finally
                        ' In Finally, so the server is stopped even when an assertion fails.
                        server.Kill()
                    End Try
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TickUploadsOnceAtATimeAndRecoversFromAFailure()
        WorkFolder("envoy.json")
        ' An FTP server that closes each connection at once: the upload fails three times, a second
        ' apart.
        Dim closing As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        closing.Start()
        Dim connections As Integer = 0
        Threading.Tasks.Task.Run(
            Sub()
                Try
                    Do
                        ' Closes each connection at once and counts it. The loop ends when Stop
                        ' makes AcceptTcpClient throw.
                        closing.AcceptTcpClient().Close()
                        Threading.Interlocked.Increment(connections)
                    Loop
                Catch ex As Exception
                    ' stopped
                End Try
            End Sub)
        File.WriteAllText("envoy.json", File.ReadAllText("envoy.json").Replace("127.0.0.1:2121", "127.0.0.1:" & CType(closing.LocalEndpoint, Net.IPEndPoint).Port))
        Try
            Using form As New frmMain
                form.Show()
                ' Reads the form's private ENVOY field, so the test can raise Polling_Is_Updated
                ' itself instead of waiting for real polling.
                Dim envoy = CType(GetType(frmMain).GetField("ENVOY", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form), EnvoyIQ)
                envoy.Polling_Is_Updated = True
                ' Without the template the ticks fail; once it is there, the next tick writes the page.
                WaitFor(Function() False, 2)
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "template.html"), "template.html")
                Assert.True(WaitFor(Function() File.Exists("index.html") AndAlso connections > 0))

                ' New data during that upload starts no second one.
                envoy.Polling_Is_Updated = True
                ' The flag is cleared once a tick has taken up the new data.
                Assert.True(WaitFor(Function() Not envoy.Polling_Is_Updated))
                ' At most three connections, the retries of a single upload, so the new data did
                ' not start a second upload.
                Assert.False(WaitFor(Function() connections > 3, 6))
            End Using
        Finally
            ' Stopping the listener ends the accept loop of the background task.
            closing.Stop()
        End Try
    End Sub
End Class
