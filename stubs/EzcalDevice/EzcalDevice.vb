' STAND-IN for the EZcal Max USB-HID adapter (or an EZcal Pro) with a PGT controller behind it.
' It serves one end of a pseudo-terminal pair whose other end the program opens as its HID device
' (see stubs/Hid.vb): it reads the program's 65-byte output reports (report ID, length, request),
' hands each request to the Controller, and writes the reply back as one 65-byte input report.
' Usage: mono EzcalDevice.exe <its end of the pty pair> <controller.txt>
Imports System.IO

Module EzcalDevice
    Private Const ReportLength As Integer = 65

    Sub Main(ByVal args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: EzcalDevice.exe <pty> <controller.txt>")
            Environment.Exit(2)
        End If
        Dim controller As New Controller(args(1))
        Using port As New FileStream(args(0), FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, ReportLength)
            Dim report(ReportLength - 1) As Byte
            Do
                Dim got As Integer = 0
                While got < ReportLength
                    Dim count As Integer = port.Read(report, got, ReportLength - got)
                    If count <= 0 Then Return
                    got += count
                End While
                Dim request(Math.Min(report(1), ReportLength - 2) - 1) As Byte
                Array.Copy(report, 2, request, 0, request.Length)
                Dim reply As Byte() = controller.Answer(request)
                If reply IsNot Nothing Then
                    Dim answer(ReportLength - 1) As Byte
                    answer(1) = CByte(reply.Length)
                    Array.Copy(reply, 0, answer, 2, reply.Length)
                    port.Write(answer, 0, ReportLength)
                    port.Flush()
                End If
            Loop
        End Using
    End Sub
End Module
