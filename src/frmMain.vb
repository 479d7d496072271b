' Loads a JSON configuration once at startup that describes an FTP target, an Envoy controller, a
' battery port and groups of solar panels, and flattens the panel serial numbers into parallel
' arrays ordered group by group. Checking chkThread configures and starts polling on ENVOY and
' BATTERY. A timer then builds a page whenever either of them reports an update: it fills the
' <!NAME> placeholders in template.html from both sources, redraws the panel diagram into
' panels.png, writes the page locally, and hands index.html and panels.png to a background thread
' for FTP upload. UnderProcess stops timer ticks from overlapping, and FTPThread_Processing stops
' a second upload from starting while one is running. Finish aborts the upload, stops both pollers
' and waits for them, both on unchecking and on dispose.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Threading
Imports System.Net
Imports System.IO


Public Class frmMain
    '
    Dim BATTERY As New BMS
    ''' <summary>
    ''' ENVOY and BATTERY are configured and started in chkThread_CheckedChanged. Their values are
    ''' read by the timer's page build, which clears their Polling_Is_Updated flags only once a page
    ''' has been built.
    ''' </summary>
    Dim ENVOY As New EnvoyIQ
    ''' <summary>
    ''' CONFIG stays loaded for the form's lifetime. frmMain_Load reads the connection settings from
    ''' it once, while Panel_Drawing reads the Graphic and Solar sections again on every drawing.
    ''' </summary>
    Dim CONFIG As New json
    '
    Dim ftp_uri As String
    ''' <summary>
    ''' ftp_path is normalised in frmMain_Load so that it starts with "/" and has no trailing "/".
    ''' The upload code then builds its URI by joining ftp_uri, ftp_path and ftp_file with nothing
    ''' added between them.
    ''' </summary>
    Dim ftp_path As String
    Dim ftp_user As String
    Dim ftp_pass As String
    Dim ftp_file As String
    '
    Dim envoy_uri As String
    Dim envoy_port As String
    Dim envoy_serialnumber As String
    Dim envoy_installerpassword As String
    Dim envoy_polling As Integer
    '
    Dim battery_model As String
    Dim battery_port As String
    Dim battery_baudrate As Integer
    Dim battery_polling As Integer
    '
    Dim PANEL_SN() As Int64 = Nothing
    ''' <summary>
    ''' The arrays with one entry per panel (PANEL_SN, PANEL_GRP, PANEL_CX, PANEL_CY) list every
    ''' group's panels in configuration order. The arrays with one entry per group (PANEL_GPN,
    ''' PANEL_GTT, PANEL_GTX) give each group's count, total and title. A group's panels occupy a
    ''' contiguous run that starts at the sum of PANEL_GPN over all earlier groups.
    ''' </summary>
    Dim PANEL_GRP() As Integer = Nothing
    Dim PANEL_GPN() As Integer = Nothing
    ''' <summary>
    ''' PANEL_GTT holds each group's sum of W_Now over its panels. It is recomputed from zero on
    ''' every toHTML_Envoy call.
    ''' </summary>
    Dim PANEL_GTT() As Integer = Nothing
    Dim PANEL_GTX() As String = Nothing
    ''' <summary>
    ''' PANEL_CX and PANEL_CY hold each panel's centre in bitmap pixels. Panel_Drawing writes them
    ''' and uses them in the same pass to centre the power label.
    ''' </summary>
    Dim PANEL_CX() As Double = Nothing
    Dim PANEL_CY() As Double = Nothing
    '
    Dim LocalWebFolder As String = "C:\Bitnami\wampstack-7.2.28-0\apache2\htdocs"
    ''' <summary>
    ''' UnderProcess is true for the whole body of timerRefresh_Tick, so a tick that arrives while a
    ''' page is still being built returns at once.
    ''' </summary>
    Dim UnderProcess As Boolean = False
    Dim FTPThread As System.Threading.Thread
    ''' <summary>
    ''' FTPThread_Processing is set on the UI thread before the upload thread starts. It is cleared
    ''' by __ftp_thread when that thread ends, or by Finish after an abort, so the timer starts a
    ''' new upload only after the previous one is over.
    ''' </summary>
    Dim FTPThread_Processing As Boolean = False
    '
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        '
        ' Read Configuration file
        '
        CONFIG.Text = File.ReadAllText("envoy.json").Replace(vbCr, "").Replace(vbLf, "")
        '
        If CONFIG.Count > 0 Then
            ''''''''''''''''''''''
            ' FTP Configuration '
            ''''''''''''''''''''''
            ftp_uri = CONFIG.Value({"FTP", "URI"}, True).ToText
            ftp_path = CONFIG.Value({"FTP", "Path"}, True).ToText
            ' The trailing slash is removed and then a leading slash is added. For example, "www/"
            ' becomes "/www", while "/" becomes "" and then "/" again, and an empty path also ends
            ' up as "/".
            If ftp_path.EndsWith("/") Then ftp_path = ftp_path.Substring(0, ftp_path.Length - 1)
            If Not ftp_path.StartsWith("/") Then ftp_path = "/" & ftp_path
            ftp_file = CONFIG.Value({"FTP", "Filename"}, True).ToText
            ' ftp_path still ends in "/" only when it was configured as "" or "/". In that case
            ' "index.html" is appended as given, and otherwise a "/" is put in front of the file
            ' name.
            If Not ftp_path.EndsWith("/") Then
                If Not ftp_file.StartsWith("/") Then ftp_file = "/" & ftp_file
            End If
            ftp_user = CONFIG.Value({"FTP", "UserID"}, True).ToText
            ftp_pass = CONFIG.Value({"FTP", "Password"}, True).ToText
            ''''''''''''''''''''
            ' Envoy Controller '
            ''''''''''''''''''''
            envoy_uri = CONFIG.Value({"Envoy", "URI"}, True).ToText
            envoy_port = CONFIG.Value({"Envoy", "Port"}, True).ToText
            envoy_serialnumber = CONFIG.Value({"Envoy", "SerialNumber"}, True).ToText
            envoy_installerpassword = CONFIG.Value({"Envoy", "InstallerPassword"}, True).ToText
            envoy_polling = CONFIG.Value({"Envoy", "Polling"}, True).ToInteger

            ''''''''''''''''''''''
            ' Battery Controller '
            ''''''''''''''''''''''
            battery_model = CONFIG.Value({"Battery", "Model"}, True).ToText
            battery_port = CONFIG.Value({"Battery", "Port"}, True).ToText
            battery_baudrate = CONFIG.Value({"Battery", "Baudrate"}, True).ToInteger
            battery_polling = CONFIG.Value({"Battery", "Polling"}, True).ToInteger
            '
            ' Solar Panels Group List
            '
            Dim SOLAR_GROUP_CNT As Integer = CONFIG.Value({"Solar"}, True).VALUES.Length

            ' The group arrays get one slot per Solar entry. The per-panel arrays are grown group
            ' by group below instead, because the panel total is known only after every group has
            ' been visited.
            ReDim PANEL_GPN(0 To SOLAR_GROUP_CNT - 1)
            ReDim PANEL_GTT(0 To SOLAR_GROUP_CNT - 1)
            ReDim PANEL_GTX(0 To SOLAR_GROUP_CNT - 1)
            '
            For I As Integer = 0 To SOLAR_GROUP_CNT - 1
                '
                PANEL_GTX(I) = CONFIG.Value({"Solar", I.ToString, "Title"}, True).ToText
                PANEL_GPN(I) = CONFIG.Value({"Solar", I.ToString, "Panels"}, True).VALUES.Length
                '
                Dim DX As Integer = 0
                '
                If PANEL_SN IsNot Nothing Then
                    ' DX is the number of panels already stored, which is where this group's run
                    ' begins. For example, groups of 4 and 6 panels give DX values of 0 and then
                    ' 4, and the arrays grow to lengths 4 and then 10.
                    DX = PANEL_SN.Length
                    '
                    ReDim Preserve PANEL_SN(0 To DX + PANEL_GPN(I) - 1)
                    ReDim Preserve PANEL_GRP(0 To DX + PANEL_GPN(I) - 1)
                    ReDim Preserve PANEL_CX(0 To DX + PANEL_GPN(I) - 1)
                    ReDim Preserve PANEL_CY(0 To DX + PANEL_GPN(I) - 1)
                Else
                    ReDim PANEL_SN(0 To PANEL_GPN(I) - 1)
                    ReDim PANEL_GRP(0 To PANEL_GPN(I) - 1)
                    ReDim PANEL_CX(0 To PANEL_GPN(I) - 1)
                    ReDim PANEL_CY(0 To PANEL_GPN(I) - 1)
                End If
                '
                For J As Integer = 0 To PANEL_GPN(I) - 1
                    ' Val converts the serial-number text by reading its leading digits, and gives
                    ' 0 when there are none.
                    PANEL_SN(DX + J) = Val(CONFIG.Value({"Solar", I.ToString, "Panels", J.ToString, "SerialNumber"}, True).ToText)
                    PANEL_GRP(DX + J) = I
                Next
            Next
        Else
            ' When CONFIG.Count is zero, the error is shown and End terminates the application
            ' before the timer is ever started.
            MsgBox("Can not load configuration 'envoy.json'", MsgBoxStyle.Critical, "Error")
            End
        End If

        ' Initialise Timer
        '
        timerRefresh.Start()
    End Sub

    ''' <summary>
    ''' Checking copies the settings read in frmMain_Load into ENVOY and BATTERY before each
    ''' Polling_Start, so every restart uses the same configuration. Unchecking goes through Finish,
    ''' which also aborts any upload in progress.
    ''' </summary>
    Private Sub chkThread_CheckedChanged(sender As Object, e As EventArgs) Handles chkThread.CheckedChanged
        ' 
        ' Launch polling when thread is checked
        '
        If chkThread.Checked Then
            ENVOY.BaseURI = envoy_uri
            ENVOY.BasePORT = envoy_port
            ENVOY.SerialNumber = envoy_serialnumber
            ENVOY.InstallerPassword = envoy_installerpassword
            ENVOY.Polling_Start()

            BATTERY.PollingInterval = battery_polling
            BATTERY.PortName = battery_port
            BATTERY.Baudrate = battery_baudrate
            BATTERY.Polling_Start()
        Else
            ' 
            ' Forced thread termination and wait ...
            '
            Finish()
        End If
    End Sub

    ''' <summary>
    ''' Finish aborts any upload thread and clears its flag so that a later tick can launch a new
    ''' upload. It then asks both pollers to stop and blocks the UI thread until neither reports
    ''' Polling_Is_Running. It runs both when chkThread is unchecked and when the form is disposed.
    ''' </summary>
    Private Sub Finish()
        ' 
        ' Forced thread termination and wait ...
        '
        Me.Cursor = Cursors.WaitCursor
        '
        If FTPThread IsNot Nothing Then FTPThread.Abort()
        FTPThread_Processing = False
        '
        ENVOY.Polling_Stop()
        BATTERY.Polling_Stop()
        '
        Do While ENVOY.Polling_Is_Running Or BATTERY.Polling_Is_Running
            Refresh()
        Loop
        '
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Builds the text as month/day/year hour:minute, each part zero-padded to a fixed width. For
    ''' example, month 7, day 3, hour 9 and minute 5 give "07/03/yyyy 09:05", with the year printed
    ''' as four digits.
    ''' </summary>
    Private Function FormatDate(Value As Date) As String
        Dim T As String = ""
        '
        T = T & Format(Value.Month, "00/")
        T = T & Format(Value.Day, "00/")
        T = T & Format(Value.Year, "0000 ")
        T = T & Format(Value.Hour, "00:")
        T = T & Format(Value.Minute, "00")
        '
        Return T
    End Function

    ''' <summary>
    ''' String.Replace replaces every occurrence of a placeholder and leaves the template unchanged
    ''' when a placeholder is absent. Only element 0 of METER_Production, METER_Consumption and
    ''' METER_Net is read, so each of those arrays must hold at least one entry by the time the
    ''' timer calls this.
    ''' </summary>
    Private Function toHTML_Envoy(ByVal template As String) As String
        '
        ' Replace in the html template all variables
        '
        template = template.Replace("<!METER_TITLE>", "Meter" & If(ENVOY.METER_Net(0).W_Now < 0.0, " [ Exporting ... ]", " [ Importing ... ]"))
        '
        ' Meter Inverters section
        '
        template = template.Replace("<!METER_INV_RD>", FormatDate(ENVOY.ToWindowTime(ENVOY.METER_Inverters.ReportDate)))
        template = template.Replace("<!METER_INV_NUMBER>", ENVOY.METER_Inverters.N_Count.ToString)
        '
        template = template.Replace("<!METER_INV_PWR_NOW>", Format(ENVOY.METER_Inverters.W_Now / 1000.0, "#0.000 kW"))
        ' Lifetime Wh are divided by 1,000,000, so 12,345,678 Wh shows as "12.346 MWh".
        template = template.Replace("<!METER_INV_ENG_LIFE>", Format(ENVOY.METER_Inverters.Wh_LifeTime / 1000000.0, "#,##0.000 MWh"))
        '
        ' Meter Production section
        '
        template = template.Replace("<!METER_POD_RD>", FormatDate(ENVOY.ToWindowTime(ENVOY.METER_Production(0).ReportDate)))
        template = template.Replace("<!METER_POD_PWR_NOW>", Format(ENVOY.METER_Production(0).W_Now / 1000.0, "#0.000 kW"))
        '
        Dim H As Double = (ENVOY.ToWindowTime(ENVOY.METER_Production(0).ReportDate).Hour + (ENVOY.ToWindowTime(ENVOY.METER_Production(0).ReportDate).Minute / 60.0))
        '
        If H > 0.05 Then
            template = template.Replace("<!METER_POD_ENG_TODAY>", Format(ENVOY.METER_Production(0).Wh_Today / 1000.0, "#0.000 kWh") & " (" & Format(ENVOY.METER_Production(0).Wh_Today / 1000.0 / H, "#0.000 kW)"))
        Else
            template = template.Replace("<!METER_POD_ENG_TODAY>", Format(ENVOY.METER_Production(0).Wh_Today / 1000.0, "#0.000 kWh"))
        End If
        '
        template = template.Replace("<!METER_POD_ENG_WEEK>", Format(ENVOY.METER_Production(0).Wh_Week / 1000.0, "##0.000 kWh") & " (" & Format(ENVOY.METER_Production(0).Wh_Week / 7.0 / 1000.0, "#0.000 kWh)"))
        '
        template = template.Replace("<!METER_POD_ENG_LIFE>", Format(ENVOY.METER_Production(0).Wh_LifeTime / 1000000.0, "#,##0.000 MWh"))
        template = template.Replace("<!METER_POD_VOLT>", Format(ENVOY.METER_Production(0).V_RMS, "##0.000 V"))
        ' The current shown is A_RMS multiplied by PF. For example, 10 A at PF 0.95 shows as
        ' "9.500 A".
        template = template.Replace("<!METER_POD_CURR>", Format(ENVOY.METER_Production(0).A_RMS * ENVOY.METER_Production(0).PF, "##0.000 A"))
        '
        ' Meter Consumption section
        '
        template = template.Replace("<!METER_CON_RD>", FormatDate(ENVOY.ToWindowTime(ENVOY.METER_Consumption(0).ReportDate)))
        template = template.Replace("<!METER_CON_PWR_NOW>", Format(ENVOY.METER_Consumption(0).W_Now / 1000.0, "#0.000 kW"))
        '
        Dim Hc As Double = (ENVOY.ToWindowTime(ENVOY.METER_Consumption(0).ReportDate).Hour + (ENVOY.ToWindowTime(ENVOY.METER_Consumption(0).ReportDate).Minute / 60.0))
        '
        If Hc > 0.05 Then
            ' This uses the same midnight-based mean as production, but with the consumption
            ' meter's own report time.
            template = template.Replace("<!METER_CON_ENG_TODAY>", Format(ENVOY.METER_Consumption(0).Wh_Today / 1000.0, "#0.000 kWh") & " (" & Format(ENVOY.METER_Consumption(0).Wh_Today / 1000.0 / Hc, "#0.000 kW") & ")")
        Else
            template = template.Replace("<!METER_CON_ENG_TODAY>", Format(ENVOY.METER_Consumption(0).Wh_Today / 1000.0, "#0.000 kWh"))
        End If
        '
        template = template.Replace("<!METER_CON_ENG_WEEK>", Format(ENVOY.METER_Consumption(0).Wh_Week / 1000.0, "##0.000 kWh") & " (" & Format(ENVOY.METER_Consumption(0).Wh_Week / 7.0 / 1000.0, "#0.000 kWh") & ")")
        '
        template = template.Replace("<!METER_CON_ENG_LIFE>", Format(ENVOY.METER_Consumption(0).Wh_LifeTime / 1000000.0, "#,##0.000 MWh"))
        template = template.Replace("<!METER_CON_VOLT>", Format(ENVOY.METER_Consumption(0).V_RMS, "##0.000 V"))
        template = template.Replace("<!METER_CON_CURR>", Format(ENVOY.METER_Consumption(0).A_RMS * ENVOY.METER_Consumption(0).PF, "##0.000 A"))
        '
        ' Meter Net section
        '
        template = template.Replace("<!METER_NET_RD>", FormatDate(ENVOY.ToWindowTime(ENVOY.METER_Net(0).ReportDate)))
        template = template.Replace("<!METER_NET_PWR_NOW>", Format(ENVOY.METER_Net(0).W_Now / 1000.0, "#0.000 kW"))
        '
        Dim NET_Wh_Today = ENVOY.METER_Production(0).Wh_Today - ENVOY.METER_Consumption(0).Wh_Today
        ' Net figures are production minus consumption, so they turn negative when more energy was
        ' used than produced. For example, 20000 Wh produced and 25000 Wh used today gives "-5.000
        ' kWh". The hours used for the mean come from the Net meter's report time.
        Dim Hn As Double = (ENVOY.ToWindowTime(ENVOY.METER_Net(0).ReportDate).Hour + (ENVOY.ToWindowTime(ENVOY.METER_Net(0).ReportDate).Minute / 60.0))
        '
        If Hn > 0.05 Then
            template = template.Replace("<!METER_NET_ENG_TODAY>", Format(NET_Wh_Today / 1000.0, "#0.000 kWh") & " (" & Format(NET_Wh_Today / 1000.0 / Hn, "#0.000 kW") & ")")
        Else
            template = template.Replace("<!METER_NET_ENG_TODAY>", Format(NET_Wh_Today / 1000.0, "#0.000 kWh"))
        End If
        '
        Dim NET_Wh_Week = ENVOY.METER_Production(0).Wh_Week - ENVOY.METER_Consumption(0).Wh_Week
        ' The bracketed value is the week total divided by 7, a daily mean. For example, 70000 Wh
        ' gives "70.000 kWh (10.000 kWh)". The production and consumption week lines compute it
        ' the same way.
        template = template.Replace("<!METER_NET_ENG_WEEK>", Format(NET_Wh_Week / 1000.0, "##0.000 kWh") & " (" & Format(NET_Wh_Week / 7.0 / 1000.0, "#0.000 kWh") & ")")
        '
        Dim NET_Wh_Life = ENVOY.METER_Production(0).Wh_LifeTime - ENVOY.METER_Consumption(0).Wh_LifeTime
        template = template.Replace("<!METER_NET_ENG_LIFE>", Format(NET_Wh_Life / 1000000.0, "#,##0.000 MWh"))
        template = template.Replace("<!METER_NET_VOLT>", Format(ENVOY.METER_Net(0).V_RMS, "##0.000 V"))
        template = template.Replace("<!METER_NET_CURR>", Format(ENVOY.METER_Net(0).A_RMS * ENVOY.METER_Net(0).PF, "##0.000 A"))
        '
        ' Inverters table
        '
        template = template.Replace("<!MI_TITLE>", "Micro-inverter List")
        '
        '
        Dim TableRows As String = ""
        Dim PK As Integer = 0
        For I As Integer = 0 To PANEL_GPN.Length - 1
            ' The group total has to be complete before the rows are written, because the group's
            ' first row carries the spanning cells that show its mean and total.
            PANEL_GTT(I) = 0
            For J As Integer = 0 To PANEL_GPN(I) - 1
                ' PK has not yet advanced for this group, so PK + J covers exactly the run that
                ' the row loop below will walk.
                PANEL_GTT(I) += ENVOY.BySerialNumber(PANEL_SN(PK + J)).W_Now
            Next
            For J As Integer = 0 To PANEL_GPN(I) - 1
                '
                Dim K As Int64 = PANEL_SN(PK)
                PK += 1
                '
                If J = 0 Then
                    ' The first row of a group is preceded by a blank separator row. It adds the
                    ' title, mean-per-panel and total cells with rowspan set to PANEL_GPN(I). For
                    ' example, 3 panels at 200, 210 and 220 W show 210 W and 0.630 kW.
                    TableRows = TableRows & "<tr> <th colspan=""7"" bgcolor=""#FFFFFF""> </th></tr>" & vbCrLf
                    TableRows = TableRows & " <tr>" & vbCrLf
                    TableRows = TableRows & "   <th rowspan=""" & PANEL_GPN(I).ToString & """> " & PANEL_GTX(I) & "</th>" & vbCrLf
                    TableRows = TableRows & "   <td align=center>" & ENVOY.BySerialNumber(K).ID.ToString & "</td>" & vbCrLf
                    TableRows = TableRows & "   <td align=center>" & FormatDate(ENVOY.ToWindowTime(ENVOY.BySerialNumber(K).ReportDate)) & "</td>" & vbCrLf
                    TableRows = TableRows & "   <td align=right>" & Format(ENVOY.BySerialNumber(K).W_Now, "##0 W") & " (" & Format(ENVOY.BySerialNumber(K).W_Avg, "##0 W") & ")</td>" & vbCrLf
                    TableRows = TableRows & "   <td align=right>" & Format(ENVOY.BySerialNumber(K).W_Max_Day, "##0 W") & " (" & Format(ENVOY.BySerialNumber(K).W_Max, "##0 W") & ")</td>" & vbCrLf
                    TableRows = TableRows & "   <td rowspan=""" & PANEL_GPN(I).ToString & """ align=right>" & Format(PANEL_GTT(I) / PANEL_GPN(I), "##0 W") & "</td>" & vbCrLf
                    TableRows = TableRows & "   <td rowspan=""" & PANEL_GPN(I).ToString & """ align=right>" & Format(PANEL_GTT(I) / 1000.0, "##0.000 kW") & "</td>" & vbCrLf
                    TableRows = TableRows & " </tr>" & vbCrLf
                Else
                    ' Later rows carry only the four per-panel cells, because the first row's
                    ' spanning cells already cover them.
                    TableRows = TableRows & " <tr>" & vbCrLf
                    TableRows = TableRows & "   <td align=center>" & ENVOY.BySerialNumber(K).ID.ToString & "</td>" & vbCrLf
                    TableRows = TableRows & "   <td align=center>" & FormatDate(ENVOY.ToWindowTime(ENVOY.BySerialNumber(K).ReportDate)) & "</td>" & vbCrLf
                    TableRows = TableRows & "   <td align=right>" & Format(ENVOY.BySerialNumber(K).W_Now, "##0 W") & " (" & Format(ENVOY.BySerialNumber(K).W_Avg, "##0 W") & ")</td>" & vbCrLf
                    TableRows = TableRows & "   <td align=right>" & Format(ENVOY.BySerialNumber(K).W_Max_Day, "##0 W") & " (" & Format(ENVOY.BySerialNumber(K).W_Max, "##0 W") & ")</td>" & vbCrLf
                    TableRows = TableRows & " </tr>" & vbCrLf
                End If
            Next
        Next
        '
        template = template.Replace("<!MI_ALL>", TableRows)
        '
        Return template
    End Function

    ''' <summary>
    ''' Fills the battery placeholders from BATTERY's current values. Like toHTML_Envoy, it replaces
    ''' every occurrence of each placeholder.
    ''' </summary>
    Private Function toHTML_Battery(ByVal template As String) As String
        '
        ' Replace in the html template all variables
        '
        template = template.Replace("<!BATT_TITLE>", "Battery" & If(Math.Abs(BATTERY.AveragePower) < 0.1, "", If(BATTERY.AveragePower < 0.0, " - Discharging", " - Charging")))
        template = template.Replace("<!BATT_VOLT>", Format(BATTERY.Voltage, "#0.000 V"))
        template = template.Replace("<!BATT_CELL_MAX>", Format(BATTERY.VoltageCellMax, "0.000 V"))
        template = template.Replace("<!BATT_CELL_MIN>", Format(BATTERY.VoltageCellMin, "0.000 V"))
        ' Pack voltage is divided by 16, the same cell count that is filled at the end, so 52.8 V
        ' shows as 3.300 V.
        template = template.Replace("<!BATT_CELL_AVG>", Format(BATTERY.Voltage / 16.0, "0.000 V"))
        template = template.Replace("<!BATT_CURR>", Format(BATTERY.Current, "#0.0 A"))
        '
        ' Running Time counters
        '
        If Math.Abs(BATTERY.AveragePower) < 0.1 Then
            template = template.Replace("<!BATT_RTT_TITLE>", "Run Time")
            template = template.Replace("<!BATT_RTT_TIME>", "Stand By")
        ElseIf BATTERY.AveragePower > 0.0 Then
            template = template.Replace("<!BATT_RTT_TITLE>", "Run Time To Full")
            '
            Dim HR As Int64 = BATTERY.RunTimeToFull(0.0) \ 60
            Dim MM As Int64 = BATTERY.RunTimeToFull(0.0) Mod 60
            '
            template = template.Replace("<!BATT_RTT_TIME>", If(HR > 0.0, HR & " hr ", "") & MM & " mim")
        Else
            template = template.Replace("<!BATT_RTT_TITLE>", "Run Time To Empty")
            '
            Dim HR As Int64 = BATTERY.RunTimeToEmpty(0.0) \ 60
            Dim MM As Int64 = BATTERY.RunTimeToEmpty(0.0) Mod 60
            '
            template = template.Replace("<!BATT_RTT_TIME>", If(HR > 0.0, HR & " hr ", "") & MM & " mim")
        End If
        '
        '
        '
        template = template.Replace("<!BATT_POWR>", Format(BATTERY.Power / 1000.0, "#0.000 kW"))
        template = template.Replace("<!BATT_RC>", Format(BATTERY.RemainingCapacity, "##0.0 Ah"))
        template = template.Replace("<!BATT_RE>", Format(BATTERY.RemainingEnergy / 1000.0, "#0.000 kWh"))
        template = template.Replace("<!BATT_FCC>", Format(BATTERY.FullChargeCapacity, "##0.0 Ah"))
        template = template.Replace("<!BATT_FCE>", Format(BATTERY.FullChargeEnergy / 1000.0, "#0.000 kWh"))
        template = template.Replace("<!BATT_DC>", Format(BATTERY.DesignCapacity, "##0.0 Ah"))
        template = template.Replace("<!BATT_DE>", Format(BATTERY.DesignEnergy / 1000.0, "#0.000 kWh"))
        ' In a numeric format string, "%" multiplies the value by 100, so 0.85 shows as "85.0 %".
        template = template.Replace("<!BATT_SOC>", Format(BATTERY.StatusOfCharge(), "##0.0 %"))   ' Battery percetage standarized
        template = template.Replace("<!BATT_SOH>", Format(BATTERY.StatusOfHealth(), "##0.0 %"))
        ' &#176; is the HTML entity for the degree sign.
        template = template.Replace("<!BATT_TEMP>", Format(BATTERY.Temperature, "##0.0 ") & "&#176;C / " & Format(BATTERY.Temperature_MOSFET, "##0.0 ") & "&#176;C")
        template = template.Replace("<!BATT_CYCLE>", BATTERY.Cycle.ToString)
        template = template.Replace("<!BATT_MOSFET>", "DISCHARGE " & If(BATTERY.MOSFET_DISCHARGE, "On, ", "OFF,") & "CHARGE " & If(BATTERY.MOSFET_CHARGE, "On", "OFF"))
        template = template.Replace("<!BATT_STATUS>", BATTERY.ToHex(BATTERY.STATUS, 8))
        '
        For I As Integer = 0 To 15
            ' Cell placeholders are numbered from 101, so index 0 fills <!CV101> and index 15
            ' fills <!CV116>. The closing ">" stops one placeholder from matching inside a longer
            ' one.
            template = template.Replace("<!CV" & (I + 101).ToString & ">", Format(BATTERY.VoltageCell(I), "0.000 V"))
        Next
        '
        Return template
    End Function

    ''' <summary>
    ''' Makes up to three attempts on its own thread, each uploading index.html and then panels.png
    ''' from the working directory. An exception in either upload logs a failure, waits one second
    ''' and retries both files from the start. The first attempt with no exception leaves the loop,
    ''' and the flag is cleared at the end either way.
    ''' </summary>
    Private Sub __ftp_thread()
        FTPThread_Processing = True

        For I As Integer = 1 To 3
            '
            ' Define new Thread to upload file on FTP
            '
            Console.WriteLine(Now.ToLongTimeString & "  Uploading file On FTP .... " & I.ToString)
            Try
                Dim RQ As FtpWebRequest
                RQ = WebRequest.Create("ftp://" & ftp_uri & ftp_path & ftp_file)
                RQ.Credentials = New NetworkCredential(ftp_user, ftp_pass)
                RQ.Method = WebRequestMethods.Ftp.UploadFile
                '
                ' Copy the contents of the file to be uploaded to the with the stream 
                '
                Using fs As Stream = File.OpenRead("index.html")
                    Using ftps As Stream = RQ.GetRequestStream()
                        Dim BFSize As Integer
                        Do
                            ' The file is copied in chunks of up to 10241 bytes (indices 0 to
                            ' 10240) until Read returns 0 at the end of the file.
                            Dim BUF(0 To 10240) As Byte
                            BFSize = fs.Read(BUF, 0, BUF.Length)
                            If BFSize > 0 Then ftps.Write(BUF, 0, BFSize)
                        Loop While BFSize > 0
                    End Using
                End Using
                Console.WriteLine(Now.ToLongTimeString & "  Uploading file on FTP Success 'index.html' ")
                '
                ' push panel image on the same destination folder
                '
                RQ = WebRequest.Create("ftp://" & ftp_uri & ftp_path & "/" & "panels.png")
                RQ.Credentials = New NetworkCredential(ftp_user, ftp_pass)
                RQ.Method = WebRequestMethods.Ftp.UploadFile
                '
                ' Copy the contents of the file to be uploaded to the with the stream 
                '
                Using fs As Stream = File.OpenRead("panels.png")
                    Using ftps As Stream = RQ.GetRequestStream()
                        Dim BFSize As Integer
                        Do
                            Dim BUF(0 To 10240) As Byte
                            BFSize = fs.Read(BUF, 0, BUF.Length)
                            If BFSize > 0 Then ftps.Write(BUF, 0, BFSize)
                        Loop While BFSize > 0
                    End Using
                End Using
                Console.WriteLine(Now.ToLongTimeString & "  Uploading file on FTP Success 'panels.png' ")
                '
            Catch ex As Exception
                Console.WriteLine(Now.ToLongTimeString & "  Uploading file on FTP Failed ")
                ' The thread waits one second before the next attempt. Continue For skips the Exit
                ' For below so that the loop tries again.
                System.Threading.Thread.Sleep(1000)
                Continue For
            End Try
            '
            Exit For
        Next
        '
        FTPThread_Processing = False
    End Sub

    ''' <summary>
    ''' A page is built only when a poller has set Polling_Is_Updated since the last build. The copy
    ''' sent to wb has content="5" changed to content="3600", while the files saved and uploaded
    ''' keep the template's own text.
    ''' </summary>
    Private Sub timerRefresh_Tick(sender As Object, e As EventArgs) Handles timerRefresh.Tick
        If UnderProcess Then Return
        '
        UnderProcess = True
        '
        Try
            ' Both sides are always checked, and template.html is read again on every build, so
            ' edits to the template appear on the next update without a restart.
            If ENVOY.Polling_Is_Updated Or BATTERY.Polling_Is_Updated Then
                ' 
                ' Read html template file
                ' 
                Dim TMPLT As String = File.ReadAllText("template.html")
                '
                ' Translate HTML info
                '
                TMPLT = toHTML_Envoy(TMPLT)
                TMPLT = toHTML_Battery(TMPLT)
                '
                ' draw panel diagram
                '
                Panel_Drawing()
                '
                ' store the html and png files on local environment 
                ' and then upload it when it is possible on FTP server
                '
                Try
                    ' The local copy is written only when the web folder exists, and a write error is
                    ' ignored so the upload still goes ahead. With Filename "/index.html" or
                    ' "index.html" the target is LocalWebFolder\index.html.
                    If Directory.Exists(LocalWebFolder) Then
                        File.WriteAllText(LocalWebFolder & "\" & ftp_file.Replace("/", "\").TrimStart("\"c), TMPLT)
                        '
                    End If
                Catch ex As Exception
                    ' prevent when IIS not running
                End Try
                '
                ' Floating web content upload on ftp server
                '
                If Not FTPThread_Processing Then
                    FTPThread_Processing = True ' prevent mutiple Thread launch
                    '
                    Try
                        ' index.html is fully written on the UI thread before the upload thread
                        ' starts, so the thread reads a finished file.
                        Call File.WriteAllText("index.html", TMPLT)
                        '
                        FTPThread = New Thread(AddressOf Me.__ftp_thread)
                        FTPThread.Start()
                    Catch ex As Exception
                        ' prevent when FTP information not correct
                        FTPThread_Processing = False
                    End Try
                End If
                '
                ' Display on web browser
                '
                wb.DocumentText = TMPLT.Replace("content=""5""", "content=""3600""")
                '
                ENVOY.Polling_Is_Updated = False
                ' Both flags are cleared only after the page has been built and shown. An
                ' exception earlier in the build leaves them set, so the next tick builds the page
                ' again.
                BATTERY.Polling_Is_Updated = False
            End If
        Catch ex As Exception
            ' A missing template or a failed drawing is tried again on the next tick.
            Console.WriteLine(Now.ToLongTimeString & "  Updating page Failed ")
        End Try
        '
        UnderProcess = False
    End Sub

    ''' <summary>
    ''' Disposing runs Finish too, so the pollers are stopped and any upload aborted even when the
    ''' form closes with chkThread still checked.
    ''' </summary>
    Private Sub frmMain_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        '
        ' Wait to finalize all thread job
        '
        Finish()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole diagram on every call. It reads the Graphic and Solar sections of CONFIG,
    ''' maps configuration units to pixels, draws the outline polylines and one rectangle per panel,
    ''' and labels each panel with its W_Now. It then saves panels.png and swaps the new bitmap into
    ''' pb.
    ''' </summary>
    Public Sub Panel_Drawing()

        ' get home json data
        Dim HOME = CONFIG.Value({"Graphic", "Home", "Elements"}, True).VALUES
        Dim H_Thickness = CONFIG.Value({"Graphic", "Home", "Thickness"}, True).ToInteger
        Dim H_MX = CONFIG.Value({"Graphic", "Home", "MaxX"}, True).ToInteger
        Dim H_MY = CONFIG.Value({"Graphic", "Home", "MaxY"}, True).ToInteger
        Dim H_ORIENT = CONFIG.Value({"Graphic", "Home", "Orientation"}, True).ToInteger
        Dim H_CLR = CONFIG.Value({"Graphic", "Home", "Color"}, True).VALUES
        ' The four Color entries are taken as alpha, red, green and blue, the order of
        ' Color.FromArgb's four-argument form.
        Dim H_COLOR As Color = Color.FromArgb(H_CLR(0).ToInteger, H_CLR(1).ToInteger, H_CLR(2).ToInteger, H_CLR(3).ToInteger)
        Dim H_PEN As Pen = New Pen(H_COLOR, H_Thickness)

        ' draw home

        Dim pbm = New Bitmap(pb.Width, pb.Height)
        Dim gr = Graphics.FromImage(pbm)

        ' A coordinate x maps to (x + 0.1·MaxX)·I_X, where I_X = width/MaxX/1.2, which leaves a
        ' margin of 1/12 of the width on each side. For example, width 280 and MaxX 20 give I_X ≈
        ' 11.67 and deltaX = 2, so x = 0 lands at about 23.3 px and x = 20 at about 256.7 px.
        Dim I_X As Single = (pb.Width / H_MX) / 1.2
        Dim I_Y As Single = (pb.Height / H_MY) / 1.2

        Dim deltaX As Single = (H_MX * 0.1)
        Dim deltaY As Single = (H_MY * 0.1)

        gr.Clear(Color.White)

        For Each H_box In HOME
            ' Each Elements entry is a list of [x, y] points drawn as one open polyline. To close
            ' a shape, its first point must be repeated at the end.
            Dim HP(0 To H_box.VALUES.Length - 1) As PointF
            For I As Integer = 0 To H_box.VALUES.Length - 1
                HP(I).X = (H_box.VALUES(I).VALUES(0).ToInteger + deltaX) * I_X
                ' Y is flipped (H_MY minus y), so configuration y grows upward while bitmap y
                ' grows downward.
                HP(I).Y = (H_MY - H_box.VALUES(I).VALUES(1).ToInteger + deltaY) * I_Y
            Next
            gr.DrawLines(H_PEN, HP)
        Next

        ' get panel json data
        '
        Dim P_Size_X = CONFIG.Value({"Graphic", "Panel", "Width"}, True).ToInteger
        Dim P_Size_Y = CONFIG.Value({"Graphic", "Panel", "Height"}, True).ToInteger
        Dim P_Thickness = CONFIG.Value({"Graphic", "Panel", "Thickness"}, True).ToInteger
        Dim P_CLR = CONFIG.Value({"Graphic", "Panel", "Color"}, True).VALUES
        Dim P_COLOR As Color = Color.FromArgb(P_CLR(0).ToInteger, P_CLR(1).ToInteger, P_CLR(2).ToInteger, P_CLR(3).ToInteger)
        Dim P_PEN As Pen = New Pen(P_COLOR, P_Thickness)

        Dim PX() As Integer = {0, 0, P_Size_X, P_Size_X, 0}
        Dim PY() As Integer = {0, P_Size_Y, P_Size_Y, 0, 0}

        ' draw panels

        Dim SOLAR_GROUP_CNT = CONFIG.Value({"Solar"}, True).VALUES.Length
        Dim jj As Integer = 0
        For K As Integer = 0 To SOLAR_GROUP_CNT - 1

            Dim Grp_Panel As Integer = CONFIG.Value({"Solar", K.ToString, "Panels"}, True).VALUES.Length

            For I As Integer = 0 To Grp_Panel - 1

                ' Define object size 
                Dim P_OX = CONFIG.Value({"Solar", K.ToString, "Panels", I.ToString, "X"}, True).ToInteger ' OX
                Dim P_OY = CONFIG.Value({"Solar", K.ToString, "Panels", I.ToString, "Y"}, True).ToInteger ' OY
                Dim P_ORIENT = CONFIG.Value({"Solar", K.ToString, "Panels", I.ToString, "Orientation"}, True).ToInteger

                ' Orientation is taken in whole steps of 90. A value of 0 or 180 keeps Width along
                ' X, while 90 or 270 swaps Width and Height. For example, 270 \ 90 = 3 and 3 Mod 2
                ' = 1, so the panel is rotated; 45 gives 0, so it is not.
                If ((P_ORIENT \ 90) Mod 2 = 0) Then
                    PX = {P_OX, P_OX, P_OX + P_Size_X, P_OX + P_Size_X, P_OX}
                    PY = {P_OY, P_OY + P_Size_Y, P_OY + P_Size_Y, P_OY, P_OY}
                    ' Define centroid
                    PANEL_CX(jj + I) = (P_OX + P_Size_X / 2 + deltaX) * I_X
                    PANEL_CY(jj + I) = (H_MY - P_OY - P_Size_Y / 2 + deltaY) * I_Y
                Else
                    PX = {P_OX, P_OX, P_OX + P_Size_Y, P_OX + P_Size_Y, P_OX}
                    PY = {P_OY, P_OY + P_Size_X, P_OY + P_Size_X, P_OY, P_OY}
                    ' Define centroid
                    PANEL_CX(jj + I) = (P_OX + P_Size_Y / 2 + deltaX) * I_X
                    PANEL_CY(jj + I) = (H_MY - P_OY - P_Size_X / 2 + deltaY) * I_Y
                End If

                ' Now we draw panel here
                Dim tmpP(0 To 4) As PointF

                For II As Integer = 0 To tmpP.Length - 1
                    ' now we need to convert point to PictureBox scale
                    tmpP(II).X = (PX(II) + deltaX) * I_X
                    tmpP(II).Y = (H_MY - PY(II) + deltaY) * I_Y
                Next

                ' The five points repeat the first corner, so DrawLines outputs a closed
                ' rectangle.
                gr.DrawLines(P_PEN, tmpP)
                ' The label is W_Now rounded to whole watts. It is centred on the centroid by
                ' subtracting half of its measured width and height.
                Dim POWER$ = Format(ENVOY.BySerialNumber(PANEL_SN(jj + I)).W_Now, "##0")
                Dim sOutput As SizeF = gr.MeasureString(POWER$, Me.Font)
                Dim cRedBrush As New SolidBrush(Color.Red)
                gr.DrawString(POWER$, Me.Font, cRedBrush, PANEL_CX(jj + I) - sOutput.Width / 2, PANEL_CY(jj + I) - sOutput.Height / 2)
                cRedBrush.Dispose()
            Next
            ' jj is the offset of the next group in the flat panel arrays, matching DX in
            ' frmMain_Load.
            jj = jj + Grp_Panel
        Next

        ' The Graphics object is disposed before the bitmap is saved or shown, so all drawing is
        ' finished by then.
        gr.Dispose()
        H_PEN.Dispose()
        P_PEN.Dispose()

        Try
            pbm.Save("panels.png")
        Catch ex As Exception
            ' the upload thread is reading the previous image; the next drawing saves it again
        End Try
        ' The old image is disposed only after pb holds the new one, so pb is never left pointing
        ' at a disposed bitmap.
        Dim old_image As Image = pb.Image
        pb.Image = pbm
        If old_image IsNot Nothing Then old_image.Dispose()

    End Sub

    ''' <summary>
    ''' Every paint of the form redraws the diagram and rewrites panels.png, so the image also
    ''' follows W_Now between timer updates.
    ''' </summary>
    Private Sub frmMain_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Call Panel_Drawing()
    End Sub

    ''' <summary>
    ''' Enforces a minimum size of 640x480 and fixes pb at 280x260 near the bottom-left corner. wb
    ''' gets the area above pb, and ct takes the space to pb's right at the same height.
    ''' </summary>
    Private Sub frmMain_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If Me.Height < 480 Then Me.Height = 480
        If Me.Width < 640 Then Me.Width = 640
        '
        pb.Height = 260
        pb.Width = 280
        ' For example, with a height of 480, pb's top is at 480 − 260 − 40 = 180 and wb's height
        ' is 480 − 260 − 68 = 152, so wb runs from 24 to 176.
        pb.Location = New Point(4, Me.Height - pb.Height - 32 - 8)
        '
        wb.Location = New Point(4, 24)
        wb.Height = Me.Height - pb.Height - 68
        wb.Width = Me.Width - 8 - 20
        '
        ct.Location = New Point(pb.Location.X + pb.Width + 4, pb.Location.Y)
        ct.Height = pb.Height
        ct.Width = Me.Width - pb.Width - 8 - 20
    End Sub

End Class
