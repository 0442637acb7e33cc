' Owns the game's drawing surface, mouse state, random numbers and FMOD sound. Initialize must run
' first. It sizes the form, fills its client area with a black picture box, and creates the
' off-screen bitmap _buffer that the box shows. It points _graphics at that bitmap and, unless the
' mode is NoSound, starts sound. Every Draw method writes into _buffer through _graphics, and
' RefreshImage hands the bitmap back to the picture box. Sound setup and playback route each
' native result through CheckResult, which reports failures and can switch Localization.Mode to
' NoSound.
Imports System.Runtime.InteropServices

Friend NotInheritable Class GameScreen
    Private _graphics As System.Drawing.Graphics
    Private _buffer As System.Drawing.Bitmap
    Private _form As System.Windows.Forms.Form
    Private _font As System.Drawing.Font
    Private _random As System.Random
    Private WithEvents _pictureBox As System.Windows.Forms.PictureBox
    Friend MouseLocation As System.Drawing.Point
    Friend LastMouseButtons As System.Windows.Forms.MouseButtons
    Private _counter As Integer
    ''' <summary>
    ''' Stays Nothing until SoundSystemFactory.CreateSystem succeeds. CreateSoundFromBuffer uses it
    ''' without a check, so sound must have started before that is called.
    ''' </summary>
    Private _soundSystem As SoundSystem = Nothing
    Private _sound As Sound = Nothing
    Private _channel As Channel = Nothing
    ''' <summary>
    ''' Two slots, indexes 0 and 1. Each keeps the sound last played on that channel index, so it
    ''' can be released when replaced.
    ''' </summary>
    Private _channelSounds(1) As Sound

    Friend Sub Initialize(ByRef form As System.Windows.Forms.Form, ByVal width As Integer, ByVal height As Integer)
        Me._graphics = Nothing
        Me._buffer = Nothing
        Me._pictureBox = Nothing
        Me._form = Nothing
        Me._font = Nothing
        Me._random = New System.Random
        Me._form = form
        ' The picture box fills this client area exactly from (0, 0), so the mouse coordinates it
        ' reports are also client coordinates.
        Me._form.ClientSize = New System.Drawing.Size(width, height)
        Me._form.Text = StringResolver.GetString(258563457)
        Me._pictureBox = New System.Windows.Forms.PictureBox
        Me._pictureBox.Parent = Me._form
        Me._pictureBox.Location = New System.Drawing.Point(0, 0)
        Me._pictureBox.Size = New System.Drawing.Size(width, height)
        Me._pictureBox.BackColor = System.Drawing.Color.Black
        ' The bitmap takes the form's outer Size, which includes the border and title bar, so it
        ' is at least as large as the picture box.
        Me._buffer = New System.Drawing.Bitmap(Me._form.Size.Width, Me._form.Size.Height)
        Me._pictureBox.Image = Me._buffer
        ' Every drawing method below goes through this Graphics, so all of them write into _buffer
        ' rather than directly to the screen.
        Me._graphics = System.Drawing.Graphics.FromImage(Me._buffer)
        Me._graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
        ' Sets a default font here so DrawText works right after Initialize.
        Me.SetFont(StringResolver.GetString(258562391), 14, System.Drawing.FontStyle.Regular)
        ' The Boolean from InitializeSound is not kept. A failed start shows up only as
        ' Localization.Mode becoming NoSound.
        If Localization.Mode <> GameMode.NoSound Then
            Me.InitializeSound()
        End If
    End Sub
    Friend Function GetGraphics() As System.Drawing.Graphics
        Return Me._graphics
    End Function
    Friend Sub RefreshImage()
        ' Drawing changes only the bitmap's pixels. This reassigns the same bitmap as the picture
        ' box image.
        Me._pictureBox.Image = Me._buffer
    End Sub
    Friend Sub SetFont(ByVal familyName As String, ByVal size As Integer, ByVal style As System.Drawing.FontStyle)
        ' Each call builds a new Font and replaces the current one. GraphicsUnit.Pixel makes size
        ' a pixel count, not points.
        Me._font = New System.Drawing.Font(familyName, size, style, System.Drawing.GraphicsUnit.Pixel)
    End Sub
    Friend Sub DrawText(ByVal x As Integer, ByVal y As Integer, ByVal text As String, ByVal brush As System.Drawing.Brush)
        Me._graphics.DrawString(text, Me._font, brush, x, y)
    End Sub
    Friend Sub DrawText(ByVal x As Integer, ByVal y As Integer, ByVal text As String)
        ' Overloads without a brush draw in white. The Point overloads unpack to x and y.
        Me.DrawText(x, y, text, System.Drawing.Brushes.White)
    End Sub
    Friend Sub DrawText(ByVal location As System.Drawing.Point, ByVal text As String, ByVal brush As System.Drawing.Brush)
        Me.DrawText(location.X, location.Y, text, brush)
    End Sub
    Friend Sub DrawText(ByVal location As System.Drawing.Point, ByVal text As String)
        Me.DrawText(location.X, location.Y, text)
    End Sub
    Friend Sub DrawBitmap(ByRef bitmap As System.Drawing.Bitmap, ByVal x As Integer, ByVal y As Integer)
        Me._graphics.DrawImageUnscaled(bitmap, x, y)
    End Sub
    Friend Sub DrawBitmap(ByRef bitmap As System.Drawing.Bitmap, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
        Me._graphics.DrawImageUnscaled(bitmap, x, y, width, height)
    End Sub
    Friend Sub DrawBitmap(ByRef bitmap As System.Drawing.Bitmap, ByVal location As System.Drawing.Point)
        Me._graphics.DrawImageUnscaled(bitmap, location)
    End Sub
    Friend Sub DrawBitmap(ByRef bitmap As System.Drawing.Bitmap, ByVal location As System.Drawing.Point, ByVal size As System.Drawing.Size)
        Me._graphics.DrawImageUnscaled(bitmap, location.X, location.Y, size.Width, size.Height)
    End Sub
    Friend Sub DrawGlyph(ByVal glyph As Integer, ByVal x As Integer, ByVal y As Integer)
        Dim source As System.Drawing.Rectangle
        source = New System.Drawing.Rectangle
        ' The tile sheet is read as rows of 10 cells, each 24 by 36 pixels. For example, glyph 23
        ' takes the cell at X 72 (3 * 24) and Y 72 (2 * 36).
        source.X = (glyph Mod 10) * 24
        source.Y = (glyph \ 10) * 36
        source.Width = 24
        source.Height = 36
        Me._graphics.DrawImage(GameModule.Board._tiles, x, y, source, System.Drawing.GraphicsUnit.Pixel)
    End Sub
    Friend Function GetFramesPerSecond() As Integer
        ' Static locals keep their values between calls, so the count spans frames. The value
        ' returned is the frame count of the last window longer than 1000 ms.
        Static frameCount As Integer = 0
        Static lastTick As Integer = 0
        Static framesPerSecond As Integer = 0
        Dim tick As Integer
        tick = System.Environment.TickCount
        frameCount += 1
        ' Masking to 32 bits gives the unsigned difference, so the wrap of TickCount still counts.
        ' For example, lastTick 2147483000 and tick -2147483000 give 1296, which closes the
        ' window.
        If ((CLng(tick) - lastTick) And &HFFFFFFFFL) > 1000 Then
            lastTick = tick
            framesPerSecond = frameCount
            frameCount = 0
        End If
        Return framesPerSecond
    End Function
    Friend Function NextRandom(ByVal maxValue As Integer) As Integer
        Return Me.NextRandom(0, maxValue)
    End Function
    Friend Function NextRandom(ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        ' maxValue is inclusive. NextRandom(3) returns 0 to 3, and NextRandom(5, 5) returns 5.
        Return Me._random.Next(minValue, maxValue + 1)
    End Function
    Friend Function GetDistance(ByVal fromPoint As System.Drawing.PointF, ByVal toPoint As System.Drawing.PointF) As Integer
        Dim dx As Single
        Dim dy As Single
        dx = toPoint.X - fromPoint.X
        dy = toPoint.Y - fromPoint.Y
        Dim distance As Double
        ' Straight-line distance, rounded by CInt to the nearest integer. From (0, 0), the point
        ' (3, 4) gives 5 and the point (1, 1) gives 1.
        distance = System.Math.Sqrt((dx * dx) + (dy * dy))
        Return CInt(distance)
    End Function
    Friend Function GetDistance(ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single) As Integer
        Dim fromPoint As System.Drawing.PointF
        Dim toPoint As System.Drawing.PointF
        fromPoint = New System.Drawing.PointF(x1, y1)
        toPoint = New System.Drawing.PointF(x2, y2)
        Return Me.GetDistance(fromPoint, toPoint)
    End Function
    Private Sub PictureBox_Mouse(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles _pictureBox.MouseDown, _pictureBox.MouseMove
        ' Runs on both MouseDown and MouseMove. On a move, e.Button holds the buttons currently
        ' pressed, so LastMouseButtons can become None.
        Me.MouseLocation.X = e.X
        Me.MouseLocation.Y = e.Y
        Me.LastMouseButtons = e.Button
    End Sub
    ''' <summary>
    ''' Returns True only when the sound system is created and initialised. A failed native call
    ''' goes through CheckResult with True, which also switches the mode to NoSound. A version
    ''' below the required one and a driver count of zero switch the mode directly.
    ''' </summary>
    Private Function InitializeSound() As Boolean
        Dim driverCount As Integer
        Dim version As UInteger
        Dim result As FmodResult
        ' The version is compared against this constant, and a lower one stops setup with a
        ' message.
        Const requiredVersion As Integer = &H44427
        result = SoundSystemFactory.CreateSystem(Me._soundSystem)
        If Me.CheckResult(result, True) Then
            Return False
        End If
        result = Me._soundSystem.GetVersion(version)
        If Me.CheckResult(result, True) Then
            Return False
        End If
        If version < requiredVersion Then
            Localization.LogAndShowMessage(String.Format(StringResolver.GetString(258562371), version.ToString(StringResolver.GetString(258562354)), requiredVersion.ToString(StringResolver.GetString(258562354))), MsgBoxStyle.Exclamation, True)
            Localization.Mode = GameMode.NoSound
            Return False
        End If
        ' A zero driver count is handled separately below, because the call itself can succeed
        ' with no device.
        result = Me._soundSystem.GetNumDrivers(driverCount)
        If Me.CheckResult(result, True) Then
            Return False
        End If
        If driverCount = 0 Then
            Localization.LogAndShowMessage((Localization.Translate(StringResolver.GetString(258562362)) + StringResolver.GetString(258563470)) + Localization.Translate(StringResolver.GetString(258562498)), MsgBoxStyle.Exclamation, True)
            Localization.Mode = GameMode.NoSound
            Return False
        End If
        ' The first argument is the channel count, 2, which matches the two slots of
        ' _channelSounds.
        result = Me._soundSystem.Init(2, PlaybackMode.FMOD_INIT_NORMAL, IntPtr.Zero)
        If Me.CheckResult(result, True) Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' _sound and _channel hold only the most recent sound and channel, and each call replaces
    ''' them. A new sound replaces the one before on its channel index, so that one is released.
    ''' Errors here are reported but leave the sound mode unchanged.
    ''' </summary>
    Friend Sub CreateSoundFromBuffer(ByRef buffer As Byte(), ByVal channelIndex As Integer)
        Dim info As CreateSoundInfo
        info = New CreateSoundInfo
        ' Size is set to the structure's own marshalled size. DataLength is given the buffer's byte
        ' length.
        info.Size = Marshal.SizeOf(info)
        info.Context = SoundFormat.CD_Timelocation
        info.Unit = TimeUnit.FMOD_TIMEUNIT_PCM
        info.DataLength = buffer.Length
        Dim result As FmodResult
        result = Me._soundSystem.CreateSound(buffer, SoundMode.FMOD_SOFTWARE, info, Me._sound)
        If Me.CheckResult(result, False) Then
            Return
        End If
        ' channelIndex must be 0 or 1, the two slots of _channelSounds. The slot's previous sound
        ' is released only after the new one was created.
        If Me._channelSounds(channelIndex) IsNot Nothing Then Me._channelSounds(channelIndex).Release()
        Me._channelSounds(channelIndex) = Me._sound
        ' The channel index is cast to ChannelGroup for PlaySound. A failure is reported but
        ' leaves sound enabled.
        Me.CheckResult(Me._soundSystem.PlaySound(CType(channelIndex, ChannelGroup), Me._sound, False, Me._channel), False)
    End Sub
    Private Function CheckResult(ByVal result As FmodResult, ByVal disableSound As Boolean) As Boolean
        ' The return value is inverted: True means the call failed. Callers stop on True and carry
        ' on on False.
        If result = FmodResult.FMOD_OK Then
            Return False
        End If
        Localization.LogAndShowMessage(Localization.Translate(StringResolver.GetString(258562449)) + CStr(result), MsgBoxStyle.Critical, Not disableSound)
        ' Only setup failures pass True here. They add a second message and set the mode to
        ' NoSound, which the Initialize check reads.
        If disableSound Then
            Localization.LogAndShowMessage((Localization.Translate(StringResolver.GetString(258562437)) + StringResolver.GetString(258563470)) + Localization.Translate(StringResolver.GetString(258562498)), MsgBoxStyle.Exclamation, True)
            Localization.Mode = GameMode.NoSound
        End If
        Return True
    End Function
End Class
