Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Timers

Public Class FrmGetCurve

    Public X As Integer = 0
    Public Y As Integer = 0

    Private Shared getcurvetimer As System.Timers.Timer

    Private Sub FrmGetCurve_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Zero or negative coordinates keep the default start position.
        If X > 0 And Y > 0 Then
            Me.Location = New System.Drawing.Point(X, Y)
        End If

        Me.Text = "GETCURVE CHART (" & PGTgetcurve.GETCURVEfilename & ")"

        ' Lays out the controls for the starting window size before anything is drawn.
        Me.FrmGetCurve_Resize(sender, e)

        Me.Button1.BackColor = Color.Red
        Me.Button1.ForeColor = Color.White
        Me.Button2.BackColor = Color.Green
        Me.Button2.ForeColor = Color.Black
        Me.Button3.BackColor = Color.Blue
        Me.Button3.ForeColor = Color.White
        Me.Button4.BackColor = Color.Yellow
        Me.Button4.ForeColor = Color.Black
        Me.Button5.BackColor = Color.Purple
        Me.Button5.ForeColor = Color.White
        Me.Button6.BackColor = Color.Cyan
        Me.Button6.ForeColor = Color.Black
        Me.Button7.BackColor = Color.Black
        Me.Button7.ForeColor = Color.White
        Me.Button8.BackColor = Color.Orange
        Me.Button8.ForeColor = Color.White

        ' style axis-lines
        With Me.Chart1.ChartAreas(0)
            .AxisX.Title = "HEIGHT(%)"
            .AxisX.MajorGrid.LineColor = Color.LightBlue
            .AxisX.Minimum = 0
            .AxisX.Maximum = 1
            .AxisX.Interval = 0.1
            ' Axis values 0 to 1 are shown as 0% to 100%.
            .AxisX.LabelStyle.Format = "###%"
            .AxisY.Title = "PRESSURE(V)"
            .AxisY.MajorGrid.LineColor = Color.LightGray
            .AxisY.Minimum = 0
            .AxisY.Maximum = 5
            .AxisY.Interval = 0.5
            .AxisY.LabelStyle.Format = "#.##V"
            '
            .BackColor = Color.FloralWhite
            .BackSecondaryColor = Color.White
            .BorderColor = Color.Blue
            .BorderWidth = 1
            .ShadowOffset = 2
        End With

        ' Removes the designer's Series1 so that series indices 0 to 7 added below match the curve
        ' indices passed to GetCurvePressure. The timer handler and the buttons depend on that
        ' order.
        Me.Chart1.Series.Clear()

        Me.Chart1.Series.Add("DYNAMIC")
        ' style series
        With Me.Chart1.Series(0)
            ' RED
            .ChartType = DataVisualization.Charting.SeriesChartType.Line
            .BorderWidth = 1
            .Color = Color.Red
            ' style markers
            .MarkerStyle = DataVisualization.Charting.MarkerStyle.Square
            .MarkerSize = 4
        End With

        Me.Chart1.Series.Add("LOADED UP")
        ' style series
        With Me.Chart1.Series(1)
            ' GREEN
            .ChartType = DataVisualization.Charting.SeriesChartType.Line
            .BorderWidth = 1
            .Color = Color.Green
            ' style markers
            .MarkerStyle = DataVisualization.Charting.MarkerStyle.Square
            .MarkerSize = 4
        End With

        Me.Chart1.Series.Add("EMPTY UP")
        ' style series
        With Me.Chart1.Series(2)
            ' BLUE
            .ChartType = DataVisualization.Charting.SeriesChartType.Line
            .BorderWidth = 1
            .Color = Color.Blue
            ' style markers
            .MarkerStyle = DataVisualization.Charting.MarkerStyle.Square
            .MarkerSize = 4
        End With

        Me.Chart1.Series.Add("LOADED DOWN")
        ' style series
        With Me.Chart1.Series(3)
            ' Yellow
            .ChartType = DataVisualization.Charting.SeriesChartType.Line
            .BorderWidth = 1
            .Color = Color.Yellow
            ' style markers
            .MarkerStyle = DataVisualization.Charting.MarkerStyle.Square
            .MarkerSize = 4
        End With

        Me.Chart1.Series.Add("EMPTY DOWN")
        ' style series
        With Me.Chart1.Series(4)
            ' PURPLE
            .ChartType = DataVisualization.Charting.SeriesChartType.Line
            .BorderWidth = 1
            .Color = Color.Purple
            ' style markers
            .MarkerStyle = DataVisualization.Charting.MarkerStyle.Square
            .MarkerSize = 4
        End With

        Me.Chart1.Series.Add("DELTA UP")
        ' style series
        With Me.Chart1.Series(5)
            ' Cyan
            .ChartType = DataVisualization.Charting.SeriesChartType.Line
            .BorderWidth = 1
            .Color = Color.Cyan
            ' style markers
            .MarkerStyle = DataVisualization.Charting.MarkerStyle.Square
            .MarkerSize = 4
        End With

        Me.Chart1.Series.Add("DELTA DOWN")
        ' style series
        With Me.Chart1.Series(6)
            ' Black
            .ChartType = DataVisualization.Charting.SeriesChartType.Line
            .BorderWidth = 1
            .Color = Color.Black
            ' style markers
            .MarkerStyle = DataVisualization.Charting.MarkerStyle.Square
            .MarkerSize = 4
        End With

        Me.Chart1.Series.Add("eDYNAMIC")
        With Me.Chart1.Series(7)
            .ChartType = DataVisualization.Charting.SeriesChartType.Line
            .BorderWidth = 1
            .Color = Color.LightPink
            ' style markers
            .MarkerStyle = DataVisualization.Charting.MarkerStyle.Square
            .MarkerSize = 4
        End With

        ' The list starts on the TARGETS view and is shown again once the deltas are drawn.
        Call DoGetCurveButton(7, "TARGETS")

        ' initialise variables
        HeightDrawnSoFar = -1
        DeltasAreUpdated = False

        ' Brings the window to the front once without leaving it always on top.
        Me.TopMost = True
        Me.TopMost = False

        getcurvetimer = New System.Timers.Timer(100) ' timeout interval in msec.
        AddHandler getcurvetimer.Elapsed, AddressOf OnGetCurveTimeout
        ' Elapsed runs on the form's thread, which this handler needs because it changes Chart1
        ' and the list.
        getcurvetimer.SynchronizingObject = Me
        getcurvetimer.Start()

    End Sub

    Private Sub FrmGetCurve_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Stops further ticks from drawing into the form after it closes.
        getcurvetimer.Stop()
    End Sub

    Private Sub OnGetCurveTimeout(ByVal source As Object, ByVal e As ElapsedEventArgs)

        Dim result As Single
        Dim n As Integer = GETCURVEheightcompleted      ' value of GETCURVEheightcompleted can vary, so take a copy
        ' Heights are percentages 0 to 100, plotted as X from 0 to 1.
        If n > 100 Then n = 100

        ' Check to see whether new height values need drawn
        If n > HeightDrawnSoFar Then

            ' add series for each additional point
            With Me.Chart1.Series(0)
                ' DYNAMIC curve
                For h As Integer = HeightDrawnSoFar + 1 To n
                    result = GetCurvePressure(0, h)
                    ' Rounds the raw reading to hundredths of a volt on a 0–5 V scale. Raw 32768
                    ' gives (16384000+32768)\65536 = 250, shown as 2.50 V, and raw 65535 gives
                    ' 500, i.e. 5.00 V, the Y-axis maximum.
                    result = Math.Round((result * 500 + 32768)) \ 65536     ' very slightly adjust the pressure reading to match printed screen
                    result = result / 100                                  ' (if teaching screen pressures are used, value of GETCURVEheightcompleted may change during this routine ...
                    .Points.AddXY(h / 100, result)                          ' ... so it must be set only once, at the start)
                Next
            End With

            With Me.Chart1.Series(1)
                ' LOADED UP curve
                For h As Integer = HeightDrawnSoFar + 1 To n
                    result = GetCurvePressure(1, h)
                    result = Math.Round((result * 500 + 32768)) \ 65536     ' very slightly adjust the pressure reading to match printed screen
                    result = result / 100                                  ' (if teaching screen pressures are used, value of GETCURVEheightcompleted may change during this routine ...
                    .Points.AddXY(h / 100, result)                          ' ... so it must be set only once, at the start)
                Next
            End With

            With Me.Chart1.Series(2)
                ' EMPTY UP curve
                For h As Integer = HeightDrawnSoFar + 1 To n
                    result = GetCurvePressure(2, h)
                    result = Math.Round((result * 500 + 32768)) \ 65536     ' very slightly adjust the pressure reading to match printed screen
                    result = result / 100                                  ' (if teaching screen pressures are used, value of GETCURVEheightcompleted may change during this routine ...
                    .Points.AddXY(h / 100, result)                          ' ... so it must be set only once, at the start)
                Next
            End With

            With Me.Chart1.Series(3)
                ' LOADED DOWN curve
                For h As Integer = HeightDrawnSoFar + 1 To n
                    result = GetCurvePressure(3, h)
                    result = Math.Round((result * 500 + 32768)) \ 65536     ' very slightly adjust the pressure reading to match printed screen
                    result = result / 100                                  ' (if teaching screen pressures are used, value of GETCURVEheightcompleted may change during this routine ...
                    .Points.AddXY(h / 100, result)                          ' ... so it must be set only once, at the start)
                Next
            End With

            With Me.Chart1.Series(4)
                ' EMPTY DOWN curve
                For h As Integer = HeightDrawnSoFar + 1 To n
                    result = GetCurvePressure(4, h)
                    result = Math.Round((result * 500 + 32768)) \ 65536     ' very slightly adjust the pressure reading to match printed screen
                    result = result / 100                                  ' (if teaching screen pressures are used, value of GETCURVEheightcompleted may change during this routine ...
                    .Points.AddXY(h / 100, result)                          ' ... so it must be set only once, at the start)
                Next
            End With

            If FenbedexGetCurve Then
                With Me.Chart1.Series(7)
                    ' EDYNAMIC curve
                    For h As Integer = HeightDrawnSoFar + 1 To n
                        result = GetCurvePressure(7, h)
                        result = Math.Round((result * 500 + 32768)) \ 65536     ' very slightly adjust the pressure reading to match printed screen
                        result = result / 100                                  ' (if teaching screen pressures are used, value of GETCURVEheightcompleted may change during this routine ...
                        .Points.AddXY(h / 100, result)                          ' ... so it must be set only once, at the start)
                    Next
                End With
            End If

            HeightDrawnSoFar = n

            ' time to calculate deltas?
            If HeightDrawnSoFar = 100 Then
                GetCurveCalculateDeltas()      ' indicates graph can be fully drawn now
                DeltasAreUpdated = True
            End If

        End If

        If DeltasAreUpdated Then

            DeltasAreUpdated = False

            ' Delta curves are drawn in one pass over all heights rather than a few at a time.
            With Me.Chart1.Series(5)
                ' DELTA UP curve
                For h As Integer = 0 To 100
                    result = GetCurvePressure(5, h)
                    result = Math.Round((result * 500 + 32768)) \ 65536     ' very slightly adjust the pressure reading to match printed screen
                    result = result / 100                  ' (if teaching screen pressures are used, value of GETCURVEheightcompleted may change during this routine ...
                    .Points.AddXY(h / 100, result)          ' ... so it must be set only once, at the start)
                Next
            End With

            With Me.Chart1.Series(6)
                ' DELTA DOWN curve
                For h As Integer = 0 To 100
                    result = GetCurvePressure(6, h)
                    result = Math.Round((result * 500 + 32768)) \ 65536     ' very slightly adjust the pressure reading to match printed screen
                    result = result / 100                  ' (if teaching screen pressures are used, value of GETCURVEheightcompleted may change during this routine ...
                    .Points.AddXY(h / 100, result)          ' ... so it must be set only once, at the start)
                Next
            End With

            Call DoGetCurveButton(7, "TARGETS")

            getcurvetimer.Stop()

            Me.Focus()

        End If

    End Sub

    Private Sub FrmGetCurve_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        Dim WinWidth As Integer = Me.Size.Width
        Dim WinHeight As Integer = Me.Size.Height
        Dim X As Integer
        Dim Y As Integer

        ' Offsets fit the designer layout: the chart takes all but 200 px of width and 90 px of
        ' height, and the button panel and list sit 165 px from the right edge.
        X = WinWidth - 200
        Y = WinHeight - 90
        Me.Chart1.Size = New Point(X, Y)

        X = WinWidth - 165
        Y = Me.Panel1.Location.Y
        Me.Panel1.Location = New Point(X, Y)

        Y = Me.LstGetCurve.Location.Y
        Me.LstGetCurve.Location = New Point(X, Y)

        X = Me.LstGetCurve.Size.Width
        Y = WinHeight - 240
        Me.LstGetCurve.Size = New Point(X, Y)

        X = Me.lblChart.Location.X
        Y = WinHeight - 70
        Me.lblChart.Location = New Point(X, Y)

        X = WinWidth - 245
        Y = WinHeight - 70
        Me.cmdCopyGraph.Location = New Point(X, Y)

        ' Reuses Y from above, so both buttons share the label's row.
        X = WinWidth - 310
        Me.cmdGetCurveSave.Location = New Point(X, Y)
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Call DoGetCurveButton(0, "DYNAMIC")
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Call DoGetCurveButton(1, "LOADED UP")
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Call DoGetCurveButton(2, "EMPTY UP")
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Call DoGetCurveButton(3, "LOADED DOWN")
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        Call DoGetCurveButton(4, "EMPTY DOWN")
    End Sub

    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        Call DoGetCurveButton(5, "DELTA UP")
    End Sub

    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        Call DoGetCurveButton(6, "DELTA DOWN")
    End Sub

    Private Sub Button8_Click(sender As Object, e As EventArgs) Handles Button8.Click
        Call DoGetCurveButton(7, "TARGETS")
    End Sub

    Private Sub DoGetCurveButton(index As Integer, heading As String)

        ' Function called when GETCURVE display button is clicked

        Dim height As String
        Dim result As Integer
        Dim s As String

        LstGetCurve.Items.Clear()
        LstGetCurve.Items.Add(heading)
        LstGetCurve.Items.Add("")

        ' Button index 7 shows the target points, not series 7. The eDYNAMIC values appear only
        ' beside DYNAMIC.
        If index = 7 Then

            ' this is TARGETS, so add all targets - in order loaded-up empty-up loaded-down empty-down
            LstGetCurve.Items.Add("Loaded Up")
            Call DoGetCurveAddTargets(1)
            LstGetCurve.Items.Add("")

            LstGetCurve.Items.Add("Empty Up")
            Call DoGetCurveAddTargets(2)
            LstGetCurve.Items.Add("")

            LstGetCurve.Items.Add("Loaded Down")
            Call DoGetCurveAddTargets(3)
            LstGetCurve.Items.Add("")

            LstGetCurve.Items.Add("Empty Down")
            Call DoGetCurveAddTargets(4)
            LstGetCurve.Items.Add("")

            Exit Sub

        End If

        LstGetCurve.HorizontalScrollbar = False      ' initially, not needed 

        For h As Integer = 0 To 100

            height = h.ToString & "%"
            ' One leading space lines up two-digit heights with 100%.
            If h < 100 Then height = " " & height
            result = GetCurvePressure(index, h)
            ' Integer arithmetic. Raw 65535 gives 32800268 before the division, within Integer
            ' range, and 500 after it.
            result = ((result * 500) + 32768) \ 65536            ' very slightly adjust the pressure reading to match printed screen
            s = result.ToString
            While s.Length < 3
                s = "0" & s
            End While
            ' Pads to three digits and puts the point after the first, so 250 becomes 2.50V and 7
            ' becomes 0.07V.
            s = s.Substring(0, 1) & "." & s.Substring(1, 2) & "V"

            height = height & "=" & s

            ' if this is a TARGET height, add ' (*)' to the line just created before adding it to listbox
            If index = 1 Or index = 2 Or index = 3 Or index = 4 Then
                For nn As Integer = 1 To MAXGETCURVESAMPLES
                    If GetCurveSampleH(index, nn) = h Then
                        height = height & " (*)"
                        Exit For
                    End If
                Next
            End If

            ' With FenbedexGetCurve set, each DYNAMIC line also gets the series-7 pressure after a
            ' slash. This may run past the list width, so the scrollbar is turned on.
            If (index = 0) And FenbedexGetCurve Then
                LstGetCurve.HorizontalScrollbar = True     ' in case text goes beyond current width of the listbox
                result = GetCurvePressure(7, h)
                result = ((result * 500) + 32768) \ 65536            ' very slightly adjust the pressure reading to match printed screen
                s = result.ToString
                While s.Length < 3
                    s = "0" & s
                End While
                s = s.Substring(0, 1) & "." & s.Substring(1, 2) & "V"
                height = height & "/" & s
            End If

            LstGetCurve.Items.Add(height)

        Next

        LstGetCurve.Items.Add("")

    End Sub

    Private Sub Chart1_GetToolTipText(ByVal sender As Object, ByVal e As System.Windows.Forms.DataVisualization.Charting.ToolTipEventArgs) Handles Chart1.GetToolTipText

        ' called when cursor hovers over chart points - text is displayed at chart control

        If e.HitTestResult.ChartElementType = System.Windows.Forms.DataVisualization.Charting.ChartElementType.DataPoint Then

            Dim s As String, dp As DataVisualization.Charting.DataPoint

            dp = e.HitTestResult.Series.Points(e.HitTestResult.PointIndex)      ' identify point which called sub

            ' color of point identifies which series the point belongs to
            s = ""
            ' The series is found only by matching the point colour to a button's BackColor, so
            ' each series colour must stay equal to its button colour and differ from the others.
            If Button1.BackColor = dp.Color Then s = Button1.Text       ' DYNAMIC
            If Button2.BackColor = dp.Color Then s = Button2.Text       ' LOADED UP
            If Button3.BackColor = dp.Color Then s = Button3.Text       ' EMPTY UP
            If Button4.BackColor = dp.Color Then s = Button4.Text       ' LOADED DOWN
            If Button5.BackColor = dp.Color Then s = Button5.Text       ' EMPTY DOWN
            If Button6.BackColor = dp.Color Then s = Button6.Text       ' DELTA UP
            If Button7.BackColor = dp.Color Then s = Button7.Text       ' DELTA DOWN

            ' With FenbedexGetCurve set, the LightPink series is reported as eDYNAMIC and the red
            ' one as lDYNAMIC.
            If FenbedexGetCurve Then
                If dp.Color = Color.LightPink Then s = "eDYNAMIC"
                If s = "DYNAMIC" Then s = "lDYNAMIC"
            End If

            If s <> "" Then
                ' "###%" multiplies by 100, so X 0.35 shows as 35%.
                s = s & " X=" & Format(dp.XValue, "###%") & _
                    ", Y=" & Format(dp.YValues(0), "#.##V")
            End If

            lblChart.Text = s

        End If

    End Sub

    Private Sub cmdCopyGraph_Click(sender As Object, e As EventArgs) Handles cmdCopyGraph.Click
        ' Draws the chart into a bitmap the size of the control. The parent form picks it up
        ' through ChartImageCopy.
        ChartImage = New Bitmap(Chart1.Width, Chart1.Height)
        Dim chartGraphics As Graphics = Graphics.FromImage(ChartImage)
        Chart1.Printing.PrintPaint(chartGraphics, New Rectangle(Point.Empty, Chart1.Size))
        chartGraphics.Dispose()
        ChartImageCopy = True       ' so parent form can see it
    End Sub

    Private Sub cmdGetCurveSave_Click(sender As Object, e As EventArgs) Handles cmdGetCurveSave.Click
        ' This form saves nothing itself; it only raises the flag.
        GetCurveSaveFlag = True
    End Sub

    Private Sub DoGetCurveAddTargets(index As Integer)

        Dim s As String
        Dim result As Integer

        ' adds targets in order loaded-up empty-up loaded-down empty-down 
        ' information is added to current listbox

        For h As Integer = 0 To 100

            ' Heights are scanned in the outer loop, so targets are listed in height order
            ' whatever their slot order. A height held by several slots gives one line per slot,
            ' and sample heights outside 0 to 100 are never listed.
            For n As Integer = 1 To MAXGETCURVESAMPLES
                If GetCurveSampleH(index, n) = h Then
                    ' this height is a target height - so create line to be displayed in listbox
                    s = h.ToString & "%"
                    If h < 100 Then s = " " & s
                    result = GetCurveSampleP(index, n)
                    result = ((result * 500) + 32768) \ 65536            ' very slightly adjust the pressure reading to match printed screen
                    Dim pressure As String = result.ToString
                    While pressure.Length < 3
                        pressure = "0" & pressure
                    End While
                    pressure = pressure.Substring(0, 1) & "." & pressure.Substring(1, 2) & "V"
                    s = s & "=" & pressure
                    LstGetCurve.Items.Add(s)


                End If
            Next
        Next
    End Sub
End Class
