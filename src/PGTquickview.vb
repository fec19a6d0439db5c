' Keeps two per-machine lists of menu indexes in QUICKLOG.TXT and QUICKLOG2.TXT, and turns the
' items of a tree into a polling loop that reads their addresses and logs their values as
' comma-separated rows. FetchQuickViewFiles and UpdateQuickViewFile read and rewrite the line for
' the current MachineCode. RememberTheQuickView stores the item names behind each list so
' UpdateTheQuickView can move indexes whose names shifted by up to ten places. BuildQuickLogData
' fills the shared FetchMany arrays, which QuicklogTXmessage walks to build requests of up to 30
' addresses while ProcessQuicklogReply stores the returned bytes in AddrValue. Each finished sweep
' writes one row through WriteQuickLogData, after WriteQuickLogHeader has written the header and
' started the clock.
Imports System.IO
Imports GenericHid.PGTmenus
Imports GenericHid.EZcalComms

Module PGTquickview
    ' This module handles the two "QUICKVIEW" lists. These are user-defined groups of menu items
    '   that can be quickly viewed in a table. Items are stored per machine code as comma-separated menu indexes
    '   in QUICKLOG.TXT and QUICKLOG2.TXT.

    ' The QUICKVIEW1 and QUICKVIEW2 lists for the current machine code are available here.
    Public InitialQuickView1 As String
    ''' <summary>
    ''' Both lists hold the text after "code=" as read, such as "12,40,7", and are "" when the file
    ''' or the code's line is absent.
    ''' </summary>
    Public InitialQuickView2 As String
    ''' <summary>
    ''' Bounds both FetchMany arrays, declared 0 To MaxFetchMany; BuildQuickLogData fills only slots
    ''' 1 to 100, with -1 marking an empty slot.
    ''' </summary>
    Public Const MaxFetchMany As Integer = 100
    ''' <summary>
    ''' Menu indexes of the items to log, in tree order; WriteQuickLogHeader and WriteQuickLogData
    ''' walk it to produce their columns.
    ''' </summary>
    Public FetchManyItems(MaxFetchMany) As Integer
    ''' <summary>
    ''' Distinct addresses from 0 to 9999 to poll, each sent as two bytes by QuicklogTXmessage.
    ''' </summary>
    Public FetchManyAddrs(MaxFetchMany) As Integer
    ''' <summary>
    ''' Comma-separated ItemName of each item with an address below 0 or above 10998; an item
    ''' appears once per such address.
    ''' </summary>
    Public FetchManyBadAddresses As String
    ''' <summary>
    ''' Both counts keep rising past MaxFetchMany, so a count above 100 shows entries that did not
    ''' fit the arrays.
    ''' </summary>
    Public FetchManyAddressCount As Integer
    Public FetchManyItemCount As Integer
    ''' <summary>
    ''' Comma-separated menu indexes of all valid tree items, including those beyond the first 100.
    ''' </summary>
    Public FetchManyIndexString As String

    ''' <summary>
    ''' Negative restarts polling; 1 to MaxFetchMany is the next FetchManyAddrs slot to send; above
    ''' that a sweep is finished, and 9999 marks that its row has been written.
    ''' </summary>
    Public QuickLogFetchState As Integer ' for messages to PGT
    Public QuickLogFetchCount As Integer ' for progress updates
    ''' <summary>
    ''' Reading of FrmMain.ElapsedTimer in milliseconds when the header was written; row times are
    ''' measured from it.
    ''' </summary>
    Public QuickLogInitialTimer As Long
    ''' <summary>
    ''' Timer reading at the start of the current sweep; QuickLogDelayBetween is counted from it.
    ''' </summary>
    Public QuickLogElapsedTimer As Long
    ''' <summary>
    ''' Milliseconds from one sweep's start to the next; 0 starts the next sweep at once.
    ''' </summary>
    Public QuickLogDelayBetween As Long
    ''' <summary>
    ''' Length in milliseconds of the last sweep cycle, from one start to the next.
    ''' </summary>
    Public QuickLogTimeToFetch As Long
    Public QuickLogWhichLog As String ' bulk writes
    Public QuickLogUpdateOccurred As Boolean ' reap values from bulk query if true
    ''' <summary>
    ''' Set by BuildQuickLogData when an address falls in 10000 to 10998; each new sweep then begins
    ''' with a Chr(3) message.
    ''' </summary>
    Public QuickLogNeedsStatus As Boolean ' set true if we discover a possibly MPART-dependent quick log item
    Public QuickLogIsSupported As Boolean = False

    Public QUICKLOGfilename As String
    ''' <summary>
    ''' WriteQuickLogHeader and WriteQuickLogData write to this writer without opening it, so it
    ''' must be open before either runs.
    ''' </summary>
    Public QUICKLOGfilewrite As StreamWriter

    ''' <summary>
    ''' Set when UpdateTheQuickView rewrites a list, holding the old and new index lists as text.
    ''' </summary>
    Public QuickView1ChangeMessage As String
    Public QuickView2ChangeMessage As String

    ''' <summary>
    ''' Item name for each position of list 1 and list 2, packed from slot 1 by RememberTheQuickView
    ''' and compared by UpdateTheQuickView.
    ''' </summary>
    Dim RememberedQuicklog1Names(MaxFetchMany) As String
    Dim RememberedQuicklog2Names(MaxFetchMany) As String
    ''' <summary>
    ''' RememberTheQuickView sets the flag and records MachineCodeMpart; UpdateTheQuickView clears
    ''' it, so each remembered set is used at most once.
    ''' </summary>
    Dim RememberTheQuickViewMpart As String
    Dim RememberTheQuickViewFlag As Boolean

    ''' <summary>
    ''' Both lists are reset to "" and filled from the first line that begins with MachineCode
    ''' followed by "=", so an absent file or line leaves a list empty. A read error shows a message
    ''' and returns before QUICKLOG2.TXT is read.
    ''' </summary>
    Public Sub FetchQuickViewFiles(subpath As String, findpossible As Boolean)
        ' This function reads in the "initial quickview" values of the menu items that will be shown in a
        '    quick view table as soon as the screen gains the focus.

        findpossible = False ' possible code is horrid
        Dim filename As String = "QUICKLOG.TXT"
        Dim thepathname As String
        ' A subpath containing a backslash is used as the full folder; otherwise it names a folder
        ' beside the program, so "ABC" becomes StartupPath\DATA_ABC. UpdateQuickViewFile uses the
        ' same rule.
        If subpath.Contains("\") Then thepathname = subpath Else thepathname = System.Windows.Forms.Application.StartupPath & "\DATA_" & subpath
        Dim thefilename As String = thepathname & "\" & filename
        InitialQuickView1 = ""
        InitialQuickView2 = ""

        ' The "=" keeps code "AB" from matching a line for "ABC".
        Dim codestring As String = MachineCode & "="
        Dim codempartstring As String = MachineCodeMpart & "V"
        Dim dcodestring As String = ""
        Dim closestDiff As Integer = 999

        ' A missing folder is created; if that does not succeed, neither list is read.
        If Not System.IO.Directory.Exists(thepathname) Then
            Dim QuickviewDirectory As DirectoryInfo = System.IO.Directory.CreateDirectory(thepathname)
            If Not QuickviewDirectory.Exists Then
                MsgBox("QUICKVIEW COULD NOT CREATE DIRECTORY " & vbNewLine & thepathname, MsgBoxStyle.Exclamation)
                Exit Sub
            End If
        End If
        If File.Exists(thefilename) Then
            'Try opening the file.
            Dim fr As StreamReader
            Try
                fr = My.Computer.FileSystem.OpenTextFileReader(thefilename)
            Catch
                MsgBox("QUICKVIEW FILE " & filename & " COULD NOT BE READ", MsgBoxStyle.Exclamation)
                Exit Sub
            End Try
            Dim DataRecord As String
            Do Until fr.EndOfStream
                Try
                    DataRecord = fr.ReadLine
                    ' Only the first matching line counts; UpdateQuickViewFile always writes the
                    ' current code's line at the top.
                    If DataRecord.StartsWith(codestring) Then ' Found an exact match!
                        InitialQuickView1 = DataRecord.Substring(codestring.Length)
                        Exit Do
                    ElseIf (DataRecord.StartsWith(codempartstring) And findpossible) Then ' Possible, move on
                        Dim possibleVnumber As String
                        Dim possibleVint As Integer
                        Dim currentVint As Integer
                        Dim possibleDiff As Integer
                        possibleVnumber = DataRecord.Substring(codempartstring.Length)
                        possibleVint = Val(possibleVnumber)
                        currentVint = Val(MachineCodeVpart.Substring(1))
                        possibleDiff = possibleVint - currentVint
                        If possibleDiff < 0 Then
                            possibleDiff = 0 - possibleDiff
                        End If
                        If possibleDiff < closestDiff Then
                            closestDiff = possibleDiff
                            dcodestring = DataRecord
                        End If
                    End If
                Catch
                    ' The reader is closed before returning, and list 2 is then left empty.
                    fr.Close()
                    MsgBox("QUICKVIEW FILE " & filename & " COULD NOT BE READ", MsgBoxStyle.Exclamation)
                    Exit Sub
                End Try
            Loop
            fr.Close()
        End If

        If InitialQuickView1 = "" And dcodestring <> "" Then ' no exact match for whatever we were looking for, ask if what we found will do
            ' found possible. I'm sure this looks goofy to the programmer who goes back and tries to make sense of this. But I've run into
            ' a number of MPART-specific cases this year, and tracking these things down is beyond tedious. I have coded my way around
            ' a classic data entry error you find when you're chasing down a bug.
            If (dcodestring.IndexOf("=") > 0) And findpossible Then ' found possible, process it
                FrmMain.SilenceSuspended = True
                Dim response As MsgBoxResult = MsgBox("NO QUICKVIEW FOR " & MachineCode & vbNewLine & "BUT FOUND " _
                                                          & dcodestring & vbNewLine & "USE IT?", MsgBoxStyle.Question + MsgBoxStyle.YesNo)
                If response = MsgBoxResult.Yes Then
                    InitialQuickView1 = dcodestring.Substring(dcodestring.IndexOf("=") + 1)
                    UpdateQuickViewFile(InitialQuickView1, DataFilePath, "QUICKLOG.TXT")
                    QuickView1ChangeMessage = "QUICKVIEW1 set to " & InitialQuickView1
                End If
                FrmMain.SilenceSuspended = False
            End If
        End If

        ' QUICKLOG2.TXT is read the same way, taking only an exact match, into InitialQuickView2.
        filename = "QUICKLOG2.TXT"
        thefilename = thepathname & "\" & filename
        If File.Exists(thefilename) Then
            'Try opening the file.
            Dim fr As StreamReader
            Try
                fr = My.Computer.FileSystem.OpenTextFileReader(thefilename)
            Catch
                MsgBox("QUICKVIEW FILE " & filename & " COULD NOT BE READ", MsgBoxStyle.Exclamation)
                Exit Sub
            End Try
            Dim DataRecord As String
            Do Until fr.EndOfStream
                Try
                    DataRecord = fr.ReadLine
                    If DataRecord.StartsWith(codestring) Then  ' Found an exact match!
                        InitialQuickView2 = DataRecord.Substring(codestring.Length)
                        Exit Do
                    End If
                Catch
                    fr.Close()
                    MsgBox("QUICKVIEW FILE " & filename & " COULD NOT BE READ", MsgBoxStyle.Exclamation)
                    Exit Sub
                End Try
            Loop
            fr.Close()
        End If

    End Sub
    ''' <summary>
    ''' Replaces the line for the current MachineCode in filename with "code=" plus
    ''' quickviewnumbers, or removes it when quickviewnumbers is "". All other lines are copied to
    ''' QUICKLOG.$$$ and then written back after the new line, so the new line ends up first.
    ''' Example: lines "A=1,2" and "B=3" with code B and "4,5" become "B=4,5" then "A=1,2".
    ''' </summary>
    Public Sub UpdateQuickViewFile(quickviewnumbers As String, subpath As String, filename As String)
        ' With no machine code, path or file name nothing is written.
        If (MachineCode = "") Or (subpath = "") Or (filename = "") Then
            Exit Sub
        End If
        Dim filepath As String
        If subpath.Contains("\") Then filepath = subpath Else filepath = System.Windows.Forms.Application.StartupPath & "\DATA_" & subpath
        Dim thefilename As String = filepath & "\" & filename
        ' Both quickview files share this temporary name, so it is deleted at the end of each
        ' call.
        Dim thetempfilename As String = filepath & "\" & "QUICKLOG.$$$"
        Dim DataRecord As String
        Dim frl As StreamReader
        Dim fwr As StreamWriter
        Dim thissectioncode As String = MachineCode & "="
        If Not System.IO.Directory.Exists(filepath) Then
            Dim QuickviewDirectory As DirectoryInfo = System.IO.Directory.CreateDirectory(filepath)
            If Not QuickviewDirectory.Exists Then
                MsgBox("QUICKVIEW COULD NOT CREATE DIRECTORY " & vbNewLine & filepath, MsgBoxStyle.Exclamation)
                Exit Sub
            End If
        End If
        ' True once any other line has been copied to the temporary file; it decides whether that
        ' file is read back.
        Dim DataWritten As Boolean = False
        If File.Exists(thefilename) Then
            'Try opening the file.
            Try
                frl = My.Computer.FileSystem.OpenTextFileReader(thefilename)
                fwr = My.Computer.FileSystem.OpenTextFileWriter(thetempfilename, False, System.Text.Encoding.ASCII)
            Catch
                If frl IsNot Nothing Then frl.Close()
                MsgBox("QUICKVIEW FILE " & filename & " COULD NOT BE UPDATED", MsgBoxStyle.Exclamation)
                Exit Sub
            End Try
            Do Until frl.EndOfStream
                Try
                    DataRecord = frl.ReadLine
                    ' Every line for this code is dropped, not just the first, so duplicate lines
                    ' for it are removed too.
                    If DataRecord.StartsWith(thissectioncode) Then ' delete record
                    Else
                        fwr.WriteLine(DataRecord)
                        DataWritten = True
                    End If
                Catch
                    frl.Close()
                    fwr.Close()
                    MsgBox("QUICKVIEW FILE " & filename & " COULD NOT BE UPDATED", MsgBoxStyle.Exclamation)
                    Exit Sub
                End Try
            Loop
            frl.Close()
            fwr.Close()
        End If

        ' The target is reopened for overwrite in ASCII; when it did not exist, no temporary file
        ' was made and only the new line is written.
        Try
            If DataWritten Then
                frl = My.Computer.FileSystem.OpenTextFileReader(thetempfilename)
            Else
                frl = Nothing
            End If
            fwr = My.Computer.FileSystem.OpenTextFileWriter(thefilename, False, System.Text.Encoding.ASCII)
        Catch
            If frl IsNot Nothing Then frl.Close()
            MsgBox("QUICKVIEW FILE " & filename & " COULD NOT BE UPDATED", MsgBoxStyle.Exclamation)
            Exit Sub
        End Try
        ' An empty list writes no line, leaving the code with no entry.
        If quickviewnumbers <> "" Then
            fwr.WriteLine(thissectioncode & quickviewnumbers)
        End If
        If DataWritten Then
            Do Until frl.EndOfStream
                Try
                    DataRecord = frl.ReadLine
                    fwr.WriteLine(DataRecord)
                    DataWritten = True
                Catch
                    frl.Close()
                    fwr.Close()
                    MsgBox("QUICKVIEW FILE " & filename & " COULD NOT BE UPDATED", MsgBoxStyle.Exclamation)
                    Exit Sub
                End Try
            Loop
        End If
        If DataWritten Then frl.Close()
        fwr.Close()
        ' File.Delete does not throw when the temporary file was never created.
        File.Delete(thetempfilename)
    End Sub
    ''' <summary>
    ''' Walks the top-level nodes of usertree, whose Tag holds a menu index, and fills
    ''' FetchManyItems with the valid indexes and FetchManyAddrs with the distinct addresses they
    ''' need. Tags outside 1 to HighestMenuNumber are skipped, and child nodes are not visited.
    ''' </summary>
    Public Sub BuildQuickLogData(usertree As TreeView)
        Dim itemcount As Integer
        Dim msgnum As Integer
        Dim addr As Integer
        Dim slot As Integer
        Dim isNewAddress As Boolean
        Dim quantity As Integer

        ' Set up array of item addresses to be fetched. FetchManyItems() is expressed in menu indexes
        ' and FetchManyAddrs() is to be expressed in terms of fetchaddr() identifiers. 
        For itemcount = 1 To MaxFetchMany
            ' -1 marks an empty slot; WriteQuickLogHeader, WriteQuickLogData and QuicklogTXmessage
            ' all skip negative slots.
            FetchManyItems(itemcount) = -1
            FetchManyAddrs(itemcount) = -1
        Next itemcount
        FetchManyBadAddresses = ""
        FetchManyAddressCount = 0
        FetchManyItemCount = 0

        Dim itemnumber As Integer = 0
        QuickLogNeedsStatus = False
        FetchManyIndexString = ""
        For Each itemNode As TreeNode In usertree.Nodes
            If itemNode.Tag IsNot Nothing Then
                msgnum = Val(itemNode.Tag)
                If (msgnum > 0) And (msgnum <= HighestMenuNumber) Then
                    If Not FetchManyIndexString = "" Then FetchManyIndexString &= ","
                    itemnumber += 1
                    ' Items past the 100th still count and join FetchManyIndexString but get no
                    ' slot, so they are not logged.
                    If itemnumber <= MaxFetchMany Then FetchManyItems(itemnumber) = msgnum ' Store as menu index

                    FetchManyIndexString &= msgnum.ToString()
                    FetchManyItemCount += 1
                    ' Now add the addresses.
                    quantity = MenuItems(msgnum).AddrLen
                    ' Display codes 41 to 48 read only their first address, plus the address 550 +
                    ' AddrLen added below; for example AddrStart 200 and AddrLen 3 with display
                    ' code 44 fetch 200 and 553.
                    If (MenuItems(msgnum).DisplayCode >= 41) And (MenuItems(msgnum).DisplayCode <= 48) Then quantity = 1
                    For addr = MenuItems(msgnum).AddrStart To (MenuItems(msgnum).AddrStart + quantity - 1)
                        ' Addresses 10000 to 10998 are not polled here; they only set
                        ' QuickLogNeedsStatus.
                        If addr > 9999 And addr < 10999 Then
                            ' This may possibly be MPART dependent. Got to check in each case. Flag this state
                            QuickLogNeedsStatus = True
                        ElseIf (addr < 0) Or (addr > 9999) Then
                            ' Anything below 0 or from 10999 up is reported by item name instead
                            ' of polled.
                            If Not FetchManyBadAddresses = "" Then FetchManyBadAddresses &= ","
                            FetchManyBadAddresses &= MenuItems(msgnum).ItemName
                        Else
                            ' Empty slots hold -1 and never match.
                            isNewAddress = True
                            ' Duplicates across items are dropped, so two items sharing an address
                            ' cause one fetch.
                            For slot = 1 To MaxFetchMany
                                If FetchManyAddrs(slot) = addr Then isNewAddress = False
                            Next slot
                            If isNewAddress Then
                                FetchManyAddressCount += 1
                                ' Addresses beyond the 100th are counted but not stored, so they
                                ' are never polled.
                                If FetchManyAddressCount <= MaxFetchMany Then
                                    FetchManyAddrs(FetchManyAddressCount) = addr
                                End If
                            End If
                        End If
                    Next addr
                    If (MenuItems(msgnum).DisplayCode >= 41) And (MenuItems(msgnum).DisplayCode <= 48) Then
                        ' The extra address gets the same duplicate check and 100-slot limit as
                        ' the item's own addresses.
                        addr = 550 + MenuItems(msgnum).AddrLen
                        isNewAddress = True
                        For slot = 1 To MaxFetchMany
                            If FetchManyAddrs(slot) = addr Then isNewAddress = False
                        Next slot
                        If isNewAddress Then
                            FetchManyAddressCount += 1
                            If FetchManyAddressCount <= MaxFetchMany Then
                                FetchManyAddrs(FetchManyAddressCount) = addr
                            End If
                        End If
                    End If
                End If
            End If
        Next itemNode
    End Sub
    ''' <summary>
    ''' Writes "EZPGTQUICKLOG=" plus the code and a header line such as TIME,"NAME(12)" built from
    ''' UpdateThisMenuValue(msgnum, 1) for each stored item; items whose text is empty are left out.
    ''' If any text contains "MSG#", nothing is written and the count of such items is returned, so
    ''' 0 means the header was written and 999 means there is no machine code. The row timer starts
    ''' in every case but 999.
    ''' </summary>
    Public Function WriteQuickLogHeader() As Integer
        If MachineCode = "" Then Return 999
        Dim itemcount As Integer
        Dim msgnum As Integer
        Dim logitem As String
        Dim templogitem As String
        Dim encounteredMSG As Integer = 0
        Dim logheader As String = "TIME"
        For itemcount = 1 To MaxFetchMany
            If (FetchManyItems(itemcount) >= 0) And (FetchManyItems(itemcount) <= HighestMenuNumber) Then
                msgnum = FetchManyItems(itemcount)
                templogitem = UpdateThisMenuValue(msgnum, 1)
                If Not templogitem = "" Then
                    If templogitem.Contains("MSG#") Then
                        encounteredMSG += 1
                    Else
                        logitem = templogitem & "(" & msgnum.ToString() & ")"
                        If Not logheader = "" Then logheader &= ","
                        logheader &= """" & logitem & """"
                    End If
                End If
            End If
        Next itemcount
        If encounteredMSG = 0 Then
            QUICKLOGfilewrite.WriteLine("EZPGTQUICKLOG=" & MachineCode)
            QUICKLOGfilewrite.WriteLine(logheader)
        End If
        ' WriteQuickLogData times its rows from this reading.
        QuickLogInitialTimer = FrmMain.ElapsedTimer.ElapsedMilliseconds
        Return encounteredMSG
    End Function
    ''' <summary>
    ''' Appends one row: seconds since the header, then each stored item's
    ''' UpdateThisMenuValue(msgnum, 2) text in quotes, in FetchManyItems order.
    ''' </summary>
    Public Sub WriteQuickLogData()
        Dim itemcount As Integer
        Dim msgnum As Integer
        Dim logdata As String
        Dim TimeLabel As String = (FrmMain.ElapsedTimer.ElapsedMilliseconds - QuickLogInitialTimer).ToString
        ' Elapsed milliseconds are padded to eight digits and split as seconds.milliseconds, so
        ' 1234567 becomes "01234567" and then "01234.567".
        While TimeLabel.Length < 8
            TimeLabel = "0" & TimeLabel
        End While
        TimeLabel = TimeLabel.Substring(0, 5) & "." & TimeLabel.Substring(5, 3)
        For itemcount = 1 To MaxFetchMany
            If (FetchManyItems(itemcount) >= 0) And (FetchManyItems(itemcount) <= HighestMenuNumber) Then
                msgnum = FetchManyItems(itemcount)
                logdata = UpdateThisMenuValue(msgnum, 2)
                TimeLabel &= ",""" & logdata & """"
            End If
        Next itemcount
        QUICKLOGfilewrite.WriteLine(TimeLabel)
        ' Counts rows written since polling last restarted.
        QuickLogFetchCount += 1
    End Sub
    ''' <summary>
    ''' Returns the next message to send while polling: Chr(8) followed by up to 30 addresses as
    ''' high and low byte, Chr(3) when a new sweep must first ask for status, or "" while waiting.
    ''' Each call resumes from QuickLogFetchState; after the last slot the next call writes one log
    ''' row, and a new sweep starts once QuickLogDelayBetween milliseconds have passed since the
    ''' previous start.
    ''' </summary>
    Public Function QuicklogTXmessage() As String
        Dim returnmessage As String
        Dim addrcount As Integer
        ' Initial call via PGT transmit is from negative index to zero.
        If QuickLogFetchState < 0 Then
            ' A negative state resets the counters and starts a sweep at slot 1.
            QuickLogElapsedTimer = 0
            QuickLogFetchState = 1
            QuickLogFetchCount = 0
            QuickLogTimeToFetch = 0
        ElseIf QuickLogFetchState > MaxFetchMany Then
            ' The first call after a sweep writes its row exactly once; 9999 stops a repeat on
            ' later calls.
            If QuickLogFetchState <> 9999 Then
                ' transition state
                QuickLogFetchState = 9999
                WriteQuickLogData()
                QuickLogUpdateOccurred = True
                ' With a delay each row is flushed to disk at once; with no delay rows are left to
                ' the writer's buffering.
                If QuickLogDelayBetween > 0 Then QUICKLOGfilewrite.Flush()
            End If
            ' all done until the timer times out
            Dim millisecondsSinceStart As Long = FrmMain.ElapsedTimer.ElapsedMilliseconds - QuickLogElapsedTimer
            ' A zero delay starts the next sweep on this same call.
            If (millisecondsSinceStart >= QuickLogDelayBetween) Or (QuickLogDelayBetween = 0) Then
                ' timer times out to begin another fetchquicklogitems sequence
                QuickLogTimeToFetch = FrmMain.ElapsedTimer.ElapsedMilliseconds - QuickLogElapsedTimer
                QuickLogElapsedTimer = FrmMain.ElapsedTimer.ElapsedMilliseconds
                QuickLogFetchState = 1
                ' The status request uses this call; the next call sends addresses from slot 1.
                If QuickLogNeedsStatus Then Return Chr(3)
            Else
                ' waiting for the timer to run out
                Return ""
            End If
        End If

        returnmessage = ""
        addrcount = 0
        ' Negative slots are skipped and do not count toward the 30, so a full sweep of 100 slots
        ' takes up to four messages. Example: address 1234 is sent as Chr(4) then Chr(210).
        Do Until QuickLogFetchState > MaxFetchMany
            If FetchManyAddrs(QuickLogFetchState) >= 0 Then
                returnmessage &=
                Chr(FetchManyAddrs(QuickLogFetchState) \ 256) &
                Chr(FetchManyAddrs(QuickLogFetchState) Mod 256)
                addrcount += 1
            End If
            QuickLogFetchState += 1
            If addrcount >= 30 Then Exit Do
        Loop
        ' An empty result means no stored addresses remained; the state is then past the last
        ' slot, so the next call finishes the sweep.
        If returnmessage <> "" Then returnmessage = Chr(8) & returnmessage
        Return returnmessage

    End Function
    ''' <summary>
    ''' Matches a Chr(8) reply to the Chr(8) request in MostRecentTransmitted: the address pair at
    ''' request bytes 1-2, 3-4 and so on gets reply byte 1, 2 and so on, stored in AddrValue with
    ''' AddrUpdated set. Any other pair of messages is ignored.
    ''' </summary>
    Public Sub ProcessQuicklogReply(reply As String)
        Dim requestBytes(64) As Byte
        Dim replyBytes(64) As Byte
        Dim count As Integer

        ' Unfilled request bytes stay &HFF, so an absent pair reads as 65535 and is stored only if
        ' below MaxAddresses; absent reply bytes read as 0.
        For count = 0 To 64
            requestBytes(count) = &HFF
            replyBytes(count) = 0
        Next
        If MostRecentTransmitted.StartsWith(Chr(8)) And reply.StartsWith(Chr(8)) Then
            Dim requestIndex As Integer
            Dim addr As Integer
            Dim replyIndex As Integer
            ' Every character except the last two of each message is copied at its own position;
            ' byte 0 is the Chr(8) command.
            For count = 1 To MostRecentTransmitted.Length - 2
                requestBytes(count - 1) = Asc(MostRecentTransmitted(count - 1))
            Next
            For count = 1 To reply.Length - 2
                replyBytes(count - 1) = Asc(reply(count - 1))
            Next
            requestIndex = 1
            replyIndex = 1
            ' The loop covers request bytes 1 through 62, which is 31 address pairs.
            Do Until requestIndex >= (32 * 2) - 1
                addr = requestBytes(requestIndex + 0) * 256 +
                       requestBytes(requestIndex + 1)
                If addr < MaxAddresses Then
                    AddrValue(addr) = replyBytes(replyIndex)
                    AddrUpdated(addr) = True
                End If
                requestIndex += 2
                replyIndex += 1
            Loop
        Else
            ' a reply with something other than the original command.
        End If
    End Sub

    ''' <summary>
    ''' Rereads both lists and records the ItemName behind each valid index, packed from slot 1 in
    ''' list order, so UpdateTheQuickView can later find each item by name. Once it succeeds it does
    ''' nothing more until UpdateTheQuickView clears the flag.
    ''' </summary>
    Public Sub RememberTheQuickView()
        ' This keeps us from churning the data for the same quickview names every time we switch back to the home screen
        'reset all the remembered quickview names
        If RememberTheQuickViewFlag Then Exit Sub
        Dim index As Integer
        Dim vidx As Integer
        Dim vlist As String()
        Dim v1 As String
        For index = 1 To MaxFetchMany
            RememberedQuicklog1Names(index) = ""
            RememberedQuicklog2Names(index) = ""
        Next
        ' With no menu loaded the flag stays False, so the next call tries again.
        If HighestMenuNumber = 0 Then Exit Sub
        FetchQuickViewFiles(DataFilePath, False)

        If InitialQuickView1 <> "" Then
            vlist = InitialQuickView1.Split(",".ToCharArray)
            index = 1
            For Each v1 In vlist
                vidx = Val(v1)
                ' Indexes outside 1 to HighestMenuNumber take no slot.
                If (vidx > 0) And (vidx <= HighestMenuNumber) Then
                    RememberedQuicklog1Names(index) = MenuItems(vidx).ItemName ' and remember
                    index += 1
                End If
            Next
        End If

        If InitialQuickView2 <> "" Then
            vlist = InitialQuickView2.Split(",".ToCharArray)
            index = 1
            For Each v1 In vlist
                vidx = Val(v1)
                If (vidx > 0) And (vidx <= HighestMenuNumber) Then
                    RememberedQuicklog2Names(index) = MenuItems(vidx).ItemName ' and remember
                    index += 1
                End If
            Next
        End If

        RememberTheQuickViewFlag = True
        ' The MachineCodeMpart in use is kept so UpdateTheQuickView can skip relocation after it
        ' changes.
        RememberTheQuickViewMpart = MachineCodeMpart
    End Sub

    ''' <summary>
    ''' Uses the names kept by RememberTheQuickView to repair list indexes after the menu numbering
    ''' has shifted. For each index whose ItemName no longer matches the name remembered at that
    ''' position, it looks for that name within ten indexes either way and uses the index found;
    ''' otherwise the entry is dropped. Example: a remembered name at index 50 now sits at 53, so
    ''' "50,60" becomes "53,60".
    ''' </summary>
    Public Sub UpdateTheQuickView()
        If Not RememberTheQuickViewFlag Then Exit Sub
        ' Cleared first so every exit leaves nothing remembered and the next RememberTheQuickView
        ' starts fresh.
        RememberTheQuickViewFlag = False
        If Not RememberTheQuickViewMpart = MachineCodeMpart Then
            Exit Sub ' our mpart has changed! You'd think we'd want to update the user's 
        End If
        If HighestMenuNumber = 0 Then Exit Sub
        Dim index As Integer
        Dim vidx As Integer
        Dim vlist As String()
        Dim v1 As String
        Dim savedView1 As String = InitialQuickView1
        Dim savedView2 As String = InitialQuickView2
        Dim matchfound As Boolean
        Dim quickviewnumbers As String
        Dim possibleindex As Integer
        Dim lowrange As Integer
        Dim hirange As Integer
        ' This reread overwrites both public lists, which is why savedView1 and savedView2 were kept.
        FetchQuickViewFiles(DataFilePath, False)

        ' If the file's list 1 differs from the saved copy, list 1 is not relocated.
        If (InitialQuickView1 <> "") And (InitialQuickView1 <> savedView1) Then
            If Debugger.IsAttached Then Stop
        Else
            ' With the file unchanged, the list held before the reread is the one relocated.
            InitialQuickView1 = savedView1
            If InitialQuickView1 <> "" Then
                vlist = InitialQuickView1.Split(",".ToCharArray)
                index = 1
                matchfound = False
                quickviewnumbers = ""
                For Each v1 In vlist
                    vidx = Val(v1)
                    If vidx > 0 Then
                        If Not RememberedQuicklog1Names(index) = MenuItems(vidx).ItemName Then
                            ' omg
                            lowrange = vidx - 10
                            hirange = vidx + 10
                            vidx = 0
                            ' The search range is clamped to 1 to HighestMenuNumber; if the name
                            ' appears more than once, the highest matching index wins because the
                            ' loop does not stop.
                            If lowrange < 1 Then lowrange = 1
                            If hirange > HighestMenuNumber Then hirange = HighestMenuNumber
                            For possibleindex = lowrange To hirange
                                If RememberedQuicklog1Names(index) = MenuItems(possibleindex).ItemName Then
                                    vidx = possibleindex
                                    matchfound = True
                                End If
                            Next
                        End If
                        ' Entries left at 0 are dropped from the rewritten list.
                        If vidx > 0 Then
                            If Not quickviewnumbers = "" Then quickviewnumbers &= ","
                            quickviewnumbers &= vidx.ToString
                        End If
                        ' The position advances only for nonzero entries, matching how the names
                        ' were packed.
                        index += 1
                    End If
                Next
                ' The file is rewritten only when some entry was relocated; dropped entries alone
                ' do not cause a write.
                If matchfound Then
                    UpdateQuickViewFile(quickviewnumbers, DataFilePath, "QUICKLOG.TXT")
                    QuickView1ChangeMessage = "QUICKVIEW1 changed from " & InitialQuickView1 & " to " & quickviewnumbers
                End If
            End If
        End If

        ' A changed list 2 in the file ends the call with it untouched; list 1 has been handled
        ' either way before this.
        If (InitialQuickView2 <> "") And (InitialQuickView2 <> savedView2) Then Exit Sub Else InitialQuickView2 = savedView2
        If InitialQuickView2 <> "" Then
            vlist = InitialQuickView2.Split(",".ToCharArray)
            index = 1
            matchfound = False
            quickviewnumbers = ""
            For Each v1 In vlist
                vidx = Val(v1)
                If vidx > 0 Then
                    If Not RememberedQuicklog2Names(index) = MenuItems(vidx).ItemName Then
                        ' omg
                        lowrange = vidx - 10
                        hirange = vidx + 10
                        vidx = 0
                        If lowrange < 1 Then lowrange = 1
                        If hirange > HighestMenuNumber Then hirange = HighestMenuNumber
                        For possibleindex = lowrange To hirange
                            If RememberedQuicklog2Names(index) = MenuItems(possibleindex).ItemName Then
                                vidx = possibleindex
                                matchfound = True
                            End If
                        Next
                    End If
                    If vidx > 0 Then
                        If Not quickviewnumbers = "" Then quickviewnumbers &= ","
                        quickviewnumbers &= vidx.ToString
                    End If
                    index += 1
                End If
            Next
            If matchfound Then
                UpdateQuickViewFile(quickviewnumbers, DataFilePath, "QUICKLOG2.TXT")
                QuickView2ChangeMessage = "QUICKVIEW2 changed from " & InitialQuickView2 & " to " & quickviewnumbers
            End If
        End If

    End Sub


End Module
