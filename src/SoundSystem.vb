''' <summary>
''' Wraps one native sound-system handle and forwards each call to the matching fmodex export,
''' passing that handle first and returning the FmodResult unchanged. The handle starts as
''' IntPtr.Zero and changes only through SetHandle, so it has to be supplied before any forwarding
''' call. CreateSound and PlaySound share one pattern: the native call fills a local IntPtr, and
''' only on FMOD_OK is a new wrapper object built around it.
''' </summary>
Friend NotInheritable Class SoundSystem
    Private _handle As System.IntPtr
    Friend Function GetVersion(ByRef version As UInteger) As FmodResult
        Return NativeGetVersion(Me._handle, version)
    End Function
    Friend Function GetNumDrivers(ByRef driverCount As Integer) As FmodResult
        Return NativeGetNumDrivers(Me._handle, driverCount)
    End Function
    Friend Function Init(ByVal maxChannels As Integer, ByVal mode As PlaybackMode, ByVal extraDriverData As System.IntPtr) As FmodResult
        Return NativeInit(Me._handle, maxChannels, mode, extraDriverData)
    End Function
    ''' <summary>
    ''' The buffer holds the sound's data; on success, sound wraps the new native handle.
    ''' </summary>
    Friend Function CreateSound(ByVal data As Byte(), ByVal mode As SoundMode, ByVal info As CreateSoundInfo, ByRef sound As Sound) As FmodResult
        Dim handle As System.IntPtr
        Dim result As FmodResult
        result = NativeCreateSound(Me._handle, data, mode, info, handle)
        ' On any other result the ByRef argument keeps whatever the caller passed in, so callers
        ' must test the result before using it.
        If result = FmodResult.FMOD_OK Then
            sound = New Sound
            sound.SetHandle(handle)
        End If
        Return result
    End Function
    ''' <summary>
    ''' The native call takes the paused flag as 1 or 0; on success, channel wraps the new handle.
    ''' </summary>
    Friend Function PlaySound(ByVal channelIndex As ChannelGroup, ByVal sound As Sound, ByVal paused As Boolean, ByRef channel As Channel) As FmodResult
        Dim handle As System.IntPtr
        Dim result As FmodResult
        ' A Nothing sound fails here with a NullReferenceException before the native call, because
        ' its handle is read first.
        result = NativePlaySound(Me._handle, channelIndex, sound.GetHandle(), If(paused, 1, 0), handle)
        If result = FmodResult.FMOD_OK Then
            channel = New Channel
            channel.SetHandle(handle)
        End If
        Return result
    End Function
    Friend Sub SetHandle(ByVal handle As System.IntPtr)
        Me._handle = handle
    End Sub
    Friend Function GetHandle() As System.IntPtr
        Return Me._handle
    End Function
    Private Declare Function NativeGetVersion Lib "fmodex" Alias "FMOD_System_GetVersion" (ByVal system As System.IntPtr, ByRef version As UInteger) As FmodResult
    Private Declare Function NativeGetNumDrivers Lib "fmodex" Alias "FMOD_System_GetNumDrivers" (ByVal system As System.IntPtr, ByRef numDrivers As Integer) As FmodResult
    Private Declare Function NativeInit Lib "fmodex" Alias "FMOD_System_Init" (ByVal system As System.IntPtr, ByVal maxChannels As Integer, ByVal flags As PlaybackMode, ByVal extraDriverData As System.IntPtr) As FmodResult
    ''' <summary>
    ''' A Byte() passed ByVal reaches native code as a pointer to the array's first element, and
    ''' CreateSoundInfo goes ByRef, so the native side receives its address.
    ''' </summary>
    Private Declare Function NativeCreateSound Lib "fmodex" Alias "FMOD_System_CreateSound" (ByVal system As System.IntPtr, ByVal data As Byte(), ByVal mode As SoundMode, ByRef info As CreateSoundInfo, ByRef sound As System.IntPtr) As FmodResult
    Private Declare Function NativePlaySound Lib "fmodex" Alias "FMOD_System_PlaySound" (ByVal system As System.IntPtr, ByVal channelIndex As ChannelGroup, ByVal sound As System.IntPtr, ByVal paused As Integer, ByRef channel As System.IntPtr) As FmodResult
End Class
