''' <summary>
''' Creates a SoundSystem around the handle from FMOD_System_Create. soundSystem is assigned only on
''' success.
''' </summary>
Friend NotInheritable Class SoundSystemFactory
    Friend Shared Function CreateSystem(ByRef soundSystem As SoundSystem) As FmodResult
        Dim created As SoundSystem
        Dim handle As System.IntPtr
        Dim result As FmodResult
        ' A process whose pointers are not 4 bytes gets FMOD_ERR_VERSION before the native library
        ' is called.
        If IntPtr.Size <> 4 Then
            Return FmodResult.FMOD_ERR_VERSION
        End If
        result = NativeCreate(handle)
        If result <> FmodResult.FMOD_OK Then
            Return result
        End If
        created = New SoundSystem
        created.SetHandle(handle)
        soundSystem = created
        Return result
    End Function
    Private Declare Function NativeCreate Lib "fmodex" Alias "FMOD_System_Create" (ByRef system As System.IntPtr) As FmodResult
End Class
