' Polls a local gateway over HTTP on a background thread, roughly once per wall-clock minute, and
' downloads three JSON documents in turn: meter readings, per-inverter reports and an inventory.
' Each download is tried up to three times, with about a second of pause after a failure, and it
' gives up early once polling is stopped. Parsed values go into private meter fields and into the
' inherited serial-number lookup, and each raw response is also saved to a file in the working
' directory. Callers start and stop the loop, watch Polling_Is_Updated for fresh data, and then
' read the METER_ functions.
Imports System.Net
Imports System.Threading
Imports System.IO

Public Class EnvoyIQ
    Inherits Inverters

    ''' <summary>
    ''' Holds the scheme and host as normalised by BaseURI; every request URL is this value, a
    ''' colon, the port, then a path.
    ''' </summary>
    Private varBaseURI As String = ""
    Private varBasePort As Integer = 80

    ''' <summary>
    ''' User name sent as credentials on the inverter and inventory requests; the meter request
    ''' sends no credentials.
    ''' </summary>
    Private varUserID As String = "envoy"
    ''' <summary>
    ''' Stays empty until SerialNumber accepts a value, then holds the last six characters of that
    ''' serial.
    ''' </summary>
    Private varUserPassword As String = ""

    Private varInstallerID As String = "installer"
    Private varInstallerPassword As String = ""

    Private varSerialNumber As String = ""

    ''' <summary>
    ''' Run flag for the worker: the outer loop, the minute wait and every retry pause check it, so
    ''' clearing it ends polling.
    ''' </summary>
    Private varThreadFlag As Boolean = False
    Private varThreadPolling As Boolean = False
    ''' <summary>
    ''' Set to true after a successful parse; nothing in this class clears it, so callers reset it
    ''' through Polling_Is_Updated.
    ''' </summary>
    Private varThreadUpdated As Boolean = False

    Private varThread As Thread

    ''' <summary>
    ''' Inverter totals come from production entry 0 and fill only count, reading time, W_Now and
    ''' lifetime energy.
    ''' </summary>
    Private varMeterInverters As Meter
    ''' <summary>
    ''' Three elements (upper bound 2): index 0 holds the totals, and indices 1 and 2 hold the two
    ''' entries of the "Lines" array.
    ''' </summary>
    Private varMeterProduction(2) As Meter
    Private varMeterConsumption(2) As Meter
    Private varMeterNet(2) As Meter

    ''' <summary>
    ''' One parser is shared by all three fetches, and each fetch replaces its Text, so every read
    ''' applies to the latest response.
    ''' </summary>
    Private IQ_JSON As New json


    Public Property SerialNumber() As String
        Get
            Return varSerialNumber
        End Get
        Set(value As String)
            ' Example: "  121234567890 " trims to 12 characters that start with "12", so it is
            ' accepted and the password becomes "567890"; any other input keeps the previous
            ' serial and password.
            value = value.Trim()
            If value.Length = 12 And value.StartsWith("12") Then
                varSerialNumber = value
                varUserPassword = value.Substring(6, 6)
            End If
        End Set
    End Property

    Public Property InstallerPassword() As String
        Get
            Return varInstallerPassword
        End Get
        Set(value As String)
            varInstallerPassword = value.Trim()
        End Set
    End Property

    Public Property BaseURI() As String
        Get
            Return varBaseURI
        End Get
        Set(value As String)
            value = value.Trim()
            If Not value.ToLower.StartsWith("http") Then
                value = "http://" + value
            End If
            ' A trailing backslash or forward slash is removed, so the port and the request paths
            ' follow the host.
            If value.EndsWith("\") Or value.EndsWith("/") Then
                value = value.Substring(0, value.Length - 1)
            End If
            varBaseURI = value.ToLower        ' always return the proper format for URI
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 80 and is not range-checked; the value is inserted as text between the host and
    ''' the request path.
    ''' </summary>
    Public Property BasePORT() As Integer
        Get
            Return varBasePort
        End Get
        Set(value As Integer)
            varBasePort = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the production document with details and copies its totals and per-line values into
    ''' the inverter, production, consumption and net meters.
    ''' </summary>
    Private Sub __process_meters()
        Console.WriteLine(Now.ToLongTimeString() + "  Loading meter ....")
        Dim Http As String = ""         ' JSON DATA

        Dim oWebClient As New WebClient()
        ' A success exits with Exit For. An exception waits 10 × 100 ms while checking the run
        ' flag, and returns at once if polling was stopped. After three failures Http is still
        ' empty.
        For I As Integer = 1 To 3
            Try
                Http = oWebClient.DownloadString(varBaseURI & ":" & varBasePort & "/production.json?details=1")
            Catch ex As Exception
                For K As Integer = 1 To 10
                    If Not varThreadFlag Then
                        Return
                    End If
                    Thread.Sleep(100)
                Next
                Continue For
            End Try
            Exit For
        Next
        oWebClient.Dispose()

        ' Anything of 32 characters or fewer, including the empty string left by failed tries,
        ' counts as a failure and leaves the previous readings in place.
        If Http.Length > 32 Then        ' Must be valid
            Console.WriteLine(Now.ToLongTimeString() + "  Loading meter success ")

            ' Relative path, so the file in the process's working directory is overwritten on
            ' every successful cycle.
            File.WriteAllText("production.json", Http)

            ' Carriage returns and line feeds are stripped before the text is handed to the
            ' parser.
            IQ_JSON.Text = Http.Replace(vbCr, "").Replace(vbLf, "")

            If IQ_JSON.Count() > 0 Then
                ' Update Inverters
                varMeterInverters.N_Count = CInt(IQ_JSON.Value({"production", "0", "activeCount"}, True).VALUE)
                varMeterInverters.ReportDate = CLng(IQ_JSON.Value({"production", "0", "readingTime"}, True).VALUE)
                varMeterInverters.W_Now = CDbl(IQ_JSON.Value({"production", "0", "wNow"}, True).VALUE)
                varMeterInverters.Wh_LifeTime = CDbl(IQ_JSON.Value({"production", "0", "whLifetime"}, True).VALUE)

                ' Production Meters
                varMeterProduction(0).N_Count = CInt(IQ_JSON.Value({"production", "1", "activeCount"}, True).VALUE)
                varMeterProduction(0).ReportDate = CLng(IQ_JSON.Value({"production", "1", "readingTime"}, True).VALUE)
                varMeterProduction(0).W_Now = CDbl(IQ_JSON.Value({"production", "1", "wNow"}, True).VALUE)
                varMeterProduction(0).Wh_LifeTime = CDbl(IQ_JSON.Value({"production", "1", "whLifetime"}, True).VALUE)
                varMeterProduction(0).Wh_Today = CDbl(IQ_JSON.Value({"production", "1", "whToday"}, True).VALUE)
                varMeterProduction(0).Wh_Week = CDbl(IQ_JSON.Value({"production", "1", "whLastSevenDays"}, True).VALUE)
                varMeterProduction(0).V_RMS = CDbl(IQ_JSON.Value({"production", "1", "rmsVoltage"}, True).VALUE)
                varMeterProduction(0).A_RMS = CDbl(IQ_JSON.Value({"production", "1", "rmsCurrent"}, True).VALUE)
                varMeterProduction(0).PF = CDbl(IQ_JSON.Value({"production", "1", "pwrFactor"}, True).VALUE)

                For I As Integer = 0 To 1
                    varMeterProduction(I + 1).W_Now = CDbl(IQ_JSON.Value({"production", "1", "Lines", I.ToString(), "wNow"}, True).VALUE)
                    varMeterProduction(I + 1).Wh_LifeTime = CDbl(IQ_JSON.Value({"production", "1", "Lines", I.ToString(), "whLifetime"}, True).VALUE)
                    varMeterProduction(I + 1).Wh_Today = CDbl(IQ_JSON.Value({"production", "1", "Lines", I.ToString(), "whToday"}, True).VALUE)
                    varMeterProduction(I + 1).Wh_Week = CDbl(IQ_JSON.Value({"production", "1", "Lines", I.ToString(), "whLastSevenDays"}, True).VALUE)
                    varMeterProduction(I + 1).V_RMS = CDbl(IQ_JSON.Value({"production", "1", "Lines", I.ToString(), "rmsVoltage"}, True).VALUE)
                    varMeterProduction(I + 1).A_RMS = CDbl(IQ_JSON.Value({"production", "1", "Lines", I.ToString(), "rmsCurrent"}, True).VALUE)
                    varMeterProduction(I + 1).PF = CDbl(IQ_JSON.Value({"production", "1", "Lines", I.ToString(), "pwrFactor"}, True).VALUE)
                Next

                ' Consumption Meters
                varMeterConsumption(0).N_Count = CInt(IQ_JSON.Value({"consumption", "0", "activeCount"}, True).VALUE)
                varMeterConsumption(0).ReportDate = CLng(IQ_JSON.Value({"consumption", "0", "readingTime"}, True).VALUE)
                varMeterConsumption(0).W_Now = CDbl(IQ_JSON.Value({"consumption", "0", "wNow"}, True).VALUE)
                varMeterConsumption(0).Wh_LifeTime = CDbl(IQ_JSON.Value({"consumption", "0", "whLifetime"}, True).VALUE)
                varMeterConsumption(0).Wh_Today = CDbl(IQ_JSON.Value({"consumption", "0", "whToday"}, True).VALUE)
                varMeterConsumption(0).Wh_Week = CDbl(IQ_JSON.Value({"consumption", "0", "whLastSevenDays"}, True).VALUE)
                varMeterConsumption(0).V_RMS = CDbl(IQ_JSON.Value({"consumption", "0", "rmsVoltage"}, True).VALUE)
                varMeterConsumption(0).A_RMS = CDbl(IQ_JSON.Value({"consumption", "0", "rmsCurrent"}, True).VALUE)
                varMeterConsumption(0).PF = CDbl(IQ_JSON.Value({"consumption", "0", "pwrFactor"}, True).VALUE)

                For I As Integer = 0 To 1
                    varMeterConsumption(I + 1).W_Now = CDbl(IQ_JSON.Value({"consumption", "0", "Lines", I.ToString(), "wNow"}, True).VALUE)
                    varMeterConsumption(I + 1).Wh_LifeTime = CDbl(IQ_JSON.Value({"consumption", "0", "Lines", I.ToString(), "whLifetime"}, True).VALUE)
                    varMeterConsumption(I + 1).Wh_Today = CDbl(IQ_JSON.Value({"consumption", "0", "Lines", I.ToString(), "whToday"}, True).VALUE)
                    varMeterConsumption(I + 1).Wh_Week = CDbl(IQ_JSON.Value({"consumption", "0", "Lines", I.ToString(), "whLastSevenDays"}, True).VALUE)
                    varMeterConsumption(I + 1).V_RMS = CDbl(IQ_JSON.Value({"consumption", "0", "Lines", I.ToString(), "rmsVoltage"}, True).VALUE)
                    varMeterConsumption(I + 1).A_RMS = CDbl(IQ_JSON.Value({"consumption", "0", "Lines", I.ToString(), "rmsCurrent"}, True).VALUE)
                    varMeterConsumption(I + 1).PF = CDbl(IQ_JSON.Value({"consumption", "0", "Lines", I.ToString(), "pwrFactor"}, True).VALUE)
                Next

                ' Net Meters
                varMeterNet(0).N_Count = CInt(IQ_JSON.Value({"consumption", "1", "activeCount"}, True).VALUE)
                varMeterNet(0).ReportDate = CLng(IQ_JSON.Value({"consumption", "1", "readingTime"}, True).VALUE)
                varMeterNet(0).W_Now = CDbl(IQ_JSON.Value({"consumption", "1", "wNow"}, True).VALUE)
                varMeterNet(0).Wh_LifeTime = CDbl(IQ_JSON.Value({"consumption", "1", "whLifetime"}, True).VALUE)
                varMeterNet(0).Wh_Today = CDbl(IQ_JSON.Value({"consumption", "1", "whToday"}, True).VALUE)
                varMeterNet(0).Wh_Week = CDbl(IQ_JSON.Value({"consumption", "1", "whLastSevenDays"}, True).VALUE)
                varMeterNet(0).V_RMS = CDbl(IQ_JSON.Value({"consumption", "1", "rmsVoltage"}, True).VALUE)
                varMeterNet(0).A_RMS = CDbl(IQ_JSON.Value({"consumption", "1", "rmsCurrent"}, True).VALUE)
                varMeterNet(0).PF = CDbl(IQ_JSON.Value({"consumption", "1", "pwrFactor"}, True).VALUE)

                For I As Integer = 0 To 1
                    varMeterNet(I + 1).W_Now = CDbl(IQ_JSON.Value({"consumption", "1", "Lines", I.ToString(), "wNow"}, True).VALUE)
                    varMeterNet(I + 1).Wh_LifeTime = CDbl(IQ_JSON.Value({"consumption", "1", "Lines", I.ToString(), "whLifetime"}, True).VALUE)
                    varMeterNet(I + 1).Wh_Today = CDbl(IQ_JSON.Value({"consumption", "1", "Lines", I.ToString(), "whToday"}, True).VALUE)
                    varMeterNet(I + 1).Wh_Week = CDbl(IQ_JSON.Value({"consumption", "1", "Lines", I.ToString(), "whLastSevenDays"}, True).VALUE)
                    varMeterNet(I + 1).V_RMS = CDbl(IQ_JSON.Value({"consumption", "1", "Lines", I.ToString(), "rmsVoltage"}, True).VALUE)
                    varMeterNet(I + 1).A_RMS = CDbl(IQ_JSON.Value({"consumption", "1", "Lines", I.ToString(), "rmsCurrent"}, True).VALUE)
                    varMeterNet(I + 1).PF = CDbl(IQ_JSON.Value({"consumption", "1", "Lines", I.ToString(), "pwrFactor"}, True).VALUE)
                Next

                ' Reached only after every assignment above has run, so a set flag means all meter
                ' fields came from this response.
                varThreadUpdated = True
            End If
        Else
            Console.WriteLine(Now.ToLongTimeString() + "  Loading meter fail ")
        End If

    End Sub

    ''' <summary>
    ''' Fetches the per-inverter report list with credentials and records each inverter under its
    ''' serial number.
    ''' </summary>
    Private Sub __process_inverter()
        Console.WriteLine(Now.ToLongTimeString() + "  Loading inverter ....")
        Dim Http As String = ""         ' JSON DATA

        Dim oWebClient As New WebClient()
        oWebClient.Credentials = New NetworkCredential(varUserID, varUserPassword)

        For I As Integer = 1 To 3
            Try
                Http = oWebClient.DownloadString(varBaseURI & ":" & varBasePort & "/api/v1/production/inverters")
            Catch ex As Exception
                For K As Integer = 1 To 10
                    If Not varThreadFlag Then
                        Return
                    End If
                    Thread.Sleep(100)
                Next
                Continue For
            End Try
            Exit For
        Next
        oWebClient.Dispose()

        If Http.Length > 32 Then        ' Must be valid
            Console.WriteLine(Now.ToLongTimeString() + "  Loading inverter success ")
            File.WriteAllText("inverters.json", Http)

            IQ_JSON.Text = Http.Replace(vbCr, "").Replace(vbLf, "")

            ' Each top-level array element is one inverter, selected by its position as a string.
            ' If the count is zero, the loop is skipped.
            For I As Integer = 0 To IQ_JSON.Count() - 1
                Dim varINVERTER As Inverter = Nothing     ' inverter
                varINVERTER.ID = CLng(IQ_JSON.Value({I.ToString, "serialNumber"}, False).VALUE)
                varINVERTER.ReportDate = CLng(IQ_JSON.Value({I.ToString, "lastReportDate"}, False).VALUE)
                varINVERTER.DeviceType = CInt(IQ_JSON.Value({I.ToString, "devType"}, False).VALUE)
                ' Watt values go through CInt, so a fractional reading is rounded to a whole
                ' number.
                varINVERTER.W_Now = CInt(IQ_JSON.Value({I.ToString, "lastReportWatts"}, False).VALUE)
                varINVERTER.W_Max = CInt(IQ_JSON.Value({I.ToString, "maxReportWatts"}, False).VALUE)

                ' Keyed by serial number, so a later report replaces the earlier entry for the
                ' same inverter and new serials add entries.
                BySerialNumber(varINVERTER.ID) = varINVERTER
            Next

            ' Set whenever the response was longer than 32 characters, even if it held no
            ' inverters.
            varThreadUpdated = True
        Else
            Console.WriteLine(Now.ToLongTimeString() + "  Loading inverter fail ")
        End If
    End Sub

    ''' <summary>
    ''' Downloads the inventory with the same retry rule, but only saves it to a file; it is not
    ''' parsed and does not set the updated flag.
    ''' </summary>
    Private Sub __process_inventory()
        Console.WriteLine(Now.ToLongTimeString() + "  Loading inventory ....")
        Dim Http As String = ""         ' JSON DATA

        Dim oWebClient As New WebClient()
        oWebClient.Credentials = New NetworkCredential(varUserID, varUserPassword)

        For I As Integer = 1 To 3
            Try
                Http = oWebClient.DownloadString(varBaseURI & ":" & varBasePort & "/inventory.json")
            Catch ex As Exception
                For K As Integer = 1 To 10
                    If Not varThreadFlag Then
                        Return
                    End If
                    Thread.Sleep(100)
                Next
                Continue For
            End Try
            Exit For
        Next
        oWebClient.Dispose()

        If Http.Length > 32 Then        ' Must be valid
            Console.WriteLine(Now.ToLongTimeString() + "  Loading inventory success ")
            File.WriteAllText("inventory.json", Http)

        Else
            Console.WriteLine(Now.ToLongTimeString() + "  Loading inventory fail ")
        End If
    End Sub

    ''' <summary>
    ''' Worker loop: it runs all three fetches once, then idles until the clock's minute changes,
    ''' repeating while the run flag is set.
    ''' </summary>
    Private Sub __process()
        Do While varThreadFlag

            ' Example: a cycle starting at 10:15:40 that ends at 10:15:55 waits until 10:16:00. If
            ' it ends at 10:16:05, the minute already differs and the next cycle starts at once.
            Dim oMinute As Double = Now.Minute
            __process_meters()
            __process_inverter()
            __process_inventory()

            ' Checking the flag here lets a stop take effect within about 200 ms during the idle
            ' wait.
            Do While Now.Minute = oMinute And varThreadFlag
                Threading.Thread.Sleep(200)
            Loop
        Loop
    End Sub


    ''' <summary>
    ''' Copies all nine fields, but the parsing above never assigns V_RMS, A_RMS, PF, Wh_Today or
    ''' Wh_Week for this meter.
    ''' </summary>
    Public Function METER_Inverters() As Meter
        METER_Inverters.ReportDate = varMeterInverters.ReportDate
        METER_Inverters.N_Count = varMeterInverters.N_Count
        METER_Inverters.W_Now = varMeterInverters.W_Now
        METER_Inverters.V_RMS = varMeterInverters.V_RMS
        METER_Inverters.A_RMS = varMeterInverters.A_RMS
        METER_Inverters.PF = varMeterInverters.PF
        METER_Inverters.Wh_Today = varMeterInverters.Wh_Today
        METER_Inverters.Wh_Week = varMeterInverters.Wh_Week
        METER_Inverters.Wh_LifeTime = varMeterInverters.Wh_LifeTime
    End Function

    ''' <summary>
    ''' Index 0 gives the totals, and 1 or 2 gives one line. Reading time and count always come from
    ''' index 0, because line entries are never given them. An index outside 0 to 2 throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Function METER_Production(Optional Index As Integer = 0) As Meter
        METER_Production.ReportDate = varMeterProduction(0).ReportDate
        METER_Production.N_Count = varMeterProduction(0).N_Count
        METER_Production.W_Now = varMeterProduction(Index).W_Now
        METER_Production.V_RMS = varMeterProduction(Index).V_RMS
        METER_Production.A_RMS = varMeterProduction(Index).A_RMS
        METER_Production.PF = varMeterProduction(Index).PF
        METER_Production.Wh_Today = varMeterProduction(Index).Wh_Today
        METER_Production.Wh_Week = varMeterProduction(Index).Wh_Week
        METER_Production.Wh_LifeTime = varMeterProduction(Index).Wh_LifeTime
    End Function

    ''' <summary>
    ''' Same index rule as METER_Production: 0 for totals, 1 or 2 for a line, with time and count
    ''' taken from the totals.
    ''' </summary>
    Public Function METER_Consumption(Optional Index As Integer = 0) As Meter
        METER_Consumption.ReportDate = varMeterConsumption(0).ReportDate
        METER_Consumption.N_Count = varMeterConsumption(0).N_Count
        METER_Consumption.W_Now = varMeterConsumption(Index).W_Now
        METER_Consumption.V_RMS = varMeterConsumption(Index).V_RMS
        METER_Consumption.A_RMS = varMeterConsumption(Index).A_RMS
        METER_Consumption.PF = varMeterConsumption(Index).PF
        METER_Consumption.Wh_Today = varMeterConsumption(Index).Wh_Today
        METER_Consumption.Wh_Week = varMeterConsumption(Index).Wh_Week
        METER_Consumption.Wh_LifeTime = varMeterConsumption(Index).Wh_LifeTime
    End Function

    ''' <summary>
    ''' Same index rule as METER_Production, applied to the meter filled from consumption entry 1.
    ''' </summary>
    Public Function METER_Net(Optional Index As Integer = 0) As Meter
        METER_Net.ReportDate = varMeterNet(0).ReportDate
        METER_Net.N_Count = varMeterNet(0).N_Count
        METER_Net.W_Now = varMeterNet(Index).W_Now
        METER_Net.V_RMS = varMeterNet(Index).V_RMS
        METER_Net.A_RMS = varMeterNet(Index).A_RMS
        METER_Net.PF = varMeterNet(Index).PF
        METER_Net.Wh_Today = varMeterNet(Index).Wh_Today
        METER_Net.Wh_Week = varMeterNet(Index).Wh_Week
        METER_Net.Wh_LifeTime = varMeterNet(Index).Wh_LifeTime
    End Function

    '=========================================== POLLING

    Public Function Polling_Is_Running() As Boolean
        ' Reports the run flag rather than the thread's state, so it reads false as soon as a stop
        ' clears the flag.
        Return varThreadFlag
    End Function

    ''' <summary>
    ''' Callers set this to false after reading, so the next true means at least one parse finished
    ''' since then.
    ''' </summary>
    Public Property Polling_Is_Updated() As Boolean
        Get
            Return varThreadUpdated
        End Get
        Set(value As Boolean)
            varThreadUpdated = value
        End Set
    End Property


    ''' <summary>
    ''' Aborts the worker thread and then clears the run flag, so a following Polling_Start begins
    ''' from a stopped state.
    ''' </summary>
    Public Sub Polling_Stop()
        If Polling_Is_Running() Then
            varThread.Abort()
            varThreadFlag = False
        End If
    End Sub

    ''' <summary>
    ''' Stops any running worker first so that only one thread polls. The flag is set before Start
    ''' so the loop's first check passes.
    ''' </summary>
    Public Sub Polling_Start()
        If Polling_Is_Running() Then
            Polling_Stop()
        End If
        varThreadFlag = True
        varThread = New Thread(AddressOf __process)
        varThread.Start()
    End Sub
End Class
