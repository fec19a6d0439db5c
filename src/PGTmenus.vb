Option Explicit On

Imports System.Text

Module PGTmenus

    'THIS MODULE MANAGES THE MAIN MENU STRUCTURE
    'MENUS INITIALLY CONTAIN NO INFO. AS A CONTROLLER FIRMWARE TYPE IS SELECTED, 
    'EITHER MENUS ARE CREATED, OR A DATABASE FILE IS LOADED.
    'FETCH AND SAVE OF MENUS IS SUPPORTED.

    Const MaximumNesting = 10

    'MENU ITEMS OF EACH NESTING LEVEL WHILE FETCHING FROM THE CONTROLLER
    Dim FetchMenu(MaximumNesting) As FullMenuItem
    Dim NestingParent(MaximumNesting) As Integer

    'ARRAY INDICATING ACTIVE MENU ITEMS, FOR ANY ITEM NUMBER A CONTROLLER CAN LINK TO
    Dim MenuActive(65535) As Boolean

    Dim TopLevelMenuName As String

    Dim Nesting As Integer

    Dim DebugSNtrick As Boolean = False

    Dim MessagesSectionFoundAtEnd As Boolean = False

    Dim menufile As IO.StreamWriter
    Dim TheWholeFileString As String

    Dim FirstRunFetchHappening As Boolean
    Dim FirstRunFlag As Boolean = True

    Public Sub SetupFromControllerPrepare()
        Dim StartupPath As String
        Dim tempdir As IO.DirectoryInfo

        RememberTheQuickView()

        EZCOMMSmessagetodisplay = vbCrLf & "FETCHING MENUS FROM CONTROLLER ..."

        MenuNumber = 1
        HighestMenuNumber = 0
        MenuFetchName = ""
        MenuFetchState = 1
        Nesting = 0

        NeedToClearAllTrees = True

        DebugSNtrick = True

        For index = 1 To MaximumMessages
            MenuMessages(index) = ""
            MenuMessagesNew(index) = False
        Next

        For index = 1 To MaximumMenus
            MenuActive(index) = False
        Next

        FetchMissingMessage = 0

        StartupPath = Application.StartupPath

        If Not IO.Directory.Exists(StartupPath & "\MENUFILES") Then
            tempdir = IO.Directory.CreateDirectory(StartupPath & "\MENUFILES")
            If Not tempdir.Exists Then
                Exit Sub    '!!!!!!!! SHOULD NOT HAPPEN
            End If
        End If

        'OPEN/CREATE THE FILE WHERE MENU ITEMS WILL BE SAVED FOR THE CONTROLLER
        PGTfileisbad = False
        ' A fetch that stopped part way left its writer open.
        If menufile IsNot Nothing Then menufile.Close()
        Try
            menufile = My.Computer.FileSystem.OpenTextFileWriter(PGTfullfilename, False, Encoding.ASCII)
        Catch ex As Exception
            GenericHid.FrmMain.SecondsOfSilence = 0
            EZCOMMSmessagetodisplay = "COULD NOT CREATE FILE " & PGTfullfilename
            FrmMessagePopupText = "COULD NOT CREATE FILE " & PGTfullfilename & vbCrLf & "PROGRAM HAS STOPPED!"
            EZCOMMSstate = -1004
            Exit Sub
        End Try

        menufile.WriteLine("[COMMENTS]")
        menufile.WriteLine("""CREATEPROGRAM"",""" & ApplicationName & """")
        menufile.WriteLine("""CREATEDATE"",""" & Now.ToString() & """")
        menufile.WriteLine("""CREATEVERSION"",""" & ApplicationVersion & """,""EZPGT V" & EZcalMaxVersion.ToString() & """")


        TheWholeFileString = ""

    End Sub

    'THIS ROUTINE IS CALLED REPEATEDLY 
    'UNTIL ALL MENU ITEMS HAVE BEEN READ FROM CONTROLLER & SAVED IN FILE
    Public Function SetupFromController() As String
        Dim ind As Integer

        'IF LAST MENUITEMNUMBER RECEIVED WAS NEGATIVE, WE HAVE ADDED PAST END OF POSSIBLE ARRAY SIZE
        'SERIOUS FIRMWARE CODING MISTAKE WOULD HAVE ALLOWED THIS, OR PROGRAM IS COMPLETELY DAMAGED
        If MenuNumber < 0 Then
            System.Diagnostics.Debugger.Break()

            'STOP TRANSMITTING MENUITEM NUMBERS, CAUSE PROBLEMS
            Return ""
        End If

        'SOMETIMES A CONTROLLER MENUITEM NUMBER ALREADY REFERS TO A MENU ITEM THAT WAS SENT AGAIN (ALREADY KNOWN/STORED)
        'IF ITS MESSAGES HAVE NOT BEEN RECEIVED YET, REQUEST THEM FIRST
        If MenuActive(MenuNumber) Then
            ind = FetchMenu(Nesting).TopMessageIndex
            If ind > 0 And MenuMessages(ind) = "" Then
                'THIS MENUITEMNUMBER IS ALREADY KNOWN, BUT NO MESSAGE HAS EVER BEEN RECEIVED FOR ITS NAME!
                'INSTEAD OF RETURNING ACTIVE MENU NUMBER, REQUEST A MESSAGE
                Return " " & Chr(ind \ 256) & Chr(ind Mod 256)
            End If

            ind = FetchMenu(Nesting).BottomMessageIndex
            If ind > 0 And MenuMessages(ind) = "" Then
                'THIS MENUITEMNUMBER IS ALREADY KNOWN, BUT NO MESSAGE HAS EVER BEEN RECEIVED FOR IT!
                Return " " & Chr(ind \ 256) & Chr(ind Mod 256)
            End If
        End If

        If MenuFetchState = 1 Then
            'SEND A MENU NAME/NUMBER REQUEST
            'SOMETIMES A CONTROLLER MENUITEMNUMBER ALREADY REFERS TO A MENU ITEM THAT WAS FETCHED (ALREADY KNOWN)
            'DURING LOOPS BACK THROUGH A TREE OF MENU ITEMS, THIS SAME ITEMNUMBER WILL BE ACTIVE
            'FOR THAT CASE, WE DON'T WANT TO RE-ADD IT TO THE TREE A SECOND TIME
            While MenuActive(MenuNumber) Or MenuNumber = 0
                If Nesting > 0 Then
                    Nesting -= 1
                    MenuNumber = FetchMenu(Nesting).SelectRight

                    If MenuNumber < 0 Then System.Diagnostics.Debugger.Break()

                Else
                    'WE CAN'T GO BACK ANY FARTHER. RETURN NO REQUEST AT THIS TIME
                    MenuFetchState = 10
                    Return ""
                End If
            End While

            If MenuActive(MenuNumber) Then

            End If

            'RETURN REQUEST FOR THIS MENU ITEM
            'Return flag plus 2 bytes
            Return Chr(&H1F) & Chr(MenuNumber \ 256) & Chr(MenuNumber Mod 256)

        ElseIf MenuFetchState = 2 Then
            'ATTEMPT TO READ THE MOST RECENT MENU ITEM 

            If (Nesting > 0) Then
                MenuFetchState = 3

            Else
                'FETCH STATE IS AT ZERO NESTING (TOP LEVEL TREE)
                'SAVE ALL NAMED HEADINGS

                Dim headingName As String = MenuMessages(FetchMenu(Nesting).BottomMessageIndex)
                TopLevelMenuName = ""
                Dim HelpCategoryFlag As Boolean = False
                ActiveTreeFlag = False

                If headingName = "ADJUSTMENTS" Then
                    TopLevelMenuName = headingName
                    ActiveTree = FrmMain.TreeViewMainAdj
                    ActiveTreeFlag = True
                End If

                If headingName = "DIAGNOSTICS" Then
                    TopLevelMenuName = headingName
                    ActiveTree = FrmMain.TreeViewMainDiags
                    ActiveTreeFlag = True
                End If

                If headingName = "SETUPS" Then
                    TopLevelMenuName = headingName
                    ActiveTree = FrmMain.TreeViewMainSetups
                    ActiveTreeFlag = True
                End If

                If headingName = "CALIBRATIONS" Then
                    TopLevelMenuName = headingName
                    ActiveTree = FrmMain.TreeViewMainCals
                    ActiveTreeFlag = True
                End If

                If headingName = "DEBUG" Then
                    TopLevelMenuName = headingName
                    ActiveTree = FrmMain.TreeViewMainDebug
                    ActiveTreeFlag = True
                End If

                If headingName = "HELP:PRESS ENTER" Then
                    TopLevelMenuName = "HELP"
                End If

                If headingName = "SERIAL NUMBER" Then
                    TopLevelMenuName = headingName
                End If

                If headingName = "ACCESS LEVEL" Then
                    HelpCategoryFlag = True
                End If

                If Not TopLevelMenuName = "" Then
                    TheWholeFileString = TheWholeFileString & vbCrLf
                    TheWholeFileString = TheWholeFileString & "[" & TopLevelMenuName & "]" & vbCrLf
                    EZCOMMSmessagetodisplay = ">FETCHING " & TopLevelMenuName & " MENUS"
                    MenuFetchName = TopLevelMenuName
                End If

                'IF THIS ITEM HAS A SUB-TREE, ENTER IT, OTHERWISE MOVE "RIGHT" TO NEXT ITEM
                If FetchMenu(Nesting).SelectEnter > 0 And HelpCategoryFlag = False Then
                    NestingParent(Nesting) = MenuNumber
                    MenuNumber = FetchMenu(Nesting).SelectEnter
                    If MenuNumber < 0 Then System.Diagnostics.Debugger.Break()
                    Nesting += 1            'INDENT!

                Else
                    MenuNumber = FetchMenu(Nesting).SelectRight
                    If MenuNumber < 0 Then System.Diagnostics.Debugger.Break()

                End If

                MenuFetchState = 1     'GO BACK TO THE START OF THE FETCH LOOP
            End If
        End If

        'WRITE MENU AT THIS LEVEL
        'WRITE THE MENU DETAILS TO A STRING
        If MenuFetchState = 3 Then
            Dim DontWriteAgainFlag As Boolean = False
            If Nesting = 0 Or TopLevelMenuName = "" Then DontWriteAgainFlag = True

            'DIDN'T IMPLEMENT CODE TO DO USEFUL SCROLL-WRAP ON SETUPS MENU ON CONTROLLER
            If TopLevelMenuName = "SETUPS" Then
                ind = FetchMenu(Nesting).BottomMessageIndex
                If ind > 0 Then
                    If MenuMessages(ind).StartsWith("CALIBRATE") Then DontWriteAgainFlag = True
                End If
            End If

            If DontWriteAgainFlag = True Then
                MenuNumber = FetchMenu(Nesting).SelectRight
                If MenuNumber < 0 Then System.Diagnostics.Debugger.Break()

            Else
                WriteTheMenuDetails()

                If FetchMenu(Nesting).SelectEnter > 0 Then
                    'IF A SUB-TREE APPEARS TO BE MUCH DEEPER THAN PC CAN HANDLE, USUALLY A CONTROLLER PROGRAMMING ERROR.
                    'MAXNESTING SHOULD BE MORE THAN CAUSES A PROBLEM IN DISPLAY, OR A "BACK LOOP" ON CONTROLLER

                    'MOVE DOWN ANOTHER LEVEL!
                    If Nesting < MaximumNesting Then
                        NestingParent(Nesting) = MenuNumber
                        MenuNumber = FetchMenu(Nesting).SelectEnter
                        If MenuNumber < 0 Then System.Diagnostics.Debugger.Break()
                        Nesting += 1
                    End If


                Else
                    MenuNumber = FetchMenu(Nesting).SelectRight
                    If MenuNumber < 0 Then System.Diagnostics.Debugger.Break()
                End If
            End If

            MenuFetchState = 1     'GO BACK TO THE START OF THE FETCH LOOP
        End If

        If MenuFetchState = 10 Then
            If MenuNumber > 0 Then MenuNumber -= 1
            If MenuNumber < 0 Then System.Diagnostics.Debugger.Break()  'SHOULD NEVER HAPPEN

            If ControllerMenuChecksum >= 0 Then     'OLD MODE CAN'T RETRIEVE CHECKSUM, IS NEGATIVE HERE
                EZcalComms.EZCOMMSmessagetodisplay = "FINISHED FETCHING MENUS (COUNT=" & HighestMenuNumber.ToString() & ", CSUM=" & ControllerMenuChecksum.ToString() & ")"
            Else
                EZCOMMSmessagetodisplay = "FINISHED FETCHING MENUS (COUNT=" & HighestMenuNumber.ToString() & ")"
            End If

            MenuFetchState = 11     'GO DO FINAL WRITEUP
        ElseIf MenuFetchState = 11 Then
            If ControllerMenuChecksum >= 0 Then     'OLD MODE CAN'T RETRIEVE CHECKSUM, IS NEGATIVE HERE
                menufile.WriteLine("MENUCSUM=" & ControllerMenuChecksum.ToString())
            End If
            menufile.WriteLine("MENUCOUNT=" & HighestMenuNumber.ToString())
            menufile.WriteLine("")
            menufile.WriteLine(TheWholeFileString)
            menufile.Close()
            NewEZCOMMSstate = 22
            MinMaxSectionNeedsToBeCreated = True
            MenuFetchState = 0
            FirstRunFlag = True
            FirstRunFetchHappening = False
        End If

        Return ""
    End Function

    Public Sub WriteTheMenuDetails()
        'SOME INVALID MENUS ALWAYS APPEAR ON SOME CONTROLLERS
        'AT THIS LEVEL, THESE UNACCEPTABLE INVALID MENU ITEMS NEED TO BE SKIPPED
        If Nesting > 0 Then

            If TopLevelMenuName = "SETUPS" Then
                'TOP LEVEL SETUPS ITEM SKIP
                'A DEAD-END ITEM WITHOUT A SPECIAL CODE IS SKIPPED
                If FetchMenu(Nesting).SelectEnter = 0 And Not SpecialSETUPScode() Then
                    Exit Sub

                End If
            End If

        Else
            Exit Sub        'TOP LEVEL ITEMS ARE NOT WRITTEN HERE

        End If

        'WRITE THE MENU DETAILS TO A FULL STRING

        Dim CreateString As String
        Dim effectivetitlestring As String = MenuMessages(FetchMenu(Nesting).BottomMessageIndex)

        'SOME DISPLAY CODES USE THE TOP MESSAGE AS THE TITLE
        If FetchMenu(Nesting).DisplayCode = 30 Or FetchMenu(Nesting).DisplayCode = 100 Or FetchMenu(Nesting).DisplayCode = 101 Then
            effectivetitlestring = MenuMessages(FetchMenu(Nesting).TopMessageIndex)
        End If

        If TopLevelMenuName = "DEBUG" Then
            If effectivetitlestring.StartsWith("SN") Or effectivetitlestring.StartsWith("S/N") Then
                DebugSNtrick = False
            End If

            'SOME APPLICATIONS DO NOT FETCH SN IMMEDIATELY - ADD A DEFAULT SN TO ALLOW A DISPLAY BEFORE A FETCH OF THE ACTUAL SN
            If DebugSNtrick Then
                DebugSNtrick = False    'INSERT A TEMP STANDIN SERIAL NUMBER
                TheWholeFileString = TheWholeFileString & """S/N"",""" & " " & """,0,33,0,0,1000,4," & MaximumMenus.ToString() & ",0" & vbCrLf

            End If

        End If


        'WRITE OUT ">>>" LEADING FROM ROOT TO THIS NESTING LEVEL
        Dim NestCounter As Integer

        For NestCounter = 1 To Nesting - 1
            effectivetitlestring = ">" & effectivetitlestring
        Next

        'WRAP IN DOUBLE-QUOTES

        CreateString = """" & effectivetitlestring & """"
        CreateString = CreateString & "," & """" & FetchMenu(Nesting).UnitsCode & """"
        CreateString = CreateString & "," & FetchMenu(Nesting).SpecialCode.ToString()
        CreateString = CreateString & "," & FetchMenu(Nesting).DisplayCode.ToString()
        CreateString = CreateString & "," & FetchMenu(Nesting).ChangeCode.ToString()
        CreateString = CreateString & "," & FetchMenu(Nesting).LookupPrefix.ToString()
        CreateString = CreateString & "," & FetchMenu(Nesting).AddrStart.ToString()
        CreateString = CreateString & "," & FetchMenu(Nesting).AddrLen.ToString()
        CreateString = CreateString & "," & MenuNumber.ToString()

        'WRITE THE CONTROLLER PARENT ITEM ("SELECTENTER" OF THE PREVIOUS LEVEL)
        If Nesting > 1 Then
            CreateString = CreateString & "," & NestingParent(Nesting - 1).ToString()
        Else
            CreateString = CreateString & ",0"
        End If

        'APPEND THE SINGLE MENU ITEM TO THE WHOLE STRING
        TheWholeFileString = TheWholeFileString & CreateString & vbCrLf

    End Sub


    'THIS SUB WRITES THE FETCHED VALUES OF THE MINMAX/DECIMALS GROUPS TO THE SAVED FILE
    Public Sub WriteMinMaxToFile()
        Dim menuaddr As Integer
        Dim groupaddr As Integer
        Dim datacount As Integer = 0

        PGTfileisbad = False
        Try
            menufile = My.Computer.FileSystem.OpenTextFileWriter(PGTfullfilename, True, Encoding.ASCII)
        Catch
            Exit Sub
        End Try

        'FIXED GROUPS THAT COULD POSSIBLY HOLD DECIMALS - EVEN IF THEY ARE NOT
        Dim MinMaxDecimalScheme As Integer() = {1, 2, 4, 21, 22, 24, 31, 32, 34, 36, 37, 39}

        menufile.WriteLine("")
        menufile.WriteLine("[MINMAXDECIMALS]")
        For Each groupaddr In MinMaxDecimalScheme
            If MaxFetchInGroup(groupaddr) > 0 Then
                For menuaddr = (groupaddr) * 100 To (groupaddr) * 100 + MaxFetchInGroup(groupaddr) - 1
                    menufile.WriteLine(menuaddr.ToString() & "," & AddrValue(menuaddr).ToString())
                    datacount += 1
                Next
            End If
        Next

        menufile.Close()
        DEBUGWRITETOFILE("INITIALFETCH MINMAXWRITE (COUNT=" & datacount.ToString() & ")", "")

    End Sub

    'THIS SAVES MODIFIED MESSAGES AT PROGRAM TERMINATION
    Public Sub MenuSaveAtProgramEnd()
        Dim ind As Integer

        Try
            menufile = My.Computer.FileSystem.OpenTextFileWriter(PGTfullfilename, True, Encoding.ASCII)
        Catch
            Exit Sub
        End Try

        If MessagesSectionFoundAtEnd = False Then
            menufile.WriteLine("")
            menufile.WriteLine("[MESSAGES]")
        End If

        'WRITE ALL CHANGED MESSAGES

        For ind = 1 To MaximumMessages
            If MenuMessagesNew(ind) = True And MenuMessages(ind) <> "" Then
                menufile.WriteLine("""" & ind.ToString() & """,""" & MenuMessages(ind) & """")
                MenuMessagesNew(ind) = False
            End If
        Next

        menufile.Close()

    End Sub

    Private Function SpecialSETUPScode() As Boolean

        Select Case FetchMenu(Nesting).SpecialCode
            'WARNING BELOW!!! SPECIAL CODES HAVE NOT BEEN IMPLEMENTED CONSISTENTLY FIRMWARE->PC
            '   CHECK EACH BELOW!!! DIFFERENT PRODUCTS->DIFFERENT CODES!

            Case 1, 2, 3, 8, 11, 50, 52, 56
                Return True
            Case 13, 14, 16, 17, 18, 53
                Return True

            Case 4
            Case 5
            Case 6
            Case 7
            Case 9
            Case 10
            Case 12
            Case 15
            Case 51
            Case 54
            Case 55

        End Select

        Return False

    End Function

    Public Function SetupProcessReplyFromController(reply As String) As Integer
        Dim replyBytes(31) As Integer
        Dim index As Integer
        Dim rxlength As Integer
        Dim messagenumber As Integer

        rxlength = reply.Length
        For index = 1 To Math.Min(rxlength, replyBytes.Length)
            replyBytes(index - 1) = Asc(reply(index - 1))
        Next

        If MenuFetchState = 1 Then
            'MENU ITEMS REQUESTED BY PC - RECEIVED FROM CONTROLLER
            If MenuNumber > MaximumMenus Then
                menufile.WriteLine("[MENUFAIL]")
                menufile.WriteLine("TOO MANY MENUS!")
                menufile.Close()
                Return -1002

            ElseIf replyBytes(0) = &H1F And replyBytes(1) >= &H15 Then
                'VALID MENU ITEM RECEIVED        
                MenuActive(MenuNumber) = True
                If MenuNumber > HighestMenuNumber Then HighestMenuNumber = MenuNumber
                FetchMenu(Nesting).TopMessageIndex = replyBytes(2) * 256 + replyBytes(3)
                FetchMenu(Nesting).BottomMessageIndex = replyBytes(4) * 256 + replyBytes(5)
                FetchMenu(Nesting).SpecialCode = replyBytes(6)
                FetchMenu(Nesting).DisplayCode = replyBytes(7)
                If replyBytes(8) > 0 Then
                    FetchMenu(Nesting).UnitsCode = Chr(replyBytes(8))
                Else
                    FetchMenu(Nesting).UnitsCode = " "
                End If
                FetchMenu(Nesting).ChangeCode = replyBytes(10)
                FetchMenu(Nesting).LookupPrefix = replyBytes(11)
                FetchMenu(Nesting).SelectLeft = replyBytes(12) * 256 + replyBytes(13)
                FetchMenu(Nesting).SelectRight = replyBytes(14) * 256 + replyBytes(15)
                FetchMenu(Nesting).SelectEsc = replyBytes(16) * 256 + replyBytes(17)
                FetchMenu(Nesting).SelectEnter = replyBytes(18) * 256 + replyBytes(19)
                FetchMenu(Nesting).AddrStart = replyBytes(20) * 256 + replyBytes(21)
                If FetchMenu(Nesting).AddrStart = 65535 Then FetchMenu(Nesting).AddrStart = -1
                FetchMenu(Nesting).AddrLen = replyBytes(22)
                MenuFetchState += 1

            ElseIf replyBytes(0) = &H9F Then
                'SPECIAL CODE INDICATING CONTROLLER IS DONE SENDING
                MenuFetchState = 10

            Else
                'UNKNOWN FAILURE RESPONSE - IGNORE FOR NOW!

            End If
        End If

        If replyBytes(0) = &H20 And Asc(MostRecentTransmitted(0)) = &H20 Then
            'MESSAGE REPLY (0x20)
            'GET MESSAGE CODE NUMBER
            messagenumber = Asc(MostRecentTransmitted(1)) * 256 + Asc(MostRecentTransmitted(2))
            If messagenumber < MaximumMessages Then
                'ADD MESSAGE TO ARRAY
                MenuMessages(messagenumber) = ""

                For index = 1 To Math.Min(replyBytes(1), replyBytes.GetUpperBound(0) - 1)
                    MenuMessages(messagenumber) &= Chr(replyBytes(index + 1))
                Next

            Else
                'TOO MANY MESSAGES ERROR!
                menufile.WriteLine("[MENUFAIL]")
                menufile.WriteLine("TOO MANY MESSAGES!")
                menufile.Close()
                Return -1003
            End If

        End If

        Return 0
    End Function

    Public Function FetchLastMenuFromFile(ByVal fl As String) As Integer
        Dim MenuReader As IO.StreamReader
        Dim ln As String

        Try
            MenuReader = My.Computer.FileSystem.OpenTextFileReader(PGTfullfilename)
            FrmDebug.lstDebug.Items.Add("READING " & fl)
        Catch
            Return 108
        End Try

        ln = ""
        While (Not MenuReader.EndOfStream)

            Try
                ln = MenuReader.ReadLine()

                If ln = "[MENUFAIL]" Then
                    MenuReader.Close()
                    Return 110
                End If

                If ln.StartsWith("[") Then
                    If ln = "[COMMENTS]" Then
                        'THIS SECTION HEADER TITLE IS FINE
                    Else
                        'ANY OTHER SECTION BEFORE THE MENUCOUNT IS INVALID
                        MenuReader.Close()
                        Return 111
                    End If
                Else
                    'WITHIN A GIVEN SECTION, LOOK FOR THE MENUCOUNT
                    If ln.StartsWith("MENUCSUM=") Then
                        ln = ln.Substring(9)
                        FileMenuChecksum = Val(ln)
                    End If
                    If ln.StartsWith("MENUCOUNT=") Then
                        ln = ln.Substring(10)
                        MenuReader.Close()
                        HighestMenuNumber = Val(ln)
                        If HighestMenuNumber = 0 Or HighestMenuNumber > MaximumMenus Then Return 112
                        EZCOMMSmessagetodisplay = "FILE MENUCOUNT=" & HighestMenuNumber.ToString()
                        Return 0
                    End If
                End If
            Catch
                MenuReader.Close()
                Return 109
            End Try
        End While

        'NO MENUCOUNT FOUND IN FILE
        MenuReader.Close()
        Return 111

    End Function

    Public Function SetupFromFile(ByVal fl As String) As Integer
        Dim parsecount As Integer
        Dim parentsection As Integer = -1
        Dim thissection As Integer = -1
        Dim MenuReader As IO.StreamReader
        Dim ln As String
        Dim ind As Integer
        Dim newtopic As Boolean

        Dim parse(20) As String
        Dim tempstr As String = ""
        Dim itemcounter As Integer = 0
        Dim helpcategoryflag As Boolean
        Dim helpmessageflag As Boolean
        Dim minmaxsectionflag As Boolean
        Dim minMaxValue As Integer
        Dim minMaxAddr As Integer
        Dim GrabHelpPageTopic As Boolean = True

        Dim success As Integer

        'MENU SECTION LIST MUST HAVE THE EXPECTED SIZE
        If Not MenuSections.GetUpperBound(0) = MENUSECTIONSCOUNT Then
            Return 100
        End If

        'SEVERAL INITIALIZATIONS NECESSARY IF A NEW FILE WAS SELECTED DURING ONE PROGRAM RUN

        'CLEAR ALL ADDRESS VALUES
        For ind = 0 To MaxAddresses
            AddrValue(ind) = -1
            AddrUpdated(ind) = False
        Next

        'RESET MAX/MIN POLL ADDRESS ARRAY
        For ind = 0 To MaxGroups
            MinFetchInGroup(ind) = 999
            MaxFetchInGroup(ind) = 0
            OriginalMaxFetchInGroup(ind) = 0
        Next

        CurrentFetchCount = 0

        'EMPTY MENUTREES IN CASE OF REPLACEMENT FILE
        FrmMain.TreeViewMainDiags.Nodes.Clear()
        FrmMain.TreeViewMainAdj.Nodes.Clear()
        FrmMain.TreeViewMainSetups.Nodes.Clear()
        FrmMain.TreeViewMainCals.Nodes.Clear()
        FrmMain.TreeViewMainDebug.Nodes.Clear()

        'INITIALIZE LOGGED HELP SIZE (UNTIL OTHERWISE FOUND BY READING THROUGH THE FILE)
        HELPLOGactualsize = 0

        'ADDRESS NUMBERS OF IMPORTANT VARIABLES
        'THEY SHOULD APPEAR IN MENUS, BUT WE HAVE TO KNOW THEIR ADDRESS VALUES
        AddrModel = -1
        AddrCustomer = -1
        AddrStandard = -1

        MenuBuildDate = ""
        MenuLineNumber = 0        'first line

        'HERE, WE ARE LOADING THE MenuItems/Menu Tree FROM FILE, FROM SCRATCH
        For ind = 1 To MaximumMenus
            MenuActive(ind) = False
            MenuItems(ind).AddrStart = -1
            MenuItems(ind).AddrLen = 0
            MenuItems(ind).ItemName = ""
        Next

        For ind = 0 To MENUSECTIONSCOUNT
            MenuSectionStart(ind) = -1
            MenuSectionEnd(ind) = -1
        Next

        For ind = 0 To MaxAddresses
            AddrIsAdjustable(ind) = False
        Next

        'OPEN PGT FILE

        Try
            MenuReader = My.Computer.FileSystem.OpenTextFileReader(fl)
        Catch
            Return 101
        End Try

        'READ THROUGH AND PROCESS DATABASE FILE INTO MENU STRUCTURE

        tempstr = ""
        itemcounter = 0

        ActiveTreeFlag = False
        ActiveSerialNumberFlag = False

        helpmessageflag = False
        helpcategoryflag = False
        minmaxsectionflag = False
        MinMaxSectionFound = False

        While Not MenuReader.EndOfStream
            Try
                ln = MenuReader.ReadLine()
            Catch
                MenuReader.Close()
                Return 102
            End Try

            MenuLineNumber += 1
            If Not ln = "" Then
                parsecount = MenusParseString(ln, parse)

                newtopic = False

                'LOOK FOR CREATIONDATE
                'STORE IN GLOBAL
                If parsecount = 1 Then
                    If parse(0) = "CREATEDATE" Then
                        MenuBuildDate = parse(1)
                        FrmDebug.lstDebug.Items.Add("FILE CREATED " & MenuBuildDate)
                    End If
                End If

                If parsecount = 0 Then
                    helpmessageflag = False
                    helpcategoryflag = False
                    If parse(0) = "[COMMENTS]" Or parse(0) = "[MESSAGES]" Or parse(0) = "[HELP]" Or parse(0) = "[MINMAXDECIMALS]" Then
                        newtopic = True

                        ActiveTreeFlag = False  'DON'T ADD ANY ITEMS UNTIL WE HAVE REACHED A TREE SECTION
                        helpmessageflag = False
                        helpcategoryflag = False
                        minmaxsectionflag = False

                        If parse(0) = "[MESSAGES]" Then helpmessageflag = True

                        If parse(0) = "[HELP]" Then
                            helpcategoryflag = True
                            ActiveTree = FrmMain.TreeViewMainDiags
                            ActiveTreeFlag = True
                            thissection = 0
                        End If

                        If parse(0) = "[MINMAXDECIMALS]" Then
                            minmaxsectionflag = True
                            MinMaxSectionFound = True
                        End If

                    Else
                        For ind = 0 To MenuSections.GetUpperBound(0)
                            If parse(0) = "[" & MenuSections(ind) & "]" Then
                                parentsection = thissection
                                thissection = ind
                                newtopic = True     'THIS PREVENTS THE HEADER FROM BEING ADDED AS AN ITEM
                                ActiveTreeFlag = False

                                ActiveSerialNumberFlag = False

                                If MenuSections(ind) = "ADJUSTMENTS" Then
                                    ActiveTree = FrmMain.TreeViewMainAdj
                                    ActiveTreeFlag = True
                                End If

                                If MenuSections(ind) = "DIAGNOSTICS" Then
                                    ActiveTree = FrmMain.TreeViewMainDiags
                                    ActiveTreeFlag = True
                                End If

                                If MenuSections(ind) = "SETUPS" Then
                                    ActiveTree = FrmMain.TreeViewMainSetups
                                    ActiveTreeFlag = True
                                End If

                                If MenuSections(ind) = "CALIBRATIONS" Then
                                    ActiveTree = FrmMain.TreeViewMainCals
                                    ActiveTreeFlag = True
                                End If

                                If MenuSections(ind) = "DEBUG" Then
                                    ActiveTree = FrmMain.TreeViewMainDebug
                                    ActiveTreeFlag = True
                                End If

                                If MenuSections(ind) = "SERIAL NUMBER" Then
                                    ActiveSerialNumberFlag = True
                                End If

                            End If
                        Next
                    End If
                End If

                If newtopic Then
                    'IF REACH NEW TOPIC, GIVE A SUMMARY REPORT FOR LAST SECTION
                    If itemcounter > 0 Then FrmDebug.lstDebug.Items.Add("FILE " & tempstr & " ADDED " & itemcounter.ToString())
                    itemcounter = 0
                    tempstr = parse(0)

                    'PROCESS THE SECTION HEADER
                    If Not thissection < 0 Then
                        success = AddNewSectionToTree(thissection, helpcategoryflag)
                    End If

                    If success <> 0 Then
                        thissection = -1
                        If success > 99 Then
                            MenuReader.Close()
                            Return success
                        End If
                    End If

                Else
                    'PROCESS THE FILE DATA ITEMS (OTHER THAN HEADERS)

                    If helpmessageflag Then
                        AddMessageFromFile(parse, parsecount)
                    End If

                    'LOOK IF HELP SECTION CONTAINS A LOGGED HELP START ADDRESS AND SIZE
                    If helpcategoryflag Then
                        If parse(0) = ">LOGGED HELP" Then
                            If Not parsecount = 9 Then
                                MenuReader.Close()
                                Return 107
                            End If

                            HELPLOGstartaddr = Val(parse(6))
                            HELPLOGactualsize = Val(parse(7))
                            FrmDebug.lstDebug.Items.Add("HELPLOG@" & HELPLOGstartaddr.ToString() & "/" & HELPLOGactualsize.ToString())
                        End If
                    End If

                    'IF MINMAXDECIMALS THEN PROCESS THE VALUES
                    If minmaxsectionflag Then
                        If parsecount = 1 Then
                            minMaxAddr = Val(parse(0))
                            minMaxValue = Val(parse(1))
                            If minMaxAddr > 0 And minMaxAddr < MaxAddresses And minMaxValue >= 0 And minMaxValue < 256 Then
                                AddrValue(minMaxAddr) = minMaxValue
                            End If
                        End If
                    End If

                    If helpcategoryflag Then
                        If GrabHelpPageTopic Then
                            GrabHelpPageTopic = False
                        Else
                            thissection = -1        '!!!! PREVENT FURTHER SUB-DIRECTORY DIVES
                        End If
                    End If

                    If thissection >= 0 Or ActiveSerialNumberFlag = True Then
                        'ADD ITEMS TO A SECTION WHERE A TREE SHOULD BE ACTIVE
                        success = AddNewItemToTree(thissection, parse, parsecount)
                        If success > 99 Then
                            MenuReader.Close()
                            Return success

                        ElseIf success = 1 Then
                            itemcounter += 1
                        End If

                    End If

                End If
            End If
        End While


        MessagesSectionFoundAtEnd = helpmessageflag

        MenuReader.Close()

        Return 0

    End Function

    Private Function AddNewSectionToTree(ByVal thissection As Integer, helpflag As Boolean) As Integer
        Dim ind As Integer
        Dim SectionHeader As TreeNode

        If MenuSections(thissection) = "SERIAL NUMBER" Then
            Return 0
        End If

        If thissection < 0 Then
            Return -1
        End If

        If Not ActiveTreeFlag Then
            Return -1
        End If

        If MenuSections(thissection) = "HELP" Then Return 1

        If MenuSections(thissection) = "HELPMESSAGES" Then Return 2

        'ADD TO TREEVIEW
        SectionHeader = New TreeNode(MenuSections(thissection))
        SectionHeader.Tag = "HEADING"
        If helpflag Then
            'THIS IS A HELP TITLE - DO NOT INCLUDE IN TREE

        Else
            ActiveTree.Nodes.Add(SectionHeader)
        End If

        'WHEN ADDING SECTIONS, RESET RECENTNODESET (UNTIL AN ITEM IS ADDED TO EACH LEVEL)
        'RECENTNODESET MAINTAINS PARENT=CHILD INTEGRITY
        For ind = 0 To MostRecentNode.GetUpperBound(0)
            MostRecentNodeSet(ind) = False
        Next

        Return 0

    End Function

    Private Function AddNewItemToTree(ByVal thissection As Integer, ByVal parse() As String, ByVal parsecount As Integer) As Integer
        Dim nestcount As Integer
        Dim menuitem As String
        Dim ind(10) As Integer
        Dim ind0 As Integer
        Dim menuitemnumber As Integer

        'CHECK NUMBER OF ENTRIES
        If Not parsecount = 9 Then
            Return 107
        End If

        For ind0 = 0 To parsecount
            ind(ind0) = Val(parse(ind0))
        Next ind0

        menuitemnumber = ind(8)
        If MenuActive(menuitemnumber) And menuitemnumber > 0 Then
            Return 113      'ITEMS OUT OF ORDER OR REPEATED
        End If

        nestcount = 0
        menuitem = parse(0)

        While menuitem.StartsWith(">")
            nestcount += 1
            menuitem = menuitem.Substring(1)
        End While
        menuitem = UCase(menuitem)

        'AVOID DEPTH GREATER THAN THE PROGRAM CAN HANDLE
        If nestcount >= MaximumNesting Then
            Return 103
        End If

        '"YES:ENTER,NO:ESC" CONFIRMS THE PREVIOUS ITEM - SAVE ERASE CODE PARAMETERS ON IT
        If menuitem = "YES:ENTER,NO:ESC" Then
            If menuitemnumber > 0 Then
                menuitemnumber -= 1
                If MenuItems(menuitemnumber).ItemName.Contains("ERASE ") Then
                    MenuItems(menuitemnumber).DisplayCode = ind(3)
                    MenuItems(menuitemnumber).AddrStart = ind(6)
                    MenuItems(menuitemnumber).AddrLen = ind(7)
                End If

            End If
            Return 0
        End If

        'IF SPECIFIED SOFTWARE VERSION, STORE IT!
        'MAKE SURE WE ARE IN THE DIAGS TREE

        If menuitem.Contains("SOFTWARE") And ActiveTree.Tag Is "DIAGS" Then
            ControllerSoftwareVersionName = menuitem
        End If

        If MenuSectionStart(thissection) < 0 Then
            If Not menuitemnumber >= MaximumMenus Then
                MenuSectionStart(thissection) = menuitemnumber
            End If
        End If

        MenuSectionEnd(thissection) = menuitemnumber
        MenuActive(menuitemnumber) = True
        MenuItems(menuitemnumber).ItemName = parse(0)
        MenuItems(menuitemnumber).UnitsCode = parse(1)
        MenuItems(menuitemnumber).SpecialCode = ind(2)
        MenuItems(menuitemnumber).DisplayCode = ind(3)
        MenuItems(menuitemnumber).ChangeCode = ind(4)
        MenuItems(menuitemnumber).LookupPrefix = ind(5)
        MenuItems(menuitemnumber).AddrStart = ind(6)
        MenuItems(menuitemnumber).AddrLen = ind(7)
        MenuItems(menuitemnumber).PreviousValue = -1
        MenuItems(menuitemnumber).Parent = ind(9)
        MenuItems(menuitemnumber).InvalidDisplayMessage = False

        MenuItems(menuitemnumber).IsAdjustable = False
        Select Case MenuItems(menuitemnumber).SpecialCode
            Case 1, 2, 3, 17, 18, 50, 52, 53
                MenuItems(menuitemnumber).IsAdjustable = True

        End Select
        If MenuItems(menuitemnumber).SpecialCode >= 30 And MenuItems(menuitemnumber).SpecialCode <= 39 Then MenuItems(menuitemnumber).IsAdjustable = True

        If menuitem = "MODEL" Or menuitem = "DEFAULTS" Or menuitem = "MODEL NUMBER" Then
            AddrModel = MenuItems(menuitemnumber).AddrStart
            MenuItems(menuitemnumber).IsAdjustable = True
        End If

        If menuitem = "CUSTOMER" Or menuitem = "VEHICLE" Or menuitem = "PART NUMBER" Then
            AddrCustomer = MenuItems(menuitemnumber).AddrStart
            MenuItems(menuitemnumber).IsAdjustable = True
        End If

        If menuitem = "STANDARD" Then
            If MenuItems(menuitemnumber).AddrStart >= 2000 And MenuItems(menuitemnumber).AddrStart <= 2099 Then
                AddrStandard = MenuItems(menuitemnumber).AddrStart
                MenuItems(menuitemnumber).IsAdjustable = True
            End If
        End If

        'IF THIS IS AN ADJUSTABLE ITEM, MARK ITS ADDRESSES AS ADJUSTABLE
        If MenuItems(menuitemnumber).IsAdjustable Then
            If MenuItems(menuitemnumber).AddrStart >= 0 And MenuItems(menuitemnumber).AddrStart < MaxAddresses And MenuItems(menuitemnumber).AddrLen > 0 Then
                For ind0 = MenuItems(menuitemnumber).AddrStart To (MenuItems(menuitemnumber).AddrStart + MenuItems(menuitemnumber).AddrLen - 1)
                    AddrIsAdjustable(ind0) = True

                Next
            End If
        End If

        'SERIAL NUMBER ITEMS ARE NOT ADDED TO A TREE
        If ActiveSerialNumberFlag = True Then
            Return 0
        End If

        If thissection < 0 Then
            Return 105
        End If

        If Not ActiveTreeFlag Then
            'IF HERE, WE ARE ADDING DATA ITEMS BUT WE ARE NOT IN AN ACTIVE TREEVIEW MODE
            Return 0
        End If

        'ADD TO THE TREE
        If nestcount = 0 Then
            Dim MenuItemNode = New TreeNode(menuitem)
            MenuItemNode.Tag = menuitemnumber
            ActiveTree.Nodes.Add(MenuItemNode)

            'keep track of most recent node at each level
            MostRecentNode(nestcount) = ActiveTree.Nodes(ActiveTree.Nodes.Count - 1)
            MostRecentNodeSet(nestcount) = True

        Else
            'Check if this item fits under the most recently filled level
            'IF MOST RECENT LEVEL IS NOT SET, WE ARE TRYING TO PUT IT IN A PLACE THAT IS NOT THERE

            If MostRecentNodeSet(nestcount - 1) Then

                Dim MenuItemNode = New TreeNode(menuitem)
                MenuItemNode.Tag = menuitemnumber
                MostRecentNode(nestcount - 1).Nodes.Add(MenuItemNode)

                'keep track of most recent node at each level
                MostRecentNode(nestcount) = MostRecentNode(nestcount - 1).Nodes(MostRecentNode(nestcount - 1).Nodes.Count - 1)
                MostRecentNodeSet(nestcount) = True

            Else
                Return 106
            End If

        End If

        Return 1

    End Function

    Private Function AddMessageFromFile(ByVal parse() As String, ByVal parsecount As Integer) As Integer
        Dim messageindex As Integer

        'CHECK NUMBER OF ENTRIES
        If Not parsecount = 1 Then
            Return 114
        End If

        messageindex = Val(parse(0))

        If messageindex < 1 Or messageindex > MaximumMessages Then
            Return 114

        End If

        MenuMessages(messageindex) = parse(1)
        MenuMessagesNew(messageindex) = False

        Return 0
    End Function

    Private Function MenusParseString(ByVal ln As String, ByRef lnparsed() As String) As Integer
        Dim nextindex As Integer
        Dim lnindex As Integer
        Dim quotestate As Integer

        For nextindex = 0 To 20
            lnparsed(nextindex) = ""
        Next

        nextindex = 0
        quotestate = 0
        For lnindex = 1 To Len(ln)
            If Mid$(ln, lnindex, 1) = "," And quotestate = 0 Then
                If nextindex < 20 Then nextindex += 1
            Else
                If Mid$(ln, lnindex, 1) = """" Then
                    quotestate = 1 - quotestate
                Else
                    lnparsed(nextindex) = lnparsed(nextindex) + Mid$(ln, lnindex, 1)
                End If
            End If
        Next

        MenusParseString = nextindex

    End Function

    Public Function GetMenuErrorMessage(ByVal x As Integer) As String
        Select Case x
            Case 100
                Return "MENU SECTIONS ERROR!"

            Case 101
                Return "COULD NOT OPEN FILE"

            Case 102
                Return "PARSE FAILURE ON LINE " & MenuLineNumber.ToString() & "!"

            Case 103
                Return "TOO MANY INDENTS ON LINE " & MenuLineNumber.ToString()

            Case 105
                Return "TRIED TO ADD TO NONEXISTENT TREE!"

            Case 106
                Return "TRIED TO ADD TO NONEXISTENT SUB-TREE!"

            Case 107
                Return "INVALID FORMAT ON LINE " & MenuLineNumber.ToString() & "!"

            Case 108, 109, 110
                Return "BAD FILE!"

            Case 111
                Return "NO MENUCOUNT IN FILE"

            Case 112
                Return "INVALID MENUCOUNT IN FILE"

            Case 113
                Return "INVALID FILE (REPEATING MENU) ON LINE " & MenuLineNumber.ToString() & "!"

            Case Else
                Return "UNKNOWN ERROR " & x.ToString()

        End Select


    End Function

    'PREPARE FOR INITIAL FETCH OF ALL CONTROLLER DATA (REALTIME DATA, CALS, ETC)
    Public Sub DataFetchPrepareInitial()
        Dim HighestFetchCount As Integer
        Dim menuitemnumber As Integer
        Dim startaddr As Integer
        Dim lenaddr As Integer
        Dim groupaddr As Integer
        Dim bottomaddr As Integer
        Dim ind As Integer

        If OFFLINEmode > 0 Then
            NewEZCOMMSstate = 212
            Exit Sub
        End If

        HighestFetchCount = HighestMenuNumber
        For menuitemnumber = 0 To HighestFetchCount
            startaddr = MenuItems(menuitemnumber).AddrStart
            lenaddr = MenuItems(menuitemnumber).AddrLen

            'FOR CURRENT DISPLAY ITEMS, THE ADDRESS LENGTH IS THE CURRENT FETCH COUNT, ONE BYTE IS FETCHED HERE
            If MenuItems(menuitemnumber).DisplayCode >= 41 And MenuItems(menuitemnumber).DisplayCode <= 48 Then
                If lenaddr > CurrentFetchCount Then
                    CurrentFetchCount = lenaddr
                End If
                lenaddr = 1
            End If

            'IF STARTADDRESS IS VALID, LOAD IT INTO 100-WORD GROUPS IN GROUPARRAY
            If (startaddr >= 0) And (startaddr < 10000) And (lenaddr > 0) Then
                bottomaddr = startaddr + lenaddr - 1
                groupaddr = bottomaddr \ 100
                bottomaddr = bottomaddr - groupaddr * 100
                If bottomaddr >= MaxFetchInGroup(groupaddr) Then MaxFetchInGroup(groupaddr) = bottomaddr + 1
            End If
        Next menuitemnumber

        'FIRST CONNECTION READ

        If FirstRunFlag Then
            FirstRunFlag = False
            MaxFetchInGroup(1) = MaxFetchInGroup(0)
            MaxFetchInGroup(2) = MaxFetchInGroup(0)
            MaxFetchInGroup(4) = MaxFetchInGroup(0)
            MaxFetchInGroup(21) = MaxFetchInGroup(20)
            MaxFetchInGroup(22) = MaxFetchInGroup(20)
            MaxFetchInGroup(24) = MaxFetchInGroup(20)
            MaxFetchInGroup(31) = MaxFetchInGroup(30)
            MaxFetchInGroup(32) = MaxFetchInGroup(30)
            MaxFetchInGroup(34) = MaxFetchInGroup(30)
            MaxFetchInGroup(36) = MaxFetchInGroup(35)
            MaxFetchInGroup(37) = MaxFetchInGroup(35)
            MaxFetchInGroup(39) = MaxFetchInGroup(35)
            FirstRunFetchHappening = True

        End If

        'STORE ORIGINAL FETCHING AMOUNT FOR CLONE FETCHES AND DUMPS
        For ind = 0 To MaxGroups
            OriginalMaxFetchInGroup(ind) = MaxFetchInGroup(ind)
        Next

        'RESET CLONEMODE
        CloneDataMaxAllFetched = False
        CloneDataMaxTryAddr = 0

        'INITIALIZE THE GROUPCOUNT AND STATE VARIABLES
        FetchGroup = 0
        FetchState = 0

        MinMaxSectionIsDifferent = False
        MinMaxSectionDifferenceDescription = ""
        MinMaxSectionDifferenceCount = 0

        EZCOMMSmessagetodisplay = ""

        If ControllerSoftwareName <> "" And ControllerSoftwareVersionName <> "" Then
            If ControllerSoftwareDisplayed = False Then
                EZCOMMSmessagetodisplay = vbCrLf & "FETCHING FIRST DATA FROM " & ControllerSoftwareName & " " & ControllerSoftwareVersionName & " ..."
                ControllerSoftwareDisplayed = True
            End If
        End If

        If EZCOMMSmessagetodisplay = "" Then
            EZCOMMSmessagetodisplay = vbCrLf & "FETCHING FIRST DATA ..."

        End If

        FetchElapsedTimer = FrmMain.ElapsedTimer.ElapsedMilliseconds        'TIMER STAMP

    End Sub
    'DO INITIAL, SUCCESSIVE FETCH
    Public Function DataFetchInitial() As String
        Dim startaddr As Integer
        Dim lenaddr As Integer
        Dim DataString As String


        If OFFLINEmode > 0 Then
            NewEZCOMMSstate = 212
            Return ""
        End If

        While True
            'STATE 0 INDICATES START OF A NEW GROUP

            If FetchState = 0 Then
                If FetchGroup > MaxGroups Then
                    'If here, all fetch groups have been fetched and updated

                    NewEZCOMMSstate = EZCOMMSstate + 1
                    FirstRunFetchHappening = False
                    FetchElapsedTimer = (FrmMain.ElapsedTimer.ElapsedMilliseconds - FetchElapsedTimer)
                    EZcalComms.EZCOMMSmessagetodisplay = CommsSpeed & " INITIAL FETCH TIME=" & FetchElapsedTimer.ToString & "ms"


                    If MinMaxSectionNeedsToBeCreated = True Then
                        WriteMinMaxToFile()
                        MinMaxSectionNeedsToBeCreated = False
                        MinMaxSectionFound = True
                    End If

                    Return ""

                End If
                If MaxFetchInGroup(FetchGroup) > 0 Then
                    FetchState = 1
                Else
                    FetchGroup += 1
                End If
            End If

            'FETCH THE FIRST HALF
            If FetchState = 1 Then
                startaddr = FetchGroup * 100
                lenaddr = MaxFetchInGroup(FetchGroup)
                If lenaddr > MAXFETCHONEREAD Then lenaddr = MAXFETCHONEREAD
                DataString = Chr(1) & Chr(startaddr \ 256) & Chr(startaddr Mod 256) & Chr(lenaddr)
                LastFetchAddr = startaddr
                DEBUGWRITETOFILE("INITIALFETCHTX " & startaddr.ToString() & "/" & lenaddr.ToString(), "")
                Return DataString
            End If

            'LOOK FOR THE SECOND HALF
            If FetchState = 2 Then
                startaddr = FetchGroup * 100 + 50
                lenaddr = MaxFetchInGroup(FetchGroup)
                If lenaddr > 50 Then
                    lenaddr = lenaddr - 50
                    DataString = Chr(1) & Chr(startaddr \ 256) & Chr(startaddr Mod 256) & Chr(lenaddr)
                    LastFetchAddr = startaddr
                    DEBUGWRITETOFILE("INITIALFETCHTX " & startaddr.ToString() & "/" & lenaddr.ToString(), "")
                    Return DataString
                Else
                    'FULL GROUP HAS BEEN FETCHED - MOVE ON!
                    FetchGroup += 1

                    'SKIP BLOCKS IN MODEL DUMP
                    If ModelDumpState > 0 Then
                        If FetchGroup = 1 Then FetchGroup = 20
                        If FetchGroup = 21 Then FetchGroup = 30
                        If FetchGroup = 31 Then FetchGroup = 35
                        If FetchGroup = 36 Then FetchGroup = 101
                    End If


                    FetchState = 0
                End If
            End If
        End While

    End Function

    Public Sub DataFetchPrepareOngoing()
        Dim startaddr As Integer
        Dim lenaddr As Integer
        Dim groupaddr As Integer
        Dim bottomaddr As Integer
        Dim ind As Integer
        Dim TempChangeCode As Integer

        If OFFLINEmode > 0 Then
            NewEZCOMMSstate = 212
            Exit Sub
        End If

        If FetchNeededByModelDump = 2 Then
            'SEPARATE REQUEST TO GET MODEL NUMBER
            FetchNeededByModelDump = 0
            DEBUGmessage = Chr(1) & Chr(AddrModel \ 256) & Chr(AddrModel Mod 256) & Chr(1)
            AddCrc(DEBUGmessage)
            DEBUGmessageflag = 1
            DebugTimeout = 50       'MORE THAN NORMAL

            Exit Sub
        End If

        For ind = 0 To MaxGroups
            MinFetchInGroup(ind) = 999
            MaxFetchInGroup(ind) = 0
        Next ind

        FetchCurrent = False

        Dim fetchAll As Boolean = System.Threading.Volatile.Read(FetchAllChangeable)

        'ALWAYS FULL FETCH AT FULL COMMS SPEED SETTINGS
        If CommsSpeed = "NORMAL/FULL" Or CommsSpeed = "SLOW/FULL" Then
            fetchAll = True
            FetchAllChangeablePending = False
            FetchAllChangeable = False
            System.Threading.Volatile.Write(FetchAllChangeableDone, True)
        End If

        If fetchAll Then
            For ind = 0 To MaxGroups
                If ind = 0 Or ind = 1 Or ind = 2 Or ind = 3 Or ind = 4 Or ind = 11 Or ind = 20 Or ind = 21 _
                        Or ind = 22 Or ind = 23 Or ind = 24 Or ind = 30 Or ind = 31 Or ind = 32 _
                        Or ind = 33 Or ind = 34 Or ind = 35 Or ind = 36 Or ind = 37 Or ind = 38 _
                        Or ind = 39 Then
                Else
                    MinFetchInGroup(ind) = 0
                    MaxFetchInGroup(ind) = OriginalMaxFetchInGroup(ind)

                End If
            Next ind
        Else
            'ONGOINGFETCH PREPARE - CREATE A "TRULY NEEDED" MINFETCH/MAXFETCH BY READING THROUGH THE WHOLE ARRAY OF MENUITEMS
            Dim HighestFetchCount As Integer
            Dim menuitemnumber As Integer

            HighestFetchCount = HighestMenuNumber
            For menuitemnumber = 0 To HighestFetchCount
                startaddr = MenuItems(menuitemnumber).AddrStart
                lenaddr = MenuItems(menuitemnumber).AddrLen
                If MenuItems(menuitemnumber).DisplayCode >= 41 And MenuItems(menuitemnumber).DisplayCode <= 48 Then
                    lenaddr = 1
                End If

                'ONLY LOOK FOR VARIABLES THAT ARE SUBJECT TO CHANGE
                TempChangeCode = MenuItems(menuitemnumber).ChangeCode

                If MenuItems(menuitemnumber).Visible = False Then TempChangeCode = 0

                If (startaddr >= 0) And (startaddr < 10000) And (lenaddr > 0) And (TempChangeCode > 0) Then
                    groupaddr = startaddr \ 100
                    bottomaddr = startaddr - groupaddr * 100
                    If bottomaddr < MinFetchInGroup(groupaddr) Then MinFetchInGroup(groupaddr) = bottomaddr
                    bottomaddr = bottomaddr + lenaddr - 1
                    If bottomaddr >= MaxFetchInGroup(groupaddr) Then MaxFetchInGroup(groupaddr) = bottomaddr + 1
                    If MenuItems(menuitemnumber).DisplayCode >= 41 And MenuItems(menuitemnumber).DisplayCode <= 48 Then
                        FetchCurrent = True
                    End If
                End If
            Next menuitemnumber
        End If

        FetchGroup = 0
        FetchState = 0
        FetchElapsedTimer = FrmMain.ElapsedTimer.ElapsedMilliseconds        'TIMER STAMP

        'RESET ALL "VISIBLEITEM FLAGS"
        For ind = 1 To MaximumMenus
            MenuItems(ind).Visible = False
        Next


        If fetchAll Then
            FetchAllChangeable = False
            FetchAllChangeablePending = True
        End If


        DEBUGWRITETOFILE("ONGOINGFETCH ...", "")


    End Sub

    Public Function DataFetchOngoing() As String
        Static evenodd As Boolean = False
        Dim startaddr As Integer
        Dim lenaddr As Integer
        Dim DataString As String

        If OFFLINEmode > 0 Then
            NewEZCOMMSstate = 212
            Return ""
        End If


        If QuickLogFetchState <> 0 Then
            DataString = QuicklogTXmessage()
            If DataString <> "" Then
                Return DataString
            End If
        End If

        If FetchNeededByModelDump = 1 Then
            FetchNeededByModelDump = 2
            NewEZCOMMSstate = 200
            Return ""
        End If

        'ALTERNATE CLONE REQUESTS WITH NORMAL FETCHES

        If (CloneFetchState > 0 And CloneFetchState < 100) Or CloneDataMaxAllFetched = False Then
            If evenodd = True Then
                evenodd = False
                DataString = CloneDataTXmessage()

                If Not DataString = "" Then Return DataString
            Else
                evenodd = True
            End If
        End If

        While True
            'START OF A NEW GROUP
            'FIGURE OUT WHERE TO GO NEXT

            If FetchGroup > MaxGroups Then
                If FetchCurrent = True And CurrentFetchCount > 0 Then
                    FetchCurrent = False
                    LastFetchAddr = 550
                    DataString = Chr(1) _
                                        & Chr(LastFetchAddr \ 256) _
                                        & Chr(LastFetchAddr Mod 256) _
                                        & Chr(CurrentFetchCount + 1)
                    If PGTDUMPDEBUGflag Then DEBUGWRITETOFILE("ONGOINGFETCHCURRENTTX " & LastFetchAddr.ToString() & "/" & CurrentFetchCount.ToString(), "")
                    Return DataString
                End If

                'If here, all fetch groups have been fetched and updated
                NewEZCOMMSstate = EZCOMMSstate + 1
                FetchElapsedTimer = (FrmMain.ElapsedTimer.ElapsedMilliseconds - FetchElapsedTimer)

                If FetchAllChangeablePending Then
                    FetchAllChangeablePending = False
                    FetchAllChangeable = False
                    System.Threading.Volatile.Write(FetchAllChangeableDone, True)
                End If

                Exit While

            End If

            'starting address for request
            startaddr = MinFetchInGroup(FetchGroup) 'start where we left off 
            If FetchState > 0 Then
                startaddr = FetchState      'We are in the middle of a multipart fetch
            End If

            If startaddr > MaxFetchInGroup(FetchGroup) Then
                'This is the end of a given fetchgroup!
                FetchGroup += 1
                FetchState = 0
            Else
                'This is not the end of the fetchgroup. There is still more to fetch
                lenaddr = MaxFetchInGroup(FetchGroup) - startaddr 'Go as far as we can in one message
                If lenaddr > MAXFETCHONEREAD Then lenaddr = MAXFETCHONEREAD
                If lenaddr <= 0 Then
                    'This is a safety in case we got here with an invalid startaddr (zero length to fetch)
                    FetchGroup += 1
                    FetchState = 0
                Else
                    FetchState = startaddr + lenaddr 'Set NEXT fetchstate 
                    startaddr = startaddr + FetchGroup * 100
                    LastFetchAddr = startaddr
                    DataString = Chr(1) & Chr(startaddr \ 256) & Chr(startaddr Mod 256) & Chr(lenaddr)
                    DEBUGWRITETOFILE("ONGOINGFETCHTX " & startaddr.ToString() & "/" & lenaddr.ToString(), "")
                    Return DataString
                End If
            End If
        End While


        'SEE IF WE ARE STILL MISSING MESSAGES

        If FetchMissingMessage < MaximumMessages Then
            While MenuMessages(FetchMissingMessage) <> ""

                FetchMissingMessage += 1
                If FetchMissingMessage >= MaximumMessages Then Return ""
                'Skip ahead to the next empty message

                If FetchMissingMessage > 3 Then
                    'Look for a run of repeated messages, which indicates failure
                    If MenuMessages(FetchMissingMessage) <> "" Then
                        If (MenuMessages(FetchMissingMessage) = MenuMessages(FetchMissingMessage - 1)) And (MenuMessages(FetchMissingMessage) = MenuMessages(FetchMissingMessage - 2)) Then
                            If FetchMissingMessage < 32768 Then
                                FetchMissingMessage = 33024
                            Else
                                'Skip to the start of the next block of 256
                                FetchMissingMessage = FetchMissingMessage \ 256
                                FetchMissingMessage = FetchMissingMessage + 1
                                If FetchMissingMessage = 130 Then FetchMissingMessage += 1

                                FetchMissingMessage = FetchMissingMessage * 256

                            End If
                            Return ""
                        End If
                    End If
                End If
            End While

            'HELP MESSAGES ARE REQUESTED AS A SERIES
            If FetchMissingMessage < MaximumMessages Then
                If FetchMissingMessage > 33024 And FetchMissingMessage < 33280 Then
                    DEBUGWRITETOFILE("ONGOINGFETCHHELP#" & FetchMissingMessage.ToString(), "")
                    Return Chr(4) & Chr(FetchMissingMessage Mod 256)
                Else
                    DEBUGWRITETOFILE("ONGOINGFETCHMSG#" & FetchMissingMessage.ToString(), "")
                    Return " " & Chr(FetchMissingMessage \ 256) & Chr(FetchMissingMessage Mod 256)
                End If
            End If
        End If

        Return ""

    End Function
    Public Sub DataFetchFinishedOngoing()

        'AT END OF AN ONGOING FETCH, CLEAR "DATAUPDATED" FLAGS
        'UNLESS A RECENT VALUE CHANGE IS STILL BEING HANDLED

        If ValuesRecentChangeFlag Then
            ValuesRecentChangeFlag = False
            Exit Sub
        End If

        'PREPARE FLAGS FOR NEW FETCH SESSION

        For ind = 0 To MaxAddresses
            AddrUpdated(ind) = False
        Next

    End Sub

    'PROCESS DATA RECEIVED FROM CONTROLLER
    Function ProcessDataFetch(ByVal reply As String) As Integer
        Dim replyBytes(64) As Byte
        Dim index As Integer
        Dim groupindex As Integer
        Dim groupposition As Integer
        Dim rxlength As Integer

        rxlength = reply.Length
        For index = 1 To Math.Min(rxlength, replyBytes.Length)
            replyBytes(index - 1) = Asc(reply(index - 1))
        Next

        'SPECIAL CASE PROCESSING FOR QUICKLOG READS

        If QuickLogFetchState <> 0 And replyBytes(0) = 8 Then
            ProcessQuicklogReply(reply)
            Return 0
        End If

        'PROCESS REPLY FOR READS FROM THE CONTROLLER REALTIME DATA ARRAYS

        If replyBytes(0) = 1 And replyBytes(1) = 1 Then

            'WHILE FINDING THE MAXIMUM ADDRESSES FOR CLONING, GROW THE GROUP SIZE WHEN A SINGLE-BYTE READ SUCCEEDS

            If CloneDataMaxAllFetched = False Then
                If CloneDataMaxTryAddr = LastFetchAddr Then
                    groupindex = LastFetchAddr \ 100
                    groupposition = LastFetchAddr Mod 100
                    If MaxFetchInGroup(groupindex) <= groupposition Then MaxFetchInGroup(groupindex) = groupposition + 1
                    If OriginalMaxFetchInGroup(groupindex) <= groupposition Then OriginalMaxFetchInGroup(groupindex) = groupposition + 1
                    CloneDataMaxTryAddr += 1
                End If
            End If

        End If

        If replyBytes(0) = 1 And replyBytes(1) > 0 Then

            If LastFetchAddr = 550 Then
                If PGTDUMPDEBUGflag Then DEBUGWRITETOFILE("FETCHCURRENTRX " & LastFetchAddr.ToString() & "/" & replyBytes(1).ToString(), "")
            Else
                If PGTDUMPDEBUGflag Then DEBUGWRITETOFILE("FETCHRX " & LastFetchAddr.ToString() & "/" & replyBytes(1).ToString(), "")
            End If

            If FirstRunFetchHappening Then

            End If

            For index = 1 To Math.Min(replyBytes(1), replyBytes.GetUpperBound(0) - 1)
                groupposition = LastFetchAddr + index - 1
                If groupposition < 0 Or groupposition > AddrValue.GetUpperBound(0) Then Exit For
                groupindex = groupposition \ 100
                If Not AddrValue(groupposition) = replyBytes(index + 1) Then
                    'If here, we can see if it is a MINMAX decimals item that has changed
                    If MinMaxSectionFound Then
                        For Each x In {1, 2, 4, 21, 22, 24, 31, 32, 34, 36, 37, 39}
                            If groupindex = x Then
                                MinMaxSectionIsDifferent = True
                                MinMaxSectionDifferenceCount += 1
                                If MinMaxSectionDifferenceCount < 10 Then
                                    MinMaxSectionDifferenceDescription = MinMaxSectionDifferenceDescription & "DIFF@" & groupposition.ToString() & "(" & AddrValue(groupposition).ToString() & "/" & replyBytes(index + 1).ToString() & ") "
                                ElseIf MinMaxSectionDifferenceCount = 10 Then
                                    MinMaxSectionDifferenceDescription &= "..."
                                End If
                                DEBUGWRITETOFILE("MINMAXDIFF@" & groupposition.ToString() & ", WAS " & AddrValue(groupposition).ToString() & " NOW " & replyBytes(index + 1).ToString(), "")
                            End If
                        Next
                    End If
                    AddrValue(groupposition) = replyBytes(index + 1)
                    AddrUpdated(groupposition) = True
                End If
            Next


            If FetchState = 1 Then
                FetchState = 2       'FIRST HALF OF GROUP RECEIVED
            Else
                If FetchState = 2 Then
                    'SECOND HALF RECEIVED, MOVE TO THE NEXT GROUP
                    FetchGroup += 1

                    'SKIP BLOCKS IN MODEL DUMP
                    If ModelDumpState > 0 Then
                        If FetchGroup = 1 Then FetchGroup = 20
                        If FetchGroup = 21 Then FetchGroup = 30
                        If FetchGroup = 31 Then FetchGroup = 35
                        If FetchGroup = 36 Then FetchGroup = 101
                    End If

                    FetchState = 0
                End If
            End If
        End If
        Return 0
    End Function

    Function ProcessHELPLOG(ByVal reply As String) As Integer
        Dim replyBytes(64) As Byte
        Dim index As Integer
        Dim rxlength As Integer

        'PROCESS REPLY FOR HELPLOG READS

        rxlength = reply.Length
        For index = 1 To Math.Min(rxlength, replyBytes.Length)
            replyBytes(index - 1) = Asc(reply(index - 1))
        Next

        If replyBytes(0) = 1 And replyBytes(1) = HELPLOGactualsize Then
            For index = 1 To Math.Min(replyBytes(1), replyBytes.GetUpperBound(0) - 1)
                If HELPLOGstartaddr + index - 1 < 0 Or HELPLOGstartaddr + index - 1 > AddrValue.GetUpperBound(0) Then Exit For
                If Not AddrValue(HELPLOGstartaddr + index - 1) = replyBytes(index + 1) Then
                    AddrValue(HELPLOGstartaddr + index - 1) = replyBytes(index + 1)
                    AddrUpdated(HELPLOGstartaddr + index - 1) = True
                End If
            Next
        End If

    End Function

    'GET TEXT FROM THE CONTROLLER MESSAGE LIST (IF ALREADY READ FROM CONTROLLER)
    'OTHERWISE REQUEST A NEW MESSAGE READ AND RETURN A PLACEHOLDER
    Function GetAMessage(ByVal index As Integer) As String

        If index < MaximumMessages Then
            If Not MenuMessages(index) = "" Then
                Return MenuMessages(index)
            Else
                NeedToFetchMessage = index
                MenuMessageIsInvalid = True
                MenuMessageIsInvalid2 = True
                ModelDumpSeesUnknown = True
                If ModelDumpState > 0 Then FrmDebug.lstDebug.Items.Add("MODELDUMP FAILURE WITH MSG#" & index.ToString())
                If OFFLINEmode > 0 Then
                    Return "MSG?" & index.ToString

                Else
                    Return "MSG#" & index.ToString

                End If

            End If

        Else
            Return "GETAMESSAGEINVALIDINDEX " & index.ToString() & "!"

        End If

    End Function

    Sub StoreAMessage(ByVal index As Integer, ByVal msg As String)
        Dim MessageIsFailedToFind As Boolean
        'Check that the index is valid
        'Store msg into the array of messages
        'Set a flag indicating the message was updated

        If index < MaximumMessages Then
            MenuMessages(index) = msg
            MenuMessagesNew(index) = True

            'Check to see if the controller sent the message we were fetching
            If index = FetchMissingMessage Then
                MessageIsFailedToFind = False

                If msg = "" Then
                    FetchMissingMessage = 65536     'NO FURTHER FETCHING

                    Exit Sub

                End If

                If msg.StartsWith("?") Or msg.StartsWith("UNKNOWN") Or msg.StartsWith("ERROR") Then
                    If index > 0 AndAlso MenuMessages(index) = MenuMessages(index - 1) Then MessageIsFailedToFind = True
                End If

                If FetchMissingMessage > 3 Then
                    If MenuMessages(index) = MenuMessages(index - 1) And MenuMessages(index) = MenuMessages(index - 2) Then
                        MessageIsFailedToFind = True
                    End If
                End If

                If MessageIsFailedToFind Then
                    'SKIP PAST THE CURRENT BLOCK OF MESSAGES
                    If FetchMissingMessage < 32768 Then
                        FetchMissingMessage = 33024
                    Else
                        'Skip to the start of the next block of 256
                        FetchMissingMessage = FetchMissingMessage \ 256
                        FetchMissingMessage = FetchMissingMessage + 1
                        If FetchMissingMessage = 130 Then FetchMissingMessage += 1

                        FetchMissingMessage = FetchMissingMessage * 256


                    End If

                End If
            End If
        End If

    End Sub

    'THIS FUNCTION RETURNS THE CONTROLLER MENU ITEM NAME AND VALUE
    'saveflag=0 NAME PADDED AND VALUE, 1 NAME ONLY, 101 QUOTED FULL NAME/TEXT/VALUE/INDEX
    '103/203/303 VALUE TEXT ONLY (203 LAST CAL, 303 FLASH CAL)
    Function UpdateThisMenuValue(ByVal index As Integer, Optional ByVal saveflag As Integer = 0) As String
        Dim addr As Integer
        Dim length As Integer
        Dim value As Long
        Dim MenuString As String
        Dim ValBytes(8) As Short
        Dim valueupdated As Boolean = False
        Dim valueunknown As Boolean = False
        Dim TempItemName As String
        Dim parentsname As String
        Dim tempString As String
        Dim tempindex As Integer = -1

        If index < 1 Or index > MaximumMenus Then
            Return "????BAD INDEX#" & index.ToString()
        End If


        If MenuActive(index) = False Then
            If saveflag > 0 Then
                'RETURN EMPTY STRING WHEN SAVING, TO AVOID A LIST OF ERRORS
                Return ""
            Else
                Return "????INACTIVE MENU#" & index.ToString()
            End If

        End If

        addr = MenuItems(index).AddrStart
        length = MenuItems(index).AddrLen
        If MenuItems(index).DisplayCode >= 41 And MenuItems(index).DisplayCode <= 48 Then
            length = 1
        End If

        'CALIBRATION VALUES ARE READ FROM THE LAST/FLASH COPIES OF THE ADDRESS
        If saveflag = 203 Then
            If addr >= 500 And addr <= 599 Then
                tempindex = 0
            Else
                addr = addr + 100
            End If
        End If
        If saveflag = 303 Then
            If addr >= 500 And addr <= 599 Then
                tempindex = 255
            Else
                addr = addr + 200
            End If
        End If

        If addr < 0 Then Return ""
        If addr > MaxAddresses Then Return ""
        If length = 0 Then Return ""

        If length > 8 Then
            Return "????BAD LEN=" & length.ToString()
        End If

        If saveflag = 0 Then MenuItems(index).Visible = True

        If tempindex >= 0 Then
            value = tempindex
        Else
            For tempindex = 0 To length - 1

                If AddrUpdated(addr + tempindex) Then valueupdated = True

                If AddrValue(addr + tempindex) < 0 Then     'negative values mark an unknown value
                    valueunknown = True

                Else
                    value = value * 256 + AddrValue(addr + tempindex)
                    ValBytes(tempindex) = AddrValue(addr + tempindex)
                End If
            Next
        End If

        MenuMessageIsInvalid = False        'INITIALIZE - DON'T USE ANY OLD VALUE HERE
        If valueunknown = True Then
            MenuString = "?UNKNOWN"
            ModelDumpSeesUnknown = True

            If ModelDumpState > 0 Then FrmDebug.lstDebug.Items.Add("MODELDUMP FAILURE WITH " & MenuItems(index).ItemName)

        Else
            MenuString = GetTextOfValue(MenuItems(index), value, ValBytes, length)

            'REMOVE END SPACES
            If Not MenuString = "" Then MenuString = MenuString.TrimEnd()

            MenuItems(index).PreviousValue = value

        End If

        If MenuMessageIsInvalid = True Then
            'A MESSAGE OF THIS VALUE IS NOT KNOWN YET
            MenuItems(index).InvalidDisplayMessage = True
            MenuItems(index).PreviousValue = -1
        End If

        TempItemName = MenuItems(index).ItemName

        If saveflag > 100 Then
            'FULL NAME INCLUDING PARENT NAMES
            tempindex = index
            parentsname = ""
            While TempItemName.StartsWith(">")
                TempItemName = TempItemName.Substring(1)
                tempindex = MenuItems(tempindex).Parent
                If tempindex > 0 Then
                    tempString = MenuItems(tempindex).ItemName
                    While tempString.StartsWith(">")
                        tempString = tempString.Substring(1)
                    End While

                    parentsname = tempString & " " & parentsname

                End If
            End While
            TempItemName = parentsname & TempItemName

            If saveflag = 101 Then
                TempItemName = """" & TempItemName & """," & """" & MenuString & """" & "," & """" & value.ToString() & """" & "," & index.ToString()
            End If
            If saveflag = 102 Then
            End If

            If saveflag = 103 Or saveflag = 203 Or saveflag = 303 Then
                TempItemName = MenuString
            End If

            Return TempItemName

        Else
            'REMOVE LEADING NESTING MARKERS
            While TempItemName.StartsWith(">")
                TempItemName = TempItemName.Substring(1)
            End While

            If saveflag = 0 Then
                'PAD NAME TO CREATE SPACES BETWEEN NAME AND VALUE FOR NAMES THAT AREN'T 20 CHARACTERS
                While TempItemName.Length < 20
                    TempItemName &= " "
                End While

                'SAFETY - MAKE SURE AT LEAST ONE SPACE BETWEEN ITEM AND VALUE
                If Not TempItemName.EndsWith(" ") Then
                    TempItemName &= " "
                End If
                TempItemName &= MenuString
            ElseIf saveflag <> 1 Then
                TempItemName = MenuString
            End If

            Return TempItemName
        End If

    End Function

    'Pass this routine a length of 1-8 and the corresponding byte values of a controller
    'Return text of the value
    Function GetTextOfValue(ByVal Item As ShortMenuItem, ByVal value As Long, ByVal valuebytes() As Short, ByVal length As Integer) As String
        Dim menuaddress As Integer
        Dim tempstr As String
        Dim TempUnits As String
        Dim buffer As Integer
        Dim index As Integer
        Dim tempflag As Long
        Dim VEFloat As Single
        Dim tempstr1 As String

        Dim equalsorcolon As String = "="

        If ModelDumpState Then equalsorcolon = ":"

        tempstr = ""
        TempUnits = Item.UnitsCode

        If TempUnits = "r" Then TempUnits = "rpm"

        menuaddress = Item.LookupPrefix * 256

        Select Case Item.DisplayCode

            Case 0

            Case 1 To 8
                'TEST IF THIS GROUP OF BITS ARE ON
                If (value And BitMask(Item.DisplayCode)) Then
                    'ON
                    If menuaddress > 0 Then
                        tempstr = GetAMessage(menuaddress + 1)
                    Else
                        tempstr = GetAMessage(1)
                    End If
                Else
                    'OFF
                    If menuaddress > 0 Then
                        tempstr = GetAMessage(menuaddress + 0)
                    Else
                        tempstr = GetAMessage(2)
                    End If
                End If

            Case 9       'WHOLE NUMBERS
                tempstr = Format(value, "")

            Case 10
                value = ScaleNum(value, 100, length)
                tempstr = Format(value, "")

            Case 11     'KPA ABSOLUTE
                value = ScaleNum(value, 550, length)
                tempstr = Format(value, "")
                InsertDecimals(tempstr, 1)

            Case 12     'DEGREES
                value = value * 2
                tempstr = Format(value, "")

            Case 13
                tempstr = Format(value \ 16, "") & "/" & Format(value Mod 16, "")

            Case 14, 50, 56
                If Item.DisplayCode = 50 Then
                    value = value * 5
                ElseIf Item.DisplayCode = 56 Then
                    value = value * 25
                End If

                If (Item.AddrStart >= 0 And Item.AddrStart < 100) Or (Item.AddrStart >= 2000 And Item.AddrStart < 2100) Or (Item.AddrStart >= 3000 And Item.AddrStart <= 3099) _
                        Or (Item.AddrStart >= 3500 And Item.AddrStart <= 3599) Then
                    buffer = AddrValue(Item.AddrStart + 400)
                    If buffer < 0 Then buffer = 0
                Else
                    buffer = 0
                End If
                buffer = buffer And 7               'NO MORE THAN SEVEN DECIMALS

                tempstr = Format(value, "")
                InsertDecimals(tempstr, buffer)

            Case 70
                If (Item.AddrStart >= 0 And Item.AddrStart < 100) Or (Item.AddrStart >= 2000 And Item.AddrStart < 2100) Or (Item.AddrStart >= 3000 And Item.AddrStart <= 3099) _
                        Or (Item.AddrStart >= 3500 And Item.AddrStart <= 3599) Then
                    buffer = AddrValue(Item.AddrStart + 400)
                Else
                    buffer = 0
                End If
                index = buffer \ 4
                If index Then
                    value = value * index * 2
                End If
                buffer = buffer And 3               'TAKE ONLY BOTTOM 2 BITS
                tempstr = Format(value, "")
                InsertDecimals(tempstr, buffer)

            Case 15
                value = valuebytes(1) * 256 + valuebytes(2)
                tempstr = Format(value, "") & "h"
                tempstr = tempstr & Format(valuebytes(0), "") & "m"

            Case 16, 38, 52
                If Item.DisplayCode = 16 Then
                    value = value - 20
                ElseIf Item.DisplayCode = 38 Then
                    value = value - 40
                ElseIf Item.DisplayCode = 52 Then
                    value = value - 100
                End If
                tempstr = Format(value, "")

            Case 17
                For index = 1 To length
                    'DISPLAY ONE DIGIT PER BYTE
                    value = valuebytes(index - 1)
                    If value < 0 Or value > 9 Then
                        tempstr = tempstr & "?"
                    Else
                        tempstr = tempstr & Format(value, "")
                    End If
                Next

            Case 18
                tempstr = Format(AccessLevel, "")

            Case 19
                tempstr = "EMPTY"

            Case 20
                tempstr = Format(value, "")

            Case 21 To 29
                tempstr = Format(value, "") & equalsorcolon
                tempstr = tempstr & GetAMessage(menuaddress + value)

            Case 30
                tempstr = Format(value, "") & equalsorcolon
                tempstr = tempstr & GetAMessage(menuaddress + value)

            Case 31
                tempstr = GetAMessage(menuaddress + value)

            Case 32
                tempstr = "V" & Format(value \ 10, "") & "." & Format(value Mod 10, "")

            Case 33
                value = valuebytes(0) * 256 + valuebytes(1)
                tempstr = Format(value, "")

                value = valuebytes(2) * 256 + valuebytes(3)
                tempstr = tempstr & "/" & Format(value, "")

            Case 34
                tempstr = GetAMessage(menuaddress + valuebytes(0))

                If Microsoft.VisualBasic.Right(tempstr, 1) = " " Or Microsoft.VisualBasic.Right(tempstr, 1) = "=" Then 'APPEND VALUE IF TEXT ENDS WITH SPACE OR EQUALS
                    value = valuebytes(1) * 100 \ 256
                    tempstr = tempstr & Format(value, "")
                Else
                    TempUnits = ""
                End If

            Case 35

                If value = 0 Then
                    tempstr = GetAMessage(menuaddress + 0)
                Else
                    If value < 32768 Then
                        tempstr = GetAMessage(menuaddress + 1)
                    Else
                        tempstr = GetAMessage(menuaddress + 2)
                        value = 65536 - value
                    End If
                End If

                If Microsoft.VisualBasic.Right(tempstr, 1) = " " Or Microsoft.VisualBasic.Right(tempstr, 1) = "=" Then 'APPEND VALUE IF TEXT ENDS WITH SPACE OR EQUALS
                    value = value * 100 \ 32768
                    tempstr = tempstr & Format(value, "")
                Else
                    TempUnits = ""
                End If


            Case 36, 51
                If Item.DisplayCode = 51 Then
                    value = valuebytes(0)
                    If value > 127 Then value = value + 65280
                Else
                    value = valuebytes(0) * 256 + valuebytes(1)
                End If

                If value > 32767 Then
                    tempstr = "-"
                    value = 65536 - value
                End If
                tempstr1 = Format(value, "")
                InsertDecimals(tempstr1, 1)

                tempstr = tempstr & tempstr1

                If Not TempUnits = "" Then tempstr = tempstr & TempUnits

                tempstr = tempstr & ","

                If Item.DisplayCode = 51 Then
                    value = valuebytes(1)
                    If value > 127 Then value = value + 65280
                Else
                    value = valuebytes(2) * 256 + valuebytes(3)
                End If

                If value > 32767 Then
                    tempstr = tempstr & "-"
                    value = 65536 - value
                End If

                tempstr1 = Format(value, "")
                InsertDecimals(tempstr1, 1)
                tempstr = tempstr & tempstr1

            Case 37               'RATIOS, VOLTS
                tempstr = Format(value, "")
                InsertDecimals(tempstr, 1)

            Case 39
                tempstr = GetAMessage(menuaddress + valuebytes(1))
                tempstr = tempstr & GetAMessage(menuaddress + valuebytes(0))

            Case 40
                If length = 2 Then
                    value = ScaleNum(value, 500, length)
                    tempstr = Format(value, "")
                    InsertDecimals(tempstr, 2)
                Else
                    value = ScaleNum(value, 50, length)
                    tempstr = Format(value, "")
                    InsertDecimals(tempstr, 1)
                End If

            Case 41 To 48
                If length > 0 Then
                    VEFloat = AddrValue(550 + Item.AddrLen)

                    If VEFloat >= 0 Then VEFloat = VEFloat / 10       'NEGATIVE IS NO READING

                End If

                If value And BitMask(Item.DisplayCode - 40) Then
                    'ON
                    If menuaddress Then
                        tempstr = GetAMessage(menuaddress + 1)
                    Else
                        tempstr = GetAMessage(1)
                    End If
                    If VEFloat >= 0 Then
                        tempstr = tempstr & Format(VEFloat, " #0.0A")
                    Else
                        tempstr = tempstr & " ?A"
                    End If
                Else
                    'OFF
                    If menuaddress Then
                        tempstr = GetAMessage(menuaddress + 0)
                    Else
                        tempstr = GetAMessage(2)
                    End If
                End If

            Case 53
                For index = 1 To length
                    value = valuebytes(index - 1)
                    tempstr = tempstr & Format(value, "#00")
                    If index < length Then tempstr = tempstr & "/"
                Next

            Case 54
                'ATTACH POSITIVE/NEGATIVE CODE HERE
                If value > 32767 Then
                    tempstr = "-"
                    value = 65536 - value
                End If

                'ADD DECIMALS
                tempstr1 = Format(value, "")
                InsertDecimals(tempstr1, 3)
                tempstr = tempstr & tempstr1

            Case 55
                value = ScaleNum(value, 800, length)
                tempstr = Format(value, "")
                InsertDecimals(tempstr, 1)

            Case 59
                tempstr = Format(value, "")
                InsertDecimals(tempstr, 3)

            Case 60
                value = ScaleNum(value, 2560, length)
                tempstr = Format(value, "")

                InsertDecimals(tempstr, 1)

                If TempUnits = "m" Then
                    tempstr = tempstr & "mV"
                    TempUnits = ""
                End If

            Case 61
                value = valuebytes(0)
                value = value * 550 \ 256
                tempstr = Format(value, "")
                InsertDecimals(tempstr, 1)

                If Not TempUnits = " " Then tempstr = tempstr & Item.UnitsCode
                tempstr = tempstr & ","

                value = valuebytes(1)
                value = value * 550 \ 256
                tempstr1 = Format(value, "")
                InsertDecimals(tempstr1, 1)
                tempstr = tempstr & tempstr1

            Case 62
                value = valuebytes(0)
                value = value - 100
                tempstr = Format(value, "")

                If Not TempUnits = " " Then tempstr = tempstr & Item.UnitsCode
                tempstr = tempstr & ","

                value = valuebytes(1)
                value = value - 100
                tempstr = tempstr & Format(value, "")

            Case 63
                If value > 32767 Then
                    tempstr = "-"
                    value = 65536 - value
                End If

                tempstr1 = Format(value, "")
                InsertDecimals(tempstr1, 7)
                tempstr = tempstr & tempstr1

            Case 64
                If value > 32767 Then
                    tempstr = "-"
                    value = 65536 - value
                End If

                tempstr1 = Format(value, "")
                InsertDecimals(tempstr1, 1)
                tempstr = tempstr & tempstr1

            Case 65
                If value > 32767 Then
                    tempstr = "-"
                    value = 65536 - value
                End If

                tempstr1 = Format(value, "")
                InsertDecimals(tempstr1, 2)
                tempstr = tempstr & tempstr1

            Case 66
                tempstr = Format(value, "")

                tempstr = tempstr & equalsorcolon

                If value Then
                    Do Until value = 0
                        tempflag = value And 1
                        If tempflag Then
                            tempstr = tempstr & "1"
                        Else
                            tempstr = tempstr & "0"
                        End If
                        value = value \ 2
                    Loop
                Else
                    tempstr = tempstr & "0"
                End If

            Case 67
                If value > 32767 Then
                    tempstr = "-"
                    value = 65536 - value
                End If

                tempstr1 = Format(value, "")
                InsertDecimals(tempstr1, 0)
                tempstr = tempstr & tempstr1

            Case 68
                value = valuebytes(0) * 256 + valuebytes(1)
                If value > 32767 Then
                    tempstr = "-"
                    value = 65536 - value
                End If

                tempstr1 = Format(value, "")
                tempstr = tempstr & tempstr1

                'PROCESS FOR ADDED UNITS
                If Not TempUnits = " " Then tempstr = tempstr & Item.UnitsCode
                tempstr = tempstr & ","

                value = valuebytes(2) * 256 + valuebytes(3)
                If value > 32767 Then
                    tempstr = tempstr & "-"
                    value = 65536 - value
                End If

                tempstr1 = Format(value, "")
                tempstr = tempstr & tempstr1

            Case 69
                If length = 2 Then
                    value = ScaleNum(value, 1000, length)
                    tempstr = Format(value, "")
                    InsertDecimals(tempstr, 2)
                Else
                    value = ScaleNum(value, 100, length)
                    tempstr = Format(value, "")
                    InsertDecimals(tempstr, 1)
                End If

            Case 71
                If length = 4 Then
                    tempstr = Format(value, "")
                Else
                    tempstr = "???"
                End If

            Case 72
                If length = 4 Then
                    If value = 4294967295 Then
                        tempstr = "EMPTY"
                    Else
                        tempstr = Hex(value)

                        If value < 1024 Then
                            While tempstr.Length < 3
                                tempstr = "0" & tempstr
                            End While
                        Else
                            While tempstr.Length < 8
                                tempstr = "0" & tempstr
                            End While
                        End If

                        tempstr = "$" & tempstr
                    End If
                Else
                    tempstr = "???"
                End If

            Case 100
                tempstr = MachineHelpMessage

            Case 101
                tempstr = "?"

            Case Else
                tempstr = "?" & Format(value, "")
        End Select

        'ATTACH UNITS
        If Not TempUnits = "" Then tempstr = tempstr & TempUnits

        Return tempstr
    End Function

    'MULTIPLY A VALUE BY SCALE, ROUND, AND DIVIDE BY 256 FOR EACH BYTE OF LENGTH

    Private Function ScaleNum(ByVal value As Long, ByVal scale As Integer, ByVal length As Integer) As Long
        Dim index As Integer

        value = value * scale + scale \ 2
        For index = length To 1 Step -1
            value = value \ 256
        Next

        'LIMIT THE RESULT TO 65535
        If value > 65535 Then
            value = 65535
        End If

        Return value

    End Function

    'ADD DECIMAL POINTS ACCORDING TO THE CONTROLLER REQUESTS
    Private Sub InsertDecimals(ByRef Result As String, ByVal decimals As Integer)
        Dim numofdp As Integer     'UP TO SEVEN DECIMALS

        'TAKE ONLY ENDING THREE BITS
        'FIRST - ADD ANY REQUIRED ZEROS AT FRONT OF DIGITS TO SATISFY REQUIRED DIGITS
        'SECOND - ADD DECIMAL POINT

        numofdp = decimals And &H7
        If numofdp > 0 And numofdp < 4 Then
            While Not Len(Result) > numofdp
                Result = "0" & Result
            End While
            Result = Microsoft.VisualBasic.Left(Result, Result.Length - numofdp) & "." & Microsoft.VisualBasic.Right(Result, numofdp)
        ElseIf decimals = 7 Then
            Dim sixteenths As Double = Val(Result)
            sixteenths /= 16       'scaled by 16 because of 1/16 resolution
            Result = Format(sixteenths, "0.00")
        End If
    End Sub

End Module
