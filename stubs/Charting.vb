' STAND-IN for System.Windows.Forms.DataVisualization.Charting (the .NET Framework chart control).
' Mono ships only a non-working stub of that assembly, and no package serves the real one, so this
' small replacement holds just the members FrmGetCurve uses: it draws each line series with its
' markers on the area's axes, finds the point under the mouse for GetToolTipText, and paints itself
' into any Graphics for COPY.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace Global.System.Windows.Forms.DataVisualization.Charting

    ''' <summary>
    ''' Line is the only chart type here, and PrintPaint draws every series as a line, while the
    ''' real enum offers many chart types.
    ''' </summary>
    Public Enum SeriesChartType
        Line
    End Enum

    Public Enum MarkerStyle
        None
        Square
    End Enum

    Public Enum ChartElementType
        [Nothing]
        DataPoint
    End Enum

    Public Class Chart
        Inherits Control
        Implements ISupportInitialize

        Public ReadOnly ChartAreas As New Collection(Of ChartArea)
        Public ReadOnly Legends As New Collection(Of Legend)
        Public ReadOnly Series As SeriesCollection
        Public ReadOnly Printing As PrintingManager
        Public Event GetToolTipText(ByVal sender As Object, ByVal e As ToolTipEventArgs)

        Public Sub New()
            Series = New SeriesCollection(Me)
            Printing = New PrintingManager(Me)
            DoubleBuffered = True
            BackColor = Color.White
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Printing.PrintPaint(e.Graphics, ClientRectangle)
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            RaiseEvent GetToolTipText(Me, New ToolTipEventArgs(HitTest(e.X, e.Y)))
        End Sub

        ''' <summary>The point whose marker is within a few pixels of (x, y), searched from the last series drawn.</summary>
        Public Function HitTest(ByVal x As Integer, ByVal y As Integer) As HitTestResult
            Dim plot As Rectangle = PlotArea(ClientRectangle)
            For s As Integer = Series.Count - 1 To 0 Step -1
                Dim reach As Integer = Math.Max(Series(s).MarkerSize, 4)
                For p As Integer = Series(s).Points.Count - 1 To 0 Step -1
                    Dim pt As PointF = ToPixel(plot, Series(s).Points(p))
                    If Math.Abs(pt.X - x) <= reach AndAlso Math.Abs(pt.Y - y) <= reach Then
                        Return New HitTestResult(ChartElementType.DataPoint, Series(s), p)
                    End If
                Next
            Next
            ' Only DataPoint or Nothing is ever reported in this stub, where the real HitTest also
            ' reports plot areas, axes, gridlines, titles and legends.
            Return New HitTestResult(ChartElementType.Nothing, Nothing, -1)
        End Function

        Friend Function PlotArea(ByVal bounds As Rectangle) As Rectangle
            ' The margins are fixed (70 left, 15 top, 25 right, 55 below), unlike the real
            ' control's automatic layout, so a 400 by 300 control plots in 305 by 230.
            Return New Rectangle(bounds.Left + 70, bounds.Top + 15, Math.Max(bounds.Width - 95, 1), Math.Max(bounds.Height - 70, 1))
        End Function

        Friend Function ToPixel(ByVal plot As Rectangle, ByVal dp As DataPoint) As PointF
            Dim area As ChartArea = ChartAreas(0)
            Dim fx As Double = (dp.XValue - area.AxisX.Minimum) / (area.AxisX.Maximum - area.AxisX.Minimum)
            Dim fy As Double = (dp.YValues(0) - area.AxisY.Minimum) / (area.AxisY.Maximum - area.AxisY.Minimum)
            Return New PointF(CSng(plot.Left + fx * plot.Width), CSng(plot.Bottom - fy * plot.Height))
        End Function
    End Class

    Public Class PrintingManager
        Private ReadOnly Owner As Chart

        Friend Sub New(ByVal chart As Chart)
            Owner = chart
        End Sub

        ''' <summary>Draws the whole chart (area, grid, labels, titles and series) into bounds.</summary>
        Public Sub PrintPaint(ByVal g As Graphics, ByVal bounds As Rectangle)
            g.FillRectangle(New SolidBrush(Owner.BackColor), bounds)
            If Owner.ChartAreas.Count = 0 Then Return
            Dim area As ChartArea = Owner.ChartAreas(0)
            Dim plot As Rectangle = Owner.PlotArea(bounds)
            Dim font As Font = Owner.Font
            If area.ShadowOffset > 0 Then
                g.FillRectangle(Brushes.Gray, New Rectangle(plot.X + area.ShadowOffset, plot.Y + area.ShadowOffset, plot.Width, plot.Height))
            End If
            Using back As New Drawing2D.LinearGradientBrush(plot, area.BackColor, If(area.BackSecondaryColor.IsEmpty, area.BackColor, area.BackSecondaryColor), Drawing2D.LinearGradientMode.Vertical)
                g.FillRectangle(back, plot)
            End Using
            Dim v As Double = area.AxisX.Minimum
            Do While v <= area.AxisX.Maximum + area.AxisX.Interval / 1000
                Dim px As Single = CSng(plot.Left + (v - area.AxisX.Minimum) / (area.AxisX.Maximum - area.AxisX.Minimum) * plot.Width)
                g.DrawLine(New Pen(area.AxisX.MajorGrid.LineColor), px, plot.Top, px, plot.Bottom)
                Dim text As String = Format(v, area.AxisX.LabelStyle.Format)
                g.DrawString(text, font, Brushes.Black, px - g.MeasureString(text, font).Width / 2, plot.Bottom + 3)
                v += area.AxisX.Interval
            Loop
            v = area.AxisY.Minimum
            Do While v <= area.AxisY.Maximum + area.AxisY.Interval / 1000
                Dim py As Single = CSng(plot.Bottom - (v - area.AxisY.Minimum) / (area.AxisY.Maximum - area.AxisY.Minimum) * plot.Height)
                g.DrawLine(New Pen(area.AxisY.MajorGrid.LineColor), plot.Left, py, plot.Right, py)
                Dim text As String = Format(v, area.AxisY.LabelStyle.Format)
                g.DrawString(text, font, Brushes.Black, plot.Left - g.MeasureString(text, font).Width - 3, py - font.Height \ 2)
                v += area.AxisY.Interval
            Loop
            g.DrawRectangle(New Pen(area.BorderColor, Math.Max(area.BorderWidth, 1)), plot)
            g.DrawString(area.AxisX.Title, font, Brushes.Black, plot.Left + (plot.Width - g.MeasureString(area.AxisX.Title, font).Width) / 2, plot.Bottom + font.Height + 8)
            g.DrawString(area.AxisY.Title, font, Brushes.Black, bounds.Left + 2, plot.Top - font.Height)
            Dim oldClip As Region = g.Clip
            g.SetClip(plot)
            For Each s As Series In Owner.Series
                Dim pen As New Pen(s.Color, Math.Max(s.BorderWidth, 1))
                For p As Integer = 0 To s.Points.Count - 1
                    Dim pt As PointF = Owner.ToPixel(plot, s.Points(p))
                    If p > 0 Then g.DrawLine(pen, Owner.ToPixel(plot, s.Points(p - 1)), pt)
                    If s.MarkerStyle = MarkerStyle.Square Then
                        g.FillRectangle(New SolidBrush(s.Color), pt.X - s.MarkerSize / 2.0F, pt.Y - s.MarkerSize / 2.0F, s.MarkerSize, s.MarkerSize)
                    End If
                Next
            Next
            g.Clip = oldClip
        End Sub
    End Class

    Public Class ChartArea
        Public Name As String
        Public ReadOnly AxisX As New Axis
        Public ReadOnly AxisY As New Axis
        Public BackColor As Color = Color.White
        Public BackSecondaryColor As Color = Color.Empty
        Public BorderColor As Color = Color.Black
        Public BorderWidth As Integer = 1
        Public ShadowOffset As Integer
    End Class

    Public Class Axis
        Public Title As String = ""
        ''' <summary>
        ''' The axis runs from 0 to 1 in tenths by default, where the real Axis leaves Minimum,
        ''' Maximum and Interval automatic and fits them to the data.
        ''' </summary>
        Public Minimum As Double = 0
        Public Maximum As Double = 1
        Public Interval As Double = 0.1
        Public ReadOnly LabelStyle As New LabelStyle
        Public ReadOnly MajorGrid As New Grid
    End Class

    Public Class LabelStyle
        Public Format As String = ""
    End Class

    Public Class Grid
        Public LineColor As Color = Color.Gray
    End Class

    ''' <summary>
    ''' No legend is drawn in this stub, so Enabled changes nothing on screen, unlike the real
    ''' control.
    ''' </summary>
    Public Class Legend
        Public Name As String
        Public Enabled As Boolean = True
    End Class

    Public Class SeriesCollection
        Inherits Collection(Of Series)
        Private ReadOnly Owner As Chart

        Friend Sub New(ByVal chart As Chart)
            Owner = chart
        End Sub

        Public Overloads Function Add(ByVal name As String) As Series
            Dim s As New Series With {.Name = name}
            Add(s)
            Return s
        End Function

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Series)
            item.Owner = Owner
            MyBase.InsertItem(index, item)
            Owner.Invalidate()
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            Owner.Invalidate()
        End Sub
    End Class

    Public Class Series
        Public Name As String
        ''' <summary>
        ''' This is ignored here, since every series is drawn and hit-tested on ChartAreas(0),
        ''' whatever area it names.
        ''' </summary>
        Public ChartArea As String
        Public Legend As String
        Public ChartType As SeriesChartType = SeriesChartType.Line
        Public BorderWidth As Integer = 1
        Public Color As Color = Color.Blue
        Public MarkerStyle As MarkerStyle = MarkerStyle.None
        Public MarkerSize As Integer = 5
        Public ReadOnly Points As DataPointCollection
        Friend Owner As Chart

        Public Sub New()
            Points = New DataPointCollection(Me)
        End Sub
    End Class

    Public Class DataPointCollection
        Inherits Collection(Of DataPoint)
        Private ReadOnly Owner As Series

        Friend Sub New(ByVal series As Series)
            Owner = series
        End Sub

        Public Function AddXY(ByVal x As Double, ByVal y As Double) As Integer
            Add(New DataPoint(Owner, x, y))
            If Owner.Owner IsNot Nothing Then Owner.Owner.Invalidate()
            Return Count - 1
        End Function
    End Class

    Public Class DataPoint
        Private ReadOnly Owner As Series
        Public XValue As Double
        Public YValues As Double()

        Friend Sub New(ByVal series As Series, ByVal x As Double, ByVal y As Double)
            Owner = series
            XValue = x
            YValues = New Double() {y}
        End Sub

        ''' <summary>A point has no colour of its own here: it shows its series' colour.</summary>
        Public ReadOnly Property Color As Color
            Get
                Return Owner.Color
            End Get
        End Property
    End Class

    Public Class HitTestResult
        Public ReadOnly ChartElementType As ChartElementType
        Public ReadOnly Series As Series
        Public ReadOnly PointIndex As Integer

        Friend Sub New(ByVal type As ChartElementType, ByVal series As Series, ByVal index As Integer)
            ChartElementType = type
            Me.Series = series
            PointIndex = index
        End Sub
    End Class

    ''' <summary>
    ''' This class lacks the real class's settable Text and its X and Y, so a handler cannot supply
    ''' tooltip text through it.
    ''' </summary>
    Public Class ToolTipEventArgs
        Inherits EventArgs
        Public ReadOnly HitTestResult As HitTestResult

        Public Sub New(ByVal result As HitTestResult)
            HitTestResult = result
        End Sub
    End Class

End Namespace
