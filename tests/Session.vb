Imports System.IO
Imports System.Reflection
Imports System.Threading

''' <summary>
''' One run of the program as its users start it: My.Application on a UI thread of its own, with
''' the HID stand-in's folder pointed at a fresh folder where the device stand-in (stubs/ezcal-start)
''' plugs in zero, one or two adapters. Tests act on the running forms from their own thread through
''' Ui/Post, and wait for what the program's own timers and workers do.
''' </summary>
Public NotInheritable Class Session
    Implements IDisposable

    Public Shared ReadOnly Root As String = FindRoot()
    Public Shared ReadOnly StartupPath As String = Path.GetDirectoryName(GetType(GenericHid.FrmMain).Assembly.Location)
    Public Shared ReadOnly DataFolder As String = Path.Combine(StartupPath, "DATA_DEFAULT")
    Public ReadOnly HidFolder As String = Path.Combine(Path.GetTempPath(), "ezpgt-test-" & Guid.NewGuid().ToString("N"))
    Friend Main As GenericHid.FrmMain
    Private Device As Process

    ''' <summary>adapters: Nothing for no adapter, "" for one EZcal Max, or an ezcal-start option;
    ''' changes: lines that replace the lines of controller.txt starting with the same two words.</summary>
    Public Sub New(Optional ByVal adapters As String = "", Optional ByVal fresh As Boolean = True, Optional ByVal changes As String() = Nothing)
        If fresh Then
            For Each folder As String In {"MENUFILES", "DATA_DEFAULT"}
                If Directory.Exists(Path.Combine(StartupPath, folder)) Then Directory.Delete(Path.Combine(StartupPath, folder), True)
            Next
        End If
        Environment.SetEnvironmentVariable("EZPGT_HID_DIR", HidFolder)
        Directory.CreateDirectory(HidFolder)
        Try
            If adapters IsNot Nothing Then PlugIn(adapters, changes)
            Start()
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>Without a handler, Mono's Windows Forms shows its exception dialog, and ends the test
    ''' process when that raises again (a drop-down's window made for the closed main window as the
    ''' program ends does); such exceptions are written out instead.</summary>
    Shared Sub New()
        AddHandler Application.ThreadException, Sub(sender, e) Console.WriteLine(e.Exception)
    End Sub

    Private Shared Function FindRoot() As String
        Dim folder As String = Path.GetDirectoryName(GetType(Session).Assembly.Location)
        While Not File.Exists(Path.Combine(folder, "stubs", "ezcal-start"))
            folder = Path.GetDirectoryName(folder)
        End While
        Return folder
    End Function

    Private Sub PlugIn(ByVal adapters As String, ByVal changes As String())
        Dim info As New ProcessStartInfo("setsid", "bash """ & Path.Combine(Root, "stubs", "ezcal-start") & """ " & adapters) With {.UseShellExecute = False}
        info.EnvironmentVariables("EZPGT_HID_DIR") = HidFolder
        If changes IsNot Nothing Then
            Dim content As String = HidFolder & ".txt"
            File.WriteAllLines(content, File.ReadAllLines(Path.Combine(Root, "stubs", "EzcalDevice", "controller.txt")).Select(
                Function(line) If(changes.FirstOrDefault(Function(c) String.Join(" ", c.Split(" "c).Take(2)) = String.Join(" ", line.Split(" "c).Take(2))), line)))
            info.EnvironmentVariables("EZPGT_CONTROLLER") = content
        End If
        Device = Process.Start(info)
        Dim nodes As Integer = If(adapters = "--two", 2, 1)
        WaitFor(Function() Directory.GetFileSystemEntries(HidFolder).Length >= nodes, "the adapter stand-in", False)
    End Sub

    ''' <summary>Starts the program: My.Application makes FrmMain, loads and shows it. A test process
    ''' starts it once: under Mono the message loop runs on after the main window closes inside a
    ''' nested DoEvents (which takes the quit message), and a second UI thread beside it misses wake-ups.</summary>
    Public Sub Start()
        Dim uiThread As New Thread(Sub() GenericHid.My.MyProject.Application.Run(New String() {}))
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.IsBackground = True
        uiThread.Start()
        WaitFor(Function()
                    Main = Application.OpenForms.OfType(Of GenericHid.FrmMain)().FirstOrDefault(Function(f) Not f.IsDisposed)
                    Return Main IsNot Nothing AndAlso Main.IsHandleCreated
                End Function, "the main window", False)
    End Sub

    ''' <summary>Closes the main window as the user does and waits for the program to end.</summary>
    Public Sub Close()
        If Main Is Nothing Then Return
        Dim closing As GenericHid.FrmMain = Main
        Post(Sub() closing.Close())
        WaitFor(Function() closing.IsDisposed, "the program to close", False)
        Main = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Close()
        Finally
            If Device IsNot Nothing AndAlso Not Device.HasExited Then
                Process.Start("kill", "-TERM -- -" & Device.Id.ToString()).WaitForExit()
                Device.WaitForExit(10000)
            End If
            If Directory.Exists(HidFolder) Then Directory.Delete(HidFolder, True)
            File.Delete(HidFolder & ".txt")
        End Try
    End Sub

    ''' <summary>Pauses the stand-in controller (SIGSTOP) while during runs and for a second after it,
    ''' then lets it go on (SIGCONT): the requests sent meanwhile are answered late, after their time-out.</summary>
    Public Sub PauseDevice(Optional ByVal during As Action = Nothing)
        Process.Start("pkill", "-STOP -g " & Device.Id.ToString() & " -f EzcalDevice.exe").WaitForExit()
        Try
            If during IsNot Nothing Then during()
            Thread.Sleep(1000)
        Finally
            Process.Start("pkill", "-CONT -g " & Device.Id.ToString() & " -f EzcalDevice.exe").WaitForExit()
        End Try
    End Sub

    ''' <summary>Runs on the UI thread and waits for it.</summary>
    Public Function Ui(Of T)(ByVal f As Func(Of T)) As T
        Return CType(Main.Invoke(f), T)
    End Function

    Public Sub Ui(ByVal a As Action)
        Main.Invoke(a)
    End Sub

    ''' <summary>Queues on the UI thread without waiting, for actions that open a modal window.</summary>
    Public Sub Post(ByVal a As Action)
        Main.BeginInvoke(a)
    End Sub

    Public Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal what As String, Optional ByVal onUi As Boolean = True, Optional ByVal seconds As Integer = 60)
        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        Do
            If If(onUi, Ui(condition), condition()) Then Return
            If Date.Now > deadline Then Throw New TimeoutException("waited " & seconds.ToString() & " s for " & what & OpenMessageBoxes())
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>The texts of the open message boxes, to tell why a wait ran out.</summary>
    Private Shared Function OpenMessageBoxes() As String
        Dim texts As String = ""
        Try
            For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList().Where(Function(f) f.GetType().Name = "MessageBoxForm")
                texts &= " [message box: " & String.Join(" ", box.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) CStr(f.GetValue(box)))) & "]"
            Next
        Catch ex As InvalidOperationException
        End Try
        Return texts
    End Function

    ''' <summary>Waits until the comms reach the steady data fetch with the trees filled.</summary>
    Public Sub WaitConnected()
        WaitFor(Function() GenericHid.EZcalComms.EZCOMMSstate >= 210 AndAlso Main.TreeViewMainDiags.Nodes.Count > 0, "the connection and the trees", True, 90)
    End Sub

    ''' <summary>Waits until the background clone fetch has read every block (SAVE and LOAD wait for it).</summary>
    Public Sub WaitCloneFetched()
        WaitFor(Function() GenericHid.PGTclonedata.CloneDataMaxAllFetched AndAlso Not (GenericHid.PGTclonedata.CloneFetchState > 0 And GenericHid.PGTclonedata.CloneFetchState < 100), "the clone fetch", False, 90)
    End Sub

    ''' <summary>Waits until the texts of the stand-in's logged help (messages 33029 and 33036) are fetched.</summary>
    Public Sub WaitHelpMessages()
        WaitFor(Function() {33029, 33036}.All(Function(i) Not GenericHid.PGTmenus.GetAMessage(i).StartsWith("MSG#")), "the logged help messages")
    End Sub

    ''' <summary>Waits for an open window with this title (on any thread) and returns it.</summary>
    Public Function WaitForWindow(ByVal title As String, Optional ByVal seconds As Integer = 30) As Form
        Return WaitForDialog(Function(f) CStr(f.Invoke(Function() f.Text)) = title, "window " & title, seconds)
    End Function

    ''' <summary>Waits for a message box (MsgBox or MessageBox) to open and returns it.</summary>
    Public Function WaitForMessageBox() As Form
        Return WaitForDialog(Function(f) f.GetType().Name = "MessageBoxForm", "a message box")
    End Function

    Public Function WaitForDialog(ByVal match As Func(Of Form, Boolean), ByVal what As String, Optional ByVal seconds As Integer = 30) As Form
        Dim found As Form = Nothing
        WaitFor(Function()
                    Try
                        found = Application.OpenForms.Cast(Of Form)().ToList().FirstOrDefault(Function(f) Not f.IsDisposed AndAlso f.Visible AndAlso match(f))
                    Catch ex As InvalidOperationException
                    End Try
                    Return found IsNot Nothing
                End Function, what, False, seconds)
        Return found
    End Function

    ''' <summary>In a window found by WaitForWindow: types into its first text box when text is given,
    ''' then clicks the button whose caption is button.</summary>
    Public Shared Sub Answer(ByVal window As Form, ByVal button As String, Optional ByVal text As String = Nothing)
        window.Invoke(Sub()
                          Dim all As List(Of Control) = AllControls(window)
                          If text IsNot Nothing Then all.OfType(Of TextBox)().First().Text = text
                          all.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "").Equals(button, StringComparison.OrdinalIgnoreCase)).PerformClick()
                      End Sub)
    End Sub

    Public Shared Function AllControls(ByVal parent As Control) As List(Of Control)
        Dim all As New List(Of Control)
        For Each c As Control In parent.Controls
            all.Add(c)
            all.AddRange(AllControls(c))
        Next
        Return all
    End Function

    ''' <summary>Raises a control's event the way Windows Forms does, through its On... method.</summary>
    Public Shared Sub Raise(ByVal target As Object, ByVal eventName As String, ByVal args As EventArgs)
        target.GetType().GetMethod("On" & eventName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public, Nothing, {args.GetType()}, Nothing).Invoke(target, {args})
    End Sub

    ''' <summary>Drops a file on a control, as a drag from the file manager does.</summary>
    Public Sub DropFile(ByVal target As Control, ByVal file As String)
        Ui(Sub() Raise(target, "DragDrop", New DragEventArgs(New DataObject(DataFormats.FileDrop, {file}), 0, 0, 0, DragDropEffects.Move, DragDropEffects.Move)))
    End Sub

    ''' <summary>The node of a tree whose text starts with name, searched through all levels.</summary>
    Public Shared Function Node(ByVal tree As TreeView, ByVal name As String) As TreeNode
        Return AllNodes(tree.Nodes).FirstOrDefault(Function(n) n.Text.StartsWith(name))
    End Function

    Public Shared Function AllNodes(ByVal nodes As TreeNodeCollection) As List(Of TreeNode)
        Dim all As New List(Of TreeNode)
        For Each n As TreeNode In nodes
            all.Add(n)
            all.AddRange(AllNodes(n.Nodes))
        Next
        Return all
    End Function

    ''' <summary>Selects the tree item and double-clicks it.</summary>
    Public Sub DoubleClick(ByVal tree As TreeView, ByVal name As String)
        Post(Sub()
                 tree.SelectedNode = Node(tree, name)
                 Raise(tree, "DoubleClick", EventArgs.Empty)
             End Sub)
    End Sub

    ''' <summary>Waits for the popup that starts with heading, closes it and returns the saved file it names.</summary>
    Public Function SavedFile(ByVal heading As String) As String()
        WaitFor(Function() Main.txtPopupMessage.Text.StartsWith(heading) AndAlso Main.PanelPopupMessage.Visible, heading, True, 90)
        Dim popup As String() = Ui(Function() Main.txtPopupMessage.Text).Split({vbCrLf}, StringSplitOptions.None)
        Ui(Sub() Main.cmdPopupMessageOK.PerformClick())
        Return File.ReadAllLines(Path.Combine(DataFolder, popup(1)))
    End Function

    Public Function DebugLines() As List(Of String)
        Return Ui(Function() Main.DebugList.Items.Cast(Of Object)().Select(Function(o) o.ToString()).ToList())
    End Function
End Class
