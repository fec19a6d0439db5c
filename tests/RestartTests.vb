Imports System.IO

''' <summary>Program end and the next start: the EXPAND file and the menu file's messages are kept,
''' and the next start reads the menu file instead of fetching and restores the shown tree with its branches as they were left.</summary>
Public Class RestartTests
    ''' <summary>The first run, in a test process of its own as a real restart has: SETUPS shown, its branches collapsed, the program closed.</summary>
    Public Class FirstRun
        <Fact>
        Public Sub LeavesSetupsShownWithItsBranchesCollapsed()
            Using first As New Session()
                first.WaitConnected()
                first.Ui(Sub()
                             first.Main.cmdSetups.PerformClick()
                             For Each tree As TreeView In {first.Main.TreeViewMainDiags, first.Main.TreeViewMainAdj, first.Main.TreeViewMainSetups, first.Main.TreeViewMainCals, first.Main.TreeViewMainDebug}
                                 tree.CollapseAll()
                             Next
                         End Sub)
            End Using
        End Sub
    End Class

    <Fact>
    Public Sub NextStartReadsTheMenuFileAndRestoresTheTrees()
        Dim tests As String = GetType(FirstRun).Assembly.Location
        Using firstRun As Process = Process.Start(New ProcessStartInfo("mono", String.Join(" ", {Path.Combine(Path.GetDirectoryName(tests), "xunit.console.exe"), tests, "-class", GetType(FirstRun).FullName, "-noappdomain"}.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False})
            firstRun.WaitForExit()
            Assert.Equal(0, firstRun.ExitCode)
        End Using
        Assert.Contains("DEFAULT=SETUPS", File.ReadAllLines(Path.Combine(Session.DataFolder, "M123V010.EXPAND")))
        Assert.Contains("[MESSAGES]", File.ReadAllLines(Path.Combine(Session.StartupPath, "MENUFILES", "M123V010.EZPGT")))

        Using second As New Session(fresh:=False)
            second.WaitConnected()
            Dim lines As List(Of String) = second.DebugLines()
            Assert.DoesNotContain(lines, Function(l) l.StartsWith("FETCHING MENUS"))
            Assert.Contains(lines, Function(l) l.StartsWith("READING MENUFILE"))
            second.WaitFor(Function() second.Main.TreeViewMainSetups.Visible AndAlso Not Session.Node(second.Main.TreeViewMainSetups, "OPTIONS").IsExpanded, "the restored tree")
        End Using
    End Sub
End Class
