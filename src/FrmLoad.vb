' Reads a settings or clone file chosen elsewhere (LOADfilename), checks it line by line, and
' collects the values it holds into a per-address table and a clone byte buffer. The Load event
' parses the file, then DoTheChanges compares the collected values against the current ones
' (AddrValue, CloneData) and lists the differences, setting LOADphase. OK writes the differences
' through shared request flags (NeedToChangeAValue, NeedToFLASHWRITE) and busy-waits until code
' elsewhere clears them or sets a failure flag. When model, standard or customer values differ,
' they are written first; after the controller state reaches 210 the list is rebuilt and OK must
' be pressed again. Every exit goes through Me.Close, and FormClosing reports completion through
' LOADhasfinished.
Option Explicit On
Option Strict On
Imports System.IO
Imports System.Threading
Imports Microsoft.VisualBasic.FileIO

Public Class FrmLoad

    ''' <summary>
    ''' Step reached by DoTheChanges: 1 while it runs, 2 when a plain load has model, standard or
    ''' customer changes waiting, 3 once the remaining changes are listed. OK writes those three
    ''' first in phases 1 and 2, and Cancel in phase 2 skips them instead of closing.
    ''' </summary>
    Dim LOADphase As Integer
    ''' <summary>
    ''' Set by Cancel in phase 2 so DoTheChanges skips the model, standard and customer check;
    ''' DoTheChanges clears it again before counting the other changes.
    ''' </summary>
    Dim LOADphaseskip12 As Boolean

    ''' <summary>
    ''' The form is placed at (X, Y) only when both are greater than zero; otherwise it keeps its
    ''' default position.
    ''' </summary>
    Public X As Integer = 0 'requested TOP-LEFT-CORNER from HID TOP-LEFT
    Public Y As Integer = 0

    ''' <summary>
    ''' Holds one pending value per address, from 0 to MaxAddresses. -1 means the file gave no value
    ''' for that address, so every later comparison first requires a value of zero or more.
    ''' </summary>
    Dim AddrNewValue(MaxAddresses) As Short
    ''' <summary>
    ''' Both stay -1 until a MODEL= or CUST= line gives an address. A second line of the same kind
    ''' aborts the load, so each is set at most once.
    ''' </summary>
    Dim addrMODELload As Integer
    Dim addrCUSTload As Integer

    '-----------------------------------------------------------
    Private Sub FrmLoad_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim addr As Integer
        Dim linein As String
        Dim filepartM As String
        Dim filepartV As String
        Dim lookstate As Integer
        Dim CloneCanHandleThisCLONEsection As Boolean
        Dim eq1 As Integer
        Dim hexText As String
        Dim addrstring As String
        Dim datastring As String
        Dim addrx As Integer
        Dim datax As Integer
        Dim loadlineinputcount As Integer

        ' Clears the state of any earlier load, because the form's list and the shared failure
        ' flag are reused.
        LstLoad.Items.Clear()
        LoadHasFailed = False
        LOADphaseskip12 = False

        If X > 0 And Y > 0 Then
            Me.Location = New Point(X, Y)
        End If

        ' If the file cannot be opened, only a popup text is set and the form closes; no exception
        ' leaves this handler.
        Dim fileReader As StreamReader
        Try
            fileReader = My.Computer.FileSystem.OpenTextFileReader(LOADfilename)
        Catch
            FrmMessagePopupText = "LOAD FILE FAILURE!" & vbCrLf & LOADfilename
            Me.Close()
            Exit Sub
        End Try

        ' Every address starts as "not in file", so values from an earlier load cannot be written
        ' again.
        For addr = 0 To MaxAddresses
            AddrNewValue(addr) = -1
        Next

        ' Clone bytes use the same -1 marker. OK refuses to flash any block that still holds a
        ' byte outside 0 to 255.
        For addr = 0 To NewCloneData.GetUpperBound(0)
            NewCloneData(addr) = -1
        Next

        ' Offline loads have no controller to give the clone range. First starts at the largest
        ' six-digit hex address and Last at zero, so the first $ line sets both bounds and later
        ' lines only widen them.
        If OFFLINEmode > 0 Then
            CloneAddrFirst = 16777215
            CloneAddrLast = 0
        End If

        LstLoad.Items.Add("LOADING " & LOADfilename)
        Me.Text = "LOADING " & FrmFileOpen.SplitFilename(LOADfilename)
        ' Setting TopMost and then clearing it brings the form to the front without keeping it
        ' above other windows.
        Me.TopMost = True
        Me.TopMost = False

        ' lookstate: 0 before any data section, 1 on a section header (check the PGT parts), 2
        ' inside a valid [EZcalProDATA] section, 3 done and ignoring lines, 12 for A lines, 13 for
        ' $ lines.
        filepartM = ""
        filepartV = ""
        addrMODELload = -1
        addrCUSTload = -1
        lookstate = 0
        CloneCanHandleThisCLONEsection = False

        loadlineinputcount = 0
        Do While Not fileReader.EndOfStream
            linein = fileReader.ReadLine()
            loadlineinputcount += 1

            ' Substring(4) keeps everything after "PGT=", so "PGT=M12" gives "M12". A second M
            ' line aborts the load instead of replacing the first.
            If linein.StartsWith("PGT=M") Then
                If filepartM <> "" Then
                    FrmMessagePopupText = "LOAD ERROR: REPEATED PGT=M AT LINE " & loadlineinputcount.ToString & "!"
                    fileReader.Close()
                    Me.Close()
                    Exit Sub
                End If
                filepartM = linein.Substring(4)
            End If
            '--
            If linein.StartsWith("PGT=V") Then
                If filepartV <> "" Then
                    FrmMessagePopupText = "LOAD ERROR: REPEATED PGT=V AT LINE " & loadlineinputcount.ToString & "!"
                    fileReader.Close()
                    Me.Close()
                    Exit Sub
                End If
                filepartV = linein.Substring(4)
            End If
            ' For control and offline loads, each line's first characters choose the state. "A"
            ' gives 12, "$" gives 13 and "EOF" gives 3; other lines keep the current state. A
            ' plain load rejects A lines outright.
            If LOADwithcontrol Or OFFLINEmode > 0 Then
                If linein = "CLONEOK=YES" Then
                    CloneCanHandleThisCLONEsection = True
                ElseIf linein = "EOF" Then
                    lookstate = 3
                ElseIf linein.StartsWith("A") Then
                    lookstate = 12
                ElseIf linein.StartsWith("$") Then
                    lookstate = 13
                End If
            Else
                If linein.StartsWith("A") Then '--NOT CALIBRATION LOAD, NO CLONE SUPPORT 
                    FrmMessagePopupText = "LOAD ERROR: USE CTRL-LOAD FOR CLONE FILES!"
                    fileReader.Close()
                    Me.Close()
                    Exit Sub
                End If
            End If
            ' In a control load, any section header seen before CLONEOK=YES aborts the load.
            ' [EZcalProDATA] is accepted only while lookstate is still 0. Any other header ends a
            ' valid section (2 to 3), and [EZcalProMOREDATA] starts a new header check only for
            ' control or offline loads.
            If linein.StartsWith("[") And linein.EndsWith("]") Then
                If LOADwithcontrol And Not CloneCanHandleThisCLONEsection Then '--calibration load, CLONE section - no match
                    FrmMessagePopupText = "LOAD ERROR: FILE HAS NO CLONE SUPPORT!"
                    fileReader.Close()
                    Me.Close()
                    Exit Sub
                End If
                If linein = "[EZcalProDATA]" Then
                    If lookstate > 0 Then 'invalid one-time 'valid' section
                        FrmMessagePopupText = "LOAD ERROR: REPEATED [EZcalProDATA] AT LINE " & loadlineinputcount.ToString & "!"
                        fileReader.Close()
                        Me.Close()
                        Exit Sub
                    End If
                    lookstate = 1
                Else
                    If lookstate = 2 Then 'valid one-time 'valid' section
                        lookstate = 3
                    End If
                    If linein = "[EZcalProMOREDATA]" Then
                        If LOADwithcontrol Or OFFLINEmode > 0 Then
                            lookstate = 1
                        Else
                        End If
                    End If
                End If
            End If
            ' State 1 runs on the header line itself, so both PGT=M and PGT=V must appear earlier
            ' in the file.
            If lookstate = 1 Then 'looking for M/V 
                If filepartM = "" Or filepartV = "" Then
                    FrmMessagePopupText = "LOAD ERROR: NO PGT=M/V DATA AT LINE " & loadlineinputcount.ToString
                    fileReader.Close()
                    Me.Close()
                    Exit Sub
                End If
                ' Offline mode 1 adopts the machine code from the file, looks for the matching
                ' .EZPGT file under MENUFILES, and spins until code elsewhere moves EZCOMMSstate
                ' from 11 to 200 or higher. Mode 2 then makes DoTheChanges copy the values
                ' directly.
                If OFFLINEmode = 1 Then '--filepartM filepartV came from valid load 
                    MachineCodeMpart = filepartM
                    MachineCodeVpart = filepartV
                    MachineCode = filepartM & filepartV
                    If OFFLINEmpartmissing Then
                        OFFLINEmpartmissing = False
                        ' SaveSetting stores the M part under this application's name in the VB
                        ' settings registry area.
                        SaveSetting("EZPGT2024", "FilesSAVELOAD", "RecentM0", MachineCodeMpart)
                    End If
                    ' The menu file name is the M and V parts together, e.g. M12 and V4 give
                    ' "M12V4.EZPGT".
                    PGTfullfilename = Application.StartupPath & "\MENUFILES\" & MachineCode & ".EZPGT"
                    If File.Exists(PGTfullfilename) And PGTfileisbad = False Then
                        EZCOMMSstate = 11 '--FOR OFFLINE WE CAN FIX COMMS - SAME MENU 
                        Do
                        Loop Until EZCOMMSstate >= 200
                        OFFLINEmode = 2 '--2 means matching menu file now found 
                    Else
                        FrmMessagePopupText = "OFFLINE LOAD ERROR: NO MENU FILE " & vbCrLf & "(LOOKING FOR " & MachineCode & ".EZPGT)"
                        MachineCode = ""
                        PGTfullfilename = ""
                        fileReader.Close()
                        Me.Close()
                        Exit Sub
                    End If
                End If
                ' Only the M part has to match. File M12 with V3 still passes against machine code
                ' "M12V4", and file M1 does not.
                If filepartM <> MachineCodeMpart Then
                    FrmMessagePopupText = "LOAD ERROR: WRONG CONTROLLER " & filepartM & filepartV & "<>" & MachineCode & " AT LINE " & loadlineinputcount.ToString
                    fileReader.Close()
                    Me.Close()
                    Exit Sub
                End If

                ' Later lines are read as ADDR=VALUE until another header moves the state to 3.
                lookstate = 2 'valid [EZcalProDATA] start
            ElseIf lookstate = 2 Then 'looking for ADDR=VALUE in valid section
                ' Blank lines inside the section are allowed and skipped.
                If linein = "" Then
                    'skip
                Else
                    ' The split is at the first '=', so "MODEL = 12" gives the key "MODEL" and the
                    ' value "12" after the spaces are trimmed.
                    eq1 = linein.IndexOf("=")
                    If eq1 < 0 Then
                        FrmMessagePopupText = "LOAD ERROR: INVALID LINE " & loadlineinputcount.ToString & ": " & linein
                        fileReader.Close()
                        Me.Close()
                        Exit Sub
                    End If
                    addrstring = linein.Substring(0, eq1)
                    addrstring = addrstring.Trim(New Char() {" "c}) 'trim or val error if e.g. space before 
                    datastring = linein.Substring(eq1 + 1)
                    datastring = datastring.Trim(New Char() {" "c}) 'trim or val error if e.g. space before 
                    ' Val reads only the leading number and returns 0 for text that is not a
                    ' number, so "12abc" is taken as 12. "abc" gives 0 with a text other than "0"
                    ' and is rejected. Values outside the Short range, such as 40000, are rejected
                    ' as well.
                    addrx = CInt(Val(addrstring))
                    datax = CInt(Val(datastring))
                    If (datax = 0 And datastring <> "0") Or datax > Short.MaxValue Or datax < Short.MinValue Then
                        FrmMessagePopupText = "LOAD ERROR: INVALID VALUE AT LINE " & loadlineinputcount.ToString & "(" & linein & ")!"
                        fileReader.Close()
                        Me.Close()
                        Exit Sub
                    End If
                    ' MODEL= and CUST= give the address that holds the model or customer value,
                    ' not the value itself. When the current menu already defines that address
                    ' (AddrModel or AddrCustomer 0 or more), the two must agree.
                    If addrstring = "MODEL" Then
                        If addrMODELload >= 0 Then
                            FrmMessagePopupText = "LOAD ERROR: REPEATED MODEL= AT LINE " & loadlineinputcount.ToString & "!"
                            fileReader.Close()
                            Me.Close()
                            Exit Sub
                        End If
                        addrMODELload = datax
                        If AddrModel >= 0 And AddrModel <> addrMODELload Then
                            FrmMessagePopupText = "LOAD ERROR: DIFFERENT MODEL ADDR AT LINE " & loadlineinputcount.ToString & " (" & addrMODELload.ToString & "<>" & AddrModel.ToString & ")!"
                            fileReader.Close()
                            Me.Close()
                            Exit Sub
                        End If
                    ElseIf addrstring = "CUST" Then
                        If addrCUSTload >= 0 Then
                            FrmMessagePopupText = "LOAD ERROR: REPEATED CUST= AT LINE " & loadlineinputcount.ToString & "!"
                            fileReader.Close()
                            Me.Close()
                            Exit Sub
                        End If
                        addrCUSTload = datax
                        If AddrCustomer >= 0 And AddrCustomer <> addrCUSTload Then
                            FrmMessagePopupText = "LOAD ERROR: DIFFERENT CUST ADDR AT LINE " & loadlineinputcount.ToString & " (" & addrCUSTload.ToString & "<>" & AddrCustomer.ToString & ")!"
                            fileReader.Close()
                            Me.Close()
                            Exit Sub
                        End If
                    Else
                        ' The same Val test applies to the address, so a key such as "X5" reads as
                        ' 0 and is rejected unless the text is exactly "0".
                        If addrx = 0 And addrstring <> "0" Then
                            FrmMessagePopupText = "LOAD ERROR: INVALID VALUE AT LINE " & loadlineinputcount.ToString & "(" & linein & ")!"
                            fileReader.Close()
                            Me.Close()
                            Exit Sub
                        End If
                        If addrx > 9999 Or addrx < 0 Then
                            FrmMessagePopupText = "LOAD ERROR: INVALID ADDRESS AT LINE " & loadlineinputcount.ToString & "(" & linein & ")!"
                            fileReader.Close()
                            Me.Close()
                            Exit Sub
                        End If
                        ' The value was checked above to fit a Short.
                        AddrNewValue(addrx) = CShort(datax) 'VALUE FROM LOADED FILE
                    End If
                End If
            ElseIf lookstate = 12 Then 'looking for [A]ADDR=VALUE
                ' The leading 'A' is dropped and the line is parsed like a data-section line, e.g.
                ' "A123=45" sets address 123 to 45. Here the address limit is MaxAddresses instead
                ' of 9999.
                linein = linein.Substring(1)
                eq1 = linein.IndexOf("=")
                If eq1 < 0 Then
                    FrmMessagePopupText = "LOAD ERROR: INVALID LINE " & loadlineinputcount.ToString & ": " & linein
                    fileReader.Close()
                    Me.Close()
                    Exit Sub
                End If
                addrstring = linein.Substring(0, eq1)
                addrstring = addrstring.Trim(New Char() {" "c}) 'trim or val error if e.g. space before 
                datastring = linein.Substring(eq1 + 1)
                datastring = datastring.Trim(New Char() {" "c}) 'trim or val error if e.g. space before 
                addrx = CInt(Val(addrstring))
                datax = CInt(Val(datastring))
                If (datax = 0 And datastring <> "0") Or datax > Short.MaxValue Or datax < Short.MinValue Then
                    FrmMessagePopupText = "LOAD ERROR: INVALID VALUE AT LINE " & loadlineinputcount.ToString & "(" & linein & ")!"
                    fileReader.Close()
                    Me.Close()
                    Exit Sub
                End If
                If addrx > MaxAddresses Or addrx < 0 Then
                    ' The message puts the 'A' back, because linein lost it above.
                    FrmMessagePopupText = "LOAD ERROR: INVALID ADDRESS AT LINE " & loadlineinputcount.ToString & "(A" & linein & ")!"
                    fileReader.Close()
                    Me.Close()
                    Exit Sub
                End If
                AddrNewValue(addrx) = CShort(datax) 'VALUE FROM LOADED FILE
            ElseIf lookstate = 13 Then 'looking for $ADDR=VALUE...(xml allowed)
                ' A $ line holds a six-digit hex start address and a hex string with exactly one
                ' flash block of bytes.
                linein = linein.Substring(1)
                eq1 = linein.IndexOf("=")
                If eq1 < 0 Then
                    FrmMessagePopupText = "LOAD ERROR: INVALID LINE " & loadlineinputcount.ToString & ": " & linein
                    fileReader.Close()
                    Me.Close()
                    Exit Sub
                End If
                addrstring = linein.Substring(0, eq1)
                addrstring = addrstring.Trim(New Char() {" "c}) 'trim or val error if e.g. space before 
                datastring = linein.Substring(eq1 + 1)
                datastring = datastring.Trim(New Char() {" "c}) 'trim or val error if e.g. space before 

                ' The address is read as hex and written back as hex padded to six digits, and the
                ' result must match the text exactly. "00A100" passes; "A100" (too short) and
                ' "00a100" (Hex gives upper case) fail.
                addr = CInt(Val("&h" & addrstring))
                hexText = Hex(addr)
                Do While hexText.Length < 6
                    hexText = "0" & hexText
                Loop
                If hexText <> addrstring Then
                    FrmMessagePopupText = "LOAD ERROR: INVALID ADDRESS AT LINE " & loadlineinputcount.ToString & "($" & addrstring & ")!"
                    fileReader.Close()
                    Me.Close()
                    Exit Sub
                End If

                ' Offline, each start address widens the range. Online the range comes from
                ' outside this form, and any address outside it is rejected.
                If OFFLINEmode > 0 Then
                    If CloneAddrFirst > addr Then CloneAddrFirst = addr 'OFFLINE ONLY 
                    If CloneAddrLast < addr Then CloneAddrLast = addr 'OFFLINE ONLY 
                End If
                If addr < CloneAddrFirst Or addr > CloneAddrLast Then
                    FrmMessagePopupText = "LOAD ERROR: OUT-OF-RANGE ADDRESS AT LINE " & loadlineinputcount.ToString & "($" & addrstring & ")!"
                    fileReader.Close()
                    Me.Close()
                    Exit Sub
                End If
                ' Each byte takes two hex characters, so the text length must be twice
                ' OVERLOADFLASHBLOCKSIZE.
                If datastring.Length <> OVERLOADFLASHBLOCKSIZE * 2 Then
                    FrmMessagePopupText = "LOAD ERROR: INVALID BYTE SIZE AT LINE " & loadlineinputcount.ToString
                    fileReader.Close()
                    Me.Close()
                    Exit Sub
                End If
                ' Each pair passes the same round-trip test (two upper-case digits) and is stored
                ' at its offset from CloneAddrFirst, one byte per step. With CloneAddrFirst =
                ' &H100, "$000100=0AFF…" stores 10 at index 0 and 255 at index 1.
                Do While datastring.Length > 1
                    eq1 = CInt(Val("&h" & datastring.Substring(0, 2)))
                    hexText = Hex(eq1)
                    Do While hexText.Length < 2
                        hexText = "0" & hexText
                    Loop
                    If hexText <> datastring.Substring(0, 2) Then
                        FrmMessagePopupText = "LOAD ERROR: INVALID BYTE AT LINE " & loadlineinputcount.ToString & "($" & datastring.Substring(0, 2) & ")!"
                        fileReader.Close()
                        Me.Close()
                        Exit Sub
                    End If
                    datastring = datastring.Substring(2)
                    NewCloneData(addr - CloneAddrFirst) = eq1 'VALUE FROM LOADED FILE
                    addr += 1
                Loop
            End If
        Loop
        ' Only a file that reaches its end with no error gets here; every error path has already
        ' closed the reader and the form.
        fileReader.Close()

        Call DoTheChanges()

    End Sub

    Private Sub cmdLoadCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdLoadCancel.Click
        ' Cancel in phase 2 of a plain load does not close the form. It lists the other changes
        ' without the model part, and a later OK then writes only those.
        If LOADwithcontrol = False And LOADphase = 2 Then '--IGNORE LOCKED MODEL CHANGES AND SHOW THE REST FOR SCHEDULING 
            LstLoad.Items.Add("IGNORING CHANGED MODEL!")
            LOADphaseskip12 = True
            Call DoTheChanges()
        Else
            Me.Close()
        End If
    End Sub

    Private Sub cmdLoadOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdLoadOK.Click
        Dim addrLIST As Integer
        Dim changecountsofar As Integer
        Dim skipcountsofar As Integer
        Dim byteAddr As Integer
        Dim snd As String
        Dim byteValue As Integer
        Dim skip As Boolean
        changecountsofar = 0
        skipcountsofar = 0

        ' Customer, standard and model are written in that order, and only where the file has a
        ' value that differs. Each write fills the NeedToChangeValue fields, raises
        ' NeedToChangeAValue, and spins until code elsewhere clears it or sets LoadHasFailed. A
        ' failure leaves the form open with the error in the list.
        If LOADphase = 1 Or LOADphase = 2 Then '--IF MODEL CHANGES, THEN DO THAT FIRST (need controller GENERATE)
            If addrCUSTload >= 0 Then
                If AddrValue(addrCUSTload) <> AddrNewValue(addrCUSTload) And AddrNewValue(addrCUSTload) >= 0 Then
                    NeedToChangeValueAddr = addrCUSTload
                    NeedToChangeValueLength = 1
                    NeedToChangeValueValue = AddrNewValue(addrCUSTload)
                    NeedToChangeValueHex = False
                    NeedToChangeAValue = True
                    Do While NeedToChangeAValue
                        If Volatile.Read(LoadHasFailed) = True Then
                            NeedToChangeAValue = False
                            LstLoad.Items.Add("FAILURE TRYING TO WRITE ADDR=" & NeedToChangeValueAddr.ToString) '('fail exit)
                            Exit Sub
                        End If
                    Loop 'WAIT FOR COMPLETION
                    LstLoad.Items.Add("WROTE " & NeedToChangeValueValue.ToString & " TO ADDR=" & NeedToChangeValueAddr.ToString)
                    changecountsofar += 1
                End If
            End If

            If AddrStandard >= 0 Then
                If AddrValue(AddrStandard) <> AddrNewValue(AddrStandard) And AddrNewValue(AddrStandard) >= 0 Then
                    NeedToChangeValueAddr = AddrStandard
                    NeedToChangeValueLength = 1
                    NeedToChangeValueValue = AddrNewValue(AddrStandard)
                    NeedToChangeValueHex = False
                    NeedToChangeAValue = True
                    Do While NeedToChangeAValue
                        If Volatile.Read(LoadHasFailed) = True Then
                            NeedToChangeAValue = False
                            LstLoad.Items.Add("FAILURE TRYING TO WRITE ADDR=" & NeedToChangeValueAddr.ToString) '('fail exit)
                            Exit Sub
                        End If
                    Loop 'WAIT FOR COMPLETION
                    LstLoad.Items.Add("WROTE " & NeedToChangeValueValue.ToString & " TO ADDR=" & NeedToChangeValueAddr.ToString)
                    changecountsofar += 1
                End If
            End If

            If addrMODELload >= 0 Then
                If AddrValue(addrMODELload) <> AddrNewValue(addrMODELload) And AddrNewValue(addrMODELload) >= 0 Then
                    NeedToChangeValueAddr = addrMODELload
                    NeedToChangeValueLength = 1
                    NeedToChangeValueValue = AddrNewValue(addrMODELload)
                    NeedToChangeValueHex = False
                    NeedToChangeAValue = True
                    Do While NeedToChangeAValue
                        If Volatile.Read(LoadHasFailed) = True Then
                            NeedToChangeAValue = False
                            LstLoad.Items.Add("FAILURE TRYING TO WRITE ADDR=" & NeedToChangeValueAddr.ToString) '('fail exit)
                            Exit Sub
                        End If
                    Loop 'WAIT FOR COMPLETION
                    LstLoad.Items.Add("WROTE " & NeedToChangeValueValue.ToString & " TO ADDR=" & NeedToChangeValueAddr.ToString)
                    changecountsofar += 1
                End If
            End If

            ' If any of these values were written, the controller is asked for state 200 and the
            ' loop waits until it reports 210 or more. DoTheChanges then rebuilds the list against
            ' the refreshed values, and OK must be pressed again for the rest.
            If changecountsofar > 0 Then
                LstLoad.Items.Add("MODEL HAS BEEN UPDATED - NOW READY TO UPDATE OTHER DATA ...")
                LstLoad.Items.Add("")
                NewEZCOMMSstate = 200 '--need controller GENERATE
                If LOADwithcontrol = False Then
                    FrmMessagePopupText = "WRITTEN " & changecountsofar.ToString & " VALUES TO CONTROLLER"
                End If
                Do
                Loop Until EZCOMMSstate >= 210
                Call DoTheChanges()
                Exit Sub
            End If
        End If

        'THIS SECTION IS ENTERED ONLY IF 1ST-RUN BEGINS WITH LOADphase 1 OR 2 BUT NO MODEL/STANDARD/CUSTOMERinfo CHANGES
        addrLIST = 0
        ' Online, the model and customer addresses (and the standard address on a plain load) are
        ' left out here because the block above handles them. Offline, every differing value is
        ' copied into AddrValue and marked updated, with no controller write.
        Do While addrLIST <= MaxAddresses
            ' A plain load leaves the standard address, as its list does, once CANCEL has left the model.
            If (addrLIST = addrCUSTload Or addrLIST = addrMODELload Or (addrLIST = AddrStandard And Not LOADwithcontrol)) And OFFLINEmode = 0 Then
                'NOP
            Else
                If AddrNewValue(addrLIST) >= 0 And AddrNewValue(addrLIST) <> AddrValue(addrLIST) Then
                    If OFFLINEmode > 0 Then
                        AddrValue(addrLIST) = AddrNewValue(addrLIST)
                        AddrUpdated(addrLIST) = True
                    Else
                        skip = False
                        ' Control loads skip the three calibration-date and three hours addresses
                        ' in 1000 to 1099. They also skip readings in 2000 to 2099 whose companion
                        ' value 400 addresses higher is above 127. A restore load clears every
                        ' skip.
                        If LOADwithcontrol Then '--CALIBRATION LOAD ('write' only differences)
                            If addrLIST >= 1000 And addrLIST <= 1099 Then 'for watchtypecodes/cats - date/clock only advance, never go back
                                If addrLIST = CloneAddrCaldate + 0 Or addrLIST = CloneAddrCaldate + 1 Or addrLIST = CloneAddrCaldate + 2 Then skip = True
                                If addrLIST = CloneAddrHours + 0 Or addrLIST = CloneAddrHours + 1 Or addrLIST = CloneAddrHours + 2 Then skip = True
                            End If
                            If addrLIST >= 2000 And addrLIST <= 2099 Then 'written pages (actual readings)              
                                If AddrValue(addrLIST + 400) > 127 Then skip = True 'N/A in menu system
                            End If
                        End If
                        If LOADwithRestore Then skip = False
                        If skip Then 'SKIPPING
                            skipcountsofar += 1
                        Else
                            NeedToChangeValueAddr = addrLIST
                            NeedToChangeValueLength = 1
                            NeedToChangeValueValue = AddrNewValue(addrLIST)
                            NeedToChangeValueHex = False
                            NeedToChangeAValue = True
                            Do While NeedToChangeAValue
                                If Volatile.Read(LoadHasFailed) = True Then
                                    NeedToChangeAValue = False
                                    LstLoad.Items.Add("FAILURE TRYING TO WRITE ADDR=" & NeedToChangeValueAddr.ToString) '('fail exit)
                                    Exit Sub
                                End If
                            Loop 'WAIT FOR COMPLETION
                            LstLoad.Items.Add("WROTE " & NeedToChangeValueValue.ToString & " TO ADDR=" & NeedToChangeValueAddr.ToString)
                            changecountsofar += 1
                        End If
                    End If
                End If
            End If
            addrLIST += 1
        Loop

        ' Walks the clone range one flash block at a time and writes only blocks where some byte
        ' differs. changecountsofar counts differing bytes, not blocks.
        If LOADwithcontrol Then
            addrLIST = CloneAddrFirst
            Do While addrLIST < CloneAddrLast
                skip = True
                For byteAddr = addrLIST To addrLIST + OVERLOADFLASHBLOCKSIZE - 1
                    If CloneData(byteAddr - CloneAddrFirst) <> NewCloneData(byteAddr - CloneAddrFirst) Then
                        skip = False
                        changecountsofar += 1
                    End If
                Next
                If skip = False Then

                    ' Message layout: "6", address middle byte, low byte, block size, high byte,
                    ' then the data bytes. For &H012340 the address bytes are &H23, &H40 and,
                    ' after the size, &H01.
                    snd = "6" & Chr(addrLIST \ 256 Mod 256) & Chr(addrLIST Mod 256) & Chr(OVERLOADFLASHBLOCKSIZE) _
                        & Chr(addrLIST \ 65536)
                    For byteAddr = addrLIST To addrLIST + OVERLOADFLASHBLOCKSIZE - 1
                        byteValue = NewCloneData(byteAddr - CloneAddrFirst)
                        ' A byte outside 0 to 255, including the -1 of a byte the file never set,
                        ' stops the load before anything is sent for this block.
                        If byteValue >= 0 And byteValue <= 255 Then
                            snd &= Chr(NewCloneData(byteAddr - CloneAddrFirst))
                        Else '(fail exit)
                            LstLoad.Items.Add("FAILURE TRYING TO FLASHWRITE BAD DATA TO ADDR=" & Hex(byteAddr))
                            Exit Sub
                        End If
                    Next

                    ' Flash writes use their own flags. FLASHWRITEhasFailed is reset before
                    ' NeedToFLASHWRITE is raised, so a failure from an earlier block is not read
                    ' as this one's.
                    NeedToFLASHWRITEmessage = snd
                    FLASHWRITEhasFailed = False
                    NeedToChangeValueAddr = addrLIST
                    NeedToChangeValueLength = OVERLOADFLASHBLOCKSIZE
                    NeedToChangeValueHex = False
                    NeedToFLASHWRITE = True
                    Do While NeedToFLASHWRITE
                        If Volatile.Read(FLASHWRITEhasFailed) = True Then
                            NeedToFLASHWRITE = False
                            LstLoad.Items.Add("FAILURE TRYING TO FLASHWRITE ADDR=" & Hex(addrLIST)) '('fail exit)
                            Exit Sub
                        End If
                    Loop 'WAIT FOR COMPLETION
                    LstLoad.Items.Add("WROTE FLASHDATA TO ADDR=" & Hex(addrLIST))
                End If
                addrLIST += OVERLOADFLASHBLOCKSIZE
            Loop
        End If
        ' State 200 is requested online and 202 offline. The summary counts values changed or
        ' written, plus any skipped addresses.
        NewEZCOMMSstate = 200
        If OFFLINEmode > 0 Then NewEZCOMMSstate = 202
        snd = "UPDATED=" & changecountsofar.ToString
        If skipcountsofar > 0 Then snd &= " (SKIPPED " & skipcountsofar.ToString & ")"
        LstLoad.Items.Add(snd)
        If OFFLINEmode > 0 Then
            FrmMessagePopupText = "CHANGED " & changecountsofar.ToString & " VALUES"
        Else
            FrmMessagePopupText = "WRITTEN " & changecountsofar.ToString & " VALUES TO CONTROLLER"
        End If
        Me.Close()
    End Sub

    '---------------------------------------------------------
    Private Sub FrmLoad_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Every close path, including the parse errors, runs this handler. It reports the load as
        ' finished and clears the control and restore flags for the next load.
        If LOADwithRestore Then
            CloneFileHighlight = "NO"
        End If
        Volatile.Write(LOADhasfinished, True)
        Volatile.Write(LOADwithcontrol, False)
        Volatile.Write(LOADwithRestore, False) '--overkill
    End Sub

    Private Sub cmdCopyLoad_Click(sender As Object, e As EventArgs) Handles cmdCopyLoad.Click
        Dim clipboardtext As String
        clipboardtext = ""
        ' Each list line is joined with CRLF and handed over through ClipboardTextPending; this
        ' handler does not touch the clipboard itself.
        For Each entry In LstLoad.Items
            clipboardtext &= CStr(entry) & vbCrLf
        Next
        ClipboardTextPending = clipboardtext
    End Sub

    Private Sub DoTheChanges()
        Dim addrLIST As Integer
        Dim changecountsofar As Integer
        Dim changecountAFTERgenerate As Integer
        ' Reaching phase 1 again on the second pass lets OK go through the model block again; that
        ' block writes nothing once the values match.
        LOADphase = 1
        changecountsofar = 0
        changecountAFTERgenerate = 0

        ' Offline mode 2 takes the file as the new state without any confirmation. Every value
        ' present is copied into AddrValue, the mode moves to 3, controller state 200 becomes 202,
        ' and the form closes.
        If OFFLINEmode = 2 Then '--load matching source file (not missing)
            For addrLIST = 0 To MaxAddresses
                If AddrNewValue(addrLIST) >= 0 Then
                    AddrValue(addrLIST) = AddrNewValue(addrLIST)
                    AddrUpdated(addrLIST) = True
                End If
            Next
            OFFLINEmode = 3 '--3=allow interactive editing (changes for further sending), need 1-time GENERATE 
            If EZCOMMSstate = 200 Then
                EZCOMMSstate = 202
            End If
            Me.Close()
            Exit Sub
        End If

        ' Online, model, standard and customer differences are listed first. A plain load with any
        ' of them stops at phase 2 so the user can write them (OK) or skip them (Cancel). A
        ' control load lists them and goes on.
        If LOADphaseskip12 = False Then
            If addrCUSTload >= 0 And OFFLINEmode = 0 Then
                If AddrNewValue(addrCUSTload) >= 0 Then
                    If AddrNewValue(addrCUSTload) <> AddrValue(addrCUSTload) Then
                        LoadDisplayChange(addrCUSTload)
                        changecountsofar += 1
                    End If
                End If
            End If

            If AddrStandard >= 0 And OFFLINEmode = 0 Then
                If AddrNewValue(AddrStandard) >= 0 Then
                    If AddrNewValue(AddrStandard) <> AddrValue(AddrStandard) Then
                        LoadDisplayChange(AddrStandard)
                        changecountsofar += 1
                    End If
                End If
            End If

            If addrMODELload >= 0 And OFFLINEmode = 0 Then
                If AddrNewValue(addrMODELload) >= 0 Then
                    If AddrNewValue(addrMODELload) <> AddrValue(addrMODELload) Then
                        LoadDisplayChange(addrMODELload)
                        changecountsofar += 1
                    End If
                End If
            End If

            If changecountsofar > 0 And LOADwithcontrol = False Then
                LstLoad.Items.Add("MODEL NEEDS TO BE UPDATED FIRST - OK TO DO THIS ...")
                LOADphase = 2
                Exit Sub
            End If
        End If

        ' Phase 3 counts the other address changes. Control loads also count differing clone
        ' bytes, shown as "n+m".
        LOADphaseskip12 = False
        LOADphase = 3
        For addrLIST = 0 To MaxAddresses
            If (addrLIST = addrCUSTload Or addrLIST = addrMODELload Or addrLIST = AddrStandard) And OFFLINEmode = 0 Then
                'NOP
            Else
                If AddrNewValue(addrLIST) <> AddrValue(addrLIST) And AddrNewValue(addrLIST) >= 0 Then
                    changecountsofar += 1
                End If
            End If
        Next

        If LOADwithcontrol Then
            For addrLIST = CloneAddrFirst To CloneAddrLast
                If CloneData(addrLIST - CloneAddrFirst) <> NewCloneData(addrLIST - CloneAddrFirst) Then
                    changecountAFTERgenerate += 1
                End If
            Next
        End If

        If LOADwithcontrol Then
            If changecountAFTERgenerate > 0 Then
                LstLoad.Items.Add("CLONE CHANGECOUNT=" & changecountsofar.ToString & "+" & changecountAFTERgenerate.ToString)
            Else
                LstLoad.Items.Add("CLONE CHANGECOUNT=" & changecountsofar.ToString)
            End If
        Else
            LstLoad.Items.Add("CHANGECOUNT=" & changecountsofar.ToString)
        End If

        ' A file that matches the current state in every respect closes the form with a popup and
        ' nothing to confirm.
        If changecountsofar = 0 And changecountAFTERgenerate = 0 Then
            FrmMessagePopupText = "NOTHING TO CHANGE FROM LOAD" & vbCrLf & LOADfilename
            Me.Close()
            Exit Sub
        End If

        ' Every address the file sets is passed on, changed or not; LoadDisplayChange prints only
        ' those whose displayed value differs.
        For addrLIST = 0 To MaxAddresses
            If (addrLIST = addrCUSTload Or addrLIST = addrMODELload Or addrLIST = AddrStandard) And OFFLINEmode = 0 Then
                'NOP
            Else
                If AddrNewValue(addrLIST) >= 0 Then
                    LoadDisplayChange(addrLIST)
                End If
            End If
        Next
    End Sub


    '-----------------------------------------------------------------
    Private Sub LoadDisplayChange(addr As Integer)
        Dim I As Integer
        Dim mi As Integer
        Dim itemPath As String
        Dim adrlen As Integer
        Dim leveluponcheck As String
        Dim adroldval As Long
        Dim adrnewval As Long
        Dim line As String
        Dim valueoldtext As String
        Dim valuenewtext As String
        Dim checkready(8) As Short


        ' Scans every menu item that starts at this address. Several items can share one address,
        ' for example bit fields, and each is checked on its own.
        For mi = 0 To MaximumMenus
            If MenuItems(mi).AddrStart = addr Then
                adrlen = MenuItems(mi).AddrLen
                adroldval = 0
                adrnewval = 0
                ' The bytes are joined with the most significant first; AddrLen 2 with bytes 1 and
                ' 44 gives 1*256+44 = 300.
                For I = 0 To MenuItems(mi).AddrLen - 1
                    adroldval = adroldval * 256 + AddrValue(addr + I)
                    adrnewval = adrnewval * 256 + AddrNewValue(addr + I)
                Next
                ' For display codes 1 to 8, both values are masked with BitMask of that code, so a
                ' change in bits outside the mask does not count as a change.
                If MenuItems(mi).DisplayCode >= 1 And MenuItems(mi).DisplayCode <= 8 Then
                    adroldval = adroldval And BitMask(MenuItems(mi).DisplayCode)
                    adrnewval = adrnewval And BitMask(MenuItems(mi).DisplayCode)
                End If
                If adroldval <> adrnewval Then
                    itemPath = MenuItems(mi).ItemName
                    I = mi
                    leveluponcheck = ""
                    ' Each leading '>' is one menu level. For ">>Speed", with parent ">Motor"
                    ' whose parent is "Setup", the loop builds "Setup Motor Speed".
                    Do While itemPath.StartsWith(">")
                        itemPath = itemPath.Substring(1)
                        I = MenuItems(I).Parent
                        line = MenuItems(I).ItemName
                        Do While line.StartsWith(">")
                            line = line.Substring(1)
                        Loop
                        leveluponcheck = line & " " & leveluponcheck 'put at front
                    Loop
                    itemPath = leveluponcheck & itemPath
                    ' GetTextOfValue is called again until its text no longer contains "MSG#". The
                    ' same checkready array is passed to each call.
                    Do
                        valueoldtext = GetTextOfValue(MenuItems(mi), adroldval, checkready, adrlen)
                    Loop While valueoldtext.Contains("MSG#")
                    Do
                        valuenewtext = GetTextOfValue(MenuItems(mi), adrnewval, checkready, adrlen)
                    Loop While valuenewtext.Contains("MSG#")
                    ' Each change becomes one list line of the form "path CHANGES FROM old TO
                    ' new".
                    line = itemPath & " CHANGES FROM " & valueoldtext & " TO " & valuenewtext
                    LstLoad.Items.Add(line)

                End If
            End If
        Next

    End Sub

End Class
'-----------------------------------------------------------------
