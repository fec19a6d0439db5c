Imports GenericHid

''' <summary>The logged help: the list from a double-click on the help line, and CLEAR.</summary>
Public Class HelpLogTests
    Implements IClassFixture(Of Connected)
    ''' <summary>
    ''' The program comes from the Connected fixture, so one running session serves all the tests of
    ''' this class.
    ''' </summary>
    Private ReadOnly program As Session

    Public Sub New(ByVal fixture As Connected)
        program = fixture.Program
    End Sub

    ''' <summary>
    ''' Reads the list box on the log window's own thread through Invoke and casts the window to
    ''' FrmHELPLOG to reach it.
    ''' </summary>
    Private Function Listed(ByVal window As Form) As String()
        Return CType(window.Invoke(Function() CType(window, FrmHELPLOG).LstHelpLog.Items.Cast(Of String)().ToArray()), String())
    End Function

    <Fact>
    Public Sub HelpLineDoubleClickListsTheLogAndClearEmptiesIt()
        program.Ui(Sub() Session.Raise(program.Main.lblHelp, "DoubleClick", EventArgs.Empty))
        Dim window As Form = program.WaitForWindow("LOGGED HELP")
        Assert.Equal({"LOW BATTERY", "OVERLOAD (2/1)"}, Listed(window))
        Session.Answer(window, "CLEAR")
        ' Polls off the UI thread (onUi False), since Listed already invokes on the log window
        ' itself.
        program.WaitFor(Function() Listed(window).SequenceEqual({"HELPLOG IS EMPTY"}), "the cleared log", False)
        ' CLEAR must also zero the eight stored values at addresses 2500 to 2507, not only empty
        ' the list.
        Assert.True(Enumerable.Range(2500, 8).All(Function(a) MenuData.AddrValue(a) = 0))
        Session.Answer(window, "OK")
    End Sub
End Class

''' <summary>A help log ring with no empty cell is listed from its first cell.</summary>
Public Class FullHelpLogTests
    Implements IClassFixture(Of ConnectedWithFullHelpLog)
    Private ReadOnly program As Session

    Public Sub New(ByVal fixture As ConnectedWithFullHelpLog)
        program = fixture.Program
    End Sub

    <Fact>
    Public Sub SaveListsAFullRingFromItsFirstCell()
        Dim main As FrmMain = program.Main
        program.WaitCloneFetched()
        program.WaitHelpMessages()
        program.Ui(Sub() Session.Raise(main, "KeyDown", New KeyEventArgs(Keys.S Or Keys.Control)))
        Dim saved As String() = program.SavedFile("QSAVE SUCCESSFUL")
        Dim help As Integer = Array.IndexOf(saved, "[HELP]")
        ' Skip(help + 2) passes the [HELP] line and the line after it. Then come all eight cells,
        ' numbered 1 to 8 from the first, and the blank line that ends the section.
        Assert.Equal({"1:LOW BATTERY", "2:OVERLOAD (2/1)", "3:LOW BATTERY", "4:OVERLOAD (2/1)", "5:LOW BATTERY", "6:OVERLOAD (2/1)", "7:LOW BATTERY", "8:OVERLOAD (2/1)", ""},
                     saved.Skip(help + 2).Take(9))
    End Sub
End Class
