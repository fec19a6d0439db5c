''' <summary>
''' Drives a step-by-step dump of stored model settings. A command string of model numbers, ranges
''' and vehicle or standard switches is parsed into a selection table. Each selected model is then
''' reached by reading the model address and writing one step up or down until the reading matches.
''' After each model is reached, a menu refetch is flagged and awaited, and every labelled item in
''' menu sections 1 and 3 is written into a shared table of comma-separated rows, one value column
''' per model. HandleModelDumpBegin runs first with ModelDumpState below zero, then
''' HandleModelDumpOngoing is called once per exchange, reading the last sent and received debug
''' messages and queuing the next one. When the command is used up, the table goes to the clipboard.
''' </summary>
Module PGTmodeldump
    ''' <summary>
    ''' Drives both procedures: below zero asks HandleModelDumpBegin for a fresh start, 1 to 13 are
    ''' working steps, 1000 and 1001 mean finished, and anything above 2000 is a failure code shown
    ''' to the user.
    ''' </summary>
    Public ModelDumpState As Integer
    Public ModelDumpEntryCode As String
    ''' <summary>
    ''' Counts models whose data has been written; once this is above zero, a later parse that
    ''' selects nothing finishes the run instead of failing it.
    ''' </summary>
    Public ModelDumpFetchCount As Integer
    ''' <summary>
    ''' Unparsed remainder of the command, consumed from the front; when parsing stops early at a
    ''' vehicle or standard switch the rest stays here, so later calls carry on from that point.
    ''' </summary>
    Public ModelDumpCommandString As String
    ''' <summary>
    ''' Selection flags indexed by model number; parsing only sets 0 to 99, so index 100 is never
    ''' selected and the scan in HandleModelDumpOngoing treats reaching it as no models left.
    ''' </summary>
    Public ModelDumpSelects(100) As Boolean
    ''' <summary>
    ''' Model currently being worked on; it only moves forward, past unselected entries and after
    ''' each written model.
    ''' </summary>
    Public ModelDumpSelectIndex As Integer
    Public ModelDumpSeesUnknown As Boolean
    Private LastWrittenModel As Integer
    ''' <summary>
    ''' Output table rows start at index 1 and index 0 is never written, so 0 in OutputLineVehicle
    ''' or OutputLineModel means that row was not seen; rows persist from model to model so each
    ''' model appends one column.
    ''' </summary>
    Private OutputLines(1000) As String
    Private LastOutputLine As Integer
    Private GiantText As String
    ''' <summary>
    ''' Row numbers of the vehicle and model lines, which the finished text moves to the top.
    ''' </summary>
    Private OutputLineVehicle As Integer
    Private OutputLineModel As Integer
    ''' <summary>
    ''' Resume point for WriteThisModelData: 0 starts a model, 1 and 2 walk sections 1 and 3 with
    ''' code 101, 3 and 4 build the rows; WriteThisModelIndex is the item reached.
    ''' </summary>
    Private WriteThisModelState As Integer
    Private WriteThisModelIndex As Integer
    ''' <summary>
    ''' Counts consecutive identical readings of the model that differ from the target; more than
    ''' ten ends the run with 2005.
    ''' </summary>
    Private StuckModelState As Integer
    Private StuckModelPrevious As Integer
    ''' <summary>
    ''' Counts of down and up steps since the last model was reached; both above ten ends the run
    ''' with 2015.
    ''' </summary>
    Private StuckModelUpRepeat As Integer
    Private StuckModelDownRepeat As Integer
    ''' <summary>
    ''' Parses the next part of ModelDumpCommandString and returns the first message to send, a
    ''' write of a vehicle, standard or model number; otherwise it returns "FAULT" with a 20xx code
    ''' in ModelDumpState, or an empty string when nothing is left. Only a negative ModelDumpState
    ''' clears the table and counters, so calls made between segments keep rows already built.
    ''' Example: from "V2,5-7M9" the first call stops after V2 and returns a write of 2 to
    ''' AddrCustomer, leaving "5-7M9"; the next call selects 5, 6, 7 and 9 and returns a write of 4
    ''' to the model address.
    ''' </summary>
    Public Function HandleModelDumpBegin() As String
        Dim Index As Integer
        Dim NextChar As String
        '
        If ModelDumpState < 0 Then
            ModelDumpCommandString = FrmDebug.txtDATA.Text
            ModelDumpState = 0
            '
            '
            ModelDumpState = 1
            ModelDumpFetchCount = 0
            OutputLineVehicle = 0
            OutputLineModel = 0
            LastOutputLine = 0
            For Index = 0 To OutputLines.GetUpperBound(0)
                OutputLines(Index) = ""
            Next Index
            ModelDumpSeesUnknown = False
        End If
        '
        For Index = 0 To ModelDumpSelects.GetUpperBound(0)
            ModelDumpSelects(Index) = False
        Next Index
        ModelDumpSelectIndex = 0
        LastWrittenModel = 0
        StuckModelState = 0
        StuckModelPrevious = 0
        StuckModelUpRepeat = 0
        StuckModelDownRepeat = 0
        '
        If (MenuData.AddrModel < 0) Or (MenuData.AddrModel >= MaxAddresses) Or (MenuData.MachineCode = "") Then
            ModelDumpState = 2006
            Return "FAULT"
        End If
        '
        FrmDebug.cmdTXRX.BackColor = Drawing.Color.Green
        '
        Dim ParsedNumber As Integer
        Dim ModelCount As Integer
        Dim ModelBeg As Integer
        Dim ModelEnd As Integer
        Dim ModelVS As String
        Dim ModelWasSet As Boolean
        Dim tmpS As String
        Dim FirstModel As Integer
        '
        ParsedNumber = -1
        ModelBeg = -1
        ModelEnd = -1
        ModelVS = ""
        ModelWasSet = False
        tmpS = ""
        '
        If Len(ModelDumpCommandString) > 0 Then
            '
            Do While ModelDumpCommandString <> ""
                '
                NextChar = ModelDumpCommandString.Substring(0, 1).ToUpper
                ModelDumpCommandString = ModelDumpCommandString.Substring(1)
                '
                If (NextChar = "V") Or (NextChar = "S") Then
                    ' A switch arriving after models have been selected is pushed back unread and
                    ' parsing stops, so those models are dumped first and the switch is parsed by
                    ' a later call.
                    If ModelWasSet Then
                        ModelDumpCommandString = NextChar & ModelDumpCommandString
                        Exit Do
                    End If
                    ModelVS = NextChar
                ElseIf (NextChar >= "0") And (NextChar <= "9") Then
                    If ParsedNumber = -1 Then
                        ParsedNumber = 0
                    End If
                    ' Digits accumulate as decimal, with -1 meaning no number yet: "12" takes
                    ' ParsedNumber from -1 to 1, then to 12.
                    ParsedNumber = ParsedNumber * 10 + (Asc(NextChar) - 48)
                ElseIf (NextChar = "-") And (tmpS = "") Then
                    tmpS = NextChar
                    ModelBeg = ParsedNumber
                    ParsedNumber = -1
                ElseIf (NextChar = ",") Or (NextChar = "M") Then
                    If tmpS = "-" Then
                        ModelEnd = ParsedNumber
                        ' Ranges are inclusive and need a start of 0 or more, an end above the
                        ' start and an end under 100, so "3-5" selects 3, 4 and 5 while "3-3" or
                        ' "5-2" fail with 2010.
                        If (ModelBeg >= 0) And (ModelEnd > ModelBeg) And (ModelEnd < 100) And (ModelVS = "") Then
                            For Index = ModelBeg To ModelEnd
                                ModelDumpSelects(Index) = True
                                ModelWasSet = True
                            Next Index
                        Else
                            EZcalComms.EZCOMMSmessagetodisplay = "MODELDUMP INVALID MODEL RANGE #" & ModelBeg.ToString & " TO " & ModelEnd.ToString
                            ModelDumpState = 2010
                            Return "FAULT"
                        End If
                    Else
                        If (ParsedNumber >= 0) And (ParsedNumber < 100) Then
                            ' A number after V or S is a switch, not a model: it returns at once
                            ' with a write of that number, and the text after the separator waits
                            ' for a later call.
                            If ModelVS <> "" Then
                                If ModelWasSet Then
                                    EZcalComms.EZCOMMSmessagetodisplay = "MODELDUMP INVALID VEHICLE# CHANGE AFTER MODELS!"
                                Else
                                    If ModelVS = "V" Then
                                        If (MenuData.AddrCustomer < 0) Or (MenuData.AddrCustomer >= MaxAddresses) Then
                                            EZcalComms.EZCOMMSmessagetodisplay = "NO VEHICLE#!"
                                            ModelDumpState = 2007
                                            Return "FAULT"
                                        Else
                                            EZcalComms.EZCOMMSmessagetodisplay = "MODELDUMP CHANGING TO VEHICLE#" & ParsedNumber.ToString
                                            ' Messages are a type byte (2 here, a write), the
                                            ' address high and low bytes, a byte 1, then the
                                            ' value; for address 300 that is 2, 1, 44, 1 and the
                                            ' number.
                                            Return Chr(2) & Chr(MenuData.AddrCustomer \ 256) & Chr(MenuData.AddrCustomer Mod 256) & Chr(1) & Chr(ParsedNumber)
                                        End If
                                    ElseIf ModelVS = "S" Then
                                        If (MenuData.AddrStandard < 0) Or (MenuData.AddrStandard >= MaxAddresses) Then
                                            EZcalComms.EZCOMMSmessagetodisplay = "NO STANDARD#!"
                                            ModelDumpState = 2008
                                            Return "FAULT"
                                        Else
                                            EZcalComms.EZCOMMSmessagetodisplay = "MODELDUMP CHANGING TO STANDARD#" & ParsedNumber.ToString
                                            Return Chr(2) & Chr(MenuData.AddrStandard \ 256) & Chr(MenuData.AddrStandard Mod 256) & Chr(1) & Chr(ParsedNumber)
                                        End If
                                    End If
                                End If
                            Else
                                ModelDumpSelects(ParsedNumber) = True
                                ModelWasSet = True
                            End If
                        End If
                    End If
                    ' Each item boundary clears the number, dash and switch letter so the next
                    ' item starts clean.
                    ParsedNumber = -1
                    tmpS = ""
                    ModelVS = ""
                Else
                    EZcalComms.EZCOMMSmessagetodisplay = "MODELDUMP FAILED TO PARSE """ & NextChar & """"
                    ModelDumpState = 2011
                    Return "FAULT"
                End If
                '
            Loop
            '
            If ParsedNumber >= 0 Then
                If ModelVS <> "" Then
                    EZcalComms.EZCOMMSmessagetodisplay = "MODELDUMP INVALID VEHICLE# CHANGE AT END!"
                Else
                    If tmpS = "-" Then
                        ModelEnd = ParsedNumber
                        If (ModelBeg >= 0) And (ModelEnd > ModelBeg) And (ModelEnd < 100) And (ModelVS = "") Then
                            For Index = ModelBeg To ModelEnd
                                ModelDumpSelects(Index) = True
                                ModelWasSet = False
                            Next Index
                        Else
                            EZcalComms.EZCOMMSmessagetodisplay = "MODELDUMP INVALID MODEL RANGE #" & ModelBeg.ToString & " TO " & ModelEnd.ToString
                            ModelDumpState = 2010
                            Return "FAULT"
                        End If
                    Else
                        If (ParsedNumber >= 0) And (ParsedNumber < 100) Then
                            ModelDumpSelects(ParsedNumber) = True
                            ModelWasSet = False
                        Else
                            EZcalComms.EZCOMMSmessagetodisplay = "MODELDUMP INVALID MODEL#" & ParsedNumber.ToString
                            ModelDumpState = 2009
                            Return "FAULT"
                        End If
                    End If
                    ParsedNumber = -1
                    tmpS = ""
                End If
            End If
        End If
        '
        tmpS = ""
        ' Builds the list shown to the user, the count and the lowest selected model; the scan is
        ' ascending, so FirstModel is the first hit.
        ModelCount = 0
        FirstModel = 999
        For Index = 0 To 100
            If ModelDumpSelects(Index) Then
                If tmpS <> "" Then
                    tmpS = tmpS & ","
                End If
                tmpS = tmpS & Index.ToString
                ModelCount = ModelCount + 1
                If FirstModel > Index Then
                    FirstModel = Index
                End If
            End If
        Next Index
        '
        If ModelCount > 0 Then
            EZcalComms.EZCOMMSmessagetodisplay = "MODELDUMP COUNT=" & ModelCount.ToString & " (" & tmpS & ")"
            If MenuData.MachineCodeMpart <> "" Then
                ' Stores the whole command text from the box under the machine code part, using
                ' the settings store of SaveSetting.
                SaveSetting("EZPGT2024", "ModelDump", MenuData.MachineCodeMpart, FrmDebug.txtDATA.Text)
            End If
            '
            ' Set Model to first one
            '
            If FirstModel > 0 Then
                EZcalComms.EZCOMMSmessagetodisplay = "MODELDUMP SETTING MODEL#=" & FirstModel.ToString
                Return Chr(2) & Chr(MenuData.AddrModel \ 256) & Chr(MenuData.AddrModel Mod 256) & Chr(1) & Chr(FirstModel - 1)
            Else
                EZcalComms.EZCOMMSmessagetodisplay = "MODELDUMP SETTING MODEL#=0"
                Return Chr(2) & Chr(MenuData.AddrModel \ 256) & Chr(MenuData.AddrModel Mod 256) & Chr(1) & Chr(0)
            End If
        Else
            EZcalComms.EZCOMMSmessagetodisplay = "MODELDUMP NO MODELS SPECIFIED!"
            ' Nothing selected after some models were done means the command is used up, so the
            ' run finishes with 1000; with none done it fails with 2020.
            If ModelDumpFetchCount > 0 Then
                ModelDumpState = 1000
                Return ""
            End If
            ModelDumpState = 2020
            Return "FAULT"
        End If
    End Function
    '
    Public Sub HandleModelDumpOngoing()
        '
        Dim ModelRead As Integer
        Dim ModelDesired As Integer
        Dim MessageStr As String
        '
        Do While Not ModelDumpSelects(ModelDumpSelectIndex)
            ModelDumpSelectIndex = ModelDumpSelectIndex + 1
            If ModelDumpSelectIndex > 99 Then
                Exit Do
            End If
        Loop
        '
        If ModelDumpSelectIndex > 100 Then
            ModelDumpSelectIndex = 100
        End If
        '
        If Not ModelDumpSelects(ModelDumpSelectIndex) Then
            If ModelDumpState < 1000 Then
                If ModelDumpCommandString <> "" Then
                    ModelDumpState = 1
                    MessageStr = HandleModelDumpBegin()
                    If MessageStr <> "" And MessageStr <> "FAULT" Then
                        EZcalComms.AddCrc(MessageStr)
                        EZcalComms.DEBUGmessage = MessageStr
                        EZcalComms.DEBUGmessageflag = 1
                        EZcalComms.DebugTimeout = 50
                        Exit Sub
                    End If
                Else
                    ModelDumpState = 1000
                End If
            End If
        End If
        '
        MessageStr = ""
        ModelDesired = ModelDumpSelectIndex
        ModelRead = -1
        ' Only a reply to a read of the model address gives a reading. After a write or any other
        ' exchange, ModelRead stays -1. A reply starting with 129 to that read ends with 2001, and
        ' one starting with 130 to a write ends with 2002.
        If Not (EZcalComms.lastDEBUGmessagetx Is Nothing) And Not (EZcalComms.lastDEBUGmessagerx Is Nothing) Then
            If EZcalComms.lastDEBUGmessagetx.StartsWith(Chr(1) & Chr(MenuData.AddrModel \ 256) & Chr(MenuData.AddrModel Mod 256) & Chr(1)) Then
                If EZcalComms.lastDEBUGmessagerx.StartsWith(Chr(1) & Chr(1)) Then
                    ModelRead = Asc(EZcalComms.lastDEBUGmessagerx.Substring(2, 1))
                ElseIf EZcalComms.lastDEBUGmessagerx.StartsWith(Chr(129)) Then
                    ModelDumpState = 2001
                End If
            End If
            If EZcalComms.lastDEBUGmessagetx.StartsWith(Chr(2) & Chr(MenuData.AddrModel \ 256) & Chr(MenuData.AddrModel Mod 256) & Chr(1)) Then
                If EZcalComms.lastDEBUGmessagerx.StartsWith(Chr(2) & Chr(0)) Then
                ElseIf EZcalComms.lastDEBUGmessagerx.StartsWith(Chr(130)) Then
                    ModelDumpState = 2002
                End If
            End If
        End If
        '
        If ModelRead >= 0 Then
            ' The same reading twice in a row counts toward stuck detection only when it is not
            ' the target, and a new value restarts the count; StuckModelPrevious starts at 0, so a
            ' first reading of 0 already counts as a repeat.
            If ModelRead = StuckModelPrevious Then
                If ModelRead = ModelDesired Then
                    EZcalComms.EZCOMMSmessagetodisplay = ">MODELGOTTARGET " & ModelRead.ToString & " AT MODELDUMP" & ModelDumpState.ToString
                Else
                    StuckModelState = StuckModelState + 1
                    EZcalComms.EZCOMMSmessagetodisplay = ">MODELDUMPSTUCK? MODEL=" & ModelRead.ToString & " (TARGET=" & ModelDesired.ToString & ")"
                    If StuckModelState > 10 Then
                        ModelDumpState = 2005
                    End If
                End If
            Else
                StuckModelPrevious = ModelRead
                StuckModelState = 0
            End If
        End If
        '
        If (StuckModelUpRepeat > 10) And (StuckModelDownRepeat > 10) Then
            ModelDumpState = 2015
        End If
        '
        Select Case ModelDumpState
            Case 1
                EZcalComms.EZCOMMSmessagetodisplay = ">MODELDUMP1 TARGET=" & ModelDesired.ToString
                ' Example: target 5 and reading 7 gives state 2, which on the following calls
                ' writes 6, reads back, and decides again in state 4.
                If ModelRead >= 0 Then
                    If ModelRead = ModelDesired Then
                        ModelDumpState = 11
                    ElseIf ModelRead > ModelDesired Then
                        ModelDumpState = 2
                    Else
                        ModelDumpState = 5
                    End If
                Else
                    MessageStr = Chr(1) & Chr(MenuData.AddrModel \ 256) & Chr(MenuData.AddrModel Mod 256) & Chr(1)
                End If
            Case 2 ' Goes down from too high.
                EZcalComms.EZCOMMSmessagetodisplay = ">MODELDUMP2 GO-DOWN-FROM=" & ModelRead.ToString
                StuckModelDownRepeat = StuckModelDownRepeat + 1
                FrmDebug.cmdTXRX.BackColor = Drawing.Color.Yellow
                ' Steps one from the latest reading rather than writing the target directly.
                LastWrittenModel = ModelRead - 1
                EZcalComms.EZCOMMSmessagetodisplay = "MODELDUMP SETTING MODEL#=" & LastWrittenModel.ToString
                MessageStr = Chr(2) & Chr(MenuData.AddrModel \ 256) & Chr(MenuData.AddrModel Mod 256) & Chr(1) & Chr(LastWrittenModel)
                ModelDumpState = ModelDumpState + 1
            Case 3 ' check model
                MessageStr = Chr(1) & Chr(MenuData.AddrModel \ 256) & Chr(MenuData.AddrModel Mod 256) & Chr(1)
                ModelDumpState = ModelDumpState + 1
            Case 4 ' What did we get
                EZcalComms.EZCOMMSmessagetodisplay = ">MODELDUMP4 GOT=" & ModelRead.ToString
                ' States 4 and 7 decide from the read sent by state 3 or 6; a match goes to 11,
                ' which the second Select handles in this same call.
                If ModelRead = ModelDesired Then
                    ModelDumpState = 11
                ElseIf ModelRead > ModelDesired Then
                    ModelDumpState = 2
                Else
                    ModelDumpState = 5
                End If
            Case 5 ' Goes up from too low.
                EZcalComms.EZCOMMSmessagetodisplay = ">MODELDUMP5 GO-UP-FROM=" & ModelRead.ToString
                StuckModelUpRepeat = StuckModelUpRepeat + 1
                FrmDebug.cmdTXRX.BackColor = Drawing.Color.Yellow
                LastWrittenModel = ModelRead + 1
                EZcalComms.EZCOMMSmessagetodisplay = "MODELDUMP SETTING MODEL#=" & LastWrittenModel.ToString
                MessageStr = Chr(2) & Chr(MenuData.AddrModel \ 256) & Chr(MenuData.AddrModel Mod 256) & Chr(1) & Chr(LastWrittenModel)
                ModelDumpState = ModelDumpState + 1
            Case 6 ' check model
                MessageStr = Chr(1) & Chr(MenuData.AddrModel \ 256) & Chr(MenuData.AddrModel Mod 256) & Chr(1)
                ModelDumpState = ModelDumpState + 1
            Case 7 ' What did we get
                EZcalComms.EZCOMMSmessagetodisplay = ">MODELDUMP7 GOT=" & ModelRead.ToString
                If ModelRead = ModelDesired Then
                    ModelDumpState = 11
                ElseIf ModelRead < ModelDesired Then
                    ModelDumpState = 5
                Else
                    ModelDumpState = 2
                End If
        End Select
        '
        Select Case ModelDumpState
            Case 11 ' Have valid model, so fetch the data
                FrmDebug.cmdTXRX.BackColor = Drawing.Color.Orange
                EZcalComms.EZCOMMSmessagetodisplay = "MODELDUMP PROCESSING MODEL=" & ModelDesired.ToString
                ' Flags a menu refetch; state 12 waits until FetchNeededByModelDump is back to
                ' zero. Reaching a model also clears the up and down step counts.
                MenuData.FetchNeededByModelDump = 1
                ModelDumpState = ModelDumpState + 1
                StuckModelUpRepeat = 0
                StuckModelDownRepeat = 0
                DEBUGWRITETOFILE("MODELDUMP REFETCH NEEDED", "")
            Case 12
                ' While waiting, Exit Sub returns without queuing any message.
                If MenuData.FetchNeededByModelDump > 0 Then
                    Exit Sub
                End If
                ModelDumpState = ModelDumpState + 1
                WriteThisModelState = 0
                DEBUGWRITETOFILE("MODELDUMP REFETCH COMPLETED", "")
            Case 13
                ' WriteThisModelData returns False when a menu value could not be obtained,
                ' leaving the state at 13 so the next call resumes; on True the next selected
                ' model is sought from state 1.
                If WriteThisModelData() Then
                    ModelDumpFetchCount = ModelDumpFetchCount + 1
                    ModelDumpSelectIndex = ModelDumpSelectIndex + 1
                    ModelDumpState = 1
                End If
        End Select
        '
        Dim FailMessage As String
        ' The finished text puts the header, controller line, vehicle row, eight blank lines and
        ' the model row first, then every other table row in order.
        If ModelDumpState = 1000 Or ModelDumpState = 1001 Then ' Done
            FrmDebug.cmdTXRX.BackColor = Drawing.Color.Green
            GiantText = """EZPGTMODELDUMP PGT=" & MenuData.MachineCode & " MODELS=" & FrmDebug.txtDATA.Text & " EXECUTED " & DateAndTime.Now.ToString & " MENUBUILDATE: " & MenuData.MenuBuildDate & """" & vbCrLf
            If MenuData.ControllerSoftwareName <> "" And MenuData.ControllerSoftwareVersionName <> "" Then
                GiantText = GiantText & """CONTROLLER=" & MenuData.ControllerSoftwareName & " VERSION=" & MenuData.ControllerSoftwareVersionName & """" & vbCrLf
            Else
                GiantText = GiantText & "CONTROLLER NOT RECOGNIZED" & vbCrLf
            End If
            If OutputLineVehicle <> 0 Then
                GiantText = GiantText & OutputLines(OutputLineVehicle) & vbCrLf
            Else
                GiantText = GiantText & "VEHICLE?" & vbCrLf
            End If
            GiantText = GiantText & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf
            If OutputLineModel <> 0 Then
                GiantText = GiantText & OutputLines(OutputLineModel) & vbCrLf
            Else
                GiantText = GiantText & "MODEL?" & vbCrLf
            End If
            GiantText = GiantText & vbCrLf
            ' ModelRead is reused as the row counter here; rows already placed at the top are
            ' skipped.
            For ModelRead = 1 To LastOutputLine
                If ModelRead <> OutputLineVehicle And ModelRead <> OutputLineModel Then
                    GiantText = GiantText & OutputLines(ModelRead) & vbCrLf
                End If
            Next
            Clipboard.Clear()
            Clipboard.SetText(GiantText)
            EZcalComms.EZCOMMSmessagetodisplay = "MODELDUMP FINISHED! CLIPBOARD READY ..."
            GiantText = ""
            '
        ElseIf ModelDumpState > 2000 Then
            FrmDebug.cmdTXRX.BackColor = Drawing.Color.Red
            FailMessage = "MODELDUMP FAILED (CODE=" & ModelDumpState.ToString & ")"
            If ModelDumpState = 2005 Then
                FailMessage = FailMessage & " MODEL IS STUCK AT " & ModelRead.ToString
            End If
            If ModelDumpState = 2015 Then
                FailMessage = FailMessage & " MODEL CAN'T GET TO " & ModelDesired.ToString
            End If
            If (ModelDumpState = 2003) Or (ModelDumpState = 2004) Then
                FailMessage = FailMessage & " WROTE " & LastWrittenModel.ToString & ", WANT " & ModelDesired.ToString & ", GOT " & ModelRead.ToString
            End If
            EZcalComms.EZCOMMSmessagetodisplay = FailMessage
            '
        Else
            ' Any step that built no message sends a read of the model address, so apart from the
            ' wait in state 12 every call keeps the exchange going and gives the next call a
            ' reading.
            If MessageStr = "" Then
                MessageStr = Chr(1) & Chr(MenuData.AddrModel \ 256) & Chr(MenuData.AddrModel Mod 256) & Chr(1)
            End If
            EZcalComms.AddCrc(MessageStr)
            EZcalComms.DEBUGmessage = MessageStr
            EZcalComms.DEBUGmessageflag = 1
            EZcalComms.DebugTimeout = 50
        End If
    End Sub


    ''' <summary>
    ''' Writes one model's values into OutputLines in resumable steps kept in WriteThisModelState
    ''' and WriteThisModelIndex. It returns False whenever code 101 flags MenuMessageIsInvalid2, so
    ''' the caller retries from the same item. States 1 and 2 call code 101 for every item of
    ''' sections 1 and 3, and states 3 and 4 build the [ADJUSTMENTS] and [SETUPS] rows.
    ''' </summary>
    Private Function WriteThisModelData() As Boolean
        '
        Dim MessageStr As String
        '
        If WriteThisModelState = 0 Then
            ' LastOutputLine restarts at 0 for each model, so later models revisit the rows the
            ' first model created and append a column; alignment depends on every model yielding
            ' the same labelled items in the same order.
            WriteThisModelState = 1
            WriteThisModelIndex = 0
            LastOutputLine = 0
        End If
        '
        If WriteThisModelState = 1 Then ' start fetching all the adjust pages
            ' A start index of 0 moves to the section's first item, while a resumed index past
            ' that point is kept.
            If WriteThisModelIndex < MenuData.MenuSectionStart(1) Then
                WriteThisModelIndex = MenuData.MenuSectionStart(1)
            End If
            Do While WriteThisModelIndex <= MenuData.MenuSectionEnd(1)
                MenuData.MenuMessageIsInvalid2 = False
                MessageStr = PGTmenus.UpdateThisMenuValue(WriteThisModelIndex, 101)
                ' Returning here keeps WriteThisModelIndex on the failed item so the next call
                ' retries it.
                If MenuData.MenuMessageIsInvalid2 Then
                    Return False
                End If
                WriteThisModelIndex = WriteThisModelIndex + 1
            Loop
            WriteThisModelState = 2
            WriteThisModelIndex = 0
        End If
        '
        If WriteThisModelState = 2 Then ' start fetching all the setup pages
            If WriteThisModelIndex < MenuData.MenuSectionStart(3) Then
                WriteThisModelIndex = MenuData.MenuSectionStart(3)
            End If
            Do While WriteThisModelIndex <= MenuData.MenuSectionEnd(3)
                MenuData.MenuMessageIsInvalid2 = False
                MessageStr = PGTmenus.UpdateThisMenuValue(WriteThisModelIndex, 101)
                If MenuData.MenuMessageIsInvalid2 Then
                    Return False
                End If
                WriteThisModelIndex = WriteThisModelIndex + 1
            Loop
            WriteThisModelState = 3
            WriteThisModelIndex = 0
        End If
        '
        If WriteThisModelState = 3 Then ' process all the adjust pages
            ' The blank line and heading are assigned, not appended, so every model writes the
            ' same two rows.
            LastOutputLine = LastOutputLine + 1
            OutputLines(LastOutputLine) = ""
            LastOutputLine = LastOutputLine + 1
            OutputLines(LastOutputLine) = "[ADJUSTMENTS]"
            If WriteThisModelIndex < MenuData.MenuSectionStart(1) Then
                WriteThisModelIndex = MenuData.MenuSectionStart(1)
            End If
            Do While WriteThisModelIndex <= MenuData.MenuSectionEnd(1)
                LastOutputLine = LastOutputLine + 1
                MessageStr = PGTmenus.UpdateThisMenuValue(WriteThisModelIndex, 102)
                MessageStr = MessageStr.Trim
                ' Items with a blank label make no row; the counter steps back so the next item
                ' reuses the slot.
                If MessageStr = "" Then
                    LastOutputLine = LastOutputLine - 1 ' not even a line
                Else
                    ' An empty row has not been written by an earlier model, so its leading
                    ' columns are filled once: access level, label, and the code 203 and 303
                    ' texts. The code 103 value below is appended for every model.
                    If OutputLines(LastOutputLine) = "" Then
                        ' The return value is discarded; RequiredAccessLevelMostRecent is read
                        ' right after this call.
                        PGTchangevalue.IsMenuChangeOK(MenuData.MenuItems(WriteThisModelIndex).SpecialCode)
                        OutputLines(LastOutputLine) = PGTchangevalue.RequiredAccessLevelMostRecent.ToString
                        MessageStr = PGTmenus.UpdateThisMenuValue(WriteThisModelIndex, 102)
                        MessageStr = MessageStr.Trim
                        OutputLines(LastOutputLine) = OutputLines(LastOutputLine) & ",""" & MessageStr & """"
                        MessageStr = PGTmenus.UpdateThisMenuValue(WriteThisModelIndex, 203)
                        OutputLines(LastOutputLine) = OutputLines(LastOutputLine) & ",""" & MessageStr & """"
                        MessageStr = PGTmenus.UpdateThisMenuValue(WriteThisModelIndex, 303)
                        OutputLines(LastOutputLine) = OutputLines(LastOutputLine) & ",""" & MessageStr & """"
                    End If
                    MessageStr = PGTmenus.UpdateThisMenuValue(WriteThisModelIndex, 103)
                    MessageStr = MessageStr.Trim
                    OutputLines(LastOutputLine) = OutputLines(LastOutputLine) & ",""" & MessageStr & """"
                End If
                WriteThisModelIndex = WriteThisModelIndex + 1
            Loop
            WriteThisModelState = 4
            WriteThisModelIndex = 0
        End If
        '
        If WriteThisModelState = 4 Then ' process all the setup pages
            LastOutputLine = LastOutputLine + 1
            OutputLines(LastOutputLine) = ""
            LastOutputLine = LastOutputLine + 1
            OutputLines(LastOutputLine) = "[SETUPS]"
            If WriteThisModelIndex < MenuData.MenuSectionStart(3) Then
                WriteThisModelIndex = MenuData.MenuSectionStart(3)
            End If
            Do While WriteThisModelIndex <= MenuData.MenuSectionEnd(3)
                LastOutputLine = LastOutputLine + 1
                MessageStr = PGTmenus.UpdateThisMenuValue(WriteThisModelIndex, 102)
                MessageStr = MessageStr.Trim
                If MessageStr = "" Then
                    LastOutputLine = LastOutputLine - 1 ' not even a line
                Else
                    If OutputLines(LastOutputLine) = "" Then
                        ' The model and vehicle rows are recorded for the top of the finished
                        ' text; the model row gets headings and the vehicle row empty quoted
                        ' columns where other rows hold the 203 and 303 texts, keeping columns
                        ' aligned.
                        If MenuData.MenuItems(WriteThisModelIndex).AddrStart = MenuData.AddrModel Then
                            OutputLineModel = LastOutputLine
                            OutputLines(LastOutputLine) = "ACCESSLEVEL,!MODEL"
                            OutputLines(LastOutputLine) = OutputLines(LastOutputLine) & ",""MIN"",""MAX"""
                        ElseIf MenuData.MenuItems(WriteThisModelIndex).AddrStart = MenuData.AddrCustomer Then
                            OutputLineVehicle = LastOutputLine
                            OutputLines(LastOutputLine) = ",!VEHICLE"
                            OutputLines(LastOutputLine) = OutputLines(LastOutputLine) & ",""""" & ",""""" & ""
                        Else
                            PGTchangevalue.IsMenuChangeOK(MenuData.MenuItems(WriteThisModelIndex).SpecialCode)
                            OutputLines(LastOutputLine) = PGTchangevalue.RequiredAccessLevelMostRecent.ToString
                            OutputLines(LastOutputLine) = OutputLines(LastOutputLine) & ",""" & MessageStr & """"
                            MessageStr = PGTmenus.UpdateThisMenuValue(WriteThisModelIndex, 203)
                            OutputLines(LastOutputLine) = OutputLines(LastOutputLine) & ",""" & MessageStr & """"
                            MessageStr = PGTmenus.UpdateThisMenuValue(WriteThisModelIndex, 303)
                            OutputLines(LastOutputLine) = OutputLines(LastOutputLine) & ",""" & MessageStr & """"
                        End If
                    End If
                    MessageStr = PGTmenus.UpdateThisMenuValue(WriteThisModelIndex, 103)
                    MessageStr = MessageStr.Trim
                    OutputLines(LastOutputLine) = OutputLines(LastOutputLine) & ",""" & MessageStr & """"
                End If
                WriteThisModelIndex = WriteThisModelIndex + 1
            Loop
            WriteThisModelState = 4
            WriteThisModelIndex = 0
        End If
        ' Reaching here means every row for this model has its value column.
        Return True
    End Function
End Module
