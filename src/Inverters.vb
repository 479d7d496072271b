''' <summary>
''' The last reading of each micro-inverter, kept by serial number, with the day's highest and
''' mean power that the gateway does not report.
''' </summary>
Public Class Inverters
    Private varReadings As New Dictionary(Of Long, Inverter)
    Private varDaySum As New Dictionary(Of Long, Double)
    Private varDayCount As New Dictionary(Of Long, Integer)

    ''' <summary>
    ''' Get gives an empty Inverter for a serial number never stored. Set restarts W_Max_Day and
    ''' W_Avg on a new calendar day of ReportDate, and counts a report polled again only once.
    ''' </summary>
    Public Property BySerialNumber(SerialNumber As Long) As Inverter
        Get
            SyncLock varReadings
                Dim res As Inverter = Nothing
                varReadings.TryGetValue(SerialNumber, res)
                Return res
            End SyncLock
        End Get
        Set(value As Inverter)
            SyncLock varReadings
                Dim last As Inverter = Nothing
                Dim sameDay As Boolean = varReadings.TryGetValue(SerialNumber, last) AndAlso
                    ToWindowTime(last.ReportDate).Date = ToWindowTime(value.ReportDate).Date
                If Not sameDay Then
                    last.W_Max_Day = 0
                    varDaySum(SerialNumber) = 0
                    varDayCount(SerialNumber) = 0
                End If
                If Not sameDay OrElse last.ReportDate <> value.ReportDate Then
                    varDaySum(SerialNumber) += value.W_Now
                    varDayCount(SerialNumber) += 1
                End If
                value.W_Max_Day = Math.Max(last.W_Max_Day, value.W_Now)
                value.W_Avg = varDaySum(SerialNumber) / varDayCount(SerialNumber)
                varReadings(SerialNumber) = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' The gateway's Unix seconds as a local date.
    ''' </summary>
    Public Function ToWindowTime(unixTime As Long) As Date
        Return New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(unixTime).ToLocalTime()
    End Function
End Class
