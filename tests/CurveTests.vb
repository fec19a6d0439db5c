Imports System.IO
Imports GenericHid

''' <summary>GETCURVE: the curve fetched from the controller, charted, hovered, copied, saved to a
''' .CRV file and viewed again from it; and the .CRV reader's refusals.</summary>
Public Class CurveTests
    Implements IClassFixture(Of Connected)
    Private ReadOnly program As Session
    Private ReadOnly main As FrmMain

    Public Sub New(ByVal fixture As Connected)
        program = fixture.Program
        main = program.Main
    End Sub

    Private Function Chart() As FrmGetCurve
        Return CType(program.WaitForDialog(Function(f) TypeOf f Is FrmGetCurve, "the curve chart"), FrmGetCurve)
    End Function

    Private Shared Function Points(ByVal window As FrmGetCurve, ByVal series As Integer) As String()
        ' Each point becomes "X:Y" with at most two decimals, read through Invoke on the window's
        ' thread; a point at X 0.5, Y 2.5 gives "0.5:2.5".
        Return CType(window.Invoke(Function() window.Chart1.Series(series).Points.Select(Function(p) p.XValue.ToString("0.##") & ":" & p.YValues(0).ToString("0.##")).ToArray()), String())
    End Function

    ''' <summary>Whether the chart has drawn the last series (DELTA DOWN) at all 101 heights.</summary>
    Private Shared Function Drawn(ByVal window As FrmGetCurve) As Boolean
        Return CBool(window.Invoke(Function() window.Chart1.Series.Count = 8 AndAlso window.Chart1.Series(6).Points.Count = 101))
    End Function

    Private Sub CloseChart(ByVal window As FrmGetCurve)
        window.Invoke(Sub() window.Close())
        ' The test takes the popup background worker going idle as the sign that the chart has
        ' closed, so the next step starts with no chart open.
        program.WaitFor(Function() Not main.BackgroundWorkerPopup.IsBusy, "the chart to close")
    End Sub

    <Fact>
    Public Sub CurveIsFetchedChartedHoveredCopiedSavedAndViewedAgain()
        program.Ui(Sub() main.cmdGetCurve.PerformClick())
        Dim window As FrmGetCurve = Chart()
        program.WaitFor(Function() Drawn(window), "every height and the deltas", False, 90)
        Dim fetched As String() = Points(window, 0)
        ' Series 0 spans X 0 to 1 over 101 points, so index 50 is X 0.5; it runs from 0.5 V to 4.5
        ' V and reads 2.5 V at the middle.
        Assert.Equal({"0:0.5", "0.5:2.5", "1:4.5"}, {fetched(0), fetched(50), fetched(100)})
        Assert.Equal("1:3.8", Points(window, 1)(100))
        Dim listed As String() = CType(window.Invoke(Function() window.LstGetCurve.Items.Cast(Of String)().ToArray()), String())
        Assert.Equal({"TARGETS", "", "Loaded Up", " 25%=1.62V", " 75%=3.05V"}, listed.Take(5))

        Dim hovered As String = CStr(window.Invoke(Function()
                                                        Dim c = window.Chart1
                                                        ' The middle point is mapped to pixels through the
                                                        ' chart's plot area and a MouseMove is raised there;
                                                        ' the label shows X as a percentage, so 0.5 reads as
                                                        ' 50%.
                                                        Dim spot As Drawing.PointF = c.ToPixel(c.PlotArea(c.ClientRectangle), c.Series(0).Points(50))
                                                        Session.Raise(c, "MouseMove", New MouseEventArgs(MouseButtons.None, 0, CInt(spot.X), CInt(spot.Y), 0))
                                                        Return window.lblChart.Text
                                                    End Function))
        Assert.Equal("lDYNAMIC X=50%, Y=2.5V", hovered)

        window.Invoke(Sub() window.cmdCopyGraph.PerformClick())
        ' ChartImageCopy clearing is taken as the copy being done; the middle row of the copied
        ' image must then hold at least one pure red pixel.
        program.WaitFor(Function() Not MenuData.ChartImageCopy, "the graph on the clipboard")
        Dim image As Drawing.Bitmap = MenuData.ChartImage
        Assert.Contains(Enumerable.Range(0, image.Width).Select(Function(x) image.GetPixel(x, image.Height \ 2).ToArgb()), Function(argb) argb = Drawing.Color.Red.ToArgb())

        ' The recent-file settings are seeded with a file for machine M123 before the save dialog
        ' opens.
        SaveSetting("EZPGT2024", "FilesGETCURVE", "Recent0", Session.StartupPath & "\DATA_DEFAULT\CURVETEST.CRV")
        SaveSetting("EZPGT2024", "FilesGETCURVE", "RecentM0", "M123")
        window.Invoke(Sub() window.cmdGetCurveSave.PerformClick())
        Session.Answer(program.WaitForWindow("CREATE GETCURVE FILE"), "CURVETEST.CRV")
        program.WaitFor(Function() program.DebugLines().Any(Function(l) l.StartsWith("GETCURVE CREATED")), "the saved curve", False)
        ' The debug line is "GETCURVE CREATED " followed by the path, and Substring cuts off those
        ' 17 characters; the pattern also accepts a name with a four-digit part before .CRV.
        Dim saved As String = program.DebugLines().First(Function(l) l.StartsWith("GETCURVE CREATED")).Substring(17)
        Assert.Matches("CURVETEST(\.\d{4})?\.CRV$", saved)
        CloseChart(window)

        ' Dropping the saved file on the GETCURVE button opens it in a new chart, whose first
        ' series must equal the fetched one point by point.
        program.DropFile(main.cmdGetCurve, saved)
        Dim viewed As FrmGetCurve = Chart()
        program.WaitFor(Function() Drawn(viewed), "the curve from the file", False)
        Assert.Equal(fetched, Points(viewed, 0))
        CloseChart(viewed)
    End Sub

    <Fact>
    Public Sub CurveFileReaderRefusesBadFiles()
        ' A well-formed body of 101 rows, from "0%,100,200,300,400,500" to
        ' "100%,100,200,300,400,500", one row per height.
        Dim good As String = String.Join(vbCrLf, Enumerable.Range(0, 101).Select(Function(h) h.ToString() & "%,100,200,300,400,500"))
        ' Each body maps to the fail code the reader must report: a last field of 70000, a row
        ' with five fields, a full table followed by a LOADED UP SAMPLES section, and a single row
        ' on its own.
        Dim cases As New Dictionary(Of String, String) From {
            {"0%,100,200,300,400,70000", "2002"},
            {"0%,100,200,300,400", "2006"},
            {good & vbCrLf & "LOADED UP SAMPLES" & vbCrLf & "25 1000", "2004"},
            {"0%,100,200,300,400,500", "2005"}}
        For Each bad As KeyValuePair(Of String, String) In cases
            Dim file As String = Path.Combine(Session.DataFolder, "BAD" & bad.Value & ".CRV")
            Directory.CreateDirectory(Session.DataFolder)
            ' Every file starts with the two PGT lines for M123 and V010, so only the body differs
            ' between cases.
            IO.File.WriteAllText(file, "PGT=M123" & vbCrLf & "PGT=V010" & vbCrLf & bad.Key & vbCrLf)
            program.DropFile(main.cmdGetCurve, file)
            program.WaitFor(Function() program.DebugLines().Contains("GETCURVE FAILCODE=" & bad.Value & " WITH FILE " & file), "fail code " & bad.Value)
        Next
        ' No chart may be left open after the refusals.
        Assert.False(program.Ui(Function() main.BackgroundWorkerPopup.IsBusy))
    End Sub
End Class
