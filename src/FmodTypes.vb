Friend Enum FmodResult
    FMOD_OK = 0
    FMOD_ERR_VERSION
End Enum

Friend Enum PlaybackMode
    FMOD_INIT_NORMAL = 0
End Enum

Friend Enum SoundMode
    FMOD_SOFTWARE = &H40
End Enum

''' <summary>
''' The channel index a sound is played on.
''' </summary>
Friend Enum ChannelGroup
    First = 0
    Second = 1
End Enum

Friend Enum SoundFormat
    CD_Timelocation
End Enum

Friend Enum TimeUnit
    FMOD_TIMEUNIT_PCM = 2
End Enum

''' <summary>
''' Extra information for creating a sound, passed to the native call by reference. Size is the
''' structure's own size and DataLength the length of the sound's data.
''' </summary>
Friend Structure CreateSoundInfo
    Friend Size As Integer
    Friend DataLength As Integer
    Friend Context As SoundFormat
    Friend Unit As TimeUnit
End Structure
