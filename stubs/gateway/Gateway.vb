' Stand-in for the solar gateway, a device: it serves the three paths that EnvoyIQ polls, on the
' address and port of envoy.json's Envoy section, computed as it runs for the panels of the Solar
' groups. Start it in the folder that holds envoy.json.
Module Gateway
    Private Config As New json
    Private Serials As New List(Of String)
    Private MaxWatts As New Dictionary(Of String, Double)
    Private Produced As New Energy
    Private Consumed As New Energy
    Private LastTime As Date = Now

    ''' <summary>
    ''' Watt-hours served so far: lifetime, and one total a day for today and the last seven days.
    ''' </summary>
    Private Class Energy
        Public Lifetime As Double
        Public Days As New Dictionary(Of Date, Double)

        Public Sub Add(Wh As Double)
            Lifetime += Wh
            Days(Today) = OfToday() + Wh
        End Sub

        Public Function OfToday() As Double
            Return If(Days.ContainsKey(Today), Days(Today), 0)
        End Function

        Public Function Week() As Double
            Return Days.Where(Function(d) d.Key > Today.AddDays(-7)).Sum(Function(d) d.Value)
        End Function
    End Class

    Private Function N(Value As Double) As String
        Return Value.ToString("0.###", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Each panel follows the sun from 6:00 to 18:00, a few watts apart from the next one.
    ''' </summary>
    Private Function Watts(Index As Integer) As Double
        Dim H As Double = Now.TimeOfDay.TotalHours
        Return Math.Round(Math.Max(0, Math.Sin((H - 6) / 12 * Math.PI)) * (300 - 7 * Index))
    End Function

    ''' <summary>
    ''' A meter with its two lines, each carrying half of the power and energies at half the voltage.
    ''' </summary>
    Private Function Meter(Type As String, W As Double, Lifetime As Double, Today As Double, Week As Double, PF As Double, Optional Share As Double = 1) As String
        Dim V As Double = 240 * Share
        Dim res As String = "{""type"":""" & Type & """,""activeCount"":1,""readingTime"":" & DateTimeOffset.UtcNow.ToUnixTimeSeconds() &
            ",""wNow"":" & N(W * Share) & ",""whLifetime"":" & N(Lifetime * Share) & ",""whToday"":" & N(Today * Share) &
            ",""whLastSevenDays"":" & N(Week * Share) & ",""rmsVoltage"":" & N(V) & ",""rmsCurrent"":" & N(Math.Abs(W * Share) / V / PF) &
            ",""pwrFactor"":" & N(PF)
        If Share = 1 Then res &= ",""lines"":[" & Meter(Type, W, Lifetime, Today, Week, PF, 0.5) & "," & Meter(Type, W, Lifetime, Today, Week, PF, 0.5) & "]"
        Return res & "}"
    End Function

    Private Function Production() As String
        Dim W As Double = Serials.Select(Function(s, i) Watts(i)).Sum()
        Dim H As Double = Now.TimeOfDay.TotalHours
        Dim C As Double = Math.Round(400 + 300 * Math.Abs(Math.Sin(H / 12 * Math.PI)))
        Dim hours As Double = (Now - LastTime).TotalHours
        LastTime = Now
        Produced.Add(W * hours)
        Consumed.Add(C * hours)
        Return "{""production"":[{""type"":""inverters"",""activeCount"":" & Serials.Count & ",""readingTime"":" & DateTimeOffset.UtcNow.ToUnixTimeSeconds() &
            ",""wNow"":" & N(W) & ",""whLifetime"":" & N(Produced.Lifetime) & "}," &
            Meter("eim", W, Produced.Lifetime, Produced.OfToday(), Produced.Week(), 1) & "],""consumption"":[" &
            Meter("total-consumption", C, Consumed.Lifetime, Consumed.OfToday(), Consumed.Week(), 0.95) & "," &
            Meter("net-consumption", C - W, Consumed.Lifetime - Produced.Lifetime, Consumed.OfToday() - Produced.OfToday(), Consumed.Week() - Produced.Week(), 0.95) & "]}"
    End Function

    Private Function Inverters() As String
        Dim res As New List(Of String)
        For I As Integer = 0 To Serials.Count - 1
            Dim W As Double = Watts(I)
            MaxWatts(Serials(I)) = Math.Max(W, If(MaxWatts.ContainsKey(Serials(I)), MaxWatts(Serials(I)), 0))
            res.Add("{""serialNumber"":""" & Serials(I) & """,""lastReportDate"":" & DateTimeOffset.UtcNow.ToUnixTimeSeconds() &
                    ",""devType"":1,""lastReportWatts"":" & N(W) & ",""maxReportWatts"":" & N(MaxWatts(Serials(I))) & "}")
        Next
        Return "[" & String.Join(",", res) & "]"
    End Function

    Sub Main()
        Config.Text = IO.File.ReadAllText("envoy.json").Replace(vbCr, "").Replace(vbLf, "")
        For I As Integer = 0 To Config.Value({"Solar"}, True).VALUES.Length - 1
            For J As Integer = 0 To Config.Value({"Solar", I.ToString, "Panels"}, True).VALUES.Length - 1
                Serials.Add(Config.Value({"Solar", I.ToString, "Panels", J.ToString, "SerialNumber"}, True).ToText)
            Next
        Next
        Dim serial As String = Config.Value({"Envoy", "SerialNumber"}, True).ToText.Trim()
        Dim authorization As String = "Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("envoy:" & serial.Substring(serial.Length - 6)))

        Dim listener As New HttpListener
        listener.Prefixes.Add("http://" & Config.Value({"Envoy", "URI"}, True).ToText & ":" & Config.Value({"Envoy", "Port"}, True).ToText & "/")
        listener.Start()
        Console.WriteLine("Gateway stand-in on " & listener.Prefixes.First() & " for " & Serials.Count & " inverters")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim path As String = context.Request.Url.AbsolutePath
            Dim body As String = ""
            If path = "/production.json" Then
                body = Production()
            ElseIf context.Request.Headers("Authorization") <> authorization And (path = "/api/v1/production/inverters" Or path = "/inventory.json") Then
                context.Response.StatusCode = 401
                context.Response.AddHeader("WWW-Authenticate", "Basic realm=""envoy""")
            ElseIf path = "/api/v1/production/inverters" Then
                body = Inverters()
            ElseIf path = "/inventory.json" Then
                body = "[{""type"":""PCU"",""devices"":[" & String.Join(",", Serials.Select(Function(s) "{""serial_num"":""" & s & """}")) & "]}]"
            Else
                context.Response.StatusCode = 404
            End If
            Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(body)
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub
End Module
