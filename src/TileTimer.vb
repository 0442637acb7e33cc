Option Explicit On
Option Strict On

''' <summary>
''' One-shot 300 ms timer that reports a tile and its coordinates. Start sets Game._digging;
''' the tick leaves it set, and DisposeResources clears it.
''' </summary>
Public NotInheritable Class TileTimer : Implements IDisposable

    Private WithEvents tickTimer As Timer
    Private tileX, tileY As Integer
    Private disposed As Boolean = False

    Public Sub New()
        tickTimer = New Timer
        tickTimer.Interval = 300
    End Sub

    Friend Event OnTime As TileHandler

    Private Sub TimerTick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tickTimer.Tick
        tickTimer.Enabled = False
        RaiseEvent OnTime(tile, tileX, tileY)
    End Sub

    Private tile As Localization.TileType

    ''' <summary>
    ''' A second Start before the tick overwrites the stored tile and coordinates, so only the
    ''' latest values are reported.
    ''' </summary>
    Friend Sub Start(ByVal where As Localization.TileType, ByVal x As Integer, ByVal y As Integer)
        tileX = x
        tileY = y
        tile = where
        GameModule.Game._digging = True
        tickTimer.Enabled = True
    End Sub

    Protected Sub DisposeResources(ByVal disposing As Boolean)
        If Not Me.disposed Then
            tickTimer.Dispose()
            GameModule.Game._digging = False
        End If
        Me.disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Put cleanup code in DisposeResources(ByVal disposing As Boolean) above.
        DisposeResources(True)
        System.GC.SuppressFinalize(Me)
    End Sub

    Friend Delegate Sub TileHandler(ByVal where As Localization.TileType, ByVal x As Integer, ByVal y As Integer)

End Class
