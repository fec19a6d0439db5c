' AccessForm is a single entry point that the rest of the program calls with an action string and
' a text argument. It routes each action to an update of the display lines, the debug list, the
' PGFLASH list, the trees, the popup message or the comms state. Much of its output goes into
' shared fields rather than straight onto the screen: FrmMessagePopupText, RefetchMenusFlag,
' FrmMessagePopupOK, NewEZCOMMSstate and OFFLINEmode. UpdateDisplayText splits a raw display line
' into two strings for the top and bottom lines. frmMain_Load sets the window, the tree tags and
' the placeholder texts, assigns FrmMy and then hands over to Startup.
Imports System.IO
Imports GenericHid.PublicClass
Imports GenericHid.MenuData
Imports GenericHid.EZcalComms
Imports System.Windows.Forms.DataVisualization.Charting

Partial Friend Class FrmMain
    Inherits System.Windows.Forms.Form

    Private Const ButtonsPressedESC As Integer = 32

    ''' <summary>
    ''' Every action ends at AccessFormDone, which calls Application.DoEvents. The one exception is
    ''' the cancelled-dialog path in ShowPGFLASH, which leaves early with Exit Sub. An action name
    ''' that matches no Case sets a failure popup instead of being silently ignored.
    ''' </summary>
    Public Sub AccessForm(ByVal action As String, ByVal formText As String)
        ' Once shutdown has begun, no action is processed, but DoEvents still runs.
        If ShutdownTheProgram = True Then
            GoTo AccessFormDone
        End If
        Select Case action
            Case "AddItemToListBox"
                ' The prefixes "TOPLINE=" and "BOTLINE=" are 8 characters long, and Mid is
                ' 1-based, so Mid(formText, 9) returns the text after the prefix. For example,
                ' "TOPLINE=READY" gives "READY".
                If formText.StartsWith("TOPLINE=") Then
                    UpdateDisplayText(Mid(formText, 9), TopLineText1, TopLineText2)
                ElseIf formText.StartsWith("BOTLINE=") Then
                    UpdateDisplayText(Mid(formText, 9), BotLineText1, BotLineText2)
                    ' The heading is chosen again on every bottom-line update, so it follows
                    ' EZcalInDisplayMode as that flag changes.
                    If EZcalInDisplayMode = True Then
                        lblEzcalHeading.Text = "DC SIMULATION"
                    Else
                        lblEzcalHeading.Text = "EZCAL SIMULATION"
                    End If
                Else
                    ' Text that begins with a line break gets an empty entry added before it as a
                    ' visual separator.
                    If formText.StartsWith(vbCrLf) Then
                        DebugList.Items.Add("")
                    End If
                    DebugList.Items.Add(formText)
                    If formText.StartsWith("MODELDUMP FINISHED") Then
                        DebugList.Items.Add("")
                    End If
                    ScrollToBottomOfListBox()
                End If
            Case "AddItemToSameListBox"
                ' Overwrites the last entry instead of adding a new one. DebugList must already
                ' contain an item, because on an empty list the index is -1 and the assignment
                ' throws.
                DebugList.Items(DebugList.Items.Count - 1) = formText
            Case "AddItemToPGFLASH"
                Dim STR As String
                Dim J As Integer

                PGFLASHlist.Items.Add(formText)
                DebugList.Items.Add("PGFLASH: " & formText)
                ScrollToBottomOfListBox()

                ' Any state outside the range 1 to 99 relabels the dialog's cancel button as
                ' CLOSE.
                If PGFLASHstate < 1 Or PGFLASHstate > 99 Then
                    FrmPGFLASH.cmdCancel.Text = "CLOSE"
                End If

                ' The flag is reset here, so each mismatch report adds its two comparison rows
                ' only once.
                If PGFLASHdisplaymismatch = True Then
                    PGFLASHdisplaymismatch = False

                    ' Both labels are 11 characters wide, so the FILE and CONTROLLER byte columns
                    ' line up. For bytes 05 and A3 with byteserrorposition = 1, this row becomes
                    ' "FILE:       05 *A3*", with the differing byte marked by asterisks.
                    STR = "FILE:      "
                    J = 0
                    Do While J < controllercount
                        STR = STR & " "
                        If J = byteserrorposition Then STR = STR & "*"
                        ' Hex drops leading zeros, so values below 16 get a "0" prefix to keep
                        ' every byte two characters wide.
                        If linebytes(J) < 16 Then
                            STR = STR & "0" & Hex(linebytes(J))
                        Else
                            STR = STR & Hex(linebytes(J))
                        End If
                        If J = byteserrorposition Then STR = STR & "*"
                        J = J + 1
                    Loop
                    PGFLASHlist.Items.Add(STR)

                    ' Same layout as the FILE row, built from controllerbytes, so each byte sits
                    ' under its counterpart in the file row.
                    STR = "CONTROLLER:"
                    J = 0
                    Do While J < controllercount
                        STR = STR & " "
                        If J = byteserrorposition Then STR = STR & "*"
                        If controllerbytes(J) < 16 Then
                            STR = STR & "0" & Hex(controllerbytes(J))
                        Else
                            STR = STR & Hex(controllerbytes(J))
                        End If
                        If J = byteserrorposition Then STR = STR & "*"
                        J = J + 1
                    Loop
                    PGFLASHlist.Items.Add(STR)
                End If
                PGFLASHlist.Refresh()
            Case "CommsFailure"
                DebugList.Items.Add(formText)
                ScrollToBottomOfListBox()
                lblHelp.Text = "COMMS FAILURE!"
                ' The popup combines the failure text with a shutdown notice, and RefetchMenusFlag
                ' 0 goes with it.
                FrmMessagePopupText = formText & vbCrLf & "COMMS SHUTDOWN" & vbCrLf & "TRY REFETCH!"
                RefetchMenusFlag = 0
            Case "PreParseTheFile"
                Dim errorcode As Integer
                Dim errorstr As String

                ' A pre-parse checks the menu file without building the trees. On an error code
                ' above zero, offline mode keeps the file and sets OFFLINEmode to 101, while
                ' online mode deletes the file and sets the comms state to 10.
                errorcode = FetchLastMenuFromFile(PGTfullfilename)
                ' The popup OK flag is cleared first and set to 1 only when parsing reports an
                ' error.
                FrmMessagePopupOK = 0
                If errorcode > 0 Then
                    errorstr = GetMenuErrorMessage(errorcode)
                    DebugList.Items.Add("MENU PARSE ERROR: " & errorstr)
                    lblHelp.Text = "MENU PARSE ERROR: " & errorstr
                    FrmMessagePopupText = "MENU PARSE ERROR " & errorcode.ToString & ": " & errorstr & vbCrLf & PGTfullfilename
                    RefetchMenusFlag = 0
                    FrmMessagePopupOK = 1
                    SilenceSuspended = True
                    If OFFLINEmode > 0 Then
                        OFFLINEmode = 101
                    Else
                        File.Delete(PGTfullfilename)
                        NewEZCOMMSstate = 10
                    End If
                End If

            Case "ParseTheFile"
                Dim errorcode As Integer
                Dim errorstr As String

                ' The comms state is set before the file is read. The trees are cleared so that
                ' SetupFromFile fills empty trees instead of adding to old ones.
                NewEZCOMMSstate = 16
                ClearAllTrees()

                DebugList.Items.Add("READING MENUFILE " & PGTfullfilename)
                errorcode = SetupFromFile(PGTfullfilename)
                FrmMessagePopupOK = 0
                ' A popup shown because of a refetch is hidden once the new file has been read,
                ' whether or not the read succeeded.
                If FrmMessagePopupDueToRefetch Then
                    FrmMessagePopupDueToRefetch = False
                    PanelPopupMessage.Hide()
                End If

                If errorcode > 0 Then
                    SilenceSuspended = True
                    errorstr = GetMenuErrorMessage(errorcode)
                    DebugList.Items.Add("MENU PARSE ERROR: " & errorstr)
                    lblHelp.Text = "MENU PARSE ERROR: " & errorstr
                    FrmMessagePopupText = "MENU PARSE ERROR " & errorcode.ToString & ": " & errorstr & vbCrLf & PGTfullfilename
                    RefetchMenusFlag = 0
                    FrmMessagePopupOK = 1
                    SilenceSuspended = True
                    If OFFLINEmode > 0 Then
                        OFFLINEmode = 101
                    Else
                        File.Delete(PGTfullfilename)
                        NewEZCOMMSstate = 10
                    End If
                Else
                    ' On success the next comms state is 49 when online and 200 in offline mode,
                    ' and the quick view is then refreshed from the new trees.
                    NewEZCOMMSstate = 49
                    If OFFLINEmode > 0 Then NewEZCOMMSstate = 200
                    UpdateTheQuickView()
                End If
            Case "ClearAllTrees"
                ClearAllTrees()
            Case "AccessLevelFindFailure"
                FrmMessagePopupText = "COULD NOT FIND ACCESS LEVEL!"
                RefetchMenusFlag = 0
            Case "UpdateAllViews"
                UpdateAllViews()
                If OFFLINEmode > 0 Then
                    ' In offline mode a missing or differing min/max section gives one warning.
                    ' Setting the missing-warning flag and clearing the difference flag stops the
                    ' two blocks below from replacing this message.
                    If (MinMaxSectionFound = False Or MinMaxSectionIsDifferent = True) And MinMaxSectionMissingWarning = False Then
                        FrmMessagePopupText = "WARNING: MIN/MAX IS MISSING" & vbCrLf & "OFFLINE MODE WILL BE AFFECTED!"
                        RefetchMenusFlag = 0
                        MinMaxSectionMissingWarning = True
                        MinMaxSectionIsDifferent = False
                    End If
                End If
                ' The missing-section warning is given only once per session of the flag. If the
                ' difference block below also fires, its message replaces this one because it is
                ' assigned later.
                If MinMaxSectionFound = False And MinMaxSectionMissingWarning = False Then
                    MinMaxSectionMissingWarning = True
                    FrmMessagePopupText = "WARNING: MIN/MAX IS MISSING (NEEDED FOR OFFLINE MODE)" & vbCrLf & "RECOMMEND REFETCHING MENUS!"
                    RefetchMenusFlag = 1
                End If
                If MinMaxSectionIsDifferent = True Then
                    MinMaxSectionIsDifferent = False
                    FrmMessagePopupText = "WARNING: " & MinMaxSectionDifferenceCount.ToString & " MIN/MAX DIFFERENCES FOUND:" & vbCrLf & MinMaxSectionDifferenceDescription & vbCrLf & "RECOMMEND REFETCHING MENUS!"
                    RefetchMenusFlag = 1
                End If
            Case "FetchQuickViewFiles"
                FetchQuickViewFiles(DataFilePath, True)
                ' Each initial quick view is loaded once and then emptied, so later calls of this
                ' action only fetch the files.
                If InitialQuickView1 <> "" Then
                    LoadItemsIntoUserTree(UserTreeView1, InitialQuickView1)
                    InitialQuickView1 = ""
                End If
                If InitialQuickView2 <> "" Then
                    LoadItemsIntoUserTree(UserTreeView2, InitialQuickView2)
                    InitialQuickView2 = ""
                End If
            Case "ExpandAllTrees"
                ExpandTreesFromFile()

                If OFFLINEmode > 0 Then
                    OFFLINEmodeTreeSelection()
                    Panel1.Hide()
                End If
                ' The change flag is reset after the trees have been expanded from the file.
                ExpandedTreesHasChanged = False

            Case "FinishTheSAVE"
                DoTheSAVE()

            Case "DoQUICKVIEW"
                DoTheQuickView(formText)

            Case "ShowHELPLOG"
                LOGGEDHELPstate = 0
                DoPopup("HELPLOG!")

            Case "ShowLOAD"
                LOGGEDHELPstate = 0
                DoPopup("LOAD!")

            Case "ShowGETCURVE"
                DoPopup("GETCURVE!")

            ' Matching this action with an empty Case keeps it out of Case Else and its failure
            ' popup.
            Case "FinishTheGETCURVE"

            Case "SaveTheGETCURVE"
                DoSaveTheGETCURVE()

            Case "FailTheGETCURVE"
                FrmMessagePopupText = "GETCURVE FAILED (CODE=" & GETCURVEfailure.ToString & ")"
                RefetchMenusFlag = 0

            Case "ShowCHANGE"
                Dim idx As Integer
                Dim thechar As Integer

                ' ChangeThisMenuValue sets AdjustmentState, which decides below whether the value
                ' panel, the machine panel or neither is shown.
                ChangeThisMenuValue(ChangeIndex)
                If AdjustmentState = "SHOWMINMAX" Then
                    AdjustmentLblHeading.Text = "CHANGE " & AdjustmentItemName

                    AdjustmentVScrollNew.Minimum = AdjustmentValueMin
                    AdjustmentVScrollNew.Maximum = AdjustmentValueMax
                    AdjustmentVScrollNew.SmallChange = 1
                    ' LargeChange is a quarter of the range, with a floor of 1. For a range of 0
                    ' to 100 it is 100 \ 4 = 25.
                    If (AdjustmentValueMax - AdjustmentValueMin) / 4 > 1 Then
                        AdjustmentVScrollNew.LargeChange = (AdjustmentValueMax - AdjustmentValueMin) \ 4
                    Else
                        AdjustmentVScrollNew.LargeChange = 1
                    End If
                    If AdjustmentValueDecimals = 7 Then
                        AdjustmentVScrollNew.SmallChange = 16
                    End If
                    ' A WinForms scroll bar can only reach Maximum - LargeChange + 1, so Maximum
                    ' is raised by LargeChange - 1. With max 100 and LargeChange 25, Maximum
                    ' becomes 124, and 124 - 25 + 1 = 100 is reachable.
                    AdjustmentVScrollNew.Maximum = AdjustmentValueMax + AdjustmentVScrollNew.LargeChange - 1

                    AdjustmentValueNew = AdjustmentValueCurrent
                    If AdjustmentValueNew < AdjustmentValueMin Then AdjustmentValueNew = AdjustmentValueMin
                    If AdjustmentValueNew > AdjustmentValueMax Then AdjustmentValueNew = AdjustmentValueMax
                    ' The current value is clamped to the range, then inverted so that the top of
                    ' the vertical bar means the largest value. With min 0, max 100 and a value of
                    ' 30, the position is 70.
                    idx = AdjustmentValueMax - AdjustmentValueNew + AdjustmentValueMin
                    AdjustmentVScrollNew.Value = idx
                    ' Setting Value from code is followed by a direct call to the handler, so the
                    ' shown value is refreshed from the new position.
                    AdjustmentVScrollNew_ValueChangedActual()

                    AdjustmentFirstKeypress = True
                    ' FirstPress holds a character code to replay as the first keystroke into the
                    ' value entry. It is cleared afterwards so it is used only once.
                    If FirstPress > 0 Then
                        thechar = FirstPress
                        AdjustmentVNewThisKey(Chr(thechar))
                        FirstPress = 0
                    End If

                    AdjustmentLblDebug.Text = AdjustmentChangeDebugMessage
                    PanelNewAdjustment.Show()
                    AdjustmentVScrollNew.Select()
                End If

                If AdjustmentState = "SHOWMACHINE" Then
                    FillMachineList()
                    MachineLblDebug.Text = AdjustmentChangeDebugMessage
                    PanelNewMachine.Show()
                    MachinelstMachine.Select()
                End If

            Case "ShowPGFLASH"
                LOGGEDHELPstate = 0
                SilenceSuspended = True
                ' After a drag-and-drop, the file dialog is skipped and the flag is consumed;
                ' PGFLASHfilename is not set on this path.
                If PGFLASHdragdropflag = True Then
                    PGFLASHdragdropflag = False
                Else
                    If PGFLASHwithcontrol = True Then
                        lblHelp.Text = "SELECT PGFLASHVERIFY FILE ..."
                        FrmFileOpen.DefaultFile = ""
                        FrmFileOpen.FileType = "PGFLASHVERIFY"
                    Else
                        lblHelp.Text = "SELECT PGFLASH FILE ..."
                        FrmFileOpen.DefaultFile = ""
                        FrmFileOpen.FileType = "PGFLASH"
                    End If
                    FrmFileOpen.ShowDialog()
                    SilenceSuspended = False
                    ' Cancelling the dialog leaves the sub at once. The trees stay intact,
                    ' DoEvents is skipped and PGFLASHwithcontrol is reset.
                    If FrmFileOpen.FileWasSelected = False Then
                        PGFLASHwithcontrol = False
                        Exit Sub
                    Else
                        PGFLASHfilename = FrmFileOpen.NewFile
                    End If
                End If
                RememberTheQuickView()
                ClearAllTrees()
                Panel1.Visible = False

                ' The popup position is 250 pixels left of and above the centre of the form.
                PopupX = CInt(Location.X + (Me.Width / 2)) - 250
                PopupY = CInt(Location.Y + (Me.Height / 2)) - 250
                ' PGFLASHlist is pointed at the dialog's list before initialisation, so later
                ' AddItemToPGFLASH calls write into that dialog.
                PGFLASHlist = FrmPGFLASH.LstPGFLASH
                PGFLASHinitialize()

            Case "STUCKINBOOT"
                SilenceSuspended = True
                lblHelp.Text = "CONTROLLER IS IN BOOT! TRY PGFLASH ..."
                DebugList.Items.Add("CONTROLLER IS IN BOOT!")
                FrmMessagePopupText = "CONTROLLER IS IN BOOT!" & vbCrLf & "TRY PGFLASH TO UPDATE!"
                RefetchMenusFlag = 0
                NewEZCOMMSstate = 301

            Case "PGFLASHcolor"
                ' Empty text resets the button colour and the report flag. A non-empty text turns
                ' the button orange but logs the file name only on the first report after a reset.
                If formText = "" Then
                    cmdButtonPGFLASH.BackColor = SystemColors.Control
                    PGFLASHcolorreported = False
                Else
                    cmdButtonPGFLASH.BackColor = Color.Orange
                    If PGFLASHcolorreported = False Then
                        PGFLASHcolorreported = True
                        DebugList.Items.Add("NEW PGFLASH FILE: " & formText)
                        ScrollToBottomOfListBox()
                    End If
                End If

            Case "PGTCLONEexists"
                ' A setting of "NO" or an empty text leaves both buttons plain. The
                ' "!DATAHASCHANGED!" setting highlights Backup, and any other value highlights
                ' Restore.
                If CloneFileHighlight = "NO" Or formText = "" Then
                    FrmDebug.cmdBackup.BackColor = SystemColors.Control
                    FrmDebug.cmdRestore.BackColor = SystemColors.Control

                ElseIf CloneFileHighlight = "!DATAHASCHANGED!" Then
                    FrmDebug.cmdBackup.BackColor = Color.Orange
                    FrmDebug.cmdRestore.BackColor = SystemColors.Control
                Else
                    FrmDebug.cmdBackup.BackColor = SystemColors.Control
                    FrmDebug.cmdRestore.BackColor = Color.Orange

                End If

            Case Else
                FrmMessagePopupText = "ACCESSFORM FAILURE WITH " & action & " / " & formText
                RefetchMenusFlag = 0
        End Select
AccessFormDone:

        ' Pumps pending window messages so that changes made above are painted before control
        ' returns to the caller.
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Logs whether a device-change message reports an arrival or a completed removal, taken from
    ''' WParam. Any exception is shown and then rethrown.
    ''' </summary>
    Friend Sub OnDeviceChange(ByVal m As System.Windows.Forms.Message)
        '    *****************************************************************************
        '    * Include Debug.WriteLine calls to better monitor the messages that arrive
        '       * and to better understand the behavior of OnDeviceChange.
        '    *****************************************************************************

        Debug.WriteLine("WM_DEVICECHANGE")

        Try
            ' The WParam value identifies what is occurring.
            If (m.WParam.ToInt32 = DBT_DEVICEARRIVAL) Then
                Debug.WriteLine("A device has been attached.")
            ElseIf (m.WParam.ToInt32 = DBT_DEVICEREMOVECOMPLETE) Then
                Debug.WriteLine("A device has been removed.")
            End If

        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Empties the five main trees and both user trees. Refresh repaints each one at once instead
    ''' of waiting for the next paint cycle.
    ''' </summary>
    Public Sub ClearAllTrees()
        TreeViewMainDiags.Nodes.Clear()
        TreeViewMainDiags.Refresh()
        TreeViewMainAdj.Nodes.Clear()
        TreeViewMainAdj.Refresh()
        TreeViewMainSetups.Nodes.Clear()
        TreeViewMainSetups.Refresh()
        TreeViewMainCals.Nodes.Clear()
        TreeViewMainCals.Refresh()
        TreeViewMainDebug.Nodes.Clear()
        TreeViewMainDebug.Refresh()
        UserTreeView1.Nodes.Clear()
        UserTreeView1.Refresh()
        UserTreeView2.Nodes.Clear()
        UserTreeView2.Refresh()
    End Sub

    ''' <summary>
    ''' Characters with the high bit set appear in t1 with that bit removed and as a space in t2,
    ''' while all other characters go to both strings. Control characters become spaces. For
    ''' example, "A" followed by character 193 gives t1 = "AA" and t2 = "A ".
    ''' </summary>
    Private Sub UpdateDisplayText(r As String, ByRef t1 As String, ByRef t2 As String)
        Dim I As Integer
        Dim ch As Integer
        Dim len As Integer

        t1 = ""
        t2 = ""

        len = r.Length
        I = 1
        Do While I <= len
            ch = Asc(r(I - 1))
            If ch < 32 Then ch = 32
            If ch > 127 Then
                ch = ch - 128
                ' After the high bit is removed, codes 128 to 159 fall below 32 and are turned
                ' into spaces as well.
                If ch < 32 Then ch = 32
                t1 = t1 & Chr(ch)
                t2 = t2 & " "
            Else
                t1 = t1 & Chr(ch)
                t2 = t2 & Chr(ch)
            End If
            I = I + 1
        Loop

    End Sub

    Private Sub frmMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Me.Size = New System.Drawing.Size(WindowNormalWidth, WindowNormalHeight)
        MenuData.PGTCOMMSMODE = False
        ' GetSetting reads the saved "ComPorts" value. Comms mode is turned on only if it starts
        ' with "COM", so a missing setting leaves the mode off.
        Dim ComPorts As String = GetSetting("EZPGT2024", "Startup", "ComPorts")
        If ComPorts.StartsWith("COM") Then
            MenuData.PGTCOMMSMODE = True
        End If

        MenuData.ApplicationName = "EZPGT"
        MenuData.ApplicationVersion = "V2025.10.27"

        RunningFlag = False
        PGTDUMPDEBUGflag = False
        CommandsDebugFlag = True
        ' The stopwatch starts with the form and keeps running to time elapsed intervals.
        ElapsedTimer = Stopwatch.StartNew()
        TimeCalibrationState = 0
        TimeCalibrationValue = 0

        ' The Diagnostics tree is the one shown at start, and its button is green while the other
        ' tree buttons are grey.
        TreeViewMainDiags.Visible = True
        cmdDiagnostics.BackColor = Drawing.Color.Green
        TreeViewMainAdj.Visible = False
        cmdAdjustments.BackColor = Drawing.Color.LightGray
        TreeViewMainSetups.Visible = False
        cmdSetups.BackColor = Drawing.Color.LightGray
        TreeViewMainCals.Visible = False
        cmdCalibrations.BackColor = Drawing.Color.LightGray
        TreeViewMainDebug.Visible = False
        cmdDebug.BackColor = Drawing.Color.LightGray

        ' Each tree view carries a text tag naming its group.
        TreeViewMainDiags.Tag = "DIAGS"
        TreeViewMainAdj.Tag = "ADJ"
        TreeViewMainSetups.Tag = "SETUP"
        TreeViewMainCals.Tag = "CAL"
        TreeViewMainDebug.Tag = "DEBUG"
        UserTreeView1.Tag = "USER1"
        UserTreeView2.Tag = "USER2"

        ' The "?" values are placeholders until the first display-line updates arrive.
        ButtonsPressed = 0
        UpdateTopLine = True
        UpdateBotLine = True
        TopLineText1 = "?"
        TopLineText2 = "?"
        BotLineText1 = "?"
        BotLineText2 = "?"
        lblMachineCode.Text = "?"
        lblHelp.Text = "HELP:?"

        Try
            ' FrmMy is assigned before Startup runs. An exception from Startup is shown with the
            ' form name and then rethrown.
            FrmMy = Me
            Startup()
        Catch ex As Exception
            DisplayException(Me.Name, ex)
            Throw
        End Try

    End Sub

End Class
