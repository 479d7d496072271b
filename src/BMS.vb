''' <summary>
''' Polls the battery management system over its RS232 line (protocol version 2.5 frames) and
''' keeps the readings of the last good poll.
''' </summary>
Public Class BMS
    Public Property PortName As String = ""
    Public Property Baudrate As Integer = 9600
    ''' <summary>
    ''' Seconds between two polls.
    ''' </summary>
    Public Property PollingInterval As Integer = 10

    Private varThreadFlag As Boolean = False

    Private varThread As Threading.Thread
    Private varPort As IO.Ports.SerialPort

    Private varCells(15) As Double
    Private varVoltage As Double
    Private varCurrent As Double
    Private varRemaining As Double
    Private varFullCharge As Double
    Private varDesign As Double
    Private varTemperature As Double
    Private varTemperatureMOSFET As Double
    Private varCycle As Integer
    Private varInstruction As Integer
    Private varStatus As Long
    Private varPowers As New Queue(Of Double)

    ''' <summary>
    ''' Upper-case hex padded with zeros, e.g. ToHex(26, 4) gives 001A.
    ''' </summary>
    Public Function ToHex(Value As Long, Digits As Integer) As String
        Return Hex(Value).PadLeft(Digits, "0"c)
    End Function

    ''' <summary>
    ''' LENGTH of a frame: LENID, the count of INFO characters, under LCHKSUM in the high 4 bits.
    ''' </summary>
    Private Function __length(INFO As String) As String
        Dim LENID As Integer = INFO.Length
        Dim LCHKSUM As Integer = (16 - ((LENID And &HF) + ((LENID >> 4) And &HF) + ((LENID >> 8) And &HF)) Mod 16) Mod 16
        Return ToHex((LCHKSUM << 12) Or LENID, 4)
    End Function

    ''' <summary>
    ''' CHKSUM of a frame: the ASCII sum of everything between "~" and CHKSUM, negated mod 65536.
    ''' </summary>
    Private Function __checksum(body As String) As String
        Dim sum As Integer = 0
        For Each c As Char In body
            sum += AscW(c)
        Next
        Return ToHex((65536 - sum Mod 65536) Mod 65536, 4)
    End Function

    ''' <summary>
    ''' Sends one command for pack 01 and returns the reply's INFO, or Nothing when the reply's
    ''' LENGTH, CHKSUM or return code is wrong. A missing reply throws after the read timeout.
    ''' </summary>
    Private Function __request(CID2 As Integer) As String
        Dim body As String = "250146" & ToHex(CID2, 2) & __length("01") & "01"
        varPort.DiscardInBuffer()
        varPort.Write("~" & body & __checksum(body) & vbCr)

        Dim reply As String = varPort.ReadTo(vbCr)
        reply = reply.Substring(reply.IndexOf("~") + 1)
        body = reply.Substring(0, reply.Length - 4)
        Dim INFO As String = body.Substring(12)
        If reply.EndsWith(__checksum(body)) And body.Substring(8, 4) = __length(INFO) And body.Substring(6, 2) = "00" Then
            Return INFO
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads Bytes bytes of hex from INFO at P and moves P past them.
    ''' </summary>
    Private Function __value(INFO As String, ByRef P As Integer, Optional Bytes As Integer = 1) As Integer
        __value = Convert.ToInt32(INFO.Substring(P, Bytes * 2), 16)
        P += Bytes * 2
    End Function

    Private Sub __process_battery()
        Console.WriteLine(Now.ToLongTimeString() + "  Loading battery ....")
        Try
            If varPort Is Nothing OrElse Not varPort.IsOpen Then
                varPort = New IO.Ports.SerialPort(PortName, Baudrate, IO.Ports.Parity.None, 8, IO.Ports.StopBits.One)
                varPort.ReadTimeout = 1000
                varPort.Open()
            End If
            Dim analog As String = __request(&H42)
            Dim state As String = __request(&H44)

            If analog IsNot Nothing And state IsNot Nothing Then
                ' Analog values: INFOFLAG, pack number, cells, temperatures, current, voltage,
                ' remaining capacity, user-defined count, full-charge capacity, cycle, design capacity.
                Dim P As Integer = 4
                Dim cells(__value(analog, P) - 1) As Double
                For I As Integer = 0 To cells.Length - 1
                    cells(I) = __value(analog, P, 2) / 1000.0
                Next
                Dim temperatures(__value(analog, P) - 1) As Double
                For I As Integer = 0 To temperatures.Length - 1
                    temperatures(I) = (__value(analog, P, 2) - 2731) / 10.0
                Next
                Dim current As Integer = __value(analog, P, 2)
                varCurrent = If(current >= 32768, current - 65536, current) / 100.0
                varVoltage = __value(analog, P, 2) / 1000.0
                varRemaining = __value(analog, P, 2) / 100.0
                P += 2
                varFullCharge = __value(analog, P, 2) / 100.0
                varCycle = __value(analog, P, 2)
                varDesign = __value(analog, P, 2) / 100.0
                varCells = cells
                ' The last two sensors are the MOSFET and the environment.
                varTemperature = temperatures.Take(temperatures.Length - 2).Average()
                varTemperatureMOSFET = temperatures(temperatures.Length - 2)

                ' Alarm and state: the cell and temperature alarms and the three current and
                ' voltage alarms are skipped.
                P = 4
                Dim cellAlarms As Integer = __value(state, P)
                P += cellAlarms * 2
                Dim temperatureAlarms As Integer = __value(state, P)
                P += temperatureAlarms * 2 + 6
                Dim protect1 As Long = __value(state, P)
                Dim protect2 As Long = __value(state, P)
                varInstruction = __value(state, P)
                P += 2
                Dim fault As Long = __value(state, P)
                P += 4
                varStatus = (protect1 << 24) Or (protect2 << 16) Or (fault << 8) Or __value(state, P)

                SyncLock varPowers
                    varPowers.Enqueue(Power)
                    If varPowers.Count > 12 Then varPowers.Dequeue()
                End SyncLock

                Console.WriteLine(Now.ToLongTimeString() + "  Loading battery success ")
                Polling_Is_Updated = True
                Return
            End If
        Catch ex As Exception
            ' The port is opened again on the next poll.
            If varPort IsNot Nothing Then varPort.Close()
        End Try
        Console.WriteLine(Now.ToLongTimeString() + "  Loading battery fail ")
    End Sub

    Private Sub __process()
        Do While varThreadFlag
            __process_battery()
            ' Waits PollingInterval seconds in 100 ms steps, checking the stop flag so Polling_Stop
            ' is not held up by the wait.
            For K As Integer = 1 To PollingInterval * 10
                If Not varThreadFlag Then Exit For
                Threading.Thread.Sleep(100)
            Next
        Loop
        If varPort IsNot Nothing Then varPort.Close()
    End Sub

    '=========================================== READINGS

    Public Function Voltage() As Double
        Return varVoltage
    End Function

    ''' <summary>
    ''' Amperes, positive while charging.
    ''' </summary>
    Public Function Current() As Double
        Return varCurrent
    End Function

    Public Function Power() As Double
        Return varVoltage * varCurrent
    End Function

    ''' <summary>
    ''' The mean Power of the last 12 good readings.
    ''' </summary>
    Public Function AveragePower() As Double
        SyncLock varPowers
            If varPowers.Count = 0 Then Return 0
            Return varPowers.Average()
        End SyncLock
    End Function

    Public Function VoltageCell(Index As Integer) As Double
        Return varCells(Index)
    End Function

    Public Function VoltageCellMax() As Double
        Return varCells.Max()
    End Function

    Public Function VoltageCellMin() As Double
        Return varCells.Min()
    End Function

    Public Function RemainingCapacity() As Double
        Return varRemaining
    End Function

    Public Function FullChargeCapacity() As Double
        Return varFullCharge
    End Function

    Public Function DesignCapacity() As Double
        Return varDesign
    End Function

    Public Function RemainingEnergy() As Double
        Return varRemaining * varVoltage
    End Function

    Public Function FullChargeEnergy() As Double
        Return varFullCharge * varVoltage
    End Function

    Public Function DesignEnergy() As Double
        Return varDesign * varVoltage
    End Function

    Public Function StatusOfCharge() As Double
        Return varRemaining / varFullCharge
    End Function

    Public Function StatusOfHealth() As Double
        Return varFullCharge / varDesign
    End Function

    ''' <summary>
    ''' Whole minutes until FullChargeEnergy at Rate watts; a Rate of 0 takes AveragePower.
    ''' </summary>
    Public Function RunTimeToFull(Rate As Double) As Long
        If Rate = 0 Then Rate = AveragePower()
        Return Int((FullChargeEnergy() - RemainingEnergy()) / Math.Abs(Rate) * 60)
    End Function

    ''' <summary>
    ''' Whole minutes until empty at Rate watts; a Rate of 0 takes AveragePower.
    ''' </summary>
    Public Function RunTimeToEmpty(Rate As Double) As Long
        If Rate = 0 Then Rate = AveragePower()
        Return Int(RemainingEnergy() / Math.Abs(Rate) * 60)
    End Function

    ''' <summary>
    ''' Mean of the cell sensors, in degrees Celsius.
    ''' </summary>
    Public Function Temperature() As Double
        Return varTemperature
    End Function

    Public Function Temperature_MOSFET() As Double
        Return varTemperatureMOSFET
    End Function

    Public Function Cycle() As Integer
        Return varCycle
    End Function

    Public Function MOSFET_CHARGE() As Boolean
        Return (varInstruction And &H2) <> 0
    End Function

    Public Function MOSFET_DISCHARGE() As Boolean
        Return (varInstruction And &H4) <> 0
    End Function

    ''' <summary>
    ''' Protect state 1, protect state 2, fault state and warn state 1, high byte first.
    ''' </summary>
    Public Function STATUS() As Long
        Return varStatus
    End Function

    '=========================================== POLLING

    Public Function Polling_Is_Running() As Boolean
        Return varThread IsNot Nothing AndAlso varThread.IsAlive
    End Function

    ''' <summary>
    ''' Becomes true after a good poll; callers clear it to detect the next one.
    ''' </summary>
    Public Property Polling_Is_Updated As Boolean = False

    ''' <summary>
    ''' The thread ends within about a second, once a running request is answered or times out.
    ''' </summary>
    Public Sub Polling_Stop()
        varThreadFlag = False
    End Sub

    Public Sub Polling_Start()
        Polling_Stop()
        If varThread IsNot Nothing Then varThread.Join()
        varThreadFlag = True
        varThread = New Threading.Thread(AddressOf __process)
        varThread.Start()
    End Sub
End Class
