' STAND-IN for the Windows SetupAPI device search and the WM_DEVICECHANGE registration that
' EZcalcomms.vb calls. HID devices are the device nodes (or links to them) in one folder: the
' environment variable EZPGT_HID_DIR names it, and by default it is "ezpgt-hid" in the system's
' temp folder. Each node's name carries the adapter's USB ids in hex, VID_PID_VERSION (for example
' 1FC9_82B0_4201), which Hid.HidD_GetAttributes reports.
Imports System.IO

Public Class DeviceManagement

    Public Shared Function HidFolder() As String
        Dim folder As String = Environment.GetEnvironmentVariable("EZPGT_HID_DIR")
        If String.IsNullOrEmpty(folder) Then folder = Path.Combine(Path.GetTempPath(), "ezpgt-hid")
        Return folder
    End Function

    ''' <summary>Fills devicePathName with the nodes of the HID folder, in name order.</summary>
    Public Function FindDeviceFromGuid(ByVal myGuid As Guid, ByRef devicePathName() As String) As Boolean
        If Not Directory.Exists(HidFolder()) Then Return False
        Dim nodes As String() = Directory.GetFileSystemEntries(HidFolder())
        Array.Sort(nodes, StringComparer.Ordinal)
        Dim count As Integer = Math.Min(nodes.Length, devicePathName.Length - 1)
        For i As Integer = 0 To count - 1
            devicePathName(i) = nodes(i)
        Next
        Return count > 0
    End Function

    ''' <summary>Arrival and removal are not watched here; the registration always succeeds.</summary>
    Public Function RegisterForDeviceNotifications(ByVal devicePathName As String, ByVal formHandle As IntPtr, ByVal classGuid As Guid, ByRef deviceNotificationHandle As IntPtr) As Boolean
        deviceNotificationHandle = New IntPtr(1)
        Return True
    End Function

    Public Sub StopReceivingDeviceNotifications(ByVal deviceNotificationHandle As IntPtr)
    End Sub
End Class
