Imports System.IO
Imports GenericHid

''' <summary>PGFLASH: the file dialog, the S-record file check before a flash, and the progress window.</summary>
Public Class FlashTests
    Implements IClassFixture(Of Connected)
    Private ReadOnly program As Session

    Public Sub New(ByVal fixture As Connected)
        program = fixture.Program
    End Sub

    ''' <summary>
    ''' Each file gets a fresh GUID name in the temp folder, so no test reads another test's file.
    ''' </summary>
    Private Shared Function FlashFile(ByVal ParamArray lines As String()) As String
        Dim file As String = Path.Combine(Path.GetTempPath(), "ezpgt-flash-" & Guid.NewGuid().ToString("N") & ".S19")
        IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    <Fact>
    Public Sub BadLineStopsTheFlashAndTheTreesComeBackThenTheNextFlashShowsItsSteps()
        Dim main As FrmMain = program.Main
        program.DropFile(main.cmdButtonPGFLASH, FlashFile("S1130000000102030405060708090A0B0C0D0E0F74", "NOT AN S-RECORD"))
        program.WaitFor(Function() main.txtPopupMessage.Text.StartsWith("BAD LINE#2 IN ") AndAlso main.PanelPopupMessage.Visible, "the bad line")
        program.Ui(Sub() main.cmdPopupMessageOK.PerformClick())
        ' Dismissing the message and then waiting for the connection shows that the trees come
        ' back after the refused flash.
        program.WaitConnected()
        ' This second file passes the check and has a [BOOT160] line among its records, so the
        ' flash starts and opens the progress window.
        program.DropFile(main.cmdButtonPGFLASH, FlashFile("S00600004844521B", "[BOOT160]", "S1130000000102030405060708090A0B0C0D0E0F74", "S5030001FB", "S9030000FC"))
        Dim progress As FrmPGFLASH = CType(program.WaitForDialog(Function(f) TypeOf f Is FrmPGFLASH, "the progress window"), FrmPGFLASH)
        CancelTheFlash(progress)
    End Sub

    ''' <summary>Waits for the flash to reach the boot step, cancels it and resets the connection.</summary>
    Private Sub CancelTheFlash(ByVal progress As FrmPGFLASH)
        ' The flash is cancelled at the boot step; the state returning to 0 and the label reading
        ' STATE again mark the flash as ended, and the double-click resets the connection for the
        ' tests that follow.
        program.WaitFor(Function() progress.LstPGFLASH.Items.Contains("ACCESSING BOOT ..."), "the boot step in the progress window")
        Session.Answer(progress, "CANCEL")
        program.WaitFor(Function() MenuData.PGFLASHstate = 0 AndAlso program.Main.lblDebugState.Text.StartsWith("STATE"), "the cancelled flash")
        program.Ui(Sub() Session.Raise(program.Main.lblDebugState, "DoubleClick", EventArgs.Empty))
        program.WaitConnected()
    End Sub

    <Fact>
    Public Sub DialogRemembersTheChosenFileWithItsDateAndTheOthersWithTheirs()
        Directory.CreateDirectory(Session.DataFolder)
        Dim recent As String() = {"ZZ_0001.S19", "PG_0002.S19", "OTHER_0001.S19"}
        Dim machines As String() = {"M999", "M123", "M123"}
        For k As Integer = 0 To 2
            Dim file As String = Path.Combine(Session.DataFolder, recent(k))
            IO.File.WriteAllLines(file, {"S1130000000102030405060708090A0B0C0D0E0F74", "S9030000FC"})
            ' Three recent entries are set up with their machines; entry 0 gets a date in 2000
            ' that differs from its file's write time, and the others get their own file's time.
            SaveSetting("EZPGT2024", "FilesPGFLASH", "Recent" & k.ToString(), Session.StartupPath & "\DATA_DEFAULT\" & recent(k))
            SaveSetting("EZPGT2024", "FilesPGFLASH", "RecentM" & k.ToString(), machines(k))
            SaveSetting("EZPGT2024", "FilesPGFLASH", "RecentDate" & k.ToString(), CStr(If(k = 0, #1/1/2000#, IO.File.GetLastWriteTime(file))))
        Next
        ' The click is posted, and then the file dialog it opens is awaited.
        program.Post(Sub() program.Main.cmdButtonPGFLASH.PerformClick())
        Dim dialog As FrmFileOpen = CType(program.WaitForWindow("DRAG/DROP OR OPEN PGFLASH FILE"), FrmFileOpen)
        ' This machine's files come first.
        Assert.Equal({"PG_0002.S19", "OTHER_0001.S19", "ZZ_0001.S19"}, CType(dialog.Invoke(Function() {dialog.Button1.Text, dialog.Button2.Text, dialog.Button3.Text}), String()))
        ' Removed through its menu, a file's button goes.
        dialog.Invoke(Sub() Session.Raise(dialog.ContextMenuStrip2, "MouseClick", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)))
        ' The context menu's click removes the second button's file, OTHER_0001.S19, so its button
        ' must be hidden.
        Assert.False(CBool(dialog.Invoke(Function() dialog.Button2.Visible)))
        ' Choosing PG_0002.S19 starts the flash, which is then cancelled at its boot step.
        Session.Answer(dialog, "PG_0002.S19")
        CancelTheFlash(CType(program.WaitForDialog(Function(f) TypeOf f Is FrmPGFLASH, "the progress window"), FrmPGFLASH))
        ' The chosen file moves to entry 0, with its write time as the date, allowing one second
        ' of difference.
        Assert.Equal(IO.File.GetLastWriteTime(Path.Combine(Session.DataFolder, "PG_0002.S19")), CDate(GetSetting("EZPGT2024", "FilesPGFLASH", "RecentDate0")), TimeSpan.FromSeconds(1))
        ' The removed file leaves an empty entry.
        Assert.Equal({"", Session.StartupPath & "\DATA_DEFAULT\ZZ_0001.S19"}, {GetSetting("EZPGT2024", "FilesPGFLASH", "Recent1"), GetSetting("EZPGT2024", "FilesPGFLASH", "Recent2")})
        ' ZZ_0001.S19 keeps its 2000 date even though its file is newer.
        Assert.Equal(#1/1/2000#, CDate(GetSetting("EZPGT2024", "FilesPGFLASH", "RecentDate2")))
    End Sub
End Class
