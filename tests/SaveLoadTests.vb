Imports System.IO
Imports GenericHid

''' <summary>SAVE and QSAVE to files, and LOAD of a save file: its checks, its change list, its writes.</summary>
Public Class SaveLoadTests
    Implements IClassFixture(Of Connected)
    Private ReadOnly program As Session
    Private ReadOnly main As FrmMain

    Public Sub New(ByVal fixture As Connected)
        program = fixture.Program
        main = program.Main
        ' xUnit builds a new instance for each test, so every test here waits for the clone fetch
        ' before it saves or loads.
        program.WaitCloneFetched()
    End Sub

    <Fact>
    Public Sub SaveWritesTheValuesAndLoggedHelpToTheChosenFile()
        ' Without the fetched texts, the [HELP] lines would hold MSG# placeholders instead of the
        ' log entries checked below.
        program.WaitHelpMessages()
        program.Ui(Sub() main.cmdButtonSave.PerformClick())
        ' Clicks the button captioned QSAVEM123V010 in the save dialog; no text is typed.
        Session.Answer(program.WaitForWindow("CREATE SAVELOAD FILE", 90), "QSAVEM123V010")
        Dim saved As String() = program.SavedFile("SAVE SUCCESSFUL")
        Assert.Equal({"PGT=M123", "PGT=V010"}, saved.Take(2))
        Assert.Contains("SNAPSHOT=EZPGT", saved)
        ' Each item line holds the name, the shown value and the raw value, so 50 shows as 5.0.
        Assert.Contains("""MAX SPEED"",""5.0"",""50"",10", saved)
        Assert.Contains("""MACHINE TYPE"",""2=MAST"",""2"",13", saved)
        Dim help As Integer = Array.IndexOf(saved, "[HELP]")
        ' The line right after [HELP] is NO FAULTS, then the numbered log follows, as in the
        ' full-ring test that skips two lines after [HELP].
        Assert.Equal({"NO FAULTS", "1:LOW BATTERY", "2:OVERLOAD (2/1)"}, saved.Skip(help + 1).Take(3))
        Dim data As Integer = Array.IndexOf(saved, "[EZcalProDATA]")
        ' MODEL and CUST come first, then each address right-aligned to four characters.
        Assert.Equal({"MODEL=5", "CUST=6", "   0=50", "   1=3", "   2=32"}, saved.Skip(data + 1).Take(5))
    End Sub

    <Fact>
    Public Sub SaveDialogOffersEachRecentFileOnce()
        ' Nine recent files are set, where k = 3 uses the QSAVEM123V010 name without the
        ' .EZPGT.TXT ending the others have; the dialog must still show no caption twice.
        For k As Integer = 0 To 8
            SaveSetting("EZPGT2024", "FilesSAVELOAD", "Recent" & k.ToString(), Session.StartupPath & "\DATA_DEFAULT\" & If(k = 3, "QSAVEM123V010", "RECENT" & k.ToString() & ".EZPGT.TXT"))
            SaveSetting("EZPGT2024", "FilesSAVELOAD", "RecentM" & k.ToString(), "M123")
        Next
        program.Ui(Sub() main.cmdButtonSave.PerformClick())
        Dim dialog As Form = program.WaitForWindow("CREATE SAVELOAD FILE", 90)
        ' Reads the captions on the dialog's thread, leaving out hidden buttons and CREATE FILE.
        Dim offered As String() = CType(dialog.Invoke(Function() Session.AllControls(dialog).OfType(Of Button)().Where(Function(b) b.Visible AndAlso b.Text <> "CREATE FILE").Select(Function(b) b.Text).ToArray()), String())
        ' Closed without choosing, so nothing is saved.
        dialog.Invoke(Sub() dialog.Close())
        Assert.Equal(offered.Distinct(), offered)
    End Sub

    <Fact>
    Public Sub CtrlSQuickSavesWithoutADialog()
        program.Ui(Sub() Session.Raise(main, "KeyDown", New KeyEventArgs(Keys.S Or Keys.Control)))
        Dim saved As String() = program.SavedFile("QSAVE SUCCESSFUL")
        Assert.Contains("SNAPSHOT=EZPGT(QSAVE)", saved)
        Assert.Contains("[EZcalProEND]", saved)
    End Sub

    ''' <summary>Writes a save file in the data folder and returns its name as the program writes it.</summary>
    Private Function WriteSaveFile(ByVal ParamArray lines As String()) As String
        ' Eight uppercase hex digits of a new GUID keep each written file name apart.
        Dim name As String = "LOAD" & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpper() & ".EZPGT.TXT"
        Directory.CreateDirectory(Session.DataFolder)
        IO.File.WriteAllLines(Path.Combine(Session.DataFolder, name), lines)
        ' The file is written through Path.Combine, but the name is returned with backslashes
        ' under StartupPath, the form the recent-file settings hold.
        Return Session.StartupPath & "\DATA_DEFAULT\" & name
    End Function

    <Fact>
    Public Sub LoadListsEveryChangedByteAndWritesTheChanges()
        Dim file As String = WriteSaveFile("PGT=M123", "PGT=V010", "", "[EZcalProDATA]", "MODEL=5", "CUST=6", "   0=40", "   1=3", "   2=33", "   5=7", "[EZcalProEND]")
        ' Registered as the newest recent file, so the open dialog offers a button captioned with
        ' its name.
        SaveSetting("EZPGT2024", "FilesSAVELOAD", "Recent0", file)
        SaveSetting("EZPGT2024", "FilesSAVELOAD", "RecentM0", "M123")
        program.Post(Sub() main.cmdButtonLoad.PerformClick())
        Session.Answer(program.WaitForWindow("DRAG/DROP OR OPEN SAVELOAD FILE"), file.Substring(file.LastIndexOf("\") + 1))
        Dim load As FrmLoad = CType(program.WaitForDialog(Function(f) TypeOf f Is FrmLoad, "the load list"), FrmLoad)
        Dim listed As String() = CType(load.Invoke(Function() load.LstLoad.Items.Cast(Of String)().ToArray()), String())
        ' Address 0 goes from 50 to 40, shown as 5.0 to 4.0; address 2 goes from 32 to 33, shown
        ' as 800rpm to 801rpm.
        Assert.Contains("MAX SPEED CHANGES FROM 5.0  TO 4.0 ", listed)
        Assert.Contains("IDLE SPEED CHANGES FROM 800rpm TO 801rpm", listed)
        Session.Answer(load, "LOAD")
        ' Two values are written: addresses 1 and 5 already hold 3 and 7, so only addresses 0 and
        ' 2 change.
        program.WaitFor(Function() main.txtPopupMessage.Text = "WRITTEN 2 VALUES TO CONTROLLER", "the load to finish")
        program.WaitConnected()
        program.WaitFor(Function() MenuData.AddrValue(0) = 40 AndAlso MenuData.AddrValue(2) = 33, "the loaded values read back")
    End Sub

    ''' <summary>Drops a save file on LOAD and returns the change list window.</summary>
    Private Function DropLoad(ByVal ParamArray lines As String()) As FrmLoad
        ' Waits for the last load's popup worker to finish before the next drop.
        program.WaitFor(Function() Not main.BackgroundWorkerPopup.IsBusy, "the previous load to close")
        program.DropFile(main.cmdButtonLoad, WriteSaveFile(lines))
        Return CType(program.WaitForDialog(Function(f) TypeOf f Is FrmLoad, "the load list"), FrmLoad)
    End Function

    Private Sub WaitForListed(ByVal load As FrmLoad, ByVal line As String)
        ' The list is read through Invoke on the load window, so the condition runs off the UI
        ' thread.
        program.WaitFor(Function() CBool(load.Invoke(Function() load.LstLoad.Items.Contains(line))), line, False)
    End Sub

    <Fact>
    Public Sub LoadWritesNoSpecialAddressThatItsListLeavesOut()
        ' CANCEL keeps the model: the standard address is left with it, the rest is written.
        Dim load As FrmLoad = DropLoad("PGT=M123", "PGT=V010", "[EZcalProDATA]", "MODEL=5", "CUST=6", "   3=21", "   5=8", "2000=2")
        WaitForListed(load, "MODEL NEEDS TO BE UPDATED FIRST - OK TO DO THIS ...")
        Session.Answer(load, "CANCEL")
        WaitForListed(load, "IGNORING CHANGED MODEL!")
        Session.Answer(load, "LOAD")
        program.WaitFor(Function() main.txtPopupMessage.Text = "WRITTEN 1 VALUES TO CONTROLLER", "the load to finish")
        program.WaitConnected()
        ' Only address 3 changed. Address 5, the model, stays 7 after CANCEL, and 2000 stays 1, so
        ' one value was written.
        Assert.Equal({21S, 7S, 1S}, {MenuData.AddrValue(3), MenuData.AddrValue(5), MenuData.AddrValue(2000)})
        ' The model is written first; the customer address, which the file gives no value, is left.
        load = DropLoad("PGT=M123", "PGT=V010", "[EZcalProDATA]", "MODEL=5", "CUST=6", "   5=8")
        WaitForListed(load, "MODEL NEEDS TO BE UPDATED FIRST - OK TO DO THIS ...")
        Session.Answer(load, "LOAD")
        program.WaitFor(Function() main.txtPopupMessage.Text.StartsWith("NOTHING TO CHANGE FROM LOAD"), "the model written")
        program.WaitConnected()
        ' Address 5 now holds 8, and address 6, CUST in the file, keeps 3.
        Assert.Equal({8S, 3S}, {MenuData.AddrValue(5), MenuData.AddrValue(6)})
        ' Puts the model back to 7 for the other tests of the shared fixture.
        Session.Answer(DropLoad("PGT=M123", "PGT=V010", "[EZcalProDATA]", "   5=7"), "LOAD")
        program.WaitFor(Function() MenuData.AddrValue(5) = 7 AndAlso Not main.BackgroundWorkerPopup.IsBusy, "the model back")
        program.WaitConnected()
    End Sub

    <Fact>
    Public Sub SaveKeepsADotInTheFolderOfTheChosenFile()
        Dim folder As String = Path.Combine(Session.StartupPath, "SAVE.DIR")
        Directory.CreateDirectory(folder)
        ' The recent entry points into SAVE.DIR, a folder whose name holds a dot.
        SaveSetting("EZPGT2024", "FilesSAVELOAD", "Recent0", Session.StartupPath & "\SAVE.DIR\DOTTED")
        SaveSetting("EZPGT2024", "FilesSAVELOAD", "RecentM0", "M123")
        program.Ui(Sub() main.cmdButtonSave.PerformClick())
        Session.Answer(program.WaitForWindow("CREATE SAVELOAD FILE", 90), "DOTTED")
        program.WaitFor(Function() main.txtPopupMessage.Text.StartsWith("SAVE SUCCESSFUL") AndAlso main.PanelPopupMessage.Visible, "the save", True, 90)
        ' The popup's second line is the saved file's name.
        Dim saved As String = program.Ui(Function() main.txtPopupMessage.Text).Split({vbCrLf}, StringSplitOptions.None)(1)
        program.Ui(Sub() main.cmdPopupMessageOK.PerformClick())
        Assert.StartsWith("DOTTED", saved)
        ' The file lands inside SAVE.DIR, so the dot in the folder name was not taken as the start
        ' of an extension.
        Assert.True(File.Exists(Path.Combine(folder, saved)))
    End Sub

    <Fact>
    Public Sub LoadRefusesBadFilesBeforeWritingAnything()
        ' Line numbers in the messages count from 1. Wrong-controller and missing-PGT errors name
        ' the line of [EZcalProDATA], and value and address errors name the line that holds them.
        ' PGT=M12 is refused rather than matched as part of M123.
        Dim cases As New Dictionary(Of String(), String) From {
            {{"PGT=M999", "PGT=V010", "[EZcalProDATA]", "   0=41"}, "LOAD ERROR: WRONG CONTROLLER M999V010<>M123V010 AT LINE 3"},
            {{"PGT=M123", "PGT=V010", "[EZcalProDATA]", "   0=abc"}, "LOAD ERROR: INVALID VALUE AT LINE 4(   0=abc)!"},
            {{"PGT=M123", "[EZcalProDATA]", "   0=41"}, "LOAD ERROR: NO PGT=M/V DATA AT LINE 2"},
            {{"PGT=M123", "PGT=V010", "A2000=1"}, "LOAD ERROR: USE CTRL-LOAD FOR CLONE FILES!"},
            {{"PGT=M123", "PGT=V010", "[EZcalProDATA]", "12000=1"}, "LOAD ERROR: INVALID ADDRESS AT LINE 4(12000=1)!"},
            {{"PGT=M12", "PGT=V010", "[EZcalProDATA]", "   0=41"}, "LOAD ERROR: WRONG CONTROLLER M12V010<>M123V010 AT LINE 3"},
            {{"PGT=M123", "PGT=V010", "[EZcalProDATA]", "   0=40000"}, "LOAD ERROR: INVALID VALUE AT LINE 4(   0=40000)!"}}
        For Each bad As KeyValuePair(Of String(), String) In cases
            Dim file As String = WriteSaveFile(bad.Key)
            program.WaitFor(Function() Not main.BackgroundWorkerPopup.IsBusy, "the previous load to close")
            program.DropFile(main.cmdButtonLoad, file)
            ' Each case's popup text is waited for before the next file is dropped.
            program.WaitFor(Function() main.txtPopupMessage.Text = bad.Value, bad.Value)
        Next
        ' Three cases carry 0=41, and none of them may have reached the controller.
        Assert.NotEqual(41S, MenuData.AddrValue(0))
    End Sub
End Class
