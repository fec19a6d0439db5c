''' <summary>With two adapters plugged in, the program asks which one to use, and connects to it.</summary>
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

''' <summary>With two adapters plugged in, the program takes the one that the ComPorts setting names without asking.</summary>
Public Class AdapterSettingTests
    <Fact>
    Public Sub ComPortsSettingPicksTheAdapterWithoutAsking()
        SaveSetting("EZPGT2024", "Startup", "ComPorts", "EZCAL2")
        Try
            Using program As New Session("--two")
                program.WaitConnected()
                Assert.Contains("CONNECTED TO EZCAL MAX #2", program.DebugLines())
                Assert.False(program.Ui(Function() Application.OpenForms.OfType(Of GenericHid.FrmEZCALMAXchoose)().Any()))
            End Using
        Finally
            DeleteSetting("EZPGT2024", "Startup", "ComPorts")
        End Try
    End Sub
End Class
