''' <summary>The program started with one stand-in EZcal Max plugged in, connected, menus fetched.</summary>
Public Class Connected
    Implements IDisposable
    Public ReadOnly Program As Session

    Public Sub New()
        Me.New(Nothing)
    End Sub

    Protected Sub New(ByVal changes As String())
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
