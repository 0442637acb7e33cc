''' <summary>
''' The game's resources. The font and the start map are embedded files; the art is a blank
''' placeholder of the size the drawing code reads, and every sound is one shared silent
''' placeholder.
''' </summary>
Friend Module Assets

    ''' <summary>
    ''' Reads a whole embedded resource into a new array whose size comes from the stream's Length,
    ''' so each call returns its own buffer.
    ''' </summary>
    Private Function ReadResource(ByVal name As String) As Byte()
        Using stream As IO.Stream = GetType(Assets).Assembly.GetManifestResourceStream(name)
            ' VB array bounds are upper indexes, hence the - 1: a 100-byte stream gives indexes 0
            ' to 99.
            Dim data(CInt(stream.Length) - 1) As Byte
            stream.Read(data, 0, data.Length)
            Return data
        End Using
    End Function

    ''' <summary>
    ''' Loaded once, when the module's fields are first initialised, and shared by every reader.
    ''' </summary>
    Friend ReadOnly GameFont As Byte() = ReadResource("GameFont.ttf")

    ''' <summary>
    ''' 126 rows of 42 tiles, index y * 42 + x, a fresh copy on every call because the game
    ''' changes the map in place.
    ''' </summary>
    Friend Function DefaultMap() As Byte()
        ' ReadResource allocates a new array per call, which is what keeps edits from reaching the
        ' next default map.
        Return ReadResource("DefaultMap.bin")
    End Function

    ''' <summary>
    ''' The table written when the high-score file is missing: 13 rows, scores descending, in the
    ''' form LoadHighScores reads.
    ''' </summary>
    Friend Function DefaultHighScores() As Byte()
        Dim s As String = String.Empty
        ' Rows run from 13 down to 1, so scores go 13000, 12000 … 1000, each followed by the same
        ' separator twice, a 0 and a newline.
        For i As Integer = 13 To 1 Step -1
            s &= CStr(i * 1000) & StringResolver.GetString(258563334) & StringResolver.GetString(258563334) & "0" & vbNewLine
        Next
        Dim top_b() As Byte = GzipCompress(System.Text.Encoding.ASCII.GetBytes(s))
        ' The upper bound UBound + 4 gives four more elements than top_b. For example, 200
        ' compressed bytes give 204, with the tag at 0 to 3 and the data from 4.
        Dim all_b(UBound(top_b) + 4) As Byte
        System.Text.Encoding.ASCII.GetBytes("MISC").CopyTo(all_b, 0)
        top_b.CopyTo(all_b, 4)
        Return all_b
    End Function

    ''' <summary>
    ''' Each call builds a new blank Bitmap, so each caller gets its own image.
    ''' </summary>
    Friend Function PlayerImage() As Bitmap
        Return New Bitmap(24, 36)
    End Function

    Friend Function TileImage() As Bitmap
        Return New Bitmap(240, 216)
    End Function

    Friend Function BackgroundImage() As Bitmap
        Return New Bitmap(512, 512)
    End Function

    Friend Function EdgeImage() As Bitmap
        Return New Bitmap(120, 72)
    End Function

    Friend Function Logo() As Bitmap
        Return New Bitmap(400, 300)
    End Function

    ''' <summary>
    ''' Module fields initialise in declaration order, so Silence must stay above the fields that
    ''' copy it or they would get Nothing.
    ''' </summary>
    Private ReadOnly Silence As Byte() = ReadResource("Silence.wav")
    ''' <summary>
    ''' Arrays are reference types, so this and every sound below point at the same array, and a
    ''' write into one changes them all.
    ''' </summary>
    Friend ReadOnly CantDoSound As Byte() = Silence
    Friend ReadOnly MenuMoveSound As Byte() = Silence
    Friend ReadOnly MenuClickSound As Byte() = Silence
    Friend ReadOnly DigDirtSound1 As Byte() = Silence
    Friend ReadOnly DigDirtSound2 As Byte() = Silence
    Friend ReadOnly DigDirtSound3 As Byte() = Silence
    Friend ReadOnly DigSandstoneSound As Byte() = Silence
    Friend ReadOnly ChimeSound As Byte() = Silence
    Friend ReadOnly DigVolcanicSound1 As Byte() = Silence
    Friend ReadOnly DigVolcanicSound2 As Byte() = Silence
    Friend ReadOnly OuchSound As Byte() = Silence
    Friend ReadOnly DrillSound As Byte() = Silence
    Friend ReadOnly ExplosionSound As Byte() = Silence
    Friend ReadOnly WaterSound As Byte() = Silence
    Friend ReadOnly PumpSound1 As Byte() = Silence
    Friend ReadOnly PumpSound2 As Byte() = Silence
    Friend ReadOnly CaveInSound1 As Byte() = Silence
    Friend ReadOnly CaveInSound2 As Byte() = Silence
    Friend ReadOnly CaveInSound3 As Byte() = Silence
    Friend ReadOnly SpringSound As Byte() = Silence
    Friend ReadOnly FoundItemSound As Byte() = Silence
    Friend ReadOnly MineralSound As Byte() = Silence
    Friend ReadOnly MoneySound1 As Byte() = Silence
    Friend ReadOnly MoneySound2 As Byte() = Silence
    Friend ReadOnly MoneySound3 As Byte() = Silence
    Friend ReadOnly DoorOpenSound As Byte() = Silence
    Friend ReadOnly DoorCloseSound As Byte() = Silence
    Friend ReadOnly ElevatorSound As Byte() = Silence
    Friend ReadOnly WalkSound1 As Byte() = Silence
    Friend ReadOnly WalkSound2 As Byte() = Silence
    Friend ReadOnly WalkSound3 As Byte() = Silence
    Friend ReadOnly WalkSound4 As Byte() = Silence
    Friend ReadOnly WalkOutSound1 As Byte() = Silence
    Friend ReadOnly WalkOutSound2 As Byte() = Silence
    Friend ReadOnly SplashSound1 As Byte() = Silence
    Friend ReadOnly SplashSound2 As Byte() = Silence
    Friend ReadOnly SplashSound3 As Byte() = Silence
    Friend ReadOnly SplashSound4 As Byte() = Silence
    Friend ReadOnly SplashSound5 As Byte() = Silence
    Friend ReadOnly SplashSound6 As Byte() = Silence
    Friend ReadOnly HelloSound As Byte() = Silence
    Friend ReadOnly NoSound As Byte() = Silence
    Friend ReadOnly VictorySound As Byte() = Silence

End Module
