Imports System.IO
Imports GenericHid

''' <summary>Rules the device jobs rest on: the reply CRC check, the display codes and the menu file's header checks.</summary>
Public Class RuleTests
    <Fact>
    Public Sub CrcCheckTellsWhichByteIsWrong()
        Dim message As String = Chr(1) & Chr(7) & Chr(208) & Chr(1)
        EZcalComms.AddCrc(message)
        Assert.Equal(0, EZcalComms.CheckCrc(message))
        Assert.Equal(1, EZcalComms.CheckCrc("AB"))
        Assert.Equal(2, EZcalComms.CheckCrc(message.Substring(0, 4) & Chr(Asc(message(4)) Xor 1) & message(5)))
        Assert.Equal(3, EZcalComms.CheckCrc(message.Substring(0, 5) & Chr(Asc(message(5)) Xor 1)))
    End Sub

    <Fact>
    Public Sub DisplayCodesFormatTheValue()
        MenuData.AddrValue(400) = 1
        MenuData.AddrValue(450) = 0
        Dim text As Func(Of Integer, Integer, Integer, String) = Function(display, address, value) PGTmenus.GetTextOfValue(New ShortMenuItem With {.DisplayCode = display, .AddrStart = address, .UnitsCode = ""}, value, Nothing, 1)
        Assert.Equal({"33", "2/1", "5.0", "50", "25"}, {text(9, 0, 33), text(13, 0, 33), text(14, 0, 50), text(14, 50, 50), text(50, 50, 5)})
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
            For Each c As KeyValuePair(Of String, Integer) In cases
                IO.File.WriteAllText(file, c.Key & vbCrLf)
                MenuData.PGTfullfilename = file
                Assert.Equal(c.Value, program.Ui(Function() PGTmenus.FetchLastMenuFromFile(file)))
            Next
            Assert.Equal(77, MenuData.FileMenuChecksum)
            IO.File.Delete(file)
            Assert.Equal(108, program.Ui(Function() PGTmenus.FetchLastMenuFromFile(file)))
        End Using
        IO.File.Delete(file)
    End Sub
End Class
