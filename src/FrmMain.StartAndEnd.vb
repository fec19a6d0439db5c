' Restores window placement and user options from the "EZPGT2024" per-user settings store, then,
' once the form is shown, picks and opens a comms device and starts a heartbeat timer and the
' background comms worker. Device choice falls through in order: command-line argument, saved
' "ComPorts" setting, the only device found, or the chooser dialog. On closing, menus are saved
' and the expanded nodes of the five main trees are written to a per-machine ".EXPAND" text file,
' which ExpandTreesFromFile reads back to re-expand nodes by their numeric Tag. After the form
' closes, EZPGTshutdown winds down comms, stops the timers and worker, and writes back the
' settings that Startup reads.
Option Explicit On
Imports System.ComponentModel
Imports System.IO
Imports System.Timers
Imports System.Text
Imports Microsoft.VisualBasic.ApplicationServices

Partial Friend Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Runs before any comms exist: it only reads settings, resets shared flags and counters to
    ''' their idle values, and records an optional "#n" command-line device number in
    ''' StartupSelectEZcalMaxIndex.
    ''' </summary>
    Private Sub Startup()
        Dim winposx As Integer
        Dim winposy As Integer
        Dim selectindex As Integer
        Dim locstring As String
        Dim command(10) As String
        Dim U As Integer

        ' -1 marks "not stored"; the position is applied only when both keys exist and are
        ' non-negative, otherwise the designer location stays. Val turns a non-numeric value into
        ' 0.
        winposx = -1
        winposy = -1
        locstring = GetSetting("EZPGT2024", "Startup", "WindowX", "")
        If locstring <> "" Then winposx = Val(locstring)
        locstring = GetSetting("EZPGT2024", "Startup", "WindowY", "")
        If locstring <> "" Then winposy = Val(locstring)
        If winposx >= 0 And winposy >= 0 Then Me.Location = New System.Drawing.Point(winposx, winposy)
        ' The same two variables are reused for width and height, so they are reset to stop a
        ' stored X or Y leaking into the size test.
        winposx = -1
        winposy = -1
        locstring = GetSetting("EZPGT2024", "Startup", "SizeW", "")
        If locstring <> "" Then winposx = Val(locstring)
        locstring = GetSetting("EZPGT2024", "Startup", "SizeH", "")
        If locstring <> "" Then winposy = Val(locstring)
        If winposx >= 0 And winposy >= 0 Then Me.Size = New System.Drawing.Size(winposx, winposy)

        transferInProgress = False

        PGTfullfilename = ""
        SAVEfilename = ""
        SAVEpending = False
        PreSaveEveryMenuNumber = 0

        OFFLINEmode = 0

        MachineFlashCode = -1
        MachineHelpCode = -1

        BootEntryDelay = 0
        BootExitDelay = 0
        MinMaxSectionMissingWarning = False

        PGFLASHwithcontrol = False
        SAVEwithcontrol = False
        LOADwithcontrol = False

        ExpandedTreesHasChanged = False

        CloneFetchState = 0
        QuickLogFetchState = 0

        MelneVioDebugAccessLevel = 0
        ' Only the exact value "MELNEVIODEBUG" turns this on; any other value leaves the access
        ' level at 0.
        locstring = GetSetting("EZPGT2024", "Startup", "DebugExtra", "")
        If locstring = "MELNEVIODEBUG" Then
            MelneVioDebug = True
            MelneVioDebugAccessLevel = 1
        End If

        ' Anything other than exactly "YES" keeps the debug form hidden; EZPGTshutdown writes YES
        ' or NO back from FrmDebugIsVisible.
        locstring = GetSetting("EZPGT2024", "Startup", "Debug", "NO")
        If locstring = "YES" Then
            FrmDebug.Show()
            FrmDebugIsVisible = True
        End If

        ' Zero means no device chosen; FrmMain_Shown relies on this starting value to tell whether
        ' the command line or saved setting made a choice.
        EZCALMAXselected = 0 'RESET
        StartupSelectEZcalMaxIndex = 0

        ' A value containing a backslash is a full folder path; otherwise it is a short name, so
        ' "SITE1" gives the relative dump path "DATA_SITE1\PGTDUMP.TXT" and the label shows the
        ' name itself.
        DataFilePath = GetSetting("EZPGT2024", "Startup", "DataPath", "DEFAULT")
        If DataFilePath.Contains("\") Then
            lblDataName.Text = "(path)"
            PGTDUMPDEBUGfile = DataFilePath & "\PGTDUMP.TXT"
        Else
            lblDataName.Text = DataFilePath
            PGTDUMPDEBUGfile = "DATA_" & DataFilePath & "\PGTDUMP.TXT"
        End If

        CommsSpeed = GetSetting("EZPGT2024", "Startup", "Speed", "NORMAL")
        ' Only these four strings are accepted; a missing or unknown value falls back to NORMAL so
        ' the label and later comms code never see anything else.
        If CommsSpeed <> "NORMAL" And CommsSpeed <> "NORMAL/FULL" And CommsSpeed <> "SLOW" And CommsSpeed <> "SLOW/FULL" Then
            CommsSpeed = "NORMAL"
        End If
        lblSpeed.Text = "SPEED:" & CommsSpeed

        FileSequenceNumber = Val(GetSetting("EZPGT2024", "Startup", "Sequence", "1"))
        ' Keeps the sequence in 1..9999, so a stored "0", "12000" or non-numeric text restarts at
        ' 1.
        If FileSequenceNumber < 1 Or FileSequenceNumber > 9999 Then FileSequenceNumber = 1

        Try
            ' Dump logging is enabled only if the dump file already exists; this first write
            ' overwrites it (append False) with a timestamp and program details. Any failure
            ' clears the file name.
            If My.Computer.FileSystem.FileExists(PGTDUMPDEBUGfile) Then
                PGTDUMPDEBUGflag = True
                My.Computer.FileSystem.WriteAllText(PGTDUMPDEBUGfile, ElapsedTimer.ElapsedMilliseconds.ToString & " INIT=" & Application.ProductName & " V" & Application.ProductVersion & " PATH=" & Application.ExecutablePath & vbCrLf, False)
            End If
        Catch
            PGTDUMPDEBUGfile = ""
        End Try

        ' Upper-casing makes the ".EXE" and "#" tests case-insensitive. Slots 1 to one below the
        ' array's upper bound are scanned, and surrounding quotes are stripped first.
        locstring = UCase(Environment.CommandLine)
        ParseString(locstring, command)
        If command(0).Contains(".EXE") Then
            For U = 1 To command.GetUpperBound(0) - 1
                locstring = command(U)
                If locstring.StartsWith("""") And locstring.EndsWith("""") Then locstring = Mid(locstring, 2, Len(locstring) - 2)
                If locstring <> "" Then
                    If locstring.StartsWith("#") Then
                        selectindex = Val(locstring.Remove(0, 1))
                        ' The round-trip check accepts only a plain positive number: "#12" gives
                        ' 12, but "#012" or "#12A" fail because "#" & "12" no longer equals the
                        ' argument.
                        If selectindex > 0 And locstring = "#" & selectindex.ToString Then StartupSelectEZcalMaxIndex = selectindex
                    End If
                End If
            Next
        End If

        ' BitMask(n) = 2^(n-1).
        BitMask(1) = 1
        BitMask(2) = 2
        BitMask(3) = 4
        BitMask(4) = 8
        BitMask(5) = 16
        BitMask(6) = 32
        BitMask(7) = 64
        BitMask(8) = 128

    End Sub

    ''' <summary>
    ''' Runs once the window is visible, so the chooser dialog and debug list can be shown while
    ''' devices are found and opened.
    ''' </summary>
    Private Sub FrmMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        Dim comms As String
        Dim CommandLine() As String
        Dim serialnumber As Integer
        Dim locindex As Integer

        DevicePathName = ""
        DeviceDetected = False

        ' PGTCOMMSMODE picks serial COM ports (True) or the USB HID adapter (False); the same flag
        ' picks the opening and closing routines later.
        If PGTCOMMSMODE Then
            EZcalCommsStart(True)
        Else
            EZcalCommsStart(False)
        End If


        ' Device arrays are zero-based while EZCALMAXselected is one-based, with 0 meaning no
        ' selection, hence every "- 1".
        For locindex = 1 To EZCALMAXindex
            If PGTCOMMSMODE Then
                DebugList.Items.Add("COMPORT FOUND: " & EZCALMAXpathname(locindex - 1))
            Else
                ' A version above 999 is listed with the PRO label and no VSN; lower values get
                ' the MAX label plus the version.
                If EZCALMAXusbversion(locindex - 1) > 999 Then
                    DebugList.Items.Add("EZCAL PRO FOUND: VID=" & Hex(EZCALMAXusbvid(locindex - 1)) & ", PID=" & Hex(EZCALMAXusbpid(locindex - 1)))
                Else
                    DebugList.Items.Add("EZCAL MAX FOUND: VID=" & Hex(EZCALMAXusbvid(locindex - 1)) & ", PID=" & Hex(EZCALMAXusbpid(locindex - 1)) & ", VSN=" & EZCALMAXusbversion(locindex - 1))
                End If
            End If
        Next locindex

        'is there a different EZCAL userspace that's parameterised at startup
        comms = UCase(Environment.CommandLine)
        CommandLine = comms.Split
        If CommandLine(0).Contains(".EXE") And CommandLine.GetUpperBound(0) > 0 Then
            For Each cmdarg As String In CommandLine
                If PGTCOMMSMODE Then
                    For locindex = 1 To EZCALMAXindex
                        If EZCALMAXpathname(locindex - 1) = cmdarg Then
                            EZCALMAXselected = locindex
                        End If
                    Next
                Else
                    If cmdarg.StartsWith("#") Then
                        serialnumber = Val(cmdarg.Remove(0, 1))
                        ' In HID mode the number after "#" must equal a device's
                        ' EZCALMAXusbversion, with the same round-trip check as in Startup.
                        If serialnumber > 0 And cmdarg = "#" & serialnumber.ToString Then
                            For locindex = 1 To EZCALMAXindex
                                If EZCALMAXusbversion(locindex - 1) = serialnumber Then
                                    EZCALMAXselected = locindex
                                End If
                            Next
                        End If
                    End If
                End If
            Next
        End If

        ' The saved setting is used only if the command line chose nothing. In HID mode it holds
        ' "EZCAL" plus the version, so "EZCAL1234" selects the device reporting 1234.
        comms = GetSetting("EZPGT2024", "Startup", "ComPorts", "")
        If comms <> "" And EZCALMAXselected = 0 Then
            If PGTCOMMSMODE Then
                For locindex = 1 To EZCALMAXindex
                    If comms = EZCALMAXpathname(locindex - 1) Then
                        EZCALMAXselected = locindex
                    End If
                Next
            Else
                For locindex = 1 To EZCALMAXindex
                    If comms = "EZCAL" & EZCALMAXusbversion(locindex - 1).ToString Then
                        EZCALMAXselected = locindex
                    End If
                Next
            End If

        End If


        ' Fallback when nothing matched: one device is taken at once; several show the chooser
        ' modally, and the code after it reads EZCALMAXselected again, so a choice counts only if
        ' the dialog leaves it non-zero.
        If EZCALMAXindex > 0 And EZCALMAXselected = 0 Then

            If EZCALMAXindex = 1 Then
                'AUTOSELECT ONLY EZCAL
                EZCALMAXselected = EZCALMAXindex

            ElseIf EZCALMAXindex > 1 Then
                'CHOOSE EZCAL

                FrmEZCALMAXchoose.ShowDialog()

            End If

        End If

        If EZCALMAXselected > 0 Then
            DevicePathName = EZCALMAXpathname(EZCALMAXselected - 1)
        End If

        ' With no selection DevicePathName stays empty, the open is skipped and DeviceDetected
        ' stays False, so the failure text is set and RefetchMenusFlag is cleared.
        If PGTCOMMSMODE Then
            'COMMS VIA STANDARD COMPORTS

            If DevicePathName <> "" Then
                DeviceDetected = OpenTheRS232(DevicePathName)
            End If


            If DeviceDetected Then
                comms = "CONNECTED TO COMPORT " & DevicePathName
                DebugList.Items.Add(comms)
            Else
                FrmMessagePopupText = "COULD NOT CONNECT TO COMPORT " & DevicePathName
                RefetchMenusFlag = 0
            End If

        Else
            'COMMS VIA EZCALMAX OR EZCALPRO ADAPTER

            If DevicePathName <> "" Then
                DeviceDetected = OpenTheHid(DevicePathName)
            End If

            If DeviceDetected Then
                comms = "CONNECTED TO EZCAL MAX #" & EZCALMAXusbversion(EZCALMAXselected - 1)
                DebugList.Items.Add(comms)
            Else
                FrmMessagePopupText = "COULD NOT CONNECT TO EZCAL MAX"
                RefetchMenusFlag = 0
            End If
        End If

        'create heartbeat background TICKER
        tmrHeartbeat = New System.Timers.Timer(1.0) '1mS heartbeat
        ' SynchronizingObject makes each Elapsed call run on the form's UI thread, so
        ' OnHeartbeatTimeout can touch controls directly.
        AddHandler tmrHeartbeat.Elapsed, AddressOf OnHeartbeatTimeout
        tmrHeartbeat.SynchronizingObject = Me
        tmrHeartbeat.Start()
        TimeSincePower1ms = 0

        PGTfileisbad = False

        ' Cancellation must be enabled before the worker starts, because EZPGTshutdown calls
        ' CancelAsync, which throws if it is not supported.
        BackgroundWorkerCOMMS.WorkerSupportsCancellation = True
        BackgroundWorkerCOMMSprepare()
        BackgroundWorkerCOMMS.RunWorkerAsync()

    End Sub

    ''' <summary>
    ''' FormClosing runs before FormClosed, so menus and tree state are saved while the trees and
    ''' comms are still live; the comms shutdown happens afterwards.
    ''' </summary>
    Private Sub FrmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        MenuSaveAtProgramEnd()
        SaveAllExpandedTrees()

    End Sub

    ''' <summary>
    ''' Only top-level nodes are saved, as a comma list of Tags from 1..HighestMenuNumber; tags "5",
    ''' "abc", "12" give "5,12". Any name other than USER1 or USER2 writes nothing.
    ''' </summary>
    Public Sub SaveUserTree(userselect As String)
        Dim quickview As String
        Dim locnode As TreeNode
        Dim locindex As Integer
        Dim tvlocation As TreeView
        Dim tvfilename As String = Nothing


        If userselect = "USER1" Then
            tvlocation = UserTreeView1
            tvfilename = "QUICKLOG.TXT"
        ElseIf userselect = "USER2" Then
            tvlocation = UserTreeView2
            tvfilename = "QUICKLOG2.TXT"
        Else
            Exit Sub
        End If

        quickview = ""
        For Each locnode In tvlocation.Nodes
            If Not locnode.Tag Is Nothing Then
                locindex = Val(locnode.Tag)
                If locindex > 0 And locindex <= HighestMenuNumber Then
                    If quickview <> "" Then quickview &= ","
                    quickview &= locindex.ToString
                End If
            End If
        Next

        UpdateQuickViewFile(quickview, DataFilePath, tvfilename)

    End Sub

    ''' <summary>
    ''' Skips writing when no expansion changed and the visible tree matches the one restored at
    ''' load. Later Visible tests override earlier ones, so with several visible, DEBUG wins.
    ''' </summary>
    Public Sub SaveAllExpandedTrees()
        Dim datapath As String
        Dim expandfilename As String
        Dim expandfile As StreamWriter
        Dim DirectoryCheck As DirectoryInfo
        Dim countofexpanded As Integer
        Dim StartUpAction As String

        'Return if WHO THE HELL AM I
        If MachineCode = "" Or DataFilePath = "" Then Exit Sub

        StartUpAction = ""
        If TreeViewMainDiags.Visible Then StartUpAction = "DIAGS"
        If TreeViewMainAdj.Visible Then StartUpAction = "ADJ."
        If TreeViewMainSetups.Visible Then StartUpAction = "SETUPS"
        If TreeViewMainCals.Visible Then StartUpAction = "CALS"
        If TreeViewMainDebug.Visible Then StartUpAction = "DEBUG"

        If ExpandedTreesHasChanged = False And OriginalSelectedTree = StartUpAction Then Exit Sub

        ' Builds the folder the same way as ExpandTreesFromFile, so both use one file: a short
        ' name becomes "DATA_<name>" under the program folder.
        If DataFilePath.Contains("\") Then
            datapath = DataFilePath
        Else
            datapath = Application.StartupPath & "\DATA_" & DataFilePath
        End If

        expandfilename = datapath & "\" & MachineCode & ".EXPAND"

        If Not System.IO.Directory.Exists(datapath) Then
            DirectoryCheck = System.IO.Directory.CreateDirectory(datapath)
            If Not DirectoryCheck.Exists Then
                Exit Sub
            End If
        End If

        'OPEN THE EXPAND FILE
        Try
            ' False means overwrite, so the file holds only the current state, written in ASCII.
            expandfile = My.Computer.FileSystem.OpenTextFileWriter(expandfilename, False, Encoding.ASCII)
            DebugList.Items.Add("WRITING EXPAND FILE " & expandfilename)
        Catch
            DebugList.Items.Add("FAILED TO WRITE EXPAND FILE " & expandfilename & " !!!!")
            Exit Sub
        End Try

        If StartUpAction <> "" Then
            expandfile.WriteLine("DEFAULT=" & StartUpAction)
        End If

        ' UpdateAllViewsState drives five passes, one per tree, and each section header is written
        ' even when empty. The count is zeroed only in pass 1, so later sections add a blank line
        ' if any section so far had an expanded node.
        UpdateAllViewsState = 1
        Do
            Select Case UpdateAllViewsState
                Case 1

                    'WORK OUT IF NOTHING IS EXPANDED AND SKIP IF NOTHING
                    countofexpanded = 0
                    expandfile.WriteLine("[DIAGNOSTICS_EXPAND]")
                    For Each locnode As TreeNode In TreeViewMainDiags.Nodes
                        countofexpanded += WriteExpanded(locnode, expandfile, 0)
                    Next locnode
                    If countofexpanded > 0 Then expandfile.WriteLine("")

                Case 2
                    expandfile.WriteLine("[ADJUSTMENTS_EXPAND]")
                    For Each locnode As TreeNode In TreeViewMainAdj.Nodes
                        countofexpanded += WriteExpanded(locnode, expandfile, 0)
                    Next locnode
                    If countofexpanded > 0 Then expandfile.WriteLine("")

                Case 3
                    expandfile.WriteLine("[SETUPS_EXPAND]")
                    For Each locnode As TreeNode In TreeViewMainSetups.Nodes
                        countofexpanded += WriteExpanded(locnode, expandfile, 0)
                    Next locnode
                    If countofexpanded > 0 Then expandfile.WriteLine("")

                Case 4
                    expandfile.WriteLine("[CALIBRATIONS_EXPAND]")
                    For Each locnode As TreeNode In TreeViewMainCals.Nodes
                        countofexpanded += WriteExpanded(locnode, expandfile, 0)
                    Next locnode
                    If countofexpanded > 0 Then expandfile.WriteLine("")

                Case 5
                    expandfile.WriteLine("[DEBUG_EXPAND]")
                    For Each locnode As TreeNode In TreeViewMainDebug.Nodes
                        countofexpanded += WriteExpanded(locnode, expandfile, 0)
                    Next locnode
                    If countofexpanded > 0 Then expandfile.WriteLine("")

            End Select
            UpdateAllViewsState += 1

        Loop While UpdateAllViewsState <= 5

        expandfile.Close()

    End Sub

    ''' <summary>
    ''' Writes the Tag of each expanded node depth-first, parent before child, and returns the
    ''' running total. Children of a collapsed node are not visited, so a root with one expanded and
    ''' one collapsed child adds 2 to countsofar.
    ''' </summary>
    Private Function WriteExpanded(ByVal n As TreeNode, fl As StreamWriter, ByVal countsofar As Integer) As Integer
        Dim ln As TreeNode
        If n.IsExpanded Then
            fl.WriteLine(n.Tag)
            countsofar += 1
            If n.Nodes.Count > 0 Then
                'RECURSIVE CALL
                For Each ln In n.Nodes
                    countsofar = WriteExpanded(ln, fl, countsofar)
                Next
            End If
        End If

        Return countsofar

    End Function

    ''' <summary>
    ''' Reads the format SaveAllExpandedTrees writes: an optional DEFAULT line, section headers
    ''' choosing the target tree, and one menu number per line. Lines before the first header are
    ''' ignored because expandthis starts False.
    ''' </summary>
    Public Sub ExpandTreesFromFile()
        Dim datapath As String
        Dim expandfilename As String
        Dim expandFile As StreamReader
        Dim locTV As TreeView = Nothing
        Dim StartUpAction As String

        'Return if WHO THE HELL AM I
        If MachineCode = "" Or DataFilePath = "" Then Exit Sub

        'Return if there is no EXPAND file
        If DataFilePath.Contains("\") Then
            datapath = DataFilePath
        Else
            datapath = Application.StartupPath & "\DATA_" & DataFilePath
        End If
        expandfilename = datapath & "\" & MachineCode & ".EXPAND"
        If Not System.IO.Directory.Exists(datapath) Then Exit Sub

        'OPEN THE EXPAND FILE
        Try
            expandFile = My.Computer.FileSystem.OpenTextFileReader(expandfilename)
            DebugList.Items.Add("READING EXPAND FILE " & expandfilename)
        Catch
            DebugList.Items.Add("FAILED TO READ EXPAND FILE " & expandfilename)
            Exit Sub
        End Try

        Dim expandthis As Boolean = False
        Dim loc As String
        Dim locint As Integer
        Dim locintb As Integer
        Dim tvnode As TreeNode

        StartUpAction = ""


        Do While Not expandFile.EndOfStream
            Try
                loc = expandFile.ReadLine

                If loc.StartsWith("DEFAULT=") Then
                    StartUpAction = loc.Substring(8)
                ElseIf loc = "[DIAGNOSTICS_EXPAND]" Then
                    locTV = TreeViewMainDiags
                    expandthis = True
                    ' When OFFLINEmode is above 0, the diagnostics section is read but its numbers
                    ' are skipped.
                    If OFFLINEmode > 0 Then expandthis = False
                ElseIf loc = "[ADJUSTMENTS_EXPAND]" Then
                    locTV = TreeViewMainAdj
                    expandthis = True
                ElseIf loc = "[SETUPS_EXPAND]" Then
                    locTV = TreeViewMainSetups
                    expandthis = True
                ElseIf loc = "[CALIBRATIONS_EXPAND]" Then
                    locTV = TreeViewMainCals
                    expandthis = True
                ElseIf loc = "[DEBUG_EXPAND]" Then
                    locTV = TreeViewMainDebug
                    expandthis = True
                Else
                    If expandthis Then
                        ' Each number is searched under every top-level node, and
                        ' ExpandThisTreeNode expands the first match under each; parents are
                        ' restored first because of the order the file was written in.
                        locint = Val(loc)
                        For Each tvnode In locTV.Nodes
                            ExpandThisTreeNode(tvnode, locint)
                            'RECURSIVE FUNCTION EXPANDS THE ENTIRE BRANCH
                            locintb = Val(tvnode.Tag)
                            If locintb = locint Then
                                tvnode.Expand()
                            End If
                        Next tvnode
                    End If
                End If

            Catch

                ' Any read or parse error closes the file and returns, which also skips the
                ' start-up tree selection below.
                expandFile.Close()
                Exit Sub

            End Try
        Loop

        ' States 1..999 force the SETUPS tree and leave OriginalSelectedTree unset; otherwise the
        ' stored default is shown and remembered, so SaveAllExpandedTrees can skip rewriting an
        ' unchanged file.
        If ModelDumpState > 0 And ModelDumpState < 1000 Then
            'MODEL NUMBER DOWNLOAD SET UP ONLY
            cmdTreeSelection("SETUPS")
        Else
            If StartUpAction <> "" Then
                cmdTreeSelection(StartUpAction)
                OriginalSelectedTree = StartUpAction
            End If
        End If

        expandFile.Close()
    End Sub

    ''' <summary>
    ''' Depth-first search comparing Val of each Tag with index; a node with no Tag is skipped along
    ''' with its subtree. Returns True at the first hit, so at most one node per call is expanded.
    ''' </summary>
    Public Function ExpandThisTreeNode(n As TreeNode, index As Integer) As Boolean
        Dim treeindex As Integer
        Dim ln As TreeNode

        If Not n.Tag Is Nothing Then
            treeindex = Val(n.Tag)
            If treeindex = index Then
                n.Expand()
                Return True
            End If
            If n.Nodes.Count > 0 Then
                For Each ln In n.Nodes
                    If ExpandThisTreeNode(ln, index) Then Return True
                    'RECURSIVE FUNCTION CALL RETURNS TRUE ON FIRST HIT TO BLAT OUT NUMBER CRUNCHING
                Next
            End If
        End If


        Return False

        'this ends recursive function with basically every tree node has been examined and expanded if applicable

    End Function

    ''' <summary>
    ''' Exceptions from shutdown are shown through DisplayException and then rethrown, not
    ''' swallowed.
    ''' </summary>
    Private Sub FrmMain_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        Try
            EZPGTshutdown()
        Catch ex As Exception
            DisplayException(Name, ex)
            Throw
        End Try

    End Sub

    'Use this technique to delay access to the Form until the Form as been created in a background thread.
    'e.g create a data query
    Public Sub MyMarshalToForm(action As String, textToDisplay As String)
        ' Invoke runs AccessForm on the UI thread and blocks the calling thread until it returns.
        ' Failures, such as a form with no window handle yet or one already disposed, are only
        ' written to debug output.
        Dim args As Object() = New Object(1) {}
        args(0) = action
        args(1) = textToDisplay
        Dim uiCallback = New MarshalToForm(AddressOf AccessForm)
        Try
            Invoke(uiCallback, args)
        Catch ex As Exception
            Debug.WriteLine("MARSHAL EXCEPTION: " & action & " " & textToDisplay)
        End Try
    End Sub

    'makes list box track down as text is added to the bottom
    'critical to make this short as the main form is extremely busy running background tasks
    Public Sub ScrollToBottomOfListBox()
        Try
            ' Clearing above 500 items caps the list; after a clear Count is 0, so SelectedIndex
            ' becomes -1, which only clears the selection.
            If DebugList.Items.Count > 500 Then DebugList.Items.Clear()
            DebugList.SelectedIndex = DebugList.Items.Count - 1
        Catch ex As Exception
            DisplayException(Name, ex)
            Throw
        End Try
    End Sub

    Private Sub EZPGTshutdown()
        'when switching serial port comms speeds, the port needs to be left at the default baud rate
        'otherwise the device will see scrambledata on restart and will not initially reply coherently to comms
        If CommsBaudRate > 0 And CommsBaudRate <> 9600 Then
            DEBUGWRITETOFILE("SHUTDOWN - BAUDRATE CHANGE NEEDED", "")
            NewEZCOMMSstate = 110
            EZCOMMSstate = 110
        Else
            DEBUGWRITETOFILE("SHUTDOWN", "")
        End If

        FetchElapsedTimer = ElapsedTimer.ElapsedMilliseconds
        While ElapsedTimer.ElapsedMilliseconds - FetchElapsedTimer < 500 'TEMP TO PREVENT LOCKUP
            System.Windows.Forms.Application.DoEvents()

            'speed change escape
            If CommsBaudRate = 9600 Then Exit While
        End While

        ' The flag is raised and 100 ms allowed before the debug window is saved and comms are
        ' released.
        ShutdownTheProgram = True
        System.Threading.Thread.Sleep(100)

        If FrmDebugIsVisible Then
            FrmDebug.SaveFrmDebugWindow()
        End If

        Try

            'RELEASE COMMS RESOURCES
            If PGTCOMMSMODE Then
                RS232commsEnd()
            Else
                EZcalCommsEnd()
            End If

        Catch ex As Exception
            DisplayException(Name, ex)
            Throw
        End Try

        ' The heartbeat stops before the worker is cancelled, so no more ticks run during
        ' teardown. CancelAsync only sets a request that the worker must check; the 100 ms sleep
        ' allows for that.
        tmrHeartbeat.Stop()
        ElapsedTimer.Stop()

        BackgroundWorkerCOMMS.CancelAsync()

        System.Threading.Thread.Sleep(100)


        'SAVE BACK USEFUL STARTUP VARIABLES
        If FrmDebugIsVisible Then
            SaveSetting("EZPGT2024", "Startup", "Debug", "YES")
        Else
            SaveSetting("EZPGT2024", "Startup", "Debug", "NO")
        End If

        SaveSetting("EZPGT2024", "Startup", "Speed", CommsSpeed)
        SaveSetting("EZPGT2024", "Startup", "DataPath", DataFilePath)
        SaveSetting("EZPGT2024", "Startup", "Sequence", FileSequenceNumber.ToString)

        SaveSetting("EZPGT2024", "Startup", "WindowX", Me.Location.X.ToString)
        SaveSetting("EZPGT2024", "Startup", "WindowY", Me.Location.Y.ToString)

        ' Size is skipped while minimized. Location is always saved, but Startup applies it only
        ' when both coordinates are non-negative, so a negative X or Y saved here is ignored at
        ' the next start.
        If Me.WindowState <> FormWindowState.Minimized Then
            SaveSetting("EZPGT2024", "Startup", "SizeW", Me.Size.Width.ToString)
            SaveSetting("EZPGT2024", "Startup", "SizeH", Me.Size.Height.ToString)
        End If

    End Sub

End Class
