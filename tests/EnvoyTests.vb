''' <summary>
''' Checks EnvoyIQ against TestGateway and checks Inverters on its own. A good poll should fill the
''' meters and inverters and save the gateway's answers as files. A wrong password should still load
''' the meters but no inverters. Inverters should restart each day's maximum and mean. The expected
''' numbers come from TestGateway.Answers, where every meter value derives from its power.
''' </summary>
Public Class EnvoyTests
    ''' <summary>
    ''' Starts polling at once; each caller stops it when the condition it waits for holds.
    ''' </summary>
    Private Shared Function Poll(SerialNumber As String, Port As Integer, Optional Address As String = "127.0.0.1") As EnvoyIQ
        Dim envoy As New EnvoyIQ
        envoy.BaseURI = Address
        envoy.BasePORT = Port
        envoy.SerialNumber = SerialNumber
        envoy.Polling_Start()
        Return envoy
    End Function

    <Fact>
    Public Sub PollingFillsMetersAndInvertersAndSavesAnswers()
        WorkFolder()
        ' Watts(0) is 250 and Watts(1) is 240, and each maximum is 40 higher, so the second
        ' inverter reports 240 now and 280 at most.
        Dim answers = TestGateway.Answers({122011000001L, 122011000002L}, Function(i) 250 - 10 * i)
        Using gateway As New TestGateway(18085, "345678", answers)
            ' The last six digits of this serial number equal the gateway's password, so the
            ' inverter and inventory paths are served.
            Dim envoy As EnvoyIQ = Poll("122012345678", 18085)
            Assert.True(WaitFor(Function() envoy.Polling_Is_Updated And File.Exists("inventory.json")))
            envoy.Polling_Stop()

            Assert.Equal(9, envoy.METER_Inverters.N_Count)
            Assert.Equal(1400.0, envoy.METER_Inverters.W_Now)
            Assert.Equal(1500.0, envoy.METER_Production(0).W_Now)
            ' Meter makes whToday four times wNow, 4 × 1500 = 6000; index 2 holds a line carrying
            ' half of 1500.
            Assert.Equal(6000.0, envoy.METER_Production(0).Wh_Today)
            Assert.Equal(750.0, envoy.METER_Production(2).W_Now)
            Assert.Equal(600.0, envoy.METER_Consumption(0).W_Now)
            ' The net meter of -900 W is split into two lines of -450 W.
            Assert.Equal(-450.0, envoy.METER_Net(1).W_Now)
            Assert.Equal(1781258400L, envoy.METER_Net(0).ReportDate)

            Dim second As Inverter = envoy.BySerialNumber(122011000002L)
            Assert.Equal(122011000002L, second.ID)
            Assert.Equal(240, second.W_Now)
            Assert.Equal(280, second.W_Max)
            Assert.Equal(250, envoy.BySerialNumber(122011000001L).W_Now)
            Assert.Equal(answers("/production.json"), File.ReadAllText("production.json"))
            Assert.Equal(answers("/api/v1/production/inverters"), File.ReadAllText("inverters.json"))
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordLeavesInvertersButLoadsMeters()
        WorkFolder()
        Using gateway As New TestGateway(18085, "345678", TestGateway.Answers({122011000001L}, Function(i) 250))
            ' An address typed with a trailing slash reaches the same gateway.
            Dim envoy As EnvoyIQ = Poll("122099999999", 18085, "http://127.0.0.1/")
            ' The last six digits here are 999999, not 345678, so every inverter and inventory
            ' request gets 401. Waiting for inventory.json shows that the poll got that far.
            Assert.True(WaitFor(Function() gateway.Served("/inventory.json")))
            envoy.Polling_Stop()

            Assert.Equal(1500.0, envoy.METER_Production(0).W_Now)
            ' No inverter was stored, so the lookup gives one whose ID is 0.
            Assert.Equal(0L, envoy.BySerialNumber(122011000001L).ID)
            Assert.False(File.Exists("inverters.json"))
        End Using
    End Sub

    <Fact>
    Public Sub DayMaximumAndAverageRestartEachDayAndCountAReportOnce()
        Dim inverters As New Inverters
        ' A DateTimeOffset built from a Date of unspecified kind takes the local offset, and
        ' ToWindowTime converts back to local time, so this round trip holds in any time zone.
        Dim morning As Long = New DateTimeOffset(New Date(2026, 6, 1, 10, 0, 0)).ToUnixTimeSeconds()
        Assert.Equal(New Date(2026, 6, 1, 10, 0, 0), inverters.ToWindowTime(morning))

        ' The first reading starts the day with sum 100 and count 1. The second has a new
        ' ReportDate, giving sum 400, count 2, mean 200 and maximum 300. The third repeats that
        ' ReportDate and is not counted again.
        For Each reading In {(morning, 100), (morning + 900, 300), (morning + 900, 300)}
            inverters.BySerialNumber(7) = New Inverter With {.ID = 7, .ReportDate = reading.Item1, .W_Now = reading.Item2}
        Next
        Assert.Equal(300.0, inverters.BySerialNumber(7).W_Max_Day)
        Assert.Equal(200.0, inverters.BySerialNumber(7).W_Avg)

        ' One day later the calendar date changes, so the maximum, sum and count restart from this
        ' 50 W alone.
        inverters.BySerialNumber(7) = New Inverter With {.ID = 7, .ReportDate = morning + 86400, .W_Now = 50}
        Assert.Equal(50.0, inverters.BySerialNumber(7).W_Max_Day)
        Assert.Equal(50.0, inverters.BySerialNumber(7).W_Avg)
        Assert.Equal(0L, inverters.BySerialNumber(8).ID)
    End Sub
End Class
