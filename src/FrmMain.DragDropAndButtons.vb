Imports System.ComponentModel
Imports System.Threading
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles



Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    Private Sub MainTreeView_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles TreeViewMainDiags.DragEnter, TreeViewMainAdj.DragEnter, TreeViewMainSetups.DragEnter, TreeViewMainCals.DragEnter, TreeViewMainDebug.DragEnter
        Dim SourceTree As TreeView = sender
        Dim SourceName As String = SourceTree.Tag
        ' A drop onto the tree whose Tag equals DragDropSourceName is refused.
        If SourceName = DragDropSourceName Then        'eg diags to diags
            e.Effect = DragDropEffects.None
        ElseIf e.Data.GetDataPresent("System.Windows.Forms.TreeNode", True) Then       'else must check if treeenode
            e.Effect = DragDropEffects.Move        'not DragDropEffects.Copy as user combo boxes could upset    
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub UserTreeView_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles UserTreeView1.DragDrop, UserTreeView2.DragDrop
        If Not e.Data.GetDataPresent("System.Windows.Forms.TreeNode", True) Then Exit Sub

        'Return if the node is not allowed    'from mainTreeView
        Dim TargetTree As TreeView = sender
        Dim TargetName As String = TargetTree.Tag
        Dim DropNode As TreeNode = e.Data.GetData("System.Windows.Forms.TreeNode")
        ' Heading nodes carry text tags rather than menu numbers. They leave here, before the
        ' Int32 conversion on the next line.
        If DropNode.Tag Is "HEADING" Or DropNode.Tag Is "HEADINGEXPANDED" Then Exit Sub
        Dim menunumber As Int32 = DropNode.Tag

        'get hover index
        Dim LookAt As TreeNode = TargetTree.GetNodeAt(TargetTree.PointToClient(Cursor.Position))
        ' GetNodeAt returns Nothing below the last node, so a drop on empty space appends.
        Dim hoverindex As Int32 = -1        'default to the end
        If Not LookAt Is Nothing Then hoverindex = LookAt.Index

        'is it dragged to the same treeview
        Dim DragDropToSameFlag As Boolean = False
        If TargetName = DragDropSourceName Then DragDropToSameFlag = True

        'then add the main node and remove if from sourcce    'mind the headings
        If menunumber > 0 Then
            ' The copy is inserted before the original is removed, and hoverindex was measured
            ' with the original still in place. For example, with A,B,C, dragging A onto C gives
            ' hoverindex 2: inserting gives A,B,A,C and removing the original gives B,A,C.
            AddNodeToTree(menunumber, TargetTree, hoverindex, DragDropToSameFlag)
            If DragDropToSameFlag Then DropNode.Remove()
        End If

        'now add all children if not expanded
        If DropNode.Nodes.Count > 0 And Not DropNode.IsExpanded Then      'else dont bother
            AddSubNodesToTree(DropNode, TargetTree, hoverindex, DragDropToSameFlag)
        End If

        'maybe save the result for note next time if drag drop into Tree1 or 2 AND blank
        If TargetName = "USER1" And PGTquickview.InitialQuickView1 = "" Then
            SaveUserTree("USER1")     'update the ini file for note later
        End If

        If TargetName = "USER2" And PGTquickview.InitialQuickView2 = "" Then
            SaveUserTree("USER2")     'update the ini file for note later
        End If

    End Sub

    ''' <summary>
    ''' This walks every descendant and flattens it into top-level nodes of the target. Descent
    ''' continues through nodes with children even when their own number is not positive, so items
    ''' under sub-headings are still collected.
    ''' </summary>
    Private Sub AddSubNodesToTree(dropnode As TreeNode, targetTreeView As TreeView, hoverindex As Integer, DragDropToSameFlag As Boolean)
        Dim childmenunumber As Int32
        For Each childnode As TreeNode In dropnode.Nodes
            childmenunumber = childnode.Tag
            If childmenunumber > 0 Then
                AddNodeToTree(childmenunumber, targetTreeView, hoverindex, DragDropToSameFlag)
            End If
            If childnode.Nodes.Count > 0 Then      'then the subsequent row
                AddSubNodesToTree(childnode, targetTreeView, hoverindex, DragDropToSameFlag)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rules: a number already at the top level is skipped unless this is a reorder, and entries
    ''' with AddrStart = -1 or AddrLen = 0 are never added. menunumber must be a valid MenuItems
    ''' index.
    ''' </summary>
    Private Sub AddNodeToTree(menunumber As Int32, targettreeview As TreeView, hoverindex As Int32, DragDropToSameFlag As Boolean)

        Dim TargetName As String = targettreeview.Tag

        'no dupicates if not same
        If DragDropToSameFlag Then
        Else
            For Each existingnode As TreeNode In targettreeview.Nodes
                If CInt(existingnode.Tag) = menunumber Then Exit Sub        'if already there
            Next
        End If

        'and no heading
        If MenuData.MenuItems(menunumber).AddrStart = -1 Or MenuData.MenuItems(menunumber).AddrLen = 0 Then Exit Sub        'dont add full headings

        'add the main node, clean up any ">" menu nodes which confuse the path
        Dim itemname As String = MenuData.MenuItems(menunumber).ItemName
        Do While itemname.StartsWith(">")
            itemname = itemname.Substring(1)
        Loop
        Dim newnode As New TreeNode(itemname)
        newnode.Tag = menunumber
        newnode.EnsureVisible()
        targettreeview.SelectedNode = newnode
        If hoverindex >= 0 Then
            targettreeview.Nodes.Insert(hoverindex, newnode)
        Else
            targettreeview.Nodes.Add(newnode)
        End If

    End Sub


    Private Sub MainTreeView_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles TreeViewMainDiags.DragDrop, TreeViewMainAdj.DragDrop, TreeViewMainSetups.DragDrop, TreeViewMainCals.DragDrop, TreeViewMainDebug.DragDrop
        If Not e.Data.GetDataPresent("System.Windows.Forms.TreeNode", True) Then Exit Sub
        Dim TargetTree As TreeView = sender
        Dim TargetName As String = TargetTree.Tag
        If TargetName = DragDropSourceName Then Exit Sub        'dragdrop to itself is not really required
        Dim dropnode As TreeNode = e.Data.GetData("System.Windows.Forms.TreeNode")
        dropnode.Remove()

        'if from user list maybe save the result for next time    we dont use hoverindex here
        If DragDropSourceName = "USER1" Then
            SaveUserTree("USER1")     'update the ini file for note later
        End If
        If DragDropSourceName = "USER2" Then
            SaveUserTree("USER2")     'update the ini file for note later
        End If
    End Sub

    'populate a given usertreeview with the given settings from the main form
    Private Sub LoadItemsIntoUserTree(ByVal usertree As TreeView, initial As String)
        ' Val returns 0 for blank or non-numeric entries, and the range check drops them. It also
        ' guards the MenuItems index. For example, "12,,abc,7" adds 12 and 7, and "3x" adds 3.
        Dim itemlist() As String = initial.Split(",".ToCharArray)
        Dim toadd As Int32
        For Each item As String In itemlist
            toadd = Val(item)
            If (toadd > 0) And (toadd <= MenuData.HighestMenuNumber) Then
                ' Passing -1 appends in list order. Passing False keeps the duplicate check, so a
                ' number repeated in the string appears only once.
                AddNodeToTree(toadd, usertree, -1, False)   'coz no current drag drop
            End If
        Next

    End Sub
    Private Sub cmdTreeSelection_Click(sender As Object, e As EventArgs) Handles cmdDiagnostics.Click, cmdAdjustments.Click, cmdSetups.Click, cmdCalibrations.Click, cmdDebug.Click
        Dim ctl As Button = sender
        cmdTreeSelection(ctl.Text)
    End Sub

    ''' <summary>
    ''' Every tree is hidden and every button greyed first, then only an exact match to a button's
    ''' Text is shown. Button texts must stay "DIAGS", "ADJ.", "SETUPS", "CALS" and "DEBUG".
    ''' </summary>
    Private Sub cmdTreeSelection(controltext As String)
        TreeViewMainDiags.Visible = False
        TreeViewMainAdj.Visible = False
        TreeViewMainSetups.Visible = False
        TreeViewMainCals.Visible = False
        TreeViewMainDebug.Visible = False
        cmdDiagnostics.BackColor = Color.LightGray      'default
        cmdAdjustments.BackColor = Color.LightGray
        cmdSetups.BackColor = Color.LightGray
        cmdCalibrations.BackColor = Color.LightGray
        cmdDebug.BackColor = Color.LightGray

        ' In offline mode the Diagnostics button stays dark red even when another tree is
        ' selected. It turns bright red when Diagnostics itself is selected.
        If MenuData.OFFLINEmode > 0 Then cmdDiagnostics.BackColor = Color.DarkRed

        If controltext = "DIAGS" Then
            TreeViewMainDiags.Visible = True
            cmdDiagnostics.BackColor = Color.Green
            If MenuData.OFFLINEmode > 0 Then cmdDiagnostics.BackColor = Color.Red
        End If

        If controltext = "ADJ." Then
            TreeViewMainAdj.Visible = True
            cmdAdjustments.BackColor = Color.Green
        End If

        If controltext = "SETUPS" Then
            TreeViewMainSetups.Visible = True
            cmdSetups.BackColor = Color.Green
        End If

        If controltext = "CALS" Then
            TreeViewMainCals.Visible = True
            cmdCalibrations.BackColor = Color.Green
        End If

        If controltext = "DEBUG" Then
            TreeViewMainDebug.Visible = True
            cmdDebug.BackColor = Color.Green
        End If

    End Sub
    Private Sub OFFLINEmodeTreeSelection()
        cmdTreeSelection("ADJ.")

    End Sub

    Private Sub cmdAccessLevel_Click(sender As Object, e As EventArgs) Handles cmdAccessLevel.Click

        ' Debug access is released on every click, even when the state is too low or the code is
        ' rejected.
        MenuData.MelneVioDebugAccessLevel = 0        'releases access to debug level on entry of four digit code

        If EZcalComms.EZCOMMSstate < 200 Then       'probably should be 205
            Exit Sub
        End If

        Dim accesslevelcodeentered As Boolean = False
        ' SilenceSuspended is held True only while the modal box is open, so help lines do not
        ' overwrite the prompt.
        SilenceSuspended = True     'stifle these
        lblHelp.Text = "ACCESS LEVEL?"
        Dim code As String = InputBox("ACCESS LEVEL CODE?", "ACCESS LEVEL")
        SilenceSuspended = False

        ' The code is parsed with Val, padded back to four characters and compared with the input,
        ' so letters and spaces fail. For example, "0042" gives 42, then "0042", and passes.
        ' "12a4" gives 12, then "0012", and fails. Cancelling the box returns an empty string and
        ' shows the invalid message.
        If code.Length = 4 Then
            Dim codeint As Int32 = Val(code)
            Dim codetest As String = codeint.ToString
            Do While codetest.Length < 4
                codetest = "0" & codetest
            Loop
            If codetest = code Then accesslevelcodeentered = True
        End If
        If accesslevelcodeentered Then
            EZcalComms.ChangeAccessLevelCode = code
            EZcalComms.NewEZCOMMSstate = 60
        Else
            MenuData.FrmMessagePopupText = "INVALID CODE " & code &
                vbCrLf & "(MUST BE FOUR DIGITS)"
            ' Every popup text set in this form is paired with RefetchMenusFlag = 0. Keep the two
            ' together.
            MenuData.RefetchMenusFlag = 0
        End If

    End Sub

    Private Sub cmdButtonPGFLASH_Click(sender As Object, e As EventArgs) Handles cmdButtonPGFLASH.Click

        'First prevent Multiple Clicks
        If MenuData.PGFLASHstate > 0 Then Exit Sub          'cant do more than one datafile at a tim

        'Are we Clonefetch
        If Control.ModifierKeys = Keys.Alt Or Control.ModifierKeys = Keys.Control Then
            'screen out pgflash on controllers with different firmware
            MenuData.PGFLASHwithcontrol = True
        Else
            MenuData.PGFLASHwithcontrol = False
        End If

        ' A controller stuck in boot may flash without a machine code.
        If MenuData.MachineCode = "" And MenuData.MachineStuckInBoot = False Then        'allow machine in boot
            'The popup should disappear during PGFLASH and/or reconnect rather than bringing up a PgflashPopup
            MenuData.FrmMessagePopupText = "PGFLASH NOT AVAILABLE TILL CONNECTED!"
            MenuData.RefetchMenusFlag = 0
            MenuData.PGFLASHwithcontrol = False
        Else
            ' A busy popup worker is cancelled and this request is refused, so the user has to
            ' click again.
            If BackgroundWorkerPopup.IsBusy Then
                BackgroundWorkerPopup.CancelAsync()
                BackgroundWorkerPopup.Dispose()
                MenuData.FrmMessagePopupText = "PGFLASH NOT AVAILABLE (BUSY?!)"
                MenuData.RefetchMenusFlag = 0
                MenuData.PGFLASHwithcontrol = False
            Else
                'Proceed with the dialog to load from file
                lblHelp.Text = "PGFLASH ..."
                ' The trees are saved before flashing starts.
                SaveAllExpandedTrees()
                MyMarshalToForm("ShowPGFLASH", "")
            End If

        End If

    End Sub
    Private Sub cmdButtonSave_Click(sender As Object, e As EventArgs) Handles cmdButtonSave.Click       'kicks off the reads, no writes, then ShowSAVE when data arrives
        ' With no data folder set, this returns without any message.
        If MenuData.DataFilePath = "" Then Exit Sub

        'Are we Clonefetch
        If Control.ModifierKeys = Keys.Alt Or Control.ModifierKeys = Keys.Control Then
            ' CloneFetchState above 100 means clone is unavailable. A value from 1 to 99 means a
            ' clone fetch is still running.
            If PGTclonedata.CloneFetchState > 100 Then
                MenuData.FrmMessagePopupText = "CLONE NOT AVAILABLE WITH THIS CONTROLLER!"
                MenuData.RefetchMenusFlag = 0
                Exit Sub          'CLONE no-go
            End If
            MenuData.SAVEwithcontrol = True
        Else
            MenuData.SAVEwithcontrol = False
        End If

        ' Save needs state 210 or above, while the access level change only needs 200.
        If MenuData.MachineCode = "" Or EZcalComms.EZCOMMSstate < 210 Then
            'SAVE NOT AVAILABLE TILL CONNECTED
            MenuData.FrmMessagePopupText = "SAVE NOT AVAILABLE TILL FULLY CONNECTED!"
            MenuData.RefetchMenusFlag = 0
        ElseIf BackgroundWorkerPopup.IsBusy Then
            BackgroundWorkerPopup.CancelAsync()
            BackgroundWorkerPopup.Dispose()
            MenuData.FrmMessagePopupText = "SAVE NOT AVAILABLE (BUSY?!)"
            MenuData.RefetchMenusFlag = 0
            MenuData.SAVEwithcontrol = False
        Else
            ' Offline mode skips the clone-completion check.
            If MenuData.OFFLINEmode > 0 Then
            Else
                If (PGTclonedata.CloneFetchState > 0 And PGTclonedata.CloneFetchState < 100) Or PGTclonedata.CloneDataMaxAllFetched = False Then
                    MenuData.FrmMessagePopupText = "SAVE NOT AVAILABLE TILL CLONEFETCH COMPLETED!"
                    MenuData.RefetchMenusFlag = 0
                    MenuData.SAVEwithcontrol = False
                    Exit Sub          'CLONEFETCH still running!
                End If
            End If

            'kickoff a FetchAllChangeable then ShowSAVE
            EZcalComms.DEBUGWRITETOFILE("SAVEBEGINS!", "")

            ' A clone save does not start FetchAllChangeable. Both paths still set SAVEpending,
            ' which makes Ctrl+S ignore further presses.
            If MenuData.SAVEwithcontrol Then
            Else
                ' Done is cleared before the request is raised, and both are volatile writes, so a
                ' reader that sees FetchAllChangeable = True cannot see a stale Done = True from
                ' an earlier save. Keep this order.
                Volatile.Write(MenuData.FetchAllChangeableDone, False)
                Volatile.Write(MenuData.FetchAllChangeable, True)
                LOGGEDHELPstate = 1
            End If
            MenuData.SAVEpending = True     'to delay then flag again    - this to inhibit ADSTATE going to timer when pending
            MenuData.PreSaveEveryMenuNumber = 0
        End If

    End Sub

    Private Sub cmdButtonLoad_DragEnter(sender As Object, e As DragEventArgs) Handles cmdButtonLoad.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub cmdButtonLoad_Click(sender As Object, e As EventArgs) Handles cmdButtonLoad.Click     'load from PGTDATA

        If BackgroundWorkerPopup.IsBusy Then
            BackgroundWorkerPopup.CancelAsync()
            BackgroundWorkerPopup.Dispose()
            MenuData.FrmMessagePopupText = "LOAD NOT AVAILABLE (BUSY?!)"
            MenuData.RefetchMenusFlag = 0
        Else

            'Are we Clonefetch
            If Control.ModifierKeys = Keys.Alt Or Control.ModifierKeys = Keys.Control Then
                If (PGTclonedata.CloneFetchState > 0 And PGTclonedata.CloneFetchState < 100) Or PGTclonedata.CloneDataMaxAllFetched = False Then
                    MenuData.FrmMessagePopupText = "CLONE NOT AVAILABLE YET!"
                    MenuData.RefetchMenusFlag = 0
                    Exit Sub          'CLONEFETCH still running!    should never reach here
                End If

                If PGTclonedata.CloneFetchState > 100 Then
                    MenuData.FrmMessagePopupText = "CLONE NOT AVAILABLE WITH THIS CONTROLLER!"
                    MenuData.RefetchMenusFlag = 0
                    Exit Sub          'CLONE no-go    should never reach here
                End If

                MenuData.LOADwithcontrol = True
            Else
                MenuData.LOADwithcontrol = False
            End If

            If MenuData.OFFLINEmode > 0 Then
            Else
                If MenuData.MachineCode = "" Or EZcalComms.EZCOMMSstate < 210 Then
                    MenuData.FrmMessagePopupText = "LOAD NOT AVAILABLE TILL FULLY CONNECTED!" & vbCrLf & "(OR USE OFFLINE MODE)"
                    MenuData.RefetchMenusFlag = 0
                    MenuData.LOADwithcontrol = False 'safer not to try?
                    Exit Sub
                End If
            End If

            'Check if full path is given, else set DataFilePath as subdirectory off the startup folder
            If MenuData.DataFilePath.Contains("\") Then
                MenuData.LOADfilepath = MenuData.DataFilePath
            Else
                MenuData.LOADfilepath = Application.StartupPath & "\DATA_" & MenuData.DataFilePath
            End If
            MenuData.LOADfilename = ""

            'Check if Directory exists
            If Not System.IO.Directory.Exists(MenuData.LOADfilepath) Then
                'Create the directory if it does not exist
                Dim DirInfo As System.IO.DirectoryInfo
                DirInfo = System.IO.Directory.CreateDirectory(MenuData.LOADfilepath)
                If Not DirInfo.Exists Then
                    MenuData.FrmMessagePopupText = "LOAD DIRECTORY FAILURE!" & vbCrLf & MenuData.LOADfilepath
                    MenuData.RefetchMenusFlag = 0
                    MenuData.LOADwithcontrol = False
                    Exit Sub
                End If
            End If

            If MenuData.LOADwithcontrol Then
                FrmFileOpen.DefaultFile = MenuData.LOADfilepath & "\PGTCLONE.TXT"
                FrmFileOpen.FileType = "CLONELOAD"
                SilenceSuspended = True         'stifle these
                lblHelp.Text = "CLONE LOAD FROM FILE ..."
            Else
                FrmFileOpen.DefaultFile = MenuData.LOADfilepath
                FrmFileOpen.FileType = "LOAD"
                SilenceSuspended = True         'stifle these
                lblHelp.Text = "LOAD FROM FILE ..."
            End If
            FrmFileOpen.ShowDialog()

            'DialogResult does not seem to work, so
            If FrmFileOpen.FileWasSelected = False Then
                MenuData.LOADwithcontrol = False
            Else
                MenuData.LOADfilename = FrmFileOpen.NewFile
                If MenuData.LOADwithcontrol Then
                    lblHelp.Text = "CLONE LOAD FROM FILE " & FrmFileOpen.SplitFilename(MenuData.LOADfilename) & " ..."
                Else
                    lblHelp.Text = "LOAD FROM FILE " & FrmFileOpen.SplitFilename(MenuData.LOADfilename) & " ..."
                End If
                MyMarshalToForm("ShowLOAD", "")
            End If
        End If

    End Sub

    Private Sub lblSpeed_Click(sender As Object, e As EventArgs) Handles lblSpeed.Click
        If EZcalComms.EZCOMMSstate < 210 Then
            Exit Sub
        End If
        ' NORMAL goes to SLOW only when CommsWasFaster is False. SLOW, FAST, or NORMAL after a
        ' faster link all go to NORMAL.
        If EZcalComms.CommsSpeed = "NORMAL" And EZcalComms.CommsWasFaster = False Then
            EZcalComms.CommsSpeed = "SLOW"
        Else   'SLOW or FAST throws back to "NORMAL"
            EZcalComms.CommsSpeed = "NORMAL"
        End If
        EZcalComms.CommsWasFaster = False      'gets set TRUE when delibrate sws going to fast
        lblSpeed.Text = "SPEED:" & EZcalComms.CommsSpeed
        EZcalComms.NewEZCOMMSstate = 105      'to cause cancel of file if in progress (come down to state 15)
    End Sub

    Private Sub lblDataName_Click(sender As Object, e As EventArgs) Handles lblDataName.Click          'load and save and stock compare directory

        If Control.ModifierKeys = Keys.Alt Or Control.ModifierKeys = Keys.Control Then
            FolderBrowserDialog1.Description = "SELECT FOLDER FOR EZPGT FILES"
            If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
                MenuData.DataFilePath = FolderBrowserDialog1.SelectedPath
            End If
        Else
            'allow whether online or offline
            Dim X As Integer = Location.X + Me.Width \ 2
            Dim Y As Integer = Location.Y + Me.Height \ 2
            Dim newfilepath As String
            SilenceSuspended = True         'stifle these
            lblHelp.Text = "DATA FOLDER ..."
            newfilepath = InputBox("NEW DATA FOLDER?", "DATA FOLDER", MenuData.DataFilePath, X, Y)
            SilenceSuspended = False

            ' An empty entry or Cancel keeps the current folder. Typed names are uppercased, but
            ' the folder browser branch stores the path as chosen.
            If newfilepath <> "" Then
                SaveAllExpandedTrees()          'to get round labelling problems
                MenuData.DataFilePath = newfilepath.ToUpper     'capitalise everything
                lblDataName.Text = MenuData.DataFilePath
                ' Dropping to state 15 is only requested when the link had reached 200.
                If EZcalComms.EZCOMMSstate >= 200 Then
                    EZcalComms.NewEZCOMMSstate = 15         'drop down to 15
                End If
            End If
        End If

    End Sub

    Private Sub lblDebugState_DoubleClick(sender As Object, e As EventArgs) Handles lblDebugState.DoubleClick
        'RESET from faultfind / debug mode
        If lblDebugState.Text.StartsWith("STATE") Then
            EZcalComms.NewEZCOMMSstate = 1      'resets if in debugster mode (eg faultfind)
        End If
    End Sub

    Private Sub cmdGetCurve_Click(sender As Object, e As EventArgs) Handles cmdGetCurve.Click
        If BackgroundWorkerPopup.IsBusy Then
            BackgroundWorkerPopup.CancelAsync()
            BackgroundWorkerPopup.Dispose()
            MenuData.FrmMessagePopupText = "GETCURVE NOT AVAILABLE (BUSY?!)"
            MenuData.RefetchMenusFlag = 0
        Else
            'View or Load?
            If Control.ModifierKeys = Keys.Alt Or Control.ModifierKeys = Keys.Control Then
                PGTgetcurve.GetCurveViewFlag = True
            Else
                PGTgetcurve.GetCurveViewFlag = False
            End If


            'Availability
            If MenuData.OFFLINEmode > 0 Then
                ' Offline mode always forces view mode, whatever modifier keys are held.
                PGTgetcurve.GetCurveViewFlag = True          'always in offline
            Else
                If MenuData.MachineCode = "" Or EZcalComms.EZCOMMSstate < 200 Then
                    If DeviceDetected Then
                        MenuData.FrmMessagePopupText = "GETCURVE NOT AVAILABLE TILL FULLY CONNECTED!" & vbCrLf & "NO OFFLINE WITH EZCAL MAX CONNECTED!"
                        MenuData.RefetchMenusFlag = 0
                        MenuData.LOADwithcontrol = False
                        Exit Sub
                    Else
                        MenuData.FrmMessagePopupText = "GETCURVE NOT AVAILABLE TILL FULLY CONNECTED!" & vbCrLf & "(OR USE OFFLINE MODE)"
                        MenuData.RefetchMenusFlag = 0
                        MenuData.LOADwithcontrol = False
                        Exit Sub
                    End If
                End If
            End If

            'Check if full path is given, else set DataFilePath as subdirectory off the startup folder
            If MenuData.DataFilePath.Contains("\") Then
                PGTgetcurve.GETCURVEfilepath = MenuData.DataFilePath
            Else
                PGTgetcurve.GETCURVEfilepath = Application.StartupPath & "\DATA_" & MenuData.DataFilePath
            End If
            PGTgetcurve.GETCURVEfilename = ""

            'Check if Directory exists
            If Not System.IO.Directory.Exists(PGTgetcurve.GETCURVEfilepath) Then
                'Create the directory if it does not exist
                Dim DirInfo As System.IO.DirectoryInfo
                DirInfo = System.IO.Directory.CreateDirectory(PGTgetcurve.GETCURVEfilepath)
                If Not DirInfo.Exists Then
                    MenuData.FrmMessagePopupText = "GETCURVE DIRECTORY FAILURE!" & vbCrLf & PGTgetcurve.GETCURVEfilepath
                    MenuData.RefetchMenusFlag = 0
                    Exit Sub
                End If
            End If

            'Get File Choice Before Begin
            If PGTgetcurve.GetCurveViewFlag Then
                FrmFileOpen.DefaultFile = PGTgetcurve.GETCURVEfilepath
                FrmFileOpen.FileType = "GETCURVELOAD"
                SilenceSuspended = True         'stifle these
                lblHelp.Text = "VIEW GETCURVE FILE ..."
                FrmFileOpen.ShowDialog()

                'DialogResult does not seem to work, so
                If FrmFileOpen.FileWasSelected = False Then
                    PGTgetcurve.GETCURVEfilename = ""
                    Exit Sub
                Else
                    PGTgetcurve.GETCURVEfilename = FrmFileOpen.NewFile
                End If
            Else
            End If

            ' This is called only after the view flag and file name are settled, and before the
            ' file is read or a fetch starts.
            PGTgetcurve.GetCurveInitialize()      'this needs view or get and file
            If PGTgetcurve.GetCurveViewFlag Then
                lblHelp.Text = "GETCURVE VIEWING FILE " & FrmFileOpen.SplitFilename(PGTgetcurve.GETCURVEfilename) & " ..."
                Dim getcurvefailcode As Int32 = PGTgetcurve.ReadTheGetCurveFile()
                ' A positive fail code is only logged. Zero opens the chart.
                If getcurvefailcode > 0 Then
                    MyMarshalToForm("AddItemToListBox", "GETCURVE FAILCODE=" & getcurvefailcode.ToString & " WITH FILE " & PGTgetcurve.GETCURVEfilename)
                Else
                    MyMarshalToForm("ShowGETCURVE", "")
                End If
            Else
                lblHelp.Text = "GETCURVE LOADING DATA ..."
                ' In fetch mode these fields are reset before the chart form is shown.
                PGTgetcurve.GETCURVEheight = -1
                PGTgetcurve.GETCURVEfailure = 0
                PGTgetcurve.GETCURVEpending = True
                PGTgetcurve.GetCurveSaveFlag = False
                MyMarshalToForm("ShowGETCURVE", "")
            End If
        End If

    End Sub

    Private Sub cmdHide_Click(sender As Object, e As EventArgs) Handles cmdHide.Click
        ' "HIDE" matches no tree, so all trees are hidden and all buttons greyed.
        cmdTreeSelection("HIDE")
    End Sub

    Private Sub lblEzcalHeading_DoubleClick(sender As Object, e As EventArgs) Handles lblEzcalHeading.DoubleClick
        If lblEzcalHeading.Text = "DC SIMULATION" Then
            ' Double-clicking the heading requests mode 11 in DC simulation. Otherwise it requests
            ' 15, unless DisplaySupportFail is set.
            EZcalComms.EZcalModeChangeRequest = 11
        ElseIf EZcalComms.DisplaySupportFail Then       'test for support of Heater, show
            'no more sliding
        Else
            'only change request with slide / show pot
            EZcalComms.EZcalModeChangeRequest = 15 'Change it
        End If

    End Sub

    Private Sub lblMachineCode_DoubleClick(sender As Object, e As EventArgs) Handles lblMachineCode.DoubleClick
        'RESET from Machine mode
        If MenuData.OFFLINEmode > 0 Then
            MenuData.FrmMessagePopupText = "OFFLINE MODE!"
            MenuData.RefetchMenusFlag = 0
        ElseIf MenuData.MachineCode = "" Then
            MenuData.FrmMessagePopupText = "CONNECT TO CONTROLLER FIRST!" & vbCrLf & "OR CHOOSE YES TO GO OFFLINE"
            MenuData.RefetchMenusFlag = 0
            ' The offline choice is offered only when no machine code is known.
            MenuData.ChooseOFFLINEmode = 1
        Else      'change nif connected
            ' Both the requested state and the current state are written, so the state reads 20
            ' immediately.
            EZcalComms.NewEZCOMMSstate = 20     'auto copy to qcommsstate
            EZcalComms.EZCOMMSstate = 20     'auto copy to qcommsstate
            MenuData.FrmMessagePopupText = "REFETCHING MENUS FROM CONTROLLER " & MenuData.MachineCode
            MenuData.RefetchMenusFlag = 0
            MenuData.FrmMessagePopupDueToRefetch = True
        End If
    End Sub

    Private Sub lblMachineCode_MouseClick(sender As Object, e As MouseEventArgs) Handles lblMachineCode.MouseClick
        'Single click viewing history, double click refetches all menus
        If e.Button = MouseButtons.Right Then
            ' A right click opens the file in Notepad. Other buttons fall through, so a double
            ' click still reaches the refetch handler.
            System.Diagnostics.Process.Start("notepad.exe", """" & MenuData.PGTfullfilename & """")
            Exit Sub
        End If
    End Sub

    Private Sub lblHelp_DoubleClick(sender As Object, e As EventArgs) Handles lblHelp.DoubleClick
        ' This flag is set before the busy check, so it is set even when the request is refused.
        MenuData.MachineHelpChanged = True      'just to convert from the stored up binary help stuff 
        If BackgroundWorkerPopup.IsBusy Then
            BackgroundWorkerPopup.CancelAsync()
            BackgroundWorkerPopup.Dispose()
            MenuData.FrmMessagePopupText = "HELPLOG NOT AVAILABLE (BUSY?!)"
            MenuData.RefetchMenusFlag = 0
            Exit Sub
        End If

        If EZcalComms.EZCOMMSstate >= 200 Then
            ' The help log opens only when connected at 200 or above and the log holds data.
            ' SAVEpending and SAVEwithcontrol are cleared here, while the save paths set
            ' SAVEpending alongside the same LOGGEDHELPstate = 1.
            If MenuData.HELPLOGactualsize > 0 Then
                LOGGEDHELPstate = 1
                MenuData.SAVEpending = False
                MenuData.SAVEwithcontrol = False
                Exit Sub
            End If
        End If

        MenuData.FrmMessagePopupText = "HELP NOT AVAILABLE!"
        MenuData.RefetchMenusFlag = 0
        Exit Sub


    End Sub

    Private Sub FrmMain_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        'Handle minmax responses
        If e.KeyCode = Keys.S And e.Modifiers = Keys.Control Then   'ctrl-s for save
            If MenuData.SAVEpending Then
            Else    'save begins here!
                Volatile.Write(MenuData.FetchAllChangeableDone, False)
                Volatile.Write(MenuData.FetchAllChangeable, True)
                LOGGEDHELPstate = 1
                MenuData.SAVEpending = True     'to delay then flag again    - this to inhibit ADSTATE going to timer when pending
                MenuData.SAVEwithcontrol = False
                MenuData.PreSaveEveryMenuNumber = 0
                MenuData.QSAVEtriggered = True
            End If
            e.Handled = True
        End If
        'Now send to the various bits of the form in turn

        If MenuData.AdjustmentState = "SHOWMINMAX" Then
            AdjustmentVScrollNew_KeyDown(sender, e)
        ElseIf MenuData.AdjustmentState = "SHOWMACHINE" Then
            MachinelstMachine_KeyDown(sender, e)
        Else
            'add other keyup events here   - Copy to other Forms if needed here



        End If
    End Sub

    Private Sub cmdButtonPGFLASH_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles cmdButtonPGFLASH.DragDrop
        Dim FileList() As Object = e.Data.GetData(DataFormats.FileDrop)
        ' Exactly one dropped file is accepted. Any other count is ignored without a message.
        If FileList.Length = 1 Then     'must only have one S19
            Dim S19fullfilename As String = FileList(0).ToString
            'check if S19 at least
            Dim SR As IO.StreamReader
            Try
                ' A file that fails to open is ignored without a message.
                SR = My.Computer.FileSystem.OpenTextFileReader(S19fullfilename)        'possible failure to open
            Catch
                Exit Sub
            End Try
            Dim FirstLine As String = SR.ReadLine
            ' The reader is closed before validation, so the file is not held open while flashing.
            SR.Close()
            If FirstLine Is Nothing Then Exit Sub      'empty file
            ' Only the first line is tested, and it must start with an S0 to S3 record.
            If FirstLine.StartsWith("S0") Or FirstLine.StartsWith("S1") Or FirstLine.StartsWith("S2") Or FirstLine.StartsWith("S3") Then
                SaveAllExpandedTrees()
                MenuData.PGFLASHfilename = S19fullfilename
                MenuData.PGFLASHdragdropflag = True
                MenuData.PGFLASHwithcontrol = False
                MyMarshalToForm("ShowPGFLASH", "")
            Else
                Exit Sub
            End If
        End If
    End Sub

    Private Sub cmdButtonPGFLASH_DragEnter(sender As Object, e As DragEventArgs) Handles cmdButtonPGFLASH.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub


End Class
