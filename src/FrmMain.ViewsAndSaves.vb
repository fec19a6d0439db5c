' Refreshes the text of the form's menu tree views from current menu values and writes machine
' state to snapshot, clone, curve and quick log files. UpdateAllViews is meant to be called over
' and over: each call refreshes at most one view picked by the UpdateAllViewsState counter, and
' once the counter passes 7 it posts a timing summary. UpdateThisTreenode walks a node and its
' children, taking each node's text from UpdateThisMenuValue. The save and quick log routines
' share one pattern: choose a file through FrmFileOpen with SilenceSuspended raised around the
' dialog, cut the name at its first dot, optionally add FileSequenceNumber, open an ASCII writer,
' and report any failure through FrmMessagePopupText with RefetchMenusFlag cleared. DoTheQuickView
' only prepares the log file and sets QuickLogFetchState to -1, which UpdateAllViews then reacts
' to.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports System.Math
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Runtime.InteropServices.ComTypes
Imports Microsoft.VisualBasic.FileIO.FileSystem

Partial Friend Class FrmMain
    Inherits Form

    ''' <summary>
    ''' Within this method the counter only increases, so views 1 to 7 are refreshed one per call
    ''' only while UpdateAllViewsState sits in that range.
    ''' </summary>
    Public Sub UpdateAllViews()

        Dim UpdatedTimerPrintout As String

        ' At the start of a cycle the millisecond count is stored so the DRAW figure at the end
        ' covers the calls from state 1 past state 7, e.g. 5000 at state 1 and 5042 at the end
        ' gives DRAW=42.
        If (UpdateAllViewsState = 1) Then
            UpdateElapsedTimer = ElapsedTimer.ElapsedMilliseconds
        Else
            'get around VS expanded foldings issue
        End If

        ' QuickLogFetchState is tested as a Boolean here, so the -1 set by DoTheQuickView counts
        ' as running. Only the view being logged stays shown and it is refreshed with both flags
        ' on every call; the counter is forced to 99 so the rotation below is skipped and the
        ' summary block runs each time.
        If (QuickLogFetchState) Then
            If (QuickLogWhichLog = "QUICKVIEW1") Then
                UserTreeView2.Hide()
                cmdButtonQuickView2.Hide()
                If (UserTreeView1.Visible) Then
                    For Each t As TreeNode In UserTreeView1.Nodes
                        UpdateThisTreenode(t, 1, 1)
                    Next
                End If
            End If
            If (QuickLogWhichLog = "QUICKVIEW2") Then
                UserTreeView1.Hide()
                cmdButtonQuickView1.Hide()
                If (UserTreeView2.Visible) Then
                    For Each t As TreeNode In UserTreeView2.Nodes
                        UpdateThisTreenode(t, 1, 1)
                    Next
                End If
            End If
            UpdateAllViewsState = 99
        Else
            ' Outside a quick log both user views and their buttons are shown again.
            UserTreeView1.Show()
            cmdButtonQuickView1.Show()
            UserTreeView2.Show()
            cmdButtonQuickView2.Show()
        End If

        ' Cases 1 to 5 pass flags 0, so only nodes currently on screen are refreshed; the two user
        ' views pass 1 and 1, so every node is refreshed and leading '>' characters are stripped.
        ' A hidden view is skipped but still uses up its turn.
        If UpdateAllViewsState > 0 And UpdateAllViewsState < 8 Then
            Select Case UpdateAllViewsState
                Case 1
                    'DIAGNOSTICS
                    If (TreeViewMainDiags.Visible) Then
                        For Each t As TreeNode In TreeViewMainDiags.Nodes
                            UpdateThisTreenode(t, 0, 0)
                        Next
                    End If
                Case 2
                    'active ADJUSTMENT MENU
                    If (TreeViewMainAdj.Visible) Then
                        For Each t As TreeNode In TreeViewMainAdj.Nodes
                            UpdateThisTreenode(t, 0, 0)
                        Next
                    End If
                Case 3
                    'DEBUG
                    If (TreeViewMainDebug.Visible) Then
                        For Each t As TreeNode In TreeViewMainDebug.Nodes
                            UpdateThisTreenode(t, 0, 0)
                        Next
                    End If
                Case 4
                    'active SETUPS
                    If (TreeViewMainSetups.Visible) Then
                        For Each t As TreeNode In TreeViewMainSetups.Nodes
                            UpdateThisTreenode(t, 0, 0)
                        Next
                    End If
                Case 5
                    'active CALs
                    If (TreeViewMainCals.Visible) Then
                        For Each t As TreeNode In TreeViewMainCals.Nodes
                            UpdateThisTreenode(t, 0, 0)
                        Next
                    End If
                Case 6
                    'userview1
                    If (UserTreeView1.Visible) Then
                        For Each t As TreeNode In UserTreeView1.Nodes
                            UpdateThisTreenode(t, 1, 1)
                        Next
                    End If
                Case 7
                    'userview2
                    If (UserTreeView2.Visible) Then
                        For Each t As TreeNode In UserTreeView2.Nodes
                            UpdateThisTreenode(t, 1, 1)
                        Next
                    End If
            End Select
        End If

        UpdateAllViewsState += 1
        If (UpdateAllViewsState > 7) Then

            ' Only a positive QuickLogFetchState prints the quick log figure; -1 still takes the
            ' timing branch.
            If (QuickLogFetchState > 0) Then
                UpdatedTimerPrintout = "(QUICKLOG=" + QuickLogTimeToFetch.ToString + ")"
            Else
                ' Turns the start stamp taken at state 1 into a duration.
                UpdateElapsedTimer = ElapsedTimer.ElapsedMilliseconds - UpdateElapsedTimer
                UpdatedTimerPrintout = "FETCH=" + FetchElapsedTimer.ToString + ","
                ' Trailing spaces keep the later fields at a steady position: FETCH=7 gets three
                ' spaces after the comma, FETCH=250 one and FETCH=1200 none.
                If (FetchElapsedTimer < 10) Then
                    UpdatedTimerPrintout = UpdatedTimerPrintout + " "
                End If
                If (FetchElapsedTimer < 100) Then
                    UpdatedTimerPrintout = UpdatedTimerPrintout + " "
                End If
                If (FetchElapsedTimer < 1000) Then
                    UpdatedTimerPrintout = UpdatedTimerPrintout + " "
                End If
                UpdatedTimerPrintout = UpdatedTimerPrintout + " DRAW=" + UpdateElapsedTimer.ToString
                If (UpdateElapsedTimer < 10) Then
                    UpdatedTimerPrintout = UpdatedTimerPrintout + " "
                End If
                If (UpdateElapsedTimer < 100) Then
                    UpdatedTimerPrintout = UpdatedTimerPrintout + " "
                End If
                ' The MSG field is left out whenever FetchMissingMessage is 65535 or more.
                If (FetchMissingMessage < 65535) Then
                    UpdatedTimerPrintout = UpdatedTimerPrintout + " MSG=" + FetchMissingMessage.ToString
                End If

            End If
            FrmDebug.lblFetchStatus.Text = UpdatedTimerPrintout   '(compressed)
        End If

    End Sub

    ''' <summary>
    ''' Recursive refresh of one node and its children. AlwaysFlag refreshes a node even when it is
    ''' scrolled or collapsed out of sight, and USERflag strips leading '&gt;' marks, so
    ''' "&gt;&gt;SPEED" is shown as "SPEED".
    ''' </summary>
    Private Sub UpdateThisTreenode(t As TreeNode, AlwaysFlag As Boolean, USERflag As Boolean)

        Dim treenum As Integer
        Dim treestring As String


        ' Heading nodes return before the loop at the end, so their children are not visited
        ' either.
        If (t.Tag Is "HEADING" Or t.Tag Is "HEADINGEXPANDED") Then
            Return
        End If

        If (t.IsVisible Or AlwaysFlag) Then
            ' Any node that is not a heading must carry a menu number in Tag that CInt can
            ' convert; numbers outside 1 to MaximumMenus are ignored.
            treenum = CInt(t.Tag)
            If (treenum > 0 And treenum <= MaximumMenus) Then  'UPPED 09/12/22
                treestring = UpdateThisMenuValue(treenum, 0)
                ' An empty menu value leaves the current text in place.
                If treestring <> "" Then
                    If (USERflag) Then
                        While treestring.StartsWith(">")
                            treestring = treestring.Substring(1)
                        End While
                    End If
                    ' Text is only assigned when it differs, because setting it makes the tree
                    ' redraw that node.
                    If (t.Text <> treestring) Then  'avoid the real time consuming part
                        t.Text = treestring
                    End If
                End If
            End If
        End If
        ' Children are walked even when this node itself was not refreshed because it was not
        ' visible.
        For Each tl As TreeNode In t.Nodes
            UpdateThisTreenode(tl, AlwaysFlag, USERflag)
        Next

    End Sub

    ''' <summary>
    ''' Saves curve data to a .CRV file chosen by the user; nothing happens while GetCurveViewFlag
    ''' is set. The file body comes from GetCurveSaveFile, and the final path is stored as the
    ''' recent curve file.
    ''' </summary>
    Private Sub DoSaveTheGETCURVE()
        '1st pick a file

        Dim GETCURVEfileVariable As StreamWriter
        'temp values
        Dim A As Integer

        If (GetCurveViewFlag) Then
            Return
        End If

        FrmFileOpen.DefaultFile = GETCURVEfilepath

        FrmFileOpen.FileType = "GETCURVESAVE"
        ' SilenceSuspended is held at 1 only while the modal dialog is open and cleared straight
        ' after; the other file routines do the same.
        SilenceSuspended = 1
        lblHelp.Text = "SAVE GETCURVE FILE ..."
        FrmFileOpen.ShowDialog()
        SilenceSuspended = 0
        ' A cancelled dialog clears GETCURVEfilename so no stale name stays behind.
        If (Not (FrmFileOpen.FileWasSelected)) Then
            GETCURVEfilename = ""
            Exit Sub
        End If
        GETCURVEfilename = FrmFileOpen.NewFile

        ' Everything from the first "." of the file name onward is dropped, then the optional
        ' sequence number and .CRV are added, e.g. CURVE with sequence 42 gives CURVE.0042.CRV.
        A = GETCURVEfilename.IndexOf(".", GETCURVEfilename.LastIndexOf("\") + 1)
        If A > 0 Then
            GETCURVEfilename = GETCURVEfilename.Remove(A)
        End If
        ' CheckState on the dialog turns on numbering. The counter wraps from 9999 back to 1 so it
        ' always fits four digits: after .9999 the next name gets .0001.
        If (FrmFileOpen.CheckState) Then
            GETCURVEfilename = GETCURVEfilename + "." + FileSequenceNumber.ToString("0000")
            FileSequenceNumber += 1
            If (FileSequenceNumber > 9999) Then
                FileSequenceNumber = 1
            End If
        End If
        GETCURVEfilename = GETCURVEfilename + ".CRV"

        Try
            ' Append is False, so an existing file of that name is overwritten.
            GETCURVEfileVariable = My.Computer.FileSystem.OpenTextFileWriter(GETCURVEfilename, False, System.Text.Encoding.ASCII)
        Catch
            ' Each failure path sets popup text and clears RefetchMenusFlag together, then exits
            ' without writing.
            FrmMessagePopupText = "GETCURVE FILE FAILURE!" + vbCrLf + GETCURVEfilename
            RefetchMenusFlag = 0
            Exit Sub
        End Try

        GetCurveSaveFile(GETCURVEfileVariable)

        GETCURVEfileVariable.Close()
        ' SaveSetting stores the path in the per-user registry area used by Visual Basic program
        ' settings, under the Recent0 key.
        SaveSetting("EZPGT2024", "FilesGETCURVE", "Recent0", GETCURVEfilename)

        DebugList.Items.Add("GETCURVE CREATED " + GETCURVEfilename)

    End Sub

    ''' <summary>
    ''' Writes either a clone file (SAVEwithcontrol) or a snapshot file, with QSAVEtriggered giving
    ''' a quick save that skips the dialog. Saving needs a known MachineCode and EZCOMMSstate of at
    ''' least 210.
    ''' </summary>
    Private Sub DoTheSAVE()

        'Here we save the current screen to file.
        'This could be a full save (with CONTROL KEY, with clone data, serial nums and which options enabled) or a snapshot (shift-control with a few serial nums etc)

        Dim SAVEfileVariable As StreamWriter
        'temp values
        Dim A, b, c As Integer
        Dim TEMPstring1, TEMPstring2 As String
        Dim STARTrow As Integer

        'FirstSave:
        If (MachineCode = "" Or EZCOMMSstate < 210) Then
            FrmMessagePopupText = "SAVE NOT AVAILABLE TILL FULLY CONNECTED!"
            RefetchMenusFlag = 0
            Exit Sub
        End If

        'QuickSave:
        If (DataFilePath.Contains("\")) Then
            ' A DataFilePath holding a backslash is used as a full folder; otherwise it names a
            ' folder under the program's start folder, so "X" becomes the start folder plus
            ' \DATA_X.
            TEMPstring1 = DataFilePath
        Else
            TEMPstring1 = Application.StartupPath + "\DATA_" + DataFilePath
        End If
        ' The default snapshot name is QSAVE followed by the machine code, with no extension yet.
        SAVEfilename = TEMPstring1 + "\QSAVE" + MachineCode

        ' A missing data folder is created; if it still does not exist afterwards the save stops
        ' with a popup.
        If (Not Directory.Exists(TEMPstring1)) Then
            'data directory does not exist so make it
            Dim di As DirectoryInfo = Directory.CreateDirectory(TEMPstring1)
            If (Not di.Exists) Then
                FrmMessagePopupText = "SAVE DIRECTORY FAILURE!" + vbCrLf + TEMPstring1
                RefetchMenusFlag = 0
                Exit Sub
            End If
        End If

        'FileSelection:
        If (SAVEwithcontrol) Then
            FrmFileOpen.DefaultFile = TEMPstring1 + "\PGTCLONE.TXT"
            FrmFileOpen.FileType = "CLONESAVE"
            SilenceSuspended = 1
            lblHelp.Text = "CLONE SAVE ..."
        Else
            FrmFileOpen.DefaultFile = SAVEfilename
            FrmFileOpen.FileType = "SAVE"
            SilenceSuspended = 1
            lblHelp.Text = "SAVE TO FILE ..."
        End If

        ' A quick save goes straight on with the default name, so that name is not cut at a dot
        ' and the counter is always added below.
        If (QSAVEtriggered) Then
            SilenceSuspended = 0
        Else
            FrmFileOpen.ShowDialog()
            SilenceSuspended = 0
            If (Not (FrmFileOpen.FileWasSelected)) Then
                Exit Sub
            End If

            SAVEfilename = FrmFileOpen.NewFile

            ' Everything from the first "." of the file name onward is dropped before the suffix
            ' is added. A dot at index 0 is kept.
            c = SAVEfilename.IndexOf(".", SAVEfilename.LastIndexOf("\") + 1)
            If c > 0 Then
                SAVEfilename = SAVEfilename.Remove(c)
            End If
        End If

        ' For a quick save with MachineCode "M1" and counter 12 this gives
        ' ...\QSAVEM1.0012.EZPGT.TXT; the counter then moves to 13.
        If (FrmFileOpen.CheckState) Or (QSAVEtriggered) Then
            SAVEfilename = SAVEfilename + "." + FileSequenceNumber.ToString("0000")
            FileSequenceNumber += 1
            If (FileSequenceNumber > 9999) Then
                FileSequenceNumber = 1
            End If
        End If
        ' Clone files end in .TXT and snapshots in .EZPGT.TXT, both after any sequence number.
        If (SAVEwithcontrol) Then
            SAVEfilename = SAVEfilename + ".TXT"
        Else
            SAVEfilename = SAVEfilename + ".EZPGT.TXT"
        End If

        Try
            SAVEfileVariable = My.Computer.FileSystem.OpenTextFileWriter(SAVEfilename, False, System.Text.Encoding.ASCII)
        Catch
            FrmMessagePopupText = "SAVE FILE FAILURE!" + vbCrLf + SAVEfilename
            RefetchMenusFlag = 0
            Exit Sub
        End Try


        If (SAVEwithcontrol) Then
            lblHelp.Text = "CLONE SAVE TO " + SAVEfilename
        ElseIf (QSAVEtriggered) Then
            lblHelp.Text = "QSAVE TO FILE " + SAVEfilename
        Else
            lblHelp.Text = "SAVE TO FILE " + SAVEfilename
        End If

        ' Both kinds of file begin with the two machine code parts. A clone file then holds
        ' setups, adjustments and clone data followed by a creation time stamp and nothing else.
        SAVEfileVariable.WriteLine("PGT=" + MachineCodeMpart)
        SAVEfileVariable.WriteLine("PGT=" + MachineCodeVpart)
        If (SAVEwithcontrol) Then
            SAVEfileVariable.WriteLine("")
            DoTheSaveCloneSetups(SAVEfileVariable)
            DoTheSaveCloneAdjustments(SAVEfileVariable)
            DoTheSaveCloneData(SAVEfileVariable)
            SAVEfileVariable.WriteLine("EZPGTCREATED (" + Now().ToString + ")")
        Else
            ' A snapshot notes a finished clone fetch (state 100), the program name and version,
            ' and whether it came from a quick save.
            If (CloneFetchState = 100) Then
                SAVEfileVariable.WriteLine("CLONEOK=YES")
            End If
            SAVEfileVariable.WriteLine(ApplicationName + "=" + ApplicationVersion)
            If (QSAVEtriggered) Then
                SAVEfileVariable.WriteLine("SNAPSHOT=EZPGT(QSAVE)")
            Else
                SAVEfileVariable.WriteLine("SNAPSHOT=EZPGT")
            End If

            'AS PER UPDATELCDDISPLAY
            'standard menu items first
            For A = 0 To MENUSECTIONSCOUNT
                ' A section is written only when its start index is above 0 and its end is not
                ' negative. In offline mode the live DIAGNOSTICS and DEBUG sections are replaced
                ' by a marker line. Values are fetched with 101 as the second argument, where the
                ' tree refresh passes 0.
                If (MenuSectionStart(A) > 0 And MenuSectionEnd(A) >= 0) Then
                    SAVEfileVariable.WriteLine("")
                    SAVEfileVariable.WriteLine("[" + MenuSections(A) + "]")
                    If (OFFLINEmode > 0) And (MenuSections(A) = "DIAGNOSTICS" Or MenuSections(A) = "DEBUG") Then
                        SAVEfileVariable.WriteLine("<<<<OFFLINE>>>>")
                    Else
                        For b = MenuSectionStart(A) To MenuSectionEnd(A)
                            TEMPstring1 = UpdateThisMenuValue(b, 101)
                            If (TEMPstring1.Contains("LOG ERASE RENTAL") Or TEMPstring1.Contains("LOG ERASE WORKTIME")) Then
                                ' will drop these from any save rather than have them executed when a save file is accidentally executed!
                            Else
                                ' Empty values are skipped. Values holding MSG# are still written,
                                ' but also logged to DebugList so they can be spotted.
                                If (TEMPstring1 <> "") Then
                                    If (TEMPstring1.Contains("MSG#")) Then
                                        '2021/10 error in save!
                                        'things start failing to get menu 706!
                                        'here because gettext stringtablefor msg does a FetchSingleMessage
                                        'and getmessage ia hardcoded for N+11 and of course state is no longer 11!
                                        'conversion to state protection would fmake this the self-protecting s sequence method
                                        'when state was protected
                                        DebugList.Items.Add("SAVE FAILED TO GET MENU#" + b.ToString + "(" + TEMPstring1 + ")")
                                    End If
                                    SAVEfileVariable.WriteLine(TEMPstring1)
                                End If
                            End If
                        Next
                    End If
                End If
            Next

            SAVEfileVariable.WriteLine("")

            'help message
            SAVEfileVariable.WriteLine("[HELP]")
            If (OFFLINEmode > 0) Then
                SAVEfileVariable.WriteLine("<<<<OFFLINE>>>>")
            Else
                If (MachineHelpMessage <> "") Then
                    TEMPstring1 = MachineHelpMessage
                    ' The flash code is capped at 255 so it splits into two hex digits;
                    ' MachineFlashCode itself is changed by the cap. For 43 the prefix is built
                    ' from HexDigit(2) and HexDigit(11).
                    If (MachineFlashCode > 0) Then
                        If (MachineFlashCode > 255) Then
                            MachineFlashCode = 255
                        End If
                        TEMPstring1 = "(" + HexDigit(MachineFlashCode \ 16) + "/" + HexDigit(MachineFlashCode Mod 16) + ") " + TEMPstring1
                    End If
                    SAVEfileVariable.WriteLine(TEMPstring1)
                Else
                    SAVEfileVariable.WriteLine("NO CURRENT HELP!")
                End If
                ' The help log is a ring of HELPLOGactualsize cells in AddrValue starting at
                ' HELPLOGstartaddr, where 0 marks an unwritten cell. It is printed only once it
                ' has been fetched.
                If HELPLOGstartaddr = 0 Or HELPLOGactualsize = 0 Or Not HelpLogFetched Then
                    SAVEfileVariable.WriteLine("NO LOGGED HELP")
                Else
                    ' The scan runs down from the last cell and stops at the highest zero cell, or
                    ' at the first cell if none is found. With start 100, size 4 and values
                    ' 5,7,0,0 it stops at 103.
                    STARTrow = HELPLOGstartaddr + HELPLOGactualsize - 1
                    While STARTrow > HELPLOGstartaddr
                        A = AddrValue(STARTrow)
                        If A = 0 Then
                            'unwritten
                            Exit While
                        End If
                        STARTrow -= 1
                    End While

                    ' No zero cell was found down to the start address, so the forward walk below
                    ' begins at the first cell.
                    If AddrValue(STARTrow) <> 0 Then
                        'we wrapped around
                        STARTrow = HELPLOGstartaddr - 1
                    End If

                    ' b numbers the written entries and caps them at the ring size, and c stays 1
                    ' only if the first cell read is zero. Tracing 5,7,0,0: 104 wraps to 100, 5
                    ' and 7 are written as 1 and 2, and 102 ends the loop. With 5,7,9,3 all four
                    ' are written and b reaching 5 ends the loop.
                    b = 1
                    c = 1
                    While 1
                        STARTrow += 1
                        If STARTrow = HELPLOGstartaddr + HELPLOGactualsize Then
                            'passed last cell
                            STARTrow = HELPLOGstartaddr
                        End If
                        A = AddrValue(STARTrow)
                        If A = 0 Or b > HELPLOGactualsize Then
                            'restart saves first message at sequence 0
                            ' that will have menu =0 so either 1st or 2nd
                            Exit While
                        End If
                        c = 0
                        ' The message is looked up by the cell value added to a fixed base.
                        TEMPstring1 = GetAMessage(33024 + A)

                        If (TEMPstring1.StartsWith("MSG#")) Then
                            '2021/10 error in save!
                            'things start failing to get menu 706!
                            'here because gettext stringtablefor msg does a FetchSingleMessage
                            'and getmessage ia hardcoded for N+11 and of course state is no longer 11!
                            'conversion to state protection would fmake this the self-protecting s sequence method
                            'when state was protected
                            DebugList.Items.Add("SAVE FAILED TO GET HELPMSG#" + A.ToString + "(" + TEMPstring1 + ")")
                        End If
                        SAVEfileVariable.WriteLine(b.ToString + ":" + TEMPstring1)
                        b += 1
                    End While
                    ' Nothing was written, so the section gets EMPTY instead.
                    If (c > 0) Then
                        'its the empty message
                        SAVEfileVariable.WriteLine("EMPTY")
                    End If
                End If
            End If


            ' Adjustable addresses are written first and the rest after the first end marker;
            ' clone data goes in only when the clone fetch finished, before the final end marker.
            DoTheSaveEZcalProData(1, SAVEfileVariable)

            SAVEfileVariable.WriteLine("[EZcalProEND]")


            DoTheSaveEZcalProData(2, SAVEfileVariable)

            If (CloneFetchState = 100) Then
                DoTheSaveCloneData(SAVEfileVariable)
            End If

            SAVEfileVariable.WriteLine("[EZcalProEND]")
        End If



        ' Save special triggers removed to commslogic.vb - run on every commscycle

        SAVEfileVariable.Close()

        EZcalComms.DEBUGWRITETOFILE("SAVEENDS!", "")

        SaveSetting("EZPGT2024", "FilesSAVELOAD", "Recent0", SAVEfilename)

        ' TEMPstring2 is whatever of SAVEfilename comes before its last TEMPstring1.Length
        ' characters, and the popup shows the two on separate lines.
        TEMPstring1 = FrmFileOpen.SplitFilename(SAVEfilename)
        TEMPstring2 = SAVEfilename.Remove(SAVEfilename.Length - TEMPstring1.Length)

        DebugList.Items.Add("SAVED " + TEMPstring1)
        lblHelp.Text = "SAVED TO " + TEMPstring1

        If (QSAVEtriggered) Then
            'temporary show filename: 
            FrmMessagePopupText = "QSAVE SUCCESSFUL" + vbCrLf + TEMPstring1 + vbCrLf + TEMPstring2
            RefetchMenusFlag = 0
        Else
            FrmMessagePopupText = "SAVE SUCCESSFUL" + vbCrLf + TEMPstring1 + vbCrLf + TEMPstring2
            RefetchMenusFlag = 0
        End If

        'finally clear any pending save triggers
        SAVEpending = 0
        ' Every early exit above returns before this point, so the save triggers stay set after a
        ' failed or cancelled save.
        SAVEwithcontrol = 0
        QSAVEtriggered = 0

    End Sub


    ''' <summary>
    ''' Phase 1 writes model and customer numbers that are in range and then adjustable address
    ''' values; phase 2 writes the non-adjustable ones. Any other phase only writes a blank line.
    ''' </summary>
    Public Sub DoTheSaveEZcalProData(phase As Integer, filewrite As StreamWriter)

        Dim A As Integer

        filewrite.WriteLine("")
        If (phase = 1) Then
            filewrite.WriteLine("[EZcalProDATA]")
            If (AddrModel >= 0 And AddrModel < MaxAddresses) Then
                filewrite.WriteLine("MODEL=" + AddrModel.ToString)
            End If
            If (AddrCustomer >= 0 And AddrCustomer < MaxAddresses) Then
                filewrite.WriteLine("CUST=" + AddrCustomer.ToString)
            End If
            A = 0
        ElseIf (phase = 2) Then
            filewrite.WriteLine("[EZcalProMOREDATA]")
            A = 1000
        Else
            Exit Sub
        End If

        ' The jumps walk 0 to 99, 2000 to 2099, 3000 to 3099 and 3500 to 3599. Phase 1 starts at 0
        ' and so never reaches 1000 to 1099; phase 2 starts at 1000, wraps from 1100 to 0 and then
        ' follows the same ranges.
        While A < 3600
            If (A = 1100) Then
                A = 0
            End If
            If (A = 100) Then
                A = 2000
            End If
            If (A = 2100) Then
                A = 3000
            End If
            If (A = 3100) Then
                A = 3500
            End If
            ' A negative value means no value, and that address is left out of both phases.
            If Not (AddrValue(A) < 0) Then    '08/2020 replace obsolete MAXNUM with < 0
                'this item has a value
                Dim TEMPstring As String

                TEMPstring = A.ToString
                ' Addresses are right aligned to four characters: 5 becomes "   5", 42 becomes "
                ' 42" and 2000 stays "2000".
                If (A < 10) Then
                    TEMPstring = " " + TEMPstring
                End If
                If (A < 100) Then
                    TEMPstring = " " + TEMPstring
                End If
                If (A < 1000) Then
                    TEMPstring = " " + TEMPstring
                End If

                If (phase = 1) Then
                    If (AddrIsAdjustable(A)) Then
                        filewrite.WriteLine(TEMPstring + "=" + AddrValue(A).ToString)
                    End If
                ElseIf (phase = 2) Then
                    If (Not AddrIsAdjustable(A)) Then
                        filewrite.WriteLine(TEMPstring + "=" + AddrValue(A).ToString)
                    End If
                End If
            End If
            A += 1
        End While

    End Sub


    ''' <summary>
    ''' Prepares a quick log of one user view: collects its addresses, puts them on the clipboard,
    ''' asks for a speed, opens a .EZPGT.CSV file with headings and sets the fetch state that starts
    ''' logging. Any name other than the two user views clears QuickLogWhichLog and exits.
    ''' </summary>
    Private Sub DoTheQuickView(usertreename As String)

        Dim FILEstring As String
        '2022/02/11 getting duplicate address in quicklog message where is warning of too much data for QL
        Dim QLtreeview As TreeView
        Dim TEMPstring As String
        Dim A As Integer

        '1st pick a file

        If (MachineCode = "" Or EZCOMMSstate < 210) Then
            FrmMessagePopupText = "QUICKLOG NOT AVAILABLE TILL FULLY CONNECTED!"
            RefetchMenusFlag = 0
            Exit Sub
        End If

        If (DataFilePath.Contains("\")) Then
            FILEstring = DataFilePath
        Else
            FILEstring = Application.StartupPath + "\DATA_" + DataFilePath
        End If
        ' The default log name is QLOG_ followed by the machine code, in the same data folder rule
        ' as the snapshot save.
        QUICKLOGfilename = FILEstring + "\QLOG_" + MachineCode

        If (Not Directory.Exists(FILEstring)) Then
            'data directory does not exist so make it
            Dim di As DirectoryInfo = Directory.CreateDirectory(FILEstring)
            If (Not di.Exists) Then
                FrmMessagePopupText = "QUICKLOG DIRECTORY FAILURE!" + vbCrLf + FILEstring
                RefetchMenusFlag = 0
                Exit Sub
            End If
        End If

        '2022/02/11
        'Original code always singled out QUICKVIEW1
        'Above code changed QUICKLOGfilednames to say which on
        'But below addressing was already messed up with the peculiar Getmultipleaddresses(treeview) method
        'Removed that messing - always pass the actual treeview you want to QL
        'its also conveniently", the same as usertreename

        If (usertreename = "QUICKVIEW1") Then
            QLtreeview = UserTreeView1
            QuickLogWhichLog = "QUICKVIEW1"
        ElseIf (usertreename = "QUICKVIEW2") Then
            QLtreeview = UserTreeView2
            QuickLogWhichLog = "QUICKVIEW2"
        Else
            QuickLogWhichLog = ""
            Exit Sub
        End If

        ' BuildQuickLogData fills FetchManyAddrs, the item and address counts, the index string
        ' and the bad address list from the chosen view.
        BuildQuickLogData(QLtreeview)

        TEMPstring = "QUICKLOG ADDRESSES: "
        For A = 1 To 100   '07/2020 oops - was 2 to 100
            ' Only non-negative entries from slots 1 to 100 go into the list line.
            If Not (FetchManyAddrs(A) < 0) Then    '08/2020 replace obsolete MAXNUM with < 0
                If (A > 1) Then
                    TEMPstring = TEMPstring + ","
                End If

                TEMPstring = TEMPstring + FetchManyAddrs(A).ToString
            End If
        Next

        MyMarshalToForm("AddItemToListBox", TEMPstring)

        ' With no items the clipboard is emptied rather than left with older content, and the log
        ' is not started.
        If (FetchManyItemCount = 0) Then
            Clipboard.Clear()
            FrmMessagePopupText = "NO ITEMS IN " + usertreename + ""
            RefetchMenusFlag = 0
            Exit Sub
        End If

        ' The shared index string is changed in place, so after this it carries the machine code
        ' in front.
        FetchManyIndexString = MachineCode + "=" + FetchManyIndexString

        Clipboard.SetText(FetchManyIndexString)

        TEMPstring = usertreename + " OF " + FetchManyItemCount.ToString + " ITEMS (ADDRCOUNT=" + FetchManyAddressCount.ToString + ")"
        TEMPstring = TEMPstring + vbCrLf + vbCrLf + FetchManyIndexString
        ' More than 30 addresses or any address that cannot be logged only adds a warning; the
        ' user can still go on.
        If (FetchManyAddressCount > 30) Then
            TEMPstring = TEMPstring + vbCrLf + "WARNING: TOO MUCH DATA FOR EZCAL QUICKLOG!"
        End If
        If (FetchManyBadAddresses <> "") Then
            TEMPstring = TEMPstring + vbCrLf + "WARNING: SOME DATA CANNOT BE LOGGED: " + FetchManyBadAddresses
        End If
        SilenceSuspended = 1
        FrmQuickLog.Message = TEMPstring
        ' The dialog is placed relative to the form's centre, e.g. a form at X 100 and 800 wide
        ' puts it at X 350.
        FrmQuickLog.X = CInt(Me.Location.X + Me.Width / 2) - 150
        FrmQuickLog.Y = CInt(Me.Location.Y + Me.Height / 2) - 400
        FrmQuickLog.ShowDialog()
        SilenceSuspended = 0
        ' An empty ButtonChoice means the speed dialog was dismissed, so nothing is opened.
        If (FrmQuickLog.ButtonChoice = "") Then
            Exit Sub
        End If

        ' Support is checked only after the user has chosen a speed, before any file is picked.
        If Not (QuickLogIsSupported) Then
            FrmMessagePopupText = "EZPGT QUICKLOG NOT SUPPORTED ON THIS CONTROLLER!"
            RefetchMenusFlag = 0
            Exit Sub
        End If

        FrmFileOpen.DefaultFile = QUICKLOGfilename
        FrmFileOpen.FileType = "QUICKLOG"
        SilenceSuspended = 1
        lblHelp.Text = "QUICKLOG TO FILE ..."
        FrmFileOpen.ShowDialog()
        SilenceSuspended = 0
        If (Not (FrmFileOpen.FileWasSelected)) Then
            Exit Sub
        End If

        QUICKLOGfilename = FrmFileOpen.NewFile


        ' As with the other saves the name is cut at its first dot before any sequence number and
        ' the .EZPGT.CSV suffix are added.
        A = QUICKLOGfilename.IndexOf(".", QUICKLOGfilename.LastIndexOf("\") + 1)
        If A > 0 Then
            QUICKLOGfilename = QUICKLOGfilename.Remove(A)
        End If
        If (FrmFileOpen.CheckState) Then
            QUICKLOGfilename = QUICKLOGfilename + "." + FileSequenceNumber.ToString("0000")
            FileSequenceNumber += 1
            If (FileSequenceNumber > 9999) Then
                FileSequenceNumber = 1
            End If
        End If
        QUICKLOGfilename = QUICKLOGfilename + ".EZPGT.CSV"

        Try
            ' The writer goes into the shared QUICKLOGfilewrite and stays open past this method on
            ' the success path for the logging that follows.
            QUICKLOGfilewrite = My.Computer.FileSystem.OpenTextFileWriter(QUICKLOGfilename, False, System.Text.Encoding.ASCII)
        Catch
            FrmMessagePopupText = "QUICKLOG FILE FAILURE!" + vbCrLf + QUICKLOGfilename
            RefetchMenusFlag = 0
            Exit Sub
        End Try

        'cancel whatever treenode view (if any) is current when you select QUICKLOG
        cmdTreeSelection("HIDE")


        'well get going: add the headings:
        A = WriteQuickLogHeader()
        ' A nonzero result from WriteQuickLogHeader means the headings failed, and the file is
        ' closed again.
        If (A > 0) Then
            FrmMessagePopupText = "QUICKLOG FILE FAILURE! COULD NOT WRITE HEADINGS" + vbCrLf + QUICKLOGfilename
            RefetchMenusFlag = 0
            QUICKLOGfilewrite.Close()
            Exit Sub
        End If

        ' The pause between fetches is 0 for the fast choice, 100 for MEDIUM and 500 for SLOW.
        ' QuickLogFetchState is then set to -1, which UpdateAllViews treats as a log in progress.
        QuickLogDelayBetween = 0
        If (FrmQuickLog.ButtonChoice = "MEDIUM") Then
            QuickLogDelayBetween = 100
        End If
        If (FrmQuickLog.ButtonChoice = "SLOW") Then
            QuickLogDelayBetween = 500
        End If

        'good to go
        QuickLogFetchState = -1
        'trigger will be sent by supervisoryloop  THIS IS AN IMMEDIATE TRIGGER 2022

        FrmMessagePopupText = "QUICKLOG RUNNING - OK TO STOP ..." + vbCrLf + QUICKLOGfilename
        ' The running popup is also flagged with FrmMessagePopupOK so it carries an OK button to
        ' stop.
        RefetchMenusFlag = 0
        '2022/02/10
        FrmMessagePopupOK = 1

    End Sub



    ''' <summary>
    ''' Resets silence tracking and lets communications run again.
    ''' </summary>
    Public Sub BackgroundWorkerCOMMSprepare()

        SecondsOfSilence = 3
        SilenceReported = 0
        ' Volatile.Write publishes the cleared pause flag at once to any other thread that reads
        ' PauseAllCommunications.
        Volatile.Write(PauseAllCommunications, False)

    End Sub

End Class
