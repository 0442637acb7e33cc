Imports System.Reflection

''' <summary>
''' The rules, branches and error paths that the player's actions rest on.
''' </summary>
Public Class RuleTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test and disposes it afterwards, so
    ''' CleanUp runs after every test, including one that fails partway.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CleanUp()
    End Sub

    ''' <summary>
    ''' Hands the game one chosen number for every roll.
    ''' </summary>
    Private Class FixedRandom
        Inherits Random
        ''' <summary>
        ''' Set before each roll to be forced; it is returned whatever bounds the game asks for.
        ''' </summary>
        Friend Value As Integer
        ''' <summary>
        ''' Only the two-argument overload is replaced, so any other Random call the game makes
        ''' still gets a real random number.
        ''' </summary>
        Public Overrides Function [Next](ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
            Return Value
        End Function
    End Class

    ''' <summary>
    ''' Each call moves the player back to (20, 20) and rewrites the tile at (21, 20), so every dig
    ''' in a test starts from the same spot and pays only for that one tile.
    ''' </summary>
    Private Sub DigRightInto(ByVal tile As TileType)
        GameModule.Game.MoveTo(20, 20)
        GameModule.Game.SetTile(21, 20, tile)
        Press(Keys.Right Or Keys.Shift)
    End Sub

    <Fact>
    Public Sub DigCostFallsWithEachToolAndPumpCheapensWater()
        NewGame()
        ' The expected dig costs for dirt are 20 with no tools, 9 with either tool alone, 8 with
        ' both and 7 once the clover is added.
        For Each tools In {New With {.Shovel = False, .Pickaxe = False, .Clover = False, .Cost = 20},
                           New With {.Shovel = True, .Pickaxe = False, .Clover = False, .Cost = 9},
                           New With {.Shovel = False, .Pickaxe = True, .Clover = False, .Cost = 9},
                           New With {.Shovel = True, .Pickaxe = True, .Clover = False, .Cost = 8},
                           New With {.Shovel = True, .Pickaxe = True, .Clover = True, .Cost = 7}}
            GameModule.Game._hasShovel = tools.Shovel
            GameModule.Game._hasPickaxe = tools.Pickaxe
            GameModule.Game._hasClover = tools.Clover
            ' Money is reset on every pass so the assertion sees only that one dig's cost.
            GameModule.Game._money = 1000
            DigRightInto(TileType.Dirt)
            Assert.Equal(1000 - tools.Cost, GameModule.Game._money)
        Next
        ' The last pass of the loop leaves shovel, pickaxe and clover all held, so the cost of 10
        ' for Sopecny applies with every tool.
        GameModule.Game._money = 1000
        DigRightInto(TileType.Sopecny)
        Assert.Equal(990, GameModule.Game._money)
        GameModule.Game._hasBucket = True
        GameModule.Game._money = 1000
        DigRightInto(TileType.Voda)
        Assert.Equal(850, GameModule.Game._money)
        ' Money is not reset after the water dig, so the drop from 850 to 800 shows that the pump
        ' makes water cost 50 instead of 150.
        GameModule.Game._hasPump = True
        DigRightInto(TileType.Voda)
        Assert.Equal(800, GameModule.Game._money)
    End Sub

    <Fact>
    Public Sub RandomFindsFollowTheirRangesAndShiftWithPosition()
        NewGame()
        Dim roll As New FixedRandom
        ' The roll is swapped in through reflection on the private field, so renaming that field
        ' breaks this test.
        GetType(GameScreen).GetField("_random", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Localization.Session, roll)
        ' GetRandomTile is private and takes no arguments, which is why it is invoked by
        ' reflection with Nothing.
        Dim find As MethodInfo = GetType(MineGame).GetMethod("GetRandomTile", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' At (40, 4) every roll is shifted by 40 - 39 - 4 = -3.
        GameModule.Game.MoveTo(40, 4)
        ' Keys are shifted rolls. The pairs 810/809 and 570/569 test a band edge from both sides,
        ' and the other keys are single points in a band. Voda appears at both 0 and -4, so it
        ' fills two separate bands.
        Dim ranges As New Dictionary(Of Integer, TileType) From {
            {810, TileType.Pieskovec}, {809, TileType.Rope}, {570, TileType.Rope}, {569, TileType.Sopecny},
            {399, TileType.Zaval}, {299, TileType.Pramen}, {239, TileType.Striebro}, {69, TileType.Zlato},
            {29, TileType.Platina}, {1, TileType.Stvorlistok}, {0, TileType.Voda}, {-1, TileType.Diamant},
            {-3, TileType.Pumpa}, {-4, TileType.Voda}}
        For Each range In ranges
            ' Adding 3 cancels the -3 shift. For example, key -4 becomes roll -1, and the game
            ' shifts it back to -4, which gives Voda.
            roll.Value = range.Key + 3
            Assert.Equal(range.Value, find.Invoke(GameModule.Game, Nothing))
        Next
        ' By the same sum the shift here is 40 - 39 - 104 = -103, so roll 912 lands on 809, inside
        ' the Rope band.
        GameModule.Game.MoveTo(40, 104)
        roll.Value = 912
        Assert.Equal(TileType.Rope, find.Invoke(GameModule.Game, Nothing))
    End Sub

    <Fact>
    Public Sub EdgeMaskShowsWhichSidesAreOpen()
        NewGame()
        ' Open holds offset pairs from (20, 20), read two at a time. Each pair names a neighbour
        ' that is cleared to Empty, and Kind is the sprite expected for that set of open sides.
        For Each mask In {New With {.Open = {-1, 0, 0, 1}, .Kind = ItemKind.LiquidCorner5},
                          New With {.Open = {-1, 0, 0, -1}, .Kind = ItemKind.LiquidCorner1},
                          New With {.Open = {1, 0, 0, -1}, .Kind = ItemKind.LiquidCorner2},
                          New With {.Open = {1, 0, 0, 1}, .Kind = ItemKind.LiquidCorner6},
                          New With {.Open = {-1, 0, 1, 0, 0, -1}, .Kind = ItemKind.LiquidLeft1},
                          New With {.Open = {-1, 0, 1, 0, 0, -1, 0, 1}, .Kind = ItemKind.LiquidFull},
                          New With {.Open = {-1, 0, 1, 0}, .Kind = ItemKind.Hracia}}
            ' Filling the whole 3 by 3 block with dirt clears the open sides left by the previous
            ' case.
            For y As Integer = 19 To 21
                For x As Integer = 19 To 21
                    GameModule.Game.SetTile(x, y, TileType.Dirt)
                Next
            Next
            For side As Integer = 0 To mask.Open.Length - 1 Step 2
                GameModule.Game.SetTile(20 + mask.Open(side), 20 + mask.Open(side + 1), TileType.Empty)
            Next
            ' The update is started from the cell above, yet the sprite checked is at (20, 20), so
            ' the call also recomputes that cell's neighbours. Both coordinates are 20, so the
            ' index is 860.
            GameModule.Game.UpdateNeighborEdges(20, 19)
            Assert.Equal(mask.Kind, Localization.SpriteMap(20 * 42 + 20))
        Next
        ' A known sprite is stored first so the assertion can show that a Ramik tile keeps it and
        ' is not re-masked.
        Localization.SpriteMap(20 * 42 + 20) = ItemKind.LiquidFull
        GameModule.Game.SetTile(20, 20, TileType.Ramik)
        GameModule.Game.UpdateNeighborEdges(20, 19)
        Assert.Equal(ItemKind.LiquidFull, Localization.SpriteMap(20 * 42 + 20))
    End Sub

    <Fact>
    Public Sub GzipRoundTripsAndRejectsNonsense()
        ' 5003 bytes that are almost all the same letter, so any working compressor must return
        ' fewer bytes.
        Dim data() As Byte = Text.Encoding.ASCII.GetBytes(New String("x"c, 5000) & "end")
        Dim packed() As Byte = GzipCompress(data)
        Assert.True(packed.Length < data.Length)
        Assert.Equal(0, packed(packed.Length - 1))
        Assert.Equal(data, GzipDecompress(packed))
        ' Eight arbitrary bytes must give Nothing rather than throw.
        Assert.Null(GzipDecompress(New Byte() {1, 2, 3, 4, 5, 6, 7, 8}))
    End Sub

    <Fact>
    Public Sub MainMenuWrapsAndKeepsDisabledItemsShut()
        StartGame()
        Localization.CurrentScreen = Localization.Screen.MainMenu
        ' One frame is drawn before any key is pressed.
        Frame()
        ' Up from the starting item wraps round to the last item, which opens the quit screen.
        Press(Keys.Up)
        Press(Keys.Enter)
        Assert.Equal(Localization.Screen.MenuQuit, Localization.CurrentScreen)
        Press(Keys.Escape)
        ' Enter after three Downs leaves the main menu open, so the item it lands on is disabled.
        Press(Keys.Down)
        Press(Keys.Down)
        Press(Keys.Down)
        Press(Keys.Enter)
        Assert.Equal(Localization.Screen.MainMenu, Localization.CurrentScreen)
        Press(Keys.Up)
        Press(Keys.Up)
        Press(Keys.Enter)
        Assert.Equal(Localization.Screen.Game, Localization.CurrentScreen)
    End Sub

    <Fact>
    Public Sub ShopAndBankRefuseWhatTheRulesDisable()
        NewGame()
        ' With 50 money the shovel purchase is refused and nothing is charged.
        GameModule.Game._money = 50
        Press(Keys.D2)
        Press(Keys.Enter)
        Frame()
        Press(Keys.Enter)
        Assert.False(GameModule.Game._hasShovel)
        Assert.Equal(50, GameModule.Game._money)
        GameModule.Game._money = 1000
        ' The item seven rows down costs 100 and raises the lowest floor to 120. It is refused
        ' while that floor is already 120 and accepted once it is 110.
        GameModule.Game._lowestFloor = 120
        For i As Integer = 1 To 7
            Press(Keys.Down)
        Next
        Press(Keys.Enter)
        Assert.Equal(1000, GameModule.Game._money)
        GameModule.Game._lowestFloor = 110
        Press(Keys.Enter)
        Assert.Equal(120, GameModule.Game._lowestFloor)
        Assert.Equal(900, GameModule.Game._money)
        Press(Keys.Escape)

        ' Enter on the bank's first item changes nothing. Up then Enter sells both diamonds,
        ' adding 2000 to the 900 left after the shop.
        GameModule.Game._diamondCount = 2
        Press(Keys.D1)
        Press(Keys.Enter)
        Frame()
        Press(Keys.Enter)
        Assert.Equal(2, GameModule.Game._diamondCount)
        Press(Keys.Up)
        Press(Keys.Enter)
        Assert.Equal(0, GameModule.Game._diamondCount)
        Assert.Equal(2900, GameModule.Game._money)
    End Sub

    <Fact>
    Public Sub HospitalAndBarApplyTheirLimits()
        NewGame()
        GameModule.Game._health = 10
        ' The first two Enters change nothing. The next row sells 15 health for 300 out of the
        ' starting 1500.
        Press(Keys.D3)
        Press(Keys.Enter)
        Frame()
        Press(Keys.Enter)
        Press(Keys.Down)
        Press(Keys.Enter)
        Assert.Equal(10, GameModule.Game._health)
        Assert.Equal(1500, GameModule.Game._money)
        Press(Keys.Down)
        Press(Keys.Enter)
        Assert.Equal(25, GameModule.Game._health)
        Assert.Equal(1200, GameModule.Game._money)
        Press(Keys.Escape)

        ' The drink two rows down costs 50 and sets health to 30 even though it was 50. The item
        ' two rows below it gives the hammer, and the item two rows back up takes the hammer and
        ' adds 1 health.
        GameModule.Game._money = 6000
        GameModule.Game._health = 50
        Press(Keys.D4)
        Press(Keys.Enter)
        Frame()
        Press(Keys.Down)
        Press(Keys.Down)
        Press(Keys.Enter)
        Assert.Equal(30, GameModule.Game._health)
        Assert.Equal(5950, GameModule.Game._money)
        Press(Keys.Down)
        Press(Keys.Down)
        Press(Keys.Enter)
        Assert.True(GameModule.Game._hasHammer)
        Press(Keys.Up)
        Press(Keys.Up)
        Press(Keys.Enter)
        Assert.Equal(31, GameModule.Game._health)
        Assert.False(GameModule.Game._hasHammer)
    End Sub

    <Fact>
    Public Sub HighScoresStayInOrderAndTiesGoBelow()
        StartGame()
        Dim scores() As Integer = {300, 200, 100}
        Localization.HighScores = Array.ConvertAll(scores, Function(score) New ItemEntry With {._score = score})
        ' 50 is below the lowest score of 100, so it is refused.
        GameModule.Game._money = 50
        Assert.False(GameModule.TryAddHighScore())
        GameModule.Game._money = 200
        ' 200 ties the existing 200 and goes below it, pushing out 100, and only the new row is
        ' flagged.
        Assert.True(GameModule.TryAddHighScore())
        Assert.Equal({300, 200, 200}, Array.ConvertAll(Localization.HighScores, Function(row) row._score))
        Assert.True(Localization.HighScores(2)._isNew)
        GameModule.Game._money = 400
        ' 400 goes to the top, and the earlier new flag is cleared.
        Assert.True(GameModule.TryAddHighScore())
        Assert.Equal({400, 300, 200}, Array.ConvertAll(Localization.HighScores, Function(row) row._score))
        Assert.Equal({True, False, False}, Array.ConvertAll(Localization.HighScores, Function(row) row._isNew))
    End Sub

    <Fact>
    Public Sub GameStateLetsHealthWinOverMoney()
        NewGame()
        ' Both health and money are below zero, and the result must be Died.
        GameModule.Game._health = -1
        GameModule.Game._money = -1000
        GameModule.CheckGameState()
        Assert.Equal(GameStatus.Died, Localization.Status)
    End Sub

    <Fact>
    Public Sub LightsBurnOutAfterTheirMoves()
        NewGame()
        GameModule.Game.SetItemState(TileType.Fakla, True, True)
        Assert.Equal(10, GameModule.Game._visibility)
        ' With the timer at 1 the torch survives one move and burns out on the next, leaving the
        ' timer at -1 and visibility at 0.
        GameModule.Game._torchTimer = 1
        Press(Keys.Up)
        Assert.True(GameModule.Game._torchOn)
        Press(Keys.Up)
        Assert.False(GameModule.Game._torchOn)
        Assert.Equal(-1, GameModule.Game._torchTimer)
        Assert.Equal(0, GameModule.Game._visibility)
    End Sub

    <Fact>
    Public Sub DynamiteNeedsATorchAndAPlaceBelowTheSurface()
        NewGame()
        GameModule.Game._dynamiteCount = 1
        GameModule.Game.MoveTo(20, 20)
        ' Without a lit torch no fuse is set.
        Press(Keys.D)
        Assert.Null(GameModule.Game.Fuse)
        GameModule.Game._torchOn = True
        ' Row 3 and column 41 are both refused even with the torch lit, and the sky tile at (20,
        ' 3) is left as it was.
        GameModule.Game.MoveTo(20, 3)
        Press(Keys.D)
        GameModule.Game.MoveTo(41, 20)
        Press(Keys.D)
        Assert.Null(GameModule.Game.Fuse)
        Assert.Equal(TileType.Obloha, Tile(20, 3))
    End Sub

    <Fact>
    Public Sub ElevatorRefusesToGoPastTheLowestFloor()
        NewGame()
        Press(Keys.End)
        Press(Keys.End)
        Dim money As Integer = GameModule.Game._money
        ' After two presses of End, Down keeps the player on row 10 at the elevator and charges
        ' nothing.
        Press(Keys.Down)
        Assert.Equal(10, GameModule.Game._playerY)
        Assert.Equal(TileType.Elevator, Tile(41, 10))
        Assert.Equal(money, GameModule.Game._money)
        Press(Keys.End)
        Assert.Equal(10, GameModule.Game._playerY)
    End Sub

End Class
