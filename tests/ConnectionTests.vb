Imports System.IO

''' <summary>Connecting to the stand-in adapter, the trees, the status line and the EZCAL panel.</summary>
Public Class ConnectionTests
    Implements IClassFixture(Of Connected)
    Private ReadOnly program As Session

    Public Sub New(ByVal fixture As Connected)
        program = fixture.Program
    End Sub

    ''' <summary>
    ''' Counts the debug lines that begin with the given text; one session serves the whole class,
    ''' so tests compare a count taken before an action with one taken after it.
    ''' </summary>
    Private Function Count(ByVal start As String) As Integer
        Return program.DebugLines().Where(Function(l) l.StartsWith(start)).Count()
    End Function

    <Fact>
    Public Sub ConnectsFetchesTheMenusAndKeepsValuesLive()
        ' The menu fetch leaves a file under MENUFILES named after the machine code M123V010; it
        ' must list 38 menus and carry the BATTERY entry, the LOGGED HELP part and the
        ' MINMAXDECIMALS section.
        Dim menuFile As String = File.ReadAllText(Path.Combine(Session.StartupPath, "MENUFILES", "M123V010.EZPGT"))
        Assert.Contains("MENUCOUNT=38", menuFile)
        Assert.Contains("""BATTERY"",""V"",0,37,1,0,500,1,2,0", menuFile)
        Assert.Contains(">LOGGED HELP", menuFile)
        Assert.Contains("[MINMAXDECIMALS]", menuFile)
        Dim main As GenericHid.FrmMain = program.Main
        ' The title must name the program version and the adapter's version and number (#1, the
        ' only adapter plugged in), and the status line must read STATE:2.
        program.WaitFor(Function() main.Text = "EZPGT V2025.10.27 (EZCALMAX V1250 #1)" AndAlso main.lblMachineCode.Text = "M123V010" AndAlso
                            main.lblHelp.Text = "NO FAULTS" AndAlso main.lblDebugState.Text.StartsWith("STATE:2"), "title and status line")
        Assert.Contains(vbCrLf & "CONTROLLER IS AT ACCESS LEVEL 3", program.DebugLines())
        Assert.Equal("SOFTWARE            V2.3", program.Ui(Function() Session.Node(main.TreeViewMainDiags, "SOFTWARE").Text))
        Dim battery As String = program.Ui(Function() Session.Node(main.TreeViewMainDiags, "BATTERY").Text)
        ' The battery label is the name, then padding, then a reading of 12.x or 13.x volts with
        ' one decimal, for example "BATTERY      12.6V".
        Assert.Matches("^BATTERY +1[23]\.\dV$", battery)
        ' Timeouts are counted before the battery wait; a changed reading shows the values keep
        ' being polled, and 3 s later there must still be no new timeout line.
        Dim timeouts As Integer = Count("EZCAL MAX COMMS TIMEOUT!")
        program.WaitFor(Function() Session.Node(main.TreeViewMainDiags, "BATTERY").Text <> battery, "a new battery reading", True, 10)
        Threading.Thread.Sleep(3000)
        Assert.Equal(timeouts, Count("EZCAL MAX COMMS TIMEOUT!"))
    End Sub

    <Fact>
    Public Sub TreeButtonsShowOneTreeAtATime()
        Dim main As GenericHid.FrmMain = program.Main
        program.Ui(Sub() main.cmdCalibrations.PerformClick())
        Assert.True(program.Ui(Function() main.TreeViewMainCals.Visible AndAlso Not main.TreeViewMainDiags.Visible))
        ' The calibration values fill in after the tree is shown, so the test waits for them
        ' instead of reading them at once.
        program.WaitFor(Function() Session.Node(main.TreeViewMainCals, "PRESSURE CAL").Text.EndsWith("10.0"), "the calibration values")
        program.Ui(Sub() main.cmdHide.PerformClick())
        Assert.False(program.Ui(Function() main.TreeViewMainCals.Visible OrElse main.TreeViewMainDiags.Visible))
        program.Ui(Sub() main.cmdDiagnostics.PerformClick())
        Assert.True(program.Ui(Function() main.TreeViewMainDiags.Visible))
    End Sub

    <Fact>
    Public Sub SpeedLabelTogglesBetweenSlowAndNormal()
        Dim main As GenericHid.FrmMain = program.Main
        ' The label has no PerformClick, so its Click event is raised directly; each toggle waits
        ' for the connection before the next, and the test ends at NORMAL, the speed it started
        ' from.
        program.Ui(Sub() Session.Raise(main.lblSpeed, "Click", EventArgs.Empty))
        program.WaitFor(Function() main.lblSpeed.Text = "SPEED:SLOW(9600)", "the slow speed")
        program.WaitConnected()
        program.Ui(Sub() Session.Raise(main.lblSpeed, "Click", EventArgs.Empty))
        program.WaitFor(Function() main.lblSpeed.Text = "SPEED:NORMAL(62500)", "the normal speed")
        program.WaitConnected()
    End Sub

    <Fact>
    Public Sub DoubleClickOnStateResetsTheConnection()
        ' A new VERSION 1250 line marks the adapter as opened again after the reset.
        Dim before As Integer = Count("EZCAL MAX VERSION 1250 RECEIVED!")
        program.Ui(Sub() Session.Raise(program.Main.lblDebugState, "DoubleClick", EventArgs.Empty))
        program.WaitFor(Function() Count("EZCAL MAX VERSION 1250 RECEIVED!") > before, "the new connection")
        program.WaitConnected()
    End Sub

    <Fact>
    Public Sub DoubleClickOnMachineCodeRefetchesTheMenus()
        Dim before As Integer = Count("FINISHED FETCHING MENUS (COUNT=38")
        program.Ui(Sub() Session.Raise(program.Main.lblMachineCode, "DoubleClick", EventArgs.Empty))
        program.WaitFor(Function() Count("FINISHED FETCHING MENUS (COUNT=38") > before, "the refetch")
        program.WaitConnected()
    End Sub

    <Fact>
    Public Sub RefetchStartedAgainWhileTheControllerIsSilentFetchesTheMenus()
        Dim before As Integer = Count("FINISHED FETCHING MENUS (COUNT=38")
        ' A double-click sets state 20, which opens the menu file and moves on; the second one
        ' is taken once the controller answers again.
        program.PauseDevice(Sub()
                                program.Ui(Sub() Session.Raise(program.Main.lblMachineCode, "DoubleClick", EventArgs.Empty))
                                program.WaitFor(Function() GenericHid.EZcalComms.EZCOMMSstate <> 20, "the refetch to start")
                                program.Ui(Sub() Session.Raise(program.Main.lblMachineCode, "DoubleClick", EventArgs.Empty))
                            End Sub)
        ' Fetching resumes after the pause ends, so this wait allows more time.
        program.WaitFor(Function() Count("FINISHED FETCHING MENUS (COUNT=38") > before, "the menus fetched", True, 90)
        program.WaitConnected()
    End Sub

    <Fact>
    Public Sub RightClickOnMachineCodeOpensTheMenuFileInNotepad()
        program.Ui(Sub() Session.Raise(program.Main.lblMachineCode, "MouseClick", New MouseEventArgs(MouseButtons.Right, 1, 2, 2, 0)))
        Dim viewer As Process = Nothing
        program.WaitFor(Function()
                            ' Notepad is found by its command line, which must name both the
                            ' viewer and the machine's menu file.
                            viewer = Process.GetProcesses().FirstOrDefault(Function(p) CommandLine(p).Contains("Notepad.exe") AndAlso CommandLine(p).Contains("M123V010.EZPGT"))
                            Return viewer IsNot Nothing
                        End Function, "Notepad", False, 20)
        ' /proc cmdline holds the arguments separated by NUL bytes, with one more NUL after the
        ' last, so trimming that NUL and taking the last field gives the file that was passed; the
        ' viewer is then killed so that it does not outlive the test.
        Dim given As String = CommandLine(viewer).TrimEnd(ChrW(0)).Split(ChrW(0)).Last()
        viewer.Kill()
        Assert.Contains("MENUCOUNT=", File.ReadAllText(given))
    End Sub

    Private Shared Function CommandLine(ByVal p As Process) As String
        Try
            ' If a process exits between listing and reading, the read throws IOException; the
            ' empty string then matches nothing in the search.
            Return File.ReadAllText("/proc/" & p.Id.ToString() & "/cmdline")
        Catch ex As IOException
            Return ""
        End Try
    End Function

    <Fact>
    Public Sub EzcalPanelKeysMoveTheControllerScreen()
        Dim main As GenericHid.FrmMain = program.Main
        program.Ui(Sub() main.cmdEZcalESC.PerformClick())
        ' The screen labels are padded, so they are trimmed; ESC must show the first screen, with
        ' the access level on its second line.
        program.WaitFor(Function() main.lblTopLine.Text.Trim() = "STANDIN MENU:" AndAlso main.lblBottomLine.Text.Trim() = "ACCESS LEVEL 3", "the first screen")
        program.Ui(Sub() main.cmdEZcalRight.PerformClick())
        program.WaitFor(Function() main.lblBottomLine.Text.Trim() = "HELP:PRESS ENTER", "the next screen")
        program.Ui(Sub() main.cmdEZcalLeft.PerformClick())
        program.WaitFor(Function() main.lblBottomLine.Text.Trim() = "ACCESS LEVEL 3", "the previous screen")
    End Sub

    <Fact>
    Public Sub DoubleClickOnPanelHeadingSwitchesToDcDisplay()
        Dim main As GenericHid.FrmMain = program.Main
        program.Ui(Sub() Session.Raise(main.lblEzcalHeading, "DoubleClick", EventArgs.Empty))
        ' The second double-click switches back, so the shared session is left on the EZCAL
        ' display.
        program.WaitFor(Function() main.lblEzcalHeading.Text = "DC SIMULATION" AndAlso main.lblTopLine.Text.Trim() = "DC DISPLAY", "the DC display")
        program.Ui(Sub() Session.Raise(main.lblEzcalHeading, "DoubleClick", EventArgs.Empty))
        program.WaitFor(Function() main.lblEzcalHeading.Text = "EZCAL SIMULATION" AndAlso main.lblTopLine.Text.Trim() = "STANDIN MENU:", "the EZCAL display")
    End Sub
End Class
