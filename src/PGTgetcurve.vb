''' <summary>
''' Fetches a pressure curve from the controller one height at a time, 0% to 100%, and saves it to
''' or loads it from a comma-separated text file. GetCurveFetchOngoing builds each request from
''' GETCURVEheight and GETCURVEstate. GetCurveReplyOngoing interprets each reply against
''' EZcalComms.MostRecentTransmitted and advances that state, so the two calls alternate. Results
''' land in GetCurvePressure by height, with up to 30 flagged sample points per curve.
''' ReadTheGetCurveFile parses the layout GetCurveSaveFile writes.
''' </summary>
Module PGTgetcurve
    Public GETCURVEpending As Boolean
    Public GETCURVEheight As Integer
    Public GETCURVEfailure As Integer
    Public GETCURVEstate As Integer
    Public GETCURVEheightcompleted As Integer
    Public GetCurveViewFlag As Boolean
    Public HeightDrawnSoFar As Integer
    Public DeltasAreUpdated As Boolean
    Public GETCURVEfilepath As String
    Public GETCURVEfilename As String
    Public FenbedexGetCurve As Boolean
    Public Const MAXGETCURVESAMPLES As Integer = 30
    ''' <summary>
    ''' Controller address of the height-by-height record; 1900 is sent as the bytes 7 and 108 (7 ×
    ''' 256 + 108).
    ''' </summary>
    Private Const HeightByHeightAddr As Integer = 1900
    ''' <summary>
    ''' A 15-byte record is the height byte, five 2-byte pressures and four sample flags; the
    ''' 17-byte form adds one more 2-byte pressure, stored in row 7.
    ''' </summary>
    Private Const HeightByHeightLengthDefault As Integer = 15
    Private Const HeightByHeightLengthFenbedex As Integer = 17
    Private HeightByHeightLength As Integer
    Public GetCurveSaveFlag As Boolean = False
    Public GETCURVEdragdropflag As Boolean = False
    ''' <summary>
    ''' Rows by height 0 to 100: row 0 dynamic, rows 1 to 4 loaded up, empty up, loaded down and
    ''' empty down, rows 5 and 6 deltas, row 7 the extra pressure of 17-byte records.
    ''' </summary>
    Public GetCurvePressure(7, 100) As Integer
    Public GetCurveSampleH(4, MAXGETCURVESAMPLES) As Integer
    Public GetCurveSampleP(4, MAXGETCURVESAMPLES) As Integer
    Private SamplesIndex(4) As Integer

    ''' <summary>
    ''' Returns the next request, or an empty string once a failure code is set or the height passes
    ''' 100. A negative height starts a fetch: it writes 255 to address 1900, clears the tables and
    ''' tries the 17-byte record first. Otherwise state 1 writes the current height to 1900 and
    ''' state 2 reads HeightByHeightLength bytes back.
    ''' </summary>
    Public Function GetCurveFetchOngoing() As String
        If GETCURVEfailure > 0 Then
            Return ""
        Else
            Dim request As String = ""
            If Not (GETCURVEheight > 100) Then
                If GETCURVEheight < 0 Then
                    GETCURVEstate = 1
                    request = Chr(2) & Chr(HeightByHeightAddr \ 256) & Chr(HeightByHeightAddr Mod 256) & Chr(1) & Chr(255)
                    GetCurveInitialize()
                    HeightByHeightLength = HeightByHeightLengthFenbedex
                Else
                    If GETCURVEstate = 1 Then request = Chr(2) & Chr(HeightByHeightAddr \ 256) & Chr(HeightByHeightAddr Mod 256) & Chr(1) & Chr(GETCURVEheight)
                    ' Command 1 reads from 7 × 256 + 108 = 1900, the address just written.
                    If GETCURVEstate = 2 Then request = Chr(1) & Chr(7) & Chr(108) & Chr(HeightByHeightLength)
                End If
                Return request
            Else
                Return ""
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns 1 when the reply belongs to the curve exchange, otherwise 0, including on code 130.
    ''' Command, address and length come from the last transmitted request, not from the reply;
    ''' address stays -1 for commands other than 1 and 2.
    ''' </summary>
    Public Function GetCurveReplyOngoing(reply As String) As Integer
        Dim result As Integer
        Dim replyBytes(64) As Integer
        Dim index, command, replyCode, address, length, pressure As Integer
        For index = 1 To reply.Length
            replyBytes(index - 1) = Asc(reply(index - 1))
        Next
        command = Asc(EZcalComms.MostRecentTransmitted(0))
        replyCode = replyBytes(0)
        address = -1
        length = 0
        If command = 1 Or command = 2 Then
            address = Asc(EZcalComms.MostRecentTransmitted(1)) * 256 + Asc(EZcalComms.MostRecentTransmitted(2))
            length = Asc(EZcalComms.MostRecentTransmitted(3))
        End If
        ' A 130 to a height write, whether the 255 start or a height, sets failure 2011, after
        ' which GetCurveFetchOngoing returns nothing.
        If replyCode = 130 Then
            If address = HeightByHeightAddr And length = 1 Then GETCURVEfailure = 2011
            result = 0
        Else
            ' A 129 to the 17-byte read falls back to 15 bytes; the state stays 2, so the next
            ' request repeats the read at the shorter length.
            If replyCode = 129 Then
                If address = HeightByHeightAddr And length = HeightByHeightLengthFenbedex Then
                    HeightByHeightLength = HeightByHeightLengthDefault
                    result = 1
                    Return result
                End If
            End If
            ' This flag is set before the record is parsed below, so the row 7 pressure is taken
            ' only from an accepted 17-byte read.
            If replyCode = 1 Then
                If address = HeightByHeightAddr And length = HeightByHeightLengthFenbedex Then
                    FenbedexGetCurve = True
                Else
                    FenbedexGetCurve = False
                End If
            End If
            ' After the 255 start is acknowledged, height becomes 0 and the state stays 1, so
            ' height 0 is written next; after a height write, state 2 reads the record.
            If replyCode = 2 And address = HeightByHeightAddr And length = 1 Then
                If GETCURVEheight < 0 Then
                    GETCURVEheight = 0
                Else
                    GETCURVEstate = 2
                End If
                result = 1
            ElseIf replyBytes(0) = 1 And replyBytes(1) = HeightByHeightLength And address = HeightByHeightAddr Then
                ' A record for another height is ignored and the state stays 2, so the same read
                ' is requested again.
                If replyBytes(2) = GETCURVEheight Then
                    ' Pressures are big-endian pairs: bytes 1 and 44 give 1 × 256 + 44 = 300.
                    pressure = replyBytes(3) * 256 + replyBytes(4)
                    GetCurvePressure(0, GETCURVEheight) = pressure
                    pressure = replyBytes(5) * 256 + replyBytes(6)
                    GetCurvePressure(1, GETCURVEheight) = pressure
                    pressure = replyBytes(7) * 256 + replyBytes(8)
                    GetCurvePressure(2, GETCURVEheight) = pressure
                    pressure = replyBytes(9) * 256 + replyBytes(10)
                    GetCurvePressure(3, GETCURVEheight) = pressure
                    pressure = replyBytes(11) * 256 + replyBytes(12)
                    GetCurvePressure(4, GETCURVEheight) = pressure
                    ' Samples come after rows 1 to 4 are filled, because StoreSample copies the
                    ' current height's pressure.
                    StoreSample(1, replyBytes(13))
                    StoreSample(2, replyBytes(14))
                    StoreSample(3, replyBytes(15))
                    StoreSample(4, replyBytes(16))
                    If FenbedexGetCurve And length = HeightByHeightLengthFenbedex Then
                        pressure = replyBytes(17) * 256 + replyBytes(18)
                        GetCurvePressure(7, GETCURVEheight) = pressure
                    End If
                    ' State 1 makes the next request write the new height; after 100 the height is
                    ' 101 and fetching stops.
                    GETCURVEheightcompleted = GETCURVEheight
                    GETCURVEheight = GETCURVEheight + 1
                    GETCURVEstate = 1
                End If
                result = 1
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Stores the current height and that curve's pressure when the flag is 1 to 254; 0 and 255
    ''' store nothing, and points past the 30th are dropped.
    ''' </summary>
    Private Sub StoreSample(index As Integer, sampleflag As Integer)
        If sampleflag > 0 And sampleflag < 255 Then
            If SamplesIndex(index) < MAXGETCURVESAMPLES Then
                SamplesIndex(index) += 1
                GetCurveSampleH(index, SamplesIndex(index)) = GETCURVEheight
                GetCurveSampleP(index, SamplesIndex(index)) = GetCurvePressure(index, GETCURVEheight)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes two PGT= lines, a header whose columns depend on FenbedexGetCurve, 101 rows from 0%
    ''' to 100%, then the four sample lists as height%,pressure lines, and clone data when its fetch
    ''' state is 100.
    ''' </summary>
    Public Sub GetCurveSaveFile(filewrite As System.IO.StreamWriter)
        filewrite.WriteLine("PGT=" & MenuData.MachineCodeMpart)
        filewrite.WriteLine("PGT=" & MenuData.MachineCodeVpart)
        filewrite.WriteLine("")
        filewrite.WriteLine("EZPGT GETCURVE HbyH")
        If FenbedexGetCurve Then
            filewrite.WriteLine("HEIGHT,DYNAMIC LOADED,DYNAMIC EMPTY,LOADED UP,EMPTY UP,LOADED DOWN,EMPTY DOWN")
        Else
            filewrite.WriteLine("HEIGHT,DYNAMIC,LOADED UP,EMPTY UP,LOADED DOWN,EMPTY DOWN")
        End If
        Dim index As Integer
        Dim sample As Integer
        Dim line As String
        For index = 0 To 100
            line = index.ToString() & "%,"
            line = line & GetCurvePressure(0, index).ToString() & ","
            ' Row 7 goes second, matching the DYNAMIC EMPTY header column.
            If FenbedexGetCurve Then line = line & GetCurvePressure(7, index).ToString() & ","
            line = line & GetCurvePressure(1, index).ToString() & ","
            line = line & GetCurvePressure(2, index).ToString() & ","
            line = line & GetCurvePressure(3, index).ToString() & ","
            line &= GetCurvePressure(4, index).ToString()
            filewrite.WriteLine(line)
        Next
        For index = 1 To 4
            filewrite.WriteLine("")
            Select Case index
                Case 1
                    filewrite.WriteLine("Loaded Up Samples")
                Case 2
                    filewrite.WriteLine("Empty Up Samples")
                Case 3
                    filewrite.WriteLine("Loaded Down Samples")
                Case 4
                    filewrite.WriteLine("Empty Down Samples")
            End Select
            If SamplesIndex(index) > 0 Then
                For sample = 1 To SamplesIndex(index)
                    line = GetCurveSampleH(index, sample).ToString() & "%," & GetCurveSampleP(index, sample).ToString()
                    filewrite.WriteLine(line)
                Next
            End If
        Next
        If PGTclonedata.CloneFetchState = 100 Then
            filewrite.WriteLine("")
            line = "CLONEDATA START=$" & Hex(PGTclonedata.CloneAddrFirst) & ", END=$" & Hex(PGTclonedata.CloneAddrLast)
            filewrite.WriteLine(line)
            PGTclonedata.DoTheSaveCloneData(filewrite)
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 on success, or a code with FrmMessagePopupText set: 2001 open failure, 2006 wrong
    ''' field count, 2002 pressure outside 0 to 65535, 2004 sample line without "%,", 2005 too many
    ''' samples or a height without data.
    ''' </summary>
    Public Function ReadTheGetCurveFile() As Integer
        Dim reader As System.IO.StreamReader
        Dim line As String
        Dim lineNumber As Integer
        Dim fileMpart, fileVpart As String
        Dim sampleSection, height, column, valueCount, value, samplePressure As Integer
        Dim prefix As String
        Dim fields(6) As String
        Try
            reader = My.Computer.FileSystem.OpenTextFileReader(GETCURVEfilename)
        Catch ex As Exception
            MenuData.FrmMessagePopupText = "GETCURVE FILE FAILURE!" & vbCrLf & GETCURVEfilename
            Return 2001
        End Try
        GetCurveInitialize()
        lineNumber = 0
        valueCount = 0
        height = 0
        fileMpart = ""
        fileVpart = ""
        sampleSection = 0
        While Not reader.EndOfStream
            line = reader.ReadLine()
            lineNumber = lineNumber + 1
            ' Substring(4) drops only "PGT=", so the stored part keeps its leading M or V.
            If line.StartsWith("PGT=M") Then fileMpart = line.Substring(4)
            If line.StartsWith("PGT=V") Then fileVpart = line.Substring(4)
            ' The header must precede the data rows, since each row's column layout is chosen from
            ' this flag.
            If line.Contains("DYNAMIC LOADED,DYNAMIC EMPTY") Then FenbedexGetCurve = True
            If line.ToUpper() = "LOADED UP SAMPLES" Then
                sampleSection = 1
            ElseIf line.ToUpper() = "EMPTY UP SAMPLES" Then
                sampleSection = 2
            ElseIf line.ToUpper() = "LOADED DOWN SAMPLES" Then
                sampleSection = 3
            ElseIf line.ToUpper() = "EMPTY DOWN SAMPLES" Then
                sampleSection = 4
            ElseIf line.ToUpper().StartsWith("CLONEDATA") Then
                sampleSection = 0
            ElseIf sampleSection = 0 Then
                prefix = height.ToString() & "%,"
                If line.StartsWith(prefix) Then
                    line = line.Substring(prefix.Length)
                    column = 0
                    ' Spaces also split fields, so "1, 2" leaves the second field empty and is
                    ' rejected with 2006.
                    ParseString(line, fields)
                    If FenbedexGetCurve Then
                        ' A non-empty fields(6) means an extra column, since ParseString collects
                        ' all text past the sixth separator there.
                        If fields(6) <> "" Or fields(0) = "" Or fields(1) = "" Or fields(2) = "" Or fields(3) = "" Or fields(4) = "" Or fields(5) = "" Then
                            MenuData.FrmMessagePopupText = "GETCURVE INVALID PRESSURES ON LINE " & lineNumber.ToString() & vbCrLf & line & vbCrLf & GETCURVEfilename
                            reader.Close()
                            Return 2006
                        End If
                        While column < 6
                            value = CInt(Val(fields(column)))
                            If value < 0 Or value > 65535 Then
                                MenuData.FrmMessagePopupText = "GETCURVE INVALID PRESSURE ON LINE " & lineNumber.ToString() & vbCrLf & line & vbCrLf & GETCURVEfilename
                                reader.Close()
                                Return 2002
                            End If
                            If column = 0 Then GetCurvePressure(0, height) = value
                            If column = 1 Then GetCurvePressure(7, height) = value
                            If column = 2 Then GetCurvePressure(1, height) = value
                            If column = 3 Then GetCurvePressure(2, height) = value
                            If column = 4 Then GetCurvePressure(3, height) = value
                            If column = 5 Then GetCurvePressure(4, height) = value
                            column = column + 1
                            valueCount = valueCount + 1
                        End While
                    Else
                        If fields(5) <> "" Or fields(0) = "" Or fields(1) = "" Or fields(2) = "" Or fields(3) = "" Or fields(4) = "" Then
                            MenuData.FrmMessagePopupText = "GETCURVE INVALID PRESSURES ON LINE " & lineNumber.ToString() & vbCrLf & line & vbCrLf & GETCURVEfilename
                            reader.Close()
                            Return 2006
                        End If
                        While column < 5
                            value = CInt(Val(fields(column)))
                            If value < 0 Or value > 65535 Then
                                MenuData.FrmMessagePopupText = "GETCURVE INVALID PRESSURE ON LINE " & lineNumber.ToString() & vbCrLf & line & vbCrLf & GETCURVEfilename
                                reader.Close()
                                Return 2002
                            End If
                            GetCurvePressure(column, height) = value
                            column = column + 1
                            valueCount = valueCount + 1
                        End While
                    End If
                    height = height + 1
                End If
            Else
                ' Val stops at the "%", giving the height; samples outside 0 to 100 or 0 to 65535
                ' are skipped without error.
                If line <> "" And sampleSection >= 1 And sampleSection <= 4 Then
                    value = line.IndexOf("%,")
                    If value > 0 Then
                        height = CInt(Val(line))
                        samplePressure = CInt(Val(line.Substring(value + 2)))
                        If height >= 0 And height <= 100 And samplePressure >= 0 And samplePressure <= 65535 Then
                            SamplesIndex(sampleSection) += 1
                            If SamplesIndex(sampleSection) > MAXGETCURVESAMPLES Then
                                MenuData.FrmMessagePopupText = "GETCURVE TOO MANY SAMPLE POINTS ON LINE " & lineNumber.ToString() & vbCrLf & line & vbCrLf & GETCURVEfilename
                                reader.Close()
                                Return 2005
                            End If
                            GetCurveSampleH(sampleSection, SamplesIndex(sampleSection)) = height
                            GetCurveSampleP(sampleSection, SamplesIndex(sampleSection)) = samplePressure
                        End If
                    Else
                        MenuData.FrmMessagePopupText = "GETCURVE MISSING SAMPLE DATA ON LINE " & lineNumber.ToString() & vbCrLf & line & vbCrLf & GETCURVEfilename
                        reader.Close()
                        Return 2004
                    End If
                End If
            End If
        End While
        reader.Close()
        ' Rows 1 to 4 start at -1 from GetCurveInitialize, so a height whose row never matched
        ' fails here.
        For height = 0 To 100
            If GetCurvePressure(0, height) < 0 Or GetCurvePressure(1, height) < 0 Or GetCurvePressure(2, height) < 0 Or GetCurvePressure(3, height) < 0 Or GetCurvePressure(4, height) < 0 Then
                MenuData.FrmMessagePopupText = "GETCURVE MISSING DATA FOR HEIGHT " & height.ToString() & vbCrLf & GETCURVEfilename
                Return 2005
            End If
        Next
        GETCURVEheightcompleted = 100
        Return 0
    End Function

    ''' <summary>
    ''' Sets rows 1 to 7 and every sample slot to -1, zeroes the sample counts, sets the completed
    ''' height to -1 and clears the 17-byte flag; row 0 is left as it is.
    ''' </summary>
    Public Sub GetCurveInitialize()
        Dim height As Integer
        For height = 0 To 100
            GetCurvePressure(1, height) = -1
            GetCurvePressure(2, height) = -1
            GetCurvePressure(3, height) = -1
            GetCurvePressure(4, height) = -1
            GetCurvePressure(5, height) = -1
            GetCurvePressure(6, height) = -1
            GetCurvePressure(7, height) = -1
        Next
        Dim sample As Integer
        For sample = 1 To MAXGETCURVESAMPLES
            GetCurveSampleH(1, sample) = -1
            GetCurveSampleH(2, sample) = -1
            GetCurveSampleH(3, sample) = -1
            GetCurveSampleH(4, sample) = -1
            GetCurveSampleP(1, sample) = -1
            GetCurveSampleP(2, sample) = -1
            GetCurveSampleP(3, sample) = -1
            GetCurveSampleP(4, sample) = -1
        Next
        SamplesIndex(1) = 0
        SamplesIndex(2) = 0
        SamplesIndex(3) = 0
        SamplesIndex(4) = 0
        GETCURVEheightcompleted = -1
        FenbedexGetCurve = False
    End Sub

    ''' <summary>
    ''' Row 5 is loaded up minus empty up and row 6 is loaded down minus empty down, floored at 0:
    ''' 500 and 320 give 180, 300 and 320 give 0.
    ''' </summary>
    Public Sub GetCurveCalculateDeltas()
        Dim height As Integer
        For height = 0 To 100
            Dim delta As Integer = GetCurvePressure(1, height) - GetCurvePressure(2, height)
            If delta < 0 Then delta = 0
            GetCurvePressure(5, height) = delta
            delta = GetCurvePressure(3, height) - GetCurvePressure(4, height)
            If delta < 0 Then delta = 0
            GetCurvePressure(6, height) = delta
        Next
    End Sub

    ''' <summary>
    ''' Splits on commas and spaces outside double quotes, keeping the quote characters; adjacent
    ''' separators leave empty fields, and in the last slot further separators are dropped while the
    ''' text is appended.
    ''' </summary>
    Public Sub ParseString(ln As String, arguments() As String)
        Dim index, argumentIndex, inQuotes As Integer
        For index = arguments.GetLowerBound(0) To arguments.GetUpperBound(0)
            arguments(index) = ""
        Next
        inQuotes = 0
        argumentIndex = 0
        For index = 1 To Len(ln)
            If inQuotes = 0 And (Mid(ln, index, 1) = "," Or Mid(ln, index, 1) = " ") Then
                If argumentIndex < arguments.GetUpperBound(0) Then argumentIndex = argumentIndex + 1
            Else
                arguments(argumentIndex) = arguments(argumentIndex) & Mid(ln, index, 1)
                If Mid(ln, index, 1) = """" Then inQuotes = 1 - inQuotes
            End If
        Next
    End Sub
End Module
