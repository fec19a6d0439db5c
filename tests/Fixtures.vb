''' <summary>The program started with one stand-in EZcal Max plugged in, connected, menus fetched.</summary>
Public Class Connected
    Implements IDisposable
    Public ReadOnly Program As New Session()

    Public Sub New()
        Try
            Program.WaitConnected()
        Catch
            Program.Dispose()
            Throw
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Program.Dispose()
    End Sub
End Class
