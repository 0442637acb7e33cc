''' <summary>
''' What the player does, each driven through the game's own key routing and frame loop.
''' </summary>
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a fresh JobTests for every test and disposes it afterwards, so the log, save
    ''' and high-score files are deleted after each test rather than once at the end.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CleanUp()
    End Sub

    <Fact>
    Public Sub StartShowsLogoThenMainMenu()
        StartGame()
        ' StartGame alone creates every module object and leaves the game on the logo screen
        ' without running a frame.
        Assert.NotNull(Localization.Session)
        Assert.NotNull(GameModule.Board)
        Assert.NotNull(GameModule.Game)
        Assert.NotNull(GameModule.Screens)
        Assert.NotNull(GameModule.Hud)
        Assert.Equal(Localization.Screen.Logo, Localization.CurrentScreen)
        Frame()
        ' The key is routed straight to the current screen, so the screen changes during Press,
        ' before the next frame.
        Press(Keys.A)
        Assert.Equal(Localization.Screen.MainMenu, Localization.CurrentScreen)
        Frame()
    End Sub

    <Fact>
    Public Sub MainMenuAndQuitMenuMoveChooseAndReturn()
        StartGame()
        ' Setting the screen directly skips the logo, and the frame that follows lets the menu run
        ' once before keys arrive.
        Localization.CurrentScreen = Localization.Screen.MainMenu
        Frame()
        Press(Keys.Down)
        Press(Keys.Down)
        Press(Keys.Down)
        ' From the first entry, three Downs reach the entry that opens the top-score screen.
        Press(Keys.Enter)
        Assert.Equal(Localization.Screen.TopScore, Localization.CurrentScreen)
        Press(Keys.Escape)
        Frame()
        Press(Keys.Down)
        Press(Keys.Enter)
        Assert.Equal(Localization.Screen.MenuQuit, Localization.CurrentScreen)
        Frame()
        ' Enter on the quit menu's initial choice returns to the main menu rather than quitting.
        Press(Keys.Enter)
        Assert.Equal(Localization.Screen.MainMenu, Localization.CurrentScreen)
        ' With no game in progress, Escape toggles between the main menu and the quit menu.
        Press(Keys.Escape)
        Assert.Equal(Localization.Screen.MenuQuit, Localization.CurrentScreen)
        Press(Keys.Escape)
        Assert.Equal(Localization.Screen.MainMenu, Localization.CurrentScreen)
        ' Once the status says a game is being played, Escape from the main menu resumes it
        ' instead.
        Localization.Status = GameStatus.Playing
        Press(Keys.Escape)
        Assert.Equal(Localization.Screen.Game, Localization.CurrentScreen)
    End Sub

    <Fact>
    Public Sub NewGameStartsFreshOnTheSurface()
        NewGame()
        ' NewGame goes from the logo to the main menu, then presses Enter on the menu's first
        ' entry, which starts play.
        Assert.Equal(Localization.Screen.Game, Localization.CurrentScreen)
        Assert.Equal(GameStatus.Playing, Localization.Status)
        ' A fresh game starts with 1500 money and 100 health at column 36 on row 3, the surface
        ' row the door tests below rely on.
        Assert.Equal(1500, GameModule.Game._money)
        Assert.Equal(100, GameModule.Game._health)
        Assert.Equal(36, GameModule.Game._playerX)
        Assert.Equal(3, GameModule.Game._playerY)
        ' Clearing the cell below the player and then starting again from the menu shows that a
        ' new game rebuilds the map rather than keeping the old one.
        GameModule.Game.SetTile(36, 4, TileType.Empty)
        Press(Keys.Escape)
        Press(Keys.Enter)
        ' Tile reads TileMap row by row with 42 cells per row, so (36, 4) is index 4 * 42 + 36 =
        ' 204.
        Assert.Contains(Tile(36, 4), {TileType.Dirt, TileType.Nieco})
    End Sub

    <Fact>
    Public Sub MovingDigsCollectsAndMeetsHazards()
        NewGame()
        GameModule.Game.SetTile(36, 4, TileType.Dirt)
        Press(Keys.Down)
        ' Digging one Dirt cell costs 20 (1500 to 1480) and moves the player into the emptied
        ' cell.
        Assert.Equal(1480, GameModule.Game._money)
        Assert.Equal(TileType.Empty, Tile(36, 4))
        Assert.Equal(4, GameModule.Game._playerY)
        GameModule.Game.SetTile(36, 5, TileType.Zlato)
        Press(Keys.Down)
        ' The gold picked up is random, and the test only bounds it to 1 through 7.
        Assert.InRange(GameModule.Game._goldCount, 1, 7)
        Assert.Equal(5, GameModule.Game._playerY)
        ' Row 3 at column 20 and column 1 at row 10 act as limits: Up and Left leave the position
        ' unchanged.
        GameModule.Game.MoveTo(20, 3)
        Press(Keys.Up)
        Assert.Equal(3, GameModule.Game._playerY)
        GameModule.Game.MoveTo(1, 10)
        Press(Keys.Left)
        Assert.Equal(1, GameModule.Game._playerX)

        GameModule.Game.MoveTo(10, 10)
        GameModule.Game.SetTile(11, 10, TileType.Rope)
        ' Shift acts on the neighbouring cell without moving the player, and without a drill the
        ' Rope stays.
        Press(Keys.Right Or Keys.Shift)
        Assert.Equal(TileType.Rope, Tile(11, 10))
        GameModule.Game._hasDrill = True
        Dim money As Integer = GameModule.Game._money
        ' With the drill, the same press removes the Rope for 150 money and the player stays in
        ' column 10.
        Press(Keys.Right Or Keys.Shift)
        Assert.Equal(TileType.Empty, Tile(11, 10))
        Assert.Equal(money - 150, GameModule.Game._money)
        Assert.Equal(10, GameModule.Game._playerX)
        GameModule.Game.SetTile(9, 10, TileType.Voda)
        ' Stepping into Voda costs 2 health (100 to 98) and leaves the Voda in place.
        Press(Keys.Left)
        Assert.Equal(98, GameModule.Game._health)
        Assert.Equal(TileType.Voda, Tile(9, 10))
        GameModule.Game._hasBucket = True
        ' With the bucket, Shift toward the Voda empties that cell.
        Press(Keys.Left Or Keys.Shift)
        Assert.Equal(TileType.Empty, Tile(9, 10))

        GameModule.Game.SetTile(10, 11, TileType.Pramen)
        GameModule.Game.SetTile(10, 12, TileType.Empty)
        ' With Pramen below and an empty cell under it, pressing Down leaves Voda in that empty
        ' cell and lowers health further.
        Press(Keys.Down)
        Assert.Equal(TileType.Voda, Tile(10, 12))
        Assert.True(GameModule.Game._health < 98)
        Dim health As Integer = GameModule.Game._health
        ' With a Zaval tile above and an empty cell over it, pressing Up fills that cell with Dirt
        ' or Nieco and costs health.
        GameModule.Game.SetTile(10, 9, TileType.Zaval)
        GameModule.Game.SetTile(10, 8, TileType.Empty)
        Press(Keys.Up)
        Assert.Contains(Tile(10, 8), {TileType.Dirt, TileType.Nieco})
        Assert.True(GameModule.Game._health < health)
    End Sub

    <Fact>
    Public Sub ElevatorRidesDownAndUp()
        NewGame()
        ' The first End moves the player to column 41 on the surface, and the second rides the
        ' Elevator down to row 10.
        Press(Keys.End)
        Assert.Equal(41, GameModule.Game._playerX)
        Assert.Equal(3, GameModule.Game._playerY)
        Press(Keys.End)
        Assert.Equal(10, GameModule.Game._playerY)
        Assert.Equal(TileType.Elevator, Tile(41, 10))
        ' The ride costs 30 (1500 to 1470) and scrolls the board offset to 5.
        Assert.Equal(1470, GameModule.Game._money)
        Assert.Equal(5, GameModule.Board._offset)
        ' Up moves the Elevator tile together with the player, one row at a time.
        Press(Keys.Up)
        Assert.Equal(9, GameModule.Game._playerY)
        Assert.Equal(TileType.Elevator, Tile(41, 9))
        ' Home returns the Elevator to row 3 and leaves Sachta in the rows it passed, with the
        ' board offset back at 0.
        Press(Keys.Home)
        Assert.Equal(3, GameModule.Game._playerY)
        Assert.Equal(TileType.Elevator, Tile(41, 3))
        Assert.Equal(TileType.Sachta, Tile(41, 9))
        Assert.Equal(0, GameModule.Board._offset)
        ' At row 20, the move from column 40 into column 41 is refused.
        GameModule.Game.MoveTo(40, 20)
        GameModule.Game.SetTile(40, 20, TileType.Empty)
        Press(Keys.Right)
        Assert.Equal(40, GameModule.Game._playerX)
    End Sub

    <Fact>
    Public Sub DigitKeysStandThePlayerAtTheDoors()
        NewGame()
        ' Each digit key places the player on the surface at its door, so the row-3 tile under the
        ' player's column is that door.
        Dim doors As New Dictionary(Of Keys, TileType) From {{Keys.D1, TileType.Dvere}, {Keys.D2, TileType.DvereObch}, {Keys.D3, TileType.DvereNemoc}, {Keys.D4, TileType.DvereSalon}}
        For Each door In doors
            Press(door.Key)
            Assert.Equal(door.Value, Tile(GameModule.Game._playerX, 3))
        Next
        ' Below the surface, the digit keys leave the player where it is.
        GameModule.Game.MoveTo(20, 10)
        Press(Keys.D1)
        Assert.Equal(20, GameModule.Game._playerX)
    End Sub

    <Fact>
    Public Sub DynamiteClearsDirtAndHurtsThePlayer()
        NewGame()
        GameModule.Game.MoveTo(20, 20)
        ' With one stick in stock and the torch on, D lays Dynamit in the player's own cell.
        GameModule.Game._dynamiteCount = 1
        GameModule.Game._torchOn = True
        GameModule.Game.SetTile(21, 20, TileType.Dirt)
        Press(Keys.D)
        Assert.Equal(TileType.Dynamit, Tile(20, 20))
        Dim waited As Integer = 0
        ' Fuse stays set while the charge burns; the loop pumps window messages between 20 ms
        ' sleeps and gives up after 3000 ms.
        Do While GameModule.Game.Fuse IsNot Nothing AndAlso waited < 3000
            Application.DoEvents()
            Threading.Thread.Sleep(20)
            waited += 20
        Loop
        Assert.Null(GameModule.Game.Fuse)
        ' After the blast the player's cell holds Zlato, the Dirt beside it is gone, health falls
        ' from 100 to 50 and no sticks are left.
        Assert.Equal(TileType.Zlato, Tile(20, 20))
        Assert.Equal(TileType.Empty, Tile(21, 20))
        Assert.Equal(50, GameModule.Game._health)
        Assert.Equal(0, GameModule.Game._dynamiteCount)
    End Sub

    <Fact>
    Public Sub BuildingsOpenAndChargeTheirActions()
        NewGame()
        ' With 3 gold, the bank pays between 45 and 63 for each, so money lands between 1635 and
        ' 1689.
        GameModule.Game._goldCount = 3
        Press(Keys.D1)
        Press(Keys.Enter)
        Assert.Equal(Localization.Screen.Banka, Localization.CurrentScreen)
        Frame()
        Press(Keys.Enter)
        Assert.Equal(0, GameModule.Game._goldCount)
        Assert.InRange(GameModule.Game._money, 1500 + 3 * 45, 1500 + 3 * 63)
        Press(Keys.Escape)
        Assert.Equal(Localization.Screen.Game, Localization.CurrentScreen)

        ' The shop's first choice is the shovel, at 100 money.
        GameModule.Game._money = 1500
        Press(Keys.D2)
        Press(Keys.Enter)
        Assert.Equal(Localization.Screen.Obchod, Localization.CurrentScreen)
        Frame()
        Press(Keys.Enter)
        Assert.True(GameModule.Game._hasShovel)
        Assert.Equal(1400, GameModule.Game._money)
        Press(Keys.Escape)

        ' The hospital heals to 97 through 101 health at 10 money per point, so healing from 50 to
        ' 100 costs 500 and leaves 900.
        GameModule.Game._health = 50
        Press(Keys.D3)
        Press(Keys.Enter)
        Assert.Equal(Localization.Screen.Nemocnica, Localization.CurrentScreen)
        Frame()
        Press(Keys.Enter)
        Assert.InRange(GameModule.Game._health, 97, 101)
        Assert.Equal(1400 - (GameModule.Game._health - 50) * 10, GameModule.Game._money)
        Press(Keys.Escape)

        ' With only the money left after the hospital, Enter at the D4 door keeps the Game screen;
        ' at 6000 it opens the bar, whose second item costs 2.
        Press(Keys.D4)
        Press(Keys.Enter)
        Assert.Equal(Localization.Screen.Game, Localization.CurrentScreen)
        GameModule.Game._money = 6000
        Press(Keys.Enter)
        Assert.Equal(Localization.Screen.Bar, Localization.CurrentScreen)
        Frame()
        Press(Keys.Down)
        Press(Keys.Enter)
        Assert.Equal(5998, GameModule.Game._money)
        Press(Keys.Escape)
        Assert.Equal(Localization.Screen.Game, Localization.CurrentScreen)
    End Sub

    <Fact>
    Public Sub SaveWritesBothBlocksAndLoadRefusesBadFiles()
        NewGame()
        ' Escape opens the main menu, and its third entry saves and returns to the game.
        Press(Keys.Escape)
        Frame()
        Press(Keys.Down)
        Press(Keys.Down)
        Press(Keys.Enter)
        Assert.Equal(Localization.Screen.Game, Localization.CurrentScreen)
        Dim saved() As Byte = IO.File.ReadAllBytes(SaveFile)
        ' The save holds two Int32 block sizes at offsets 4 and 8 in front of a 12-byte header;
        ' with sizes 100 and 300 the file is 12 + 100 + 300 + 2 = 414 bytes.
        Dim statusSize As Integer = BitConverter.ToInt32(saved, 4)
        Dim mapSize As Integer = BitConverter.ToInt32(saved, 8)
        Assert.Equal(12 + statusSize + mapSize + 2, saved.Length)
        Dim status(statusSize) As Byte
        Array.Copy(saved, 12, status, 0, statusSize)
        Dim separator As String = StringResolver.GetString(258563334)
        ' The decompressed status is ASCII text with its fields between separators, the money 1500
        ' among them.
        Assert.Contains(separator & "1500" & separator, Text.Encoding.ASCII.GetString(GzipDecompress(status)))
        Dim map(mapSize) As Byte
        ' The map block starts at 13 + statusSize, one byte past the end of the status block.
        Array.Copy(saved, 13 + statusSize, map, 0, mapSize)
        ' The decompressed map matches the live TileMap byte for byte.
        Assert.Equal(Of Byte)(CType(Localization.TileMap, Byte()), GzipDecompress(map))

        ' A five-byte file, shorter than the 12-byte header, makes LoadGame return False, and so
        ' does a missing file.
        IO.File.WriteAllBytes(SaveFile, New Byte() {77, 73, 83, 65, 1})
        Assert.False(GameModule.LoadGame())
        IO.File.Delete(SaveFile)
        Assert.False(GameModule.LoadGame())
    End Sub

    <Fact>
    Public Sub GameEndsAndAHighScoreEntersTheTable()
        NewGame()
        ' Health below 0 ends the game as Died at the next key the game screen handles.
        GameModule.Game._health = -1
        Press(Keys.A)
        Assert.Equal(Localization.Screen.Koniec, Localization.CurrentScreen)
        Assert.Equal(GameStatus.Died, Localization.Status)

        NewGame()
        ' StartGame sets DebtLimit to -100, so money of -101 ends the game as Retired.
        GameModule.Game._money = -101
        Press(Keys.A)
        Assert.Equal(GameStatus.Retired, Localization.Status)

        NewGame()
        ' With 25000 money and the ring, the bar's first choice opens a dialog, and closing it
        ' ends the game as Won.
        GameModule.Game._money = 25000
        GameModule.Game._hasRing = True
        Press(Keys.D4)
        Press(Keys.Enter)
        Frame()
        Press(Keys.Enter)
        Assert.True(Localization.DialogOpen)
        Press(Keys.Enter)
        Assert.Equal(Localization.Screen.Koniec, Localization.CurrentScreen)
        Assert.Equal(GameStatus.Won, Localization.Status)
        Frame()
        ' Two Escapes lead from the end screen to the top-score table.
        Press(Keys.Escape)
        Press(Keys.Escape)
        Assert.Equal(Localization.Screen.TopScore, Localization.CurrentScreen)
        Frame()
        ' Clearing the table and reloading it from disk shows that the win was written: 13
        ' entries, with the winner first at 25000 and the next entry at 13000.
        Localization.HighScores = Nothing
        GameModule.LoadHighScores()
        Assert.Equal(13, Localization.HighScores.Length)
        Assert.Equal(25000, Localization.HighScores(0)._score)
        Assert.True(Localization.HighScores(0)._isWinner)
        Assert.Equal(13000, Localization.HighScores(1)._score)
    End Sub

    <Fact>
    Public Sub MessagePanelClosesOnItsKeysAndAppliesItsStatus()
        StartGame()
        Localization.CurrentScreen = Localization.Screen.MainMenu
        ' Escape, Enter and Space each close the panel; Down does not, and none of them changes
        ' the screen beneath.
        For Each key In {Keys.Escape, Keys.Enter, Keys.Space}
            GameModule.Screens.ShowDialog("a", "b", MsgBoxStyle.Information)
            Frame()
            Press(Keys.Down)
            Assert.True(Localization.DialogOpen)
            Press(key)
            Assert.False(Localization.DialogOpen)
        Next
        Assert.Equal(Localization.Screen.MainMenu, Localization.CurrentScreen)
        ' A status passed with the panel is applied when the panel closes, which here moves the
        ' game to the end screen.
        GameModule.Screens.ShowDialog("a", "b", MsgBoxStyle.Information, GameStatus.Won)
        Press(Keys.Space)
        Assert.Equal(Localization.Screen.Koniec, Localization.CurrentScreen)
    End Sub

    <Fact>
    Public Sub SoundRefusesA64BitProcessAndKeepsTheVariable()
        Dim existing As New SoundSystem
        Dim system As SoundSystem = existing
        ' This check only holds in a 64-bit process.
        Assert.Equal(8, IntPtr.Size)
        ' CreateSystem answers with FMOD_ERR_VERSION and leaves the ByRef variable on the instance
        ' that was passed in.
        Assert.Equal(FmodResult.FMOD_ERR_VERSION, SoundSystemFactory.CreateSystem(system))
        Assert.Same(existing, system)
    End Sub

    <Fact>
    Public Sub LogKeepsWarningsAndStartsAfreshPastItsCap()
        ' Critical and Exclamation messages are logged, each line ending in its level's prefix
        ' followed by the text, while Information is not logged.
        Localization.LogAndShowMessage("c", MsgBoxStyle.Critical, False)
        Localization.LogAndShowMessage("w", MsgBoxStyle.Exclamation, False)
        Localization.LogAndShowMessage("i", MsgBoxStyle.Information, False)
        Dim lines() As String = IO.File.ReadAllLines(LogFile)
        Assert.Equal(2, lines.Length)
        Assert.EndsWith(StringResolver.GetString(258562819) & "c", lines(0))
        Assert.EndsWith(StringResolver.GetString(258562865) & "w", lines(1))
        ' New Byte(1000000) makes a log of 1,000,001 bytes, past the cap, so the next message
        ' starts a new file with one line.
        IO.File.WriteAllBytes(LogFile, New Byte(1000000) {})
        Localization.LogAndShowMessage("c", MsgBoxStyle.Critical, False)
        Assert.Single(IO.File.ReadAllLines(LogFile))
    End Sub

    <Fact>
    Public Sub LanguageArgumentLoadsItsTranslation()
        Dim baseFile As String = GameFile(258562973)
        Dim languageFile As String = Application.StartupPath & StringResolver.GetString(258562669) & "sk" & StringResolver.GetString(258562591)
        Try
            ' Translate matches the base line's text and returns the language line with the same
            ' number, which is how World becomes Svet.
            IO.File.WriteAllLines(baseFile, {"' base", "001 Hello", "002 World", "002 Again"})
            IO.File.WriteAllLines(languageFile, {"001 Ahoj", "002 Svet"})
            Dim application As Object = Activator.CreateInstance(GetType(GameWindow).Assembly.GetType("My.MyApplication"))
            Dim startup As New ApplicationServices.StartupEventArgs(New ObjectModel.ReadOnlyCollection(Of String)({"sk"}))
            ' Starting with the sk argument raises exactly one message box.
            Assert.Equal(1, CountBoxes(Sub() application.GetType().GetMethod("OnStartup", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(application, {startup})))
            Assert.Equal("sk", Localization.CurrentLanguage)
            Assert.Equal("Svet", Localization.Translate("World"))
            ' An untranslated text shows a box the first time only and is logged once.
            Assert.NotEqual(0, CountBoxes(Sub() Localization.Translate("Missing")))
            Assert.Equal(0, CountBoxes(Sub() Localization.Translate("Missing")))
            Assert.Single(IO.File.ReadAllLines(LogFile), Function(line) line.Contains("Missing"))
        Finally
            ' Loading with an empty language and clearing CurrentLanguage restore the shared state
            ' for later tests.
            Localization.LoadTranslations(String.Empty)
            Localization.CurrentLanguage = Nothing
            IO.File.Delete(baseFile)
            IO.File.Delete(languageFile)
        End Try
    End Sub

    ''' <summary>
    ''' No comes first in the tab order, so Enter on a fresh Yes/No dialog answers No and Tab moves
    ''' to Yes. Escape always answers No, and the OK dialog answers OK.
    ''' </summary>
    <Fact>
    Public Sub MessageDialogAnswersByEnterAndEscape()
        For Each answer In {New With {.Buttons = MessageBoxButtons.YesNo, .Keys = {Keys.Enter}, .Result = DialogResult.No},
                            New With {.Buttons = MessageBoxButtons.YesNo, .Keys = {Keys.Tab, Keys.Enter}, .Result = DialogResult.Yes},
                            New With {.Buttons = MessageBoxButtons.YesNo, .Keys = {Keys.Tab, Keys.Escape}, .Result = DialogResult.No},
                            New With {.Buttons = MessageBoxButtons.OK, .Keys = {Keys.Enter}, .Result = DialogResult.OK}}
            Using dialog As New MessageDialog("m", "c", answer.Buttons)
                dialog.Show()
                For Each key In answer.Keys
                    ' ProcessDialogKey is protected on Form, so it is invoked by reflection with
                    ' each key in turn.
                    GetType(Form).GetMethod("ProcessDialogKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(dialog, {key})
                Next
                Assert.Equal(answer.Result, dialog.DialogResult)
            End Using
        Next
    End Sub

End Class
