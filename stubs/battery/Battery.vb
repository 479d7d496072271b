' Stand-in for the battery, a device: it holds the other end of the serial line and answers the
' analog (0x42) and alarm and state (0x44) requests of protocol version 2.5 with frames built from
' its own state. Start it as: mono battery.exe PORT [BAUDRATE].
Public Module Battery
    Private Const FullCharge As Double = 100.0        ' Ah
    Private Const Design As Double = 105.0            ' Ah
    Private Const Cycles As Integer = 123
    Private Remaining As Double = 60.0                ' Ah
    Private LastTime As Date = Now

    ''' <summary>
    ''' A reply frame: VER 25, ADR 01, CID1 46, the return code, LENGTH, INFO and CHKSUM, then CR.
    ''' </summary>
    Public Function Frame(ReturnCode As Integer, INFO As String) As String
        Dim L As Integer = INFO.Length
        Dim body As String = "250146" & ReturnCode.ToString("X2") & (((16 - ((L And 15) + ((L >> 4) And 15) + (L >> 8)) Mod 16) Mod 16) << 12 Or L).ToString("X4") & INFO
        Return "~" & body & ((65536 - body.Sum(Function(c) AscW(c)) Mod 65536) Mod 65536).ToString("X4") & vbCr
    End Function

    ''' <summary>
    ''' Amperes: charging while the sun is up (6:00 to 18:00), discharging 6 to 8 A at night.
    ''' </summary>
    Private Function Current() As Double
        Dim sun As Double = Math.Sin((Now.TimeOfDay.TotalHours - 6) / 12 * Math.PI)
        Return Math.Round(If(sun > 0, 25 * sun, -6 - 2 * Math.Abs(Math.Sin(Now.TimeOfDay.TotalMinutes))), 2)
    End Function

    Public Function Reply(Request As String) As String
        Dim CID2 As String = Request.Substring(Request.IndexOf("~") + 7, 2)
        Remaining = Math.Min(FullCharge, Math.Max(0, Remaining + Current() * (Now - LastTime).TotalHours))
        LastTime = Now
        If CID2 = "42" Then
            Dim cells = Enumerable.Range(0, 16).Select(Function(i) CInt(3250 + 100 * Remaining / FullCharge + (i * 7) Mod 11)).ToArray()
            Dim temperatures() As Integer = {2981, 2984, 2986, 2983, 3031, 2951}   ' 4 cells, MOSFET, environment
            Return Frame(0, "000110" & String.Concat(cells.Select(Function(v) v.ToString("X4"))) & "06" &
                String.Concat(temperatures.Select(Function(v) v.ToString("X4"))) & (CInt(Current() * 100) And &HFFFF).ToString("X4") &
                cells.Sum().ToString("X4") & CInt(Remaining * 100).ToString("X4") & "03" & CInt(FullCharge * 100).ToString("X4") &
                Cycles.ToString("X4") & CInt(Design * 100).ToString("X4"))
        ElseIf CID2 = "44" Then
            ' No alarm, no protection, no fault; instruction state 06: both MOSFETs on.
            Return Frame(0, "000110" & New String("0"c, 32) & "06" & New String("0"c, 12) & "000000" & "0000" & "06" & "00" & "00" & "0000" & "0000")
        End If
        Return Frame(4, "")
    End Function

    Sub Main(args() As String)
        Dim port As New IO.Ports.SerialPort(args(0), If(args.Length > 1, CInt(args(1)), 9600), IO.Ports.Parity.None, 8, IO.Ports.StopBits.One)
        port.Open()
        Console.WriteLine("Battery stand-in on " & args(0))
        Do
            port.Write(Reply(port.ReadTo(vbCr)))
        Loop
    End Sub
End Module
