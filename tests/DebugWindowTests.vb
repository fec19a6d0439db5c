Imports GenericHid

''' <summary>TRICKS (FrmDebug): WRITE and READ of addresses and raw TX/RX frames, with hex fields
''' and the decode of their replies.</summary>
Public Class DebugWindowTests
    Implements IClassFixture(Of ConnectedWithFrameEntry), IDisposable
    Private ReadOnly program As Session
    Private ReadOnly window As FrmDebug

    Public Sub New(ByVal fixture As ConnectedWithFrameEntry)
        program = fixture.Program
        program.Ui(Sub() program.Main.cmdProgramDebug.PerformClick())
        window = CType(program.WaitForDialog(Function(f) TypeOf f Is FrmDebug, "the TRICKS window"), FrmDebug)
    End Sub

    ''' <summary>Closes the window again (it only hides), so that it is not open when the program ends.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        program.Ui(Sub() window.Close())
    End Sub

    ''' <summary>Types a command number (a key in CMD enables TX/RX) and data, clicks a button, and
    ''' returns TX and the decoded reply. The window waits 50 heartbeat ticks for a reply, which Mono
    ''' makes 1 ms each, so on NO REPLY it clicks again, as a user does.</summary>
    Private Function Send(ByVal button As Button, ByVal data As String, Optional ByVal command As String = Nothing) As String()
        For attempt As Integer = 1 To 5
            program.Ui(Sub()
                           If command IsNot Nothing Then
                               Session.Raise(window.txtCOMMAND, "KeyPress", New KeyPressEventArgs(command(0)))
                               window.txtCOMMAND.Text = command
                           End If
                           window.txtDATA.Text = data
                           button.PerformClick()
                       End Sub)
            program.WaitFor(Function() window.txtRX.Text.StartsWith("(") Or window.txtRX.Text = "NO REPLY", "the reply to " & data)
            If program.Ui(Function() window.txtRX.Text.StartsWith("(")) Then Exit For
        Next
        Return program.Ui(Function() {window.txtTX.Text, window.txtDecode.Text})
    End Function

    <Fact>
    Public Sub HexWriteStoresEachByteAndReadsBack()
        Assert.StartsWith("(8)02-03-E8-02-AB-CD-", Send(window.cmdWrite, "$3E8/2=$ABCD")(0))
        Dim written As String() = Send(window.cmdWrite, "$3E8/2=$1234")
        Assert.StartsWith("(8)02-03-E8-02-12-34-", written(0))
        Assert.Equal("W1000/2=18/52=4660", written(1))
        Assert.Equal({18S, 52S}, {MenuData.AddrValue(1000), MenuData.AddrValue(1001)})
        Assert.StartsWith("(6)01-03-E8-02-", Send(window.cmdRead, "1000/2")(0))
    End Sub

    <Fact>
    Public Sub RestoreRefusesAnAddressOutsideTheValues()
        program.WaitCloneFetched()
        IO.Directory.CreateDirectory(Session.DataFolder)
        IO.File.WriteAllLines(IO.Path.Combine(Session.DataFolder, "M123V010_PGTCLONE.TXT"), {"PGT=M123", "PGT=V010", "CLONEOK=YES", "A20000=1"})
        program.Ui(Sub() window.cmdRestore.PerformClick())
        program.WaitFor(Function() program.Main.txtPopupMessage.Text = "LOAD ERROR: INVALID ADDRESS AT LINE 4(A20000=1)!", "the refusal")
    End Sub

    <Fact>
    Public Sub ModelDumpReportsABadRangeAfterAVehicleChangeWithoutSendingIt()
        program.WaitFor(Function() MenuData.FetchMissingMessage >= 65535, "the message scan")
        Try
            program.Ui(Sub()
                           For Each key As Keys In {Keys.D, Keys.U, Keys.M, Keys.P, Keys.Enter}
                               Session.Raise(window.txtCOMMAND, "KeyDown", New KeyEventArgs(key))
                           Next
                           window.txtDATA.Text = "V3,5-2"
                           window.cmdTXRX.PerformClick()
                       End Sub)
            program.WaitFor(Function() PGTmodeldump.ModelDumpState = 2010 AndAlso window.cmdTXRX.BackColor = Drawing.Color.Red, "the fault")
            Assert.False(EZcalComms.lastDEBUGmessagetx.StartsWith("FAULT"))
        Finally
            ' A dump keeps the window in dump mode until the program starts again.
            program.Ui(Sub()
                           PGTmodeldump.ModelDumpState = 0
                           window.cmdRead.Enabled = True
                           window.cmdWrite.Enabled = True
                       End Sub)
            program.WaitConnected()
        End Try
    End Sub

    <Fact>
    Public Sub RawFrameTakesHexFields()
        Dim sent As String() = Send(window.cmdTXRX, "$3/$E8/$10", "1")
        Assert.StartsWith("(6)01-03-E8-10-", sent(0))
        Assert.StartsWith("(6)01-03-E8-0A-", Send(window.cmdTXRX, "$3/$E8/$A", "1")(0))
    End Sub
End Class
