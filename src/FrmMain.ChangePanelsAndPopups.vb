' Handles the edit panels, drag-and-drop targets and message popup buttons of the main form. A
' value edit starts from keystrokes or the inverted scroll bar, which fill AdjustmenttxtNew. On OK
' the text is checked and clamped, then scaled by the menu item's DisplayCode. The result is
' either written straight into AddrValue in offline mode or handed to EZcalComms through its
' NeedToChange fields and flag, and the machine panel uses the same write path with a list choice.
' Dropped files start a load, a curve view or a quick-view tree reload. Popup forms are opened
' modally on BackgroundWorkerPopup, with PopupMessage, set by DoPopup before the worker starts,
' naming which one.
Imports System.ComponentModel
Imports System.IO

Partial Class FrmMain
    Inherits System.Windows.Forms.Form

    ' names the popup form to open in frmmain...

    Private Sub AdjustmentcmdButtonOK_Click(sender As Object, e As EventArgs) Handles AdjustmentcmdButtonOK.Click
        ' Validates the typed value on OK. forced stays 0 only when the text passes; otherwise the
        ' current AdjustmentValueNew is put back into the box and the panel stays open for another
        ' try.
        Dim v As String
        Dim w As String
        Dim tempint As Integer
        Dim forced As Integer = 0
        'dim these for the data-change...
        v = AdjustmenttxtNew.Text
        w = ""
        Try
            ' When AdjustmentValueDecimals is 7 the text is read as a number with two decimals and
            ' stored in sixteenths. For example, "2.50" formats back to "2.50", so tempint =
            ' Round(2.5*16) = 40, then clamped. Text that does not match the format exactly, such
            ' as "3" against "3.00", is forced back instead.
            If AdjustmentValueDecimals = 7 Then
                ' decimal has been flagged already...
                Dim tempsng As Double
                tempsng = Val(AdjustmenttxtNew.Text)
                If Format(tempsng, "#.00") <> AdjustmenttxtNew.Text Then
                    forced = 1
                Else
                    tempint = CInt(Math.Round(tempsng * 16, 0))
                    If tempint < AdjustmentValueMin Then tempint = AdjustmentValueMin
                    If tempint > AdjustmentValueMax Then tempint = AdjustmentValueMax
                    ' v and w are both set to the stored integer text so the equality test below
                    ' accepts it.
                    v = Format(tempint, "")
                    w = v
                End If
            Else
                ' For 1 to 6 decimals the text is padded to that many decimal places before digits
                ' are pulled out. With 2 decimals "1.5" becomes "1.50", and ".5" first becomes
                ' "0.5" then "0.50".
                If AdjustmentValueDecimals > 0 And AdjustmentValueDecimals < 7 Then
                    If v.StartsWith(".") Then v = "0" & v
                    tempint = InStr(v, ".")
                    If tempint = 0 Then
                        v = v & "."
                        tempint = Len(v)
                    End If
                    Do While Len(v) - tempint < AdjustmentValueDecimals
                        v = v & "0"
                    Loop
                End If
                ' Only minus signs and digits are kept, so "1.50" gives w = "150" and tempint =
                ' 150, the value without its decimal point; with 0 decimals the text is used as
                ' typed.
                w = ""
                For tempint = 1 To Len(v)
                    If InStr("-0123456789", Mid(v, tempint, 1)) > 0 Then w = w & Mid(v, tempint, 1)
                Next
                ' Val of an empty w gives 0, which the clamp then pulls into range.
                tempint = Val(w)
                If tempint < AdjustmentValueMin Then tempint = AdjustmentValueMin
                If tempint > AdjustmentValueMax Then tempint = AdjustmentValueMax
                w = Format(tempint, "")
                ' w is rebuilt from the clamped number with InsertDecimals so it can be compared
                ' with the padded text.
                Call InsertDecimals(w, AdjustmentValueDecimals)
            End If
            ' The value is accepted only when the rebuilt w equals the padded text v. Any
            ' difference, including one caused by clamping, goes to the forced branch, as does any
            ' exception inside the Try.
            If v = w Then
                AdjustmentValueNew = tempint
            Else
                forced = 1
            End If

        Catch
            forced = 1
        End Try

        If forced > 0 Then
            ' The scroll bar runs inverted: with Min 0, Max 100 and a value of 30, its Value is
            ' 70. Setting a different Value raises ValueChanged, which also rewrites the text
            ' before it is set again here.
            AdjustmentVScrollNew.Value = AdjustmentValueMax - AdjustmentValueNew + AdjustmentValueMin
            v = Format(AdjustmentValueNew, "")
            Call InsertDecimals(v, AdjustmentValueDecimals)
            AdjustmenttxtNew.Text = v
            AdjustmenttxtNew.Select()
            ' The next keystroke then replaces the restored text instead of appending to it.
            AdjustmentFirstKeypress = True
        Else
            ' Both values are still in display units here, so an unchanged value sends nothing.
            Dim changed As Boolean = AdjustmentValueNew <> AdjustmentValueCurrent
            ' new scale trick...
            If MenuItems(AdjustmentChangeIndex).DisplayCode = 50 Then '5x
                ' DisplayCode scaling turns the display value back into the stored one with
                ' integer division, so under code 50 a display value of 250 is sent as 50 and 12
                ' as 2.
                AdjustmentValueNew = AdjustmentValueNew \ 5
            ElseIf MenuItems(AdjustmentChangeIndex).DisplayCode = 52 Then '+100 offset
                ' Under code 52 the stored value is the display value plus 100, so -20 is sent as
                ' 80.
                AdjustmentValueNew = AdjustmentValueNew + 100
            ElseIf MenuItems(AdjustmentChangeIndex).DisplayCode = 56 Then '25x
                AdjustmentValueNew = AdjustmentValueNew \ 25
            ElseIf MenuItems(AdjustmentChangeIndex).DisplayCode = 70 Then '75,76 scaletrick
                If AdjustmentScaleTrick > 0 Then
                    ' Under code 70 the divisor is AdjustmentScaleTrick, and the division is
                    ' skipped when it is zero or negative.
                    AdjustmentValueNew = AdjustmentValueNew \ AdjustmentScaleTrick
                End If
            End If
            ' AdjustmentState is cleared on every path in this file that closes an edit panel.
            AdjustmentState = ""
            If changed Then
                ' Address, length and value are filled before the request is raised, so the fields
                ' are complete by the time the flag is set.
                EZcalComms.NeedToChangeValueAddr = MenuItems(AdjustmentChangeIndex).AddrStart
                EZcalComms.NeedToChangeValueLength = MenuItems(AdjustmentChangeIndex).AddrLen
                EZcalComms.NeedToChangeValueValue = AdjustmentValueNew
                EZcalComms.NeedToChangeValueHex = False
                ' Offline, the bytes go straight into AddrValue and are marked in AddrUpdated. A
                ' two-byte item is stored high byte first, so 300 becomes 1 and 44.
                If OFFLINEmode > 0 Then
                    If EZcalComms.NeedToChangeValueLength = 1 Then
                        AddrValue(EZcalComms.NeedToChangeValueAddr) = EZcalComms.NeedToChangeValueValue
                        AddrUpdated(EZcalComms.NeedToChangeValueAddr) = True
                    End If
                    If EZcalComms.NeedToChangeValueLength = 2 Then
                        AddrValue(EZcalComms.NeedToChangeValueAddr + 0) = EZcalComms.NeedToChangeValueValue \ 256
                        AddrValue(EZcalComms.NeedToChangeValueAddr + 1) = EZcalComms.NeedToChangeValueValue Mod 256
                        AddrUpdated(EZcalComms.NeedToChangeValueAddr + 0) = True
                        AddrUpdated(EZcalComms.NeedToChangeValueAddr + 1) = True
                    End If
                Else
                    ' Online, LoadHasFailed is cleared with a volatile write and the cause text is
                    ' set before NeedToChangeAValue, which is set last.
                    Threading.Volatile.Write(EZcalComms.LoadHasFailed, False)
                    EZcalComms.NeedToChangeCausedBy = "CHANGE " & AdjustmentItemName
                    EZcalComms.NeedToChangeAValue = True
                End If
            End If
            ' Focus returns to the control recorded in WhoTriggeredTheChange.
            PanelNewAdjustment.Hide()
            WhoTriggeredTheChange.Select()
        End If
    End Sub

    ''' <summary>
    ''' Closes the adjustment panel without sending anything; also reached by Escape from the
    ''' keyboard handler.
    ''' </summary>
    Private Sub AdjustmentcmdButtonCancel_Click(sender As Object, e As EventArgs) Handles AdjustmentcmdButtonCancel.Click
        AdjustmentState = ""
        PanelNewAdjustment.Hide()
        WhoTriggeredTheChange.Select()
    End Sub

    Private Sub AdjustmentVScrollNew_ValueChanged(sender As Object, e As EventArgs) Handles AdjustmentVScrollNew.ValueChanged
        Call AdjustmentVScrollNew_ValueChangedActual()
    End Sub

    ''' <summary>
    ''' Turns the inverted scroll position back into a value as Max - Value + Min, so the top of the
    ''' bar gives the maximum. With Min 0, Max 100 and Value 70 this gives 30, shown with its
    ''' decimals.
    ''' </summary>
    Private Sub AdjustmentVScrollNew_ValueChangedActual()
        AdjustmentValueNew = AdjustmentValueMax - AdjustmentVScrollNew.Value + AdjustmentValueMin
        If AdjustmentValueDecimals = 7 Then
        End If
        Call AdjustmentVNewThisValue(AdjustmentValueNew)
    End Sub

    ''' <summary>
    ''' Closes the machine panel without a change.
    ''' </summary>
    Private Sub MachinecmdButtonCancel_Click(sender As Object, e As EventArgs) Handles MachinecmdButtonCancel.Click
        AdjustmentState = ""
        PanelNewMachine.Hide()
        WhoTriggeredTheChange.Select()
    End Sub

    ''' <summary>
    ''' Sends the selected machine list entry as the new value, using Val to read the leading number
    ''' of the item text; nothing is sent when it equals AdjustmentValueCurrent. Offline writes go
    ''' through CByte, high byte first; online only the flag is raised, without the cause text or
    ''' LoadHasFailed reset of the adjustment OK path.
    ''' </summary>
    Private Sub MachinelstMachine_DoubleClick(sender As Object, e As EventArgs) Handles MachinelstMachine.DoubleClick
        Dim v As Integer
        v = Val(MachinelstMachine.SelectedItem)
        If v <> AdjustmentValueCurrent Then
            EZcalComms.NeedToChangeValueAddr = MenuItems(AdjustmentChangeIndex).AddrStart
            EZcalComms.NeedToChangeValueLength = MenuItems(AdjustmentChangeIndex).AddrLen
            EZcalComms.NeedToChangeValueValue = v
            EZcalComms.NeedToChangeValueHex = False
            If OFFLINEmode > 0 Then
                If EZcalComms.NeedToChangeValueLength = 1 Then
                    AddrValue(EZcalComms.NeedToChangeValueAddr) = CByte(EZcalComms.NeedToChangeValueValue)
                    AddrUpdated(EZcalComms.NeedToChangeValueAddr) = True
                End If
                If EZcalComms.NeedToChangeValueLength = 2 Then
                    AddrValue(EZcalComms.NeedToChangeValueAddr + 0) = CByte(EZcalComms.NeedToChangeValueValue \ 256)
                    AddrValue(EZcalComms.NeedToChangeValueAddr + 1) = CByte(EZcalComms.NeedToChangeValueValue Mod 256)
                    AddrUpdated(EZcalComms.NeedToChangeValueAddr + 0) = True
                    AddrUpdated(EZcalComms.NeedToChangeValueAddr + 1) = True
                End If
            Else
                EZcalComms.NeedToChangeAValue = True
            End If
        End If
        AdjustmentState = ""
        PanelNewMachine.Hide()
        WhoTriggeredTheChange.Select()
    End Sub

    ''' <summary>
    ''' OK does the same as a double-click on the list.
    ''' </summary>
    Private Sub MachinecmdButtonOK_Click(sender As Object, e As EventArgs) Handles MachinecmdButtonOK.Click
        Call MachinelstMachine_DoubleClick(sender, e)
    End Sub

    ''' <summary>
    ''' Enter and Escape act as OK and Cancel, navigation keys pass through to move the selection,
    ''' and every other key is swallowed.
    ''' </summary>
    Private Sub MachinelstMachine_KeyDown(sender As Object, e As KeyEventArgs) Handles MachinelstMachine.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
            Call MachinecmdButtonOK_Click(sender, e)
        ElseIf e.KeyCode = Keys.Escape Then
            e.Handled = True
            Call MachinecmdButtonCancel_Click(sender, e)
        Else
            If (e.KeyCode = Keys.Up Or e.KeyCode = Keys.Down Or e.KeyCode = Keys.PageUp Or e.KeyCode = Keys.PageDown Or e.KeyCode = Keys.Home Or e.KeyCode = Keys.End) Then
            Else
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Formats AdjustmentValueNew with InsertDecimals and places it in the text box.
    ''' </summary>
    Private Sub AdjustmentVNewThisValue(v As Integer)
        Dim tempstr As String
        tempstr = AdjustmentValueNew.ToString
        Call InsertDecimals(tempstr, AdjustmentValueDecimals)
        AdjustmenttxtNew.Text = tempstr
    End Sub

    ''' <summary>
    ''' Shared by the scroll bar and the text box so all editing is done by hand. Enter and Escape
    ''' run OK and Cancel, Backspace drops the last character, and navigation keys are left to the
    ''' control. Digits, a point or a minus are passed to AdjustmentVNewThisKey, and any other key
    ''' is marked handled and ignored.
    ''' </summary>
    Private Sub AdjustmentVScrollNew_KeyDown(sender As Object, e As KeyEventArgs) Handles AdjustmentVScrollNew.KeyDown, AdjustmenttxtNew.KeyDown
        Dim T As String

        If e.KeyCode = Keys.Enter Then
            Call AdjustmentcmdButtonOK_Click(sender, e)
            e.Handled = True
        ElseIf e.KeyCode = Keys.Escape Then
            Call AdjustmentcmdButtonCancel_Click(sender, e)
            e.Handled = True
        ElseIf e.KeyCode = Keys.Back Then
            T = AdjustmenttxtNew.Text
            If T.Length > 0 Then
                T = T.Remove(T.Length - 1)
                AdjustmenttxtNew.Text = T
            End If
            e.Handled = True
        Else
            If (e.KeyCode = Keys.Up Or e.KeyCode = Keys.Down Or e.KeyCode = Keys.PageUp Or e.KeyCode = Keys.PageDown Or e.KeyCode = Keys.Home Or e.KeyCode = Keys.End) Then
            Else
                If e.KeyCode >= Keys.D0 And e.KeyCode <= Keys.D9 Then
                    ' Keys.D0 to D9 share their codes with the characters 0 to 9, so Chr gives the
                    ' digit directly.
                    Call AdjustmentVNewThisKey(Chr(e.KeyCode))
                ElseIf e.KeyCode >= Keys.NumPad0 And e.KeyCode <= Keys.NumPad9 Then
                    ' Number-pad codes sit 48 above the digit characters: NumPad7 is 103, and 103
                    ' - 48 = 55, the character 7.
                    Call AdjustmentVNewThisKey(Chr(e.KeyCode - 48))
                ElseIf e.KeyCode = Keys.OemPeriod Or e.KeyCode = Keys.Decimal Then
                    Call AdjustmentVNewThisKey(".")
                ElseIf e.KeyCode = Keys.OemMinus Or e.KeyCode = Keys.Subtract Then
                    Call AdjustmentVNewThisKey("-")
                End If
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The first key after the panel opens or after a forced correction replaces the whole text;
    ''' later keys append.
    ''' </summary>
    Private Sub AdjustmentVNewThisKey(k As Char)
        If AdjustmentFirstKeypress Then
            AdjustmentFirstKeypress = False
            AdjustmenttxtNew.Text = k
        Else
            AdjustmenttxtNew.Text = AdjustmenttxtNew.Text & k
            AdjustmenttxtNew.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Acts on a single dropped file and reads only its first line to choose the action. A line
    ''' starting with PGT= requests a load. A line starting with [COMMENTS] in offline mode may
    ''' switch to the machine named in the file's path.
    ''' </summary>
    Private Sub cmdButtonLoad_DragDrop(sender As Object, e As DragEventArgs) Handles cmdButtonLoad.DragDrop
        Dim tempobj() As Object
        Dim tempstr As String
        Dim firstline As String
        Dim LOADreader As StreamReader
        Dim tempptr As Integer

        tempobj = e.Data.GetData(DataFormats.FileDrop)    ' get string array of filenames

        ' Nothing happens unless exactly one file was dropped.
        If tempobj.Length <> 1 Then
            'no files or more than one file
            Exit Sub
        End If
        tempstr = tempobj(0).ToString()
        Try
            ' A file that cannot be opened is ignored without any message.
            LOADreader = My.Computer.FileSystem.OpenTextFileReader(tempstr)
        Catch
            Exit Sub
        End Try
        firstline = LOADreader.ReadLine
        LOADreader.Close()
        ' An empty file makes ReadLine return Nothing, which is treated as an empty line and
        ' matches no branch.
        If firstline Is Nothing Then firstline = ""

        If firstline.StartsWith("PGT=") Then
            'AN EZPGT FILE
            If (MachineCode = "" Or EZcalComms.EZCOMMSstate < 210) And OFFLINEmode = 0 Then
                ' Without a machine code, or with EZCOMMSstate below 210, the load is refused
                ' unless offline and a message text is set. RefetchMenusFlag is zeroed so the Yes
                ' and No handlers skip their refetch steps.
                FrmMessagePopupText = "LOAD NOT AVAILABLE TILL " & "FULLY CONNECTED!" & vbCrLf & "(OR USE OFFLINE MODE)"
                RefetchMenusFlag = 0
            Else
                'FOR THE DRAG-DROP METHOD, THIS FLAG SHOULD BE FALSE FOR LOADXXX...
                LOADfilename = tempstr
                ' The load is marked as coming from a drop and not controlled, then handed to
                ' MyMarshalToForm with ShowLOAD.
                LOADdragdropflag = True
                LOADwithcontrol = False
                OFFLINEmpartmissing = False
                Call MyMarshalToForm("ShowLOAD", "")
            End If
        ElseIf firstline.StartsWith("[COMMENTS]") And OFFLINEmode > 0 Then
            'AN EZLOG FILE (or an EZSAV file)
            If tempstr.EndsWith(".EZPGT") And tempstr.Contains("\MENUFILES\") Then
                ' The machine code comes from the file name. For M12V3.EZPGT, everything from the
                ' first dot is removed, and splitting at the first V gives MachineCodeMpart M12
                ' and MachineCodeVpart V3. The name must start with M and have a V after its first
                ' character.
                tempstr = FrmFileOpen.SplitFilename(tempstr)
                tempptr = tempstr.IndexOf(".")
                tempstr = tempstr.Remove(tempptr)    ''REMOVE .EZPGT
                tempptr = tempstr.IndexOf("V")
                If tempstr.StartsWith("M") And tempptr > 0 And tempptr < tempstr.Length Then
                    'A good version#
                    'SETTHE CAR SPECIFIC VARIABLES...
                    MachineCode = tempstr
                    MachineCodeMpart = tempstr.Remove(tempptr)
                    MachineCodeVpart = tempstr.Substring(tempptr)
                    PGTfullfilename = Application.StartupPath & "\MENUFILES\" & MachineCode & ".EZPGT"
                    ' The switch happens only if the matching file exists in MENUFILES under the
                    ' startup path and PGTfileisbad is False, and then the comms state and
                    ' OFFLINEmode are set together.
                    If File.Exists(PGTfullfilename) And (Not PGTfileisbad) Then
                        ' go for OFFLINE load by setting state to 11=PGTcreatemenu1...
                        EZcalComms.EZCOMMSstate = 11
                        OFFLINEmode = 2
                    End If
                End If
            End If
        Else
            ' Any other first line leaves everything unchanged.
            Exit Sub
            ' do nothing, all else fails
        End If
    End Sub

    ''' <summary>
    ''' The drop cursor is allowed only for file drops.
    ''' </summary>
    Private Sub cmdGetCurve_DragEnter(sender As Object, e As DragEventArgs) Handles cmdGetCurve.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Opens the dropped file only to check it can be read, then closes it and lets PGTgetcurve
    ''' read it by name. GetCurveInitialize runs before ReadTheGetCurveFile. A positive result is
    ''' logged as a fail code and stops there, while zero or less opens the curve view.
    ''' </summary>
    Private Sub cmdGetCurve_DragDrop(sender As Object, e As DragEventArgs) Handles cmdGetCurve.DragDrop
        Dim tempobj() As Object
        Dim tempstr As String
        Dim CURVEreader As StreamReader
        Dim RESULT As Integer

        tempobj = e.Data.GetData(DataFormats.FileDrop)    ' get string array of filenames
        If tempobj.Length <> 1 Then
            'no files or more than one file
            Exit Sub
        End If
        tempstr = tempobj(0).ToString()
        Try
            CURVEreader = My.Computer.FileSystem.OpenTextFileReader(tempstr)
        Catch
            Exit Sub
        End Try
        CURVEreader.Close()

        GETCURVEfilename = tempstr
        Call PGTgetcurve.GetCurveInitialize()
        lblHelp.Text = "GETCURVE VIEWING FILE " & FrmFileOpen.SplitFilename(GETCURVEfilename) & " ..."
        RESULT = PGTgetcurve.ReadTheGetCurveFile()
        If RESULT > 0 Then
            Call MyMarshalToForm("AddItemToListBox", "GETCURVE FAILCODE=" & RESULT.ToString & " WITH FILE " & GETCURVEfilename)
            Exit Sub
        End If
        Call MyMarshalToForm("ShowGETCURVE", "")
    End Sub

    ''' <summary>
    ''' File drops are accepted only once a machine code is known, since the drop handler matches
    ''' lines by that code.
    ''' </summary>
    Private Sub cmdButtonQuickView_DragEnter(sender As Object, e As DragEventArgs) Handles cmdButtonQuickView1.DragEnter, cmdButtonQuickView2.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) And (MachineCode <> "") Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Reloads the quick-view tree of the target button from a file of lines shaped CODE=items, so
    ''' with MachineCode M12V3 the line M12V3=abc yields abc. Each matching line clears, reloads and
    ''' saves the tree, so the last match remains; a file with no match changes nothing.
    ''' </summary>
    Private Sub cmdButtonQuickView_DragDrop(sender As Object, e As DragEventArgs) Handles cmdButtonQuickView1.DragDrop, cmdButtonQuickView2.DragDrop
        Dim thisbutton As Button
        Dim tempobj() As Object
        Dim tempstr As String
        Dim QVreader As StreamReader
        Dim thisQV As String

        thisbutton = sender
        ' The button is identified by its caption, so a caption other than QUICKVIEW1 or
        ' QUICKVIEW2 makes both drop and click do nothing.
        If thisbutton.Text = "QUICKVIEW1" Or thisbutton.Text = "QUICKVIEW2" Then
            thisQV = thisbutton.Text
        Else
            Exit Sub
        End If
        tempobj = e.Data.GetData(DataFormats.FileDrop)    ' get string array of filenames
        If tempobj.Length <> 1 Then
            'no files or more than one file
            Exit Sub
        End If
        tempstr = tempobj(0).ToString()
        Try
            QVreader = My.Computer.FileSystem.OpenTextFileReader(tempstr)
        Catch
            Exit Sub
        End Try
        Do Until QVreader.EndOfStream
            tempstr = QVreader.ReadLine
            If tempstr.StartsWith(MachineCode & "=") Then
                tempstr = tempstr.Substring(MachineCode.Length + 1)
                If thisQV = "QUICKVIEW1" Then
                    UserTreeView1.Nodes.Clear()   ' should have been done at startup but just to be sure
                    InitialQuickView1 = tempstr
                    Call LoadItemsIntoUserTree(UserTreeView1, InitialQuickView1)
                    Call SaveUserTree("USER1")
                End If
                If thisQV = "QUICKVIEW2" Then
                    UserTreeView2.Nodes.Clear()   ' should have been done at startup but just to be sure
                    InitialQuickView2 = tempstr
                    Call LoadItemsIntoUserTree(UserTreeView2, InitialQuickView2)
                    Call SaveUserTree("USER2")
                End If
            End If
        Loop
        QVreader.Close()
    End Sub

    ''' <summary>
    ''' A positive FrmMessagePopupOK is advanced by one per OK click, while zero stays zero, so only
    ''' a popup that set it positive records the click.
    ''' </summary>
    Private Sub cmdPopupMessageOK_Click(sender As Object, e As EventArgs) Handles cmdPopupMessageOK.Click
        If FrmMessagePopupOK > 0 Then FrmMessagePopupOK += 1
        FrmMessagePopupDueToRefetch = False
        PanelPopupMessage.Hide()
    End Sub
    ''' <summary>
    ''' When offline mode was offered and is not yet active, Yes turns it on. That path zeroes
    ''' RefetchMenusFlag, so the refetch step below is skipped; otherwise a positive flag is
    ''' advanced by one, and the offer is cleared either way.
    ''' </summary>
    Private Sub cmdPopupMessageYes_Click(sender As Object, e As EventArgs) Handles cmdPopupMessageYes.Click
        If ChooseOFFLINEmode > 0 And OFFLINEmode = 0 Then
            OFFLINEmode = 1
            FrmMessagePopupText = "OFFLINE MODE ACTIVATED"
            RefetchMenusFlag = 0
            If MelneVioDebugAccessLevel > 0 Then
                AccessLevel = 0
                cmdAccessLevel.Text = "OFFLINE 0"
            End If
        End If
        If RefetchMenusFlag > 0 Then RefetchMenusFlag += 1
        ChooseOFFLINEmode = 0
        PanelPopupMessage.Hide()
    End Sub
    ''' <summary>
    ''' Switches to offline mode only once. When EZCOMMSstate is above 200, state 212 is requested
    ''' through NewEZCOMMSstate rather than set directly, and any pending refetch is dropped.
    ''' </summary>
    Private Sub NoCommsButtonGoOffline_Click(sender As Object, e As EventArgs) Handles NoCommsButtonGoOffline.Click
        If OFFLINEmode = 0 Then
            OFFLINEmode = 1
            'the rest of this is needed if no fullcomms prior to clicking the cmdGoOFFLINE button(s)...
            If EZcalComms.EZCOMMSstate > 200 Then EZcalComms.NewEZCOMMSstate = 212
            FrmMessagePopupText = "OFFLINE MODE ACTIVATED"
            RefetchMenusFlag = 0
            If MelneVioDebugAccessLevel > 0 Then
                AccessLevel = 0
                cmdAccessLevel.Text = "OFFLINE 0"
            End If
        End If
    End Sub
    ''' <summary>
    ''' No cancels both the offline offer and a pending refetch; only in EZCOMMSstate 14 is a move
    ''' to state 15 requested.
    ''' </summary>
    Private Sub cmdPopupMessageNo_Click(sender As Object, e As EventArgs) Handles cmdPopupMessageNo.Click
        ChooseOFFLINEmode = 0
        PanelPopupMessage.Hide()
        If RefetchMenusFlag > 0 Then
            RefetchMenusFlag = 0
            If EZcalComms.EZCOMMSstate = 14 Then
                EZcalComms.NewEZCOMMSstate = 15
            End If
        End If
    End Sub

    ''' <summary>
    ''' Passes the button caption to MyMarshalToForm as the quick view to show.
    ''' </summary>
    Private Sub cmdButtonQuickView_Click(sender As Object, e As EventArgs) Handles cmdButtonQuickView1.Click, cmdButtonQuickView2.Click
        Dim thisbutton As Button
        Dim thisQV As String
        thisbutton = sender
        If thisbutton.Text = "QUICKVIEW1" Or thisbutton.Text = "QUICKVIEW2" Then
            thisQV = thisbutton.Text
        Else
            Exit Sub
        End If
        Call MyMarshalToForm("DoQUICKVIEW", thisQV)
    End Sub

    ''' <summary>
    ''' Keeps edge-relative controls in place by working from the form size, leaving widths
    ''' unchanged. With a 1000 by 700 form, Panel1 goes to (800, 455), PanelStatus to a Y of 633 and
    ''' the main trees to a height of 575.
    ''' </summary>
    Private Sub FrmMain_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        'IF YOU GET YOUR ANCHORS WRONG, IT MESSES UP UPON MINIMIZING OR MAXIMIZING...
        Dim X, Y, W, H As Integer
        Dim U, V As Integer
        X = Me.Size.Width
        Y = Me.Size.Height

        U = X - 200
        V = Y - 245
        Panel1.Location = New Point(U, V)
        '
        U = PanelStatus.Location.X
        V = Y - 67
        PanelStatus.Location = New Point(U, V)
        '
        U = X - 95
        V = lblDataName.Location.Y
        lblDataName.Location = New Point(U, V)
        '
        W = TreeViewMainDiags.Size.Width
        H = Y - 125
        TreeViewMainDiags.Size = New Size(W, H)
        TreeViewMainAdj.Size = New Size(W, H)
        TreeViewMainSetups.Size = New Size(W, H)
        TreeViewMainCals.Size = New Size(W, H)
        TreeViewMainDebug.Size = New Size(W, H)
        'users...
        W = UserTreeView1.Size.Width
        H = Y - 125
        ' The user trees are only ever shortened here, never stretched.
        If H < UserTreeView1.Size.Height Then UserTreeView1.Size = New Size(W, H)
        If H < UserTreeView2.Size.Height Then UserTreeView2.Size = New Size(W, H)
    End Sub

    ''' <summary>
    ''' Opens a popup on BackgroundWorkerPopup, which runs one at a time. If it is busy,
    ''' cancellation is requested, it is disposed, both control flags are reset and the new message
    ''' is dropped. An empty message only requests cancellation.
    ''' </summary>
    Private Sub DoPopup(msg As String)
        'open a popup form...
        If BackgroundWorkerPopup.IsBusy Then
            Call BackgroundWorkerPopup.CancelAsync()
            Call BackgroundWorkerPopup.Dispose()
            ' PLUS ALSO RETURN SAVEFLAG TO FALSE
            SAVEwithcontrol = False
            LOADwithcontrol = False
            Exit Sub
        End If
        If msg = "" Then
            Call BackgroundWorkerPopup.CancelAsync()
            Exit Sub
        End If
        BackgroundWorkerPopup.WorkerSupportsCancellation = True
        ' PopupMessage must be set before RunWorkerAsync because DoWork reads it from this shared
        ' field.
        PopupMessage = msg
        Call BackgroundWorkerPopup.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Runs on the worker thread and picks the form from PopupMessage. ShowDialog keeps the worker
    ''' busy until the popup closes, which is what the IsBusy check in DoPopup sees.
    ''' </summary>
    Private Sub BackgroundWorkerPopup_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorkerPopup.DoWork
        ' has to be through a delegate routine, so first pass in the values to global variables...
        Dim X, Y As Integer
        ' Each popup is placed from the main form's centre less 150, then adjusted by its own
        ' offset: at (100, 50) with size 1000 by 700, X = 450 and Y = 250.
        X = CInt(Me.Location.X + Me.Width / 2) - 150
        Y = CInt(Me.Location.Y + Me.Height / 2) - 150
        ' now call the popup...

        'I CAN ONLY ASSUME THAT POPUPS ARE CLOSED BEFORE NEW OPENS... 
        If PopupMessage = "HELPLOG!" Then
            FrmHELPLOG.X = X
            FrmHELPLOG.Y = Y
            FrmHELPLOG.ShowDialog()
        ElseIf PopupMessage = "LOAD!" Then
            FrmLoad.X = X - 100
            FrmLoad.Y = Y
            Call MyMarshalToForm("AddItemToListBox", "LOADING " & LOADfilename)
            FrmLoad.ShowDialog()
        ElseIf PopupMessage = "GETCURVE!" Then
            FrmGetCurve.X = X - 100
            FrmGetCurve.Y = Y - 250
            FrmGetCurve.ShowDialog()
        Else
            'unknown popup...
            MsgBox("POPUP FAILURE DUE TO " & PopupMessage, MsgBoxStyle.Critical)
        End If
        ' The result is marked cancelled however the popup ended.
        e.Cancel = True
        BackgroundWorkerPopup.Dispose()
        ' https://msdn.microsoft.com/en-us/library/system.componentmodel.backgroundworker.dowork(v=vs.110).aspx
        ' Don't call the Dispose method in the DoWork event handler.
    End Sub

    ''' <summary>
    ''' Nothing runs here when the worker finishes.
    ''' </summary>
    Private Sub BackgroundWorkerPopup_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorkerPopup.RunWorkerCompleted
    End Sub
End Class
