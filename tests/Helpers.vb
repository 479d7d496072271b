<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A gateway on 127.0.0.1 that serves fixed answers by path; every path but production.json
''' asks for the Basic credentials envoy / Password.
''' </summary>
Public Class TestGateway
    Implements IDisposable
    ''' <summary>
    ''' Holds every path received, rejected ones too, under its own lock, because the serving task
    ''' adds to it while Served reads it.
    ''' </summary>
    Public ReadOnly Requests As New List(Of String)
    Private ReadOnly Listener As New Net.HttpListener

    Public Sub New(Port As Integer, Password As String, Answers As Dictionary(Of String, String))
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Listener.Start()
        ' The header a client must send: the Base64 of envoy:Password.
        Dim authorization As String = "Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("envoy:" & Password))
        Threading.Tasks.Task.Run(
            Sub()
                ' GetContext throws once Dispose closes the listener, and the catch then ends the
                ' task.
                Try
                    Do
                        Dim context = Listener.GetContext()
                        Dim path As String = context.Request.Url.AbsolutePath
                        SyncLock Requests
                            Requests.Add(path)
                        End SyncLock
                        ' production.json needs no credentials. Any other path with a missing or
                        ' different Authorization header gets 401, a Basic challenge and an empty
                        ' body.
                        If path <> "/production.json" And context.Request.Headers("Authorization") <> authorization Then
                            context.Response.StatusCode = 401
                            context.Response.AddHeader("WWW-Authenticate", "Basic realm=""envoy""")
                        Else
                            ' Answers go out as UTF-8 bytes exactly as built, so EnvoyTests can
                            ' compare the files it saves with them.
                            Dim body() As Byte = Text.Encoding.UTF8.GetBytes(Answers(path))
                            context.Response.OutputStream.Write(body, 0, body.Length)
                        End If
                        context.Response.Close()
                    Loop
                Catch ex As Exception
                    ' stopped
                End Try
            End Sub)
    End Sub

    Public Function Served(Path As String) As Boolean
        SyncLock Requests
            Return Requests.Contains(Path)
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub

    ''' <summary>
    ''' Meters with every field the monitor reads: each value derives from the power W, and each of
    ''' the two lines carries half of it.
    ''' </summary>
    Private Shared Function Meter(W As Double, Optional Lines As Boolean = True) As String
        ' For example, Meter(1500) gives wNow 1500, whLifetime 1500000, whToday 6000,
        ' whLastSevenDays 42000 and rmsCurrent 6.25, plus two lines of Meter(750) that have no
        ' lines of their own. Answers later turns the single quotes into double quotes.
        Return "{'activeCount':2,'readingTime':1781258400,'wNow':" & W & ",'whLifetime':" & W * 1000 & ",'whToday':" & W * 4 &
            ",'whLastSevenDays':" & W * 28 & ",'rmsVoltage':240,'rmsCurrent':" & W / 240 & ",'pwrFactor':0.5" &
            If(Lines, ",'lines':[" & Meter(W / 2, False) & "," & Meter(W / 2, False) & "]", "") & "}"
    End Function

    Public Shared Function Answers(Serials As IEnumerable(Of Long), Watts As Func(Of Integer, Integer)) As Dictionary(Of String, String)
        ' Every inverter reports the fixed time 1781258400 and a maximum 40 W above Watts(i),
        ' where i counts from 0.
        Dim inverters = Serials.Select(Function(s, i) "{'serialNumber':'" & s & "','lastReportDate':1781258400,'devType':1,'lastReportWatts':" & Watts(i) & ",'maxReportWatts':" & Watts(i) + 40 & "}")
        Return New Dictionary(Of String, String) From {
            {"/production.json", ("{'production':[{'activeCount':9,'readingTime':1781258400,'wNow':1400,'whLifetime':2500000}," & Meter(1500) &
                "],'consumption':[" & Meter(600) & "," & Meter(-900) & "]}").Replace("'", """")},
            {"/api/v1/production/inverters", ("[" & String.Join(",", inverters) & "]").Replace("'", """")},
            {"/inventory.json", "[{""type"":""PCU"",""devices"":[" & String.Join(",", Serials.Select(Function(s) "{""serial_num"":""" & s & """}")) & "]}]"}}
    End Function
End Class

Public Module Helpers
    ''' <summary>
    ''' Nine serial numbers, 122011000001 to 122011000009.
    ''' </summary>
    Public ReadOnly SampleSerials As Long() = Enumerable.Range(1, 9).Select(Function(i) 122011000000L + i).ToArray()

    ''' <summary>
    ''' Waits up to Seconds for Condition, keeping the window's messages flowing.
    ''' </summary>
    Public Function WaitFor(Condition As Func(Of Boolean), Optional Seconds As Integer = 20) As Boolean
        Dim limit As Date = Now.AddSeconds(Seconds)
        ' The condition is checked before the time limit, so it still wins on the last round.
        ' DoEvents lets window messages run between the 50 ms sleeps.
        Do Until Condition()
            If Now > limit Then Return False
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' A new empty working folder for the monitor, holding copies of the files named.
    ''' </summary>
    Public Function WorkFolder(ParamArray Files() As String) As String
        ' A GUID in the name gives each call a folder of its own.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "envoy-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        For Each f In Files
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, f), Path.Combine(folder, f))
        Next
        ' Relative names such as monitor, production.json or inventory.json resolve in this
        ' process-wide current directory. The assembly attribute above runs the tests one at a
        ' time, so no two tests share it at once.
        Environment.CurrentDirectory = folder
        Return folder
    End Function
End Module
