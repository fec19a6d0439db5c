''' <summary>The program's own start with no adapter plugged in.</summary>
Public Class StartTests
    <Fact>
    Public Sub StartsWithoutAdapterAndReportsIt()
        ' Saved before the session starts, so the program reads SLOW at startup for the label
        ' check.
        SaveSetting("EZPGT2024", "Startup", "Speed", "SLOW")
        ' Nothing is passed for the adapter, so connecting must fail and the program must report
        ' it.
        Using program As New Session(Nothing)
            program.WaitFor(Function() program.Main.txtPopupMessage.Text = "COULD NOT CONNECT TO EZCAL MAX" AndAlso program.Main.PanelPopupMessage.Visible, "the popup")
            Assert.Equal("SPEED:SLOW", program.Ui(Function() program.Main.lblSpeed.Text))
            program.WaitFor(Function() program.Main.Text.EndsWith("(not connected)"), "the title")
        End Using
    End Sub
End Class
