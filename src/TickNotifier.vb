' One-shot timer that waits 1000 ms after Start and then raises OnTime once with the coordinates
' Start stored. The tick disables the timer before raising the event, so another notice needs
' another Start.
Option Explicit On
Option Strict On

Public NotInheritable Class TickNotifier
    Implements IDisposable

    Private WithEvents tickTimer As Timer
    Private x, y As Integer
    Private disposed As Boolean = False

    Public Sub New()
        tickTimer = New Timer()
        tickTimer.Interval = 1000
    End Sub

    Friend Event OnTime As TickHandler

    Friend Sub Start(ByVal sx As Integer, ByVal sy As Integer)
        ' Calling Start again before the tick replaces the coordinates, and only the latest pair
        ' is reported.
        x = sx
        y = sy
        tickTimer.Enabled = True
    End Sub

    Private Sub TimerTick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tickTimer.Tick
        tickTimer.Enabled = False
        RaiseEvent OnTime(x, y)
    End Sub

    Protected Sub DisposeResources(ByVal disposing As Boolean)
        If Not Me.disposed Then
            tickTimer.Dispose()
        End If
        Me.disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Put cleanup code in DisposeResources(ByVal disposing As Boolean) above.
        DisposeResources(True)
        System.GC.SuppressFinalize(Me)
    End Sub

    Friend Delegate Sub TickHandler(ByVal x As Integer, ByVal y As Integer)

End Class
