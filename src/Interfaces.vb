''' <summary>
''' Two behaviourless value records, each with a Long report date: a meter reading held mostly as
''' Doubles, and an inverter report carrying a Long ID.
''' </summary>
Public Structure Meter
    Dim ReportDate As Long
    Dim N_Count As Integer
    Dim W_Now As Double
    Dim V_RMS As Double
    Dim A_RMS As Double
    Dim PF As Double
    Dim Wh_Today As Double
    Dim Wh_Week As Double
    Dim Wh_LifeTime As Double
End Structure

Public Structure Inverter
    Dim ID As Long
    Dim ReportDate As Long
    Dim DeviceType As Integer
    Dim W_Now As Integer
    Dim W_Max As Integer
    Dim W_Avg As Double
    Dim W_Max_Day As Double
End Structure
