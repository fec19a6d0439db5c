Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Reflection.Assembly
Imports System.Threading
Imports System.Timers

Partial Friend Class FrmMain
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' TIMER HANDLER. IT CALIBRATES TICKS PER SECOND, RUNS ONCE-A-SECOND WORK, HANDS OFF DEBUG AND
	''' CLIPBOARD REQUESTS, THEN REFRESHES THE DISPLAY EVERY HEARTBEATMULTI TICKS.
	''' </summary>
	Private Sub OnHeartbeatTimeout(ByVal source As Object, ByVal e As ElapsedEventArgs)

		' DISPLAY PASSES RUN ONCE EVERY 10 TICKS. AT 100 TICKS PER SECOND THAT IS 10 PASSES PER
		' SECOND.
		Const HEARTBEATMULTI = 10

		' FLIPS ON EACH DISPLAY PASS. IT ALTERNATES THE TOP AND BOTTOM LINE TEXTS AND BLINKS THE
		' BOOT WARNING.
		Static SecondToggle As Boolean = False

		Static Time1sec As String
		Static HeartbeatMainCount As Integer
		Static BigProblemHasBeenReported As Boolean
		Dim EachSecondFlag As Boolean

		Dim TitleBarStr As String

		'COUNT SECONDS SINCE A POWER CYCLE
		TimeSincePower1ms = TimeSincePower1ms + 1

		'MEASURE THE PRECISE NUMBER OF TIMEOUT CYCLES PER SECOND (TO PREVENT TIMER INACCURACIES)
		'BY FOLLOWING THE STATE MACHINE
		EachSecondFlag = False
		' STATE 0 NOTES THE CURRENT TIME TEXT. STATE 1 WAITS FOR THAT TEXT TO CHANGE AND ZEROES
		' THE TICK COUNT, SO STATE 2 COUNTS A WHOLE SECOND FROM ONE BOUNDARY TO THE NEXT. STATE 3
		' RAISES EACHSECONDFLAG WHENEVER THE TEXT CHANGES.
		Select Case TimeCalibrationState
			Case 0
				Time1sec = Date.Now.ToString
				TimeCalibrationState = 1
			Case 1
				If Time1sec <> Date.Now.ToString Then
					Time1sec = Date.Now.ToString
					TimeCalibrationState = 2
					TimeSincePower1ms = 0
				End If
			Case 2
				If Time1sec <> Date.Now.ToString Then
					Time1sec = Date.Now.ToString
					TimeCalibrationState = 3
					EachSecondFlag = True
					If TimeSincePower1ms > 0 Then
						' TIME CALIBRATION VALUE IS MILLISECONDS PER TICK, FROM TICKS COUNTED OVER
						' ONE FULL SECOND. 100 TICKS GIVES 10. INTEGER DIVISION ROUNDS DOWN, SO 64
						' TICKS GIVES 15. ZERO TICKS FALLS BACK TO 1000 RATHER THAN DIVIDING BY
						' ZERO.
						TimeCalibrationValue = 1000 \ TimeSincePower1ms
					Else
						TimeCalibrationValue = 1000
					End If
				End If
			Case 3
				If Time1sec <> Date.Now.ToString Then
					Time1sec = Date.Now.ToString
					EachSecondFlag = True
				End If
		End Select

		If EachSecondFlag Then

			'THEN ANOTHER SECOND HAS PASSED
			'LAZY DEVICECOMMS GENERATES A BAUDRATE CHANGE EVERY SECOND
			'THIS MAKES IT A LOT EASIER TO MAINTAIN CONTACT WITH THE CONTROLLER EVERY SECOND (EVEN THOUGH IT CHECKED EVERY TIMEOUT FREQUENCY)
			FetchStatusEverySecond = True
			CommsBaudRateChangeFlag = True

			'ACCELERATE "MOST RECENT PGFLASH" TIMEOUT
			If PGFLASHtimedelay > 0 Then PGFLASHtimedelay = PGFLASHtimedelay - 1

			'CHECK FOR SILENCE (BUT STOP ONCE YOU SUSPEND THE COMMS LED)
			If SecondsOfSilence > 0 And Not SilenceSuspended And Not Volatile.Read(PauseAllCommunications) And Not (EZCOMMSstate = 300) Then
				' THE COUNTDOWN FREEZES WHILE SUSPENDED, PAUSED OR IN EZCOMMS STATE 300, SO NONE
				' OF THESE RAISE THE NO-COMMS PANEL.
				SecondsOfSilence = SecondsOfSilence - 1

				'THEN IT CAN BE GUARANTEED THAT ALL COMMS WILL BE OFF AFTER THE TIME

				'SPECIAL: GO BLACK "NO COMMS" AFTER TWO COMPLETELY SILENT SECONDS
				If SecondsOfSilence = 0 Then CommsIsWorking = False

				' SILENCEREPORTED LATCHES, SO THE PANEL IS SHOWN ONCE PER OUTAGE. IT IS CLEARED
				' AGAIN ONCE COMMS WORK.
				If SecondsOfSilence = 0 And OFFLINEmode = 0 Then
					'NO POINT DOING ANYTHING SPECIAL IF WE ARE OFF LINE
					If SilenceReported = 0 Then
						'ONLY DO THIS UPON FIRST TIMEOUT
						SilenceReported = 1
						If EZCOMMSstate > 1 Or PGTCOMMSMODE Then
							'PUT THE COMMCHECK PANEL IN THE MIDDLE
							PanelNoComms.Location = New System.Drawing.Point((Me.Size.Width - PanelNoComms.Size.Width) \ 2, (Me.Size.Height - PanelNoComms.Size.Height) \ 2)
							TextBoxNoComms.Text = vbCrLf & "NO COMMUNICATIONS WITH CONTROLLER"
							PanelNoComms.Show()
						Else
							'PUT THE COMMCHECK PANEL IN THE MIDDLE
							PanelNoComms.Location = New System.Drawing.Point((Me.Size.Width - PanelNoComms.Size.Width) \ 2, (Me.Size.Height - PanelNoComms.Size.Height) \ 2)
							TextBoxNoComms.Text = vbCrLf & "NO COMMUNICATIONS WITH EZCAL MAX"
							PanelNoComms.Show()
						End If
					End If
				End If
			End If
			'THEN CONTROL HAS BEEN RESTORED
			If CommsIsWorking Then
				PanelNoComms.Hide()
				SilenceReported = 0
			End If

			If Volatile.Read(PauseCommunicationsDueToResize) Then
				'RELEASE THE RESIZE PAUSE ONCE THE SUSPEND HAS COMPLETED
				Volatile.Write(PauseAllCommunications, False)
				' ANOTHER THREAD MAY SET THE PAUSE AGAIN BETWEEN THE WRITE AND THIS READ. THE
				' RESIZE FLAG IS ONLY CLEARED IF THE PAUSE IS STILL OFF.
				If Not Volatile.Read(PauseAllCommunications) Then Volatile.Write(PauseCommunicationsDueToResize, False)
			End If

			'SETUP THE TITLE BAR
			TitleBarStr = ApplicationName & " " & ApplicationVersion
			If EZcalMaxVersion > 0 Then
				TitleBarStr = TitleBarStr & " (EZCALMAX V" & EZcalMaxVersion.ToString
				' EZCALMAXSELECTED IS ONE-BASED AND MUST BE AT LEAST 1 HERE, OR THE INDEX IS -1.
				If EZCALMAXusbversion(EZCALMAXselected - 1) > 0 Then
					TitleBarStr = TitleBarStr & " #" & EZCALMAXusbversion(EZCALMAXselected - 1).ToString
				End If
				TitleBarStr = TitleBarStr & ")"
			ElseIf myDeviceEZcalPro Then
				TitleBarStr = TitleBarStr & " (EZCALPRO)"
			ElseIf PGTCOMMSMODE Then
				TitleBarStr = TitleBarStr & " (RS232 " & DevicePathName & ")"

			End If

			'EXAGGERATE WHEN WE ARE OFF LINE
			If OFFLINEmode > 0 Then
				TitleBarStr = TitleBarStr & " (OFFLINE MODE)"
			ElseIf MachineCode = "" Then
				TitleBarStr = TitleBarStr & " (not connected)"
			End If

			Me.Text = TitleBarStr

			'IF THERE ARE USER VIEWS, ON THE MAIN SCREEN EXAGGERATE WHICH ONE CAN TAB TO
			If UserTreeView1.Nodes.Count > 0 Then
				cmdButtonQuickView1.BackColor = Color.LightGreen
			Else
				cmdButtonQuickView1.BackColor = SystemColors.Control
			End If
			If UserTreeView2.Nodes.Count > 0 Then
				cmdButtonQuickView2.BackColor = Color.LightGreen
			Else
				cmdButtonQuickView2.BackColor = SystemColors.Control
			End If


			'DELAY THE ENTRY INTO "BOOT STATE", LEST THE CONTROLLER IS FLASHING REALLY FAST
			If BootEntryDelay > 0 Then BootEntryDelay = BootEntryDelay - 1

			'DELAY THE EXIT OUT OF "BOOT STATE", LEST THE CONTROLLER AUTOMATICALLY SWITCHES BACK TO USER MODE
			If BootExitDelay > 0 Then BootExitDelay = BootExitDelay - 1

			'HIGHLIGHT PGFLASH LINE WHEN FILE IS UPDATED ON DISK
			TitleBarStr = FrmFileOpen.CheckMoreRecentPGFLASH(PGFLASHmostrecentfilenameforthisM, PGFLASHmostrecentfiledate)
			If TitleBarStr <> "" Then
				MyMarshalToForm("PGFLASHcolor", TitleBarStr)
			Else
				MyMarshalToForm("PGFLASHcolor", "")
			End If

			'LOAD: CHECK FOR THE EXISTANCE OF A FILE ON THE DESKTOP
			MyMarshalToForm("PGTCLONEexists", CloneFileExists)

		End If

		'DEAL WITH THE COMMS DEBUG TRACE
		If DebugTimeout > 0 Then

			DebugTimeout = DebugTimeout - 1
			If DebugTimeout = 0 Then
				FrmDebug.ShowTXRX_reply()
			End If

		End If

		'DEBUG: TEXT MAGIC OF SEPARATE PGFLASH/MODELDUMP/GETCURVEdata STATES
		If PGFLASHstate > 0 Then
			' PGFLASH STATE BANDS: 1-19 START, 20-29 BOOT VERIFY, 30-39 ERASE, 40-49 WRITE, 50-59
			' CODE VERIFY. 60-999 IS A FAILURE CODE, AND 1000 OR MORE IS FINISHED.
			If PGFLASHstate < 20 Then
				lblDebugState.Text = "PGFLASH: START"
			ElseIf PGFLASHstate < 30 Then
				If PercentThroughFile > 0 Then
					lblDebugState.Text = "PGFLASH: BOOTVERIFY(" & PercentThroughFile.ToString & "%, $" & Hex(PGFLASHaddr) & ")"
				Else
					lblDebugState.Text = "PGFLASH: BOOTVERIFY($" & Hex(PGFLASHaddr) & ")"
				End If
			ElseIf PGFLASHstate < 40 Then
				lblDebugState.Text = "PGFLASH: ERASE"
			ElseIf PGFLASHstate < 50 Then
				If PercentThroughFile > 0 Then
					lblDebugState.Text = "PGFLASH: WRITE(" & PercentThroughFile.ToString & "%, $" & Hex(PGFLASHaddr) & ")"
				Else
					lblDebugState.Text = "PGFLASH: WRITE($" & Hex(PGFLASHaddr) & ")"
				End If
			ElseIf PGFLASHstate < 60 Then
				If PercentThroughFile > 0 Then
					lblDebugState.Text = "PGFLASH: CODEVERIFY(" & PercentThroughFile.ToString & "%, $" & Hex(PGFLASHaddr) & ")"
				Else
					lblDebugState.Text = "PGFLASH: CODEVERIFY($" & Hex(PGFLASHaddr) & ")"
				End If
			ElseIf PGFLASHstate < 1000 Then
				lblDebugState.Text = "PGFLASH: FAIL(CODE=" & PGFLASHstate.ToString & ")"
			Else
				lblDebugState.Text = "PGFLASH: FINISHED"
			End If
		ElseIf ModelDumpState > 0 Then
			lblDebugState.Text = "MODELDUMP:" & ModelDumpState.ToString & "/" & ModelDumpSelectIndex.ToString
		ElseIf GETCURVEpending Then
			' NEGATIVE HEIGHT MEANS NOT STARTED, 0 TO 100 IS PERCENT DONE, AND ABOVE 100 IS DONE.
			If GETCURVEheight < 0 Then
				lblDebugState.Text = "GETCURVE: STARTING"
			ElseIf GETCURVEheight <= 100 Then
				lblDebugState.Text = "GETCURVE: HEIGHT=" & GETCURVEheight.ToString & "%"
			Else
				lblDebugState.Text = "GETCURVE: FINISHED"
			End If
		Else
			lblDebugState.Text = "STATE:" & EZCOMMSstate.ToString
		End If

		If ClipboardTextPending <> "" Then
			Clipboard.SetText(ClipboardTextPending)
			ClipboardTextPending = ""
		End If
		If ChartImageCopy Then
			ChartImageCopy = False

			Clipboard.Clear()
			Clipboard.SetImage(ChartImage)
		End If

		'DEAL WITH THE CONTROL/CHANGE ENHANCEMENT
		'WHEN IN MENU ITEMS, CONTROL-CLICK COMMANDS WILL ENHANCE TO "CWRITE" OR "CDIAG"
		'DO THIS BY LOOKING AT THE KEYBOARD 50 TIMES PER SECOND, AND ALSO STARTUP
		If PGFLASHwithcontrol Then
			cmdButtonPGFLASH.Text = "PGverify"
		Else
			cmdButtonPGFLASH.Text = "PGFLASH"
		End If
		If SAVEwithcontrol Then
			cmdButtonSave.Text = "Csave"
		Else
			cmdButtonSave.Text = "SAVE"
		End If
		If LOADwithcontrol Then
			cmdButtonLoad.Text = "Cload"
		Else
			cmdButtonLoad.Text = "LOAD"
		End If

		If FrmMessagePopupText <> "" Then

			'COMMAND MESSAGE POPUP
			txtPopupMessage.Text = FrmMessagePopupText
			FrmMessagePopupText = ""
			' YES/NO BUTTONS APPEAR WHENEVER EITHER FLAG IS NONZERO. ANY CALLER POSTING A PLAIN
			' MESSAGE MUST ZERO REFETCHMENUSFLAG FIRST OR IT WILL GET YES/NO.
			If ChooseOFFLINEmode > 0 Or RefetchMenusFlag > 0 Then
				cmdPopupMessageOK.Visible = False
				cmdPopupMessageYes.Visible = True
				cmdPopupMessageNo.Visible = True
			Else
				cmdPopupMessageOK.Visible = True
				cmdPopupMessageYes.Visible = False
				cmdPopupMessageNo.Visible = False
			End If

			'PUT THE POPUP PANEL IN THE MIDDLE
			PanelPopupMessage.Location = New System.Drawing.Point((Me.Size.Width - PanelPopupMessage.Size.Width) \ 2, (Me.Size.Height - PanelPopupMessage.Size.Height) \ 2)
			PanelPopupMessage.Show()

			'HIDE PANELNOCOMMS OR IT GETS IN THE WAY (BUT EZCALCOMMSMSTATE WILL PROBABLY STILL BE MESSED)
			PanelNoComms.Hide()

			'THIS TAKES PRECEDENCE OVER EZCAL POPUP: WE CAN DO EVERYTHING ELSE ONCE WE ARE OK
		End If

		HeartbeatCounter1ms = HeartbeatCounter1ms + 1

		'SERVICE 100 TIMES PER SECOND, BUT ONLY DEAL WITH DISPLAY UPDATES 10 TIMES PER SECOND
		HeartbeatMainCount = HeartbeatMainCount + 1
		' EVERYTHING BELOW RUNS ONCE PER HEARTBEATMULTI TICKS. EVERYTHING ABOVE RUNS ON EVERY
		' TICK.
		If HeartbeatMainCount < HEARTBEATMULTI Then Exit Sub
		HeartbeatMainCount = 0

		'IF THERE IS NO MACHINE CODE, NEITHER CAN WE DO ANYTHING USEFUL
		'THEREFORE DISPLAY VARIOUS FAULT CONDITIONS
		If MachineCode = "" Then
			If PGFLASHstate > 0 Then
				lblMachineCode.Text = "PGFLASH..."
			ElseIf MachineStuckInBoot Then
				If SecondToggle Then
					lblMachineCode.Text = "*****"
				Else
					lblMachineCode.Text = "BOOT!"
				End If
			Else
				lblMachineCode.Text = "?"
			End If
		Else
			lblMachineCode.Text = MachineCode
			If OFFLINEmode = 0 Then
				If Not Panel1.Visible Then Panel1.Visible = True
			End If
		End If

		'SHOW THE CURRENT SPEED
		If CommsBaudRate > 0 Then

			' VALUES UNDER 100 ARE ABBREVIATED RATES, E.G. 96 BECOMES 9600. ANY OTHER VALUE UNDER
			' 100 IS SHOWN AS IT STANDS.
			If CommsBaudRate < 100 Then
				'BUG FIX OUT OF THE BAUDRATE CHANGE SPOCK
				If CommsBaudRate = 96 Then
					CommsBaudRate = 9600
				End If
				If CommsBaudRate = 62 Then
					CommsBaudRate = 62500
				End If
				If CommsBaudRate = 57 Then
					CommsBaudRate = 57600
				End If
				If CommsBaudRate = 38 Then
					CommsBaudRate = 38400
				End If
				If CommsBaudRate = 19 Then
					CommsBaudRate = 19200
				End If
			End If

			lblSpeed.Text = "SPEED:" & CommsSpeed & "(" & CommsBaudRate.ToString & ")"
			If CommsBaudRate = 9600 Then
				lblSpeed.BackColor = Color.LightSalmon
			Else
				lblSpeed.BackColor = Color.LightGreen
			End If
		Else
			lblSpeed.Text = "SPEED:" & CommsSpeed
		End If

		If CommsBaudRateHasChanged Then
			CommsBaudRateHasChanged = False
		End If

		' THE CHANGE FLAG STAYS SET DURING A FETCH, QUICKLOG OR SUSPEND, SO THE HELP LINE IS
		' REDRAWN ONCE THE NORMAL BRANCH RUNS.
		If MenuFetchState > 0 Then
			'WE ARE FETCHING A NEW MENU
			If MenuFetchName <> "" Then
				lblHelp.Text = "FETCHING MENU#" & MenuNumber.ToString & " (" & MenuFetchName & ")"
			Else
				lblHelp.Text = "FETCHING MENU#" & MenuNumber.ToString
			End If
			'WE WILL NEED TO POPULATE THE HELP ONCE THE MENU IS FULLY FETCHED
			MachineHelpChanged = True

		ElseIf QuickLogFetchState <> 0 Then

			'QUICKLOG DISPLAY
			lblHelp.Text = "QUICKLOG RUNNING (COUNT=" & QuickLogFetchCount.ToString & ")"

			'WE WILL NEED TO POPULATE THE HELP ONCE THE MENU IS FULLY FETCHED
			MachineHelpChanged = True

		ElseIf SilenceSuspended Then

			'WE WILL NEED TO POPULATE THE HELP ONCE THE MENU IS FULLY FETCHED
			MachineHelpChanged = True

		Else

			'NORMAL HARD-WORKING DISPLAY, WHEN WE ARE NOT MESSING WITH MENU FETCHES
			If MachineHelpChanged Then

				' AN EMPTY MESSAGE LEAVES MACHINEHELPCHANGED SET, SO THE NEXT PASS TRIES AGAIN.
				If MachineHelpMessage <> "" Then

					'PREFIX WITH MACHINE CODE
					If MachineFlashCode > 0 Then
						If MachineFlashCode > 255 Then MachineFlashCode = 255
						' CLAMPED TO 255 SO IT SPLITS INTO TWO DIGITS. 58 GIVES 58 \ 16 = 3 AND 58
						' MOD 16 = 10.
						TitleBarStr = "(" & HexDigit(MachineFlashCode \ 16) & "/" & HexDigit(MachineFlashCode Mod 16) & ") "
					Else
						TitleBarStr = ""
					End If

					lblHelp.Text = TitleBarStr & MachineHelpMessage

					MachineHelpChanged = False
				End If
			End If
		End If

		'REFETCHMENU JUST COMPLETED
		If Volatile.Read(LOADhasfinished) Then
			Volatile.Write(LOADhasfinished, False)
			SilenceSuspended = False
		End If


		'TOP AND BOTTOM LINE TOGGLE
		If SecondToggle Then

			SecondToggle = False
			lblTopLine.Text = TopLineText1
			lblBottomLine.Text = BotLineText1

		Else
			SecondToggle = True
			lblTopLine.Text = TopLineText2
			lblBottomLine.Text = BotLineText2

		End If

		'DEBUG: CONTINUALLY ADJUST THOSE UPDATETOPLINE REPEAT FLAGS
		If RepeatUpdateTopLine > 0 Then
			' EACH DISPLAY PASS SUBTRACTS ONE TICK'S MILLISECONDS. AT 10 MS PER TICK, A COUNT OF
			' 500 RUNS OUT AFTER 50 PASSES. IT STOPS AT ZERO AND NEVER GOES NEGATIVE.
			RepeatUpdateTopLine = RepeatUpdateTopLine - TimeCalibrationValue
			If RepeatUpdateTopLine <= 0 Then
				'DEBUG: THEN DO SOMETHING WITH THE REPEAT TIMES
				UpdateTopLine = True
				RepeatUpdateTopLine = 0
			End If
		End If
		If RepeatUpdateBotLine > 0 Then
			RepeatUpdateBotLine = RepeatUpdateBotLine - TimeCalibrationValue
			If RepeatUpdateBotLine <= 0 Then
				'DEBUG: THEN DO SOMETHING WITH THE REPEAT TIMES
				UpdateBotLine = True
				RepeatUpdateBotLine = 0
			End If
		End If

		'FORCE ACCESS LEVEL CHANGE EXAGGERATION
		If AccessLevelChanged Then
			AccessLevelChanged = False
			' LEVELS 0 TO 3 ARE SHOWN AS NUMBERS. ANYTHING ABOVE 3 SHOWS AS "?".
			If AccessLevel > 3 Then
				cmdAccessLevel.Text = "LEVEL ?"
			Else
				cmdAccessLevel.Text = "LEVEL " & AccessLevel.ToString
			End If
		End If
		If AccessLevelChangeFailed Then
			AccessLevelChangeFailed = False
			'SUCK UP THE VISIBLE DEBUG TOP LINE, JUST INCASE IT WAS SHOWING IT
			MelneVioDebugAccessLevel = 0
			FrmMessagePopupText = "COULD NOT CHANGE ACCESS LEVEL"
			RefetchMenusFlag = 0
		End If

		'IF THERE IS A BIG PROBLEM THEN REPORT THE ERROR ON SCREEN
		If EZCOMMSstate < 0 Then
			' A STATIC LOCAL SET ONLY HERE, SO THE FAILURE IS LOGGED ONCE PER FORM INSTANCE.
			If Not BigProblemHasBeenReported Then
				MyMarshalToForm("AddItemToListBox", "BIG PROBLEM ERRORCODE=" & EZCOMMSstate.ToString)
				BigProblemHasBeenReported = True
				FrmDebug.lblFetchStatus.Text = "COMMS FAILURE!"
			End If
		End If

		If QuickLogUpdateOccurred Then
			QuickLogUpdateOccurred = False
			'MAKE SURE BOTH VIEWS ARE UPDATED
			MyMarshalToForm("UpdateAllViews", "")
		End If

		If DisplaySupportFail And Not DisplaySupportFailReported Then
			DisplaySupportFailReported = True
			FrmMessagePopupText = "THIS CONTROLLER DOES NOT SUPPORT THE DC"
			RefetchMenusFlag = 0
		End If

		'REPORT ANY WRITE FAILURES
		If LoadHasFailed Then
			If NeedToChangeCausedBy <> "" Then
				' MSGBOX BLOCKS THIS HANDLER. SILENCE IS SUSPENDED WHILE IT IS OPEN SO THE
				' COUNTDOWN DOES NOT RUN.
				SilenceSuspended = True '(FAILS TO STOP COMMS LED PULSING)
				MsgBox("WRITE FAILURE: " & NeedToChangeCausedBy, MsgBoxStyle.Exclamation)
				SilenceSuspended = False
				LoadHasFailed = False
				NeedToChangeCausedBy = ""
			End If
		End If

		'UPDATE THE DEBUG WINDOW IF IT HAPPENS TO BE OPEN
		If DebugKeyWasPressed <> "" Then
			MyMarshalToForm("AddItemToListBox", DebugKeyWasPressed)
			DebugKeyWasPressed = ""
		End If

		'NOW UPDATE THE "CHANGE MACHINE VALUE"
		If AdjustmentState = "SHOWMACHINE" And MachineMsgFetchDone Then
			FillMachineList()
			MachineMsgFetchDone = False
		End If
	End Sub

	''' <summary>
	''' LISTS EVERY VALUE FROM MIN TO MAX WITH ITS MESSAGE AT MACHINEMSGPREFIX + VALUE, AND SELECTS
	''' THE CURRENT ONE. IF MIN IS ABOVE MAX THE LIST STAYS EMPTY.
	''' </summary>
	Private Sub FillMachineList()

		Dim Index As Integer
		Dim LISTindex As Integer
		Dim DisplayValue As String

		MachineLblHeading.Text = "CHANGE " & AdjustmentItemName

		MachinelstMachine.Items.Clear()

		'FOR EVERY MACHINE IN THE RANGE
		For Index = AdjustmentValueMin To AdjustmentValueMax
			DisplayValue = GetAMessage(MachineMsgPrefix + Index)
			MachinelstMachine.Items.Add(Index.ToString & ":" & DisplayValue)
		Next Index

		'SELECT THE CURRENT VALUE
		For Index = 0 To MachinelstMachine.Items.Count - 1
			' VAL READS THE LEADING NUMBER AND STOPS AT THE COLON, SO "12:LOW" GIVES 12.
			LISTindex = Val(MachinelstMachine.Items.Item(Index))
			If LISTindex = AdjustmentValueCurrent Then
				MachinelstMachine.SelectedItem = MachinelstMachine.Items.Item(Index)
			End If
		Next Index

		'PRETEND WE HAVE JUST PRESSED THE KEY
		If FirstPress > 0 Then
			For Index = 0 To MachinelstMachine.Items.Count - 1
				' THE KEY THAT OPENED THE CHANGE PICKS THE FIRST ENTRY STARTING WITH THAT
				' CHARACTER. IT IS THEN CLEARED SO A LATER REFILL IGNORES IT.
				If MachinelstMachine.Items.Item(Index).ToString.StartsWith(Chr(FirstPress)) Then
					MachinelstMachine.SelectedItem = MachinelstMachine.Items.Item(Index)
					Exit For
				End If
			Next Index
			FirstPress = 0
		End If

	End Sub

	''' <summary>
	''' THE EXCEPTION IS SHOWN AND THEN RETHROWN, SO IT STILL PROPAGATES.
	''' </summary>
	Protected Overrides Sub WndProc(ByRef m As Message)
		Try
			MyBase.WndProc(m)
		Catch e As Exception
			DisplayException(Name, e)
			Throw
		End Try
	End Sub

	Public Shared Sub DisplayException(ByVal moduleName As String, ByVal e As Exception)
		'SYSTEM
		Dim errorMessage As String = "Exception: " & e.Message & ControlChars.CrLf & "Module: " & moduleName & ControlChars.CrLf & "Method: " & e.TargetSite.Name
		Dim caption As String = "Unexpected Exception"

		MessageBox.Show(errorMessage, caption, MessageBoxButtons.OK)
		System.Diagnostics.Debug.Write(errorMessage)
	End Sub

	Private Sub cmdProgramDebug_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdProgramDebug.Click
		FrmDebug.Show()
		FrmDebug.Activate()
		FrmDebugIsVisible = True
		'THIS IS THE "TIME TO CHECK" TO SEE WHICH BUTTONS ARE PRESSED
		CommandsDebugFlag = True
	End Sub

	''' <summary>
	''' BUTTON BITS: ENTER 1, RIGHT 2, DOWN 4, UP 8, LEFT 16. THEY ARE OR-ED, SO PRESSES BUILD UP
	''' UNTIL THE FETCH ROUTINES CLEAR THEM.
	''' </summary>
	Private Sub cmdEZcalENTER_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEZcalENTER.Click
		'PASS OFF THE ENTER BUTTON TO THE EZCAL FETCH ROUTINES
		ButtonsPressed = ButtonsPressed Or ButtonsPressedENTER
	End Sub

	Private Sub cmdEZcalESC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEZcalESC.Click
		'PASS OFF THE ESC BUTTON TO THE EZCAL FETCH ROUTINES
		ButtonsPressed = ButtonsPressed Or ButtonsPressedESC
	End Sub

	Private Sub cmdEZcalUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEZcalUp.Click
		'PASS OFF THE UP BUTTON TO THE EZCAL FETCH ROUTINES
		ButtonsPressed = ButtonsPressed Or ButtonsPressedUp
	End Sub

	Private Sub cmdEZcalDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEZcalDown.Click
		'PASS OFF THE DOWN BUTTON TO THE EZCAL FETCH ROUTINES
		ButtonsPressed = ButtonsPressed Or ButtonsPressedDown
	End Sub

	Private Sub cmdEZcalLeft_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEZcalLeft.Click
		'PASS OFF THE LEFT BUTTON TO THE EZCAL FETCH ROUTINES
		ButtonsPressed = ButtonsPressed Or ButtonsPressedLeft
	End Sub

	Private Sub cmdEZcalRight_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEZcalRight.Click
		'PASS OFF THE RIGHT BUTTON TO THE EZCAL FETCH ROUTINES
		ButtonsPressed = ButtonsPressed Or ButtonsPressedRight
	End Sub

	Private Sub TreeView_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TreeViewMainSetups.KeyPress, TreeViewMainDiags.KeyPress, TreeViewMainAdj.KeyPress, TreeViewMainDebug.KeyPress, TreeViewMainCals.KeyPress, UserTreeView1.KeyPress, UserTreeView2.KeyPress

		'WRITE THE MENU NUMBER INTO A MENU ITEM WITH CONTROL
		Dim TreeX As TreeView

		TreeX = CType(sender, TreeView)

		Changewithcontrol = False
		' ONLY ALT ALONE OR CONTROL ALONE COUNTS. BOTH TOGETHER DO NOT.
		If (Control.ModifierKeys = Keys.Alt Or Control.ModifierKeys = Keys.Control) Then Changewithcontrol = True

		If TreeX.SelectedNode Is Nothing Then Exit Sub

		'CHEAT: MAP "+" AND "-" KEYPRESS INTO MOUSE EXPAND (FOR IF WE DONT HAVE A MOUSE!)
		'UPDATE EXPANDEDTREESHASCHANGED TO TELL IT TO "REMEMBER ME" OUTSIDE OF A TIMER INTERRUPT
		If e.KeyChar = "+" Then
			TreeX.SelectedNode.Expand()
			ExpandedTreesHasChanged = True
			e.Handled = True
		End If
		If e.KeyChar = "-" Then
			TreeX.SelectedNode.Collapse()
			ExpandedTreesHasChanged = True
			e.Handled = True
		End If

		'CHECK FOR NUMBERS OR CONTROL-NUMBERS (OTHERWISE PING)
		If (e.KeyChar >= "0" And e.KeyChar <= "9") Or e.KeyChar = "." Then

			'CHECK FOR WE HAVE A SELECTED MACHINE (OTHERWISE PASS THROUGH)
			Dim SelectedMenuIndex As Integer
			Try
				' A NON-NUMERIC TAG SUCH AS A HEADING FAILS THE CONVERSION. THE INDEX THEN STAYS 0
				' AND THE KEY IS IGNORED.
				SelectedMenuIndex = TreeX.SelectedNode.Tag
			Catch

			End Try
			' VALID MENU INDEXES ARE 1 TO 9998, AND ONLY WHILE A MACHINE CODE IS KNOWN.
			If SelectedMenuIndex > 0 And SelectedMenuIndex < 9999 And MachineCode <> "" Then

				If MenuItems(SelectedMenuIndex).SpecialCode > 0 Then

					'MAKE THIS A HOT LINK
					ChangeIndex = SelectedMenuIndex
					WhoTriggeredTheChange = TreeX
					' FILLMACHINELIST USES THIS KEY TO PRESELECT A MATCHING ENTRY.
					FirstPress = Asc(e.KeyChar)

					MyMarshalToForm("ShowCHANGE", "")

				End If
			End If
			' DIGITS AND "." ARE ALWAYS SWALLOWED, EVEN WHEN NO CHANGE OPENS.
			e.Handled = True
		End If

		' ENTER AND ESC ARE SWALLOWED HERE. ENTER IS ACTED ON IN KEYDOWN.
		If e.KeyChar = ControlChars.Cr Or e.KeyChar = Chr(27) Then
			e.Handled = True
		End If

	End Sub

	Private Sub UserTreeView_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles UserTreeView1.KeyDown, UserTreeView2.KeyDown

		Dim TreeX As TreeView
		Dim ViewName As String

		TreeX = CType(sender, TreeView)
		ViewName = TreeX.Tag

		If TreeX.SelectedNode Is Nothing Then Exit Sub

		' 46 IS THE DELETE KEY. ONLY AN UNMODIFIED DELETE REMOVES THE NODE, AND ONLY USER1 AND
		' USER2 VIEWS ARE SAVED AFTERWARDS.
		If e.KeyValue = Keys.Delete And e.Modifiers = Keys.None Then
			'REMEMBER: Keys.Decimal IS X NOT 46!
			TreeX.SelectedNode.Remove()

			If ViewName = "USER1" Then SaveUserTree("USER1")
			If ViewName = "USER2" Then SaveUserTree("USER2")

			e.Handled = True
		End If

		' ENTER REUSES THE DOUBLE-CLICK PATH.
		If e.KeyCode = Keys.Enter Then
			TreeView_DoubleClick(sender, e)
			e.Handled = True
		End If

	End Sub

	Private Sub TreeView_AfterExpand(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles TreeViewMainDebug.AfterExpand, TreeViewMainDiags.AfterExpand, TreeViewMainAdj.AfterExpand, TreeViewMainCals.AfterExpand, TreeViewMainSetups.AfterExpand
		'I HAVE SPEICIFICALLY TOLD DOTNET "REMEMBER THIS BOX IS EXPANDED"
		'SO THAT WE CAN RESURECT THE SAME EXPANSIONS WHEN WE RECLICK ON THE "OTHER" PAGE
		ExpandedTreesHasChanged = True
	End Sub

	Private Sub TreeView_AfterCollapse(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles TreeViewMainDebug.AfterCollapse, TreeViewMainDiags.AfterCollapse, TreeViewMainAdj.AfterCollapse, TreeViewMainCals.AfterCollapse, TreeViewMainSetups.AfterCollapse
		'I HAVE SPEICIFICALLY TOLD DOTNET "FORGET THIS BOX IS EXPANDED"
		'SO THAT WE CAN RESURECT THE SAME EXPANSIONS WHEN WE RECLICK ON THE "OTHER" PAGE
		ExpandedTreesHasChanged = True
	End Sub

	Private Sub TreeView_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TreeViewMainDebug.DoubleClick, TreeViewMainDiags.DoubleClick, TreeViewMainAdj.DoubleClick, TreeViewMainCals.DoubleClick, TreeViewMainSetups.DoubleClick, UserTreeView1.DoubleClick, UserTreeView2.DoubleClick
		Dim MenuItemIndex As Integer
		Dim TreeX As TreeView
		Dim TreeNodeX As TreeNode

		TreeX = CType(sender, TreeView)

		Changewithcontrol = False

		If (Control.ModifierKeys = Keys.Alt Or Control.ModifierKeys = Keys.Control) Then Changewithcontrol = True

		If TreeX.SelectedNode Is Nothing Then Exit Sub

		'MAGIC: IF WE HIT THE HEADING, THEN EXPAND ALL
		'BUT ON "BIG-FIRST CREATION" EXPANDS ALL ANYWAY (AND STORES THAT IN THE LIST OF STATES TO RETAIN)
		If TreeX.SelectedNode.Tag Is "HEADINGEXPANDED" Then
			For Each TreeNodeX In TreeX.Nodes
				TreeNodeX.Collapse()
				ExpandedTreesHasChanged = True
			Next TreeNodeX
			TreeX.SelectedNode.Tag = "HEADING"
		Else
			If TreeX.SelectedNode.Tag Is "HEADING" Then
				For Each TreeNodeX In TreeX.Nodes
					TreeNodeX.ExpandAll()
					ExpandedTreesHasChanged = True
				Next TreeNodeX
				TreeX.SelectedNode.Tag = "HEADINGEXPANDED"
			Else

				'WE WILL BE BUSY DOING SOMETHING ELSE IF WE ARE BUSY
				'PROBABLY PUTTING UP A QUICKVIEW, OR RUNNING PGFLASH
				If BackgroundWorkerPopup.IsBusy Then
					'PREVENT THE CHANGE GOING AHEAD UNCONTROLLED
					BackgroundWorkerPopup.CancelAsync()
					BackgroundWorkerPopup.Dispose()
					FrmMessagePopupText = "CHANGE VALUE NOT AVAILABLE (BUSY?!)" & vbCrLf & "CHECK FOR BACKGROUND WINDOWS!"
					RefetchMenusFlag = 0
				Else

					If Not TreeX.SelectedNode.Tag Is Nothing Then

						MenuItemIndex = TreeX.SelectedNode.Tag
						' THE SAME INDEX RULE AS KEYPRESS: 1 TO 9998 WITH A MACHINE CODE KNOWN.
						If MenuItemIndex > 0 And MenuItemIndex < 9999 And MachineCode <> "" Then
							If MenuItems(MenuItemIndex).SpecialCode > 0 Then
								'MAKE THIS A HOT LINK
								ChangeIndex = MenuItemIndex
								WhoTriggeredTheChange = TreeX
								MyMarshalToForm("ShowCHANGE", "")
								Exit Sub

							ElseIf MenuItems(MenuItemIndex).AddrStart >= 0 And MenuItems(MenuItemIndex).AddrLen > 0 Then
								FrmMessagePopupText = MenuItems(MenuItemIndex).ItemName & " (ADDR=" & MenuItems(MenuItemIndex).AddrStart.ToString & "/" & MenuItems(MenuItemIndex).AddrLen.ToString & ") CANNOT BE CHANGED"
								RefetchMenusFlag = 0
							End If
						End If
					End If

					' AN EXPANDED NODE IS OPENED ALL THE WAY DOWN. A COLLAPSED ONE STAYS
					' COLLAPSED.
					If TreeX.SelectedNode.IsExpanded Then
						TreeX.SelectedNode.ExpandAll()
						ExpandedTreesHasChanged = True
					Else
						TreeX.SelectedNode.Collapse()
						ExpandedTreesHasChanged = True
					End If
				End If
			End If
		End If

	End Sub

	Private Sub TreeView_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles TreeViewMainCals.KeyDown, TreeViewMainDebug.KeyDown, TreeViewMainDiags.KeyDown, TreeViewMainAdj.KeyDown, TreeViewMainSetups.KeyDown
		If e.KeyCode = Keys.Enter Then
			TreeView_DoubleClick(sender, e)
			e.Handled = True
		End If
	End Sub

	''' <summary>
	''' RECORDS THE SOURCE TREE'S TAG ON MOUSE DOWN, BEFORE ANY DRAG STARTS, SO THE DROP KNOWS WHERE
	''' THE NODE CAME FROM.
	''' </summary>
	Private Sub TreeView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TreeViewMainDebug.MouseDown, TreeViewMainDiags.MouseDown, TreeViewMainCals.MouseDown, TreeViewMainAdj.MouseDown, TreeViewMainSetups.MouseDown, UserTreeView1.MouseDown, UserTreeView2.MouseDown

		' This method runs when the mouse button is pressed
		' inside the TreeView control.
		' This code does not run if the mouse is clicked on the
		' nonclient area of the form.
		Dim TreeX As TreeView
		TreeX = CType(sender, TreeView)

		' Get the name of the treeview dropped and stick it in global
		DragDropSourceName = TreeX.Tag

	End Sub

	''' <summary>
	''' THE NODE ITSELF IS THE DRAG DATA, OFFERED AS A MOVE.
	''' </summary>
	Private Sub TreeView_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles TreeViewMainCals.ItemDrag, TreeViewMainDebug.ItemDrag, TreeViewMainDiags.ItemDrag, TreeViewMainAdj.ItemDrag, TreeViewMainSetups.ItemDrag, UserTreeView1.ItemDrag, UserTreeView2.ItemDrag
		' Start a drag of the dragged item
		Me.DoDragDrop(e.Item, System.Windows.Forms.DragDropEffects.Move)
	End Sub

	''' <summary>
	''' ONLY TREENODE DATA IS ACCEPTED. ANYTHING ELSE IS REFUSED.
	''' </summary>
	Private Sub UserTreeView_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles UserTreeView1.DragEnter, UserTreeView2.DragEnter
		Dim TreeX As TreeView
		Dim ViewName As String

		TreeX = CType(sender, TreeView)
		ViewName = TreeX.Tag

		'WE ARE ONLY INTERESTED IN "USER1" and "USER2"
		If (e.Data.GetDataPresent("System.Windows.Forms.TreeNode", True)) Then
			e.Effect = DragDropEffects.Move
		Else
			e.Effect = DragDropEffects.None
		End If
	End Sub

End Class
