Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Text.RegularExpressions

''' <summary>
''' Service window for raw controller frames, offline edits, model dumps and settings backup.
''' Closing only hides it, so one instance and its fields last between showings.
''' </summary>
Public Class FrmDebug
    ''' <summary>
    ''' Resize does nothing until Shown sets this, so layout works from the restored size and not
    ''' the designer size.
    ''' </summary>
    Dim FormIsVisible As Boolean = False                                    ' so avoid form events/resize etc ... till form shown first
    ''' <summary>
    ''' Set when a frame is handed to comms. ShowTXRX_reply drops any reply that arrives while this
    ''' is False, so a late reply cannot recolour buttons after a new click.
    ''' </summary>
    Dim DebugWaitingForReply As Boolean = False
    Const vbKeyBack As Integer = 8, vbKeyReturn As Integer = 13, vbKey0 As Integer = 48, vbKey9 As Integer = 57, vbKeyA As Integer = 65, vbKeyF As Integer = 70

    Private Sub FrmDebug_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim h, w As Integer

        cmdTXRX.Enabled = False
        txtCOMMAND.Text = ""
        txtDATA.Text = ""
        txtTX.Text = ""
        txtRX.Text = ""
        txtDecode.Text = ""

        FormIsVisible = False

        ' Load runs once per instance because closing only hides the form, so this reset does not
        ' happen again when the window is reshown.
        PGTmodeldump.ModelDumpEntryCode = ""                                  ' only used when starting up
        PGTmodeldump.ModelDumpState = 0

        '---DEBUG - temporary hack: draw debug window right of FrmMain
        Dim left, top As Integer                ' needed to temporaily store object dimensions
        left = FrmMain.Location.X
        top = FrmMain.Location.Y
        ' Places the window against the right edge of FrmMain at the same top. A saved position is
        ' never used.
        left = left + FrmMain.Width             ' Could also have used FrmMain.Right
        Me.Location = New Point(left, top)

        ' The saved size comes back as a string and is converted under Option Strict Off. On first
        ' run it is 500 wide by 700 high.
        h = GetSetting("EZPGT2024", "Debug", "Height", 700)
        w = GetSetting("EZPGT2024", "Debug", "Width", 500)
        Me.Size = New Size(w, h)

        ' MelneVioDebug True shows the frame-entry controls. Otherwise only the log and its bottom
        ' buttons are visible, and the log moves to the top-left corner.
        If MelneVioDebug = True Then
            cmdTXRX.Visible = True
            cmdRead.Visible = True
            cmdWrite.Visible = True
            txtCOMMAND.Visible = True
            txtDATA.Visible = True
            txtTX.Visible = True
            txtRX.Visible = True
            txtDecode.Visible = True
            Label1.Visible = True
            Label2.Visible = True
            Label3.Visible = True
            Label4.Visible = True
            Label5.Visible = True
            cmdBackup.Visible = True
            cmdRestore.Visible = True
        Else
            lstDebug.Location = New Point(6, 6)
        End If
    End Sub


    Private Sub FrmDebug_Shown(sender As System.Object, e As System.EventArgs) Handles MyBase.Shown
        FormIsVisible = True
        FrmDebug_Resize(sender, e)
    End Sub


    ''' <summary>
    ''' Worked example for a 1045 x 1017 form: the log is 1015 wide and 717 high (937 with the entry
    ''' controls hidden), CLEAR sits at (915, 955), COPY at (975, 955), and the data boxes are 935
    ''' wide.
    ''' </summary>
    Private Sub FrmDebug_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize    '02.05.02
        Dim ctl As System.Windows.Forms.Control
        Dim h, w As Integer
        Dim x, y As Integer
        Dim fixedheight, fixedwidth As Boolean

        ' The form itself is the sender, both from the Resize event and from the call in
        ' FrmDebug_Shown.
        ctl = sender
        If FormIsVisible = False Then Exit Sub
        h = ctl.Size.Height
        w = ctl.Size.Width
        fixedheight = False
        ' Size is clamped to at least 350 x 350. Assigning ctl.Size raises Resize again, and the
        ' rest of this pass lays out with the clamped values.
        If h < 350 Then
            h = 350
            fixedheight = True
        End If
        If w < 350 Then
            w = 350
            fixedwidth = True
        End If
        If fixedheight = True Or fixedwidth = True Then
            ctl.Size = New Size(w, h)
        End If

        Dim dwid As Integer

        Dim tmpListBoxHeight As Integer
        Dim tmpListBoxWidth As Integer

        tmpListBoxHeight = h - 300
        tmpListBoxWidth = w - 30

        If MelneVioDebug = True Then
        Else
            ' With the entry rows hidden the log starts at the top, so it takes back the 220
            ' pixels they used.
            tmpListBoxHeight += 220
        End If
        lstDebug.Height = tmpListBoxHeight
        lstDebug.Width = tmpListBoxWidth

        x = lblFetchStatus.Location.X
        y = h - 58
        lblFetchStatus.Location = New Point(x, y)
        x = w - 70
        y = h - 62
        cmdCopyDebug.Location = New Point(x, y)
        x = w - 130
        y = h - 62
        cmdClearDebug.Location = New Point(x, y)


        dwid = w - 110
        txtDATA.Width = dwid
        txtTX.Width = dwid
        txtRX.Width = dwid
        txtDecode.Width = dwid

    End Sub

    Private Sub FrmDebug_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        SaveFrmDebugWindow()
        FrmMain.FrmDebugIsVisible = False
        ' Cancelling keeps the instance alive, so FrmMain can show it again and ShowTXRX_reply can
        ' still update its controls. The size is saved on every close.
        e.Cancel = True                                 ' cancel any real closing ...
        Me.Hide()                                       ' .. so instead just hide FrmDebug
    End Sub

    Public Sub SaveFrmDebugWindow()
        Dim h, w As Integer

        h = Me.Size.Height
        w = Me.Size.Width
        SaveSetting("EZPGT2024", "Debug", "Height", h)
        SaveSetting("EZPGT2024", "Debug", "Width", w)
    End Sub


    Private Sub txtCOMMAND_OnGotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCOMMAND.GotFocus
        txtCOMMAND.SelectAll()
    End Sub


    Private Sub txtCOMMAND_KeyPress(Sender As Object, e As KeyPressEventArgs) Handles txtCOMMAND.KeyPress
        Dim ch As Integer

        ' While a dump is armed, nothing can be typed into CMD.
        ch = Asc(e.KeyChar)
        If PGTmodeldump.ModelDumpState > 0 Then
            e.Handled = True
            Exit Sub
        End If
        ' DATA is cleared on every key here, including keys rejected below, so an old argument
        ' list never goes out with a new command.
        txtDATA.Text = ""

        '--bksp
        If ch = vbKeyBack Then : Exit Sub
        End If
        '--allow only numeric
        If (ch >= vbKey0 And ch <= vbKey9) Then
        Else
            ' Letters are swallowed here, but txtCOMMAND_KeyDown has already seen them; that is
            ' how hidden keywords such as DUMP are typed.
            e.Handled = True
            Exit Sub
        End If
        '--allow num and bksp
        cmdTXRX.Enabled = True

    End Sub
    ''' <summary>
    ''' KeyDown runs before KeyPress. Letters and top-row digits build ModelDumpEntryCode, because
    ''' Keys.A-Keys.Z and Keys.D0-Keys.D9 have the same values as the ASCII codes of "A"-"Z" and
    ''' "0"-"9". Any other key, Shift and Backspace included, throws the partial keyword away.
    ''' </summary>
    Private Sub txtCOMMAND_KeyDown(sender As Object, e As KeyEventArgs) Handles txtCOMMAND.KeyDown
        If e.KeyCode = Keys.Enter Then
            If PGTmodeldump.ModelDumpEntryCode = "DUMP" Then
                PGTmodeldump.ModelDumpEntryCode = ""
                PGTmodeldump.ModelDumpState = 1
                cmdTXRX.Text = "DUMP"
                cmdTXRX.Enabled = True
                cmdRead.Enabled = False
                cmdWrite.Enabled = False

                If AddrModel < 0 Or AddrModel >= MaxAddresses Then
                    cmdTXRX.BackColor = Color.Red
                    txtDATA.Text = "ADDRMODEL?"
                    ' Each failed check leaves ModelDumpState at 1, so TX/RX still reads DUMP. The
                    ' red button and the DATA text are the only sign of the failure.
                    GoTo DoneModelDumpChecks                                                                ' gotos used only to allow errors to be displayed in debug form
                End If


                If MachineCodeMpart = "" Then
                    cmdTXRX.BackColor = Color.Red
                    txtDATA.Text = "MACHINE?"
                    GoTo DoneModelDumpChecks
                End If

                ' FetchMissingMessage below 65535 is taken to mean a fetch is still in progress.
                If (FetchMissingMessage < 65535) Then
                    txtDATA.Text = "FETCHFIRST!"
                    FrmMessagePopupText = "WAIT FOR FETCH TO COMPLETE, BEFORE MODELDUMP!"
                    GoTo DoneModelDumpChecks
                End If

                lstDebug.Items.Add("MODELDUMP ACTIVATED: SPECIFY MODELS TO FETCH")
                If MachineCodeMpart <> "" Then
                    ' The last model list is kept per machine, keyed by MachineCodeMpart.
                    txtDATA.Text = GetSetting("EZPGT2024", "ModelDump", MachineCodeMpart)              ' so remembers last fetchmodels ... 
                End If

DoneModelDumpChecks:
                ' Reached for every DUMP entry, even when a check above failed.
                If EZcalComms.EZCOMMSstate > 200 Then                       ' since comms not needed till init complete .. 
                    NewEZCOMMSstate = 200                                   ' bump back, so temporarily shut down comms
                End If
            End If

            If PGTmodeldump.ModelDumpEntryCode = "COMPORT" Or PGTmodeldump.ModelDumpEntryCode = "COM1" Or PGTmodeldump.ModelDumpEntryCode = "COM2" _
            Or PGTmodeldump.ModelDumpEntryCode = "COM3" Or PGTmodeldump.ModelDumpEntryCode = "COM4" Then
                ' The choice is only stored here; it takes effect on the next start.
                SaveSetting("EZPGT2024", "Startup", "ComPorts", PGTmodeldump.ModelDumpEntryCode)                                   ' so remembers comport selection next time EZPGT run ... 
                lstDebug.Items.Clear()
                lstDebug.Items.Add("COMPORT SUPPORT ACTIVATED - RESTART EZPGT NOW!")                                                                                ' invite them to exit and restart EZPGT ... 

            End If

            ' The exact "EZCAL" test must come before the StartsWith test, because "EZCAL" would
            ' also match the prefix and be stored as a port selection.
            If PGTmodeldump.ModelDumpEntryCode = "NOCOM" Or PGTmodeldump.ModelDumpEntryCode = "NOCOMPORT" Or PGTmodeldump.ModelDumpEntryCode = "EZCAL" Then
                SaveSetting("EZPGT2024", "Startup", "ComPorts", "")                                   ' so remembers comport selection next time EZPGT run ... 
                lstDebug.Items.Clear()
                lstDebug.Items.Add("COMPORT SUPPORT DISABLED - RESTART EZPGT NOW!")                                                                                ' invite them to exit and restart EZPGT ... 
            ElseIf PGTmodeldump.ModelDumpEntryCode.StartsWith("EZCAL") Then                                   ' so remembers comport selection next time EZPGT run ... 
                SaveSetting("EZPGT2024", "Startup", "ComPorts", PGTmodeldump.ModelDumpEntryCode)
                lstDebug.Items.Clear()
                lstDebug.Items.Add("SELECTED EZCAL SUPPORT ACIVATED - RESTART EZPGT NOW!")                                                                                ' invite them to exit and restart EZPGT ... 
            End If

            If PGTmodeldump.ModelDumpEntryCode = "IGNOREBOOT" Then
                ' Nothing in this form sets IgnoreBootcode back to False.
                If MsgBox("DANGER: IGNORING BOOT CODE CAN DESTROY CONTROLLERS" & vbCrLf & "ARE YOU SURE?", vbYesNo + vbCritical) = vbYes Then IgnoreBootcode = True
            End If


            ' Unknown words are cleared too, so a mistyped keyword must be typed again in full.
            PGTmodeldump.ModelDumpEntryCode = ""                                   ' irrespective, clear debug command after exexution (for above keywords)

        ElseIf e.KeyCode >= Keys.A And e.KeyCode <= Keys.Z Then
            PGTmodeldump.ModelDumpEntryCode &= Chr(e.KeyCode)
        ElseIf e.KeyCode >= Keys.D0 And e.KeyCode <= Keys.D9 Then
            PGTmodeldump.ModelDumpEntryCode &= Chr(e.KeyCode)
        Else
            PGTmodeldump.ModelDumpEntryCode = ""                                   ' discard active keys
        End If

    End Sub


    Private Sub txtDATA_OnGotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDATA.GotFocus
        txtDATA.SelectAll()
    End Sub


    Private Sub txtDATA_KeyPress(Sender As Object, e As KeyPressEventArgs) Handles txtDATA.KeyPress
        Dim ch As Integer
        Dim ok As Boolean

        ch = Asc(e.KeyChar)
        '--bksp
        If ch = vbKeyBack Then : Exit Sub
            '--fetchlist keypress may trigger a fetchlist
        ElseIf ch = vbKeyReturn Then
            If Len(txtDATA.Text) > 0 Then
                If txtDATA.Text.Contains("=") Then
                    ' The button object is passed as sender because cmdReadWrite_Click picks READ
                    ' or WRITE from its caption, so the captions must stay "READ" and "WRITE".
                    cmdReadWrite_Click(cmdWrite, e)
                Else
                    cmdReadWrite_Click(cmdRead, e)
                End If
            End If
        End If
        '--allow lowercase-->uppercase
        If (ch >= 97) Then
            ch -= 32
            e.KeyChar = Chr(ch)
        End If

        ok = False
        If (ch >= vbKey0 And ch <= vbKey9) Then
            ok = True
        Else
            If PGTmodeldump.ModelDumpState > 0 Then
                ' During a dump only digits, "-", ",", "M", "V" and "S" are accepted, the
                ' characters of lists such as V15,M17-20.
                If ch = 45 Or ch = 44 Or ch = 77 Or ch = 86 Or ch = 83 Then ok = True      ' allow entry of comma leading zero dash, only M,V,S valid digits ... 
            Else
                '--allow / or = and hextypes (but =xx only after a final /)
                If ch = 47 Or ch = 36 Or ch = 61 Then ok = True          ' allow / or $ or =
                If ch >= vbKeyA And ch <= vbKeyF Then ok = True
            End If
        End If
        If ok = False Then
            e.Handled = True
            Exit Sub
        End If
        '--allow user entry of reasonable numeric data, command, arguments etc
        '--must allow user entry of maxlength subcommand first (may be 1 slash & 2 digits)
        If Len(txtDATA.Text) >= 100 Then : e.Handled = True
        End If

    End Sub


    ''' <summary>
    ''' Builds a raw frame from CMD and DATA: the command byte (1-254), then one byte per
    ''' "/"-separated field, each at most 255, then the CRC from EZcalComms.AddCrc. Example: CMD 18
    ''' with DATA 1/5 gives bytes 18, 1, 5, shown as "12-01-05" followed by the CRC bytes.
    ''' </summary>
    Private Sub cmdTXRX_Click(sender As Object, e As EventArgs) Handles cmdTXRX.Click
        Dim anarg(20) As Integer
        Dim txtmessage As String
        Dim n, tmp As Integer
        Dim d As String
        Dim hexvalue, index, bytevalue As Integer
        Dim fieldsize As Boolean
        Dim hexflag As Boolean
        Dim errorflag As Boolean
        Dim message As String = ""

        txtTX.Text = ""
        txtRX.Text = ""
        cmdTXRX.BackColor = SystemColors.Control
        cmdRead.BackColor = SystemColors.Control
        cmdWrite.BackColor = SystemColors.Control
        DebugNeedToChangeAValue = False

        '--enter formatted message
        errorflag = False

        ' State 1 (just armed) or above 999 (a finished dump) starts a new dump. Any other
        ' positive state means a dump is running, and this click cancels it.
        If PGTmodeldump.ModelDumpState > 0 Then                                '-- modeldumpstate 1 - means start modeldump - convert to modeldump-finishfetch code at endif
            If PGTmodeldump.ModelDumpState = 1 Or PGTmodeldump.ModelDumpState > 999 Then                      ' first (or any more after a finished modeldump) use trigger next fetch after current fetches finish ... 
                ' Set negative before HandleModelDumpBegin. The CRC below is added only if the
                ' state is positive again when the frame is built.
                PGTmodeldump.ModelDumpState = -1                                    ' -ve for 1st buildup message (may be 2nd DD VV SS etc)
                message = PGTmodeldump.HandleModelDumpBegin()
                If message = "FAULT" Then                                       ' fault shown in handlemodeldumpbegin, just abort
                    message = ""
                    errorflag = True
                    cmdTXRX.BackColor = Color.Red
                End If
            Else
                PGTmodeldump.ModelDumpState = 9999                                        ' all model state changes commands handled by handling modeldump routine
                cmdTXRX.BackColor = Color.Red
                EZcalComms.EZCOMMSmessagetodisplay = "MODELDUMP CANCELED!"
            End If
            GoTo MessageBuilt
        End If
        If Len(txtCOMMAND.Text) > 0 Then                                    ' if non trivial entry in COMMAND box
            anarg(0) = Val(txtCOMMAND.Text)
            ' The string comparison rejects entries Val would accept: "012" and "12X" both give 12
            ' but fail this test.
            If (anarg(0) > 0 And anarg(0) < 255 And anarg(0).ToString = txtCOMMAND.Text) Then                       ' if the command is valid ... 
            Else
                errorflag = True
            End If
            n = 1                       'current arg cmd# is arg 0
            txtmessage = txtDATA.Text     'data field
            If txtmessage.Length > 0 Then                                   'if non trivial entry in DATA box
                tmp = 0
                fieldsize = False
                For index = 0 To Len(txtmessage) - 1                                   'for each byte in the message
                    d = txtmessage(index)
                    ' An empty field, as in "1//2" or a leading "/", is an error. A trailing "/"
                    ' leaves nothing to store and is accepted.
                    If d = "/" Then                                                 ' / terminates current arg, and starts representation of next arg
                        If fieldsize Then                                               ' if current field has data in it
                            anarg(n) = tmp
                            n += 1
                            tmp = 0
                            fieldsize = False
                            hexflag = False
                        Else                                                            ' if current field is empty, it's not allowed
                            errorflag = True
                        End If
                    ElseIf d = "$" Then                                             ' $ only allowed for first digit, before start of each arg
                        If hexflag Then : errorflag = True         ' if $ occurred during arg digits
                        End If
                        If fieldsize Then : errorflag = True   ' if $ (or #hex) is not the first digit in a field
                        End If
                        hexflag = True
                        GoTo ReadMoreDigits
                    Else
                        hexvalue = -1
                        If d >= "0" And d <= "9" Then                                   ' so "0"-"9" represents normal dec, 
                            hexvalue = Asc(d) - Asc("0")
                            tmp = tmp * If(hexflag, 16, 10) + hexvalue
                            fieldsize = True
                        End If
                        If d >= "A" And d <= "Z" And hexflag Then                               ' unless hex entry (triggered by $) is in progress, 
                            hexvalue = Asc(d) - Asc("A") + 10                                             ' .. then "A"-"Z" represent corresponding hex vals .. 
                            tmp = tmp * 16 + hexvalue
                            fieldsize = True
                        End If
                        If hexvalue < 0 Then                                            'anything else is not allowed
                            errorflag = True
                        End If
                    End If

ReadMoreDigits:
                    ' A field over 255 is pinned at 999, so further digits cannot overflow and the
                    ' error stays set.
                    If tmp > 255 Then
                        tmp = 999
                        errorflag = True
                    End If
                    ' A field after the twentieth is pinned at the last slot in the same way.
                    If n > 20 And fieldsize Then
                        n = 20
                        errorflag = True
                    End If
                Next
                If fieldsize Then
                    anarg(n) = tmp
                    n += 1
                End If
            End If                              'non trivial entry in data box
        Else                                'trivial entry on TXRX click
            errorflag = True
        End If

MessageBuilt:
        If errorflag Then
            DEBUGmessage = ""                                                'suppress any transmission
            cmdTXRX.BackColor = Color.Red
        Else
            cmdTXRX.BackColor = Color.Yellow
            If PGTmodeldump.ModelDumpState > 0 Then                            ' message already built, need to add CRC here

                If message <> "" Then EZcalComms.AddCrc(message)
            Else
                message = ""
                For index = 0 To n - 1
                    message += Chr(anarg(index))       ' could use push1byte here?
                Next
                EZcalComms.AddCrc(message)
                ' The display form is "(length)" followed by each byte as two hex digits joined by
                ' "-".
                txtmessage = "(" & message.Length.ToString & ")"
                For index = 0 To message.Length - 1
                    bytevalue = Asc(message(index))
                    txtmessage += GetHexByte(bytevalue)
                    If index < message.Length - 1 Then txtmessage += "-"
                Next
                txtTX.Text = txtmessage
            End If
        End If

        If PGTDUMPDEBUGflag = True Then DEBUGWRITETOFILE("DEBUGTX", message)
        ' On any error, message is still empty here, so DEBUGmessage is set empty with the flag
        ' still raised. ShowTXRX_reply shows an empty DEBUGmessage as NO REPLY.
        DEBUGmessage = message                     'pass message to the send-frame routine

        ' ShowTXRX_reply takes a flag still above zero to mean no reply came.
        DEBUGmessageflag = 1
        DebugTimeout = 50
        DebugWaitingForReply = True

        If PGTmodeldump.ModelDumpState > 0 Then
            txtRX.Text = "MODELDUMP..."
            txtDecode.Text = ""
        Else
            txtRX.Text = "TX...RX..."
            txtDecode.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' READ takes "addr/len", or just "addr" for length 1. WRITE takes "addr/len=value", or
    ''' "addr=value" for length 1. The frame is: command 1 or 2, address high byte, address low
    ''' byte, length, then the value bytes and CRC. Example: WRITE 100/2=1000 gives
    ''' 02-00-64-02-03-E8 before the CRC.
    ''' </summary>
    Private Sub cmdReadWrite_Click(sender As Object, e As EventArgs) Handles cmdRead.Click, cmdWrite.Click
        Dim btn As Button
        Dim d As String
        Dim txtmessage As String
        Dim cmd, n As Integer
        Dim anarg(3) As Integer                 'in this scheme: anarg(0)=addr, anarg(1)=len, anarg(2)=writevalue
        Dim fieldsize, hexflag, errorflag As Boolean
        Dim index As Integer
        Dim val, tmp, hexvalue As Integer
        Dim message As String
        Dim equalused As Boolean

        btn = sender
        txtTX.Text = ""
        txtRX.Text = ""
        cmdTXRX.BackColor = SystemColors.Control
        cmdRead.BackColor = SystemColors.Control
        cmdWrite.BackColor = SystemColors.Control
        DebugNeedToChangeAValue = False

        If PGTmodeldump.ModelDumpState > 0 Then Exit Sub
        '--check the read/write button before starting to mintor TXRX button
        If (btn.Text = "READ") Then
            txtCOMMAND.Text = "1"
            cmd = 1
        ElseIf (btn.Text = "WRITE") Then
            txtCOMMAND.Text = "2"
            cmd = 2
        Else                                                                    ' if some other button ???
            Exit Sub
        End If
        '--read or write formatted read or write message
        errorflag = False
        equalused = False
        n = 0
        If Len(txtDATA.Text) > 0 Then
            tmp = 0
            fieldsize = False                                                   'no data bits encountered yet for current field
            '-- look for forbidden chars / or = or hex$ in progress
            '--   look for digits
            For index = 0 To Len(txtDATA.Text) - 1
                d = txtDATA.Text(index)
                If (d = "/" Or (d = "=" And btn.Text = "WRITE")) Then
                    If d = "=" Then equalused = True
                    If fieldsize Then
                        anarg(n) = tmp
                        n += 1
                        ' A third separator would start a fourth field, which neither scheme
                        ' allows.
                        If n > 2 Then                                           'address+len fields only if READ - WRITE should have 3 fields in this scheme
                            errorflag = True
                            Exit For
                        End If
                        tmp = 0
                        fieldsize = False                                           'new empty field
                        hexflag = False                                             'no hex yet
                    Else
                        errorflag = True
                        Exit For
                    End If
                ElseIf (d = "=" And btn.Text = "READ") Then
                    ' On READ everything after "=" is ignored, so READ 100/1=5 reads 100/1.
                    Exit For
                ElseIf (d = "$") Then                                               'if hex command
                    If hexflag Then : errorflag = True                              'if it's already in progress
                    End If
                    If fieldsize Then : errorflag = True                            'or other data bits already entered
                    End If
                    hexflag = True
                    GoTo ReadMoreDigits
                Else                                                                ' initar (can assume !hexflag)
                    hexvalue = -1
                    If d >= "0" And d <= "9" Then
                        hexvalue = Asc(d) - Asc("0")
                        tmp = tmp * If(hexflag, 16, 10) + hexvalue
                        fieldsize = True
                    End If
                    If (d >= "A" And d <= "Z") And hexflag Then
                        hexvalue = Asc(d) - Asc("A") + 10
                        tmp = tmp * 16 + hexvalue
                        fieldsize = True
                    End If
                    If hexvalue < 0 Then : errorflag = True
                    End If
                End If

ReadMoreDigits:
                ' A field over 65535 is pinned at 999999, so further digits cannot overflow and
                ' the checks below refuse it.
                If tmp > 999999 Then tmp = 999999
            Next index
            If fieldsize Then
                anarg(n) = tmp
                n += 1
            End If
        Else                                'missing data
            errorflag = True
        End If

        If btn.Text = "READ" Then
            If (equalused) Then : errorflag = True
            End If
            ' READ 2000 becomes 2000/1, sent as 01-07-D0-01.
            If n = 1 Then                           ' if only 1 field force #bytes for read = 1
                anarg(n) = 1
                n += 1
            End If
            If n <> 2 Then : errorflag = True         ' READ is invalid unless 2 fields ..addr len
            End If
        End If

        If btn.Text = "WRITE" Then
            If Not equalused Then : errorflag = True
            End If
            ' A two-field write such as 5=7 means one byte at address 5 with value 7: the value
            ' moves to anarg(2) and the length becomes 1.
            If (n = 2) Then
                anarg(2) = anarg(1)
                anarg(1) = 1                            ' force nargs to write (min nargs in field)
                n += 1
            End If
            If Not (n = 3) Then : errorflag = True
            End If
            ' Length 2 sends the value as two bytes, high byte first. Lengths 3-50 repeat the same
            ' single byte that many times. Any other length is refused.
            If (anarg(1) = 1) Then                  'check dat size (nubs count) - writemany uses writefield
                If anarg(2) > 255 Then : errorflag = True
                End If
            ElseIf (anarg(1) = 2) Then
                If anarg(2) > 65535 Then : errorflag = True
                End If
            ElseIf (anarg(1) >= 3 And anarg(1) <= 50) Then
                If anarg(2) > 255 Then : errorflag = True
                End If
            Else
                errorflag = True
            End If
        End If
        ' The address must fit the two address bytes, and reads are also held to 50 bytes.
        If anarg(0) > 65535 Or anarg(1) > 50 Then : errorflag = True
        End If

        If errorflag = True Then
            DEBUGmessage = ""                                                'suppress any transmission
            btn.BackColor = Color.Red
        Else
            btn.BackColor = Color.Yellow
            message = Chr(cmd)
            message += Chr(anarg(0) \ 256)
            message += Chr(anarg(0) Mod 256)
            message += Chr(anarg(1))
            ' DebugNeedToChangeAValue lets DebugDecode copy an accepted write into AddrValue. Raw
            ' TX/RX frames clear it, so they never do.
            If btn.Text = "WRITE" And anarg(1) = 1 Then                                  ' revised to use anargsend 27/06/12
                message += Chr(anarg(2))
                DebugNeedToChangeAValue = True
            ElseIf btn.Text = "WRITE" And anarg(1) = 2 Then
                message += Chr(anarg(2) \ 256)
                message += Chr(anarg(2) Mod 256)
                DebugNeedToChangeAValue = True
            ElseIf btn.Text = "WRITE" Then
                For index = 1 To anarg(1)
                    message += Chr(anarg(2))
                Next index
                DebugNeedToChangeAValue = True
            End If
            EZcalComms.AddCrc(message)
            txtmessage = "(" & message.Length.ToString & ")"
            For index = 0 To message.Length - 1
                val = Asc(message(index))
                txtmessage += GetHexByte(val)
                If index < message.Length - 1 Then txtmessage += "-"
            Next
            txtTX.Text = txtmessage
            If PGTDUMPDEBUGflag = True Then DEBUGWRITETOFILE("DEBUGTX", message)

            ' Offline, nothing is sent and no reply is awaited. A read joins the cached bytes high
            ' byte first: AddrValue(100)=3 and AddrValue(101)=232 read as 100/2 give 1000. A
            ' negative cached value marks an address with no data.
            If btn.Text = "READ" And OFFLINEmode > 0 Then               '--wrt offline implementation 19.12.13
                val = 0
                errorflag = False
                For index = anarg(0) To anarg(0) + anarg(1) - 1
                    If AddrValue(index) >= 0 Then
                        val = val * 256 + AddrValue(index)
                    Else                                                    ' if offline data not available - invalid addr_len combn
                        errorflag = True
                    End If
                Next index
                txtRX.Text = btn.Text & " OFFLINE ..."
                If errorflag = True Then
                    txtDecode.Text = "DATA NOT AVAILABLE"
                Else
                    txtDecode.Text = "OFFLINE DATA = " & val.ToString
                End If
            ElseIf btn.Text = "WRITE" And OFFLINEmode > 0 Then
                val = 0
                errorflag = False
                ' Offline writes change only the cache, only below address 10000, and only for
                ' lengths 1 and 2. AnAddressWasWritten is not called on this path.
                If anarg(0) < 10000 Then                                                ' controller databytes handled via direct writes to address ... (simplest)
                    If anarg(1) = 1 Then
                        AddrValue(anarg(0)) = anarg(2)           ' MAY TRIGGER LITTLE ADDR TO BE UPDATED
                        AddrUpdated(anarg(0)) = True            ' so old value of addr is updated to new addr (for nubs refreshing)
                    ElseIf anarg(1) = 2 Then                            '--wrt offline - publsih "*=22" as =22 - applies offline data to controller data - and online data (ie send to controller)
                        AddrValue(anarg(0) + 0) = anarg(2) \ 256
                        AddrValue(anarg(0) + 1) = anarg(2) Mod 256
                        AddrUpdated(anarg(0) + 0) = True
                        AddrUpdated(anarg(0) + 1) = True
                    Else
                        errorflag = True
                    End If
                Else
                    errorflag = True
                End If
                txtRX.Text = btn.Text & " OFFLINE ..."
                If errorflag = True Then
                    txtDecode.Text = "INVALID WRITE"
                Else
                    txtDecode.Text = "OFFLINE WRITE OK"
                End If
            Else
                DEBUGmessage = message                     'pass message to the send-frame routine
                DEBUGmessageflag = 1
                txtRX.Text = btn.Text & "..."
                txtDecode.Text = ""
                DebugTimeout = 50
                DebugWaitingForReply = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' Called with a reply in DEBUGmessage, or with the flag still raised when none came. During a
    ''' dump every reply goes to the dump handler.
    ''' </summary>
    Public Sub ShowTXRX_reply()
        Dim n, val, index As Integer
        Dim txtmessage As String
        Dim message(100) As Integer

        If PGTmodeldump.ModelDumpState > 0 Then
            PGTmodeldump.HandleModelDumpOngoing()
            Exit Sub
        End If
        '--to prevent button color changing to tx outcome if click occurs in middle of tx cycle ...
        If DebugWaitingForReply Then
            DebugWaitingForReply = False
        Else
            Exit Sub
        End If

        Dim sentCaption As String
        Dim replyColor As Color
        sentCaption = txtRX.Text           ' debug - if controller error message arrives right after reply, let check "ANAERR" to attrib error to main button too

        If DEBUGmessageflag > 0 Or DEBUGmessage = "" Then
            If PGTDUMPDEBUGflag = True Then DEBUGWRITETOFILE("DEBUGRX SILENCE", "")
            txtRX.Text = "NO REPLY"
            txtDecode.Text = ""
            replyColor = Color.Red
        Else
            If PGTDUMPDEBUGflag = True Then DEBUGWRITETOFILE("DEBUGRX", DEBUGmessage)
            txtmessage = "(" & DEBUGmessage.Length.ToString & ")"

            n = 0
            For index = 0 To DEBUGmessage.Length - 1
                val = Asc(DEBUGmessage(index))
                message(n) = val
                n += 1
                txtmessage += GetHexByte(val)
                If index < DEBUGmessage.Length - 1 Then txtmessage += "-"
            Next
            txtRX.Text = txtmessage
            replyColor = Color.Green
            ' Decoding pairs the reply with lastDEBUGmessagetx, the frame actually sent, not with
            ' the text boxes.
            txtDecode.Text = DebugDecode(DEBUGmessage)

        End If

        ' The RX caption saved above names the button that sent the frame, so only that button
        ' turns green or red.
        If sentCaption = "TX...RX..." Then cmdTXRX.BackColor = replyColor
        If sentCaption = "READ..." Then cmdRead.BackColor = replyColor
        If sentCaption = "WRITE..." Then cmdWrite.BackColor = replyColor
        ' Cleared after every reply, so a later frame decoded as a write cannot update AddrValue.
        DebugNeedToChangeAValue = False
    End Sub

    ''' <summary>
    ''' Turns a reply into short text using the last sent frame. nargs counts the whole sent frame,
    ''' so the fixed counts below (6 for a read, 7 and 8 for one- and two-byte writes) are the
    ''' header and value bytes plus what AddCrc appended. Returns "" when either frame is empty, and
    ''' "?" for commands with no decode.
    ''' </summary>
    Private Function DebugDecode(RXmessage As String) As String
        Dim anarg(100) As Integer
        Dim nargs As Integer
        Dim tmsg(100) As Integer
        Dim rxnargs As Integer
        Dim index, rxval As Integer
        Dim respstr As String
        Dim addr, n As Integer


        nargs = 0
        For index = 0 To lastDEBUGmessagetx.Length - 1
            rxval = Asc(lastDEBUGmessagetx(index))
            anarg(nargs) = rxval
            nargs += 1
        Next
        rxnargs = 0
        For index = 0 To RXmessage.Length - 1
            rxval = Asc(RXmessage(index))
            tmsg(rxnargs) = rxval
            rxnargs += 1
        Next
        If (rxnargs = 0 Or nargs = 0) Then 'goto donedecode
            Return ""
        End If

        ' A first reply byte above 127 is a rejection. It matches when it equals the sent command
        ' plus 128, e.g. 130 for a write.
        If tmsg(0) > 127 Then
            If (anarg(0) + 128) = tmsg(0) Then
                Return ("REJECTED")
            Else
                Return ("?REJECTED?")
            End If
        End If

        Select Case (anarg(0))
            Case 1
                If ((nargs = 6) And (tmsg(0) = anarg(0))) Then                                    ' tighen to only 6 ..Jan 2015
                    respstr = "R"
                    addr = anarg(1) * 256 + anarg(2)
                    n = anarg(3)
                    respstr &= addr.ToString & "/" & n.ToString & "="
                    ' The reply's second byte must equal the requested length; the data starts at
                    ' the third byte. Example: R100/2=3/232 (1000).
                    If tmsg(1) = n Then
                        For index = 1 To n
                            respstr += tmsg(index + 1).ToString
                            If index < n Then respstr += "/"
                        Next index
                        If n = 2 Then
                            rxval = tmsg(2) * 256 + tmsg(3)
                            respstr += " (" & rxval.ToString & ")"
                        End If
                        Return (respstr)
                    Else
                        Return ("Rlen?")
                    End If
                Else
                    Return ("R?")
                End If
            Case 2
                ' Only one- and two-byte writes decode; longer writes give "W?". A four-byte reply
                ' with 0 in its second byte counts as accepted; anything else ends at the empty
                ' return below.
                If ((nargs = 7) And (tmsg(0) = anarg(0)) And anarg(3) = 1) Then                   ' tighten to pickup write digit-by-digit errors
                    respstr = "W"
                    addr = anarg(1) * 256 + anarg(2)
                    n = anarg(3)
                    respstr &= addr.ToString & "/" & n.ToString & "="
                    If rxnargs = 4 Then
                        If tmsg(1) = 0 Then
                            For index = 1 To n
                                respstr += anarg(index + 3).ToString
                                If index < n Then respstr += "/"
                                If DebugNeedToChangeAValue = True Then
                                    If addr >= 0 And addr < MaxAddresses And anarg(index + 3) < 256 Then
                                        ' Called before AddrValue changes, so it receives the
                                        ' value from before the write.
                                        AnAddressWasWritten(addr, AddrValue(addr), anarg(index + 3))                         ' defined in FormMain
                                        AddrValue(addr) = anarg(index + 3)
                                        AddrUpdated(addr) = True
                                        ValuesRecentChangeFlag = True                                                                    ' so wont display check, if an values recently altered by user
                                    End If
                                End If
                            Next index
                            Return (respstr)
                        Else
                            respstr &= "REJECTED#" & tmsg(1).ToString
                        End If
                    End If
                ElseIf ((nargs = 8) And (tmsg(0) = anarg(0)) And anarg(3) = 2) Then        ' tighten to pickup write digit-by-digit errors
                    respstr = "W"
                    addr = anarg(1) * 256 + anarg(2)
                    n = anarg(3)
                    respstr &= addr.ToString & "/" & n.ToString & "="
                    If rxnargs = 4 Then
                        If tmsg(1) = 0 Then
                            For index = 1 To n
                                respstr += anarg(index + 3).ToString
                                If index < n Then respstr += "/"
                                If DebugNeedToChangeAValue = True Then
                                    If addr >= 0 And addr < MaxAddresses And anarg(index + 3) < 256 Then
                                        ValuesRecentChangeFlag = True
                                        AddrValue(addr + index - 1) = anarg(index + 3)
                                        AddrUpdated(addr + index - 1) = True
                                    End If
                                End If
                            Next index
                            ' The text shows the two value bytes joined high byte first, e.g. 3
                            ' and 232 show as =1000.
                            rxval = anarg(4) * 256 + anarg(5)
                            respstr += "=" & rxval.ToString
                            Return (respstr)
                        Else
                            respstr &= "REJECTED#" & tmsg(1).ToString
                        End If
                    End If
                Else
                    Return ("W?")
                End If
                Return ""
            Case 3                          ' STATUS
                If ((nargs = 3) And (tmsg(0) = anarg(0))) Then      'if command+missingnarg
                    ' Status replies of at least 11 bytes decode. Reply byte 8 is the value's low
                    ' byte; past 13 bytes, byte 11 adds the high byte.
                    If rxnargs >= 11 Then                                                               ' faultype usually 11; but 13 for dopwer exces; 12+3 for corrupt menu ... 
                        Dim faulttypestr As String
                        faulttypestr = CType(tmsg(2), String)                           ' 1 = dopoweroverload; 2=30v; 3=calc jump; 4=audit jump ... 7=menumenchecksum
                        ' Each pass adds "0" and then "V": 7 becomes "V07", 12 becomes "V012", and
                        ' 123 is left as "123".
                        While faulttypestr.Length < 3                                   ' not used
                            faulttypestr = "0" & faulttypestr
                            faulttypestr = "V" & faulttypestr
                        End While
                        rxval = tmsg(8)
                        If rxnargs > 13 Then rxval = tmsg(11) * 256 + rxval
                        respstr = "M" & rxval.ToString & faulttypestr                                      ' "M17012" would be calc jump #12, val 17 at addr 012
                        If rxnargs > 15 Then
                            If tmsg(12) = 242 Then respstr += " (CURRENTS:" & (tmsg(13).ToString & ")")  '--debug multiline
                        End If
                        If rxnargs > 17 Then
                            rxval = tmsg(15) * 256 + tmsg(16)                                        ' and addr = location of jumpmodel problem (eg frame relining input$ (frame#>126) ... 
                            respstr += " (MENUCSUM " & rxval.ToString & ")"                          ' limited to menu csum display (signals reload_required)
                        End If
                        respstr = "STATUS " & respstr
                        Return (respstr)
                    Else
                        Return ("STATUS?")
                    End If
                Else
                    Return ("STATUS?")
                End If
            Case 4                          ' HELP
                If ((nargs = 4) And (tmsg(0) = anarg(0))) Then
                    If anarg(1) = 0 Then
                        respstr = "CURRENTHELP: "
                    Else
                        respstr = ("HELP#" & (anarg(1).ToString & ": "))
                    End If
                    If rxnargs > 4 Then
                        For index = 2 To tmsg(1)
                            respstr &= Chr(tmsg(index + 1))
                        Next index
                        Return (respstr)
                    Else
                        respstr += "REJECTED#" & tmsg(1).ToString
                        Return (respstr)
                    End If
                Else
                    Return ("HELP?")
                End If
            Case 8
                Return ("FETCHMANY")
            Case 9
                Return ("CLONEDATA")      '     try translate all clone commands
            Case 11                         'EZCALINIT
                If ((nargs = 3) And (tmsg(0) = anarg(0))) Then      'worst case ack
                    respstr = "EZCALINIT"
                Else
                    respstr = "EZCALINIT?"
                End If
                Return (respstr)
            Case 12                         'EZCALBUTTONS
                If ((nargs = 4) And (tmsg(0) = anarg(0))) Then      'worst case ack
                    respstr = "EZCALBUTTONS"
                    If (anarg(1) And 1) Then respstr += " ENTER"
                    If (anarg(1) And 2) Then respstr += " RIGHT"
                    If (anarg(1) And 4) Then respstr += " DOWN"
                    If (anarg(1) And 8) Then respstr += " UP"
                    If (anarg(1) And 16) Then respstr += " LEFT"
                    If (anarg(1) And 32) Then respstr += " ESC"
                Else
                    respstr = "EZCALBUTTONS?"
                End If
                Return (respstr)
            Case 13                         'EZCALTOP
                If ((nargs = 3) And (tmsg(0) = anarg(0))) Then      'worst case ack
                    respstr = "EZCALTOP: "
                    ' Only a 21-byte reply decodes; its bytes 3-18 are the 16 display characters.
                    If rxnargs = 21 Then
                        For index = 1 To 16
                            respstr += Chr(tmsg(index + 2))
                        Next index
                        Return (respstr)
                    End If
                    respstr &= "EZCALTOP?" & tmsg(1).ToString
                Else
                    respstr = "EZCALTOP?"
                End If
                Return (respstr)
            Case 14                         'EZCALBOT
                If ((nargs = 3) And (tmsg(0) = 14)) Then      'worst case ack
                    respstr = "EZCALBOT: "
                    If rxnargs = 21 Then
                        For index = 1 To 16
                            respstr += Chr(tmsg(index + 2))
                        Next index
                        Return (respstr)
                    End If
                    respstr &= "EZCALBOT?" & tmsg(1).ToString
                Else
                    respstr = "EZCALBOT?"
                End If
                Return (respstr)
            Case 15                         'DC INI
                If ((nargs = 3) And (tmsg(0) = anarg(0))) Then      'worst case ack
                    respstr = "DCINIT"
                Else
                    respstr = "DCINIT?"
                End If
                Return (respstr)
            Case 16                         'EZCALSTATE
                ' The reply must report 2 data bytes; the state is read high byte first.
                If ((nargs = 3) And (tmsg(0) = anarg(0)) And tmsg(1) = 2) Then      'worst case ack
                    respstr = "EZCALSTATE="
                    addr = tmsg(2) * 256 + tmsg(3)
                    respstr += addr.ToString
                Else
                    respstr = "EZCALSTATE?"
                End If
                Return (respstr)
            Case 18
                ' add in some decodes ... also need to add to textdecodes ...
                If ((nargs = 4) And (tmsg(0) = anarg(0))) Then      'worst case ack
                    n = tmsg(1)
                    If anarg(1) = 1 Then
                        respstr = "GROUPSIZE#" & n.ToString & ": "
                    ElseIf anarg(1) = 2 Then
                        respstr = "GROUPCHANGE#" & n.ToString & ": "
                    Else
                        Return ("GROUP?")
                    End If
                    ' A count of 0 falls through to the empty return below.
                    If tmsg(1) > 0 Then
                        For index = 1 To n
                            respstr += tmsg(index + 1).ToString
                            If index < n Then respstr += "/"
                        Next index
                        Return (respstr)
                    End If
                Else
                    Return ("W?")
                End If
                Return ""
            ' These have no decode, so they leave the Select and return "?".
            Case 5, 6, 7, 10, 17                  ' other commands that only have ack, to be decoded ...
            Case 32, 33
                If ((nargs = 5) And (tmsg(0) = anarg(0)) And tmsg(1) > 0) Then
                    respstr = "MENUMSG: "
                    For index = 1 To tmsg(1)
                        respstr += Chr(tmsg(index + 1))
                    Next index
                Else
                    respstr = "MENUMSG?"
                End If
                Return (respstr)
            Case 99                         'BAUDRATE
                respstr = "BAUDRATE "
                ' A zero argument is a query, so the rate code comes from the reply. Otherwise the
                ' requested code is shown.
                If (anarg(1) = 0) Then
                    rxval = tmsg(1)
                Else
                    rxval = anarg(1)
                End If
                If ((tmsg(0) = 99) And (rxnargs > 1)) Then
                    If (rxval = 96) Then
                        respstr += "9600"
                    ElseIf (rxval = 62) Then
                        respstr += "62500"
                    ElseIf (rxval = 57) Then
                        respstr += "57600"
                    ElseIf (rxval = 38) Then
                        respstr += "38400"
                    ElseIf (rxval = 19) Then
                        respstr += "19200"
                    Else
                        respstr += "?"
                    End If
                Else
                    respstr += "?"
                End If
                Return (respstr)
        End Select

        Return ("?")
    End Function

    ''' <summary>
    ''' For 0-255 this always gives two digits, e.g. 12 gives "0C" and 200 gives "C8".
    ''' </summary>
    Private Function GetHexByte(tmp As Integer) As String
        'should return "0C" for tmp=12, instead of "C" for tmp=12
        If tmp < 16 Then
            Return ("0" & Hex(tmp))
        Else
            Return (Hex(tmp))
        End If
    End Function

    Private Sub cmdCopyDebug_Click(sender As Object, e As EventArgs) Handles cmdCopyDebug.Click
        Dim txtstring As String
        Dim index As Integer

        txtstring = "EZPGT TRICK DUMP START:" & vbCrLf
        For Each itm In lstDebug.Items
            txtstring &= itm & vbCrLf                                                       ' Important hack .. VbCrLf allows word seperators to be inserted to wrap msgs
        Next
        txtstring &= "EZPGT TRICK DUMP END:" & vbCrLf

        txtstring &= vbCrLf & vbCrLf & "EZPGT RECENT COMMS DUMP START:" & vbCrLf
        ' Walking the RecentDebugMessages ring from RecentDebugMessagesPtr round to it again visits
        ' each slot once in ring order, skipping empty ones.
        index = EZcalComms.RecentDebugMessagesPtr
        Do
            If EZcalComms.RecentDebugMessages(index) <> "" Then txtstring &= EZcalComms.RecentDebugMessages(index) & vbCrLf
            index += 1
            If index > EZcalComms.RecentDebugMessagesSize Then index = 0
        Loop Until index = EZcalComms.RecentDebugMessagesPtr
        txtstring &= "EZPGT RECENT COMMS DUMP END:" & vbCrLf
        ' The start and end lines keep the text from being empty, which Clipboard.SetText rejects.
        System.Windows.Forms.Clipboard.SetText(txtstring)                                   ' to clear data, copy "" ...
    End Sub

    Private Sub cmdClearDebug_Click(sender As Object, e As EventArgs) Handles cmdClearDebug.Click
        Dim index As Integer
        lstDebug.Items.Clear()
        ' Empties every slot and restarts the pointer at 0.
        For index = 0 To EZcalComms.RecentDebugMessagesSize
            EZcalComms.RecentDebugMessages(index) = ""
        Next
        EZcalComms.RecentDebugMessagesPtr = 0
    End Sub

    Private Sub FrmDebug_HelpButtonClicked(sender As Object, e As CancelEventArgs) Handles Me.HelpButtonClicked
        ' The help text only appears in the full mode; otherwise the click does nothing here.
        If MelneVioDebug = True Then
            lstDebug.Items.Clear()
            lstDebug.Items.Add("EZPGT TRICKS HELP:")
            lstDebug.Items.Add(">READ FROM CONTROLLER:")
            lstDebug.Items.Add("  addr/length INTO DATA")
            lstDebug.Items.Add("  CLICK READ")
            lstDebug.Items.Add(">WRITE TO CONTROLLER:")
            lstDebug.Items.Add("  addr/length=value INTO DATA")
            lstDebug.Items.Add("  CLICK WRITE")
            lstDebug.Items.Add(">OTHER COMMANDS FOR CONTROLLER:")
            lstDebug.Items.Add("  cmdcode INTO CMD")
            lstDebug.Items.Add("  arg/arg/... INTO DATA")
            lstDebug.Items.Add("  CLICK TX/RX")
            lstDebug.Items.Add("  (EG: CMD=11 TX/RX RESETS EZCAL IN CONTROLLER")
            lstDebug.Items.Add("")
            lstDebug.Items.Add("")
            lstDebug.Items.Add(">MODELDUMP:")
            lstDebug.Items.Add("  DUMP<ENTER> INTO CMD - TX/RX CHANGES TO DUMP")
            lstDebug.Items.Add("  modellist INTO DATA (1-5,6,8,20-30,etc)")
            lstDebug.Items.Add("  CLICK DUMP")
            lstDebug.Items.Add("  WAIT ... THEN PASTE INTO SPREADSHEET/etc")
            lstDebug.Items.Add("  (USE ""Vx/Sx"" IF NEEDED TO CHANGE VEHICLE#/etc eg: V15,M17-20,V16,M21-24")
            lstDebug.Items.Add("")
            lstDebug.Items.Add("")
            lstDebug.Items.Add(">BACKUP = CLONESAVE WITH NO FILENAME PROMPTS")
            lstDebug.Items.Add(">RESTORE = CLONELOAD WITH NO FILENAME PROMPTS")
            lstDebug.Items.Add("")
            lstDebug.Items.Add("")
            lstDebug.Items.Add(">PC COM PORTS:")
            lstDebug.Items.Add("  COMPORT<ENTER> INTO CMD - ENABLES PC COM PORT SUPPORT")
            lstDebug.Items.Add("  EZCAL<ENTER> INTO CMD - REVERTS TO EZCAL  CONNECTION...")
            lstDebug.Items.Add("  (ALSO EZCAL1/2/etc TO SELECT SPECIFIC EZCAL MAX)")
            lstDebug.Items.Add("")
        End If
    End Sub

    Private Sub cmdBackup_Click(sender As Object, e As EventArgs) Handles cmdBackup.Click
        Dim savefolder As String

        ' Needs a known machine, EZCOMMSstate at 210 or above and a finished clone fetch, the same
        ' checks as RESTORE.
        If MachineCode = "" Or EZCOMMSstate < 210 Then                      ' if too early ... 
            FrmMessagePopupText = "BACKUP NOT AVAILABLE TILL FULLY CONNECTED!"
            Exit Sub
        End If


        '--bk fetchfullclone 19.12.14 - v21v23 - i'm current not using it to detect cabs to fetch, instead using fetchmray limit
        If (CloneFetchState > 0 And CloneFetchState < 100) Or CloneDataMaxAllFetched = False Then
            FrmMessagePopupText = "BACKUP NOT AVAILABLE TILL CLONEFETCH COMPLETED!"
            Exit Sub
        End If

        ' A DataFilePath containing "\" is used as the folder itself. A bare name means a
        ' DATA_<name> folder under the program folder.
        If DataFilePath.Contains("\") Then
            savefolder = DataFilePath
        Else
            savefolder = Application.StartupPath & "\DATA_" & DataFilePath
        End If

        ' cmdRestore_Click and CheckRestoreFileExists build this same name, so all three must change
        ' together.
        SAVEfilename = savefolder & "\" & MachineCode & "_PGTCLONE.TXT"

        Dim fp As IO.StreamWriter
        Try
            ' Overwrites any earlier backup, in ASCII. If the file can't be opened, the click ends
            ' with a message.
            fp = My.Computer.FileSystem.OpenTextFileWriter(SAVEfilename, False, System.Text.Encoding.ASCII)
        Catch
            FrmMessagePopupText = "COULD NOT CREATE FILE " & SAVEfilename
            Exit Sub
        End Try

        fp.WriteLine("PGT=" & MachineCodeMpart)
        fp.WriteLine("PGT=" & MachineCodeVpart)
        fp.WriteLine("")

        DoTheSaveCloneSetups(fp)
        DoTheSaveCloneAdjustments(fp)
        DoTheSaveCloneData(fp)
        ' Written last, after all clone sections.
        fp.WriteLine("EZPGTCREATED (" & Now.ToString & ")")
        fp.Close()
        FrmMessagePopupText = "BACKUP FILE " & MachineCode & "_PGTCLONE.TXT" & " CREATED"
        ' "NO" replaces any "!DATAHASCHANGED!" mark set by AnAddressWasWritten.
        CloneFileHighlight = "NO"
    End Sub

    Private Sub cmdRestore_Click(sender As Object, e As EventArgs) Handles cmdRestore.Click
        Dim loadfolder As String

        If MachineCode = "" Or EZCOMMSstate < 210 Then                      ' if too early ... 
            FrmMessagePopupText = "RESTORE NOT AVAILABLE TILL FULLY CONNECTED!"
            Exit Sub
        End If

        If (CloneFetchState > 0 And CloneFetchState < 100) Or CloneDataMaxAllFetched = False Then
            FrmMessagePopupText = "RESTORE NOT AVAILABLE TILL CLONEFETCH COMPLETED!"
            Exit Sub
        End If

        cmdRestore.BackColor = SystemColors.Control

        If DataFilePath.Contains("\") Then
            loadfolder = DataFilePath
        Else
            loadfolder = Application.StartupPath & "\DATA_" & DataFilePath
        End If

        LOADfilename = loadfolder & "\" & MachineCode & "_PGTCLONE.TXT"
        ' Both flags must be set before ShowLOAD is marshalled to FrmMain, which does the actual
        ' load.
        LOADwithcontrol = True

        LOADwithRestore = True                                          ' this is restore not load ... so no debug, just load debugged values ... and update tx values (changing all values also done via tights now)
        FrmMain.MyMarshalToForm("ShowLOAD", "")
        CloneFileHighlight = "NO"
    End Sub

    ''' <summary>
    ''' Probes for this machine's backup by opening it. CloneFileExists gets the bare file name, or
    ''' stays "" if there is no machine or the open fails. CloneFileHighlight is reset on every
    ''' call.
    ''' </summary>
    Public Sub CheckRestoreFileExists()
        Dim loadfolder As String
        Dim fp As IO.StreamReader

        CloneFileExists = ""
        CloneFileHighlight = ""

        If MachineCode = "" Then Exit Sub

        If DataFilePath.Contains("\") Then
            loadfolder = DataFilePath
        Else
            loadfolder = Application.StartupPath & "\DATA_" & DataFilePath
        End If

        loadfolder = loadfolder & "\" & MachineCode & "_PGTCLONE.TXT"

        Try
            fp = My.Computer.FileSystem.OpenTextFileReader(loadfolder)
        Catch
            Exit Sub
        End Try
        fp.Close()
        CloneFileExists = MachineCode & "_PGTCLONE.TXT"

    End Sub

    '/* an address was written to a controller from the debug form - check if change in value so can print a warning about it
    'Don't want to show reflashed clones as warnings, so made FrmDebug.cpp call FormMain.cpp for extra decode ... 
    'Only pick up addrs 00-99 and 20xx 30xx 35xx (metal cosmetics, pwm adj and posn cmds) ... */

    Public Sub AnAddressWasWritten(ByVal addr As Integer, ByVal oldvalue As Integer, ByVal newvalue As Integer)
        ' Only addresses 0-99, 2000-2099, 3000-3099 and 3500-3599 inclusive count. The mark is set
        ' only when the value really changed and is never cleared here.
        If (addr >= 0 And addr <= 99) Or (addr >= 2000 And addr <= 2099) Or (addr >= 3000 And addr <= 3099) Or (addr >= 3500 And addr <= 3599) Then
            If (oldvalue <> newvalue) Then CloneFileHighlight = "!DATAHASCHANGED!"
        End If
    End Sub

End Class
