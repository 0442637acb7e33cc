''' <summary>
''' Wraps a native FMOD channel handle and converts the pause flag between Boolean and the Integer
''' that the native calls take and return. Each call passes the native result code back unchanged.
''' </summary>
Friend NotInheritable Class Channel
    Private _handle As System.IntPtr
    Friend Function SetPaused(ByVal paused As Boolean) As FmodResult
        Return NativeSetPaused(Me._handle, If(paused, 1, 0))
    End Function
    Friend Function GetPaused(ByRef paused As Boolean) As FmodResult
        Dim value As Integer
        value = 0
        Dim result As FmodResult
        result = NativeGetPaused(Me._handle, value)
        ' Any nonzero value reads as paused. paused is assigned even when result reports an error.
        paused = Not (value = 0)
        Return result
    End Function
    Friend Sub SetHandle(ByVal handle As System.IntPtr)
        Me._handle = handle
    End Sub
    Friend Function GetHandle() As System.IntPtr
        Return Me._handle
    End Function
    Private Declare Function NativeSetPaused Lib "fmodex" Alias "FMOD_Channel_SetPaused" (ByVal channel As System.IntPtr, ByVal paused As Integer) As FmodResult
    Private Declare Function NativeGetPaused Lib "fmodex" Alias "FMOD_Channel_GetPaused" (ByVal channel As System.IntPtr, ByRef paused As Integer) As FmodResult
End Class
