' Runs the communications loop on a BackgroundWorker thread, which drives a numbered connection
' state machine and passes any UI work to the form through MyMarshalToForm action names. Each pass
' first talks to the device if no transfer is running, then advances EZCOMMSstate, then services
' the save, curve, help-log, model-dump and clone jobs. The loop coordinates with other code only
' through shared module fields: a requester sets a pending state, a flag or a message string, and
' the loop clears it once acted on. The loop ends on cancellation or when ShutdownTheProgram is
' set.
Imports System.Threading

Partial Friend Class FrmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Two-string shape (action name plus text), the same form every MyMarshalToForm call in the
    ''' loop uses.
    ''' </summary>
    Private Delegate Sub MarshalToForm(ByVal action As String, ByVal textToAdd As String)

    ''' <summary>
    ''' Never returns until cancelled or shut down; each pass handles at most one state step and one
    ''' list-box message, so jobs progress one step per pass.
    ''' </summary>
    Private Sub BackgroundWorkerCOMMS_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorkerCOMMS.DoWork
        Dim finishMessage As String
        ' A device already detected at start moves an idle machine into state 1 without waiting
        ' for another trigger.
        If EZCOMMSstate = 0 And DeviceDetected Then
            NewEZCOMMSstate = 1
        End If
        Do While Not BackgroundWorkerCOMMS.CancellationPending
            If Not transferInProgress Then ReadAndWriteToDevice()
            ' In offline mode a pending state is adopted here at once and cleared, so offline runs
            ' step through the table without device replies.
            If NewEZCOMMSstate > 0 And OFFLINEmode > 0 Then
                EZCOMMSstate = NewEZCOMMSstate
                NewEZCOMMSstate = 0
            End If
            ' While a pending state is still unapplied the switch is skipped, so this pass cannot
            ' overwrite that request.
            If NewEZCOMMSstate > 0 Then
            Else
                Select Case EZCOMMSstate
                    Case 0
                    Case 3 ' MessageBox CommsFAILURE, search failed
                        EZCOMMSmessagetodisplay = "COULD NOT CONNECT TO CONTROLLER!"
                        NewEZCOMMSstate = 4
                    Case 10
                        ' Only popup answers 0 or 2 let the menu check proceed; any other value
                        ' leaves state 10 waiting, though offline choice is still reset below.
                        If FrmMessagePopupOK = 0 Or FrmMessagePopupOK = 2 Then
                            FrmMessagePopupOK = 0
                            SilenceSuspended = False
                            ' For MachineCode AB12 this gives StartupPath\MENUFILES\AB12.EZPGT; an
                            ' existing, good file skips the full menu fetch.
                            PGTfullfilename = Application.StartupPath & "\MENUFILES\" & MachineCode & ".EZPGT"
                            If System.IO.File.Exists(PGTfullfilename) And Not PGTfileisbad Then
                                NewEZCOMMSstate = 11
                            Else ' do full menu fetch
                                FrmMessagePopupText = "FETCHING MENUS FROM CONTROLLER " & MachineCode
                                RefetchMenusFlag = 0
                                FrmMessagePopupDueToRefetch = True
                                NewEZCOMMSstate = 20
                            End If
                        End If
                        ChooseOFFLINEmode = 0
                    Case 11
                        MyMarshalToForm("PreParseTheFile", "")
                        NewEZCOMMSstate = 12
                        If OFFLINEmode > 0 Then NewEZCOMMSstate = 15
                        ' A negative controller checksum skips the comparison; otherwise a
                        ' mismatch overrides both 12 and 15 with 14.
                        If ControllerMenuChecksum >= 0 Then
                            If ControllerMenuChecksum <> FileMenuChecksum Then
                                NewEZCOMMSstate = 14
                            End If
                        End If
                    Case 12, 13
                    Case 14
                        ' Flag 0 becomes 1 so the question is posted once; a later value above 1
                        ' is handled by the refetch check after the switch.
                        If RefetchMenusFlag = 0 Then
                            FrmMessagePopupText = "MENUS HAVE CHANGED - REFETCH?"
                            RefetchMenusFlag = 1 ' ask for refetch
                        End If
                    Case 15
                        ' The popup worker is stopped before parsing so it does not run alongside
                        ' the parse.
                        If BackgroundWorkerPopup.IsBusy Then
                            BackgroundWorkerPopup.CancelAsync()
                            BackgroundWorkerPopup.Dispose()
                        End If
                        MyMarshalToForm("ParseTheFile", "")
                    Case 16
                    Case 20, 21
                    Case 22
                        NewEZCOMMSstate = 10
                    Case 50, 51, 52, 53, 54
                    Case 202
                        ' Offline mode steps 202 to 203 by itself.
                        If OFFLINEmode > 0 Then
                            NewEZCOMMSstate = EZCOMMSstate + 1
                        End If
                    Case 203
                        MyMarshalToForm("FetchQuickViewFiles", "")
                        NewEZCOMMSstate = 204
                    Case 204
                        MyMarshalToForm("ExpandAllTrees", "")
                        NewEZCOMMSstate = 205
                        ' Offline mode skips straight to the view update at 212.
                        If OFFLINEmode > 0 Then NewEZCOMMSstate = 212

                    Case 212
                        UpdateAllViewsState = 1
                        NewEZCOMMSstate = 213
                        ' At most one quick-view change message is shown per visit; the second one
                        ' waits for a later visit to 212.
                        If QuickView1ChangeMessage <> "" Then
                            MyMarshalToForm("AddItemToListBox", QuickView1ChangeMessage)
                            QuickView1ChangeMessage = ""
                        ElseIf QuickView2ChangeMessage <> "" Then
                            MyMarshalToForm("AddItemToListBox", QuickView2ChangeMessage)
                            QuickView2ChangeMessage = ""
                        End If

                    Case 213
                        ' UpdateAllViews is requested on every pass until UpdateAllViewsState,
                        ' seeded with 1 in state 212, reaches 8; offline mode then returns to 212,
                        ' repeating the cycle.
                        If UpdateAllViewsState < 8 Then
                            MyMarshalToForm("UpdateAllViews", "")
                        Else
                            NewEZCOMMSstate = 214
                            If OFFLINEmode > 0 Then NewEZCOMMSstate = 212
                        End If
                End Select
            End If

            ' A popup answer above 1 during a quick-log fetch closes the log file and resets both
            ' values.
            If QuickLogFetchState > 0 And FrmMessagePopupOK > 1 Then
                QUICKLOGfilewrite.Close()
                QuickLogFetchState = 0
                FrmMessagePopupOK = 0
            End If
            ' Any flag above 1 forces state 20 directly, setting both current and pending state,
            ' unless offline or no machine code is known; the flag is cleared either way.
            If RefetchMenusFlag > 1 Then
                If OFFLINEmode > 0 Or MachineCode = "" Then
                    ' cannot do refetch
                Else
                    NewEZCOMMSstate = 20 ' refetch menus
                    EZCOMMSstate = 20
                    FrmMessagePopupText = "REFETCHING MENUS FROM CONTROLLER " & MachineCode
                    RefetchMenusFlag = 0
                    FrmMessagePopupDueToRefetch = True
                    FetchMissingMessage = 0 ' start from beginning
                End If
                RefetchMenusFlag = 0
            End If
            ' Stuck-in-boot is reported only once, guarded by the reported flag.
            If MachineStuckInBoot And BootExitDelay = 0 Then
                If MachineStuckInBootReported = False Then
                    MachineStuckInBootReported = True
                    MyMarshalToForm("STUCKINBOOT", "")
                End If
            End If
            If EZCOMMSfailmessagetodisplay <> "" Then
                MyMarshalToForm("CommsFailure", EZCOMMSfailmessagetodisplay)
                EZCOMMSfailmessagetodisplay = ""
            End If
            ' Only one of these three messages is sent per pass, in this priority order; the
            ' others stay set for later passes.
            If EZCOMMSmessagetodisplay <> "" Then
                MyMarshalToForm("AddItemToListBox", EZCOMMSmessagetodisplay)
                EZCOMMSmessagetodisplay = "" ' got it, clear back to call again
            ElseIf NewBotLine <> "" Then
                MyMarshalToForm("AddItemToListBox", "BOTLINE=" & NewBotLine)
                NewBotLine = "" ' got them, clear back to call again
            ElseIf NewTopLine <> "" Then
                MyMarshalToForm("AddItemToListBox", "TOPLINE=" & NewTopLine)
                NewTopLine = "" ' got them, clear back to call again
            End If
            If NeedToClearAllTrees Then
                NeedToClearAllTrees = False
                MyMarshalToForm("ClearAllTrees", "")
            End If
            If FailedToFindAccessLevel Then
                FailedToFindAccessLevel = False
                MyMarshalToForm("AccessLevelFindFailure", "")
            End If

            If PGFLASHdisplaymessage <> "" Then
                MyMarshalToForm("AddItemToPGFLASH", PGFLASHdisplaymessage)
                PGFLASHdisplaymessage = "" ' send it, signal is ready for more
            End If

            Dim resp As String
            If SAVEpending Then
                If OFFLINEmode > 0 Then
                    MyMarshalToForm("FinishTheSAVE", "")
                    SAVEpending = False
                    SAVEwithcontrol = False
                ElseIf SAVEwithcontrol Or Not Volatile.Read(FetchAllChangeable) And Volatile.Read(FetchAllChangeableDone) And LOGGEDHELPstate = 5 Then
                    ' The menu number advances only when the value came back valid, so a failed
                    ' menu is retried next pass; the save finishes once the number reaches
                    ' HighestMenuNumber.
                    If PreSaveEveryMenuNumber < HighestMenuNumber Then
                        MenuMessageIsInvalid2 = False
                        resp = UpdateThisMenuValue(PreSaveEveryMenuNumber, 101)
                        If Not MenuMessageIsInvalid2 Then
                            PreSaveEveryMenuNumber += 1
                        Else
                            MyMarshalToForm("AddItemToListBox", "SAVE PREFETCH DUE TO " & resp)
                        End If
                    Else
                        MyMarshalToForm("FinishTheSAVE", "")
                        Volatile.Write(FetchAllChangeableDone, False)
                        SAVEpending = False
                        SAVEwithcontrol = False
                    End If
                End If
            End If
            If GETCURVEpending Then
                If OFFLINEmode > 0 Then
                    GETCURVEpending = False
                Else
                    ' Both checks run in the same pass, so a height above 100 and a failure can
                    ' each post their action.
                    If GETCURVEheight > 100 Then
                        MyMarshalToForm("FinishTheGETCURVE", "")
                        GETCURVEpending = False
                        MachineHelpChanged = True
                    End If
                    If GETCURVEfailure > 0 Then
                        MyMarshalToForm("FailTheGETCURVE", "")
                        GETCURVEpending = False
                    End If
                End If
            End If
            If GetCurveSaveFlag Then
                GetCurveSaveFlag = False
                MyMarshalToForm("SaveTheGETCURVE", "")
            End If

            Dim helpNumber As Integer
            If LOGGEDHELPstate > 0 Then
                Select Case LOGGEDHELPstate
                    ' Help log runs 1 to 5: start fetch, wait for it, request each logged message,
                    ' report, then rest at 5, the value the save condition requires.
                    Case 1
                        HelpLogFetched = False
                        NeedToFetchHelpLog = True ' starts the fetch process
                        LOGGEDHELPstate += 1
                        LOGGEDHELPsubstate = 0
                    Case 2
                        If HelpLogFetched Then
                            LOGGEDHELPstate += 1
                            LOGGEDHELPsubstate = 0
                            MyMarshalToForm("AddItemToListBox", "HELPLOG FETCH ...")
                        End If
                    Case 3
                        ' Walks entries 0 to HELPLOGactualsize-1. Zero entries are skipped. For
                        ' helpNumber 5, message &H8105 is requested.
                        If LOGGEDHELPsubstate >= HELPLOGactualsize Then
                            LOGGEDHELPstate = 4
                        Else
                            helpNumber = AddrValue(HELPLOGstartaddr + LOGGEDHELPsubstate)
                            If helpNumber > 0 Then
                                resp = GetAMessage(&H8100 + helpNumber)
                                ' A reply starting MSG# leaves the index unchanged, so the same
                                ' entry is requested again next pass.
                                If resp.StartsWith("MSG#") Then
                                Else
                                    LOGGEDHELPsubstate += 1
                                End If
                            Else
                                LOGGEDHELPsubstate += 1
                            End If
                        End If
                    Case 4
                        MyMarshalToForm("AddItemToListBox", "... COMPLETED")
                        ' The help log window is not shown while a save is pending.
                        If Not SAVEpending Then MyMarshalToForm("ShowHELPLOG", "")
                        LOGGEDHELPstate = 5
                End Select
            End If

            ' Moving to 1001 makes the finish popup text set once per dump.
            If Volatile.Read(ModelDumpState) = 1000 Then
                finishMessage = "MODELDUMP FINISHED, COUNT=" & ModelDumpFetchCount.ToString
                If ModelDumpSeesUnknown Then finishMessage &= vbCrLf & "WARNING: NOT ALL VALUES PROPERLY FETCHED!"
                FrmMessagePopupText = finishMessage
                RefetchMenusFlag = 0
                Volatile.Write(ModelDumpState, 1001)
            End If


            ' State 100 means success once all clone data is fetched; any state above 100 is
            ' treated as a failure code; CloneReportState keeps the report to one.
            If CloneFetchState > 99 And Not Volatile.Read(CloneReportState) Then
                If CloneFetchState = 100 Then
                    If CloneDataMaxAllFetched Then
                        MyMarshalToForm("AddItemToListBox", "CLONEFETCH COMPLETED")
                        Volatile.Write(CloneReportState, True)
                    End If
                Else
                    MyMarshalToForm("AddItemToListBox", "CLONEFETCH FAILED (CODE=" & CloneFetchState.ToString & ")")
                    Volatile.Write(CloneReportState, True)
                End If
            End If


            ' Shutdown leaves at once with Cancel set, skipping the loop's normal exit.
            If ShutdownTheProgram Then
                e.Cancel = True
                Exit Sub
            End If

        Loop ' do again

        ' Reached only when cancellation is pending.
        e.Cancel = True

    End Sub

    Private Sub BackgroundWorkerCOMMS_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorkerCOMMS.RunWorkerCompleted

    End Sub
End Class
