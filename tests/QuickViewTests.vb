Imports System.IO
Imports GenericHid

''' <summary>The quick views USER1/USER2, their QUICKLOG files, and the quick log to CSV.</summary>
Public Class QuickViewTests
    Implements IClassFixture(Of Connected)
    Private ReadOnly program As Session
    Private ReadOnly main As FrmMain

    Public Sub New(ByVal fixture As Connected)
        program = fixture.Program
        main = program.Main
    End Sub

    ''' <summary>Drags a node of one tree and drops it on another, as the mouse does.</summary>
    Private Sub Drag(ByVal source As TreeView, ByVal item As String, ByVal target As TreeView)
        ' Raises the source's MouseDown before the target's DragDrop, the order a real drag gives;
        ' the drop carries the source's TreeNode itself as its data.
        program.Ui(Sub()
                       Cursor.Position = New Drawing.Point(0, 0)
                       Session.Raise(source, "MouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                       Session.Raise(target, "DragDrop", New DragEventArgs(New DataObject(Session.Node(source, item)), 0, 0, 0, DragDropEffects.Move, DragDropEffects.Move))
                   End Sub)
    End Sub

    Private Function Items(ByVal tree As TreeView) As String()
        ' Keeps only the first word of each node, so a live value after the name is dropped and
        ' LIFT COUNT reads as LIFT.
        Return program.Ui(Function() tree.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text.Split(" "c)(0)).ToArray())
    End Function

    Private Function QuickLogLine(ByVal file As String) As String
        ' Takes the line for M123V010, since a quick log file can also hold lines for other
        ' controllers, as the dropped file below does.
        Return IO.File.ReadAllLines(Path.Combine(Session.DataFolder, file)).First(Function(l) l.StartsWith("M123V010="))
    End Function

    <Fact>
    Public Sub DraggedItemsAreShownLiveAndKeptInTheQuickLogFile()
        ' Cleared first because the fixture's program, and so this view, is shared with the other
        ' tests.
        program.Ui(Sub() main.UserTreeView1.Nodes.Clear())
        Drag(main.TreeViewMainDiags, "BATTERY", main.UserTreeView1)
        Drag(main.TreeViewMainDiags, "TEMPERATURE", main.UserTreeView1)
        Assert.Equal({"BATTERY", "TEMPERATURE"}, Items(main.UserTreeView1))
        ' 2 and 4 are the item numbers of BATTERY and TEMPERATURE in drop order; BATTERY's 2 shows
        ' again in the CSV header.
        Assert.Equal("M123V010=2,4", QuickLogLine("QUICKLOG.TXT"))
        program.WaitFor(Function() main.UserTreeView1.Nodes(1).Text Like "TEMPERATURE *C", "the live value in the quick view")
    End Sub

    <Fact>
    Public Sub ReorderDeleteAndDragBackAreSaved()
        program.Ui(Sub() main.UserTreeView2.Nodes.Clear())
        Drag(main.TreeViewMainDiags, "BATTERY", main.UserTreeView2)
        Drag(main.TreeViewMainDiags, "SOFTWARE", main.UserTreeView2)
        Drag(main.TreeViewMainDiags, "LIFT COUNT", main.UserTreeView2)
        ' Dropping an item on its own view moves it to the end, giving SOFTWARE, LIFT, BATTERY.
        Drag(main.UserTreeView2, "BATTERY", main.UserTreeView2)
        Assert.Equal({"SOFTWARE", "LIFT", "BATTERY"}, Items(main.UserTreeView2))
        program.Ui(Sub()
                       main.UserTreeView2.SelectedNode = Session.Node(main.UserTreeView2, "SOFTWARE")
                       Session.Raise(main.UserTreeView2, "KeyDown", New KeyEventArgs(Keys.Delete))
                   End Sub)
        ' With SOFTWARE deleted, 5,2 lists LIFT COUNT and BATTERY in view order; the dropped-file
        ' test pairs 3 with SOFTWARE and 5 with LIFT.
        Assert.Equal("M123V010=5,2", QuickLogLine("QUICKLOG2.TXT"))
        Drag(main.UserTreeView2, "LIFT COUNT", main.TreeViewMainDiags)
        Assert.Equal({"BATTERY"}, Items(main.UserTreeView2))
        Assert.Equal("M123V010=2", QuickLogLine("QUICKLOG2.TXT"))
    End Sub

    <Fact>
    Public Sub DroppedQuickLogFileFillsTheView()
        Dim dropped As String = Path.Combine(Path.GetTempPath(), "ezpgt-quickview-" & Guid.NewGuid().ToString("N") & ".TXT")
        ' Only the M123V010 line applies to the connected controller; its 3,5 fills SOFTWARE then
        ' LIFT and is copied into QUICKLOG2.TXT.
        File.WriteAllLines(dropped, {"M999V001=2", "M123V010=3,5"})
        program.DropFile(main.cmdButtonQuickView2, dropped)
        Assert.Equal({"SOFTWARE", "LIFT"}, Items(main.UserTreeView2))
        Assert.Equal("M123V010=3,5", QuickLogLine("QUICKLOG2.TXT"))
        File.Delete(dropped)
    End Sub

    <Fact>
    Public Sub QuickLogWritesCsvRowsThroughReplyTimeOutsUntilStopped()
        program.Ui(Sub() main.UserTreeView1.Nodes.Clear())
        Drag(main.TreeViewMainDiags, "BATTERY", main.UserTreeView1)
        ' Post, not Ui: the click opens a modal speed dialog, and Invoke would wait until it
        ' closed.
        program.Post(Sub() main.cmdButtonQuickView1.PerformClick())
        Session.Answer(program.WaitForDialog(Function(f) TypeOf f Is FrmQuickLog, "the quick log speeds"), "FAST")
        Session.Answer(program.WaitForWindow("CREATE QUICKLOG FILE"), "QLOG_M123V010")
        program.WaitFor(Function() main.txtPopupMessage.Text.StartsWith("QUICKLOG RUNNING - OK TO STOP ...") AndAlso main.PanelPopupMessage.Visible, "the running log")
        Dim csv As String = Directory.GetFiles(Session.DataFolder, "QLOG_M123V010*.EZPGT.CSV").Single()
        program.WaitFor(Function() ReadShared(csv).Length >= 5, "some rows", False)
        ' Each pause leaves late replies, which the comms must take one at a time.
        For pause As Integer = 1 To 10
            program.PauseDevice()
            Dim resumed As Integer = ReadShared(csv).Length
            program.WaitFor(Function() ReadShared(csv).Length >= resumed + 5, "rows after time-out " & pause.ToString(), False, 20)
        Next
        program.Ui(Sub() main.cmdPopupMessageOK.PerformClick())
        program.WaitFor(Function() PGTquickview.QuickLogFetchState = 0, "the log to stop")
        Dim rows As String() = File.ReadAllLines(csv)
        Assert.Equal("EZPGTQUICKLOG=M123V010", rows(0))
        Assert.Equal("TIME,""BATTERY(2)""", rows(1))
        ' Each row holds five digits, a dot and three digits of time, then the battery value
        ' between 12.0V and 13.9V.
        Assert.Matches("^\d{5}\.\d{3},""1[23]\.\dV""$", rows(2))
        Threading.Thread.Sleep(500)
        ' Half a second later no row has been added, so stopping also ends the writes.
        Assert.Equal(rows.Length, File.ReadAllLines(csv).Length)
    End Sub

    Private Shared Function ReadShared(ByVal file As String) As String()
        ' The program keeps the CSV open while logging, so it is read with FileShare.ReadWrite.
        ' Lines split on CRLF or LF, and empty ones are dropped.
        Using reader As New StreamReader(New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function
End Class
