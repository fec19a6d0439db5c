' STAND-IN for the Windows hid.dll API that EZcalcomms.vb calls. A device's attributes come from
' its node's name (see DeviceManagement.vb); every device has 65-byte input and output reports
' (report ID plus 64 bytes), which go through the FileStream opened on the handle that
' FileIO.CreateFile returned.
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

Public Class Hid

    <StructLayout(LayoutKind.Sequential)>
    Public Structure HIDD_ATTRIBUTES
        Public Size As Integer
        Public VendorID As Integer
        Public ProductID As Integer
        Public VersionNumber As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure HIDP_CAPS
        Public InputReportByteLength As Short
        Public OutputReportByteLength As Short
    End Structure

    Public DeviceAttributes As HIDD_ATTRIBUTES
    Public Capabilities As HIDP_CAPS

    Private Const ReportLength As Short = 65
    Private Const TCIFLUSH As Integer = 0

    <DllImport("libc", SetLastError:=True)>
    Private Shared Function tcflush(ByVal fd As Integer, ByVal queueSelector As Integer) As Integer
    End Function

    Public Shared Sub HidD_GetHidGuid(ByRef hidGuid As Guid)
        hidGuid = New Guid("4D1E55B2-F16F-11CF-88CB-001111000030")
    End Sub

    ''' <summary>Reads VID_PID_VERSION (hex) from the name of the node the handle was opened on.</summary>
    Public Shared Function HidD_GetAttributes(ByVal hidDeviceObject As SafeFileHandle, ByRef attributes As HIDD_ATTRIBUTES) As Boolean
        Dim fields As String() = Path.GetFileName(FileIO.PathOf(hidDeviceObject)).Split("_"c)
        If fields.Length < 3 Then Return False
        Try
            attributes.VendorID = Convert.ToInt32(fields(0), 16)
            attributes.ProductID = Convert.ToInt32(fields(1), 16)
            attributes.VersionNumber = Convert.ToInt32(fields(2), 16)
        Catch ex As FormatException
            Return False
        End Try
        Return True
    End Function

    Public Function GetDeviceCapabilities(ByVal hidHandle As SafeFileHandle) As HIDP_CAPS
        Return New HIDP_CAPS With {.InputReportByteLength = ReportLength, .OutputReportByteLength = ReportLength}
    End Function

    ''' <summary>Drops the input the device sent before anyone asked (tcflush on the terminal).</summary>
    Public Function FlushQueue(ByVal hidHandle As SafeFileHandle) As Boolean
        Return tcflush(hidHandle.DangerousGetHandle().ToInt32(), TCIFLUSH) = 0
    End Function
End Class
