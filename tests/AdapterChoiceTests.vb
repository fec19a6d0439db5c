''' <summary>With two adapters plugged in, the program asks which one to use and connects to it.</summary>
Public Class AdapterChoiceTests
    <Fact>
    Public Sub ChosenAdapterOfTwoIsConnected()
        Using program As New Session("--two")
            Session.Answer(program.WaitForWindow("CHOOSE EZCAL MAX"), "2")
            program.WaitConnected()
            Assert.Contains("CONNECTED TO EZCAL MAX #2", program.DebugLines())
        End Using
    End Sub
End Class
