Imports GenericHid

''' <summary>Changing controller values from the trees: the min/max editor, the machine list, bit
''' toggles, hex entry and erase items, each written to the stand-in controller.</summary>
Public Class ValueChangeTests
    Implements IClassFixture(Of Connected)
    ''' <summary>
    ''' One Session is shared by every test in this class through the xUnit class fixture, so
    ''' controller values written by one test remain for the next.
    ''' </summary>
    Private ReadOnly program As Session
    Private ReadOnly main As FrmMain

    Public Sub New(ByVal fixture As Connected)
        program = fixture.Program
        main = program.Main
    End Sub

    ''' <summary>Shows a tree with its button and waits until the item shows a value.</summary>
    Private Sub ShowTree(ByVal button As Button, ByVal tree As TreeView, ByVal item As String)
        program.Ui(Sub() button.PerformClick())
        ' The trimmed node text differs from the bare item name only once a value has been
        ' appended, so the tree has been filled from the controller.
        program.WaitFor(Function() Session.Node(tree, item) IsNot Nothing AndAlso Session.Node(tree, item).Text.Trim() <> item, item & " with its value")
    End Sub

    Private Sub WaitForValue(ByVal address As Integer, ByVal value As Integer)
        ' Also waiting for NeedToChangeAValue to clear means no write is still pending when the
        ' next step runs.
        program.WaitFor(Function() MenuData.AddrValue(address) = value AndAlso Not EZcalComms.NeedToChangeAValue, "value " & value.ToString() & " at " & address.ToString())
    End Sub

    Private Sub OpenEditor(ByVal item As String, ByVal shown As String)
        ShowTree(main.cmdAdjustments, main.TreeViewMainAdj, item)
        program.DoubleClick(main.TreeViewMainAdj, item)
        program.WaitFor(Function() main.PanelNewAdjustment.Visible AndAlso main.AdjustmenttxtNew.Text = shown, "the editor for " & item)
    End Sub

    <Fact>
    Public Sub MinMaxEditorWritesTheNewValue()
        OpenEditor("MAX SPEED", "5.0")
        program.Ui(Sub()
                       main.AdjustmenttxtNew.Text = "6.5"
                       main.AdjustmentcmdButtonOK.PerformClick()
                   End Sub)
        ' The entered 6.5 is stored as 65 at address 0, which is one decimal place scaled by ten.
        WaitForValue(0, 65)
        program.WaitFor(Function() Session.Node(main.TreeViewMainAdj, "MAX SPEED").Text.EndsWith(" 6.5"), "the new value in the tree")
    End Sub

    <Fact>
    Public Sub MinMaxEditorRefusesValuesOutsideTheLimits()
        ' The value text starts at character 20 of the node label, so the editor is expected to
        ' show whatever an earlier test left there.
        OpenEditor("MAX SPEED", program.Ui(Function() Session.Node(main.TreeViewMainAdj, "MAX SPEED").Text.Substring(20)))
        program.Ui(Sub()
                       main.AdjustmenttxtNew.Text = "9.5"
                       main.AdjustmentcmdButtonOK.PerformClick()
                   End Sub)
        ' Because 9.5 is outside the limits, OK leaves the editor open instead of writing; Cancel
        ' then closes it, and AdjustmentState must be back to empty.
        Assert.True(program.Ui(Function() main.PanelNewAdjustment.Visible))
        program.Ui(Sub() main.AdjustmentcmdButtonCancel.PerformClick())
        Assert.Equal("", MenuData.AdjustmentState)
    End Sub

    <Fact>
    Public Sub ScaledEditorComparesTheValueInOneUnit()
        OpenEditor("RAMP TIME", "20")
        EZcalComms.NeedToChangeCausedBy = ""
        program.Ui(Sub()
                       main.AdjustmenttxtNew.Text = "20"
                       main.AdjustmentcmdButtonOK.PerformClick()
                   End Sub)
        ' Re-entering the shown 20 must not count as a change. Since 100 is stored as 20 at
        ' address 3, a shown 20 stands for a stored 4, so the two must be compared in one unit.
        Assert.Equal("", EZcalComms.NeedToChangeCausedBy)
        OpenEditor("RAMP TIME", "20")
        program.Ui(Sub()
                       main.AdjustmenttxtNew.Text = "100"
                       main.AdjustmentcmdButtonOK.PerformClick()
                   End Sub)
        WaitForValue(3, 20)
        program.WaitFor(Function() Session.Node(main.TreeViewMainAdj, "RAMP TIME").Text.EndsWith(" 100"), "the new value in the tree")
    End Sub

    <Fact>
    Public Sub LevelThreeCannotChangeALevelTwoItem()
        ShowTree(main.cmdAdjustments, main.TreeViewMainAdj, "IDLE SPEED")
        program.DoubleClick(main.TreeViewMainAdj, "IDLE SPEED")
        ' The refusal text is matched character for character, including the item name and the
        ' access level.
        program.WaitFor(Function() main.txtPopupMessage.Text = "IDLE SPEED CANNOT BE CHANGED AT ACCESS LEVEL 3)", "the refusal")
        Assert.False(program.Ui(Function() main.PanelNewAdjustment.Visible))
    End Sub

    ''' <summary>Opens the machine list on MACHINE TYPE and waits for its messages from the controller.</summary>
    Private Sub OpenMachineList()
        ShowTree(main.cmdAdjustments, main.TreeViewMainAdj, "MACHINE TYPE")
        program.DoubleClick(main.TreeViewMainAdj, "MACHINE TYPE")
        ' Waits for 3:TRUCK, the last of the four entries checked below, so the whole list from
        ' the controller has arrived.
        program.WaitFor(Function() main.PanelNewMachine.Visible AndAlso main.MachinelstMachine.Items.Contains("3:TRUCK"), "the machine list")
    End Sub

    <Fact>
    Public Sub MachineListWritesTheChosenEntry()
        OpenMachineList()
        Assert.Equal({"0:SCISSOR", "1:BOOM", "2:MAST", "3:TRUCK"}, program.Ui(Function() main.MachinelstMachine.Items.Cast(Of String)().ToArray()))
        program.Ui(Sub()
                       main.MachinelstMachine.SelectedItem = "3:TRUCK"
                       main.MachinecmdButtonOK.PerformClick()
                   End Sub)
        WaitForValue(4, 3)
        program.WaitFor(Function() Session.Node(main.TreeViewMainAdj, "MACHINE TYPE").Text.EndsWith(" 3=TRUCK"), "the new machine in the tree")
    End Sub

    <Fact>
    Public Sub MachineListWritesToItsOwnItemAfterAnotherItemIsClicked()
        OpenMachineList()
        ' Double-clicking MODEL while the machine list is open raises a message box; answering OK
        ' returns to the list.
        program.DoubleClick(main.TreeViewMainAdj, "MODEL")
        Session.Answer(program.WaitForMessageBox(), "OK")
        program.Ui(Sub()
                       main.MachinelstMachine.SelectedItem = "1:BOOM"
                       main.MachinecmdButtonOK.PerformClick()
                   End Sub)
        WaitForValue(4, 1)
        ' MODEL at address 5 keeps 7, so the chosen machine went only to MACHINE TYPE at address
        ' 4.
        Assert.Equal(7S, MenuData.AddrValue(5))
    End Sub

    <Fact>
    Public Sub BitItemToggles()
        ShowTree(main.cmdSetups, main.TreeViewMainSetups, "KEY CODE")
        ' OPTIONS is expanded so its HORN and LIGHTS nodes get their values; HORN starts ON.
        program.Ui(Sub() Session.Node(main.TreeViewMainSetups, "OPTIONS").Expand())
        program.WaitFor(Function() Session.Node(main.TreeViewMainSetups, "HORN").Text.EndsWith(" ON"), "the horn bit")
        program.DoubleClick(main.TreeViewMainSetups, "HORN")
        ' Toggling HORN leaves 4 at address 2001, and HORN and LIGHTS then both read OFF, so both
        ' bits come from that one byte.
        WaitForValue(2001, 4)
        program.WaitFor(Function() Session.Node(main.TreeViewMainSetups, "HORN").Text.EndsWith(" OFF") AndAlso Session.Node(main.TreeViewMainSetups, "LIGHTS").Text.EndsWith(" OFF"), "the toggled bit")
    End Sub

    <Fact>
    Public Sub HexEntryWritesFourBytes()
        ShowTree(main.cmdSetups, main.TreeViewMainSetups, "KEY CODE")
        ' Either key code is accepted because the timeout test may already have written 0BADF00D
        ' into the shared session.
        Assert.Matches("\$(12345678|0BADF00D)$", program.Ui(Function() Session.Node(main.TreeViewMainSetups, "KEY CODE").Text))
        program.DoubleClick(main.TreeViewMainSetups, "KEY CODE")
        Session.Answer(program.WaitForWindow("HEX ENTRY"), "OK", "CAFE0001")
        WaitForValue(2005, 1)
        ' CAFE0001 is split high byte first: CA=202, FE=254, 00=0 and 01=1 at addresses 2002 to
        ' 2005, so waiting on 2005 means the last byte is in.
        Assert.Equal({202S, 254S, 0S, 1S}, {MenuData.AddrValue(2002), MenuData.AddrValue(2003), MenuData.AddrValue(2004), MenuData.AddrValue(2005)})
    End Sub

    <Fact>
    Public Sub HexEntryIsWrittenWhenItsReplyTimesOut()
        ShowTree(main.cmdSetups, main.TreeViewMainSetups, "KEY CODE")
        ' The hex entry is made while the device is paused, so the write's reply can only time
        ' out.
        program.PauseDevice(Sub()
                                program.DoubleClick(main.TreeViewMainSetups, "KEY CODE")
                                Session.Answer(program.WaitForWindow("HEX ENTRY"), "OK", "0BADF00D")
                                ' The bytes 7 and 210 give 7*256+210 = 2002, the first address of
                                ' the key code.
                                program.WaitFor(Function() EZcalComms.MostRecentTransmitted.StartsWith(ChrW(2) & ChrW(7) & ChrW(210) & ChrW(4)), "the write to 2002 sent", False, 10)
                            End Sub)
        ' After the pause the last byte, 0D, lands at 2005, which shows that the timed-out write
        ' still completes.
        WaitForValue(2005, &HD)
        program.WaitFor(Function() Session.Node(main.TreeViewMainSetups, "KEY CODE").Text.EndsWith("$0BADF00D"), "the new key code in the tree")
    End Sub

    <Fact>
    Public Sub EraseItemClearsItsBytesAfterYes()
        ShowTree(main.cmdSetups, main.TreeViewMainSetups, "WORK TIME")
        ' Answering Yes clears the item's bytes; a 0 at 2008 and a WORK TIME of 0 confirm it.
        program.DoubleClick(main.TreeViewMainSetups, "ERASE WORKTIME")
        Session.Answer(program.WaitForMessageBox(), "Yes")
        WaitForValue(2008, 0)
        program.WaitFor(Function() Session.Node(main.TreeViewMainSetups, "WORK TIME").Text.EndsWith(" 0"), "the erased work time")
    End Sub

    <Fact>
    Public Sub CurrentReadingsCoverEveryOutput()
        program.Ui(Sub()
                       main.cmdDiagnostics.PerformClick()
                       Session.Node(main.TreeViewMainDiags, "OUTPUTS").Expand()
                   End Sub)
        ' Each output must show ON with its own current reading, 2.x for PUMP OUT and 3.x for
        ' VALVE OUT, so readings reach every output.
        program.WaitFor(Function() Session.Node(main.TreeViewMainDiags, "PUMP OUT").Text.Contains(" ON 2.") AndAlso
                            Session.Node(main.TreeViewMainDiags, "VALVE OUT").Text.Contains(" ON 3."), "both current readings")
    End Sub
End Class
