''' <summary>
''' Wraps a native FMOD sound handle set through SetHandle. Release passes it to FMOD_Sound_Release
''' and returns the result unchanged.
''' </summary>
Friend NotInheritable Class Sound
    Private _handle As System.IntPtr
    Friend Function Release() As FmodResult
        Return NativeRelease(Me._handle)
    End Function
    Friend Sub SetHandle(ByVal handle As System.IntPtr)
        Me._handle = handle
    End Sub
    Friend Function GetHandle() As System.IntPtr
        Return Me._handle
    End Function
    Private Declare Function NativeRelease Lib "fmodex" Alias "FMOD_Sound_Release" (ByVal sound As System.IntPtr) As FmodResult
End Class
