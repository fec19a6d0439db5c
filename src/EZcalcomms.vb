Imports System.IO
Imports System.IO.Ports
Imports System.Threading

Module EZcalComms

    Public myProductID As Integer
    Public myVendorID As Integer

    Public myProductID2 As Integer
    Public myVendorID2 As Integer

    Public PGTDUMPDEBUGflag As Boolean
    Public PGTDUMPDEBUGfile As String

    Public CommsBaudRate As Integer
    Public CommsBaudRateHasChanged As Boolean
    Public CommsBaudRateChange As Integer
    Public CommsBaudRateChangeFlag As Boolean

    Public ChangeAccessLevelCode As String
    Public ChangeAccessLevelDigit As Integer

    Public LoadHasFailed As Boolean

    Public EZCALMAXindex As Integer
    Public EZCALMAXselected As Integer
    Public myDeviceEZcalPro As Boolean

    Public Const RecentDebugMessagesSize As Integer = 1000
    Public DEBUGmessage As String
    Public lastDEBUGmessagetx As String
    Public lastDEBUGmessagerx As String
    Public DebugTimeout As Integer
    Public MostRecentTransmitted As String
    Public MostRecentReceived As String
    Public NeedToChangeCausedBy As String
    Public NeedToChangeValueAddr As Integer
    Public NeedToChangeValueLength As Integer
    Public NeedToChangeValueValue As Integer
    Public NeedToChangeValueHex As Boolean
    Public NeedToChangeValueBigValue As Integer
    Public NeedToFLASHWRITEmessage As String
    Public FLASHWRITEhasFailed As Boolean
    Public ButtonsPressed As Integer
    Public UpdateTopLine As Boolean
    Public UpdateBotLine As Boolean
    Public RepeatUpdateTopLine As Integer
    Public RepeatUpdateBotLine As Integer

    Private tmrReadTimeout As System.Timers.Timer
    Private myDeviceDetected As Boolean
    Private myDevicePathName As String
    Private fileStreamdevicedata As FileStream
    Private hidHandle As Microsoft.Win32.SafeHandles.SafeFileHandle
    Private deviceNotificationHandle As IntPtr
    Private MyDeviceManagement As New DeviceManagement
    Private MyHid As New Hid
    Private WaitingForReply As Boolean = False
    ' The comms worker and the reply callback both send requests; one at a time.
    Private ReadAndWriteLock As New Object
    Private RS232port As SerialPort

    'EZCOMMS STATES 

    Public EZCOMMSstate As Integer = 0
    Public NewEZCOMMSstate As Integer = 0
    '1 - Get Version
    '2 - Wait for Controller to be online
    '3 - Get Status
    '5 - Get Baud Rate
    '6 - Initialise Faster Comms if requested
    '7 - Initialise Faster Comms if requested
    '8 - Initialise Faster Comms if requested
    '9 - Initialise Faster Comms if requested
    '10  - Init finished
    '12 - Request menu structures
    '13 - Request more menu structures
    '20 - EZPGO command to copy data from PGT/PGO
    '21 - EZPGO wait for all data to be copied
    '22 - EZPGO command finished
    '50 - GetStatus
    '51 - Keypress
    '52 - Get Screen
    '53 - Keypress
    '54 - Get Screen2
    '57 - Access Level Change Finished
    '64 - Goto Code Screen
    '65 - Keypress
    '66 - Change Digit
    '67 - Next Digit
    '68 - Keypress
    '70 - Access Level Change Failed
    '110 - Modelfetchinitial/goslow
    '200 - Data Fetch Prepare Initial
    '201 - Data Fetch Initial
    '202 - Data Fetch Wait For All Complete 
    '203 - Data Fetch Continues (Offline)
    '210 - DataFetch2
    '211 - Data Fetch Wait For All Complete
    '214 - Data Fetch Finished
    '215 - Return to faster comms
    '216 - Data Fetch Finished
    ' 300 - PGFLASH
    '-1 - End Comms EZPGT
    '-1001 - Old EZcalMax

    Public CommsSpeed As String = ""

    Public EZCOMMSmessagetodisplay As String = ""

    Public transferInProgress As Boolean = False 'needs to be visible in other forms

    Public TimeoutRecoveryNeeded As Boolean = False

    Public EZCOMMSunexpectedreport As Boolean = False


    Public NewTopLine As String = ""
    Public NewBotLine As String = ""
    Public EZCOMMSfailmessagetodisplay As String = ""
    Public CommsWasFaster As Boolean = False
    Public FetchStatusEverySecond As Boolean = False
    Public FailedToFindAccessLevel As Boolean = False
    Public EZcalInDisplayMode As Boolean = False
    Public DisplaySupportFail As Boolean = False
    Public DisplaySupportFailReported As Boolean = False

    Public EZCALMAXpathname(10) As String
    Public EZCALMAXusbvid(10) As Integer
    Public EZCALMAXusbpid(10) As Integer
    Public EZCALMAXusbversion(10) As Integer
    Public EZcalMaxVersion As Integer = 0
    Public VersionReport As Boolean = False

    Public RecentDebugMessages(RecentDebugMessagesSize) As String
    Public RecentDebugMessagesPtr As Integer = 0
    Public DEBUGmessageflag As Integer = 0
    Public EZcalModeChangeRequest As Integer = 0
    Public NeedToFetchMessage As Integer = -1 'this is used when there is a gap in the menu message list
    Public NeedToFetchHelpLog As Boolean = False 'this is set to FETCH the help log
    Public HelpLogFetched As Boolean = False 'This is confirmation that the help log has been fetched!
    Public NeedToChangeAValue As Boolean = False
    Public ValuesRecentChangeFlag As Boolean = False 'this is viewed as an indication that a value has changed recently
    Public DebugNeedToChangeAValue As Boolean = False
    Public NeedToFLASHWRITE As Boolean = False

    Private ThisBottomLine As String = ""
    Private PreviousBottomLine As String = ""
    Private PreviousBottomLineDuringAccessLevelSearch As String = ""
    Private ThisTopLine As String = ""


    Public Sub EZcalCommsStart(ByVal LOCALCOMMSMODE As Boolean)
        'STAGE 1
        ' SO this is were the program starts

        If LOCALCOMMSMODE Then
            FindTheRS232()
        Else
            myVendorID = &H1FC9      '8137
            myProductID = &H82B0     '33456

            myVendorID2 = &H4D8      '1240
            myProductID2 = &HFF08     '65288

            Try
                MyHid = New Hid
                tmrReadTimeout = New System.Timers.Timer(500)
                AddHandler tmrReadTimeout.Elapsed, AddressOf OnReadTimeout
                tmrReadTimeout.SynchronizingObject = FrmMain
                tmrReadTimeout.Stop()

                FindTheHid()

            Catch Except As Exception
                FrmMain.DisplayException(FrmMain.Name, Except)
                Throw
            End Try
        End If

        transferInProgress = False
        WaitingForReply = False  'This is used to prevent new transmissions until the reply
        EZCOMMSstate = 0 'stage 0 that waits for open unit, become 1 when unit is open
        EZCOMMSunexpectedreport = False
        EZCOMMSmessagetodisplay = "EZCALCOMMS BEGIN"
        CommsBaudRateChangeFlag = False
        CommsBaudRateChange = 9600
        MenuData.ControllerMenuChecksum = -1
    End Sub

    Public Sub EZcalCommsEnd()
        If fileStreamdevicedata IsNot Nothing Then fileStreamdevicedata.Close()
        If hidHandle IsNot Nothing Then
            If Not (hidHandle.IsInvalid) Then hidHandle.Close()
            myDeviceDetected = False
        End If
        MyDeviceManagement.StopReceivingDeviceNotifications(deviceNotificationHandle)

        EZCOMMSmessagetodisplay = "EZCALCOMMS END"
    End Sub

    Public Sub EZcalCommsSetState(ByVal arg As Integer)
        EZCOMMSstate = arg
    End Sub

    Public Sub ReadAndWriteToDevice()
        SyncLock ReadAndWriteLock

            'called every second when PGO/PGT in use

            If FrmMain.ShutdownTheProgram Then
                System.Windows.Forms.Application.DoEvents()
                Return
            End If

            If Not myDeviceDetected Then ' if no device, then no communication ...
                Exit Sub
            End If

            If WaitingForReply Then ' if a message has been sent ... then wait for reply!
                'call timer to reset this in 500mSEC
                SyncLock tmrReadTimeout
                    If tmrReadTimeout.Enabled = False Then tmrReadTimeout.Start()
                End SyncLock
                Exit Sub
            End If

            ' stage 300 is HEX transfer
            ' stage !=300 then exit !

            If EZCOMMSstate < 0 Then
                If NewEZCOMMSstate = 300 Then
                    EZCOMMSstate = NewEZCOMMSstate
                    NewEZCOMMSstate = 0
                    ' dont exit - phase down to the sending of messages
                Else
                    Exit Sub
                End If
            End If

            If Not myDeviceDetected Then Exit Sub

            'at this point, we are ready to send!

            If TimeoutRecoveryNeeded Then
                TimeoutRecoveryNeeded = False
                ExchangeBinaryInputAndOutputReports("") ' if a timeout then need to flush out the message !
            Else 'if things are OK
                Dim msg As String
                msg = GetNextMessageToSend()
                If msg <> "" Then ExchangeBinaryInputAndOutputReports(msg) 'if a message to send, send it!
            End If
        End SyncLock

    End Sub


    Private Function GetNextMessageToSend() As String

        If NewEZCOMMSstate > 0 Then
            EZCOMMSstate = NewEZCOMMSstate
            NewEZCOMMSstate = 0
            If EZCOMMSstate = 1 Then
                'this is when a new EZPGT is starting ... and parameters related to returning to boot must be reset
                MenuData.MachineStuckInBoot = False
                MenuData.MachineStuckInBootReported = False
            End If
        End If

        If EZCOMMSstate < 0 Then Return ""

        Dim msg As String
        Dim number As Integer
        Dim byteIndex As Integer

        If EZCOMMSstate = 300 Then
            msg = PGTFLASH.PGFLASHgetmessage()
            If msg <> "" Then AddCrc(msg)
            Return msg 'Hex file may have a zero length reply if it wasn't needed
        End If

        If EZCOMMSstate = 301 Then
            DEBUGWRITETOFILE("PGFLASH ENDING ...")
            msg = "c`" 'Slow speed
            AddCrc(msg)
            Return msg
        End If

        If EZCOMMSstate = 302 Then
            msg = ""
            AddCrc(msg)
            Return msg 'Wait until PGT replies to stay in boot mode
        End If

        If EZcalModeChangeRequest > 0 And MenuData.OFFLINEmode = 0 Then
            msg = Chr(EZcalModeChangeRequest)
            EZcalModeChangeRequest = 0
            AddCrc(msg)
            Return msg
        End If

        If DEBUGmessageflag = 1 And MenuData.OFFLINEmode = 0 Then
            'this is very urgently required and overrides everything else
            DEBUGmessageflag = 2 'message has been transmitted
            lastDEBUGmessagetx = DEBUGmessage
            If PGTmodeldump.ModelDumpState > 0 Then
                DEBUGWRITETOFILE("MODELDUMPTX" + PGTmodeldump.ModelDumpState.ToString, DEBUGmessage)
            Else
                DEBUGWRITETOFILE("DEBUGMSG ...", DEBUGmessage)
            End If
            Return DEBUGmessage
        End If

        If MenuData.AdjustmentState = "SHOWMACHINE" And NeedToFetchMessage < 0 Then
            If MenuData.MachineMsgFetchThis <= MenuData.MachineMsgFetchLast Then  'Should be checked
                If MenuData.MenuMessages(MenuData.MachineMsgFetchThis) = "" Then  'Best be updated ...
                    NeedToFetchMessage = MenuData.MachineMsgFetchThis
                    MenuData.MachineMsgFetchPending = True
                Else 'check next machine code
                    MenuData.MachineMsgFetchThis = MenuData.MachineMsgFetchThis + 1
                End If
            Else 'Once the fetch is completed, then go back to showing machine files ...
                If MenuData.MachineMsgFetchPending Then
                    'This is to launch a 2nd stage fetch of messages!
                    MenuData.MachineMsgFetchDone = True
                    MenuData.MachineMsgFetchPending = False
                End If
            End If
        End If

        If NeedToFetchMessage >= 0 And MenuData.MachineCode <> "" And MenuData.OFFLINEmode = 0 Then
            'only one message can be fetched at a time
            If NeedToFetchMessage >= 33024 And NeedToFetchMessage < 33280 Then
                'this is for fetching help messages that can only be fetched indivually ...
                msg = Chr(4) + Chr(NeedToFetchMessage Mod 256)
            Else
                msg = " " + Chr(NeedToFetchMessage \ 256) + Chr(NeedToFetchMessage Mod 256)
            End If
            AddCrc(msg)
            Return msg
        End If

        If NeedToChangeAValue And MenuData.MachineCode <> "" And MenuData.OFFLINEmode = 0 Then
            'a value needs to be changed because the user has pressed a button
            If PGTDUMPDEBUGflag Then
                Dim logText As String
                If NeedToChangeValueHex Then
                    logText = "WRITING TO " + NeedToChangeValueAddr.ToString + "/" + NeedToChangeValueLength.ToString + "=" + (NeedToChangeValueBigValue * 65536 + NeedToChangeValueValue).ToString
                Else
                    logText = "WRITING TO " + NeedToChangeValueAddr.ToString + "/" + NeedToChangeValueLength.ToString + "=" + NeedToChangeValueValue.ToString
                End If
                DEBUGWRITETOFILE(logText)
            End If

            msg = Chr(2) + Chr(NeedToChangeValueAddr \ 256) + Chr(NeedToChangeValueAddr Mod 256) + Chr(NeedToChangeValueLength)
            If NeedToChangeValueLength = 1 Then
                msg = msg + Chr(NeedToChangeValueValue Mod 256) 'only 8 bits are used
                AddCrc(msg)
            ElseIf NeedToChangeValueLength = 2 Then
                msg = msg + Chr(NeedToChangeValueValue \ 256 Mod 256) + Chr(NeedToChangeValueValue Mod 256)
                AddCrc(msg)

            ElseIf NeedToChangeValueLength = 4 And NeedToChangeValueHex Then
                'Value to be writen is actually in TWO parts which have been concatenated
                'upper part of Item 32bit value
                msg = msg + Chr(NeedToChangeValueBigValue \ 256 Mod 256) + Chr(NeedToChangeValueBigValue Mod 256)
                'lower 4 digits of Item 32bit value
                msg = msg + Chr(NeedToChangeValueValue \ 256 Mod 256) + Chr(NeedToChangeValueValue Mod 256)
                AddCrc(msg)
            Else
                For byteIndex = 1 To NeedToChangeValueLength
                    msg += Chr(NeedToChangeValueValue)
                Next
                AddCrc(msg)
            End If

            EZCOMMSmessagetodisplay = "!WRITING " + NeedToChangeValueValue.ToString + " TO " + NeedToChangeValueAddr.ToString + "/" + NeedToChangeValueLength.ToString
            Return msg
        End If

        If NeedToFLASHWRITE And MenuData.MachineCode <> "" And NeedToFLASHWRITEmessage <> "" And MenuData.OFFLINEmode = 0 Then
            If PGTDUMPDEBUGflag Then
                Dim logText As String = "FLASHWRITING TO " + NeedToChangeValueAddr.ToString + "/" + NeedToChangeValueLength.ToString
                DEBUGWRITETOFILE(logText, NeedToFLASHWRITEmessage)
            End If
            msg = NeedToFLASHWRITEmessage
            AddCrc(msg)
            EZCOMMSmessagetodisplay = "!FLASHWRITING  TO " + Hex(NeedToChangeValueAddr) + "/" + NeedToChangeValueLength.ToString
            Return msg
        End If

        If NeedToFetchHelpLog And MenuData.MachineCode <> "" And MenuData.OFFLINEmode = 0 Then
            If MenuData.HELPLOGstartaddr > 0 And MenuData.HELPLOGactualsize > 0 Then
                'this is the FETCH newLOG message!
                msg = Chr(1) + Chr(MenuData.HELPLOGstartaddr \ 256) + Chr(MenuData.HELPLOGstartaddr Mod 256) + Chr(MenuData.HELPLOGactualsize)
                AddCrc(msg)
                Return msg
            End If
        End If


        If MenuData.MachineHelpChanged And MenuData.MachineCode <> "" And MenuData.OFFLINEmode = 0 Then
            'see if machine help needs to be displayed
            If MenuData.MachineHelpMessage = "" Then
                'see if the message is already fetched
                number = 33024 + MenuData.MachineHelpCode
                msg = PGTmenus.GetAMessage(number)
                If msg = "" Or msg.StartsWith("MSG#") Then
                    Return ""
                Else 'WE HAVE the message so it is ready to go ... 
                    MenuData.MachineHelpMessage = msg
                End If
            End If
        End If

        msg = "" 'No normal data to send in any other case
        Select Case EZCOMMSstate
            Case 0 ' state 0 - wait for ready
            Case 1 ' state 1 - request software version
                If MenuData.PGTCOMMSMODE Or myDeviceEZcalPro Then
                    EZCOMMSstate = 2 ' no need for this when talking with PGT or EZcal pro
                    Return ""
                Else
                    msg = "VRS" + Chr(13)
                End If
                Exit Select

            Case 2 ' state 2 - request controller status
                If CommsBaudRateChangeFlag And Not MenuData.MachineStuckInBoot Then 'Don't change baud rate if expecting to enter boot !
                    CommsBaudRateChangeFlag = False
                    If CommsBaudRateChange = 9600 Then
                        CommsBaudRateChange = 62500
                    ElseIf CommsBaudRateChange = 62500 Then
                        CommsBaudRateChange = 57600
                    ElseIf CommsBaudRateChange = 57600 Then
                        CommsBaudRateChange = 38400
                    ElseIf CommsBaudRateChange = 38400 Then
                        CommsBaudRateChange = 19200
                    Else
                        CommsBaudRateChange = 9600
                    End If
                    ChangeTheBaudRate(CommsBaudRateChange)

                End If
                msg = Chr(3)
                AddCrc(msg)
                Exit Select

            Case 3
                msg = Chr(3)
                AddCrc(msg)
                Exit Select

            Case 4 'STATE=4
                Return "" 'this stage has ended!

            Case 5, 105 ' request baud rate
                If MenuData.PGTCOMMSMODE Or myDeviceEZcalPro Then
                    If CommsSpeed = "SLOW" Or CommsSpeed = "SLOW/FULL" Then
                        msg = "c`" 'Slow speed
                        AddCrc(msg)
                    Else
                        msg = "c>" 'Fast speed
                        AddCrc(msg)
                        EZCOMMSstate = EZCOMMSstate + 1
                    End If
                Else
                    msg = "c" + Chr(0)
                    AddCrc(msg)
                End If
                Exit Select

            Case 6, 106
                msg = "c>" ' fast speed
                AddCrc(msg)
                Exit Select

            Case 7, 107
                msg = "c9"
                AddCrc(msg)
                Exit Select

            Case 8, 108
                msg = "c&"
                AddCrc(msg)
                Exit Select

            Case 9, 109
                msg = "c" + Chr(19)
                AddCrc(msg)
                Exit Select

            Case 110, 111
                msg = "c`" 'Slow speed
                AddCrc(msg)
                Exit Select

            Case 10 'We will not be going for faster speeds.
            Case 11 'Comes here after baud changed 

            Case 12 'At this stage, we need to find out what menu structures are needed

                If MenuData.HighestMenuNumber > 0 Then
                    number = MenuData.HighestMenuNumber
                    msg = Chr(31) + Chr(number \ 256) + Chr(number Mod 256)
                    AddCrc(msg)
                Else ' nil or bad PGT file
                    MenuData.PGTfileisbad = True
                    EZCOMMSstate = 10
                End If
                Exit Select

            Case 13 'At this stage, we might need more menu structures
                number = MenuData.HighestMenuNumber + 1
                msg = Chr(31) + Chr(number \ 256) + Chr(number Mod 256)
                AddCrc(msg)
                Exit Select

            Case 14, 15, 16 'we are waiting for menu structures

            Case 20 ' PGO command from TITLESCREEN

                If MenuData.PGTfullfilename <> "" Then
                    PGTmenus.SetupFromControllerPrepare()
                    EZCOMMSstate = EZCOMMSstate + 1
                End If

            Case 21 'wait for PGO/PGT to complete data transfer
                msg = PGTmenus.SetupFromController()
                If msg <> "" Then AddCrc(msg)

            Case 22 'WAIT until PGO/PGT process to complete data transfer is completed

                'SWITCH TO ACCESS LEVEL FOR TESTING
                'Transmit key presses...
            Case 49
                msg = Chr(11)
                AddCrc(msg)
                If MenuData.MelneVioDebug Then
                    MenuData.MelneVioDebugAccessLevel = 1
                End If

            Case 50, 60 '50 - Request Status Display for ACCESS LEVEL setting, or 60 for settings levels
                If EZCOMMSstate = 50 Then
                    If MenuData.MelneVioDebugAccessLevel = 1 Then
                        ChangeAccessLevelCode = "1275"
                        EZCOMMSstate = 60
                    End If
                    If MenuData.MelneVioDebugAccessLevel = 2 Then
                        ChangeAccessLevelCode = "0276"
                        EZCOMMSstate = 60
                    End If
                End If
                msg = Chr(12) + " "
                AddCrc(msg)
                Exit Select

            Case 51, 53, 61, 63 'Request key press - CODE 51, 53, 61, 63 
                msg = Chr(14) 'ENTER
                AddCrc(msg)
                Exit Select

            Case 52, 62 'Request Status Display
                msg = Chr(12) + Chr(2)
                AddCrc(msg)
                Exit Select

            Case 54, 69 'GOT status, Display Data ...
                If ThisBottomLine.StartsWith("ACCESS LEVEL") Then
                    Dim AccessLevelText As String = ThisBottomLine
                    AccessLevelText = AccessLevelText.Substring(13, 1)
                    If AccessLevelText = "0" Or AccessLevelText = "1" Or AccessLevelText = "2" Or AccessLevelText = "3" Then
                        MenuData.AccessLevel = CInt(Val(AccessLevelText))
                    Else 'Can not define. 
                        MenuData.AccessLevel = 3
                    End If
                    MenuData.AccessLevelChanged = True
                    EZCOMMSmessagetodisplay = vbCrLf + "CONTROLLER IS AT ACCESS LEVEL " + MenuData.AccessLevel.ToString
                Else
                    FailedToFindAccessLevel = True
                    EZCOMMSstate = 200
                End If
                If EZCOMMSstate = 54 Then
                    EZCOMMSstate = EZCOMMSstate + 1
                Else
                    EZCOMMSstate = 200
                    If MenuData.MelneVioDebugAccessLevel = 1 Then
                        MenuData.MelneVioDebugAccessLevel = 2
                        NewEZCOMMSstate = 50
                    ElseIf MenuData.MelneVioDebugAccessLevel = 2 Then
                        MenuData.MelneVioDebugAccessLevel = 0
                        NewEZCOMMSstate = 55
                    End If
                End If


            Case 55 'Return to normal mode ...
                msg = Chr(12) + Chr(2)
                AddCrc(msg)
                Exit Select

            Case 56 'finished resetting, get screen
                msg = Chr(14) 'ENTER
                AddCrc(msg)
                Exit Select

            Case 57
                EZCOMMSstate = 200
                Exit Select


                'Change Eeprom setting.... 
                '64 - Request Status Display for ACCESS LEVEL setting
            Case 64
                ChangeAccessLevelDigit = 0
                msg = Chr(12) + Chr(1)
                AddCrc(msg)
                Exit Select

            Case 65
                msg = Chr(14)
                AddCrc(msg)
                Exit Select

            Case 66
                Dim NeedToChangeDigit As String = ChangeAccessLevelCode(ChangeAccessLevelDigit)
                Dim CurrentDigit As String = ThisBottomLine(ChangeAccessLevelDigit + 5)
                If Asc(CurrentDigit(0)) > 127 Then CurrentDigit = Chr(Asc(CurrentDigit(0)) - 128)
                If NeedToChangeDigit = CurrentDigit Then
                    EZCOMMSstate = 67
                ElseIf NeedToChangeDigit > CurrentDigit Then
                    msg = Chr(&HC) + Chr(8)
                    AddCrc(msg)
                Else
                    msg = Chr(&HC) + Chr(4)
                    AddCrc(msg)
                End If
                Exit Select

            Case 67
                ChangeAccessLevelDigit = ChangeAccessLevelDigit + 1
                If ChangeAccessLevelDigit >= 4 Then
                    msg = Chr(&HC) + Chr(1)
                Else
                    msg = Chr(&HC) + Chr(2)
                End If
                AddCrc(msg)
                Exit Select

            Case 68
                msg = Chr(14)
                AddCrc(msg)
                Exit Select

            Case 70
                MenuData.AccessLevelChangeFailed = True
                EZCOMMSstate = 200
                Exit Select


            Case 200 'DATAFETCH - Get variables - start process
                PGTmenus.DataFetchPrepareInitial()
                EZCOMMSstate = 201
                If MenuData.OFFLINEmode > 0 Then
                    EZCOMMSstate = 203
                Else
                    msg = Chr(3)
                    AddCrc(msg)
                End If

                Exit Select

            Case 201 'DATAFETCH - Get variables - start process
                EZCOMMSstate = 202

            Case 202 'Waiting for ALL data to be updated
                msg = PGTmenus.DataFetchInitial()
                If msg <> "" Then AddCrc(msg)

            Case 203 'DEMO OFFLINE MODE

            Case 204  'RECEIVING DATA if this state then do nothing!

            Case 205  'Get quickfile log if it is still outstanding 
                If Not Volatile.Read(PGTclonedata.CloneReportState) Then
                    msg = Chr(9)
                    AddCrc(msg)
                Else
                    EZCOMMSstate = EZCOMMSstate + 1
                End If

            Case 206 'Request quickfile log FlASH reading in the PGT
                msg = Chr(8) + Chr(0) + Chr(0)
                AddCrc(msg)

            Case 207  'Waiting for data to be received
                EZCOMMSstate = 210

            Case 210  'Get graphic storage IF there is anything pending
                msg = ""
                If PGTgetcurve.GETCURVEpending And PGTgetcurve.GETCURVEheight <= 100 And PGTgetcurve.GETCURVEfailure = 0 Then
                    msg = PGTgetcurve.GetCurveFetchOngoing()
                    If msg <> "" Then AddCrc(msg)
                End If
                If msg = "" Then
                    PGTmenus.DataFetchPrepareOngoing()
                    EZCOMMSstate = EZCOMMSstate + 1
                    msg = Chr(3)
                    AddCrc(msg)
                End If

            Case 211 'Fetching Data For Alerts and Analogues, if this was selected

                msg = PGTmenus.DataFetchOngoing()
                If msg <> "" Then AddCrc(msg)

            Case 212 'Fetching Data For Alerts and Analogues, if this was selected

            Case 213 'Fetching Data For Alerts and Analogues, if this was selected

            Case 214  'all data fetched

                PGTmenus.DataFetchFinishedOngoing()
                EZCOMMSstate = 215

            Case 215 'request baud rate

                If myDeviceDetected Then
                    msg = "c" + Chr(0)
                    AddCrc(msg)
                End If
                EZCOMMSstate = 216

            Case 216
                EZCOMMSstate = 210


            Case 300 ' hex loading


            Case Else
                If (EZCOMMSunexpectedreport = False) Then
                    MenuData.FrmMessagePopupText = "UNEXPECTED CANSIM STATE " + EZCOMMSstate.ToString()
                    EZCOMMSunexpectedreport = True
                End If

        End Select

        If msg <> "" Then ' a message to send?
            'immediately return with the message to be sent
            Return msg

        ElseIf (ButtonsPressed > 0) Then 'test for multibuttonpresses required as a single message
            msg = Chr(12) + Chr(ButtonsPressed)
            AddCrc(msg)
            ButtonsPressed = 0
            Return msg
        ElseIf (UpdateTopLine) Then 'this is used to request the top line be repeated

            msg = Chr(13)
            AddCrc(msg)
            Return msg

        ElseIf (UpdateBotLine) Then 'this is used to request the bottom line be repeated

            msg = Chr(14)
            AddCrc(msg)
            Return msg

        Else
            If PGTquickview.QuickLogFetchState <> 0 Then
                msg = Chr(3)  'Status message is arbitrary, just to keep sending something to keep PGT comms speeded up
                AddCrc(msg)
                Return msg
            End If

            Return ""
        End If

    End Function



    Private Sub EZCALprocessreply(ByVal reply As String)

        Dim replycode As Integer
        Dim n As Integer

        If EZCOMMSstate < 0 Then Return

        If EZCOMMSstate = 300 Then
            ' this is a stage that follows a complete BIN/HEX transfer
            PGTFLASH.PGFLASHprocessreply(reply)
            Return
        End If

        If EZCOMMSstate = 301 Then
            EZCOMMSstate = 302
            Return
        End If

        If EZCOMMSstate = 302 Then
            EZCOMMSstate = 2 ' state=2 for normal ops
            MenuData.BootExitDelay = 2
            DEBUGWRITETOFILE("PGFLASH ENDED")
            MenuData.ControllerMenuChecksum = -1
            Return
        End If


        Dim logText As String
        If PGTDUMPDEBUGflag Then
            logText = "STATE=" + EZCOMMSstate.ToString + " RX LEN=" + reply.Length.ToString
            DEBUGWRITETOFILE(logText, reply)
        End If

        If reply.Length > 0 And EZCOMMSstate > 1 Then
            If reply.StartsWith("c") Then ' this is the response of a change BAUD/speed command
                'does not have a CRC so doesn't need to be handled
            Else
                If CheckCrc(reply) <> 0 Then 'If there is a CRC error then ignore the message
                    DEBUGWRITETOFILE("CHECKSUMFAILURE!")
                    reply = ""
                End If
            End If
        End If

        If PGTgetcurve.GETCURVEpending Then
            If PGTgetcurve.GetCurveReplyOngoing(reply) > 0 Then
                Exit Sub
            End If
        End If

        'STAGE 2 - ProcessReceivedMessage
        If reply.Length > 0 Then

            ProcessReceivedMessages(reply)

            MostRecentReceived = reply

            If DEBUGmessageflag = 2 Then 'if a message is being sent to show to the user it can be bypassed
                DEBUGmessage = reply
                lastDEBUGmessagerx = reply

                If PGTmodeldump.ModelDumpState > 0 Then
                    DEBUGWRITETOFILE("MODELDUMPRXRX", DEBUGmessage)
                End If

                DEBUGmessageflag = 0 'this message will be displayed
                DebugTimeout = 1
                Exit Sub
            End If

            Select Case EZCOMMSstate

                Case 0
                Case 1 ' get software version and save it for later use in checking for individual incompatibilities
                    If reply.StartsWith("VRS") Then
                        EZcalMaxVersion = CInt(Val(reply.Substring(3)))
                        If Not VersionReport Then
                            EZCOMMSmessagetodisplay = "EZCAL MAX VERSION " + EZcalMaxVersion.ToString + " RECEIVED!"
                            EZCOMMSstate = 2
                        End If
                        If EZcalMaxVersion < 1240 Then

                            MenuData.FrmMessagePopupText = "EZPGT REQUIRES UPDATED EZCAL MAX!" + vbCrLf + "PROGRAM HAS STOPPED!"
                            EZCOMMSstate = -1001
                            Exit Sub
                        End If
                    End If
                    'This should reset the machine names because this is a new PGT
                    MenuData.MachineCode = ""
                    MenuData.MachineCodeMpart = ""
                    MenuData.MachineCodeVpart = ""
                    MenuData.MachineStuckInBoot = False
                    MenuData.MachineStuckInBootReported = False


                Case 2, 3, 4 ' get controller status
                    If Asc(reply) = 3 Then 'status message
                        MenuData.MachineCode = ProcessStatus(reply)
                        If MenuData.MachineCode <> "" Then

                            EZCOMMSmessagetodisplay = "CONNECTED TO CONTROLLER " + MenuData.MachineCode + " AT " + CommsBaudRate.ToString

                            EZCOMMSstate = 5


                            If PGTFLASH.NeedToUpdateMachineCodeRecent Then
                                PGTFLASH.NeedToUpdateMachineCodeRecent = False
                                SaveSetting("EZPGT2024", "FilesPGFLASH", "RecentM0", MenuData.MachineCodeMpart)
                            End If
                            MenuData.MachineStuckInBoot = False
                            MenuData.MachineStuckInBootReported = False
                            MenuData.OFFLINEmode = 0
                            MenuData.ChooseOFFLINEmode = 0
                            FrmFileOpen.GetMostRecentPGFLASH()
                            FrmDebug.CheckRestoreFileExists()
                        Else
                            If EZCOMMSstate = 2 Then
                                If Not MenuData.MachineStuckInBoot Then

                                    EZCOMMSmessagetodisplay = "RECEIVED INVALID STATUS!"
                                    EZCOMMSstate = 3
                                End If

                            ElseIf EZCOMMSstate = 3 Then
                                EZCOMMSstate = EZCOMMSstate + 1
                            End If
                        End If
                    End If

                Case 5
                    If Asc(reply) = 99 Then 'the reply from requesting the baud rate
                        CommsBaudRate = Asc(reply(1))
                        If reply.StartsWith("c`") Then
                            EZCOMMSstate = 6
                            If CommsSpeed = "SLOW" Or CommsSpeed = "SLOW/FULL" Then EZCOMMSstate = 10 'if slow then do not go further
                        Else
                            If CommsSpeed = "SLOW" Or CommsSpeed = "SLOW/FULL" Then
                                EZCOMMSstate = 111 'Slow speed
                            Else
                                EZCOMMSstate = 10
                            End If

                        End If
                    End If

                Case 6, 7, 8, 9
                    If Asc(reply) = 99 Then 'confirmation of channge
                        CommsBaudRate = Asc(MostRecentTransmitted(1))
                        EZCOMMSstate = 10 'don't progress to fastest - can produce corrupted data which needs to be rejected???
                    ElseIf Asc(reply) = 227 Then
                        EZCOMMSstate = EZCOMMSstate + 1
                    End If

                Case 105
                    If Asc(reply) = 99 Then 'the reply from requesting the baud rate
                        CommsBaudRate = Asc(reply(1))
                        If reply.StartsWith("c`") Then
                            If CommsSpeed = "SLOW" Or CommsSpeed = "SLOW/FULL" Then
                                EZCOMMSstate = 200 'Slow speed
                            Else
                                EZCOMMSstate = 106 'Faster speeds
                            End If

                        Else
                            If CommsSpeed = "SLOW" Or CommsSpeed = "SLOW/FULL" Then
                                EZCOMMSstate = 110 'changing speed back to SLOW
                            Else
                                EZCOMMSstate = 200
                            End If

                        End If
                    Else
                        EZCOMMSstate = EZCOMMSstate + 1
                    End If

                Case 106, 107, 108, 109 'CHANGE BAUD TO FAST
                    If Asc(reply) = 99 Then 'confirmation of channge
                        CommsBaudRate = Asc(MostRecentTransmitted(1))
                        EZCOMMSstate = 200
                    Else
                        EZCOMMSstate = EZCOMMSstate + 1
                    End If

                Case 110
                    If Asc(reply) = 99 Then 'confirmation of channge
                        CommsBaudRate = Asc(MostRecentTransmitted(1))
                        EZCOMMSstate = 200
                    Else
                        EZCOMMSstate = 200 'just accept something is hopefully correct even though speed change isn't yet confirmed???
                    End If

                Case 111
                    If Asc(reply) = 99 Then 'confirmation of channge
                        CommsBaudRate = Asc(MostRecentTransmitted(1))
                        EZCOMMSstate = 10
                    End If

                Case 12 'At this stage, waiting for ACK to the menus we need

                    If Asc(reply) = &H1F Then 'ACK with no machine established
                        EZCOMMSstate = 13
                    ElseIf Asc(reply) = &H9F Then 'ACK WITH machine established
                        EZCOMMSstate = 14
                    End If
                Case 13
                    If Asc(reply) = &H1F Then 'ACK with no machine established
                        EZCOMMSstate = 14
                    ElseIf Asc(reply) = &H9F Then 'ACK WITH machine established
                        EZCOMMSstate = 15
                    End If

                Case 20, 21 'PGT has now started processing the file

                    replycode = PGTmenus.SetupProcessReplyFromController(reply)
                    If replycode <> 0 Then
                        EZCOMMSstate = replycode
                    End If

                Case 49, 50, 52, 60, 62 'Starting Access level change
                    EZCOMMSstate = EZCOMMSstate + 1

                    'look for access level code
                Case 51, 61
                    If ThisBottomLine.StartsWith("ACCESS LEVEL") Then
                        EZCOMMSstate = EZCOMMSstate + 3 ' Lets read the current value
                    Else
                        If PreviousBottomLine = ThisBottomLine Then
                            EZCOMMSstate = EZCOMMSstate + 1 'Lets wait till screen changes 
                            PreviousBottomLineDuringAccessLevelSearch = ThisBottomLine 'Lets take this one as a reference
                        Else
                            EZCOMMSstate = EZCOMMSstate - 1 'Lets try again to move to the next screen
                        End If
                    End If

                Case 53, 63
                    If ThisBottomLine.StartsWith("ACCESS LEVEL") Then
                        EZCOMMSstate = EZCOMMSstate + 1 'Lets read the current value
                    ElseIf ThisBottomLine = PreviousBottomLineDuringAccessLevelSearch Then 'We're at the same stage
                        EZCOMMSstate = EZCOMMSstate + 1 'Lets read the current value
                    Else
                        EZCOMMSstate = EZCOMMSstate - 1 'Lets try again to move to the next screen
                    End If
                Case 55
                    EZCOMMSstate = EZCOMMSstate + 1
                Case 56 'finished resetting, get screen
                    If ThisBottomLine.StartsWith("HELP") Then
                        EZCOMMSstate = EZCOMMSstate + 1
                        MenuData.ControllerSoftwareName = ThisTopLine.TrimEnd.TrimStart
                        If MenuData.ControllerSoftwareName.EndsWith(" MENU:") Then
                            MenuData.ControllerSoftwareName = MenuData.ControllerSoftwareName.Substring(0, MenuData.ControllerSoftwareName.Length - 6)
                        End If
                        If MenuData.ControllerSoftwareName.EndsWith(" MENU") Then
                            MenuData.ControllerSoftwareName = MenuData.ControllerSoftwareName.Substring(0, MenuData.ControllerSoftwareName.Length - 5)
                        End If
                    Else
                        EZCOMMSstate = EZCOMMSstate - 1 'repeat process!
                    End If
                    'Change access level
                Case 64
                    EZCOMMSstate = EZCOMMSstate + 1
                Case 65
                    If ThisBottomLine.StartsWith("CODE ") Then
                        EZCOMMSstate = EZCOMMSstate + 1
                    Else
                        EZCOMMSstate = 70 'This is an issue
                    End If

                Case 66
                    EZCOMMSstate = EZCOMMSstate - 1 'Lets check the digit again
                Case 67
                    If ChangeAccessLevelDigit >= 4 Then
                        EZCOMMSstate = 68
                    Else
                        EZCOMMSstate = 65
                    End If
                Case 68
                    EZCOMMSstate = EZCOMMSstate + 1

                Case 201, 202, 211
                    If Asc(reply) = &H35 Or Asc(reply) = &HB5 Then
                        PGTclonedata.CloneDataReceived(reply)
                    Else
                        replycode = PGTmenus.ProcessDataFetch(reply)
                        If replycode <> 0 Then
                            EZCOMMSstate = replycode
                        End If
                    End If

                Case 205 ' We're seeking initial state of quickfile logging
                    If Asc(reply) = 9 Then
                        PGTclonedata.CloneDataReceived(reply)
                    ElseIf Asc(reply) = &H89 Then
                        PGTclonedata.CloneFetchState = 1001
                    End If
                    EZCOMMSstate = EZCOMMSstate + 1

                Case 206 'Quicklog states set in this point
                    If Asc(reply) = 8 Then
                        PGTquickview.QuickLogIsSupported = True
                        PGTclonedata.CloneDataReceived(reply)
                    ElseIf Asc(reply) = 136 Then
                        PGTquickview.QuickLogIsSupported = False
                    End If
                    EZCOMMSstate = EZCOMMSstate + 1

                Case 216 'wait until faster speed is fully checked out
                    If myDeviceDetected Then
                        If Asc(reply) = 99 Then
                            n = Asc(reply(1)) 'single digit value
                            If n = 96 Then n = 9600
                            If n = 62 Then n = 62500
                            If n = 57 Then n = 57600
                            If n = 38 Then n = 38400
                            If n = 19 Then n = 19200
                            If n <> CommsBaudRate Then
                                If CommsBaudRate > 900 Then
                                    CommsWasFaster = True
                                End If
                                CommsBaudRate = n
                                CommsBaudRateHasChanged = True
                                DEBUGWRITETOFILE("EZCALMAX REPORTS COMMSSPEED=" + CommsBaudRate.ToString)
                            End If
                        End If
                    Else
                        EZCOMMSstate = 216
                    End If

                Case Else


            End Select
        End If

        'This reroutes the conversion  to read the next message that is waiting in turn
        '(a HID reply is processed with transferInProgress set: the comms worker sends it)
        If Not transferInProgress And EZCOMMSstate > 0 And Not MenuData.PGTCOMMSMODE Then ReadAndWriteToDevice()

    End Sub

    Private Sub ProcessReceivedMessages(ByVal t As String)

        'ProcessReceivedMessage
        'Upon entry , "t" is the received message
        '             "MostRecentTransmitted" is the most recently transmitted message
        'Upon exit, the global variables have been updated appropriately using this message

        Dim addr As Integer '32 bit/extended address 
        Dim length As Integer
        Dim secondCode As Integer
        Dim text As String
        Dim replyCode As Integer
        Dim byteIndex As Integer
        Dim flashCode As Integer
        Dim helpCode As Integer
        Dim previousTransmitCode As Integer
        Dim helpAddr As Integer

        If t.StartsWith("VRS") Then Exit Sub

        replyCode = Asc(t(0))

        If MostRecentTransmitted Is Nothing Then
            previousTransmitCode = -1
        Else
            previousTransmitCode = Asc(MostRecentTransmitted(0))
        End If

        If previousTransmitCode = 1 Or previousTransmitCode = 2 Or previousTransmitCode = 32 Then
            addr = Asc(MostRecentTransmitted(1)) * 256 + Asc(MostRecentTransmitted(2))
            length = Asc(MostRecentTransmitted(3))
        End If

        If previousTransmitCode > 0 Then
            If previousTransmitCode <> replyCode And previousTransmitCode <> (replyCode - 128) Then
                If Debugger.IsAttached Then Debugger.Break()
            End If
        End If
        'NAK CODE HANDLING
        'this checks for out of range message requests - SO another message can be requested when the list is not contiguous ...
        If replyCode = &H84 Then 'if the fetch fails ... 
            If previousTransmitCode = 4 Then
                addr = Asc(MostRecentTransmitted(1))
                addr = 33024 + addr
                If addr = MenuData.FetchMissingMessage Then
                    EZCOMMSfailmessagetodisplay = ""
                    If MenuData.FetchMissingMessage < 32768 Then
                        MenuData.FetchMissingMessage = 32768
                    Else
                        MenuData.FetchMissingMessage = MenuData.FetchMissingMessage \ 256
                        MenuData.FetchMissingMessage = MenuData.FetchMissingMessage + 1
                        If MenuData.FetchMissingMessage = 130 Then ' &H82
                            MenuData.FetchMissingMessage = MenuData.FetchMissingMessage + 1
                        End If
                        MenuData.FetchMissingMessage = MenuData.FetchMissingMessage * 256
                    End If
                    Exit Sub
                End If
            End If
            addr = Asc(MostRecentTransmitted(1))
            If addr = 0 Then
                EZCOMMSmessagetodisplay = "HELP CANNOT BE FETCHED!"
                MenuData.MachineHelpMessage = "NO HELP AVAILABLE"

                If NeedToFetchMessage = 33024 Then
                    NeedToFetchMessage = NeedToFetchMessage + 512
                End If
                Exit Sub
            End If
            EZCOMMSfailmessagetodisplay = EZCOMMSfailmessagetodisplay + "HELP "
            EZCOMMSfailmessagetodisplay = EZCOMMSfailmessagetodisplay + addr.ToString + " "
        End If

        If replyCode = 129 Then 'This refers to a READ REPLY
            If Not PGTclonedata.CloneDataMaxAllFetched Then
                If addr = PGTclonedata.CloneDataMaxTryAddr Then
                    PGTclonedata.CloneDataMaxTryAddr = (PGTclonedata.CloneDataMaxTryAddr \ 100 + 1) * 100
                    Exit Sub
                End If
            End If
        End If

        If replyCode = &H88 Then 'ACK take this to mean that software is updated
            'software version needs to be reported directly from PGT reply 
        ElseIf replyCode = &H89 Then
            'this is a reply to a quick log status query
        ElseIf replyCode = 139 Or replyCode = 140 Then 'this is when the machine goes offline 
            If EZCOMMSstate < 100 Then
                NewEZCOMMSstate = 200
            End If


        ElseIf replyCode = &H8D Then 'NAK so the debug updatetop line is not supported
            UpdateTopLine = False
            ThisTopLine = "NO EZCAL SUPPORT"
            NewTopLine = ThisTopLine
        ElseIf replyCode = &H8E Then 'NAK so the debug updatebot line is not supported
            UpdateBotLine = False
            ThisBottomLine = "NO EZCAL SUPPORT"
            NewBotLine = ThisBottomLine
        ElseIf replyCode = &H8F Then 'NAK for displaymode
            DisplaySupportFail = True
        ElseIf replyCode = &H92 Then 'SUCCESSFUL COMPLETION OF UPDATED SOFTWARE FETCH
            'software ... nothing to do here.

        ElseIf replyCode = &H9F Then
            'this is an ACK that the flashwrite has been successfully carried out
        ElseIf replyCode = &HE3 Then
            If EZCOMMSstate = 5 Then
                NewEZCOMMSstate = 10
            End If

        ElseIf replyCode > 128 And DEBUGmessageflag = 0 Then
            'NAK!!!!!
            replyCode = replyCode - 128
            text = "COMMS ERROR WITH "

            If replyCode = 1 Then
                'NAK related to read a variable
                text = text + "READ "
                If previousTransmitCode = 1 Then text = text + addr.ToString + "/" + length.ToString + " "

            ElseIf replyCode = 2 Then
                'NAK related to write a variable
                text = text + "WRITE "
                If previousTransmitCode = 2 Then text = text + addr.ToString + "/" + length.ToString + " "
                If NeedToChangeAValue Then
                    Volatile.Write(LoadHasFailed, True)
                End If
            ElseIf replyCode = 3 Then
                'NAK related to status
                text = text + "STATUS "
            ElseIf replyCode = 11 Or replyCode = 12 Or replyCode = 13 Or replyCode = 14 Then
                text = text + "EZCAL#" + replyCode.ToString + " "
            ElseIf replyCode = 32 Then
                'THIS IS AN ERROR AND/OR FAILURE!
                text = text + "MENUMESSAGE#"
                If previousTransmitCode = 32 Then
                    text = text + addr.ToString + " "
                    'if multiple messages are requested
                    If addr = MenuData.FetchMissingMessage Then
                        If MenuData.FetchMissingMessage < 32768 Then
                            MenuData.FetchMissingMessage = 32768
                        Else
                            MenuData.FetchMissingMessage = MenuData.FetchMissingMessage \ 256
                            MenuData.FetchMissingMessage = MenuData.FetchMissingMessage + 1
                            If MenuData.FetchMissingMessage = 130 Then MenuData.FetchMissingMessage = MenuData.FetchMissingMessage + 1
                            MenuData.FetchMissingMessage = MenuData.FetchMissingMessage * 256
                        End If
                    End If
                End If

            ElseIf replyCode = 54 Then
                'NAK related to flashwrites
                text = text + "FLASHWRITE FAILURE!"
                If NeedToFLASHWRITE Then
                    Volatile.Write(FLASHWRITEhasFailed, True)
                End If
            Else
                text = text + "CODE#" + replyCode.ToString + " "
            End If

            text = text + "(FAILCODE=" + Asc(t(1)).ToString + ")"
            EZCOMMSfailmessagetodisplay = text
            EZCOMMSstate = -1
            Exit Sub

        End If

        If replyCode < 99 Then 'the goal here is to ensure that the RECEIVED message is at least responsive ...
            FrmMain.SecondsOfSilence = 5   'Delay display of message indicating no communications
            FrmMain.CommsIsWorking = True
        End If

        If replyCode = 1 Then 'READ reply
            If NeedToFetchHelpLog Then
                If Asc(t(1)) = MenuData.HELPLOGactualsize Then
                    NeedToFetchHelpLog = False
                    HelpLogFetched = True
                    PGTmenus.ProcessHELPLOG(t)
                End If
            End If
        End If

        If replyCode = 2 Then 'WRITE reply
            If NeedToChangeAValue Then
                If addr = NeedToChangeValueAddr And length = NeedToChangeValueLength Then
                    ValuesRecentChangeFlag = True
                    FrmDebug.AnAddressWasWritten(NeedToChangeValueAddr, MenuData.AddrValue(NeedToChangeValueAddr), NeedToChangeValueValue)
                    If (length = 1) Then
                        MenuData.AddrValue(NeedToChangeValueAddr) = CByte(NeedToChangeValueValue)
                        MenuData.AddrUpdated(NeedToChangeValueAddr) = True
                    End If
                    If (length = 2) Then
                        MenuData.AddrValue(NeedToChangeValueAddr + 0) = CByte(NeedToChangeValueValue \ 256)
                        MenuData.AddrUpdated(NeedToChangeValueAddr + 0) = True
                        MenuData.AddrValue(NeedToChangeValueAddr + 1) = CByte(NeedToChangeValueValue Mod 256)
                        MenuData.AddrUpdated(NeedToChangeValueAddr + 1) = True
                    End If
                    If (length = 4) Then
                        MenuData.AddrValue(NeedToChangeValueAddr + 0) = CByte(NeedToChangeValueBigValue \ 256)
                        MenuData.AddrUpdated(NeedToChangeValueAddr + 0) = True
                        MenuData.AddrValue(NeedToChangeValueAddr + 1) = CByte(NeedToChangeValueBigValue Mod 256)
                        MenuData.AddrUpdated(NeedToChangeValueAddr + 1) = True

                        MenuData.AddrValue(NeedToChangeValueAddr + 2) = CByte(NeedToChangeValueValue \ 256)
                        MenuData.AddrUpdated(NeedToChangeValueAddr + 2) = True
                        MenuData.AddrValue(NeedToChangeValueAddr + 3) = CByte(NeedToChangeValueValue Mod 256)
                        MenuData.AddrUpdated(NeedToChangeValueAddr + 3) = True
                    End If
                    If NeedToChangeValueAddr = MenuData.AddrModel Or NeedToChangeValueAddr = MenuData.AddrCustomer Then
                        NewEZCOMMSstate = 200
                    End If
                    ' Cleared last: a waiting writer may then set the next address.
                    NeedToChangeValueHex = False
                    NeedToChangeAValue = False
                End If
            End If
        End If

        If replyCode = 3 Then 'status - take remaining data and update the menudata with the most recent addresses ...
            If EZCOMMSstate >= 200 Then 'Status is permitted only at some stages of the ops!
                If Asc(t(1)) > 9 Then 'this means that the complete status is there!
                    For byteIndex = 1 To Asc(t(1))
                        MenuData.AddrValue(9999 + byteIndex) = CByte(Asc(t(byteIndex + 1)))
                        MenuData.AddrUpdated(9999 + byteIndex) = True
                    Next byteIndex

                    flashCode = Asc(t(6))
                    helpCode = Asc(t(10))

                    If flashCode <> MenuData.MachineFlashCode Or helpCode <> MenuData.MachineHelpCode Then
                        MenuData.MachineFlashCode = flashCode
                        MenuData.MachineHelpCode = helpCode
                        MenuData.MachineHelpMessage = ""
                        MenuData.MachineHelpChanged = True
                    End If
                End If

            End If
        End If


        If replyCode = &HB Then 'DEBUGCODE#11 REPLY LCD DISPLAY
            EZcalInDisplayMode = False
            MenuData.AccessLevel = 99

            If MenuData.MelneVioDebug Then MenuData.AccessLevel = 0
            MenuData.AccessLevelChanged = True
            UpdateTopLine = True
            UpdateBotLine = True
        End If


        If replyCode = &HF Then 'DEBUGCODE#15 REPLY LCD DISPLAY
            EZcalInDisplayMode = True
            MenuData.AccessLevel = 99
            MenuData.AccessLevelChanged = True
            UpdateTopLine = True
            UpdateBotLine = True
        End If


        If replyCode = &HC Then 'Screen update response ...
            UpdateTopLine = True
            UpdateBotLine = True
        End If

        If replyCode = &HD Then 'Update top line

            UpdateTopLine = False
            RepeatUpdateTopLine = 0
            If Asc(t(2)) > 0 Then RepeatUpdateTopLine = 50 'prepare to repeat
            text = GetStringFromReceivedMessage(t, True)
            ThisTopLine = text
            NewTopLine = text


        End If

        If replyCode = &HE Then 'Update bot line
            UpdateBotLine = False
            RepeatUpdateBotLine = 0
            If Asc(t(2)) > 0 Then RepeatUpdateBotLine = 50 'prepare to repeat
            text = GetStringFromReceivedMessage(t, True)
            PreviousBottomLine = ThisBottomLine
            ThisBottomLine = text
            NewBotLine = text

            If MenuData.MelneVioDebugAccessLevel > 0 Then
                NewBotLine = "****************"
            End If

        End If

        If replyCode = 32 Then
            If previousTransmitCode = 32 Then
                addr = Asc(MostRecentTransmitted(1)) * 256 + Asc(MostRecentTransmitted(2))
                text = GetStringFromReceivedMessage(t, False)
                PGTmenus.StoreAMessage(addr, text)
                If addr = NeedToFetchMessage Then NeedToFetchMessage = -1 'this stops repeated fetches!
            End If
        End If

        If replyCode = &H36 Then 'FlashWrite succeeded or failed
            NeedToFLASHWRITE = False
        End If

        If replyCode = 4 Then 'help message reply
            If previousTransmitCode = 4 Then
                helpAddr = Asc(MostRecentTransmitted(1))
                helpAddr = 33024 + helpAddr
                text = GetStringFromReceivedMessage(t, True)

                secondCode = Asc(t(2)) 'secondary message?
                If secondCode > 0 Then text = text + " (" + Hex(secondCode \ 16) + "/" + Hex(secondCode Mod 16) + ")"
                PGTmenus.StoreAMessage(helpAddr, text)

                If helpAddr = NeedToFetchMessage Then NeedToFetchMessage = -1 'this stops repeated fetches!
            End If
        End If

    End Sub


    Private Function GetStringFromReceivedMessage(ByVal t As String, ByVal skipfirst As Boolean) As String

        'This is used to extract the string out of the message in this string object
        Dim length As Integer
        Dim ptr As Integer
        Dim i As Integer
        Dim s As String

        length = Asc(t(1))
        ptr = 1
        If skipfirst Then ptr = ptr + 1

        s = ""
        For i = ptr To length
            s = s + t(i + 1)
        Next

        Return s


    End Function

    Public Sub FindTheHid()
        'Find hid matching your specific CUSTOM product & vendor id
        'in the device information database
        Dim deviceFound As Boolean
        Dim devicePathName(127) As String

        myDeviceDetected = False
        EZCALMAXindex = 0
        Dim guidHID As Guid
        Hid.HidD_GetHidGuid(guidHID)

        deviceFound = MyDeviceManagement.FindDeviceFromGuid(guidHID, devicePathName)

        If (deviceFound = True) Then
            Dim Count As Integer
            Dim success As Boolean
            Count = 0
            Do
                'in order to read to or write from a device,
                'you first need a handle to one.
                'you get a handle by calling CreateFile.

                hidHandle = FileIO.CreateFile(devicePathName(Count), _
                     0, _
                     FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, _
                     System.IntPtr.Zero, _
                     FileIO.OPEN_EXISTING, _
                     0, _
                     0)

                If (Not (hidHandle.IsInvalid)) Then
                    'The returned handle is valid,
                    'now find out if this is the device we're looking for.

                    'Set the Size property of DeviceAttributes to the number of bytes in DeviceAttributes.
                    'This is a required step before calling HidD_GetAttributes.
                    MyHid.DeviceAttributes.Size = Runtime.InteropServices.Marshal.SizeOf(MyHid.DeviceAttributes)
                    'Retrieve a HIDD_ATTRIBUTES structure containing the device's vendor ID product ID and version number

                    success = Hid.HidD_GetAttributes(hidHandle, _
                          MyHid.DeviceAttributes)

                    If (success = True) Then
                        Debug.WriteLine("  HID Structure size: " & MyHid.DeviceAttributes.Size)
                        Debug.WriteLine("  HID Vendor ID: " & Hex(MyHid.DeviceAttributes.VendorID))
                        Debug.WriteLine("  HID Product ID: " & Hex(MyHid.DeviceAttributes.ProductID))
                        Debug.WriteLine("  HID Version Number: " & Hex(MyHid.DeviceAttributes.VersionNumber))

                        If (MyHid.DeviceAttributes.VendorID = myVendorID) Then
                            If MyHid.DeviceAttributes.ProductID = myProductID Then
                                If EZCALMAXindex < 9 Then
                                    EZCALMAXpathname(EZCALMAXindex) = devicePathName(Count)
                                    EZCALMAXusbvid(EZCALMAXindex) = MyHid.DeviceAttributes.VendorID
                                    EZCALMAXusbpid(EZCALMAXindex) = MyHid.DeviceAttributes.ProductID
                                    EZCALMAXusbversion(EZCALMAXindex) = MyHid.DeviceAttributes.VersionNumber
                                    If EZCALMAXusbversion(EZCALMAXindex) > 16896 And EZCALMAXusbversion(EZCALMAXindex) < 17151 Then
                                        EZCALMAXusbversion(EZCALMAXindex) = EZCALMAXusbversion(EZCALMAXindex) - 16896
                                    Else
                                        EZCALMAXusbversion(EZCALMAXindex) = 0
                                    End If

                                    EZCALMAXindex = EZCALMAXindex + 1
                                End If
                            End If
                        End If

                        If (MyHid.DeviceAttributes.VendorID = myVendorID2) Then
                            If MyHid.DeviceAttributes.ProductID = myProductID2 Then
                                If EZCALMAXindex < 9 Then
                                    EZCALMAXpathname(EZCALMAXindex) = devicePathName(Count)
                                    EZCALMAXusbvid(EZCALMAXindex) = MyHid.DeviceAttributes.VendorID
                                    EZCALMAXusbpid(EZCALMAXindex) = MyHid.DeviceAttributes.ProductID
                                    EZCALMAXusbversion(EZCALMAXindex) = MyHid.DeviceAttributes.VersionNumber
                                    EZCALMAXusbversion(EZCALMAXindex) += 1000
                                    EZCALMAXindex = EZCALMAXindex + 1
                                End If
                            End If
                        End If


                    Else
                        Debug.WriteLine("  Error in filling HIDD_ATTRIBUTES structure.")
                    End If
                End If
                'and then call CloseHandle.
                'don't leave it open!
                hidHandle.Close()

                'Keep looking until there are no more devices
                Count = Count + 1

            Loop Until (((devicePathName(Count) = Nothing)))
        End If

    End Sub

    Public Function OpenTheHid(ByVal arg As String) As Boolean
        'Open the selected device for communication.
        '(should be called with the pathName of the EZ-HID device you want to open)
        'Retain the file handle and the myDeviceDetected state.
        Dim success As Boolean
        Dim guidHID As Guid
        Dim ReportBufferIn() As Byte = Nothing
        Dim ReportBufferOut() As Byte = Nothing

        myDeviceDetected = False
        myDevicePathName = arg
        myDeviceEZcalPro = False

        'Get a handle to the EZ-HID device if it is connected.
        hidHandle = FileIO.CreateFile(myDevicePathName, _
            0, _
            FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, _
            System.IntPtr.Zero, _
            FileIO.OPEN_EXISTING, _
            0, _
            0)

        'Set the Size property of DeviceAttributes to the number of bytes in DeviceAttributes.
        'This is a required step before calling HidD_GetAttributes.
        MyHid.DeviceAttributes.Size = Runtime.InteropServices.Marshal.SizeOf(MyHid.DeviceAttributes)
        'Retrieve a HIDD_ATTRIBUTES structure containing the device's vendor number and product number.
        success = Hid.HidD_GetAttributes(hidHandle, MyHid.DeviceAttributes)

        If (MyHid.DeviceAttributes.VendorID = myVendorID And MyHid.DeviceAttributes.ProductID = myProductID) Then
            myDeviceDetected = True
        End If

        If (MyHid.DeviceAttributes.VendorID = myVendorID2 And MyHid.DeviceAttributes.ProductID = myProductID2) Then
            myDeviceDetected = True
            myDeviceEZcalPro = True
        End If

        If myDeviceDetected Then
            'Register for device notifications. 
            'If this method is not called, the form won't be notified when a user plugs in (or removes) a device. 

            success = MyDeviceManagement.RegisterForDeviceNotifications(myDevicePathName, FrmMain.Handle, guidHID, deviceNotificationHandle)

            'Get the Capabilities of the device. 
            MyHid.Capabilities = MyHid.GetDeviceCapabilities(hidHandle)
            If (success = True) Then
                'now we're getting the HID handle for our device

                hidHandle.Close()
                hidHandle = FileIO.CreateFile(myDevicePathName, _
                      FileIO.GENERIC_READ Or FileIO.GENERIC_WRITE, _
                      Nothing, _
                      System.IntPtr.Zero, _
                      FileIO.OPEN_EXISTING, _
                      0, _
                      0)

                If hidHandle.IsInvalid() Then
                    myDeviceDetected = False
                    EZCOMMSmessagetodisplay = "USB HID FAILURE: Could not connect to device!"
                Else
                    If (MyHid.Capabilities.InputReportByteLength > 0) Then
                        ReDim Preserve ReportBufferIn(MyHid.Capabilities.InputReportByteLength - 1)
                        fileStreamdevicedata = New FileStream(hidHandle, FileAccess.ReadWrite, ReportBufferIn.Length, False)
                    End If
                    If (MyHid.Capabilities.OutputReportByteLength > 0) Then
                        ReDim Preserve ReportBufferOut(MyHid.Capabilities.OutputReportByteLength - 1)
                    End If


                    'BEGIN READING/WRITING HID DATA
                    MyHid.FlushQueue(hidHandle)

                End If
            End If

        Else
            'The device wasn't detected.
            EZCOMMSmessagetodisplay = "USB HID FAILURE: Did not find EZcal Max"
            Debug.WriteLine(" Device not found.")
        End If

        Return myDeviceDetected

    End Function

    Private Function ProcessStatus(ByVal MsgIn As String) As String


        Dim statusBytes(64) As Byte
        Dim i As Integer
        Dim byteValue As Byte
        Dim modelNumber As Int64
        Dim machineCode, logText As String

        For i = 1 To MsgIn.Length
            'Put reply into byte array
            byteValue = CByte(Asc(MsgIn(i - 1)))
            statusBytes(i - 1) = byteValue

            MenuData.AddrValue(9999 + i) = byteValue
            MenuData.AddrUpdated(9999 + i) = True
        Next

        machineCode = ""

        If MsgIn.Length > 1 And statusBytes(0) = 3 Then  '3 is the ID for a REPLY of a FULL STATUS
            If CheckCrc(MsgIn) = 0 Then
                If (MsgIn.Length = statusBytes(1) + 4) Then
                    'ID,DATALENGTH,SOFTWARE,HARDWAREMSB,HARDWARELSB,PLCHI,PLCLO,ALARMS,TEMPLO,TEMPHI,STATUS

                    MenuData.MachineStuckInBoot = False
                    MenuData.MachineCodeVpart = "V" + Format(statusBytes(2), "000")
                    If Len(MsgIn) < 11 Then
                        MenuData.MachineCodeMpart = "M200" 'Default to fetching menus for 200
                        modelNumber = 200
                    Else
                        modelNumber = statusBytes(8) 'M number
                        If MsgIn.Length > 13 Then
                            modelNumber = statusBytes(11) * 256 + modelNumber
                        End If
                        MenuData.MachineCodeMpart = "M" + Format(modelNumber, "000") + machineCode
                    End If

                    machineCode = MenuData.MachineCodeMpart + MenuData.MachineCodeVpart

                    If (PGTDUMPDEBUGflag) Then
                        logText = "STATE=" + EZCOMMSstate.ToString + " CONNECT=" + machineCode
                        DEBUGWRITETOFILE(logText)
                    End If
                    If modelNumber >= 251 And modelNumber <= 256 Then
                        machineCode = "" 'NO MACHINE IS UNKNOWN
                    End If

                    If modelNumber < 100 Then 'Stuck in downloader
                        machineCode = ""
                        MenuData.MachineStuckInBoot = True
                    End If
                End If
            End If
            'reported menu checksum
            If MsgIn.Length >= 20 Then
                MenuData.ControllerMenuChecksum = statusBytes(15) * 256 + statusBytes(16)
            End If
        End If
        Return machineCode
    End Function

    Private Sub ExchangeBinaryInputAndOutputReports(ByVal sendmsg As String)

        'Exchange Input and Output reports with the device.

        Dim InputReportBuffer() As Byte = Nothing
        Dim ReportBuffer() As Byte = Nothing
        Static NoLogging As Boolean = False
        Dim LoggingString As String
        Dim writeSucceeded As Boolean = False
        If PGTDUMPDEBUGflag And MenuData.PGFLASHstate = 0 Then
            If sendmsg = "" Then
                If Not NoLogging Then
                    LoggingString = "STATE=" + EZCOMMSstate.ToString + " USBEMPTY"
                    DEBUGWRITETOFILE(LoggingString)
                    NoLogging = True
                End If
            Else
                If NoLogging Then
                    DEBUGWRITETOFILE("...")
                    NoLogging = False
                End If
                LoggingString = "STATE=" + EZCOMMSstate.ToString + " TX"
                DEBUGWRITETOFILE(LoggingString, sendmsg)
            End If
        End If
        If sendmsg = "" Then
            Exit Sub 'return without sending anything
        End If


        If myDeviceDetected = False Then
            Exit Sub 'return without sending anything
        End If

        If MenuData.PGTCOMMSMODE Then
            ExchangeRS232inout(sendmsg)
            Exit Sub
        End If


        If Not (hidHandle.IsInvalid) Then ' if a HID is  established with this code ...

            If (MyHid.Capabilities.OutputReportByteLength > 0) Then
                transferInProgress = True 'No action happens while this is true
                WaitingForReply = True 'This variable is set TRUE until a valid reply has been processed.
                ReDim Preserve ReportBuffer(MyHid.Capabilities.OutputReportByteLength - 1)

                Dim i As Integer

                'ReportBuffer(0) = report number, ReportBuffer(1) = length of the data
                ReportBuffer(0) = 0
                ReportBuffer(1) = CByte(sendmsg.Length)
                For i = 1 To sendmsg.Length
                    ReportBuffer(i + 1) = CByte(Asc(sendmsg.Substring(i - 1, 1)))
                Next i
                MostRecentTransmitted = sendmsg

                'here is the write to the HID  ....
                If fileStreamdevicedata.CanWrite Then
                    Try
                        fileStreamdevicedata.Write(ReportBuffer, 0, ReportBuffer.Length)
                        writeSucceeded = True
                    Catch

                    End Try

                Else
                    EZCOMMSmessagetodisplay = "USB HID FAILURE: Read attempt (#1) failed!"
                    writeSucceeded = False
                End If


                If writeSucceeded Then
                Else
                    hidHandle.Close()
                    myDeviceDetected = False
                    EZCOMMSmessagetodisplay = "USB HID FAILURE: Write attempt failed! ERR=" + Err.LastDllError.ToString
                End If

            Else
                hidHandle.Close()
                myDeviceDetected = False
                EZCOMMSmessagetodisplay = "USB HID FAILURE: No support for output report!"
            End If

            writeSucceeded = False
            If myDeviceDetected Then

                If MyHid.Capabilities.InputReportByteLength > 0 Then
                    ReDim Preserve InputReportBuffer(MyHid.Capabilities.InputReportByteLength - 1)

                    'Read the report buffer of the device.
                    SyncLock tmrReadTimeout
                        tmrReadTimeout.Interval = 500  'THIS ALLOWS 1/2 second for a reply to come back
                        If (MenuData.PGFLASHstate = 3 Or MenuData.PGFLASHstate = 33 Or MenuData.PGFLASHstate = 35) Then
                            tmrReadTimeout.Interval = 3000  'THIS ALLOWS 3 seconds for a reply to come back
                        End If
                        tmrReadTimeout.Start()
                    End SyncLock

                    If fileStreamdevicedata.CanRead Then 'do the read 
                        fileStreamdevicedata.BeginRead(InputReportBuffer, 0, InputReportBuffer.Length, AddressOf GetInputReportData, InputReportBuffer)
                    Else
                        EZCOMMSmessagetodisplay = "USB HID FAILURE: Read attempt (#2) failed!"
                    End If

                Else
                    EZCOMMSmessagetodisplay = "USB HID FAILURE: No support for input report!"
                End If

            End If
        Else
            EZCOMMSmessagetodisplay = "USB HID FAILURE: Invalid handle!"
        End If

    End Sub

    Private Sub GetInputReportData(ByVal ar As IAsyncResult)
        'this subroutine expects static length input reports returned from the device.
        Dim ReportBuffer() As Byte = Nothing 'local variable that will be initialised upon call
        Dim i As Integer
        Dim totallength As Integer
        Dim reply As String
        Try
            ReportBuffer = DirectCast(ar.AsyncState, Byte())

            fileStreamdevicedata.EndRead(ar)
            SyncLock tmrReadTimeout
                tmrReadTimeout.Stop()
            End SyncLock
            If ar.IsCompleted Then
                reply = ""
                totallength = ReportBuffer(1)
                If totallength > 63 Then totallength = 63
                For i = 1 To totallength
                    reply = reply + Chr(ReportBuffer(i + 1))
                Next

                ' The reply is processed with transferInProgress still set, so that neither the
                ' comms worker nor the reroute arms the time-out for a message already answered.
                Try
                    EZCALprocessreply(reply)
                Finally
                    WaitingForReply = False
                    transferInProgress = False
                End Try

            Else 'no reply
                If PGTDUMPDEBUGflag Then DEBUGWRITETOFILE("READ TIMEOUT!")
                EZCOMMSmessagetodisplay = "EZCAL MAX COMMS FAILURE!"

            End If

        Catch ex As Exception
            'READ failed 
        End Try

    End Sub

    Private Sub OnReadTimeout(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)


        DEBUGWRITETOFILE("!!!!TIMEOUT")
        SyncLock tmrReadTimeout
            tmrReadTimeout.Stop()
        End SyncLock
        transferInProgress = False
        TimeoutRecoveryNeeded = True
        EZCOMMSmessagetodisplay = "EZCAL MAX COMMS TIMEOUT!"
        WaitingForReply = False


    End Sub

    Public Sub DEBUGWRITETOFILE(ByVal stext As String, Optional ByVal sdata As String = "")
        ' this code writes to the recent debug messages and the debug file
        Static lastText As String
        Static repeatNoted As Boolean
        Dim t As Integer

        If (lastText = stext) Then
            If repeatNoted Then Exit Sub
            repeatNoted = True
            RecentDebugMessages(RecentDebugMessagesPtr) = "[REPEATING]"
            RecentDebugMessagesPtr = RecentDebugMessagesPtr + 1
            If RecentDebugMessagesPtr > RecentDebugMessagesSize Then RecentDebugMessagesPtr = 0
            Exit Sub
        Else
            repeatNoted = False
            lastText = stext
        End If

        Dim line As String

        line = FrmMain.ElapsedTimer.ElapsedMilliseconds.ToString + " " + stext
        If (sdata <> "") Then
            line = line + ": "
            For Each ch As Char In sdata
                t = Asc(ch)
                line = line + "\"
                If t < 16 Then line = line + "0"
                line = line + Hex(t)
            Next
        End If
        RecentDebugMessages(RecentDebugMessagesPtr) = line
        RecentDebugMessagesPtr = RecentDebugMessagesPtr + 1
        If RecentDebugMessagesPtr > RecentDebugMessagesSize Then RecentDebugMessagesPtr = 0
        If PGTDUMPDEBUGflag And PGTDUMPDEBUGfile <> "" Then
            Try
                My.Computer.FileSystem.WriteAllText(PGTDUMPDEBUGfile, line + vbCrLf, True)
            Catch
            End Try
        End If
    End Sub

    Function CheckCrc(ByVal msg As String) As Integer
        'These are the CRC routines!
        Dim crc As Int64
        Dim byteValue As Int64
        Dim i As Integer
        Dim t As Integer
        Dim u As Integer


        CheckCrc = 0 '1 is the lack of a CRC, 2 is the lower CRC byte error and 3 is the higher CRC byte error.

        crc = 65535
        If Len(msg) < 3 Then
            CheckCrc = 1
            Exit Function
        End If

        For t = 1 To Len(msg) - 2
            byteValue = Asc(Mid(msg, t))
            crc = crc Xor byteValue
            For u = 1 To 8
                i = CInt(crc And 1)
                crc = crc \ 2
                If i > 0 Then crc = crc Xor &HA001
            Next
        Next t

        byteValue = crc Mod 256

        If (Asc(Right(msg, 2))) <> byteValue Then
            CheckCrc = 2
            Exit Function
        End If

        byteValue = crc \ 256


        If (Asc(Right(msg, 1))) <> byteValue Then
            CheckCrc = 3
            Exit Function
        End If

    End Function

    Sub AddCrc(ByRef msg As String)
        Dim crc As Int64
        Dim byteValue As Int64
        Dim i As Integer
        Dim t As Integer
        Dim u As Integer

        If msg = "" Then Exit Sub
        crc = 65535
        For t = 1 To Len(msg)
            byteValue = Asc(Mid(msg, t))
            crc = crc Xor byteValue
            For u = 1 To 8
                i = CInt(crc And 1)
                crc = crc \ 2
                If i > 0 Then crc = crc Xor &HA001
            Next
        Next t

        'Add the regular checksums
        byteValue = crc Mod 256
        msg = msg + Chr(CInt(byteValue))
        byteValue = crc \ 256
        msg = msg + Chr(CInt(byteValue))

    End Sub

    Public Sub FindTheRS232()
        'CREATES the list of all available serial ports

        EZCALMAXindex = 0

        For Each port_name As String In My.Computer.Ports.SerialPortNames
            If EZCALMAXindex < 9 Then
                EZCALMAXpathname(EZCALMAXindex) = port_name
                EZCALMAXusbvid(EZCALMAXindex) = 0
                EZCALMAXusbpid(EZCALMAXindex) = 0
                EZCALMAXusbversion(EZCALMAXindex) = 0
                EZCALMAXindex = EZCALMAXindex + 1
            End If
        Next

    End Sub

    Public Function OpenTheRS232(ByVal portname As String) As Boolean

        Try
            RS232port = My.Computer.Ports.OpenSerialPort(portname)
        Catch
            Return False
        End Try

        RS232port.BaudRate = 9600
        CommsBaudRate = 9600
        RS232port.DataBits = 8
        RS232port.Parity = Parity.None
        RS232port.ReadTimeout = 100
        myDeviceDetected = True

        Return True

    End Function

    Public Sub ChangeTheBaudRate(ByVal newbaudrate As Integer)
        If MenuData.PGTCOMMSMODE Then
            RS232port.BaudRate = newbaudrate
            CommsBaudRate = newbaudrate
            DEBUGWRITETOFILE("RS232 BAUDRATE CHANGED TO " + CommsBaudRate.ToString)
        End If
    End Sub

    Public Sub RS232commsEnd()
        If myDeviceDetected Then If RS232port.IsOpen Then RS232port.Close()
        myDeviceDetected = False
    End Sub

    Public Sub ExchangeRS232inout(ByVal tx As String)
        Dim TxMsg(64) As Byte
        Dim ReportByteLength As Integer
        Dim RxMsg(64) As Byte
        Dim RxIndex As Integer
        Dim addedRxData As Integer
        Dim RS232RxString As String
        Dim ExpectedReplyLength As Integer
        Dim index As Integer
        Dim replyStopwatch As System.Diagnostics.Stopwatch
        Dim replyTimeout As Long

        If RS232port.IsOpen = False Then Exit Sub

        ReportByteLength = tx.Length
        If ReportByteLength = 0 Then Exit Sub 'return without sending anything

        transferInProgress = True

        Do While RS232port.BytesToRead > 0
            DEBUGWRITETOFILE("RS232DISCARD " + RS232port.BytesToRead.ToString)
            RS232port.Read(RxMsg, 0, RS232port.BytesToRead)
        Loop

        If ReportByteLength > 64 Then ReportByteLength = 64 'MAXIMUM length of message allowed

        For index = 0 To ReportByteLength - 1
            TxMsg(index) = CByte(Asc(tx(index)))
        Next

        If EZCOMMSstate = 300 Then
            DEBUGWRITETOFILE("RS232TX(" + EZCOMMSstate.ToString + "/" + MenuData.PGFLASHstate.ToString + ")", tx)
        Else
            DEBUGWRITETOFILE("RS232TX(" + EZCOMMSstate.ToString + ")", tx)
        End If

        RS232port.Write(TxMsg, 0, ReportByteLength)
        MostRecentTransmitted = tx
        replyStopwatch = Stopwatch.StartNew()
        replyTimeout = 100 'Default timeout at 100mseCONDS - to allow for transfer to go to i2c bus

        If MenuData.PGFLASHstate = 32 Or MenuData.PGFLASHstate = 33 Or MenuData.PGFLASHstate = 35 Then
            'this is to allow for a large storage buffer to be saved on the AT24C256 eerom
            replyTimeout = 3000
        End If

        If MenuData.PGFLASHstate = 3 Or MenuData.PGFLASHstate = 4 Then
            replyTimeout = 1000
        End If

        RxIndex = 0
        Do
            If RS232port.IsOpen = False Then Exit Sub

            Do While RS232port.BytesToRead > 0
                addedRxData = RS232port.BytesToRead
                If RxIndex + addedRxData > 64 Then
                    'too much data for the receive buffer: what fits is kept, the rest dropped
                    RS232port.Read(RxMsg, RxIndex, 64 - RxIndex)
                    RS232port.DiscardInBuffer()
                    addedRxData = 64 - RxIndex
                Else
                    RS232port.Read(RxMsg, RxIndex, addedRxData)
                End If
                RxIndex = RxIndex + addedRxData
            Loop
            If RxIndex > 1 Then 'at least the first and second bytes have been received
                If RxMsg(0) = Asc("c") Then
                ElseIf RxMsg(0) = 8 Then 'QUICKLOG 8 is a special case!
                    If TxMsg(0) = 8 Then
                        ExpectedReplyLength = (ReportByteLength - 3) \ 2
                        ExpectedReplyLength = ExpectedReplyLength + 3
                        If RxIndex = ExpectedReplyLength Then
                            replyTimeout = 0
                        End If
                    End If
                ElseIf RxMsg(0) < 128 Then 'normal message 
                    If RxIndex = RxMsg(1) + 4 Then
                        replyTimeout = 0
                    End If
                Else 'error message 
                    If RxIndex = 4 Then
                        replyTimeout = 0
                    End If
                End If
            End If

        Loop Until replyStopwatch.ElapsedMilliseconds > replyTimeout
        If RxIndex > 0 Then
            'Now output the received data ...
            RS232RxString = ""
            For index = 0 To RxIndex - 1
                RS232RxString = RS232RxString + Chr(RxMsg(index))
            Next

            If TxMsg(0) = Asc("c") And RxMsg(0) = Asc("c") Then
                'Change of baud rate has been acknowledged
                If TxMsg(1) = Asc("`") Then
                    RS232port.BaudRate = 9600
                    DEBUGWRITETOFILE("RS232 BAUD=9600")
                ElseIf TxMsg(1) = Asc(">") Then
                    RS232port.BaudRate = 62500
                    DEBUGWRITETOFILE("RS232 BAUD=62500")
                ElseIf TxMsg(1) = 57 Then
                    RS232port.BaudRate = 57600
                    DEBUGWRITETOFILE("RS232 BAUD=57600")
                ElseIf TxMsg(1) = 38 Then
                    RS232port.BaudRate = 38400
                    DEBUGWRITETOFILE("RS232 BAUD=38400")
                ElseIf TxMsg(1) = 19 Then
                    RS232port.BaudRate = 19200
                    DEBUGWRITETOFILE("RS232 BAUD=19200")
                Else
                    RS232port.BaudRate = 9600
                    DEBUGWRITETOFILE("RS232 BAUD=9600????")
                End If
                CommsBaudRate = RS232port.BaudRate
            End If
            If replyTimeout > 0 Then
                If EZCOMMSstate = 300 Then
                    DEBUGWRITETOFILE("RS232RXtimeout(" + EZCOMMSstate.ToString + "/" + MenuData.PGFLASHstate.ToString + ")", RS232RxString)
                Else
                    DEBUGWRITETOFILE("RS232RXtimeout(" + EZCOMMSstate.ToString + ")", RS232RxString)
                End If
            Else
                If EZCOMMSstate = 300 Then
                    DEBUGWRITETOFILE("RS232RX(" + EZCOMMSstate.ToString + "/" + MenuData.PGFLASHstate.ToString + ")", RS232RxString)
                Else
                    DEBUGWRITETOFILE("RS232RX(" + EZCOMMSstate.ToString + ")", RS232RxString)
                End If
            End If
            EZCALprocessreply(RS232RxString)
        Else
            If EZCOMMSstate = 300 Then
                DEBUGWRITETOFILE("RS232RX(" + EZCOMMSstate.ToString + "/" + MenuData.PGFLASHstate.ToString + ") SILENCE", "")
            Else
                DEBUGWRITETOFILE("RS232RX(" + EZCOMMSstate.ToString + ") SILENCE")
            End If
            EZCALprocessreply("")
        End If

        transferInProgress = False

    End Sub

End Module
