' STAND-IN for the PGT controller that sits behind an EZcal Max (or EZcal Pro) adapter. It answers
' each request of the adapter protocol (shared/device-protocol.md) from its own state: the menu
' tree, messages, memory, LCD screens, access level and curve that controller.txt gives it.
Imports System.IO
Imports System.Text

Public Class Controller

    Private Class Item
        Public Depth, Special, Display, Change, Lookup, Address, Length As Integer
        Public Name As String
        Public Units As Byte
        Public Top, Bottom, Left, Right, Esc, Enter As Integer
    End Class

    Private Const FirstNameMessage As Integer = 16
    Private Const CurveAddress As Integer = 1900
    Private Const CurveRecordLength As Integer = 17

    Private ReadOnly Items As New List(Of Item)
    Private ReadOnly Messages As New Dictionary(Of Integer, String)
    Private ReadOnly Helps As New Dictionary(Of Integer, Tuple(Of Integer, String))
    Private ReadOnly Exists(10099) As Boolean
    Private ReadOnly Memory(10099) As Byte
    Private ReadOnly Live As New Dictionary(Of Integer, Integer())
    Private ReadOnly Screens As New List(Of String())
    Private DcScreen As String() = {"", ""}
    Private ReadOnly Codes As New Dictionary(Of String, Integer)
    Private ReadOnly Curves As New Dictionary(Of Integer, SortedList(Of Integer, Double))
    Private ReadOnly Targets As New Dictionary(Of Integer, List(Of Integer))
    Private ReadOnly Flash As New Dictionary(Of Integer, Byte)
    Private ReadOnly Started As Date = Date.Now
    Private Machine, Software, FlashCode, HelpCode, AdapterVersion As Integer
    Private AccessLevel As Integer = 3
    Private CloneFirst, CloneLast, CaldateAddress, HoursAddress As Integer
    Private Screen, Cursor, CurveHeight As Integer
    Private ReadOnly CodeDigits(3) As Integer
    Private CodeEntry, DisplayMode As Boolean
    Private SpeedCode As Byte = &H60
    Private MenuChecksum As Integer

    Public Sub New(ByVal contentFile As String)
        For Each raw As String In File.ReadAllLines(contentFile)
            Dim line As String = raw.Trim()
            If line = "" OrElse line.StartsWith("#") Then Continue For
            Dim keyword As String = line.Split(" "c)(0)
            Dim rest As String = line.Substring(keyword.Length).Trim()
            Dim f As String() = rest.Split("|"c)
            Dim n As Integer() = rest.Split(" "c).Select(Function(s) If(Integer.TryParse(s, 0), CInt(s), 0)).ToArray()
            Select Case keyword
                Case "MACHINE" : Machine = n(0) : Software = n(1)
                Case "STATUS" : FlashCode = n(0) : HelpCode = n(1)
                Case "ADAPTER" : AdapterVersion = n(0)
                Case "ACCESS" : AccessLevel = n(0)
                Case "GROUP"
                    For a As Integer = n(0) To n(0) + n(1) - 1
                        Exists(a) = True
                    Next
                Case "MEM"
                    For i As Integer = 1 To n.Length - 1
                        Memory(n(0) + i - 1) = CByte(n(i))
                    Next
                Case "LIVE" : Live(n(0)) = {n(1), n(2)}
                Case "MENU"
                    Dim it As New Item With {.Depth = CInt(f(0)), .Name = f(1), .Address = -1}
                    If f.Length > 8 Then
                        it.Special = CInt(f(2)) : it.Display = CInt(f(3)) : it.Change = CInt(f(5))
                        it.Lookup = CInt(f(6)) : it.Address = CInt(f(7)) : it.Length = CInt(f(8))
                        If f(4) <> "" Then it.Units = CByte(AscW(f(4)(0)))
                    End If
                    Items.Add(it)
                Case "MSG" : Messages(CInt(f(0))) = f(1)
                Case "HELP" : Helps(CInt(f(0))) = Tuple.Create(CInt(f(1)), f(2))
                Case "SCREEN" : Screens.Add(f)
                Case "DCSCREEN" : DcScreen = f
                Case "CODE" : Codes(f(0)) = CInt(f(1))
                Case "CURVE"
                    Dim points As New SortedList(Of Integer, Double)
                    For Each p As String In f(1).Split(" "c)
                        points(CInt(p.Split(":"c)(0))) = Double.Parse(p.Split(":"c)(1), Globalization.CultureInfo.InvariantCulture)
                    Next
                    Curves(CInt(f(0))) = points
                Case "TARGET" : Targets(CInt(f(0))) = f(1).Split(" "c).Select(Function(s) CInt(s)).ToList()
                Case "CLONE" : CloneFirst = n(0) : CloneLast = n(1) : CaldateAddress = n(2) : HoursAddress = n(3)
            End Select
        Next
        LinkTheMenu()
    End Sub

    ''' <summary>Numbers the items 1, 2, ... and links each to its siblings (wrapping), parent and first child.</summary>
    Private Sub LinkTheMenu()
        Dim parents(20) As Integer
        Dim children As New Dictionary(Of Integer, List(Of Integer))
        For i As Integer = 0 To Items.Count - 1
            Dim it As Item = Items(i)
            Dim number As Integer = i + 1
            parents(it.Depth + 1) = number
            Dim parent As Integer = If(it.Depth = 0, 0, parents(it.Depth))
            If Not children.ContainsKey(parent) Then children(parent) = New List(Of Integer)
            children(parent).Add(number)
            it.Esc = parent
            it.Bottom = FirstNameMessage + i
            Messages(it.Bottom) = it.Name
            If it.Display = 30 Or it.Display = 100 Or it.Display = 101 Then it.Top = it.Bottom
        Next
        For Each family As KeyValuePair(Of Integer, List(Of Integer)) In children
            Dim list As List(Of Integer) = family.Value
            If family.Key > 0 Then Items(family.Key - 1).Enter = list(0)
            For k As Integer = 0 To list.Count - 1
                Items(list(k) - 1).Right = list((k + 1) Mod list.Count)
                Items(list(k) - 1).Left = list((k + list.Count - 1) Mod list.Count)
            Next
        Next
        Dim all As New List(Of Byte)
        For number As Integer = 1 To Items.Count
            all.AddRange(ItemData(number))
        Next
        MenuChecksum = Crc(all.ToArray(), all.Count)
    End Sub

    Private Function ItemData(ByVal number As Integer) As Byte()
        Dim it As Item = Items(number - 1)
        Dim address As Integer = If(it.Address < 0, &HFFFF, it.Address)
        Return {Hi(it.Top), Lo(it.Top), Hi(it.Bottom), Lo(it.Bottom), CByte(it.Special), CByte(it.Display), it.Units, 0,
                CByte(it.Change), CByte(it.Lookup), Hi(it.Left), Lo(it.Left), Hi(it.Right), Lo(it.Right),
                Hi(it.Esc), Lo(it.Esc), Hi(it.Enter), Lo(it.Enter), Hi(address), Lo(address), CByte(it.Length)}
    End Function

    ''' <summary>The reply to one request, or Nothing when the request is not whole (no reply, as on a bad CRC).</summary>
    Public Function Answer(ByVal request As Byte()) As Byte()
        If request.Length = 4 AndAlso Encoding.ASCII.GetString(request) = "VRS" & vbCr Then
            Return Encoding.ASCII.GetBytes("VRS" & AdapterVersion.ToString())
        End If
        If request.Length < 3 OrElse Crc(request, request.Length - 2) <> request(request.Length - 2) + request(request.Length - 1) * 256 Then
            Return Nothing
        End If
        Dim op As Byte = request(0)
        Dim body As Byte() = request.Skip(1).Take(request.Length - 3).ToArray()
        SyncLock Me
            Select Case op
                Case 1 : Return ReadMemory(body)
                Case 2 : Return WriteMemory(body)
                Case 3 : Return Status()
                Case 4 : Return HelpMessage(body(0))
                Case 8 : Return QuickLog(body)
                Case 9 : Return Frame(9, {2, 0, 0, Hi(CloneFirst), Lo(CloneFirst), 0, 0, Hi(CloneLast), Lo(CloneLast),
                                         Hi(CaldateAddress), Lo(CaldateAddress), Hi(HoursAddress), Lo(HoursAddress)})
                Case 11, 15
                    DisplayMode = (op = 15)
                    Return Frame(op, {})
                Case 12
                    PressKeys(body(0))
                    Return Frame(12, {})
                Case 13, 14 : Return Frame(op, {CByte(0)}.Concat(LcdLine(op = 13)).ToArray())
                Case &H1F
                    Dim number As Integer = body(0) * 256 + body(1)
                    If number < 1 Or number > Items.Count Then Return Frame(&H9F, Nothing, 0)
                    Return Frame(&H1F, ItemData(number))
                Case &H20 : Return Frame(&H20, Encoding.ASCII.GetBytes(MessageText(body(0) * 256 + body(1))))
                Case &H35 : Return FlashRead(body)
                Case &H36 : Return FlashWrite(body)
                Case &H63
                    If body(0) <> 0 Then SpeedCode = body(0)
                    Return {&H63, SpeedCode}
            End Select
        End SyncLock
        Return Frame(CByte(op Or &H80), Nothing, 1)
    End Function

    Private Function MessageText(ByVal index As Integer) As String
        Dim text As String = Nothing
        If Messages.TryGetValue(index, text) Then Return text
        Return ""
    End Function

    Private Function HelpMessage(ByVal number As Integer) As Byte()
        Dim help As Tuple(Of Integer, String) = Nothing
        If Not Helps.TryGetValue(number, help) Then help = Tuple.Create(0, "UNKNOWN HELP " & number.ToString())
        Return Frame(4, {CByte(help.Item1)}.Concat(Encoding.ASCII.GetBytes(help.Item2)).ToArray())
    End Function

    Private Function Status() As Byte()
        Return Frame(3, {CByte(Software), 0, 0, 0, CByte(FlashCode), 0, Lo(Machine), 0, CByte(HelpCode), Hi(Machine),
                         0, 0, 0, Hi(MenuChecksum), Lo(MenuChecksum), 0})
    End Function

    Private Function ValueAt(ByVal address As Integer) As Byte
        Dim range As Integer() = Nothing
        If Live.TryGetValue(address, range) Then
            Return CByte(range(0) + CInt((Date.Now - Started).TotalSeconds) Mod (range(1) - range(0) + 1))
        End If
        If address >= CurveAddress And address < CurveAddress + CurveRecordLength Then Return CurveRecord()(address - CurveAddress)
        Return Memory(address)
    End Function

    Private Function InMemory(ByVal address As Integer, ByVal length As Integer) As Boolean
        If length < 1 Or address < 0 Or address + length - 1 > Exists.Length - 1 Then Return False
        For a As Integer = address To address + length - 1
            If Not Exists(a) Then Return False
        Next
        Return True
    End Function

    Private Function ReadMemory(ByVal body As Byte()) As Byte()
        Dim address As Integer = body(0) * 256 + body(1)
        Dim length As Integer = body(2)
        If Not InMemory(address, length) Then Return Frame(&H81, Nothing, 1)
        Return Frame(1, Enumerable.Range(address, length).Select(Function(a) ValueAt(a)).ToArray())
    End Function

    ''' <summary>Stores the request's data bytes; a one-byte write to the curve record selects its height (255 starts).</summary>
    Private Function WriteMemory(ByVal body As Byte()) As Byte()
        Dim address As Integer = body(0) * 256 + body(1)
        Dim length As Integer = body(2)
        If Not InMemory(address, length) Or body.Length < 3 + length Then Return Frame(&H82, Nothing, 1)
        If address = CurveAddress And length = 1 Then
            CurveHeight = If(body(3) = 255, 0, body(3))
            Return Frame(2, {})
        End If
        For i As Integer = 0 To length - 1
            Memory(address + i) = body(3 + i)
            Live.Remove(address + i)
        Next
        Return Frame(2, {})
    End Function

    Private Function QuickLog(ByVal body As Byte()) As Byte()
        Dim values As New List(Of Byte) From {8}
        For i As Integer = 0 To body.Length - 2 Step 2
            Dim address As Integer = body(i) * 256 + body(i + 1)
            values.Add(If(InMemory(address, 1), ValueAt(address), CByte(0)))
        Next
        Return WithCrc(values)
    End Function

    Private Function FlashAddress(ByVal body As Byte()) As Integer
        Return body(3) * 65536 + body(0) * 256 + body(1)
    End Function

    Private Function FlashRead(ByVal body As Byte()) As Byte()
        Dim address As Integer = FlashAddress(body)
        If body(2) <> 32 Or address < CloneFirst Or address + 32 > CloneLast Then Return Frame(&HB5, Nothing, 1)
        Return Frame(&H35, Enumerable.Range(address, 32).Select(Function(a) If(Flash.ContainsKey(a), Flash(a), CByte(0))).ToArray())
    End Function

    Private Function FlashWrite(ByVal body As Byte()) As Byte()
        Dim address As Integer = FlashAddress(body)
        If body(2) <> 32 Or body.Length < 36 Or address < CloneFirst Or address + 32 > CloneLast Then Return Frame(&HB6, Nothing, 1)
        For i As Integer = 0 To 31
            Flash(address + i) = body(4 + i)
        Next
        Return Frame(&H36, {})
    End Function

    ''' <summary>ESC goes to the first screen, RIGHT/LEFT to the next/previous; ENTER on the access level
    ''' screen opens the code entry, where UP/DOWN change the digit under the cursor, RIGHT/LEFT move
    ''' the cursor and ENTER checks the code.</summary>
    Private Sub PressKeys(ByVal bits As Byte)
        If (bits And 32) <> 0 Then Screen = 0 : CodeEntry = False
        If CodeEntry Then
            If (bits And 8) <> 0 Then CodeDigits(Cursor) = (CodeDigits(Cursor) + 1) Mod 10
            If (bits And 4) <> 0 Then CodeDigits(Cursor) = (CodeDigits(Cursor) + 9) Mod 10
            If (bits And 2) <> 0 Then Cursor = Math.Min(Cursor + 1, 3)
            If (bits And 16) <> 0 Then Cursor = Math.Max(Cursor - 1, 0)
            If (bits And 1) <> 0 Then
                Dim level As Integer
                If Codes.TryGetValue(String.Concat(CodeDigits), level) Then AccessLevel = level
                CodeEntry = False
            End If
        Else
            If (bits And 2) <> 0 Then Screen = (Screen + 1) Mod Screens.Count
            If (bits And 16) <> 0 Then Screen = (Screen + Screens.Count - 1) Mod Screens.Count
            If (bits And 1) <> 0 AndAlso Screens(Screen)(1) = "ACCESS LEVEL" Then
                CodeEntry = True
                Cursor = 0
                Array.Clear(CodeDigits, 0, 4)
            End If
        End If
    End Sub

    Private Function LcdLine(ByVal top As Boolean) As Byte()
        Dim text As String
        If DisplayMode Then
            text = DcScreen(If(top, 0, 1))
        ElseIf top Then
            text = Screens(Screen)(0)
        ElseIf CodeEntry Then
            text = "CODE " & String.Concat(CodeDigits)
        Else
            text = Screens(Screen)(1)
            If text = "ACCESS LEVEL" Then text &= " " & AccessLevel.ToString()
        End If
        Dim line As Byte() = Encoding.ASCII.GetBytes(text.PadRight(16).Substring(0, 16))
        If CodeEntry And Not top And Not DisplayMode Then line(5 + Cursor) = CByte(line(5 + Cursor) + 128)
        Return line
    End Function

    ''' <summary>The 17-byte record at 1900 for the selected height: the height, pressures of curves 0-4
    ''' (raw counts, 0-65535 for 0-5 V, big-endian), target flags of curves 1-4, and curve 7.</summary>
    Private Function CurveRecord() As Byte()
        Dim record As New List(Of Byte) From {CByte(CurveHeight)}
        For Each c As Integer In {0, 1, 2, 3, 4}
            record.Add(Hi(Pressure(c))) : record.Add(Lo(Pressure(c)))
        Next
        For c As Integer = 1 To 4
            record.Add(If(Targets.ContainsKey(c) AndAlso Targets(c).Contains(CurveHeight), CByte(1), CByte(0)))
        Next
        record.Add(Hi(Pressure(7))) : record.Add(Lo(Pressure(7)))
        Return record.ToArray()
    End Function

    Private Function Pressure(ByVal curve As Integer) As Integer
        If Not Curves.ContainsKey(curve) Then Return 0
        Dim points As SortedList(Of Integer, Double) = Curves(curve)
        Dim below As Integer = points.Keys.Where(Function(h) h <= CurveHeight).DefaultIfEmpty(points.Keys(0)).Max()
        Dim above As Integer = points.Keys.Where(Function(h) h >= CurveHeight).DefaultIfEmpty(points.Keys(points.Count - 1)).Min()
        Dim volts As Double = points(below)
        If above > below Then volts += (points(above) - points(below)) * (CurveHeight - below) / (above - below)
        Return CInt(Math.Max(0, Math.Min(65535, volts / 5 * 65535)))
    End Function

    ''' <summary>op, N, N data bytes and the CRC; with data Nothing, the 4-byte refusal op, code, CRC.</summary>
    Private Function Frame(ByVal op As Byte, ByVal data As Byte(), Optional ByVal code As Byte = 0) As Byte()
        Dim bytes As New List(Of Byte) From {op}
        If data Is Nothing Then
            bytes.Add(code)
        Else
            bytes.Add(CByte(data.Length))
            bytes.AddRange(data)
        End If
        Return WithCrc(bytes)
    End Function

    Private Function WithCrc(ByVal bytes As List(Of Byte)) As Byte()
        Dim value As Integer = Crc(bytes.ToArray(), bytes.Count)
        bytes.Add(Lo(value))
        bytes.Add(Hi(value))
        Return bytes.ToArray()
    End Function

    ''' <summary>CRC-16/MODBUS of the first count bytes.</summary>
    Public Shared Function Crc(ByVal bytes As Byte(), ByVal count As Integer) As Integer
        Dim value As Integer = &HFFFF
        For i As Integer = 0 To count - 1
            value = value Xor bytes(i)
            For bit As Integer = 1 To 8
                value = If((value And 1) <> 0, (value >> 1) Xor &HA001, value >> 1)
            Next
        Next
        Return value
    End Function

    Private Shared Function Hi(ByVal value As Integer) As Byte
        Return CByte((value >> 8) And &HFF)
    End Function

    Private Shared Function Lo(ByVal value As Integer) As Byte
        Return CByte(value And &HFF)
    End Function
End Class
