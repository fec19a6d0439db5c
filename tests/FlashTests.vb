Imports System.IO
Imports GenericHid

''' <summary>PGFLASH: the S-record file check before a flash, and the progress window.</summary>
Public Class FlashTests
    Implements IClassFixture(Of Connected)
    Private ReadOnly program As Session

    Public Sub New(ByVal fixture As Connected)
        program = fixture.Program
    End Sub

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
        program.WaitConnected()
        program.DropFile(main.cmdButtonPGFLASH, FlashFile("S1130000000102030405060708090A0B0C0D0E0F74", "S9030000FC"))
        Dim progress As FrmPGFLASH = CType(program.WaitForDialog(Function(f) TypeOf f Is FrmPGFLASH, "the progress window"), FrmPGFLASH)
        program.WaitFor(Function() progress.LstPGFLASH.Items.Contains("ACCESSING BOOT ..."), "the boot step in the progress window")
        Session.Answer(progress, "CANCEL")
        program.WaitFor(Function() MenuData.PGFLASHstate = 0, "the cancelled flash")
        program.Ui(Sub() Session.Raise(main.lblDebugState, "DoubleClick", EventArgs.Empty))
        program.WaitConnected()
    End Sub
End Class
