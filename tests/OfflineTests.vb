Imports System.IO
Imports GenericHid

''' <summary>Offline mode: without an adapter, YES to the offer, a menu file dropped on LOAD builds the trees and a save file dropped next fills them, a value is edited, a bit toggled, and saved.</summary>
Public Class OfflineTests
    <Fact>
    Public Sub DroppedFilesAreEditedAndSavedOffline()
        ' The menu file must be in MENUFILES before the session starts, and fresh:=False below
        ' keeps the constructor from deleting that folder.
        Directory.CreateDirectory(Path.Combine(Session.StartupPath, "MENUFILES"))
        File.Copy(Path.Combine(Session.Root, "tests", "data", "M123V010.EZPGT"), Path.Combine(Session.StartupPath, "MENUFILES", "M123V010.EZPGT"), True)
        Using program As New Session(adapters:=Nothing, fresh:=False)
            Dim main As FrmMain = program.Main
            program.Ui(Sub() Session.Raise(main.lblMachineCode, "DoubleClick", EventArgs.Empty))
            program.WaitFor(Function() main.PanelPopupMessage.Visible AndAlso main.cmdPopupMessageYes.Visible, "the offline offer")
            program.Ui(Sub() main.cmdPopupMessageYes.PerformClick())
            program.DropFile(main.cmdButtonLoad, Session.StartupPath & "\MENUFILES\M123V010.EZPGT")
            ' State 200 together with a MAX SPEED node shows that the trees were built from the
            ' dropped menu file.
            program.WaitFor(Function() EZcalComms.EZCOMMSstate = 200 AndAlso Session.Node(main.TreeViewMainAdj, "MAX SPEED") IsNot Nothing, "the trees of the menu file")
            Dim saveFile As String = Path.Combine(Session.StartupPath, "OFFLINE.EZPGT.TXT")
            ' Address 0 gets 40, which the tree shows as 4.0. Address 2001 gets 5, the value the
            ' horn toggle changes later.
            File.WriteAllLines(saveFile, {"PGT=M123", "PGT=V010", "[EZcalProDATA]", "   0=40", "2001=5"})
            program.DropFile(main.cmdButtonLoad, saveFile)
            ' Also waits for the popup worker to finish, so the load is over before the edit
            ' starts.
            program.WaitFor(Function() EZcalComms.EZCOMMSstate >= 212 AndAlso Session.Node(main.TreeViewMainAdj, "MAX SPEED").Text.EndsWith(" 4.0") AndAlso Not main.BackgroundWorkerPopup.IsBusy, "the loaded value in the tree")
            program.Ui(Sub() main.cmdAdjustments.PerformClick())
            program.DoubleClick(main.TreeViewMainAdj, "MAX SPEED")
            program.WaitFor(Function() main.PanelNewAdjustment.Visible, "the editor")
            program.Ui(Sub()
                           ' 6.5 is stored raw as 65, as the saved line checked at the end shows.
                           main.AdjustmenttxtNew.Text = "6.5"
                           main.AdjustmentcmdButtonOK.PerformClick()
                       End Sub)
            program.WaitFor(Function() Session.Node(main.TreeViewMainAdj, "MAX SPEED").Text.EndsWith(" 6.5"), "the new value in the tree")
            program.Ui(Sub()
                           main.cmdSetups.PerformClick()
                           Session.Node(main.TreeViewMainSetups, "OPTIONS").Expand()
                       End Sub)
            program.DoubleClick(main.TreeViewMainSetups, "HORN")
            program.WaitFor(Function() Session.Node(main.TreeViewMainSetups, "HORN").Text.EndsWith(" OFF"), "the toggled horn bit")
            program.Ui(Sub() main.cmdButtonSave.PerformClick())
            ' Clicks the offered file button captioned QSAVEM123V010 rather than typing a name;
            ' the dialog gets 90 seconds to appear.
            Session.Answer(program.WaitForWindow("CREATE SAVELOAD FILE", 90), "QSAVEM123V010")
            Dim saved As String() = program.SavedFile("SAVE SUCCESSFUL")
            Assert.Contains("""MAX SPEED"",""6.5"",""65"",10", saved)
            ' The save marks the file as made without a controller.
            Assert.Contains("<<<<OFFLINE>>>>", saved)
            ' 2001 goes from the loaded 5 to 4, so the toggle cleared the lowest bit, 101 to 100
            ' in binary.
            Assert.Contains("2001=4", saved)
        End Using
    End Sub
End Class
