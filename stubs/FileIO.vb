' STAND-IN for the Windows kernel32 file API (CreateFile and its constants) that EZcalcomms.vb calls
' to open a HID device. Here a "device" is a Linux device node (a pseudo-terminal end, see
' DeviceManagement.vb); CreateFile opens it as a FileStream and hands back that stream's handle.
Imports System.IO
Imports Microsoft.Win32.SafeHandles

Public NotInheritable Class FileIO
    Public Const FILE_SHARE_READ As Integer = &H1
    Public Const FILE_SHARE_WRITE As Integer = &H2
    Public Const OPEN_EXISTING As Integer = 3
    Public Const GENERIC_READ As Integer = &H80000000
    Public Const GENERIC_WRITE As Integer = &H40000000

    ' The streams stay referenced here, so that their finalizers never close a handle still in use.
    Private Shared ReadOnly OpenStreams As New Dictionary(Of SafeFileHandle, FileStream)

    Public Shared Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As SafeFileHandle
        Dim access As FileAccess = FileAccess.Read
        If (dwDesiredAccess And GENERIC_WRITE) <> 0 Then access = FileAccess.ReadWrite
        Try
            Dim stream As New FileStream(lpFileName, FileMode.Open, access, FileShare.ReadWrite)
            SyncLock OpenStreams
                For Each closed As SafeFileHandle In OpenStreams.Keys.Where(Function(h) h.IsClosed).ToList()
                    OpenStreams.Remove(closed)
                Next
                OpenStreams(stream.SafeFileHandle) = stream
            End SyncLock
            Return stream.SafeFileHandle
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException
            Return New SafeFileHandle(New IntPtr(-1), True)
        End Try
    End Function

    ''' <summary>The path that CreateFile opened for this handle, or "" for an unknown handle.</summary>
    Friend Shared Function PathOf(ByVal handle As SafeFileHandle) As String
        SyncLock OpenStreams
            If handle IsNot Nothing AndAlso OpenStreams.ContainsKey(handle) Then Return OpenStreams(handle).Name
        End SyncLock
        Return ""
    End Function
End Class
