''' <summary>
''' Shares the Windows device-change codes for a device arriving and a device being fully removed.
''' </summary>
Public Class PublicClass
    'WM_DEVICECHANGE event codes
    Public Const DBT_DEVICEARRIVAL As Integer = &H8000
    Public Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004
End Class
