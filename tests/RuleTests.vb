Imports System.IO
Imports GenericHid

''' <summary>Rules the device jobs rest on: the reply CRC check, the display codes and the menu file's header checks.</summary>
Public Class RuleTests
    <Fact>
    Public Sub CrcCheckTellsWhichByteIsWrong()
        Dim message As String = Chr(1) & Chr(7) & Chr(208) & Chr(1)
        ' AddCrc must lengthen message in place to six characters, since the lines below index
        ' characters 4 and 5.
        EZcalComms.AddCrc(message)
        Assert.Equal(0, EZcalComms.CheckCrc(message))
        ' CheckCrc returns 0 for the good message and 1 for the two-character string. It returns 2
        ' or 3 when one bit of the first or the second added byte is flipped.
        Assert.Equal(1, EZcalComms.CheckCrc("AB"))
        Assert.Equal(2, EZcalComms.CheckCrc(message.Substring(0, 4) & Chr(Asc(message(4)) Xor 1) & message(5)))
        Assert.Equal(3, EZcalComms.CheckCrc(message.Substring(0, 5) & Chr(Asc(message(5)) Xor 1)))
    End Sub

    <Fact>
    Public Sub DisplayCodesFormatTheValue()
        ' The only difference between the 5.0 and 50 cases below is the item address, 0 or 50; the
        ' values 400 above those addresses are set here to 1 and 0.
        MenuData.AddrValue(400) = 1
        MenuData.AddrValue(450) = 0
        Dim text As Func(Of Integer, Integer, Integer, String) = Function(display, address, value) PGTmenus.GetTextOfValue(New ShortMenuItem With {.DisplayCode = display, .AddrStart = address, .UnitsCode = ""}, value, Nothing, 1)
        ' Display code 13 splits 33, hex 21, into its two digits as 2/1.
        Assert.Equal({"33", "2/1", "5.0", "50", "25"}, {text(9, 0, 33), text(13, 0, 33), text(14, 0, 50), text(14, 50, 50), text(50, 50, 5)})
    End Sub

    <Fact>
    Public Sub CloneFetchStoresEveryBlockOfItsRangeAndStopsOnAnErrorReply()
        ' Range 1000h..13E3h: 995 bytes, read as 32 blocks of 32.
        PGTclonedata.CloneDataReceived(Chr(9) & Chr(13) & Chr(2) & Chr(0) & Chr(0) & Chr(&H10) & Chr(0) & Chr(0) & Chr(0) & Chr(&H13) & Chr(&HE3) & Chr(4) & Chr(&H10) & Chr(4) & Chr(&H13))
        ' The header reply moves the fetch to state 1, and each 32-byte block reply adds one, so
        ' 32 blocks end at 33.
        Assert.Equal(1, PGTclonedata.CloneFetchState)
        For block As Integer = 1 To 32
            PGTclonedata.CloneDataReceived(Chr(&H35) & Chr(32) & New String(Chr(block), 32))
        Next
        Assert.Equal(33, PGTclonedata.CloneFetchState)
        Dim saved As New IO.MemoryStream()
        Using writer As New IO.StreamWriter(saved)
            PGTclonedata.DoTheSaveCloneData(writer)
        End Using
        Dim lines As String() = Text.Encoding.UTF8.GetString(saved.ToArray()).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        ' Block 32, filled with Chr(32), gives 32 bytes of hex 20 on the line for 13E0h, the last
        ' one, followed by EOF.
        Assert.Equal({"$0013E0=" & String.Concat(Enumerable.Repeat("20", 32)), "EOF"}, lines.Skip(31))
        PGTclonedata.CloneFetchState = 5
        PGTclonedata.CloneDataReceived(Chr(&HB5) & Chr(1))
        ' An error reply in state 5 is expected to leave 1005, the state plus 1000.
        Assert.Equal(1005, PGTclonedata.CloneFetchState)
        ' Reset so that other tests do not see a fetch in progress.
        PGTclonedata.CloneFetchState = 0
    End Sub

    <Fact>
    Public Sub MenuFetchAsksForFarItemsAndForEachMissingMessage()
        MenuData.MenuNumber = 2001
        MenuData.MenuFetchState = 1
        ' 2001 is hex 7D1, so the menu number appears as the bytes 7 and D1h after the first byte.
        Assert.Equal(Chr(&H1F) & Chr(7) & Chr(&HD1), PGTmenus.SetupFromController())
        ' After a fetch every message slot is empty; message 0 comes back as "?" text.
        For i As Integer = 1 To MenuData.MaximumMessages
            MenuData.MenuMessages(i) = ""
        Next
        MenuData.FetchMissingMessage = 0
        PGTmenus.StoreAMessage(0, "?0")
        PGTclonedata.CloneDataMaxAllFetched = True
        MenuData.FetchGroup = 101
        MenuData.FetchCurrent = False
        If FrmMain.ElapsedTimer Is Nothing Then FrmMain.ElapsedTimer = Diagnostics.Stopwatch.StartNew()
        ' Message 1 is the first empty slot once message 0 has been stored, and the request ends
        ' in its number as the two bytes 0 and 1.
        Assert.Equal(" " & Chr(0) & Chr(1), PGTmenus.DataFetchOngoing())
        EZcalComms.NewEZCOMMSstate = 0
    End Sub

    <Fact>
    Public Sub MenuFileHeaderIsChecked()
        Dim file As String = Path.Combine(Path.GetTempPath(), "rule-" & Guid.NewGuid().ToString("N") & ".EZPGT")
        Dim cases As New Dictionary(Of String, Integer) From {
            {"[COMMENTS]" & vbCrLf & "MENUCSUM=77" & vbCrLf & "MENUCOUNT=38", 0},
            {"[COMMENTS]" & vbCrLf & "[MENUFAIL]", 110},
            {"[DIAGNOSTICS]" & vbCrLf & "MENUCOUNT=38", 111},
            {"[COMMENTS]", 111},
            {"[COMMENTS]" & vbCrLf & "MENUCOUNT=0", 112},
            {"[COMMENTS]" & vbCrLf & "MENUCOUNT=2001", 112}}
        Using program As New Session(adapters:=Nothing)
            ' A MENUCOUNT of 38 passes, while 0 and 2001 both give 112. A missing MENUCOUNT gives
            ' 111, and a [MENUFAIL] line gives 110.
            For Each c As KeyValuePair(Of String, Integer) In cases
                IO.File.WriteAllText(file, c.Key & vbCrLf)
                MenuData.PGTfullfilename = file
                Assert.Equal(c.Value, program.Ui(Function() PGTmenus.FetchLastMenuFromFile(file)))
            Next
            ' The checksum is 77 after the loop; only the first case holds a MENUCSUM line.
            Assert.Equal(77, MenuData.FileMenuChecksum)
            IO.File.Delete(file)
            ' A missing file gives 108.
            Assert.Equal(108, program.Ui(Function() PGTmenus.FetchLastMenuFromFile(file)))
        End Using
        IO.File.Delete(file)
    End Sub
End Class
