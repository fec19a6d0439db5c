Imports GenericHid

''' <summary>LEVEL: the four-digit code goes to the controller's code screen, digit by digit.</summary>
Public Class AccessLevelTests
    Implements IClassFixture(Of Connected)
    Private ReadOnly program As Session
    Private ReadOnly main As FrmMain

    Public Sub New(ByVal fixture As Connected)
        program = fixture.Program
        main = program.Main
    End Sub

    ''' <summary>
    ''' Counts the debug lines that are exactly the level report, leading line break included, so a
    ''' line that only contains that text is not counted; the fixture's one session serves the whole
    ''' class, so callers compare against a count taken earlier.
    ''' </summary>
    Private Function Reports(ByVal level As Integer) As Integer
        Return program.DebugLines().Where(Function(l) l = vbCrLf & "CONTROLLER IS AT ACCESS LEVEL " & level.ToString()).Count()
    End Function

    Private Sub EnterCode(ByVal code As String)
        ' The click is posted, and then the ACCESS LEVEL window it opens is awaited and answered
        ' with OK and the code.
        program.Post(Sub() main.cmdAccessLevel.PerformClick())
        Session.Answer(program.WaitForWindow("ACCESS LEVEL"), "OK", code)
    End Sub

    <Fact>
    Public Sub ControllerGrantsTheLevelOfItsCodeOnly()
        ' The test expects 1234 to grant nothing: the program reads the level back, finds it still
        ' 3, and logs one more level-3 report than before.
        Dim before As Integer = Reports(3)
        EnterCode("1234")
        program.WaitFor(Function() Reports(3) > before, "the level read back after an unknown code")
        Assert.Equal("LEVEL 3", program.Ui(Function() main.cmdAccessLevel.Text))
        EnterCode("1275")
        ' Reports(1) = 1 expects this to be the first level-1 report of the session.
        program.WaitFor(Function() main.cmdAccessLevel.Text = "LEVEL 1" AndAlso Reports(1) = 1, "level 1")
        program.Ui(Sub() main.cmdAdjustments.PerformClick())
        program.WaitFor(Function() Session.Node(main.TreeViewMainAdj, "IDLE SPEED").Text.EndsWith(" 800rpm"), "the idle speed")
        program.DoubleClick(main.TreeViewMainAdj, "IDLE SPEED")
        program.WaitFor(Function() main.PanelNewAdjustment.Visible AndAlso main.AdjustmenttxtNew.Text = "800", "the editor now allowed")
        program.Ui(Sub() main.AdjustmentcmdButtonCancel.PerformClick())
    End Sub

    <Fact>
    Public Sub CodeMustBeFourDigits()
        EnterCode("12a4")
        program.WaitFor(Function() main.txtPopupMessage.Text = "INVALID CODE 12a4" & vbCrLf & "(MUST BE FOUR DIGITS)", "the refusal")
    End Sub
End Class
