''' <summary>
''' Reads an S-record program file and runs a state machine that checks a controller's boot code
''' against the file, then either erases and writes the operational code or only verifies it.
''' PGFLASHinitialize opens the file, checks each line's prefix and the machine tag, and sets
''' PGFLASHstate to 1. After that the caller alternates two calls: PGFLASHgetmessage returns the
''' next command to transmit, and PGFLASHprocessreply takes each reply; both advance the shared
''' PGFLASHstate. States above 99 are errors that PGFLASHgetmessage turns into display text before
''' ending through PGFLASHfinish, and 1000 marks success. Each pass rewinds the file and has
''' FetchNextLineFromFile parse records into linebytes, count checksum records and filter addresses
''' through InBoot.
''' </summary>
Module PGTFLASH
    Private Const PGFLASHCODESADDRESS As String = "" & Chr(5) & Chr(120) & Chr(4)
    ''' <summary>
    ''' BOOTversion and BOOTmachine come from the boot status reply. FLASHtype is the tag chosen
    ''' from them by ProcessBOOTSTATUS, where 0 means unrecognised. ThisBoot tells
    ''' FetchNextLineFromFile whether the current [BOOT...] section matches BOOTversion.
    ''' </summary>
    Private BOOTmachine As Integer, BOOTversion As Integer, FLASHtype As Integer, ThisBoot As Boolean
    ''' <summary>
    ''' The checksum counters must each be exactly 1 after the boot pass, or the run stops with
    ''' state 113. ADDRfirst and ADDRlast start at the opposite extremes, so the first operational
    ''' record sets both of them.
    ''' </summary>
    Private CSUMbootfound As Integer, CSUMoperationalfound As Integer, ADDRfirst As Integer, ADDRlast As Integer
    Private fileread As IO.StreamReader
    ''' <summary>
    ''' lncnt counts the lines read in the current pass and is used in error messages. filelncnt is
    ''' the total line count from initialize and is used for the progress percentage.
    ''' </summary>
    Private ln As String, lncnt As Integer, filelncnt As Integer
    ''' <summary>
    ''' Holds the data bytes of the current record, at indexes 0 to 64. Padding in
    ''' GetFlashWriteMessage writes at index linecount, so that index must also fit.
    ''' </summary>
    Public linebytes(64) As Integer
    Public linecount As Integer
    Public controllerbytes(64) As Integer
    Public controllercount As Integer
    ''' <summary>
    ''' Index of the first byte that differs between controller and file. It is added to PGFLASHaddr
    ''' to report the failing address.
    ''' </summary>
    Public byteserrorposition As Integer
    Public PGFLASHdisplaymessage As String, PGFLASHdisplaymismatch As Boolean
    Public NeedToUpdateMachineCodeRecent As Boolean = False
    Public IgnoreBOOTcode As Boolean = False
    ''' <summary>
    ''' Remembers a file rejected for the wrong machine, so that opening the same file a second time
    ''' forces the update.
    ''' </summary>
    Private ForceUpdateFilename As String = ""
    ''' <summary>
    ''' Stays -1 until a pass over the file begins.
    ''' </summary>
    Public PercentThroughFile As Integer
    ''' <summary>
    ''' Checks the whole file before any command is sent. Only prefixes and the machine tag are
    ''' checked here, while hex digits and checksums are checked later, record by record.
    ''' </summary>
    Public Sub PGFLASHinitialize()
        Try
            ' If the file cannot be opened, only the popup text is set and PGFLASHstate is left as
            ' it was, so no session starts.
            fileread = My.Computer.FileSystem.OpenTextFileReader(PGFLASHfilename)
        Catch
            FrmMessagePopupText = "PGFLASH FILE FAILURE!" & vbNewLine & PGFLASHfilename
            Exit Sub
        End Try

        FrmPGFLASH.Show()
        FrmPGFLASH.FrmPGFLASHinitialize()
        BOOTmachine = 0
        BOOTversion = 0
        FLASHtype = 0
        CSUMbootfound = 0
        CSUMoperationalfound = 0
        ADDRfirst = Integer.MaxValue
        ADDRlast = Integer.MinValue
        PGFLASHdisplaymessage = ""
        PGFLASHdisplaymismatch = False
        NeedToUpdateMachineCodeRecent = False

        lncnt = 0
        filelncnt = 0
        PercentThroughFile = -1
        While Not fileread.EndOfStream
            ln = fileread.ReadLine
            lncnt += 1

            ' The tag after "S000PGT=" gets an "M" prefix and is compared with
            ' MenuData.MachineCodeMpart. The check is skipped when MachineCode is empty or when
            ' PGFLASHwithcontrol is set.
            If ln.StartsWith("S000PGT=") Then
                Dim PGST As String = "M" & ln.Substring(8)
                If PGST <> MenuData.MachineCodeMpart And MenuData.MachineCode <> "" And PGFLASHwithcontrol = False Then
                    PGFLASHdisplaymessage = "WRONG MACHINE! (" & PGST & "<>" & MenuData.MachineCodeMpart & ")"
                    ' A first mismatch stores the filename and aborts. Opening that same file
                    ' again, or running with MelneVioDebug, passes with "FORCING PGFLASH ..." and
                    ' clears the stored name. For example, file A is rejected once, then the
                    ' second attempt on A proceeds.
                    If ForceUpdateFilename = PGFLASHfilename Or MelneVioDebug = True Then
                        PGFLASHdisplaymessage = "FORCING PGFLASH ..."
                        ForceUpdateFilename = ""
                    Else
                    ForceUpdateFilename = PGFLASHfilename
                    FrmMessagePopupText = FrmFileOpen.SplitFilename(PGFLASHfilename) & " NOT FOR THIS MACHINE!"
                    fileread.Close()
                    FrmPGFLASH.Close()
                    NewEZCOMMSstate = 2
                    Exit Sub
                    End If
                End If
                Continue While
            ElseIf ln.StartsWith("S000FILE=") Then
                ' Substring(4) keeps the "FILE=..." part for display.
                Dim PGST As String = ln.Substring(4)
                PGFLASHdisplaymessage = PGST
                Continue While
            ElseIf ln.StartsWith("S000DUT") Then
                Dim PGST As String = "IGNORING " & ln & " IN FILE!"
                PGFLASHdisplaymessage = PGST
                Continue While
            ElseIf ln.StartsWith("S1") Or ln.StartsWith("S2") Or ln.StartsWith("S3") Then

            ElseIf ln.StartsWith("S0") Or ln.StartsWith("S5") Or ln.StartsWith("S6") Or ln.StartsWith("S7") Or ln.StartsWith("S8") Or ln.StartsWith("S9") Or (ln.StartsWith("[BOOT") And ln.EndsWith("]")) Then
                Continue While
            Else
                ' Any other line aborts the whole run, including a blank line, because an empty
                ' string matches none of the prefixes.
                PGFLASHdisplaymessage = "BAD LINE#" & lncnt.ToString & " (" & ln & ")"
                FrmMessagePopupText = "BAD LINE#" & lncnt.ToString & " IN " & FrmFileOpen.SplitFilename(PGFLASHfilename)
                fileread.Close()
                FrmPGFLASH.Close()
                NewEZCOMMSstate = 2
                Exit Sub
            End If
        End While
        filelncnt = lncnt

        ' State 1 starts the command sequence handled by PGFLASHgetmessage and
        ' PGFLASHprocessreply.
        PGFLASHstate = 1
        NewEZCOMMSstate = 300
    End Sub
    ''' <summary>
    ''' Acts only while a session is active. A state below 1000 means the run was abandoned and
    ''' shows "ABORTED!". State 1000 saves PGFLASHfiledate with SaveSetting and flags the recent
    ''' machine code for update. PGFLASHwithcontrol is cleared in every case.
    ''' </summary>
    Public Sub PGFLASHfinish()
        If PGFLASHstate > 0 Then
            NewEZCOMMSstate = 301
            ' Errors from closing the reader are ignored, so finishing always completes.
            Try : fileread.Close() : Catch : End Try
            If PGFLASHstate < 1000 Then
                PGFLASHdisplaymessage = "ABORTED!"
            Else
                SaveSetting("EZPGT2024", "FilesPGFLASH", "RecentDate0", PGFLASHfiledate)
                NeedToUpdateMachineCodeRecent = True
            End If
            PGFLASHstate = 0
        End If
        PGFLASHwithcontrol = False
    End Sub
    ''' <summary>
    ''' Returns the next command for the controller, where "" means nothing is sent on this call.
    ''' Some states only change PGFLASHstate, so the next call takes up the new state.
    ''' </summary>
    Public Function PGFLASHgetmessage() As String

        ' After success, no further command or message is produced.
        If PGFLASHstate = 1000 Then Return ""
        ' Each error state sets its message once and moves to 999, so the next call shows the
        ' popup and finishes. Every branch in this block returns "".
        If PGFLASHstate > 99 Then
            Select Case PGFLASHstate
                Case 101
                    PGFLASHdisplaymessage = "COULD NOT CHANGE COMMS SPEED!"
                    PGFLASHstate = 999
                Case 102
                    PGFLASHdisplaymessage = "COULD NOT SET BOOT CODES!"
                    PGFLASHstate = 999
                Case 103
                    PGFLASHdisplaymessage = "UNKNOWN BOOT STATUS!"
                    PGFLASHstate = 999
                Case 104
                    PGFLASHdisplaymessage = "UNEXPECTED END OF LINE " & Format(lncnt, "")
                    PGFLASHstate = 999
                Case 105
                    PGFLASHdisplaymessage = "INVALID DIGITS ON LINE " & Format(lncnt, "")
                    PGFLASHstate = 999
                Case 106
                    PGFLASHdisplaymessage = "INVALID SREC TYPE ON LINE " & Format(lncnt, "")
                    PGFLASHstate = 999
                Case 107
                    PGFLASHdisplaymessage = "READ FAILURE (ADDR=$" & Hex(PGFLASHaddr) & ", LEN=" & linecount.ToString & " ON LINE " & lncnt.ToString
                    PGFLASHstate = 999
                Case 108
                    PGFLASHdisplaymessage = "INVALID SREC CHECKSUM ON LINE " & Format(lncnt, "")
                    PGFLASHstate = 999
                Case 109
                    PGFLASHdisplaymessage = "WRONG READ REPLY LENGTH ON LINE " & Format(lncnt, "")
                    PGFLASHstate = 999
                Case 110
                    PGFLASHdisplaymismatch = True
                    PGFLASHdisplaymessage = "BOOT MISMATCH (ADDR=$" & Hex(PGFLASHaddr + byteserrorposition) & " ON LINE " & lncnt.ToString & ")"
                    ' A boot mismatch moves to 111 rather than 999. State 111 stays in place while
                    ' PGFLASHdisplaymessage is not empty, and once the message is cleared it shows
                    ' the second message and moves to 999.
                    PGFLASHstate = 111
                Case 111
                    If PGFLASHdisplaymessage = "" Then
                        PGFLASHdisplaymessage = "FILE MUST BE FOR DIFFERENT CONTROLLER!"
                        PGFLASHstate = 999
                    End If
                Case 112
                    PGFLASHdisplaymessage = "UNEXPECTED READ FAILURE (ADDR=$" & Hex(PGFLASHaddr) & ", LEN=" & linecount.ToString & " ON LINE " & lncnt.ToString
                    PGFLASHstate = 999
                Case 113
                    ' Builds the text from both counters, with a comma only when both are wrong.
                    ' For example, boot=0 and operational=2 gives "BAD SREC FILE: NO BOOT,
                    ' REPEATED OPERATIONAL CHECKSUMS".
                    Dim STcsum As String = "BAD SREC FILE: "
                    If CSUMbootfound < 1 Then STcsum &= "NO BOOT"
                    If CSUMbootfound > 1 Then STcsum &= "REPEATED BOOT"
                    If CSUMbootfound <> 1 And CSUMoperationalfound <> 1 Then STcsum &= ", "
                    If CSUMoperationalfound < 1 Then STcsum &= "NO OPERATIONAL"
                    If CSUMoperationalfound > 1 Then STcsum &= "REPEATED OPERATIONAL"
                    STcsum &= " CHECKSUMS"
                    PGFLASHdisplaymessage = STcsum
                    PGFLASHstate = 999
                Case 114
                    PGFLASHdisplaymessage = "COULD NOT SET ERASE/WRITE CODES!"
                    PGFLASHstate = 999
                Case 115
                    PGFLASHdisplaymessage = "COULD NOT ERASE FLASH MEMORY!"
                    PGFLASHstate = 999
                Case 120
                    PGFLASHdisplaymismatch = True
                    PGFLASHdisplaymessage = "CODE MISMATCH (ADDR=$" & Hex(PGFLASHaddr + byteserrorposition) & " ON LINE " & lncnt.ToString
                    PGFLASHstate = 999
                Case 998
                    PGFLASHdisplaymessage = "PGFLASH FAILURE!"
                    PGFLASHstate = 999
                Case 999
                    FrmMessagePopupText = "PGFLASH FAILED!"
                    ' PGFLASHfinish sees a state below 1000, so it replaces the message with
                    ' "ABORTED!" and resets the state to 0.
                    PGFLASHfinish()
                Case Else
            End Select
            Return ""
        End If

        Dim ST As String = ""
        Select Case PGFLASHstate
            Case 1
                'going to very slow speed ...
                If CommsBaudRate > 0 And CommsBaudRate <> 9600 Then
                    DEBUGWRITETOFILE("PGFLASH GOING SLOW", "")
                    ST = "c" & "`"
                Else
                    PGFLASHstate += 1
                End If
            Case 2
                'time to charge capacitors ...
                PGFLASHdisplaymessage = "ACCESSING BOOT ..."
                DEBUGWRITETOFILE("PGFLASH ENTERING BOOT", "")
                ST = ""
                ' States 3 to 8 send the status request "3" only after BootEntryDelay has reached
                ' zero.
                BootEntryDelay = 2
            ' These six states give six attempts. Each reply that does not start with "3" advances
            ' one state, and reaching 9 gives the unknown boot status error 103.
            Case 3, 4, 5, 6, 7, 8
                If BootEntryDelay = 0 Then ST = "3"
            Case 9
                PGFLASHstate = 103
            Case 10
                'going to highspeed ...
                ST = "c" & ">"
            Case 11
                ST = "c" & "9"
            Case 12
                ST = "c" & "&"
            Case 13
                ST = "c" & Chr(19)
                'going to code check ...
            Case 14
                ST = ""
            Case 15
                PGFLASHstate = 20
            Case 20
                'STARTING BOOT ...
                If IgnoreBOOTcode = True Then
                    PGFLASHdisplaymessage = "DANGER: IGNORING BOOT CODE ..."
                Else
                    PGFLASHdisplaymessage = "VERIFYING BOOT CODE ..."
                End If
                ' Rewinds the file so this pass starts at the first line. Resetting lncnt keeps
                ' the line numbers in error messages equal to file lines.
                fileread.BaseStream.Seek(0, IO.SeekOrigin.Begin)
                lncnt = 0
                PGFLASHaddr = 0
                linecount = 0
                ' Records that come before any [BOOT...] header count as belonging to this boot.
                ThisBoot = True
                PGFLASHstate += 1
                DEBUGWRITETOFILE("PGFLASH BOOT VERIFY ...", "")
            Case 21
                'READ DISPLAY
                FetchNextLineFromFile("READBOOT")
                ' FetchNextLineFromFile signals end of file with PGFLASHaddr = -1.
                If PGFLASHaddr < 0 Then
                    PGFLASHstate = 22
                Else
                    ' The read command is "5", then the address middle byte and low byte, the
                    ' count, and the high byte. For example, &H1F000 with 16 bytes gives
                    ' Chr(&HF0), Chr(0), Chr(16), Chr(1). A record with no bytes to check sends
                    ' nothing, so the next call fetches the next line.
                    If linecount > 0 Then ST = "5" & Chr(PGFLASHaddr \ 256 Mod 256) & Chr(PGFLASHaddr Mod 256) & Chr(linecount) & Chr(PGFLASHaddr \ 65536)
                End If
            Case 22
                ' The range is already known here because FetchNextLineFromFile widens it for
                ' every non-boot record, even while the boot pass reads only boot records.
                PGFLASHdisplaymessage = "OPERATIONAL CODE FROM $" & Hex(ADDRfirst) & " TO $" & Hex(ADDRlast)
                'see if file structure is allright ...
                If CSUMbootfound <> 1 Or CSUMoperationalfound <> 1 Then
                    PGFLASHstate = 113
                Else
                    ' PGFLASHwithcontrol selects the verify-only path at 50 instead of erase and
                    ' write at 30.
                    If PGFLASHwithcontrol = True Then
                        PGFLASHstate = 50
                    Else
                        PGFLASHstate = 30
                    End If
                End If
            Case 30
                'STARTING FLASH ...
                DEBUGWRITETOFILE("PGFLASH CONTROLLER ERASE ...", "")
                PGFLASHstate = 31
            Case 31
                ' Both branches leave ST empty. PGFLASHprocessreply then needs a reply starting
                ' with bytes 2 and 0 to reach state 32, or else sets error 114.
                If BOOTversion >= 200 And BOOTversion <= 209 Then
                    'NEED TO ERASE SECTOR FROM 0 TO 32k
                    ST = ""
                Else
                    'NEED TO SET ERASE/WRITE CODE
                    ST = ""
                End If
            Case 32
                'erase sector(s) ...
                ST = GetFlashEraseMessage(1)
                If ST = "" Then PGFLASHstate = 115
            Case 33
                'erase sector(s) ...
                ST = GetFlashEraseMessage(2)
                If ST = "" Then PGFLASHstate += 1
            Case 34
                PGFLASHstate = 40
            Case 40
                'STARTING FLASH ...
                fileread.BaseStream.Seek(0, IO.SeekOrigin.Begin)
                lncnt = 0
                PGFLASHaddr = 0
                linecount = 0
                ThisBoot = True
                DEBUGWRITETOFILE("PGFLASH CONTROLLER WRITE ...", "")
                PGFLASHdisplaymessage = "WRITING NEW PROGRAM ..."
                PGFLASHstate = 41

            Case 41
                ST = ""
            Case 42
                'WRITE DISPLAY
                FetchNextLineFromFile("WRITEOPERATIONAL")
                If PGFLASHaddr < 0 Then
                    PGFLASHstate = 43
                Else
                    ' Returns "" for records whose linecount was zeroed, such as boot records, so
                    ' those records send nothing.
                    ST = GetFlashWriteMessage()
                End If
            Case 43
                'WRITE DISPLAY
                PGFLASHdisplaymessage = "PGFLASH FINISHING"
                PGFLASHstate += 1
            Case 44
                ' Sends the same slow-speed command as state 1. Any reply in states 44 to 46
                ' advances the state.
                ST = "c" & "`"
            Case 45
                ST = ""
                ' State 46 waits for PGFLASHtimedelay to reach zero before finishing.
                PGFLASHtimedelay = 3
            Case 46
                If PGFLASHtimedelay = 0 Then PGFLASHstate += 1
            Case 47
                'PGFLASH FINISHED ...
                PGFLASHstate = 1000
                PGFLASHdisplaymessage = "PGFLASH FINISHED"
                PGFLASHfinish()
                FrmMain.SecondsOfSilence = 5
            Case 50
                'STARTING FLASH ...
                fileread.BaseStream.Seek(0, IO.SeekOrigin.Begin)
                lncnt = 0
                PGFLASHaddr = 0
                linecount = 0
                ThisBoot = True
                DEBUGWRITETOFILE("PGFLASH VERIFY ...", "")
                PGFLASHdisplaymessage = "VERIFYING PROGRAM ..."
                PGFLASHstate = 51
            Case 51
                'VERIFY DISPLAY
                FetchNextLineFromFile("READOPERATIONAL")
                If PGFLASHaddr < 0 Then
                    PGFLASHstate = 52
                Else
                    ' Uses the same read command layout as the boot verify in state 21.
                    If linecount > 0 Then ST = "5" & Chr(PGFLASHaddr \ 256 Mod 256) & Chr(PGFLASHaddr Mod 256) & Chr(linecount) & Chr(PGFLASHaddr \ 65536)
                End If
            Case 52
                PGFLASHdisplaymessage = "PGFLASH VERIFY FINISHING"
                ' Jumps from 52 to 54, skipping 53.
                PGFLASHstate += 2
            Case 54
                ST = "c" & "`"
            Case 55
                ST = ""
            Case 56
                PGFLASHstate = 1000
                PGFLASHdisplaymessage = "PGFLASH VERIFY FINISHED"
                PGFLASHfinish()
            Case Else
                ' Any state without a case here, including 0, becomes the generic failure 998.
                PGFLASHstate = 998
        End Select

        ' Only the state number is logged, and only when a command is actually being sent.
        If PGTDUMPDEBUGflag Then
            If ST <> "" Then
                Dim STlog As String = "PGFLASHTX#" & PGFLASHstate.ToString
                DEBUGWRITETOFILE(STlog, "")
            End If
        End If

        Return ST
    End Function
    'reply gets each command, and state is current state (not previous)
    Public Sub PGFLASHprocessreply(reply As String)
        If PGTDUMPDEBUGflag Then
            If reply = "" Then
                Dim STlog As String = "PGFLASHRX?" & PGFLASHstate.ToString
                DEBUGWRITETOFILE(STlog, "")
            Else
                Dim STlog As String = "PGFLASHRX#" & PGFLASHstate.ToString
                DEBUGWRITETOFILE(STlog, "")
            End If
        End If

        Select Case PGFLASHstate
            Case 1
                ' A "c" reply confirms the change and records 9600. A reply starting with Chr(227)
                ' also continues, but the rate is left as it was.
                If reply.StartsWith("c") Then
                    CommsBaudRate = 9600
                    PGFLASHstate = 2
                ElseIf reply.StartsWith(Chr(227)) Then
                    PGFLASHstate = 2
                Else
                    PGFLASHstate = 101
                End If
            Case 2
                If reply.StartsWith("" & Chr(2) & Chr(0)) Then
                    PGFLASHstate = 3
                Else
                    PGFLASHstate = 102
                End If
            Case 3, 4, 5, 6, 7, 8
                If reply.StartsWith("3") Then
                    ' ProcessBOOTSTATUS returns 10 to begin the speed steps, or 103.
                    PGFLASHstate = ProcessBOOTSTATUS(reply)
                Else
                    PGFLASHstate += 1
                End If
            Case 9
            Case 10, 11, 12, 13
                If reply.StartsWith("c") Then
                    If Asc(reply) = 99 Then
                        ' The new rate is taken from element 1 of MostRecentTransmitted, which is
                        ' the command just sent.
                        CommsBaudRate = Asc(MostRecentTransmitted(1))
                        PGFLASHstate = 20
                        DEBUGWRITETOFILE("PGFLASH HIGHSPEED", "")
                    End If
                Else
                    PGFLASHstate += 1
                End If
            Case 14
                If reply.StartsWith("" & Chr(1)) Then
                    PGFLASHstate = 20
                Else
                    PGFLASHstate = 101
                End If
            Case 15
            Case 16
            Case 17
            Case 18
            Case 19
            Case 20
            Case 21, 51
                'VERIFY CODE IN BOOT AND OPERATIONAL
                If reply.StartsWith("5") Then
                    Dim isgood As Integer = CompareFetchedWithFile(reply)
                    If isgood > 99 Then
                        PGFLASHstate = isgood
                    End If
                ElseIf reply.StartsWith(Chr(181)) Then
                    PGFLASHstate = 107
                End If
            Case 22
            Case 23
            Case 24
            Case 25

            Case 26

            Case 27

            Case 28

            Case 29

            Case 30
            Case 31
                If reply.StartsWith("" & Chr(2) & Chr(0)) Then
                    PGFLASHstate += 1
                Else
                    PGFLASHstate = 114
                End If
            Case 32, 33
                ' An empty reply keeps waiting in the same state.
                If reply = "" Then
                ElseIf reply.StartsWith("7") Or reply.StartsWith("8") Then
                    PGFLASHstate += 1
                Else
                    PGFLASHstate = 115
                End If
            Case 41
                If reply.StartsWith("" & Chr(2) & Chr(0)) Then
                    PGFLASHstate += 1
                Else
                    PGFLASHstate = 114
                End If
            Case 42
                ' A good write reply leaves the state at 42 so the next record is written.
                If reply.StartsWith("6" & Chr(0)) Then
                Else
                    PGFLASHstate = 115
                End If
            Case 43
            Case 44, 45, 46
                PGFLASHstate += 1
            Case 47
            Case 48
            Case 49
            Case 50

            Case 52, 53
                'VERIFY READ DISPLAY
            Case 54, 55
                PGFLASHstate += 1
        End Select
    End Sub
    ''' <summary>
    ''' The reply must be longer than the seven-character template, so it needs at least eight
    ''' characters. The version is character 2, and the machine is characters 3 and 4 read high byte
    ''' first. For example, 1 and 12 give 268, which is HCS12X with FLASHtype 12. Returns 10 for a
    ''' known type and 103 otherwise.
    ''' </summary>
    Private Function ProcessBOOTSTATUS(reply As String) As Integer
        If reply.Length > Microsoft.VisualBasic.Len("3" & Chr(255) & Chr(2) & Chr(11) & Chr(255) & Chr(1) & Chr(9)) Then
            BOOTversion = Asc(reply.Chars(2))
            BOOTmachine = Asc(reply.Chars(3)) * 256 + Asc(reply.Chars(4))
            Dim ST As String = "BOOT V" & BOOTversion.ToString & "(" & Hex(BOOTmachine) & ")"
            If BOOTversion >= 160 And BOOTversion <= 169 Then
                If BOOTmachine = 268 Then
                    ST &= " HCS12X"
                    FLASHtype = 12
                ElseIf BOOTmachine = 320 Then
                    ST &= " HCS12X64"
                    FLASHtype = 1264
                ElseIf BOOTmachine = 378 Then
                    ST &= " HCS12XET"
                    FLASHtype = 122
                End If
            ElseIf BOOTversion >= 180 And BOOTversion <= 189 Then
                If BOOTmachine = 262 Then
                    ST &= " KE06Z128"
                    FLASHtype = 6128
                ElseIf BOOTmachine = 274 Then
                    ST &= " KE18F"
                    FLASHtype = 618
                ElseIf BOOTmachine = 258 Then
                    ST &= " KE02Z"
                    FLASHtype = 612
                ElseIf BOOTmachine = 272 Then
                    ST &= " KE16Z"
                    FLASHtype = 616
                End If
            ElseIf BOOTversion >= 200 And BOOTversion <= 209 Then
                If BOOTmachine = 288 Then
                    ST &= " GP32"
                    FLASHtype = 32
                End If
            End If
            ' FLASHtype is 0 here only when no branch matched, because PGFLASHinitialize resets it
            ' to 0. "UNKNOWN" is appended with no space before it.
            If FLASHtype = 0 Then
                ST &= "UNKNOWN"
            End If
            PGFLASHdisplaymessage = ST
            If FLASHtype = 0 Then
                Return 103
            Else
                Return 10
            End If
        Else
            Return 103
        End If
    End Function
    ''' <summary>
    ''' Parses the next line. It sets linecount to the number of data bytes to send or compare (0
    ''' means nothing), sets PGFLASHaddr (-1 at end of file), fills linebytes and may set an error
    ''' state above 99.
    ''' </summary>
    Private Sub FetchNextLineFromFile(arg As String)
        Dim checksum As Integer
        linecount = 0
        If fileread.EndOfStream Then
            PGFLASHaddr = -1
            Exit Sub
        End If
        ' Uppercasing lets the lowercase hex and the header match the uppercase tests used by
        ' ReadHexBytes.
        ln = UCase(fileread.ReadLine)
        lncnt += 1
        If filelncnt > 0 Then
            PercentThroughFile = (lncnt * 100) \ filelncnt
            If PercentThroughFile > 100 Then PercentThroughFile = 100
        End If
        If ln.StartsWith("[BOOT") And ln.EndsWith("]") Then
            ' Strips "[BOOT" and "]". For example, "[BOOT201]" has length 9, so Mid from position
            ' 6 for 3 characters gives "201", which is compared with BOOTversion as text.
            ln = Mid(ln, 6, Len(ln) - 6)
            If Format(BOOTversion, "") = ln Then
                ThisBoot = True
            Else
                ThisBoot = False
            End If
            ' A header returns with linecount 0, which leaves PGFLASHaddr at its previous value,
            ' so nothing is sent for it.
            Exit Sub
        End If
        ' ReadHexBytes takes ln by reference and removes the characters it reads, so each call
        ' below continues where the previous one stopped.
        Dim SRECtype As String = ln.Substring(0, 2)
        ln = ln.Substring(2)
        Select Case SRECtype
            Case "S0"
                'IGNORE THIS LINE!
                Exit Sub
            Case "S1"
                ' The count byte includes the address and checksum bytes. For example, "S113..."
                ' gives &H13 = 19, minus 3 = 16 data bytes. The count and address bytes also start
                ' the checksum sum.
                linecount = ReadHexBytes(ln, 1)
                checksum = linecount
                PGFLASHaddr = ReadHexBytes(ln, 2)
                checksum += PGFLASHaddr \ 256 Mod 256
                checksum += PGFLASHaddr Mod 256
                linecount -= 3
            Case "S2"
                linecount = ReadHexBytes(ln, 1)
                checksum = linecount
                PGFLASHaddr = ReadHexBytes(ln, 3)
                checksum += PGFLASHaddr \ 65536 Mod 256
                checksum += PGFLASHaddr \ 256 Mod 256
                checksum += PGFLASHaddr Mod 256
                linecount -= 4
            Case "S3"
                linecount = ReadHexBytes(ln, 1)
                checksum = linecount
                PGFLASHaddr = ReadHexBytes(ln, 4)
                checksum += PGFLASHaddr \ 16777216 Mod 256
                checksum += PGFLASHaddr \ 65536 Mod 256
                checksum += PGFLASHaddr \ 256 Mod 256
                checksum += PGFLASHaddr Mod 256
                linecount -= 5
            Case "S5", "S6", "S7", "S8", "S9"
                'IGNORE THIS LINE!
                Exit Sub
            Case Else
                ' The error is caught by the state check after the data loop. linecount is still 0
                ' at that point, so no bytes are read.
                PGFLASHstate = 106
        End Select
        ' linebytes holds 65 entries, so more than 64 data bytes is rejected. A count byte smaller
        ' than the header size gives a negative linecount and skips the data loop.
        If linecount > linebytes.Length - 1 Then
            PGFLASHstate = 104
            linecount = 0
            Exit Sub
        End If
        If linecount > 0 Then
            For CNT As Integer = 0 To linecount - 1
                linebytes(CNT) = ReadHexBytes(ln, 1)
                checksum += linebytes(CNT)
            Next
            ' The count, address, data and checksum bytes must sum to &HFF modulo 256. For
            ' example, count 4, address 0000 and data 01 sum to 5, so the checksum is FA and 5 +
            ' FA = FF. Records with no data bytes are not checked.
            checksum += ReadHexBytes(ln, 1)
            checksum = checksum Mod 256
            If checksum <> &HFF Then
                PGFLASHstate = 108
            End If
        End If
        ' An error stops the range and checksum bookkeeping for this record.
        If PGFLASHstate > 99 Then Exit Sub
        ' Boot-area records from another boot's section are dropped. Non-boot records widen the
        ' operational range using only their start address.
        If InBoot(PGFLASHaddr) = 1 Then
            If ThisBoot = False Then
                'ignore boot code record if in wrong boot ...
                linecount = 0
                Exit Sub
            End If
        Else
            If PGFLASHaddr < ADDRfirst Then ADDRfirst = PGFLASHaddr
            If PGFLASHaddr > ADDRlast Then ADDRlast = PGFLASHaddr
        End If
        ' Checksum records are recognised by fixed address and size for each boot family. The
        ' counters are reset only in PGFLASHinitialize, so they are checked once, after the boot
        ' pass. Boot records dropped just above are never counted.
        If BOOTversion >= 160 And BOOTversion <= 169 Then
            If (PGFLASHaddr = &H1F000 Or PGFLASHaddr = &H7FF000) And linecount >= 2 Then CSUMbootfound += 1
            ' 8339456 is &H7F4000, the match for &H4000 in the upper window, in the same way
            ' &H7FF000 matches &H1F000.
            If (PGFLASHaddr = &H4000 Or PGFLASHaddr = 8339456) And linecount >= 4 Then CSUMoperationalfound += 1
        ElseIf BOOTversion >= 180 And BOOTversion <= 189 Then
            If FLASHtype = 6128 Then
                'CHECKSUM AT $1FFC
                If PGFLASHaddr = &H1FFC And linecount = 4 Then CSUMbootfound += 1
                'CHECKSUM AT $1FFFC
                If PGFLASHaddr = &H1FFFC And linecount = 4 Then CSUMoperationalfound += 1
            End If
            If FLASHtype = 618 Then
                'CHECKSUM AT $3FF0
                If PGFLASHaddr = &H3FF0 And linecount = 8 Then CSUMbootfound += 1
                'CHECKSUM AT $4008
                If PGFLASHaddr = &H4008 And linecount >= 8 Then CSUMoperationalfound += 1
                'CHECKSUM AT $4000
                If PGFLASHaddr = &H4000 And linecount >= 16 Then CSUMoperationalfound += 1
            End If
            If FLASHtype = 612 Then
                'CHECKSUM AT $1FFC
                If PGFLASHaddr = &H1FFC And linecount = 4 Then CSUMbootfound += 1
                'CHECKSUM AT $1FF8
                If PGFLASHaddr = &H1FF8 And linecount = 8 Then CSUMbootfound += 1
                'CHECKSUM AT $4008
                If PGFLASHaddr = &H4008 And linecount >= 8 Then CSUMoperationalfound += 1
            End If
            If FLASHtype = 616 Then
                'CHECKSUM AT $1FF0
                If PGFLASHaddr = &H1FF0 And linecount = 8 Then CSUMbootfound += 1
                'CHECKSUM AT $4008
                If PGFLASHaddr = &H4008 And linecount >= 8 Then CSUMoperationalfound += 1
            End If
        ElseIf BOOTversion >= 200 And BOOTversion <= 209 Then
            'CHECKSUM AT $1F800
            If PGFLASHaddr = 129024 And linecount = 2 Then CSUMbootfound += 1
            'CHECKSUM AT $18000
            If PGFLASHaddr = 98304 And linecount = 4 Then CSUMoperationalfound += 1
        End If
        ' Each pass keeps only its own records: the boot pass keeps boot addresses, and the
        ' operational passes keep the rest. Zeroing happens after the counting, so the counts
        ' include every record.
        If arg = "READBOOT" And InBoot(PGFLASHaddr) = 0 Then
            linecount = 0
        End If
        If (arg = "READOPERATIONAL" Or arg = "WRITEOPERATIONAL") And InBoot(PGFLASHaddr) = 1 Then
            linecount = 0
        End If
        ' With IgnoreBOOTcode set, boot records send nothing on any pass, so the boot verify
        ' checks no bytes.
        If IgnoreBOOTcode = True Then
            If InBoot(PGFLASHaddr) = 1 Then
                linecount = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' Pass 1 sets the display text and returns the first erase command for the flash type. Pass 2
    ''' returns a second command, and "" means none. Unknown types return "".
    ''' </summary>
    Private Function GetFlashEraseMessage(pass As Integer) As String
        If pass = 1 Then
            Select Case FLASHtype
                Case 32
                    'NEED TO FLASH SECTOR FROM 0 TO 32K ...
                    PGFLASHdisplaymessage = "ERASING GP32 CONTROLLER ..."
                    ' The erase range is given as the high bytes of the operational range. For
                    ' example, &H8000 to &HFFF0 gives Chr(&H80) and Chr(&HFF).
                    Return "8" & Chr(ADDRfirst \ 256) & Chr(ADDRlast \ 256)
                Case 12, 122, 1264
                    'NEED TO SET ERASE/WRITE CODES ...
                    PGFLASHdisplaymessage = "ERASING HCS12X CONTROLLER ..."
                    Return ""
                Case 6128
                    PGFLASHdisplaymessage = "ERASING KE06Z CONTROLLER ..."
                    Return "" & Chr(223) & "@"
                Case 618
                    PGFLASHdisplaymessage = "ERASING KE18F/RA2L1 CONTROLLER ..."
                    Return ""
                Case 612, 616
                    PGFLASHdisplaymessage = "ERASING KE02Z/KE16Z CONTROLLER ..."
                    Return ""
            End Select
        ElseIf pass = 2 Then
            Select Case FLASHtype
                Case 12, 122, 1264
                    'NEED TO ERASE FLASH ...
                    Return ""
            End Select
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Pads the record with &amp;HFF up to the alignment the flash type needs: 2 bytes for type 12,
    ''' 8 bytes for 1264, 618 and 122, and 4 bytes for 6128, 612 and 616. For example, type 618 with
    ''' 13 bytes is padded to 16. The command header matches the read command with "6" in front,
    ''' followed by the data bytes.
    ''' </summary>
    Private Function GetFlashWriteMessage() As String
        Dim ST As String
        Dim crs As Integer
        If linecount = 0 Then Return ""
        If FLASHtype = 12 Then
            If (linecount And 1) <> 0 Then
                linebytes(linecount) = &HFF
                linecount += 1
            End If
        End If
        If FLASHtype = 1264 Or FLASHtype = 618 Or FLASHtype = 122 Then
            While (linecount And 7) <> 0
                linebytes(linecount) = &HFF
                linecount += 1
            End While
        End If
        If FLASHtype = 6128 Or FLASHtype = 612 Or FLASHtype = 616 Then
            While (linecount And 3) <> 0
                linebytes(linecount) = &HFF
                linecount += 1
            End While
        End If

        ST = "6" & Chr(PGFLASHaddr \ 256 Mod 256) & Chr(PGFLASHaddr Mod 256) & Chr(linecount) & Chr(PGFLASHaddr \ 65536)
        For crs = 1 To linecount
            ST &= Chr(linebytes(crs - 1))
        Next

        Return ST
    End Function
    ''' <summary>
    ''' In the reply, character 1 is the byte count and the bytes start at character 2. Returns 109
    ''' when the count differs from linecount, 120 or 110 at the first differing byte (120 during
    ''' the operational verify in state 51, 110 during the boot verify), 112 when the reply is too
    ''' short or too long for controllerbytes, and 0 on a full match.
    ''' </summary>
    Private Function CompareFetchedWithFile(reply As String) As Integer
        Try
            controllercount = Asc(reply.Substring(1, 1))
            For CNT As Integer = 0 To controllercount - 1
                controllerbytes(CNT) = Asc(reply.Substring(CNT + 2, 1))
            Next
            If controllercount <> linecount Then Return 109
            For CNT As Integer = 0 To controllercount - 1
                If controllerbytes(CNT) <> linebytes(CNT) Then
                    byteserrorposition = CNT
                    If PGFLASHstate > 50 Then
                        Return 120
                    Else
                        Return 110
                    End If
                End If
            Next
        Catch
            Return 112
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Reads cnt bytes as pairs of uppercase hex digits, high byte first, and removes them from ln.
    ''' For example, "1F00" with cnt 2 gives &amp;H1F00. On error it sets the state and returns 0,
    ''' and callers detect this through PGFLASHstate &gt; 99. A four-byte value above &amp;H7FFFFFFF
    ''' does not fit the Integer return, so the conversion throws.
    ''' </summary>
    Private Function ReadHexBytes(ByRef ln As String, cnt As Integer) As Integer
        Dim HexDigits As String = "0123456789ABCDEF"
        Dim NibbleChar As String, Nibble As Integer, HighNibble As Integer
        Dim Value As Long = 0
        While cnt > 0
            If Microsoft.VisualBasic.Len(ln) < 2 Then
                PGFLASHstate = 104
                Return 0
            End If
            NibbleChar = ln.Substring(0, 1)
            ln = ln.Substring(1)
            ' InStr returns 0 for a character that is not a hex digit, so Nibble becomes -1 and
            ' the check below sets error 105.
            Nibble = InStr(HexDigits, NibbleChar, CompareMethod.Binary) - 1
            HighNibble = Nibble

            NibbleChar = ln.Substring(0, 1)
            ln = ln.Substring(1)
            Nibble = InStr(HexDigits, NibbleChar, CompareMethod.Binary) - 1
            If Nibble < 0 Or Nibble > &HF Or HighNibble < 0 Or HighNibble > &HF Then
                PGFLASHstate = 105
                Return 0
            End If
            Value = (Value * 256) + (HighNibble * 16) + Nibble
            cnt -= 1
        End While
        Return Value
    End Function
    ''' <summary>
    ''' Returns 1 when the address is in the boot area for the current boot family. For 200 to 209,
    ''' &amp;H18000 gives 0 and &amp;H1F800 gives 1. Any unrecognised version treats every address
    ''' as boot.
    ''' </summary>
    Private Function InBoot(adr As Long) As Integer
        If BOOTversion >= 160 And BOOTversion <= 169 Then
            If adr >= &H1F000 And adr <= &H1FFFF Then Return 1 'BOOT
            If adr >= &H7FF000 And adr <= &H7FFFFF Then Return 1 'BOOT MIRROR
            Return 0
        ElseIf BOOTversion >= 180 And BOOTversion <= 189 Then
            If adr < &H4000 Then Return 1
            Return 0
        ElseIf BOOTversion >= 200 And BOOTversion <= 209 Then
            If adr < &H1F800 Then Return 0
        End If
        Return 1 'BOOT
    End Function

End Module
