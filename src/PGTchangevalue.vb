''' <summary>
''' Handles a request to change one menu item's value. It checks the item's address, display code
''' and special code, then either writes the change at once or hands the item to an adjustment step
''' through MenuData fields. An immediate write goes into MenuData.AddrValue and AddrUpdated when
''' offline; online, it is left as a request in the EZcalComms NeedToChange fields with
''' NeedToChangeAValue set. Longer edits set MenuData.AdjustmentState to SHOWMINMAX or SHOWMACHINE
''' along with the limits, and a non-empty AdjustmentState blocks further changes until it is
''' cleared. IsMenuChangeOK maps special codes to an outcome and access level, GetValue reads limits
''' from the byte mirror, and InsertDecimals formats a raw number for display.
''' </summary>
Module PGTchangevalue
    ''' <summary>
    ''' Set by every IsMenuChangeOK call: 99 unless the special code names a level, so it holds the
    ''' level from the most recent check.
    ''' </summary>
    Public RequiredAccessLevelMostRecent As Int32
    Public FirstPress As Int32 = 0 'useful hack to get around "this event can fire twice for the same click" delphi problem
    ''' <summary>
    ''' When True, display codes 21 to 30 skip the SHOWMACHINE step and go on to the hex or min/max
    ''' path instead.
    ''' </summary>
    Public Changewithcontrol As Boolean = False

    ''' <summary>
    ''' Works from the menu item at index in MenuData.MenuItems and uses its PreviousValue as the
    ''' starting value. No path waits on comms: online changes are only left as a request in the
    ''' EZcalComms fields.
    ''' </summary>
    Public Sub ChangeThisMenuValue(ByVal index As Int32)
        Dim scaleFactor As Int32
        ' A non-empty AdjustmentState means an earlier change is still being edited, so a second
        ' one is refused rather than overwriting the shared Adjustment fields.
        If MenuData.AdjustmentState <> "" Then
            MsgBox("FINISH CHANGING ONE THING FIRST!", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' An empty name from UpdateThisMenuValue is treated as a failure and ends the change.
        Dim strname As String = PGTmenus.UpdateThisMenuValue(index, 102)
        If strname = "" Then
            MsgBox("EEK! YOU DOUBLE-CLICKED ON A PROBLEM!")
            Exit Sub
        End If

        Dim addr As Int32 = MenuData.MenuItems(index).AddrStart
        Dim addrlen As Int32 = MenuData.MenuItems(index).AddrLen
        Dim addrpre As Int32 = MenuData.MenuItems(index).LookupPrefix * 256
        Dim displaycode As Int32 = MenuData.MenuItems(index).DisplayCode
        Dim specialcode As Int32 = MenuData.MenuItems(index).SpecialCode
        Dim flasharray As Boolean = False
        Dim initialvalue, lowvalue, highvalue As Int64
        Dim decimals, loopindex, bitValue, convert, lengthtoshow As Int32

        Dim flashhex As Boolean = False

        initialvalue = MenuData.MenuItems(index).PreviousValue
        Dim chosenvalue As String

        '"ERASE RENTAL" & "ERASE WORKTIME" NEVER REACH NEXT STATEMENT
        If strname.EndsWith("ERASE RENTAL") Or strname.EndsWith("ERASE WORKTIME") Then
            ' Erasing covers addrlen consecutive bytes, so only 1 to 8 bytes at addresses 0 to
            ' 9999 are accepted.
            If addr < 0 Or addr > 9999 Or addrlen < 1 Or addrlen > 8 Then
                MenuData.FrmMessagePopupText = strname & " (ADDR=" & addr.ToString & "/" & addrlen.ToString & ") CANNOT BE CHANGED"
                Exit Sub
            End If
            ' DefaultButton2 makes No the default answer, so pressing Enter does not erase.
            If MsgBox(strname & "?", MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.Yes Then
                For loopindex = addr To addr + addrlen - 1
                    EZcalComms.NeedToChangeValueAddr = loopindex
                    EZcalComms.NeedToChangeValueLength = 1
                    EZcalComms.NeedToChangeValueValue = 0
                    EZcalComms.NeedToChangeValueHex = False
                    ' Offline, zero goes straight into the local mirror and the byte is marked
                    ' updated. Online, one request of addrlen zero bytes is raised for the comms code.
                    If MenuData.OFFLINEmode <> 0 Then
                        If EZcalComms.NeedToChangeValueLength = 1 Then
                            MenuData.AddrValue(EZcalComms.NeedToChangeValueAddr) = EZcalComms.NeedToChangeValueValue
                            MenuData.AddrUpdated(EZcalComms.NeedToChangeValueAddr) = True
                        End If
                    Else
                        EZcalComms.NeedToChangeValueAddr = addr
                        EZcalComms.NeedToChangeValueLength = addrlen
                        EZcalComms.NeedToChangeValueBigValue = 0
                        EZcalComms.NeedToChangeAValue = True
                    End If
                Next
            End If
            Exit Sub
        End If
        ' Display codes 41 to 48 show one bit of a byte, so they count as one byte wide whatever
        ' addrlen says. Codes 71 and 72 with four bytes are edited as an 8-digit hex number.
        lengthtoshow = addrlen : If displaycode >= 41 And displaycode <= 48 Then lengthtoshow = 1
        If (displaycode = 71 Or displaycode = 72) And addrlen = 4 Then flashhex = True
        ' Only 1- or 2-byte values, or the 4-byte hex case, can be edited, and a negative
        ' PreviousValue also blocks the change. For example, a 4-byte item with display code 10
        ' stops here.
        If initialvalue < 0 Or addr < 0 Or addr > 9999 Or lengthtoshow < 1 Or (lengthtoshow > 2 And Not flashhex) Then
            MenuData.FrmMessagePopupText = strname & " (ADDR=" & addr.ToString & "/" & addrlen.ToString & ") CANNOT BE CHANGED"
            Exit Sub
        End If
        ' Display codes 21 to 30 pick from a range of machine messages rather than entering a
        ' number.
        If displaycode >= 21 And displaycode <= 30 Then flasharray = True
        ' These address bands have fixed limits: 0 to 255, or 0 to 65535 for two bytes, with no
        ' decimals.
        If (addr >= 500 And addr <= 599) Or (addr >= 600 And addr <= 699) Or (addr >= 800 And addr <= 899) Or (addr >= 1300 And addr <= 1399) Or (addr >= 1900 And addr <= 1999) Then
            lowvalue = 0
            highvalue = 255
            If addrlen = 2 Then highvalue = 65535
            decimals = 0
        ElseIf (addr >= 0 And addr < 100) Or (addr >= 2000 And addr < 2100) Or (addr >= 3000 And addr < 3100) Or (addr >= 3500 And addr <= 3599) Then
            lowvalue = GetValue(addr + 100, addrlen)
            highvalue = GetValue(addr + 200, addrlen)
            decimals = GetValue(addr + 400, 1)
            decimals = decimals And 7
        ElseIf (addr >= 1400 And addr <= 1499) Or (addr >= 5000 And addr <= 5999) Or (addr >= 2900 And addr <= 2999) Then
            lowvalue = 0
            highvalue = 255
            If addrlen = 2 Then highvalue = 65535
            decimals = 0
        Else
            ' Any other address gets -1 for both limits and no decimals.
            lowvalue = -1
            highvalue = -1
            decimals = 0
        End If

        ' Special code 7 is turned away before IsMenuChangeOK, which would otherwise return 999
        ' for it.
        If specialcode = 7 Then
            MsgBox("PLEASE USE LEVEL BUTTON TO CHANGE ACCESS LEVEL")
            Exit Sub
        End If
        ' Outcome 0 goes on to the edit below, 1 means the access level is too high, 2 ends
        ' silently, 3 and 999 post a cannot-change message, and 4 toggles a single bit at once.
        Select Case IsMenuChangeOK(specialcode)
            Case 0
                'drop through
            Case 1
                GoTo nochange
            Case 2
                Exit Sub '08-30-2017 SPECVALUES WORKS ON MOUSEUP 
            Case 3
                MenuData.FrmMessagePopupText = strname & " CANNOT BE CHANGED (SPECIALCODE=" & specialcode.ToString & ")"
                Exit Sub
            Case 4
                loopindex = displaycode
                ' The bit number comes from the display code: 1 to 8 or 41 to 48, counting up from
                ' bit 0. For example, code 43 gives loopindex 2 and bitValue 4. FirstPress must be
                ' 0, and any other display code does nothing here.
                If (displaycode >= 1 And displaycode <= 8 Or displaycode >= 41 And displaycode <= 48) And FirstPress = 0 Then
                    If loopindex > 40 Then loopindex -= 40
                    loopindex -= 1
                    bitValue = 1
                    While loopindex > 0
                        bitValue *= 2
                        loopindex -= 1
                    End While
                    convert = initialvalue   'temp value storage
                    ' XOR flips only that bit, so 5 with bitValue 4 becomes 1.
                    convert = convert Xor bitValue
                    EZcalComms.NeedToChangeValueAddr = addr
                    EZcalComms.NeedToChangeValueLength = 1
                    EZcalComms.NeedToChangeValueValue = convert
                    EZcalComms.NeedToChangeValueHex = False
                    ' Offline, the toggled byte goes straight into the local mirror.
                    If MenuData.OFFLINEmode > 0 Then
                        MenuData.AddrValue(addr) = convert
                        MenuData.AddrUpdated(addr) = True
                    Else
                        EZcalComms.NeedToChangeAValue = True
                    End If
                End If
                Exit Sub
            Case 999
                MenuData.FrmMessagePopupText = strname & " CANNOT BE CHANGED (SPECIALCODE=" & specialcode.ToString & ")"
                FirstPress = 0
                Exit Sub
        End Select
        ' For message lists the limits are message numbers. Adding LookupPrefix*256 turns them
        ' into the first and last messages to fetch, so prefix 3 with limits 0 and 5 fetches 768
        ' to 773. Both fetch flags start False.
        If flasharray And Not Changewithcontrol Then
            MenuData.AdjustmentState = "SHOWMACHINE"
            MenuData.AdjustmentChangeIndex = index
            MenuData.AdjustmentItemName = strname
            MenuData.AdjustmentValueCurrent = initialvalue
            MenuData.AdjustmentValueMin = lowvalue
            MenuData.AdjustmentValueMax = highvalue
            MenuData.AdjustmentChangeDebugMessage = addr.ToString & "/" & addrlen.ToString
            MenuData.MachineMsgPrefix = MenuData.MenuItems(index).LookupPrefix * 256
            MenuData.MachineMsgFetchThis = MenuData.MachineMsgPrefix + lowvalue
            MenuData.MachineMsgFetchLast = MenuData.MachineMsgPrefix + highvalue
            MenuData.MachineMsgFetchPending = False
            MenuData.MachineMsgFetchDone = False
            Exit Sub
        End If
        ' These display codes convert the raw value and both limits the same way, so all three
        ' stay in one unit. Code 50 multiplies by 5, code 52 subtracts 100 (raw 125 becomes 25),
        ' and code 56 multiplies by 25.
        If displaycode = 50 Then 'FEET AND INCHES
            initialvalue = initialvalue * 5 : lowvalue = lowvalue * 5 : highvalue = highvalue * 5
        End If
        If displaycode = 52 Then '1/10 OF A VOLT ABOVE 10.0
            initialvalue = initialvalue - 100 : lowvalue = lowvalue - 100 : highvalue = highvalue - 100
        End If
        If displaycode = 56 Then ' MM/CM/M LONG
            initialvalue = initialvalue * 25 : lowvalue = lowvalue * 25 : highvalue = highvalue * 25
        End If
        ' scaleFactor is 2 when decimals has bit 2 set and 0 otherwise. With 0, no scaling is done.
        If displaycode = 70 Then scaleFactor = decimals \ 4 : scaleFactor *= 2 : If scaleFactor > 0 Then initialvalue *= scaleFactor : lowvalue *= scaleFactor : highvalue *= scaleFactor
        ' For example, decimals 6 with display code 70 doubles the value and limits above and
        ' leaves 2 here. scaleFactor stays 0 for every other display code.
        decimals = decimals And 3 'decimals = 4 means hex entry with leading zeroes

        If flashhex Then
            If addrlen = 4 Then
                ' Cancelling the InputBox gives an empty string, which the length check turns into
                ' no change.
                chosenvalue = InputBox("NEW VALUE FOR " & strname & " (" & addr.ToString & "/" & addrlen.ToString & ")?", "HEX ENTRY")
                If chosenvalue.Length > 0 And chosenvalue.Length < 9 Then
                    initialvalue = 0
                    ' Each character is read as one hex digit. Val gives 0 for a non-hex
                    ' character, so a 0 from anything other than "0" clears flashhex and nothing
                    ' is written. Eight digits fit easily in the Int64 total.
                    For Each ch As String In chosenvalue
                        convert = Val("&h" + ch)
                        If convert = 0 And ch <> "0" Then flashhex = False
                        initialvalue = initialvalue * 16 + convert
                    Next

                    If flashhex Then
                        EZcalComms.NeedToChangeValueAddr = addr
                        EZcalComms.NeedToChangeValueLength = addrlen
                        ' The 32-bit value is split into low and high 16-bit halves, so hex
                        ' 12345678 gives Value 5678 and BigValue 1234 (hex).
                        EZcalComms.NeedToChangeValueValue = initialvalue Mod &H10000
                        EZcalComms.NeedToChangeValueBigValue = initialvalue \ &H10000
                        If MenuData.OFFLINEmode > 0 Then
                            ' Offline, the four bytes are stored high byte first from addr, giving
                            ' 12, 34, 56, 78 (hex) for the example above.
                            MenuData.AddrValue(EZcalComms.NeedToChangeValueAddr + 0) = EZcalComms.NeedToChangeValueBigValue \ &H100
                            MenuData.AddrUpdated(EZcalComms.NeedToChangeValueAddr + 0) = True
                            MenuData.AddrValue(EZcalComms.NeedToChangeValueAddr + 1) = EZcalComms.NeedToChangeValueBigValue Mod &H100
                            MenuData.AddrUpdated(EZcalComms.NeedToChangeValueAddr + 1) = True
                            MenuData.AddrValue(EZcalComms.NeedToChangeValueAddr + 2) = EZcalComms.NeedToChangeValueValue \ &H100
                            MenuData.AddrUpdated(EZcalComms.NeedToChangeValueAddr + 2) = True
                            MenuData.AddrValue(EZcalComms.NeedToChangeValueAddr + 3) = EZcalComms.NeedToChangeValueValue Mod &H100
                            MenuData.AddrUpdated(EZcalComms.NeedToChangeValueAddr + 3) = True
                        Else
                            '08-25-2017 NOT OK TO CHANGE HIGH 2 BYTES without changing ALL FOUR
                            EZcalComms.NeedToChangeValueHex = True
                            EZcalComms.NeedToChangeAValue = True
                        End If
                    End If
                End If
            End If
            ' Hex entry always ends here, whether or not anything was written.
            Exit Sub
        End If

        ' Every other value goes to the min/max editor with its limits, decimals and scale factor;
        ' nothing is written here.
        MenuData.AdjustmentState = "SHOWMINMAX"
        MenuData.AdjustmentChangeIndex = index
        MenuData.AdjustmentItemName = strname
        MenuData.AdjustmentValueCurrent = initialvalue
        MenuData.AdjustmentValueMin = lowvalue
        MenuData.AdjustmentValueMax = highvalue
        MenuData.AdjustmentValueDecimals = decimals
        MenuData.AdjustmentScaleTrick = scaleFactor
        MenuData.AdjustmentChangeDebugMessage = addr.ToString & "/" & addrlen.ToString
        Exit Sub
nochange:
        ' Reached only from outcome 1 of IsMenuChangeOK.
        MenuData.FrmMessagePopupText = strname & " CANNOT BE CHANGED AT ACCESS LEVEL " & MenuData.AccessLevel.ToString & ")"
    End Sub

    ''' <summary>
    ''' Reads a 1- or 2-byte value from the local mirror, high byte first, so bytes 1 and 44 give
    ''' 300. Any other width returns -1.
    ''' </summary>
    Private Function GetValue(ByVal addr As Int32, ByVal addrlen As Int32) As Int32
        If addrlen = 1 Then Return MenuData.AddrValue(addr)
        If addrlen = 2 Then Return MenuData.AddrValue(addr) * &H100 + MenuData.AddrValue(addr + 1)
        Return -1
    End Function

    ''' <summary>
    ''' Formats a raw digit string in place. Low bits 1 to 3 of decimals place a point that many
    ''' digits from the right, after padding with zeros so at least one digit stays before it: "5"
    ''' with 2 gives "0.05". Only decimals of exactly 7 instead divides by 16 and shows two places,
    ''' so "40" becomes "2.50". Any other value leaves the string as it is.
    ''' </summary>
    Public Sub InsertDecimals(ByRef Result As String, ByVal decimals As Int32)
        Dim dec As Int32 = decimals And 7
        If dec > 0 And dec < 4 Then
            While Not Len(Result) > dec
                Result = "0" + Result
            End While
            Result = Result.Substring(0, Result.Length - dec) + "." + Result.Substring(Result.Length - dec)
            Exit Sub
        End If
        If decimals = 7 Then
            Dim mergevalue As Double = Val(Result)
            mergevalue /= 16
            Result = Format(mergevalue, "0.00")
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 to allow an edit, 1 when the access level is too high, 2, 3 or 4 for codes handled
    ''' another way, and 999 for unknown codes. Where a code names a level, an AccessLevel above
    ''' that number is refused, but only online (OFFLINEmode 0). For example, code 2 with
    ''' AccessLevel 2 online returns 1, and with AccessLevel 1 it returns 0.
    ''' </summary>
    Function IsMenuChangeOK(ByVal specialcode As Int32) As Int32
        RequiredAccessLevelMostRecent = 99
        Select Case specialcode
            Case 0, 4, 8, 9, 20 To 29
                Return 2
            Case 1
                RequiredAccessLevelMostRecent = 2
                If MenuData.AccessLevel > 2 And MenuData.OFFLINEmode = 0 Then Return 1
            Case 2, 3, 50, 56
                RequiredAccessLevelMostRecent = 1
                If MenuData.AccessLevel > 1 And MenuData.OFFLINEmode = 0 Then Return 1
            Case 6, 10, 101
                Return 3
            Case 11
                RequiredAccessLevelMostRecent = 0
                If MenuData.AccessLevel > 0 And MenuData.OFFLINEmode = 0 Then Return 1
            ' These codes lead to a bit toggle (4) once the level check for 16, 17, 18 or 53
            ' passes; 13 and 14 have no level check.
            Case 13, 14, 16, 17, 18, 53
                If specialcode = 16 Then
                    RequiredAccessLevelMostRecent = 0
                    If MenuData.AccessLevel > 0 And MenuData.OFFLINEmode = 0 Then Return 1
                End If
                If specialcode = 17 Then
                    RequiredAccessLevelMostRecent = 1
                    If MenuData.AccessLevel > 1 And MenuData.OFFLINEmode = 0 Then Return 1
                End If
                If specialcode = 18 Then
                    RequiredAccessLevelMostRecent = 1
                    If MenuData.AccessLevel > 1 And MenuData.OFFLINEmode = 0 Then Return 1
                End If
                If specialcode = 53 Then
                    RequiredAccessLevelMostRecent = 2
                    If MenuData.AccessLevel > 2 And MenuData.OFFLINEmode = 0 Then Return 1
                End If
                Return 4
            Case 30 To 39
                Return 0
            ' Code 52 records level 3 but never checks it, so it always allows the edit.
            Case 52
                RequiredAccessLevelMostRecent = 3
            Case Else
                '08-30-2017 LEVEL CANCHANGE DOESN'T HAVE A SPECIAL CODE
                Return 999
        End Select
        Return 0
    End Function
End Module
