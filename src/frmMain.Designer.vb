<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form replaces the Dispose to clean up the componen list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: the following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim ChartArea1 As System.Windows.Forms.DataVisualization.Charting.ChartArea = New System.Windows.Forms.DataVisualization.Charting.ChartArea()
        Dim Legend1 As System.Windows.Forms.DataVisualization.Charting.Legend = New System.Windows.Forms.DataVisualization.Charting.Legend()
        Dim Series1 As System.Windows.Forms.DataVisualization.Charting.Series = New System.Windows.Forms.DataVisualization.Charting.Series()
        Me.chkThread = New System.Windows.Forms.CheckBox()
        Me.timerRefresh = New System.Windows.Forms.Timer(Me.components)
        Me.wb = New System.Windows.Forms.WebBrowser()
        Me.pn = New System.Windows.Forms.Panel()
        Me.ct = New System.Windows.Forms.DataVisualization.Charting.Chart()
        Me.pb = New System.Windows.Forms.PictureBox()
        CType(Me.ct, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pb, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chkThread
        '
        Me.chkThread.AutoSize = True
        Me.chkThread.Location = New System.Drawing.Point(4, 1)
        Me.chkThread.Name = "chkThread"
        Me.chkThread.Size = New System.Drawing.Size(48, 17)
        Me.chkThread.TabIndex = 2
        Me.chkThread.Text = "Start"
        Me.chkThread.UseVisualStyleBackColor = True
        '
        'timerRefresh
        '
        Me.timerRefresh.Interval = 1000
        '
        'wb
        '
        Me.wb.Location = New System.Drawing.Point(4, 24)
        Me.wb.MinimumSize = New System.Drawing.Size(20, 20)
        Me.wb.Name = "wb"
        Me.wb.Size = New System.Drawing.Size(652, 255)
        Me.wb.TabIndex = 4
        Me.wb.Url = New System.Uri("http://www.monitor.example", System.UriKind.Absolute)
        '
        'pn
        '
        Me.pn.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.pn.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pn.Location = New System.Drawing.Point(12, 522)
        Me.pn.Name = "pn"
        Me.pn.Size = New System.Drawing.Size(24, 28)
        Me.pn.TabIndex = 5
        '
        'ct
        '
        Me.ct.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.ct.BackSecondaryColor = System.Drawing.Color.Black
        ChartArea1.Name = "ChartArea1"
        Me.ct.ChartAreas.Add(ChartArea1)
        Legend1.Name = "Legend1"
        Me.ct.Legends.Add(Legend1)
        Me.ct.Location = New System.Drawing.Point(345, 315)
        Me.ct.Name = "ct"
        Series1.ChartArea = "ChartArea1"
        Series1.Legend = "Legend1"
        Series1.Name = "Series1"
        Me.ct.Series.Add(Series1)
        Me.ct.Size = New System.Drawing.Size(311, 235)
        Me.ct.TabIndex = 6
        Me.ct.Text = "ct"
        '
        'pb
        '
        Me.pb.Location = New System.Drawing.Point(12, 315)
        Me.pb.Name = "pb"
        Me.pb.Size = New System.Drawing.Size(172, 101)
        Me.pb.TabIndex = 0
        Me.pb.TabStop = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(664, 562)
        Me.Controls.Add(Me.pb)
        Me.Controls.Add(Me.ct)
        Me.Controls.Add(Me.pn)
        Me.Controls.Add(Me.wb)
        Me.Controls.Add(Me.chkThread)
        Me.MinimumSize = New System.Drawing.Size(640, 480)
        Me.Name = "frmMain"
        Me.Text = "Solar & Battery Monitor"
        CType(Me.ct, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pb, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkThread As System.Windows.Forms.CheckBox
    Friend WithEvents timerRefresh As System.Windows.Forms.Timer
    Friend WithEvents wb As System.Windows.Forms.WebBrowser
    Friend WithEvents pn As System.Windows.Forms.Panel
    Friend WithEvents ct As System.Windows.Forms.DataVisualization.Charting.Chart
    Friend WithEvents pb As System.Windows.Forms.PictureBox
End Class
