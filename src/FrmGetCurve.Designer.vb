<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<Global.System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1726")> _
Partial Class FrmGetCurve
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim ChartArea3 As System.Windows.Forms.DataVisualization.Charting.ChartArea = New System.Windows.Forms.DataVisualization.Charting.ChartArea()
        Dim Legend3 As System.Windows.Forms.DataVisualization.Charting.Legend = New System.Windows.Forms.DataVisualization.Charting.Legend()
        Dim Series3 As System.Windows.Forms.DataVisualization.Charting.Series = New System.Windows.Forms.DataVisualization.Charting.Series()
        Me.Chart1 = New System.Windows.Forms.DataVisualization.Charting.Chart()
        Me.LstGetCurve = New System.Windows.Forms.ListBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Button8 = New System.Windows.Forms.Button()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.lblChart = New System.Windows.Forms.Label()
        Me.cmdCopyGraph = New System.Windows.Forms.Button()
        Me.cmdGetCurveSave = New System.Windows.Forms.Button()
        CType(Me.Chart1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Chart1
        '
        ChartArea3.Name = "ChartArea1"
        Me.Chart1.ChartAreas.Add(ChartArea3)
        Legend3.Enabled = False
        Legend3.Name = "Legend1"
        Me.Chart1.Legends.Add(Legend3)
        Me.Chart1.Location = New System.Drawing.Point(28, 23)
        Me.Chart1.Margin = New System.Windows.Forms.Padding(6)
        Me.Chart1.Name = "Chart1"
        Series3.ChartArea = "ChartArea1"
        Series3.Legend = "Legend1"
        Series3.Name = "Series1"
        Me.Chart1.Series.Add(Series3)
        Me.Chart1.Size = New System.Drawing.Size(1250, 1068)
        Me.Chart1.TabIndex = 0
        Me.Chart1.Text = "Chart1"
        '
        'LstGetCurve
        '
        Me.LstGetCurve.Font = New System.Drawing.Font("Courier New", 10.125!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LstGetCurve.FormattingEnabled = True
        Me.LstGetCurve.ItemHeight = 30
        Me.LstGetCurve.Location = New System.Drawing.Point(1318, 375)
        Me.LstGetCurve.Margin = New System.Windows.Forms.Padding(6)
        Me.LstGetCurve.Name = "LstGetCurve"
        Me.LstGetCurve.Size = New System.Drawing.Size(267, 694)
        Me.LstGetCurve.TabIndex = 2
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.Button8)
        Me.Panel1.Controls.Add(Me.Button7)
        Me.Panel1.Controls.Add(Me.Button6)
        Me.Panel1.Controls.Add(Me.Button5)
        Me.Panel1.Controls.Add(Me.Button4)
        Me.Panel1.Controls.Add(Me.Button3)
        Me.Panel1.Controls.Add(Me.Button2)
        Me.Panel1.Controls.Add(Me.Button1)
        Me.Panel1.Location = New System.Drawing.Point(1318, 23)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(267, 343)
        Me.Panel1.TabIndex = 3
        '
        'Button8
        '
        Me.Button8.Location = New System.Drawing.Point(27, 292)
        Me.Button8.Name = "Button8"
        Me.Button8.Size = New System.Drawing.Size(216, 35)
        Me.Button8.TabIndex = 7
        Me.Button8.Text = "TARGETS"
        Me.Button8.UseVisualStyleBackColor = True
        '
        'Button7
        '
        Me.Button7.Location = New System.Drawing.Point(27, 246)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(216, 35)
        Me.Button7.TabIndex = 6
        Me.Button7.Text = "DELTA DOWN"
        Me.Button7.UseVisualStyleBackColor = True
        '
        'Button6
        '
        Me.Button6.Location = New System.Drawing.Point(27, 210)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(216, 35)
        Me.Button6.TabIndex = 5
        Me.Button6.Text = "DELTA UP"
        Me.Button6.UseVisualStyleBackColor = True
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(27, 164)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(216, 35)
        Me.Button5.TabIndex = 4
        Me.Button5.Text = "EMPTY DOWN"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(27, 128)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(216, 35)
        Me.Button4.TabIndex = 3
        Me.Button4.Text = "LOADED DOWN"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(27, 92)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(216, 35)
        Me.Button3.TabIndex = 2
        Me.Button3.Text = "EMPTY UP"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(27, 56)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(216, 35)
        Me.Button2.TabIndex = 1
        Me.Button2.Text = "LOADED UP"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(27, 20)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(216, 35)
        Me.Button1.TabIndex = 0
        Me.Button1.Text = "DYNAMIC"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'lblChart
        '
        Me.lblChart.Location = New System.Drawing.Point(23, 1115)
        Me.lblChart.Name = "lblChart"
        Me.lblChart.Size = New System.Drawing.Size(947, 50)
        Me.lblChart.TabIndex = 4
        '
        'cmdCopyGraph
        '
        Me.cmdCopyGraph.Location = New System.Drawing.Point(1160, 1100)
        Me.cmdCopyGraph.Name = "cmdCopyGraph"
        Me.cmdCopyGraph.Size = New System.Drawing.Size(118, 43)
        Me.cmdCopyGraph.TabIndex = 5
        Me.cmdCopyGraph.Text = "COPY"
        Me.cmdCopyGraph.UseVisualStyleBackColor = True
        '
        'cmdGetCurveSave
        '
        Me.cmdGetCurveSave.Location = New System.Drawing.Point(1019, 1100)
        Me.cmdGetCurveSave.Name = "cmdGetCurveSave"
        Me.cmdGetCurveSave.Size = New System.Drawing.Size(118, 43)
        Me.cmdGetCurveSave.TabIndex = 6
        Me.cmdGetCurveSave.Text = "SAVE"
        Me.cmdGetCurveSave.UseVisualStyleBackColor = True
        '
        'FrmGetCurve
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 25.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1600, 1155)
        Me.Controls.Add(Me.cmdGetCurveSave)
        Me.Controls.Add(Me.cmdCopyGraph)
        Me.Controls.Add(Me.lblChart)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.LstGetCurve)
        Me.Controls.Add(Me.Chart1)
        Me.Margin = New System.Windows.Forms.Padding(6)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(1000, 600)
        Me.Name = "FrmGetCurve"
        Me.Text = "FrmGetCurve"
        Me.TopMost = True
        CType(Me.Chart1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Chart1 As DataVisualization.Charting.Chart
    Friend WithEvents LstGetCurve As ListBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Button7 As Button
    Friend WithEvents Button6 As Button
    Friend WithEvents Button5 As Button
    Friend WithEvents Button4 As Button
    Friend WithEvents Button3 As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents Button1 As Button
    Friend WithEvents Button8 As Button
    Friend WithEvents lblChart As Label
    Friend WithEvents cmdCopyGraph As Button
    Friend WithEvents cmdGetCurveSave As Button
End Class
