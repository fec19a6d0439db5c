''' <summary>
''' Reads a range of flash data from the PIC in fixed-size blocks and saves it, with parts of the
''' menu byte mirror, to text. CloneDataTXmessage builds the next request from CloneFetchState.
''' CloneDataReceived parses each reply, setting the address range and then advancing or stopping
''' that state, and the DoTheSave routines write the results out. CloneFetchState runs from 1 upward
''' as the number of the next block while blocks are read, becomes 100 when the range is done, and
''' takes 1002 to 1006 on an error. When no block is due, the request routine probes the top address
''' of four menu address groups instead.
''' </summary>
Module PGTclonedata
    ''' <summary>
    ''' Holds fetched bytes in address order from CloneAddrFirst. 1024 entries fit the largest
    ''' allowed range, since 999 bytes need 32 blocks of 32.
    ''' </summary>
    Public CloneData(1023) As Int32
    Public CloneFetchState As Int32 = 0
    Public NewCloneData(1023) As Int32
    ''' <summary>
    ''' Block size in bytes; it is sent in each read request and must match the length byte of each
    ''' reply.
    ''' </summary>
    Public OVERLOADFLASHBLOCKSIZE As Int32 = 32
    Public CloneAddrFirst As Int32
    Public CloneAddrLast As Int32
    Public CloneAddrCaldate As Int32
    Public CloneAddrHours As Int32
    Public CloneFileExists As String
    Public CloneFileHighlight As String
    Public CloneReportState As Boolean = False
    ''' <summary>
    ''' Together these walk the address groups in CloneDataTXmessage: the band CloneDataMaxTryAddr
    ''' falls in picks the group, and the flag ends the walk.
    ''' </summary>
    Public CloneDataMaxAllFetched As Boolean
    Public CloneDataMaxTryAddr As Int32


    ''' <summary>
    ''' Handles one received report. Characters become bytes 0 to 255, and a report of more than 65
    ''' characters would overflow rxBytes.
    ''' </summary>
    Public Sub CloneDataReceived(ByVal rx As String)
        Dim rxBytes(64) As Byte
        Dim loopindex, strlen, flashaddress As Int32
        strlen = rx.Length()
        For loopindex = 1 To strlen
            rxBytes(loopindex - 1) = Asc(rx(loopindex - 1))
        Next
        ' A type 9 reply carries big-endian 32-bit first and last addresses in bytes 3 to 10, then
        ' two 16-bit values; byte 2 below 2 gives state 1006.
        If rxBytes(0) = 9 And rxBytes(1) >= 13 Then 'ANSWER TO GETNEXTSPECAFTERXXX
            If rxBytes(2) < 2 Then
                CloneFetchState = 1006
            Else
                CloneAddrCaldate = rxBytes(11) * &H100 + rxBytes(12)
                CloneAddrHours = rxBytes(13) * &H100 + rxBytes(14)
                CloneAddrFirst = (((rxBytes(3) * &H100 + rxBytes(4)) * &H100 + rxBytes(5)) * &H100 + rxBytes(6))
                CloneAddrLast = (((rxBytes(7) * &H100 + rxBytes(8)) * &H100 + rxBytes(9)) * &H100 + rxBytes(10))
                ' An empty or reversed range gives 1002, and a span over 999 gives 1003 because it
                ' would not fit CloneData; otherwise block 1 is next.
                If CloneAddrFirst >= CloneAddrLast Then
                    CloneFetchState = 1002
                ElseIf CloneAddrLast - CloneAddrFirst > 999 Then
                    CloneFetchState = 1003
                Else
                    CloneFetchState = 1 : EZcalComms.EZCOMMSmessagetodisplay = "CLONEFETCH BEGUN"
                End If
            End If
        End If
        ' A block reply has its length in byte 1 and its data from byte 2. The data goes at offset
        ' (state-1)*32, so block 3 fills entries 64 to 95, and the state moves on to the next
        ' block. This relies on CloneFetchState holding the number of the block just requested.
        If rxBytes(0) = 53 Then '5 IN SECOND BYTE, FROM THE PIC
            If rxBytes(1) = OVERLOADFLASHBLOCKSIZE Then
                flashaddress = (CloneFetchState - 1) * OVERLOADFLASHBLOCKSIZE
                For loopindex = 1 To OVERLOADFLASHBLOCKSIZE
                    CloneData(flashaddress + loopindex - 1) = rxBytes(loopindex + 1)
                Next
                CloneFetchState += 1
            Else
                CloneFetchState = 1004
            End If
        End If
        ' Report &HB5 stops the fetch with state 1005.
        If rxBytes(0) = &HB5 Then
            CloneFetchState = 1005
        End If
    End Sub


    ''' <summary>
    ''' Returns the next message to send, or an empty string when nothing is due.
    ''' </summary>
    Function CloneDataTXmessage() As String
        Dim tryAddr, blockAddr As Int32
        Dim request As String
        If CloneFetchState > 0 And CloneFetchState < 100 Then
            blockAddr = CloneAddrFirst
            ' With first address 1000 and state 3 the request is for 1064. Once the address
            ' reaches CloneAddrLast, state 100 ends block reads and this same call moves on to the
            ' group probes.
            blockAddr += ((CloneFetchState - 1) * OVERLOADFLASHBLOCKSIZE) 'no zero byte
            If blockAddr >= CloneAddrLast Then
                CloneFetchState = 100
            Else 'send read sector msg
                request = "5"
                ' A read request is "5", then address bits 8-15, bits 0-7, the block size, and
                ' bits 16 and up. Hex address 12345 gives bytes 23, 45, 20, 01 (hex).
                request = request + Chr((blockAddr \ &H100) Mod &H100) + Chr(blockAddr Mod &H100)
                request = request + Chr(OVERLOADFLASHBLOCKSIZE)
                request = request + Chr((blockAddr \ &H10000))
                Return request
            End If
        End If

        'get max addr vars
        If Not CloneDataMaxAllFetched Then
            ' Each probe sends type 1 for one byte at the group base (0, 1000, 2000 or 3000) plus
            ' MaxFetchInGroup, and records that address in LastFetchAddr. The probe repeats on
            ' each call while CloneDataMaxTryAddr is not above that address. Once it is, the value
            ' jumps to the band end (100, 1100, 2100 or 3100) and the next group starts.
            If CloneDataMaxTryAddr < 100 Then
                tryAddr = 0 + MenuData.MaxFetchInGroup(0)
                If CloneDataMaxTryAddr <= tryAddr Then
                    CloneDataMaxTryAddr = tryAddr 'message sent to poke pic to fetch next addr
                    MenuData.LastFetchAddr = tryAddr 'server looks for timestamp here
                    request = Chr(1) + Chr((tryAddr \ &H100) Mod &H100) + Chr(tryAddr Mod &H100) + Chr(1)
                    Return request
                Else
                    CloneDataMaxTryAddr = 100
                End If
            ElseIf CloneDataMaxTryAddr < 1100 Then
                tryAddr = 1000 + MenuData.MaxFetchInGroup(10)
                If CloneDataMaxTryAddr <= tryAddr Then
                    CloneDataMaxTryAddr = tryAddr
                    MenuData.LastFetchAddr = tryAddr
                    request = Chr(1) + Chr((tryAddr \ &H100) Mod &H100) + Chr(tryAddr Mod &H100) + Chr(1)
                    Return request
                Else
                    CloneDataMaxTryAddr = 1100
                End If
            ElseIf CloneDataMaxTryAddr < 2100 Then
                tryAddr = 2000 + MenuData.MaxFetchInGroup(20)
                If CloneDataMaxTryAddr <= tryAddr Then
                    CloneDataMaxTryAddr = tryAddr
                    MenuData.LastFetchAddr = tryAddr
                    request = Chr(1) + Chr((tryAddr \ &H100) Mod &H100) + Chr(tryAddr Mod &H100) + Chr(1)
                    Return request
                Else
                    CloneDataMaxTryAddr = 2100
                End If
            ElseIf CloneDataMaxTryAddr < 3100 Then
                tryAddr = 3000 + MenuData.MaxFetchInGroup(30)
                If CloneDataMaxTryAddr <= tryAddr Then
                    CloneDataMaxTryAddr = tryAddr
                    MenuData.LastFetchAddr = tryAddr
                    request = Chr(1) + Chr((tryAddr \ &H100) Mod &H100) + Chr(tryAddr Mod &H100) + Chr(1)
                    Return request
                Else
                    CloneDataMaxTryAddr = 3100
                End If
            Else
                ' Past 3100 all groups are done, and later calls return empty unless a block fetch
                ' is running.
                CloneDataMaxAllFetched = True
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Writes one line per block: "$", the block address as 6 hex digits, "=", then the block's 32
    ''' bytes as two-digit hex. A first address of hex 1A00 starts "$001A00=". Bytes are taken from
    ''' CloneData in the order CloneDataReceived stored them, and "EOF" ends the list.
    ''' </summary>
    Public Sub DoTheSaveCloneData(ByVal filewrite As System.IO.StreamWriter)
        Dim blockAddr As Int32 = CloneAddrFirst : Dim dataIndex As Int32 = 0
        While blockAddr < CloneAddrLast
            Dim hexstr As String = Hex(blockAddr)
            While hexstr.Length < 6
                hexstr = "0" + hexstr
            End While
            hexstr = "$" + hexstr + "="
            For loopindex As Int32 = 1 To OVERLOADFLASHBLOCKSIZE
                If CloneData(dataIndex) < 16 Then hexstr += "0"
                hexstr += Hex(CloneData(dataIndex))
                dataIndex += 1
            Next
            filewrite.WriteLine(hexstr)
            blockAddr += OVERLOADFLASHBLOCKSIZE
        End While
        filewrite.WriteLine("EOF")
    End Sub

    ''' <summary>
    ''' Writes one "A&lt;address&gt;=&lt;value&gt;" line in decimal for each address from 2000 up,
    ''' as many as OriginalMaxFetchInGroup(20) counts; a count of 0 writes nothing.
    ''' </summary>
    Public Sub DoTheSaveCloneSetups(filewrite As IO.StreamWriter)
        Dim DealerSetupsAddr As Int32 = 2000
        For index As Int32 = 0 To MenuData.OriginalMaxFetchInGroup(20) - 1
            Dim temp As String = "A" + (DealerSetupsAddr + index).ToString + "=" + MenuData.AddrValue(DealerSetupsAddr + index).ToString
            filewrite.WriteLine(temp)
        Next
    End Sub

    ''' <summary>
    ''' Uses the same line format for groups 1000, 0, 3000 and 3500, in that order. Each group's
    ''' count is OriginalMaxFetchInGroup at its base divided by 100.
    ''' </summary>
    Public Sub DoTheSaveCloneAdjustments(filewrite As IO.StreamWriter)
        Dim DealerValuesAddr As Int32 = 1000
        For index As Int32 = 0 To MenuData.OriginalMaxFetchInGroup(10) - 1
            Dim temp As String = "A" + (DealerValuesAddr + index).ToString + "=" + MenuData.AddrValue(DealerValuesAddr + index).ToString
            filewrite.WriteLine(temp)
        Next

        DealerValuesAddr = 0
        For index As Int32 = 0 To MenuData.OriginalMaxFetchInGroup(0) - 1
            Dim temp As String = "A" + (DealerValuesAddr + index).ToString + "=" + MenuData.AddrValue(DealerValuesAddr + index).ToString
            filewrite.WriteLine(temp)
        Next

        DealerValuesAddr = 3000
        For index As Int32 = 0 To MenuData.OriginalMaxFetchInGroup(30) - 1
            Dim temp As String = "A" + (DealerValuesAddr + index).ToString + "=" + MenuData.AddrValue(DealerValuesAddr + index).ToString
            filewrite.WriteLine(temp)
        Next

        DealerValuesAddr = 3500
        For index As Int32 = 0 To MenuData.OriginalMaxFetchInGroup(35) - 1
            Dim temp As String = "A" + (DealerValuesAddr + index).ToString + "=" + MenuData.AddrValue(DealerValuesAddr + index).ToString
            filewrite.WriteLine(temp)
        Next
    End Sub
End Module
