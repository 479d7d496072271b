''' <summary>
''' Runs BMS against a fake battery over a linked pair of pseudo-terminals and checks each reading
''' decoded from the fixed analog and alarm-state frames below. A background task answers every
''' request on the battery end with Battery.Frame around these constants, while the test waits on
''' Polling_Is_Updated. The task is then switched to replies with a broken checksum, and the test
''' checks that no poll counts as good and that the earlier readings stay.
''' </summary>
Public Class BatteryTests
    ' 16 cells of 3.300 to 3.315 V; sensors of 25, 26, 27, 28 degrees, MOSFET 30, environment 22;
    ' -10.00 A; pack 52.920 V; remaining 50 Ah; full charge 100 Ah; 77 cycles; design 125 Ah.
    Private Const Analog As String = "000110" & "0CE40CE50CE60CE70CE80CE90CEA0CEB0CEC0CED0CEE0CEF0CF00CF10CF20CF3" &
        "06" & "0BA50BAF0BB90BC30BD70B87" & "FC18" & "CEB8" & "1388" & "03" & "2710" & "004D" & "30D4"
    ' Protect states 12 34, instruction 02 (charge MOSFET only), fault 56, warn state 1 78.
    Private Const State As String = "000110" & "00000000000000000000000000000000" & "06" & "000000000000" & "000000" &
        "12" & "34" & "02" & "00" & "56" & "0000" & "78" & "00"

    <Fact>
    Public Sub PollingDecodesTheBatteryOverTheSerialLine()
        Dim folder As String = WorkFolder()
        ' socat links two raw pseudo-terminals and names them monitor and battery in the work
        ' folder. BMS opens the first and the answering task opens the second. File.Exists finds
        ' them because WorkFolder made that folder current.
        Dim line = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("socat",
            "pty,raw,echo=0,link=monitor pty,raw,echo=0,link=battery") With {.WorkingDirectory = folder, .UseShellExecute = False})
        Try
            Assert.True(WaitFor(Function() File.Exists("monitor") And File.Exists("battery")))
            Dim corrupt As Boolean = False
            Dim answered As Integer = 0
            Dim port As New IO.Ports.SerialPort(Path.Combine(folder, "battery"), 19200, IO.Ports.Parity.None, 8, IO.Ports.StopBits.One)
            port.Open()
            Threading.Tasks.Task.Run(
                Sub()
                    Try
                        Do
                            Dim request As String = port.ReadTo(vbCr)
                            ' BMS writes the header 250146 followed by CID2, so a request holding
                            ' 25014644 asks for alarm and state; any other request gets the analog
                            ' frame.
                            Dim reply As String = Battery.Frame(0, If(request.Contains("25014644"), State, If(corrupt, Analog.Replace("0CE4", "0DE4"), Analog)))
                            ' A corrupt reply carries other cell voltages under a wrong checksum.
                            If corrupt Then reply = reply.Substring(0, reply.Length - 2) & If(reply.EndsWith("0" & vbCr), "1", "0") & vbCr
                            port.Write(reply)
                            ' Counts the replies sent, so the test can tell that polls went on
                            ' after the switch to corrupt replies.
                            answered += 1
                        Loop
                    Catch ex As Exception
                        ' line closed
                    End Try
                End Sub)

            ' A one-second interval keeps polls close together, so the corrupt phase sees several
            ' of them within the wait.
            Dim bms As New BMS With {.PortName = Path.Combine(folder, "monitor"), .Baudrate = 19200, .PollingInterval = 1}
            bms.Polling_Start()
            Assert.True(WaitFor(Function() bms.Polling_Is_Updated))
            Assert.Equal(52.92, bms.Voltage, 6)
            Assert.Equal(-10.0, bms.Current, 6)
            Assert.Equal(-529.2, bms.Power, 6)
            Assert.Equal(3.3, bms.VoltageCellMin, 6)
            Assert.Equal(3.315, bms.VoltageCellMax, 6)
            Assert.Equal(3.301, bms.VoltageCell(1), 6)
            Assert.Equal(50.0, bms.RemainingCapacity, 6)
            Assert.Equal(100.0, bms.FullChargeCapacity, 6)
            Assert.Equal(125.0, bms.DesignCapacity, 6)
            Assert.Equal(2646.0, bms.RemainingEnergy, 6)
            Assert.Equal(26.5, bms.Temperature, 6)
            Assert.Equal(30.0, bms.Temperature_MOSFET, 6)
            Assert.Equal(77, bms.Cycle)
            Assert.True(bms.MOSFET_CHARGE)
            Assert.False(bms.MOSFET_DISCHARGE)
            Assert.Equal("12345678", bms.ToHex(bms.STATUS, 8))
            Assert.Equal(0.5, bms.StatusOfCharge(), 6)
            Assert.Equal(0.8, bms.StatusOfHealth(), 6)
            Assert.Equal(-529.2, bms.AveragePower, 6)
            ' 2646 Wh at 529.2 W is 300 minutes; 2646 Wh more at 1000 W is 158.76, whole 158.
            Assert.Equal(300L, bms.RunTimeToEmpty(0))
            Assert.Equal(158L, bms.RunTimeToFull(1000))

            ' From here on, every analog reply fails the checksum comparison in __request. That
            ' call gives Nothing, and the poll leaves all readings as they were.
            corrupt = True
            Dim after As Integer = answered
            bms.Polling_Is_Updated = False
            ' Each poll sends two requests, so more than four answers span at least two whole
            ' polls with corrupt data.
            Assert.True(WaitFor(Function() answered > after + 4))
            Assert.False(bms.Polling_Is_Updated)
            Assert.Equal(3.3, bms.VoltageCellMin, 6)

            bms.Polling_Stop()
            ' Three seconds cover the one-second read timeout of a request in flight plus the 100
            ' ms steps of the wait loop.
            Assert.True(WaitFor(Function() Not bms.Polling_Is_Running, 3))
            port.Close()
        Finally
            line.Kill()
        End Try
    End Sub
End Class
