' Holds the game's shared objects and the routines around a session: start-up and shutdown,
' resetting a level, saving and loading one player's game, the high-score table and sound
' playback. Initialize builds the Game, Board, Screens and Hud objects that the other routines
' reach through these module fields, so it must run before any of them; Shutdown drops them and
' ends the process. The save file and the high-score file follow one pattern: fields are joined
' into ASCII text with a resolved separator, gzip-compressed and written behind a four-byte tag,
' and the loaders undo those steps in reverse order. PlaySound keeps static state between calls to
' space sounds apart, with GetSoundDelay choosing the gap.
Imports System.Text

Friend Module GameModule

  ''' <summary>
  ''' Game, Hud, Board and Screens stay Nothing until Initialize runs and are set back to Nothing by
  ''' Shutdown, so every routine below that uses them needs Initialize first.
  ''' </summary>
  Friend Game As MineGame
  Friend Hud As HudOverlay
  Friend Board As BoardRenderer 'fukcie/preprava
  Friend Screens As ScreenController 'dialogy a vseobecne fukcie

  Friend FontCollection As New Drawing.Text.PrivateFontCollection 'zaregistrovane fonty
  ''' <summary>
  ''' Pointer to the font bytes copied in Initialize, kept so Shutdown can free that block.
  ''' </summary>
  Private FontMemory As IntPtr

  ''' <summary>
  ''' Owner is passed on to Session.Initialize with a 1008 by 820 size. The first screen is the
  ''' logo, Board loads its images before Game sets up its scene, and Screens and Hud are created
  ''' last.
  ''' </summary>
  Friend Sub Initialize(ByRef owner As Form)

    ' AddMemoryFont takes an unmanaged pointer, so the font bytes are copied into COM task memory
    ' first. The collection reads that memory as long as it is used, so Shutdown frees it.
    Dim res As IntPtr = Runtime.InteropServices.Marshal.AllocCoTaskMem(Assets.GameFont.Length)
    Runtime.InteropServices.Marshal.Copy(Assets.GameFont, 0, res, Assets.GameFont.Length)
    FontCollection.AddMemoryFont(res, Assets.GameFont.Length)
    FontMemory = res

    Session = New GameScreen
    Session.Initialize(owner, 1008, 820)
    CurrentScreen = Localization.Screen.Logo

    Board = New BoardRenderer
    Board.LoadImages()

    Game = New MineGame
    Game.InitializeScene()

    Screens = New ScreenController
    Hud = New HudOverlay
  End Sub


  ''' <summary>
  ''' Releases the shared objects and the font memory, then End stops the whole process at once, so
  ''' no caller of Shutdown ever gets control back.
  ''' </summary>
  Friend Sub Shutdown()
    Game = Nothing
    Hud = Nothing
    Screens = Nothing
    Board = Nothing
    Runtime.InteropServices.Marshal.FreeCoTaskMem(FontMemory)
    End
  End Sub


  ''' <summary>
  ''' Win32 call that reports a key's state; a nonzero result means the key is down now or was
  ''' pressed since the previous query.
  ''' </summary>
  Private Declare Function GetAsyncKeyState Lib "user32.dll" (ByVal vKey As Integer) As UShort

  ''' <summary>
  ''' Hides the window and blocks the calling thread until the tilde key is seen, polling every 200
  ''' ms after a one-second wait; while it loops, that thread does nothing else, so if it is the UI
  ''' thread no window messages are handled.
  ''' </summary>
  Friend Sub HideUntilKeyPressed(ByRef mainWindow As GameWindow)

    mainWindow.Visible = False
    Threading.Thread.Sleep(1000)
    Do
      If GetAsyncKeyState(Keys.Oemtilde) <> 0 Then
        mainWindow.Visible = True
        Exit Do
      End If
      Threading.Thread.Sleep(200)
    Loop

  End Sub

  ''' <summary>
  ''' Puts the player and every counter and item flag back to their starting values, reloads the
  ''' tile map from Assets.DefaultMap, scatters Nieco tiles into it, clears the sprite map and marks
  ''' the game as Playing.
  ''' </summary>
  Friend Sub ResetLevel()
    Dim i As Integer
    Dim j As Integer
    Dim rnd As Integer

    With Game
      .MoveTo(36, 3)
      ._platinumCount = 0
      ._goldCount = 0
      ._silverCount = 0
      ._money = 1500
      ._health = 100
      ._visibility = 0
      ._torchTimer = -1
      ._lampTimer = -1
      ._lowestFloor = 10
      ._hasPickaxe = False
      ._hasShovel = False
      ._hasDrill = False
      ._torchOn = False
      ._lampOn = False
      ._hasBucket = False
      ._hasPump = False
      ._hasRing = False
      ._hasCompass = False
      ._hasHammer = False
      ._hasClover = False
      ._diamondCount = 0
      ._dynamiteCount = 0
    End With

    Board._offset = 0

    TileMap = Assets.DefaultMap

    ' The map is 126 columns of 42 cells stored in one array, so cell (i, j) sits at i * 42 + j;
    ' for example i = 2, j = 5 gives index 89. Only Dirt cells change, and only when NextRandom(1,
    ' 4) returns 1.
    For i = 0 To 125
      For j = 0 To 41
        rnd = Session.NextRandom(1, 4)
        If rnd = 1 Then
          If TileMap(i * 42 + j) = TileType.Dirt Then
            TileMap(i * 42 + j) = TileType.Nieco
          End If
        End If
      Next
    Next

    ' Every index of SpriteMap, sized to match TileMap, starts as ItemKind.Hracia;
    ' RebuildSpriteMap does the same reset for loaded games.
    j = UBound(TileMap)
    ReDim SpriteMap(j)
    For i = 0 To j
      SpriteMap(i) = ItemKind.Hracia
    Next

    Status = GameStatus.Playing

  End Sub

  ''' <summary>
  ''' Writes the player's state and the tile map to StartupPath\&lt;PlayerName&gt;.map and returns
  ''' True on success. An exception is shown in a dialog and the function then returns False, the
  ''' Boolean default; a failed write returns False after WriteBytesFile has shown its own message.
  ''' </summary>
  Friend Function SaveGame() As Boolean

    Dim tag() As Byte = {77, 73, 83, 65} '"MISA" megani identifikator
    Dim statusText As String
    Dim status_b() As Byte
    Dim size_b() As Byte
    Dim size_status As Integer
    Dim map_b() As Byte
    Dim size_map As Integer
    Dim all_b() As Byte

    Try
      With Game
        ' Fields are written in a fixed order, each followed by the resolved separator, with
        ' booleans as "1" or "0". LoadGame reads them back by position (player X at index 2, Y at
        ' 3, down to the dynamite count at 25), so any change here must be matched at the same
        ' index there.
        statusText = StringResolver.GetString(258563359) & CurrentLanguage & StringResolver.GetString(258563334) &
                ._playerX & StringResolver.GetString(258563334) &
                ._playerY & StringResolver.GetString(258563334) &
                ._platinumCount & StringResolver.GetString(258563334) &
                ._goldCount & StringResolver.GetString(258563334) &
                ._silverCount & StringResolver.GetString(258563334) &
                ._money & StringResolver.GetString(258563334) &
                ._health & StringResolver.GetString(258563334) &
                ._visibility & StringResolver.GetString(258563334) &
                ._lowestFloor & StringResolver.GetString(258563334) &
                ._torchTimer & StringResolver.GetString(258563334) &
                ._lampTimer & StringResolver.GetString(258563334) &
                IIf(._hasPickaxe, "1", "0") & StringResolver.GetString(258563334) &
                IIf(._hasShovel, "1", "0") & StringResolver.GetString(258563334) &
                IIf(._hasDrill, "1", "0") & StringResolver.GetString(258563334) &
                IIf(._torchOn, "1", "0") & StringResolver.GetString(258563334) &
                IIf(._lampOn, "1", "0") & StringResolver.GetString(258563334) &
                IIf(._hasBucket, "1", "0") & StringResolver.GetString(258563334) &
                IIf(._hasPump, "1", "0") & StringResolver.GetString(258563334) &
                IIf(._hasRing, "1", "0") & StringResolver.GetString(258563334) &
                IIf(._hasCompass, "1", "0") & StringResolver.GetString(258563334) &
                IIf(._hasHammer, "1", "0") & StringResolver.GetString(258563334) &
                IIf(._hasClover, "1", "0") & StringResolver.GetString(258563334) &
                ._diamondCount & StringResolver.GetString(258563334) &
                ._dynamiteCount & StringResolver.GetString(258563334)
      End With

      ' ASCII encoding turns any character outside that range, in CurrentLanguage or elsewhere,
      ' into '?'.
      status_b = GzipCompress(System.Text.Encoding.ASCII.GetBytes(statusText))
      ' size_status and size_map hold the upper bound (length minus 1), not the length, and that
      ' bound is what goes into the header.
      size_status = UBound(status_b)

      map_b = GzipCompress(TileMap)
      size_map = UBound(map_b)

      ' Layout: tag at 0-3, size_status at 4-7, size_map at 8-11, status bytes from 12, map bytes
      ' right after them, and the array is exactly both lengths plus 12. Example: 100 status bytes
      ' and 300 map bytes give size_status 99 and size_map 299, a bound of 411 (412 bytes) and the
      ' map starting at offset 112.
      ReDim all_b(12 + size_status + size_map + 1)
      tag.CopyTo(all_b, 0) 'skopirujem ID formatu
      ' BitConverter writes each Int32 in the machine's byte order, and LoadGame reads it back
      ' with BitConverter the same way.
      size_b = BitConverter.GetBytes(size_status)
      size_b.CopyTo(all_b, 4) 'velkost start custom stringu, vypocitam preto aby som neriesil pripadne zaokruhlenie atd
      size_b = BitConverter.GetBytes(size_map)
      size_b.CopyTo(all_b, 8) 'velkost map
      status_b.CopyTo(all_b, 12)
      map_b.CopyTo(all_b, 12 + size_status + 1)
      If WriteBytesFile(System.Windows.Forms.Application.StartupPath & "\" & PlayerName & ".map", all_b) = False Then Return False

      Return True
    Catch ex As Exception
      Screens.ShowDialog(ex.Message, Translate(StringResolver.GetString(258563537)), MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Reads the save for PlayerName, rejects it when the first field is above 1, and otherwise
  ''' restores the player's state and tile map and sets the status to Playing. A missing file
  ''' returns False with no message. An exception while parsing shows a dialog and returns False,
  ''' and Game fields set before the failing one keep their new values.
  ''' </summary>
  Friend Function LoadGame() As Boolean

    Dim all_b() As Byte = Nothing
    Dim path As String = System.Windows.Forms.Application.StartupPath & "\" & PlayerName & ".map"
    Dim status_b() As Byte
    Dim map_b() As Byte
    Dim size_status, size_map As Integer
    Dim s As String
    Dim sa() As String

    Try
      If System.IO.File.Exists(path) = False Then Return False
      If ReadBytesFile(path, all_b) = False Then Return False

      ' The header sizes are the upper bounds written by SaveGame, so each array is dimensioned to
      ' that bound, and the map is read from 12 + size_status + 1, the same offset SaveGame used.
      size_status = BitConverter.ToInt32(all_b, 4)
      size_map = BitConverter.ToInt32(all_b, 8)

      ReDim status_b(size_status)
      Array.Copy(all_b, 12, status_b, 0, size_status) 'nascitam od 12 bytu lebo v 8 je velkost samotnej mapy, status_b ide od 0 do velkost
      ReDim map_b(size_map)
      Array.Copy(all_b, 12 + size_status + 1, map_b, 0, size_map)

      all_b = GzipDecompress(status_b)
      s = System.Text.Encoding.ASCII.GetString(all_b)
      sa = Split(s, StringResolver.GetString(258563334))

      ' sa(0) is the text before the first separator; if it does not parse as a number, CInt
      ' throws and the Catch below handles it.
      If CInt(sa(0)) > 1 Then 'co nahadzali uzivatelia?
        Screens.ShowDialog(String.Format(Translate("4715"), StringResolver.GetString(258563457)) & vbNewLine & Translate("4748"), Translate("1592"), MsgBoxStyle.Exclamation)
        Return False
      End If

      With Game
        Board._offset = 0 'zrusim "chodenie"
        .MoveTo(CInt(sa(2)), CInt(sa(3)))
        ._platinumCount = CInt(sa(4))
        ._goldCount = CInt(sa(5))
        ._silverCount = CInt(sa(6))
        ._money = CInt(sa(7))
        ._health = CInt(sa(8))
        ._visibility = CInt(sa(9))
        ._lowestFloor = CInt(sa(10))
        ._torchTimer = CInt(sa(11))
        ._lampTimer = CInt(sa(12))
        ._hasPickaxe = sa(13) = "1"
        ._hasShovel = sa(14) = "1"
        ._hasDrill = sa(15) = "1"
        ._torchOn = sa(16) = "1"
        ._lampOn = sa(17) = "1"
        ._hasBucket = sa(18) = "1"
        ._hasPump = sa(19) = "1"
        ._hasRing = sa(20) = "1"
        ._hasCompass = sa(21) = "1"
        ._hasHammer = sa(22) = "1"
        ._hasClover = sa(23) = "1"
        ._diamondCount = CInt(sa(24))
        ._dynamiteCount = CInt(sa(25))
      End With

      ' TileMap is replaced only after every status field has parsed, so a bad status leaves the
      ' current map in place.
      all_b = GzipDecompress(map_b)
      TileMap = all_b
      RebuildSpriteMap() 'tu sa deje aj suradnica, takze som tam dal toto, ze chodenie sa spravi na zaklade start tu sa len nacita
      Status = GameStatus.Playing

      Return True
    Catch ex As Exception
      Screens.ShowDialog(ex.Message, Translate("1592"), MsgBoxStyle.Critical)
    End Try
  End Function


  ''' <summary>
  ''' Loads HighScores from the scores file beside the executable, first writing
  ''' Assets.DefaultHighScores there if the file is missing. The four tag bytes are skipped and the
  ''' rest is decompressed into ASCII lines of score, name and winner flag.
  ''' </summary>
  Friend Function LoadHighScores() As Boolean
    Dim all_b() As Byte = Nothing
    Dim path As String = System.Windows.Forms.Application.StartupPath & StringResolver.GetString(258563186)
    Dim size As Integer
    Dim top_b() As Byte
    Dim s As String
    Dim sa(), sa0() As String
    Dim i As Integer

    Try
      If System.IO.File.Exists(path) = False Then
        WriteBytesFile(path, Assets.DefaultHighScores)
      End If

      If ReadBytesFile(path, all_b) = False Then Return False

      size = UBound(all_b) - 4
      ReDim top_b(size)
      Array.Copy(all_b, 4, top_b, 0, size)

      all_b = GzipDecompress(top_b)
      s = System.Text.Encoding.ASCII.GetString(all_b)

      sa = Split(s, vbNewLine)

      ' SaveHighScores ends every row with a newline, so Split yields one trailing empty element
      ' and the bound minus 1 drops it. Example: 10 rows split into 11 parts, UBound 10, so
      ' HighScores gets bounds 0 to 9.
      size = UBound(sa) - 1
      ReDim HighScores(size)

      For i = 0 To size
        ' A row with fewer than three fields, or a score CInt cannot read, throws, and the Catch
        ' shows a dialog and returns False.
        sa0 = Split(sa(i), StringResolver.GetString(258563334))
        HighScores(i)._score = CInt(sa0(0))
        HighScores(i)._name = sa0(1)
        HighScores(i)._isWinner = sa0(2) = "1"
      Next

      Return True
    Catch ex As Exception
      Screens.ShowDialog(ex.Message, Translate(StringResolver.GetString(258563173)), MsgBoxStyle.Critical)
    End Try
  End Function


  ''' <summary>
  ''' Rebuilds the whole scores file from HighScores: one line per entry, then gzip, then a
  ''' four-byte tag in front. Names pass through ASCII encoding, so non-ASCII letters are stored as
  ''' '?', and _isNew is not written.
  ''' </summary>
  Friend Function SaveHighScores() As Boolean

    Dim s As String = String.Empty
    Dim path As String = System.Windows.Forms.Application.StartupPath & StringResolver.GetString(258563186)
    Dim i, size As Integer
    Dim top_b() As Byte
    Dim all_b() As Byte
    Dim tag() As Byte = {77, 73, 83, 67}

    Try
      size = UBound(HighScores)
      For i = 0 To size
        s &= HighScores(i)._score & StringResolver.GetString(258563334) &
             HighScores(i)._name & StringResolver.GetString(258563334) &
             IIf(HighScores(i)._isWinner, "1", "0") & vbNewLine
      Next

      top_b = GzipCompress(System.Text.Encoding.ASCII.GetBytes(s))

      ' The bound UBound(top_b) + 4 makes the array exactly four bytes longer than the compressed
      ' data, leaving room for the tag.
      ReDim all_b(UBound(top_b) + 4)
      tag.CopyTo(all_b, 0)
      top_b.CopyTo(all_b, 4)
      If WriteBytesFile(path, all_b) = False Then Return False

      Return True
    Catch ex As Exception
      Screens.ShowDialog(ex.Message, Translate(StringResolver.GetString(258563077)), MsgBoxStyle.Critical)
    End Try
  End Function


  ''' <summary>
  ''' Inserts Game._money into the table when it beats some entry, saves the table, shows a dialog
  ''' and returns True; otherwise returns False. The table length never changes, so the last entry
  ''' drops off.
  ''' </summary>
  Friend Function TryAddHighScore() As Boolean
    Dim i As Integer
    Dim j As Integer

    ' LoadHighScores fills HighScores on first use. On later calls the previous highlight is
    ' cleared instead.
    If HighScores Is Nothing Then
      If LoadHighScores() = False Then Return False
    Else
      For i = 0 To UBound(HighScores)
        HighScores(i)._isNew = False
      Next
    End If

    ' The table is kept in descending order of _score. Strict greater-than means a tie leaves the
    ' existing entry above the new one.
    For i = 0 To UBound(HighScores)
      If Game._money > HighScores(i)._score Then
        ' Shifts entries down by one from the bottom up, so no entry is overwritten before it
        ' moves. Example: scores 5000, 3000, 1000 and money 3000 give no insert at 0 or 1 because
        ' of the tie, insertion at 2, and the old 1000 is pushed out.
        For j = UBound(HighScores) To i + 1 Step -1
          HighScores(j)._score = HighScores(j - 1)._score
          HighScores(j)._name = HighScores(j - 1)._name
          HighScores(j)._isWinner = HighScores(j - 1)._isWinner
        Next
        HighScores(i)._score = Game._money
        HighScores(i)._name = PlayerName
        ' A winner needs more than 20000 money and the ring.
        HighScores(i)._isWinner = Game._money > 20000 And Game._hasRing
        ' Marks only the new row, since all other rows had _isNew cleared above.
        HighScores(i)._isNew = True

        ' True is returned once the row is inserted, whatever SaveHighScores returns.
        SaveHighScores()
        Screens.ShowDialog(Translate("1746"), Translate("2483"), MsgBoxStyle.Information)

        Return True
      End If
    Next

    Return False
  End Function


  ''' <summary>
  ''' Writes the whole array, replacing any existing file. On failure it logs and shows the path
  ''' with the exception text, then returns False.
  ''' </summary>
  Friend Function WriteBytesFile(path As String, ByRef as_b() As Byte) As Boolean

    Try
      IO.File.WriteAllBytes(path, as_b)

      Return True
    Catch ex As Exception
      LogAndShowMessage(String.Format(Translate("4729"), path) & vbNewLine & ex.Message, MsgBoxStyle.Critical, True)
    End Try
  End Function

  ''' <summary>
  ''' Writes with Encoding.Default, the same encoding ReadLinesFile reads with; failures behave as
  ''' in WriteBytesFile.
  ''' </summary>
  Friend Function WriteTextFile(path As String, ByRef as_s As String) As Boolean

    Try
      System.IO.File.WriteAllText(path, as_s, System.Text.Encoding.Default)

      Return True
    Catch ex As Exception
      LogAndShowMessage(String.Format(Translate("4729"), path) & vbNewLine & ex.Message, MsgBoxStyle.Critical, True)
    End Try
  End Function

  ''' <summary>
  ''' On failure as_b keeps whatever it held before, and the caller gets False after the message is
  ''' shown.
  ''' </summary>
  Private Function ReadBytesFile(path As String, ByRef as_b() As Byte) As Boolean

    Try
      as_b = System.IO.File.ReadAllBytes(path)
      Return True
    Catch ex As Exception
      LogAndShowMessage(String.Format(Translate("4700"), path) & vbNewLine & ex.Message, MsgBoxStyle.Critical, True)
    End Try

  End Function

  ''' <summary>
  ''' Returns each line of the file through as_s; read errors behave as in ReadBytesFile.
  ''' </summary>
  Private Function ReadLinesFile(path As String, ByRef as_s() As String) As Boolean

    Try
      as_s = System.IO.File.ReadAllLines(path, System.Text.Encoding.Default)
      Return True
    Catch ex As Exception
      LogAndShowMessage(String.Format(Translate("4700"), path) & vbNewLine & ex.Message, MsgBoxStyle.Critical, True)
    End Try

  End Function

  ''' <summary>
  ''' Switches to the Koniec screen when health is below zero (Died), money is below DebtLimit
  ''' (Retired), or Status is already Won; Won itself is never set here.
  ''' </summary>
  Friend Sub CheckGameState()

    ' Order matters: health below zero wins over low money, and both win over a status already set
    ' to Won.
    If Game._health < 0 Then
      Status = GameStatus.Died
      CurrentScreen = Localization.Screen.Koniec
    ElseIf Game._money < DebtLimit Then
      Status = GameStatus.Retired
      CurrentScreen = Localization.Screen.Koniec
    ElseIf Status = GameStatus.Won Then
      CurrentScreen = Localization.Screen.Koniec
    End If

  End Sub

  ''' <summary>
  ''' Picks the digging sound for a tile just dug. Any tile not listed, Dirt included, is reported
  ''' through LogAndShowMessage and no sound plays.
  ''' </summary>
  Friend Sub PlayTileSound(ByVal tile As TileType)

    Select Case tile
      Case TileType.Pieskovec
        PlaySound(SoundEffect.KopPieskovec)

      Case TileType.Sopecny
        PlaySound(SoundEffect.KopSopecny)

      Case TileType.Striebro, TileType.Zlato, TileType.Platina
        PlaySound(SoundEffect.Mineral)

      Case TileType.Stvorlistok, TileType.Diamant, TileType.Prsten, TileType.Pumpa
        PlaySound(SoundEffect.NasielNieco)

      Case Else
        LogAndShowMessage(String.Format(StringResolver.GetString(258563252), tile.ToString), MsgBoxStyle.Critical, True)

    End Select

  End Sub

  ''' <summary>
  ''' Plays one effect through Session unless sound is off. Effects with variants choose one with
  ''' NextRandom, and WalkOut alternates between its two sounds.
  ''' </summary>
  Friend Sub PlaySound(ByVal effect As SoundEffect, Optional ByVal immediately As Boolean = False)
    Dim rnd As Integer = -1

    If Localization.Mode = GameMode.NoSound Then Exit Sub

    ' Statics keep their values between calls; walkLeft picks the next WalkOut sound and flips
    ' only when one is actually played.
    Static walkLeft As Boolean
    Static lastTick As Integer
    Static lastEffect As SoundEffect
    Static lastVariant As Integer
    Dim delay As Integer

    ' lastTick and lastEffect remember the last sound actually played. A new sound is dropped until
    ' the delay for that previous effect has passed. Example: after Vybuch at tick T, a Walk at
    ' T+500 is skipped and one at T+700 plays. The time passed is taken modulo 2^32, so it stays
    ' right when the tick count is negative or wraps.
    delay = GetSoundDelay(effect, lastEffect, lastVariant)

    ' immediately bypasses the wait. Dropped and skipped sounds return before the statics below are
    ' updated, so they do not restart the delay.
    If ((CLng(Environment.TickCount) - lastTick) And &HFFFFFFFFL) < delay And Not immediately Then Exit Sub

    Select Case effect
      Case SoundEffect.NedaSa : Session.CreateSoundFromBuffer(Assets.CantDoSound, 0)
      Case SoundEffect.MenuMove : Session.CreateSoundFromBuffer(Assets.MenuMoveSound, 0)
      Case SoundEffect.MenuClick : Session.CreateSoundFromBuffer(Assets.MenuClickSound, 0)
      Case SoundEffect.DigDirt
        If Localization.Mode = GameMode.Rychlo Then Exit Sub 'rychlo ho nerobim, kopanie kampane/custom je takmer zabite a utoci control, kvoli nemu to nerobim
        rnd = Session.NextRandom(2)
        Select Case rnd
          Case 1 : Session.CreateSoundFromBuffer(Assets.DigDirtSound1, 0)
          Case 2 : Session.CreateSoundFromBuffer(Assets.DigDirtSound2, 0)
          Case Else : Session.CreateSoundFromBuffer(Assets.DigDirtSound3, 0)
        End Select
      Case SoundEffect.KopPieskovec : Session.CreateSoundFromBuffer(Assets.DigSandstoneSound, 0)
      Case SoundEffect.Chime : Session.CreateSoundFromBuffer(Assets.ChimeSound, 0)
      Case SoundEffect.KopSopecny
        rnd = Session.NextRandom(1)
        Select Case rnd
          Case 1 : Session.CreateSoundFromBuffer(Assets.DigVolcanicSound1, 0)
          Case Else : Session.CreateSoundFromBuffer(Assets.DigVolcanicSound2, 0)
        End Select
      Case SoundEffect.Ouch : Session.CreateSoundFromBuffer(Assets.OuchSound, 0)
      Case SoundEffect.Drill : Session.CreateSoundFromBuffer(Assets.DrillSound, 1)
      Case SoundEffect.Vybuch : Session.CreateSoundFromBuffer(Assets.ExplosionSound, 1)
      Case SoundEffect.Voda : Session.CreateSoundFromBuffer(Assets.WaterSound, 1)
      Case SoundEffect.Pumpuj
        rnd = Session.NextRandom(1)
        Select Case rnd
          Case 1 : Session.CreateSoundFromBuffer(Assets.PumpSound1, 1)
          Case Else : Session.CreateSoundFromBuffer(Assets.PumpSound2, 1)
        End Select
      Case SoundEffect.Zaval
        rnd = Session.NextRandom(2)
        Select Case rnd
          Case 0 : Session.CreateSoundFromBuffer(Assets.CaveInSound1, 1)
          Case 1 : Session.CreateSoundFromBuffer(Assets.CaveInSound2, 1)
          Case Else : Session.CreateSoundFromBuffer(Assets.CaveInSound3, 1)
        End Select
      Case SoundEffect.Pramen : Session.CreateSoundFromBuffer(Assets.SpringSound, 1)
      Case SoundEffect.NasielNieco : Session.CreateSoundFromBuffer(Assets.FoundItemSound, 1)
      Case SoundEffect.Mineral : Session.CreateSoundFromBuffer(Assets.MineralSound, 1)
      Case SoundEffect.Peniaze
        rnd = Session.NextRandom(2)
        Select Case rnd
          Case 0 : Session.CreateSoundFromBuffer(Assets.MoneySound1, 0) '+50
          Case 1 : Session.CreateSoundFromBuffer(Assets.MoneySound2, 0) '+100
          Case Else : Session.CreateSoundFromBuffer(Assets.MoneySound3, 0) '+500
        End Select
      Case SoundEffect.DoorOpen : Session.CreateSoundFromBuffer(Assets.DoorOpenSound, 0)
      Case SoundEffect.DoorClose : Session.CreateSoundFromBuffer(Assets.DoorCloseSound, 0)
      Case SoundEffect.Elevator
        ' In Rychlo mode Elevator, Walk, WalkOut and DigDirt play nothing and leave the statics
        ' untouched, so they do not delay the next sound.
        If Localization.Mode = GameMode.Rychlo Then Exit Sub
        Session.CreateSoundFromBuffer(Assets.ElevatorSound, 0)
      Case SoundEffect.Walk
        If Localization.Mode = GameMode.Rychlo Then Exit Sub
        rnd = Session.NextRandom(3)
        Select Case rnd
          Case 0 : Session.CreateSoundFromBuffer(Assets.WalkSound1, 0)
          Case 1 : Session.CreateSoundFromBuffer(Assets.WalkSound2, 0)
          Case 2 : Session.CreateSoundFromBuffer(Assets.WalkSound3, 0)
          Case Else : Session.CreateSoundFromBuffer(Assets.WalkSound4, 0)
        End Select
      Case SoundEffect.WalkOut
        If Localization.Mode = GameMode.Rychlo Then Exit Sub
        If walkLeft Then
          rnd = 0
          Session.CreateSoundFromBuffer(Assets.WalkOutSound1, 0)
        Else
          rnd = 1
          Session.CreateSoundFromBuffer(Assets.WalkOutSound2, 0)
        End If
        walkLeft = Not walkLeft
      Case SoundEffect.Splash
        rnd = Session.NextRandom(5)
        Select Case rnd
          Case 0 : Session.CreateSoundFromBuffer(Assets.SplashSound1, 0)
          Case 1 : Session.CreateSoundFromBuffer(Assets.SplashSound2, 0)
          Case 2 : Session.CreateSoundFromBuffer(Assets.SplashSound3, 0)
          Case 3 : Session.CreateSoundFromBuffer(Assets.SplashSound4, 0)
          Case 4 : Session.CreateSoundFromBuffer(Assets.SplashSound5, 0)
          Case Else : Session.CreateSoundFromBuffer(Assets.SplashSound6, 0)
        End Select
      Case SoundEffect.Hi : Session.CreateSoundFromBuffer(Assets.HelloSound, 0)
      Case SoundEffect.No : Session.CreateSoundFromBuffer(Assets.NoSound, 0)
      Case SoundEffect.Vyhral : Session.CreateSoundFromBuffer(Assets.VictorySound, 0)

      ' An unknown effect is reported, and the statics below are still updated, so it still delays
      ' the next sound.
      Case Else : LogAndShowMessage(String.Format(StringResolver.GetString(258562894), effect.ToString), MsgBoxStyle.Critical, True)
    End Select

    ' rnd stays -1 for effects without variants, so lastVariant is -1 for them.
    lastEffect = effect
    lastVariant = rnd
    lastTick = Environment.TickCount

  End Sub

  ''' <summary>
  ''' Returns how many milliseconds must pass since lastEffect before newEffect may play. Vybuch,
  ''' Zaval and Pramen get 0, and since the elapsed time is never negative they always play.
  ''' Otherwise the wait depends only on the last effect: a Walk after Voda waits 400 ms, after
  ''' Mineral 300 ms, after MenuClick 100 ms.
  ''' </summary>
  Friend Function GetSoundDelay(ByVal newEffect As SoundEffect, ByVal lastEffect As SoundEffect, ByVal lastVariant As Integer) As Integer

    If newEffect = SoundEffect.Vybuch Or newEffect = SoundEffect.Zaval Or newEffect = SoundEffect.Pramen Then Return 0 'toto ma prednost (nechcem sa dostat doprdele do vybuchu

    Select Case lastEffect
      Case SoundEffect.Vybuch, SoundEffect.Zaval, SoundEffect.Pramen : Return 700
      Case SoundEffect.Voda : Return 400
      Case SoundEffect.Pumpuj, SoundEffect.Drill, SoundEffect.NasielNieco, SoundEffect.Mineral : Return 300
      Case SoundEffect.Splash, SoundEffect.Peniaze, SoundEffect.Ouch : Return 200
      Case SoundEffect.Walk : Return 200

      Case Else : Return 100

    End Select

  End Function

  ''' <summary>
  ''' Resets every sprite cell to ItemKind.Hracia, sized to the current TileMap, then lets Game
  ''' recompute each cell from the map, so it must run after TileMap is replaced.
  ''' </summary>
  Private Sub RebuildSpriteMap()
    Dim i, j As Integer

    ReDim SpriteMap(UBound(TileMap))
    For i = 0 To UBound(TileMap)
      SpriteMap(i) = ItemKind.Hracia
    Next

    ' Reset first, then every cell of the 126 by 42 map is passed to UpdateNeighborEdges.
    For i = 0 To 125
      For j = 0 To 41
        Game.UpdateNeighborEdges(i, j)
      Next
    Next
  End Sub


End Module
