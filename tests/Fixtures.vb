''' <summary>The program started with one stand-in EZcal Max plugged in, connected, menus fetched.</summary>
Public Class Connected
    Implements IDisposable
    Public ReadOnly Program As Session

    Public Sub New()
        Me.New(Nothing)
    End Sub

    ''' <summary>changes: see Session; debugExtra: the Startup DebugExtra setting to start with.</summary>
    Protected Sub New(ByVal changes As String(), Optional ByVal debugExtra As String = Nothing)
        If debugExtra IsNot Nothing Then SaveSetting("EZPGT2024", "Startup", "DebugExtra", debugExtra)
        Program = New Session(changes:=changes)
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

''' <summary>As Connected, with a controller whose help log ring has no empty cell.</summary>
Public Class ConnectedWithFullHelpLog
    Inherits Connected

    Public Sub New()
        MyBase.New({"MEM 2500 5 12 5 12 5 12 5 12"})
    End Sub
End Class

''' <summary>As Connected, with the TRICKS window's frame entry shown (DebugExtra MELNEVIODEBUG).</summary>
Public Class ConnectedWithFrameEntry
    Inherits Connected

    Public Sub New()
        MyBase.New(Nothing, "MELNEVIODEBUG")
    End Sub
End Class
