Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Callers set FileType, DefaultFile and optionally X and Y before showing the form, then read
''' FileWasSelected, NewFile and CheckState afterwards. Recent lists are kept under the current
''' user's registry, one section per file type.
''' </summary>
Public Class FrmFileOpen
    '
    '
    ' this form handles the OPEN and SAVE file dialog for multiple FILE TYPES
    ' this is done all in one place, so that a most recently opened list can be maintained
    ' but different file types are still kept segregated from each other
    '
    Public DefaultFile As String                ' this is TYPE + MACHINECODE : for files associated with a particular machine
    Public FileType As String = ""              ' CLONELOAD, CLONESAVE, PGFLASH, PGFLASHVERIFY, LOAD, SAVE, GETCURVELOAD, GETCURVESAVE, QUICKLOG
    Public FileWasSelected As Boolean           ' True once a file has been chosen, False means user has cancelled
    Public NewFile As String                    ' this is the actual path to the chosen/created file
    Public CheckState As Boolean                ' CheckState of Checkbox (for different purposes)
    Public X As Integer = 0                     ' use this to specify the location to show the dialog
    Public Y As Integer = 0                     ' use this to specify the location to show the dialog
    '
    Private Const RecentFileCount As Integer = 9    ' highest index of the MOST RECENT FILES
    ''' <summary>
    ''' Each array has ten slots, index 0 to RecentFileCount, and index 0 is the most recent.
    ''' </summary>
    Private RecentFilePaths(RecentFileCount) As String            ' array of most recent file only
    Private RecentFileM(RecentFileCount) As String                ' array of most recent file M codes
    Private RecentFileDate(RecentFileCount) As Date               ' array of most recent file date
    Dim PGFLASHaddedfilename As String              ' more recent PGFLASH file found on disk, not yet recorded in the recent PGFLASH list
    '
    Private Sub FrmFileOpen_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        '
        ' loads the OPEN popup (can be also save) for any filetype, with most recent files displayed in list
        ' if no file has been selected when closing, FileWasSelected stays False and this indicates a cancel to calling program
        '
        Dim i, j, k, n As Integer
        Dim NewButtonText As String
        Dim ReorderedPaths(RecentFileCount) As String
        Dim ReorderedM(RecentFileCount) As String
        Dim ReorderedDate(RecentFileCount) As Date
        Dim prefix As String
        Dim HighlightFirst As Boolean
        '
        FileWasSelected = False
        HighlightFirst = False
        ' filetypes: CLONE, PGFLASH, LOAD, GETCURVELOAD, GETCURVESAVE, SAVE: loaddialog and savedialog for setting Filetype before showing form
        '
        NewButtonText = FileType
        If NewButtonText = "GETCURVELOAD" _
            Or NewButtonText = "GETCURVESAVE" Then NewButtonText = "GETCURVE"
        If NewButtonText = "SAVE" _
            Or NewButtonText = "LOAD" Then NewButtonText = "SAVELOAD"
        '
        If FileType = "SAVE" Or FileType = "GETCURVESAVE" _
            Or FileType = "CLONESAVE" Or FileType = "QUICKLOG" Then
            ButtonNewFile.Text = "CREATE FILE"
            Me.Text = "CREATE " + NewButtonText + " FILE"
        Else
            ButtonNewFile.Text = "OPEN FILE"
            Me.Text = "OPEN " + NewButtonText + " FILE"
            If FileType = "LOAD" Then Me.Text = "DRAG/DROP OR OPEN " + NewButtonText + " FILE"
            If FileType = "PGFLASH" Then Me.Text = "DRAG/DROP OR OPEN " + NewButtonText + " FILE"
        End If
        If FileType = "PGFLASHVERIFY" Then
            ' From here on, verify shares the PGFLASH recent list and registry section; only the
            ' window title keeps the VERIFY wording.
            FileType = "PGFLASH"
            NewButtonText = FileType
        End If
        ' 
        If X > 0 And Y > 0 Then Me.Location = New Point(X, Y)
        ' if X or y not set then goes to centerparent, which is usually right
        '
        ' additionally a more recent PGFLASH file on disk is looked for, even if it has not been recorded in the recent PGFLASH list
        ' it is kept in PGFLASHaddedfilename and only recorded in the PGFLASH list when a file is selected
        '
        ' ordinarily the 10 most recent files are read (indexes 0 to 9)
        ' EXCEPT for the SAVE dialogs, where the DEFAULT file takes the first place, so only 9 are read
        j = RecentFileCount
        ' j is the highest index used. Save dialogs read 9 entries (0 to 8) because the default
        ' file is pushed in at slot 0 below.
        If FileType = "SAVE" Or FileType = "GETCURVESAVE" Or FileType = "QUICKLOG" Then j = j - 1
        '
        Me.Height = 95
        For k = 0 To RecentFileCount
            RecentButtons(k).Text = ""
            RecentButtons(k).Visible = False
            RecentButtonMenus(k).Items.Clear()
            RecentButtons(k).BackColor = Color.LightGray
            ' set RecentFiles lists to nothing
            RecentFilePaths(k) = ""
            RecentFileM(k) = ""
            ReorderedPaths(k) = ""
            ReorderedM(k) = ""
            ' 1/1/1995 stands for "no date recorded"; dates are only read for PGFLASH.
            RecentFileDate(k) = #1/1/1995#
        Next
        ckSequence.Visible = False
        '
        PGFLASHaddedfilename = ""
        '
        If FileType = "CLONELOAD" Or FileType = "CLONESAVE" Then

        Else
            ' for all file types except CLONE
            For k = 0 To j
                ' reads in the most recently used files of this file type (any machine), skipping empty entries
                RecentFilePaths(i) = GetSetting("EZPGT2024", "Files" + NewButtonText, "Recent" + k.ToString, "")
                ' i starts at 0 as an Integer default and advances only past a non-empty path.
                ' Empty registry entries are squeezed out and the list is packed from index 0.
                RecentFileM(i) = GetSetting("EZPGT2024", "Files" + NewButtonText, "RecentM" + k.ToString, "")
                If FileType = "PGFLASH" Then
                    ' Dates are written with CStr and read back with CDate, so both follow the
                    ' current culture's date format.
                    RecentFileDate(i) = CDate(GetSetting("EZPGT2024", "Files" + NewButtonText, "RecentDate" + k.ToString, "#1/1/1995#"))
                End If
                '
                If RecentFilePaths(i) <> "" Then i += 1
            Next
        End If
        '
        ' if a machine is set, put the files made with the currently set machine (M code) at the top of the list
        ' followed by the other files that have an M code
        '
        If MachineCodeMpart <> "" Then
            ' The Reordered arrays serve only as scratch storage for this reorder.
            i = 0
            For k = 0 To j
                If RecentFileM(k) = MachineCodeMpart Then
                    ReorderedPaths(i) = RecentFilePaths(k)
                    ReorderedM(i) = RecentFileM(k)
                    ReorderedDate(i) = RecentFileDate(k)
                    RecentFilePaths(k) = ""
                    RecentFileM(k) = ""
                    i += 1
                End If
            Next
            For k = 0 To j
                If RecentFilePaths(k) <> "" And RecentFileM(k) <> "" Then
                    ReorderedPaths(i) = RecentFilePaths(k)
                    ReorderedM(i) = RecentFileM(k)
                    ReorderedDate(i) = RecentFileDate(k)
                    RecentFilePaths(k) = ""
                    RecentFileM(k) = ""
                    i += 1
                End If
            Next
            For k = 0 To j
                RecentFilePaths(k) = ReorderedPaths(k)
                RecentFileM(k) = ReorderedM(k)
                RecentFileDate(k) = ReorderedDate(k)
            Next
            ' now the recent file list has the files that match the currently set machine first
            ' files without an M code are dropped
            '
        End If
        '
        ' n will now count the number of recent file buttons shown
        n = 0
        If FileType = "SAVE" Or FileType = "GETCURVESAVE" Or FileType = "QUICKLOG" Then
            ' for the save dialogs, the default file (the only file in the list not needing to have previously existed)
            ' is put first in the list
            ' take out any previous instance of DEFAULT FILE from the recent file list
            For k = 0 To j
                If RecentFilePaths(k) = DefaultFile Then RecentFilePaths(k) = ""
            Next
            ' then shift down the list, and add the DEFAULT FILE to the TOP of the list (zero position)
            For k = j - 1 To 0 Step -1
                ' With j = 8, entries 0 to 7 move to 1 to 8, and the old entry at index j is
                ' dropped.
                RecentFilePaths(k + 1) = RecentFilePaths(k)
                RecentFileM(k + 1) = RecentFileM(k)
            Next
            RecentFilePaths(0) = DefaultFile
            RecentFileM(0) = MachineCodeMpart
        End If
        '
        If FileType = "CLONELOAD" Or FileType = "CLONESAVE" Then
            ' add the default file to the file
            RecentFilePaths(0) = DefaultFile
            RecentFileM(0) = MachineCodeMpart
            ' but also build the  new PGTCLONE pertaining to currently set machine : the file name SHOULD end with PGTCLONE.TXT
            If DefaultFile.EndsWith("PGTCLONE.TXT") Then
                ' 12 is the length of "PGTCLONE.TXT". "C:\D\PGTCLONE.TXT" gives prefix "C:\D\",
                ' and slot 1 becomes "C:\D\" + MachineCode + "_PGTCLONE.TXT".
                prefix = DefaultFile.Substring(0, DefaultFile.Length - 12)
                If MachineCode <> "" Then
                    RecentFilePaths(1) = prefix + MachineCode + "_PGTCLONE.TXT"
                    RecentFileM(1) = MachineCodeMpart
                    If FileType = "CLONESAVE" Then
                        ' RememberFile recognises this ".xxxx" name by its ending and sets
                        ' CheckState for it. CLONE dialogs never read the registry, so these two
                        ' or three entries are the whole list.
                        RecentFilePaths(2) = prefix + MachineCode + "_PGTCLONE.xxxx.TXT"
                        RecentFileM(2) = MachineCodeMpart
                    End If
                End If
            End If
        End If
        If FileType = "PGFLASH" Then
            If RecentFilePaths(0) <> "" And RecentFileM(0) = MachineCodeMpart Then
                PGFLASHaddedfilename = CheckMoreRecentPGFLASH(RecentFilePaths(0), RecentFileDate(0))
                If PGFLASHaddedfilename <> "" Then
                    ' extend the PGFLASH list with the new filename without having to reboot
                    ' delete other files with the same prefix
                    If PGFLASHaddedfilename.LastIndexOf("_") <> 0 Then
                        ' The prefix is everything before the last "_" (the one before the
                        ' sequence number), folder included. Recorded entries starting with it are
                        ' removed so the added file replaces its older numbers.
                        prefix = PGFLASHaddedfilename.Substring(0, PGFLASHaddedfilename.LastIndexOf("_"))
                    Else
                        ' A "_" at position 0 leaves no usable prefix, so a string that no path
                        ' starts with is used.
                        prefix = "DONOTMATCH"
                    End If
                    For k = 0 To j
                        If RecentFilePaths(k).StartsWith(prefix) Then RecentFilePaths(k) = ""
                    Next
                    '
                    ' then shift down the list, and add the ADDED ONE to the TOP of the list (zero position)
                    For k = j - 1 To 0 Step -1
                        RecentFilePaths(k + 1) = RecentFilePaths(k)
                        RecentFileM(k + 1) = RecentFileM(k)
                        RecentFileDate(k + 1) = RecentFileDate(k)
                    Next
                    RecentFilePaths(0) = PGFLASHaddedfilename
                    RecentFileM(0) = MachineCodeMpart
                    ' The added file carries the current M code, so it becomes the first button of
                    ' the first group and is the one coloured orange.
                    HighlightFirst = True
                End If
            End If
        End If
        '
        ' now compress the file list array so there are no empty lines
        '
        i = 0
        For k = 0 To j
            If RecentFilePaths(k) <> "" Then
                RecentFilePaths(i) = RecentFilePaths(k)
                RecentFileM(i) = RecentFileM(k)
                RecentFileDate(i) = RecentFileDate(k)
                i += 1
            End If
        Next
        While i <= j
            RecentFilePaths(i) = ""
            RecentFileM(i) = ""
            i += 1
        End While
        '
        ' populate the recent file buttons, first with the files of the currently set machine, then with the others
        '
        If MachineCodeMpart <> "" Then
            ' there IS a set machine: show its files first
            For k = 0 To j
                If RecentFilePaths(k) <> "" Then
                    If RecentFileM(k) = MachineCodeMpart Then
                        ' At most ten buttons exist; n keeps counting past ten, but nothing more
                        ' is shown.
                        If n < 10 Then
                            RecentButtons(n).Text = SplitFilename(RecentFilePaths(k))
                            RecentButtons(n).Visible = True
                            RecentButtonMenus(n).Items.Add(RecentFilePaths(k))
                            Me.Height = Me.Height + 40                              ' expand the form size per added file
                            If HighlightFirst Then
                                RecentButtons(n).BackColor = Color.Orange
                                HighlightFirst = False
                            End If
                        End If
                        n = n + 1
                        '
                    End If
                End If
            Next
            '
        End If
        For k = 0 To j
            If RecentFilePaths(k) <> "" Then
                ' With no machine set and OFFLINEmode at 0, neither loop shows a recent file, and
                ' only the new-file button remains.
                If ((MachineCodeMpart <> "" And RecentFileM(k) <> MachineCodeMpart) _
                    Or (MachineCodeMpart = "" And OFFLINEmode > 0)) Then
                    ' NOW add all OTHER M codes if a machine IS set, or every file in OFFLINE mode if no machine is set
                    If n < 10 Then
                        RecentButtons(n).Text = SplitFilename(RecentFilePaths(k))
                        RecentButtons(n).Visible = True
                        RecentButtonMenus(n).Items.Add(RecentFilePaths(k))
                        Me.Height = Me.Height + 40                              ' expand the form size per added file
                    End If
                    n = n + 1
                End If
            End If
        Next
        '
        CheckState = False
        If FileType = "SAVE" Or FileType = "GETCURVESAVE" Or FileType = "QUICKLOG" Then
            ' enlarge the form for the sequence number checkbox
            ' check the checkbox if it was last used checked
            Me.Height = Me.Height + 40
            ' The checkbox state is shared by all save types and defaults to checked when never
            ' stored.
            If GetSetting("EZPGT2024", "Files", "CheckState", "YES") = "YES" Then
                CheckState = True
            Else
                CheckState = False
            End If
            ckSequence.Checked = CheckState
            ' This is placed after the height is final, so the checkbox sits 75 pixels above the
            ' bottom edge.
            ckSequence.Location = New Point(ckSequence.Location.X, Me.Height - 75)
            ckSequence.Visible = True
        End If
        '
        ' bring the form to the foreground, but do not keep it topmost
        '
        TopMost = True
        TopMost = False
    End Sub
    Private Sub ButtonNewFile_Click(sender As Object, e As EventArgs) Handles ButtonNewFile.Click
        '
        ' BUTTON TO SHOW THE FILE DIALOG fOR CREATING OR OPENING ANY TYPE OF FILE
        ' Results are applied in the appropriate directory based on file type
        '
        Dim a As String
        Dim ret As DialogResult
        '
        If DefaultFile Is Nothing Then
            '
            If DataFilePath.Contains("\") Then
                ' A DataFilePath containing "\" is taken as a full path, otherwise as a DATA_
                ' folder under the program folder. Startup "C:\App" with DataFilePath "X" gives
                ' "C:\App\DATA_X\" + MachineCode.
                DefaultFile = DataFilePath
            Else
                DefaultFile = Application.StartupPath & "\DATA_" & DataFilePath
            End If
            DefaultFile = DefaultFile & "\" & MachineCode
        End If
        OpenFileDialog1.Title = "SELECT " & FileType & " FILE"
        OpenFileDialog1.InitialDirectory = DefaultFile
        OpenFileDialog1.Multiselect = False
        '
        ' set filters for different file types available in dialog, SELECTING from multiple files
        '
        If FileType = "SAVE" Or FileType = "CLONESAVE" Then
            ' Turning CheckFileExists off lets a new name be typed for the create types.
            ' OpenFileDialog asks nothing when an existing file is chosen for writing.
            OpenFileDialog1.CheckFileExists = False
            OpenFileDialog1.Filter = "SAVE Files|*.EZPGT.TXT;*.TXT;*.PGT"
        ElseIf FileType = "GETCURVESAVE" Then
            OpenFileDialog1.CheckFileExists = False
            OpenFileDialog1.Filter = "CRV Files|*.CRV"
        ElseIf FileType = "QUICKLOG" Then
            OpenFileDialog1.CheckFileExists = False
            OpenFileDialog1.Filter = "CSV Files|*.EZPGT.CSV;*.CSV"
        ElseIf FileType = "GETCURVELOAD" Then
            OpenFileDialog1.CheckFileExists = True
            OpenFileDialog1.Filter = "CRV Files|*.CRV"
        ElseIf FileType = "PGFLASH" Then
            OpenFileDialog1.CheckFileExists = True
            OpenFileDialog1.Filter = "REC Files|*.REC;*.SREC;*.HEX"
        Else
            OpenFileDialog1.CheckFileExists = True
            OpenFileDialog1.Filter = "PGT Files|*.PGT;*.TXT"
        End If
        OpenFileDialog1.FileName = DefaultFile
        If DefaultFile IsNot Nothing Then
            a = SplitFilename(DefaultFile)
            ' The last path part is cut off for the starting folder, so "C:\App\DATA_X\" +
            ' MachineCode starts in "C:\App\DATA_X\".
            a = DefaultFile.Substring(0, DefaultFile.Length - a.Length)            ' starting path is partial path to the defaultfile
        Else
            a = ""
        End If
        OpenFileDialog1.InitialDirectory = a
        '
        ' now do the show dialog of the SPECIFICALLY SETUP OPENFILEDIALOG
        '
        ret = OpenFileDialog1.ShowDialog()
        '
        ' on success, a file was selected; on failure, no file was selected
        ' 
        If ret = DialogResult.OK Then
            a = OpenFileDialog1.FileName
            NewFile = a
            RememberFile()
        ElseIf ret = DialogResult.Cancel Then
            Exit Sub
        Else
            MsgBox("BAD OPENFILEDIALOG RESULT " + ret.ToString, MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        '
        ' now close this file select form
        '
        Me.Close()

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ButtonClick(0)
    End Sub
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ButtonClick(1)
    End Sub
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ButtonClick(2)
    End Sub
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        ButtonClick(3)
    End Sub
    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        ButtonClick(4)
    End Sub
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        ButtonClick(5)
    End Sub
    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        ButtonClick(6)
    End Sub
    Private Sub Button8_Click(sender As Object, e As EventArgs) Handles Button8.Click
        ButtonClick(7)
    End Sub
    Private Sub Button9_Click(sender As Object, e As EventArgs) Handles Button9.Click
        ButtonClick(8)
    End Sub
    Private Sub Button10_Click(sender As Object, e As EventArgs) Handles Button10.Click
        ButtonClick(9)
    End Sub
    ''' <summary>
    ''' The designer gives every recent-file button and the new-file button DialogResult Cancel.
    ''' When this form is shown with ShowDialog, a click closes it by itself. Callers must test
    ''' FileWasSelected, since the form's own result is Cancel either way.
    ''' </summary>
    Private Sub ButtonClick(index As Integer)
        NewFile = RecentFilePaths(index)
        RememberFile()
    End Sub
    Private Sub RememberFile()
        '
        If FileType = "SAVE" Or FileType = "GETCURVESAVE" Or FileType = "QUICKLOG" Then
            CheckState = ckSequence.Checked
            If CheckState = True Then
                SaveSetting("EZPGT2024", "Files", "CheckState", "YES")
            Else
                SaveSetting("EZPGT2024", "Files", "CheckState", "NO")
            End If
        End If
        '
        Dim i, j As Integer
        Dim s, sm As String
        '
        ' once a file has been selected (or newly created) it is put at the top of the most recent file list
        ' the other recent files follow it, without duplicates
        ' for PGFLASH, a more recent file with the same prefix is offered instead
        '
        If FileType = "PGFLASH" Then
            ' This is checked again at selection, by name only, so a newer sequence number can
            ' also replace a file picked in the dialog or dropped.
            Dim a As String = CheckMoreRecentPGFLASHfilenameonly(NewFile)
            If a <> "" Then
                If MsgBox("MORE RECENT FILE AVAILABLE - USE IT INSTEAD?" + vbCrLf + SplitFilename(a), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    NewFile = a
                End If
            End If
        End If
        If FileType = "PGFLASH" Then
            ' PGFLASHfiledate takes the chosen file's last write time on disk.
            PGFLASHfiledate = File.GetLastWriteTime(NewFile)
        End If
        s = FileType
        sm = MachineCodeMpart
        If s = "GETCURVELOAD" _
            Or s = "GETCURVESAVE" Then
            s = "GETCURVE"
            ' Curve files are recorded with the M code "ANY". With a machine set they appear in
            ' the second group and are never dropped for an empty M code.
            sm = "ANY"
        End If
        ' SAVE and LOAD share one recent list.
        If s = "SAVE" Or s = "LOAD" Then s = "SAVELOAD"
        FileWasSelected = True
        If FileType = "SAVE" Or FileType = "QUICKLOG" Then            ' if it is one of the SAVE DIALOGS
            ' cut the file name at the first "." after the last "\"
            ' the file name endings are added again when the file is saved
            '
            i = NewFile.IndexOf(".", NewFile.LastIndexOf("\") + 1)
            If i > 0 Then
                NewFile = NewFile.Remove(i)
            End If
        End If
        If s = "PGFLASH" Then
            If NewFile = PGFLASHaddedfilename Then
                ' 
                ' the added file was selected, so it is no longer just an added file
                ' 
                PGFLASHaddedfilename = ""
            Else
                ' eliminate the added file from the list, since it was not selected
                For i = 0 To RecentFileCount
                    If RecentFilePaths(i) IsNot Nothing Then
                        If RecentFilePaths(i) = PGFLASHaddedfilename Then RecentFilePaths(i) = ""
                    End If
                Next
            End If
        End If
        ' CLONESAVE choices are never written to the registry.
        If s = "CLONESAVE" Then
            ' clone file is remembered in DEFAULTFILE, but read or written to PGTCLONE.xxxx.TXT cloned file
            ' make sure it is saved without sequence number, (check state not important)
            If NewFile.EndsWith("PGTCLONE.xxxx.TXT") Then
                CheckState = True
            End If
        Else
            ' for any other type of file, store the selected file first in the recent file list
            '
            If sm Is Nothing Then sm = ""
            '
            j = 0
            ' Slot 0 always holds the new file. The loop below fills slots 1 to 9 from the
            ' in-memory list, which already reflects this dialog's reordering and context-menu
            ' removals.
            SaveSetting("EZPGT2024", "Files" + s, "Recent" + j.ToString, NewFile)
            SaveSetting("EZPGT2024", "Files" + s, "RecentM" + j.ToString, sm)
            If FileType = "PGFLASH" Then SaveSetting("EZPGT2024", "Files" + s, "RecentDate" + j.ToString, CStr(PGFLASHfiledate))
            ' in OFFLINE mode, a SAVE/LOAD file without an M code part is flagged
            If sm = "" And s = "SAVELOAD" And OFFLINEmode > 0 Then OFFLINEmpartmissing = True
            j += 1
            '
            For i = 0 To RecentFileCount                                                                                  ' the new filename is number 0
                ' Other copies of the new file are skipped so it appears once.
                If RecentFilePaths(i) = NewFile Then                                                        ' skip all other instances of the new file
                    '
                Else
                    If RecentFilePaths(i) IsNot Nothing And (RecentFileM(i) IsNot Nothing Or OFFLINEmode > 0) Then
                        '   for OFFLINE MODE: record ALL previously recorded files WHETHER THEY HAVE THE M CODE PART OR NOT
                        If j < 10 Then
                            SaveSetting("EZPGT2024", "Files" + s, "Recent" + j.ToString, RecentFilePaths(i))
                            If RecentFileM(i) IsNot Nothing Then
                                SaveSetting("EZPGT2024", "Files" + s, "RecentM" + j.ToString, RecentFileM(i))
                            Else
                                SaveSetting("EZPGT2024", "Files" + s, "RecentM" + j.ToString, "")
                                '   file mcode is null so just use an empty string
                            End If
                            If FileType = "PGFLASH" Then
                                SaveSetting("EZPGT2024", "Files" + s, "RecentDate" + j.ToString, CStr(RecentFileDate(i)))
                            End If
                            j += 1
                        End If
                    End If
                End If
            Next
            '   clear the rest of the most recent filenames
            While j < 10
                SaveSetting("EZPGT2024", "Files" + s, "Recent" + j.ToString, "")
                SaveSetting("EZPGT2024", "Files" + s, "RecentM" + j.ToString, "")
                j = j + 1
            End While
        End If
    End Sub
    Private Sub ContextMenuStrip1_MouseClick(sender As Object, e As MouseEventArgs) Handles ContextMenuStrip1.MouseClick
        ContextMenuClick(0)
    End Sub
    Private Sub ContextMenuStrip2_MouseClick(sender As Object, e As MouseEventArgs) Handles ContextMenuStrip2.MouseClick
        ContextMenuClick(1)
    End Sub
    Private Sub ContextMenuStrip3_MouseClick(sender As Object, e As MouseEventArgs) Handles ContextMenuStrip3.MouseClick
        ContextMenuClick(2)
    End Sub
    Private Sub ContextMenuStrip4_MouseClick(sender As Object, e As MouseEventArgs) Handles ContextMenuStrip4.MouseClick
        ContextMenuClick(3)
    End Sub
    Private Sub ContextMenuStrip5_MouseClick(sender As Object, e As MouseEventArgs) Handles ContextMenuStrip5.MouseClick
        ContextMenuClick(4)
    End Sub
    Private Sub ContextMenuStrip6_MouseClick(sender As Object, e As MouseEventArgs) Handles ContextMenuStrip6.MouseClick
        ContextMenuClick(5)
    End Sub
    Private Sub ContextMenuStrip7_MouseClick(sender As Object, e As MouseEventArgs) Handles ContextMenuStrip7.MouseClick
        ContextMenuClick(6)
    End Sub
    Private Sub ContextMenuStrip8_MouseClick(sender As Object, e As MouseEventArgs) Handles ContextMenuStrip8.MouseClick
        ContextMenuClick(7)
    End Sub
    Private Sub ContextMenuStrip9_MouseClick(sender As Object, e As MouseEventArgs) Handles ContextMenuStrip9.MouseClick
        ContextMenuClick(8)
    End Sub
    Private Sub ContextMenuStrip10_MouseClick(sender As Object, e As MouseEventArgs) Handles ContextMenuStrip10.MouseClick
        ContextMenuClick(9)
    End Sub
    Private Sub ckSequence_CheckedChanged(sender As Object, e As EventArgs) Handles ckSequence.CheckedChanged
        If ckSequence.Checked = True Then
            CheckState = True
        Else
            CheckState = False
        End If
    End Sub
    Private Sub FrmFileOpen_DragEnter(sender As Object, e As DragEventArgs) Handles Me.DragEnter
        '
        ' Occurs when an object is dragged into the form's bounds.
        '
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub
    Private Sub FrmFileOpen_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop
        '
        ' occurs when an object is dropped in the form's bounds and AllowDrop is true
        '
        Dim s As String
        Dim MyFiles() As Object
        Dim sr As IO.StreamReader
        Dim b As String
        '
        ' Assign the files to an array
        MyFiles = e.Data.GetData(DataFormats.FileDrop)
        ' FileDrop data is an array of paths; drops of several files are ignored.
        If MyFiles.Length <> 1 Then Exit Sub                    ' only if exactly one file can be processed
        s = MyFiles(0).ToString
        Try
            ' A file that cannot be opened is ignored without a message.
            sr = My.Computer.FileSystem.OpenTextFileReader(s)
        Catch
            Exit Sub
        End Try
        ' the first line of the file identifies its type
        '
        b = sr.ReadLine()
        sr.Close()
        ' ReadLine returns Nothing on an empty file.
        If b Is Nothing Then b = ""
        ' Load already turned PGFLASHVERIFY into PGFLASH, so the first test covers both. A drop
        ' matching none of these tests, or made in any other file type, leaves the form open.
        If FileType = "PGFLASH" Or FileType = "PGFLASHVERIFY" Then
            ' Only first lines of S-record types S0 to S3 are accepted. A file starting with ":"
            ' is ignored even though the dialog filter lists *.HEX.
            If b.StartsWith("S0") Or b.StartsWith("S1") Or b.StartsWith("S2") Or b.StartsWith("S3") Then
                ' EXIT the dialog if SREC FILE DROPPED
                NewFile = s
                RememberFile()
                Me.Close()
            End If
        End If
        If FileType = "LOAD" Then
            ' file contains a header line which identifies it as a LOAD FILE for the set machine
            If b = "PGT=" + MachineCodeMpart Then
                NewFile = s
                RememberFile()
                Me.Close()
            End If
        End If
        If FileType = "GETCURVELOAD" Then
            ' EndsWith is case-sensitive here, so ".crv" is not accepted.
            If s.EndsWith(".CRV") Then
                NewFile = s
                RememberFile()
                Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removal is only in memory, and the button is hidden. The registry changes only when a
    ''' file is then chosen and RememberFile rewrites the list.
    ''' </summary>
    Private Sub ContextMenuClick(index As Integer)
        '
        ' clicking on the context menu of a filename button (displayed in the most recent files list) at a particular index
        ' deletes that filename from the most recent list
        ' usually this is because the file does not exist and should NOT be in the RECENT FILE LIST ANY MORE
        '
        If RecentButtonMenus(index).Items.Count > 0 Then
            Dim a As String
            Dim i As Integer
            a = RecentButtonMenus(index).Items(0).Text
            For i = 0 To RecentFileCount
                If a = RecentFilePaths(i) Then                                          ' probably only one instance to delete
                    RecentFilePaths(i) = ""
                    RecentButtons(index).Text = ""                                      ' set button filename associated to empty
                    RecentButtons(index).Visible = False
                    RecentButtonMenus(index).Items.Clear()                              ' Clear MOST RECENT FILENAMES list
                    '
                End If
            Next
        End If
    End Sub

    Private Sub ButtonNewFile_KeyDown(sender As Object, e As KeyEventArgs) Handles ButtonNewFile.KeyDown
        ' Closing by Escape leaves FileWasSelected False, which callers read as a cancel.
        If e.KeyCode = Keys.Escape Then Me.Close()
    End Sub
    Public Function SplitFilename(fl As String) As String
        '
        ' shortens a passed full file path name to the filename at the end ofthe path
        '
        Dim s() As String
        If fl IsNot Nothing Then
            ' This returns the text after the last "\": "C:\D\A.TXT" gives "A.TXT". A path without
            ' "\" comes back whole, and one ending in "\" gives "".
            s = fl.Split("\"c)
            Return s(s.GetUpperBound(0))
        End If
        Return ""
    End Function
    Public Function CheckMoreRecentPGFLASH(fl As String, fldate As Date) As String
        '
        ' a PGFLASH file name is a prefix followed by "_" and a sequence number (numerals only), then the extension
        ' returns the highest named file in the same folder with the same prefix if it is named higher than fl,
        ' or if it was written more than 30 seconds after fldate; otherwise returns ""
        '
        Dim s, lastChar, folder As String
        Dim prefixName As String
        Dim lastWrite, recordedPlus30s As Date

        ' In VB an empty string equals Nothing, so "" also returns here.
        If fl = Nothing Then
            Return ""
        End If
        s = fl
        '
        ' remove the file extension from the last "."
        '
        lastChar = ""
        ' Example: "C:\F\ABC_0012X.SREC" loses ".SREC", then the "X", then the digits. That leaves
        ' s = "C:\F\ABC_", with the "_" kept because the loop exits before removing it.
        While s <> ""
            lastChar = s.Substring(s.Length - 1)
            s = s.Remove(s.Length - 1)
            If lastChar = "." Then Exit While
        End While
        ' a trailing "X" before the extension is ignored
        If s.EndsWith("X") Then s = s.Remove(s.Length - 1)
        '
        While s <> ""
            lastChar = s.Substring(s.Length - 1)
            ' going backwards, only numerals are allowed until the "_"
            If lastChar = "_" Then Exit While
            If lastChar < "0" Or lastChar > "9" Then Return ""
            s = s.Remove(s.Length - 1)
        End While
        '
        If lastChar <> "_" Then Return ""
        '
        ' s is now the path plus the file prefix ending in "_"
        folder = s
        prefixName = SplitFilename(s)                                                       ' filename without preceding path
        ' The folder keeps its trailing "\", so "C:\F\ABC_" gives "C:\F\".
        folder = folder.Remove(folder.Length - prefixName.Length)                                       ' just the path plus to end of the dividing "\" between path and filename
        '
        ' Look for all files with that path and the same fileprefix
        '
        Dim result As String, fullfile As String
        result = ""
        '
        ' find the highest ordered file
        '
        Try
            ' Matches are ordered as plain text, so sequence numbers only rank correctly at equal
            ' width: _0010 beats _0009, but _10 sorts below _9. The match includes the folder, and
            ' any extension sharing the prefix counts. A folder that cannot be listed leaves
            ' result empty.
            For Each fullfile In My.Computer.FileSystem.GetFiles(folder)
                If fullfile.StartsWith(s) Then
                    If fullfile > result Then result = fullfile
                End If
            Next fullfile
        Catch
        End Try
        If result = "" Then Return ""
        lastWrite = File.GetLastWriteTime(result)
        '
        If result > fl Then Return result           ' higher name ends with more recent sequence number
        '
        ' the same file is more recent if it was written more than 30 seconds after the recorded date
        '
        recordedPlus30s = fldate.Add(New TimeSpan(0, 0, 0, 30, 0))
        If lastWrite.CompareTo(recordedPlus30s) > 0 Then Return result
        Return ""
    End Function
    ''' <summary>
    ''' Unlike CheckMoreRecentPGFLASH, a trailing "X" before the extension is not dropped, so such
    ''' names give "". No write-time test is made here.
    ''' </summary>
    Public Function CheckMoreRecentPGFLASHfilenameonly(fl As String) As String
        ' returns the highest named PGFLASH file in the same folder with the same prefix, if it is named higher than fl
        ' otherwise returns ""
        Dim s, lastChar, folder As String
        Dim prefixName As String
        '
        ' remove the file extension from the last "."
        '
        s = fl
        lastChar = ""
        While s <> ""
            lastChar = s.Substring(s.Length - 1)
            s = s.Remove(s.Length - 1)
            If lastChar = "." Then Exit While
        End While
        '
        While s <> ""
            lastChar = s.Substring(s.Length - 1)
            ' going backwards, only numerals are allowed until the "_"
            If lastChar = "_" Then Exit While
            If lastChar < "0" Or lastChar > "9" Then Return ""
            s = s.Remove(s.Length - 1)
        End While
        '
        ' no "_" found: the fl file is not a pgflash file
        If lastChar <> "_" Then Return ""
        '
        ' s is now the path plus the file prefix ending in "_"
        folder = s
        prefixName = SplitFilename(s)                                                               ' filename prefix, no extension + "_"
        folder = folder.Remove(folder.Length - prefixName.Length)                                               ' path + "\"
        '
        ' Look for all files with the same path and the same "_" filename prefix
        '
        Dim result As String, fullfile As String
        result = ""
        ' find the highest ordered file
        '
        Try
            For Each fullfile In My.Computer.FileSystem.GetFiles(folder)
                If fullfile.StartsWith(s) Then
                    If fullfile > result Then result = fullfile
                End If
            Next fullfile
        Catch
        End Try
        '
        ' IF the result is empty, there is no file with the same prefix in this path
        '
        If result = "" Then Return ""
        '
        If result > fl Then Return result
        Return ""
    End Function

    ''' <summary>
    ''' This sets the shared most-recent PGFLASH name and date from the first registry entry, the
    ''' most recent, whose M code matches. With no machine set, or no match, they stay "" and
    ''' 1/1/1995.
    ''' </summary>
    Public Sub GetMostRecentPGFLASH()
        '
        ' reads the most recent PGFLASH file (and its date) recorded for the currently set machine M code
        '
        PGFLASHmostrecentfilenameforthisM = ""
        PGFLASHmostrecentfiledate = CDate("#1/1/1995#")
        If MachineCodeMpart = "" Then Exit Sub
        '
        Dim i As Integer
        Dim fl As String, flm As String
        Dim fldt As Date
        For i = 0 To RecentFileCount
            fl = GetSetting("EZPGT2024", "FilesPGFLASH", "Recent" + i.ToString, "")
            flm = GetSetting("EZPGT2024", "FilesPGFLASH", "RecentM" + i.ToString, "")
            fldt = CDate(GetSetting("EZPGT2024", "FilesPGFLASH", "RecentDate" + i.ToString, "#1/1/1995#"))
            If flm = MachineCodeMpart Then
                PGFLASHmostrecentfilenameforthisM = fl
                PGFLASHmostrecentfiledate = fldt
                Exit For
            End If
        Next
    End Sub
End Class
