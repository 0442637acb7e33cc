''' <summary>
''' Holds the miner's grid position, money, health, metal counts and item flags. It turns moves,
''' digs, hazards, elevator rides and fuses into changes of TileMap and SpriteMap through GetTile,
''' SetTile and SetEdgeMask. InitializeScene must run before any method that touches Sprite.
''' </summary>
Friend NotInheritable Class MineGame
    ''' <summary>
    ''' Created in InitializeScene. SetFacing, Refresh and MoveTo all use it, so they need that call
    ''' first.
    ''' </summary>
    Private Sprite As ScrollLayer
    ''' <summary>
    ''' Set only while a Sopecny or Pieskovec tile dug by DigGround is pending. TileEffect_Complete
    ''' collects the tile and sets the field back to Nothing.
    ''' </summary>
    Friend WithEvents TileEffect As TileTimer
    ''' <summary>
    ''' Not Nothing while a placed charge is burning. UseDynamite refuses a second charge until
    ''' Fuse_Complete clears it.
    ''' </summary>
    Friend WithEvents Fuse As TickNotifier
    ''' <summary>
    ''' Grid column and row of the player. MoveTo keeps them and the sprite's pixel position in
    ''' step, and IsOnGround treats row 3 as the surface.
    ''' </summary>
    Friend _playerX As Integer
    Friend _playerY As Integer
    Friend _digging As Boolean
    Friend _money As Integer
    Friend _health As Integer
    ''' <summary>
    ''' Percent chance, never below 0, that SearchItem notices a matching tile next to the player.
    ''' SetItemState raises it by 10 for the torch, 20 for the lamp and 20 for the Stvorlistok.
    ''' </summary>
    Friend _visibility As Integer
    Friend _torchTimer As Integer
    Friend _lampTimer As Integer
    Friend _platinumCount As Integer
    Friend _goldCount As Integer
    Friend _silverCount As Integer
    Friend _hasPickaxe As Boolean
    Friend _hasShovel As Boolean
    Friend _hasDrill As Boolean
    Friend _torchOn As Boolean
    Friend _lampOn As Boolean
    Friend _hasBucket As Boolean
    Friend _hasPump As Boolean
    Friend _hasRing As Boolean
    Friend _hasCompass As Boolean
    Friend _hasHammer As Boolean
    Friend _hasClover As Boolean
    ''' <summary>
    ''' Counted rather than flagged. SetItemState adds one per find and removes one per loss without
    ''' going below 0, and ChooseTool treats any count above 0 as owned.
    ''' </summary>
    Friend _diamondCount As Integer
    Friend _dynamiteCount As Integer
    ''' <summary>
    ''' The same twelve item tiles that ChooseTool can pick from, in a different order.
    ''' </summary>
    Friend _tools() As TileType = { _
      TileType.Lopata, _
      TileType.Krompac, _
      TileType.Vrtak, _
      TileType.Fakla, _
      TileType.Lampa, _
      TileType.Vedro, _
      TileType.Dynamit, _
      TileType.Primak, _
      TileType.Diamant, _
      TileType.Pumpa, _
      TileType.Stvorlistok, _
      TileType.Prsten _
      }
    ''' <summary>
    ''' While set, moving into Rope or Voda tries to drill it or bail it out, instead of the default
    ''' refusal or wetting.
    ''' </summary>
    Friend _shiftHeld As Boolean
    ''' <summary>
    ''' Deepest row the elevator may reach. UseElevator refuses any target row greater than this,
    ''' and HandleElevator sends the cab straight to it.
    ''' </summary>
    Friend _lowestFloor As Integer
    ''' <summary>
    ''' SetFacing compares against this value to decide whether the image must be mirrored.
    ''' </summary>
    Friend _facing As Direction = Direction.klucOtoc_Vlavo

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The sprite is created first because MoveTo writes its pixel position. The player starts at
    ''' column 36 on surface row 3.
    ''' </summary>
    Friend Sub InitializeScene()
        Sprite = New ScrollLayer
        Sprite.SetImage(Assets.PlayerImage)
        MoveTo(36, 3)
    End Sub

    Friend Sub SetFacing(ByVal newFacing As Direction)
        ' RotateFlip mirrors the image in place, so the sprite follows _facing only by toggling
        ' once per change. Passing the current value leaves the image untouched.
        If _facing <> newFacing Then
            Sprite.GetImage.RotateFlip(System.Drawing.RotateFlipType.RotateNoneFlipX)
            _facing = newFacing
        End If
    End Sub

    Friend Sub Refresh()
        Sprite.MoveUpAndDraw()
    End Sub

    Friend Sub MoveTo(ByVal Newx As Integer, ByVal NewY As Integer)
        _playerX = Newx
        _playerY = NewY
        ' The pixel position is the cell times the cell size, so (36, 3) draws at (864, 108).
        Sprite.SetPosition(_playerX * 24, _playerY * 36)
    End Sub

    Friend Sub GetPosition(ByRef gx As Integer, ByRef gy As Integer)
        gx = _playerX
        ' gy is relative to the scrolled view, so with _offset 40 a player on row 45 reports view
        ' row 5.
        gy = _playerY - GameModule.Board._offset
    End Sub

    ''' <summary>
    ''' DX and DY are added to the grid position. The light timers and the scroll check run before
    ''' the target tile is known, so even a refused step uses up light, and RevealNearby runs after
    ''' every case.
    ''' </summary>
    Friend Sub MovePlayer(ByVal DX As Integer, ByVal DY As Integer)
        Dim NewX As Integer = _playerX + DX
        Dim NewY As Integer = _playerY + DY
        Dim DigItem As TileType
        Dim viewRow As Integer

        ' The literal 0 is passed ByRef, so VB passes a temporary and only viewRow is kept. After
        ' adding DY, viewRow is the player's row inside the view after the move.
        GetPosition(0, viewRow)
        viewRow += DY

        ' Game._torchTimer counts moves. At 0 the torch is switched off through SetItemState,
        ' which sets the timer to -1, so neither branch runs again until the torch is relit.
        If Game._torchTimer > 0 Then
            Game._torchTimer -= 1
        ElseIf Game._torchTimer = 0 Then
            SetItemState(TileType.Fakla, False, True)
        End If

        ' The same countdown for the lamp, which SetItemState starts at 2000.
        If Game._lampTimer > 0 Then
            Game._lampTimer -= 1
        ElseIf Game._lampTimer = 0 Then
            SetItemState(TileType.Lampa, False, True)
        End If

        ' View rows 1 and 18 trigger scrolling. Stepping to row 1 queues a delta of -5, and
        ' stepping to row 18 (18 + 2 = 20) queues +5.
        If viewRow = 1 Then
            Screens.SetPendingDelta(-5)
        ElseIf viewRow + 2 = 20 Then
            Screens.SetPendingDelta(5)
        End If

        ' Column 42 and beyond lie outside the 42-column map, so they are treated as Null and
        ' refused instead of being read.
        If NewX >= 42 Then
            DigItem = TileType.Null
        Else
            DigItem = GetTile(NewX, NewY)
        End If

        Select Case DigItem
            Case TileType.Ramik, TileType.Null
                PlaySound(SoundEffect.NedaSa, False)
                Hud.AddMessage(StringResolver.GetString(258562059), Brushes.Pink, True)
            ' DigGround returns True only for plain Dirt. The player walks into dug dirt but stays
            ' put when a QuestionMark or Nieco turns into a random tile.
            Case TileType.Dirt, TileType.QuestionMark, TileType.Nieco
                If DigGround(DigItem, NewX, NewY) = True Then MoveTo(NewX, NewY)
            ' CaughtTreasure moves the player onto the cleared cell itself, so no MoveTo is needed
            ' here.
            Case TileType.Sopecny, TileType.Pieskovec, TileType.Platina, TileType.Zlato, TileType.Striebro, TileType.Pumpa, TileType.Stvorlistok, TileType.Diamant, TileType.Prsten
                CaughtTreasure(DigItem, NewX, NewY)
            ' Drilling a Rope costs a flat 150 from DigCost and empties the tile, but the player
            ' stays in place.
            Case TileType.Rope
                If _shiftHeld Then
                    If _hasDrill Then
                        PlaySound(SoundEffect.Drill, False)
                        _money -= DigCost(DigItem)
                        SetTile(NewX, NewY, TileType.Empty)
                    Else
                        PlaySound(SoundEffect.Chime, False)
                        Hud.AddMessage(StringResolver.GetString(258562085), Brushes.Tomato, True)
                    End If
                Else
                    PlaySound(SoundEffect.Chime, False)
                    Hud.AddMessage(StringResolver.GetString(258562269), Brushes.DimGray, True)
                End If
            Case TileType.Voda
                ' Without _shiftHeld the tile stays and the player loses 2 health.
                If _shiftHeld Then
                    ' Bailing costs 50 with the pump and 150 without. The four neighbours' edges
                    ' are redrawn because the cell is now open.
                    If _hasBucket Then
                        PlaySound(SoundEffect.Pumpuj, False)
                        _money -= DigCost(DigItem)
                        SetTile(NewX, NewY, TileType.Empty)
                        UpdateNeighborEdges(NewX, NewY)
                    Else
                        Hud.AddMessage(StringResolver.GetString(258562303), Brushes.Tomato, True)
                    End If
                Else
                    PlaySound(SoundEffect.Voda, False)
                    Hud.AddMessage(String.Format(Translate(StringResolver.GetString(258562198)), -2), Brushes.DodgerBlue, False)
                    _health -= 2
                End If
            ' Pramen and Zaval go off when bumped. The flood or cave-in runs from the target cell,
            ' and the player does not move.
            Case TileType.Pramen
                TriggerHazard(NewX, NewY, TileType.Voda)
            Case TileType.Zaval
                TriggerHazard(NewX, NewY, TileType.Dirt)
            Case TileType.Empty, TileType.Elevator
                PlaySound(SoundEffect.Walk, False)
                MoveTo(NewX, NewY)
            ' Building fronts on the surface can be walked across. EnterBuilding later reads the
            ' tile under the player to pick a screen.
            Case TileType.Stena, TileType.LogoBordel, TileType.LogoBank, TileType.Dvere, TileType.LogoDrink, TileType.LogoKoleso, TileType.LogoKriz, TileType.DvereSalon, TileType.DvereObch, TileType.DvereNemoc, TileType.Zachod, TileType.Hradlo
                PlaySound(SoundEffect.WalkOut, False)
                MoveTo(NewX, NewY)
            ' Shaft and cab pieces can be entered only from the Elevator tile. UseElevator
            ' repaints the shaft, and it must return True before the player follows.
            Case TileType.Sachta, TileType.VytahSpodok, TileType.VytahTop, TileType.VytahTopVonku
                If GetTile(_playerX, _playerY) = TileType.Elevator Then
                    If UseElevator(DY) = True Then MoveTo(NewX, NewY)
                Else
                    PlaySound(SoundEffect.NedaSa, False)
                    Hud.AddMessage(StringResolver.GetString(258562232), Brushes.White, True)
                End If
            ' Roof and sky tiles allow only sideways steps.
            Case TileType.StrechaLeft, TileType.Strecha, TileType.StrechaRight, TileType.Obloha
                If DY = 0 Then
                    PlaySound(SoundEffect.WalkOut, False)
                    MoveTo(NewX, NewY)
                Else
                    PlaySound(SoundEffect.NedaSa, False)
                    Hud.AddMessage(StringResolver.GetString(258557784), Brushes.PaleTurquoise, True)
                End If
            Case TileType.Podlaha
                PlaySound(SoundEffect.NedaSa, False)
                Hud.AddMessage(StringResolver.GetString(258557812), Brushes.Green, True)
            Case TileType.Kaktus
                PlaySound(SoundEffect.Ouch, False)
                Hud.AddMessage(StringResolver.GetString(258557714), Brushes.Red, True)
                _health -= 1
            ' Any tile type not listed is reported rather than ignored, and the move is not made.
            Case Else
                LogAndShowMessage(String.Format(StringResolver.GetString(258557726), DigItem.ToString), MsgBoxStyle.Critical, True)
        End Select

        RevealNearby(NewX, NewY)
    End Sub

    ''' <summary>
    ''' Turns hidden Nieco tiles near the player into QuestionMark marks, and marks into random
    ''' contents. It changes at most one tile per call, with _visibility as the odds. The three
    ''' Static locals keep their values between calls.
    ''' </summary>
    Private Sub RevealNearby(ByVal newx As Integer, ByVal newy As Integer)
        Static lastMarked As Point
        Static justRevealed As Boolean
        ' recent holds the last nine positions, indices 0 to 8. All start at (0, 0), so that cell
        ' counts as visited until nine other positions push it out.
        Static recent(8) As Point
        Dim found As Point
        Dim x As Integer

        ' justRevealed skips the call right after a reveal, so two reveals never happen on
        ' consecutive moves.
        If justRevealed Then
            justRevealed = False
            Exit Sub
        End If

        ' A position already among the recent ones reveals nothing, so stepping back and
        ' forth does not roll again.
        For x = 0 To 9 - 1
            If recent(x).X = newx AndAlso recent(x).Y = newy Then
                Exit Sub
            End If
        Next

        ' Shifts the list one place toward the end, dropping the oldest entry at index 8, and puts
        ' the new position first. A call that exits early above records no position.
        Array.Copy(recent, 0, recent, 1, 8)
        recent(0).X = newx
        recent(0).Y = newy

        ' Nieco is searched first. A QuestionMark gets a chance only when there is no Nieco at all
        ' in the 3 by 3 block.
        If SearchItem(TileType.Nieco, newx, newy, found) Then
            If found.X <> -1 Then
                lastMarked.X = found.X
                lastMarked.Y = found.Y
                SetTile(found.X, found.Y, TileType.QuestionMark)
                justRevealed = True
            End If
        ElseIf SearchItem(TileType.QuestionMark, newx, newy, found) Then
            ' VB reads found.X = lastMarked.X = False as (found.X = lastMarked.X) = False. So this
            ' accepts any QuestionMark whose position differs from lastMarked, the one most recently
            ' made from Nieco.
            If found.X <> -1 AndAlso ((found.X = lastMarked.X = False) Or (found.Y = lastMarked.Y = False)) Then
                Dim i As TileType = GetRandomTile()
                SetTile(found.X, found.Y, i)
                UpdateNeighborEdges(found.X, found.Y)
                justRevealed = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scans the 3 by 3 block around (x, y), centre included, column by column. It stops at the
    ''' first tile equal to wanted after a single roll, so later matches in the block get no roll in
    ''' this call.
    ''' </summary>
    Private Function SearchItem(ByVal wanted As TileType, ByVal x As Integer, ByVal y As Integer, ByRef Result As Point) As Boolean
        Dim dx, dy As Integer
        Dim item As TileType
        Dim r As Integer

        Result.X = -1

        For dx = x - 1 To x + 1
            For dy = y - 1 To y + 1
                If IsInArea(dx, dy) Then
                    item = GetTile(dx, dy)

                    If item = wanted Then

                        r = Session.NextRandom(1, 100)

                        ' _visibility works as a percent chance: at 30, a roll of 1 to 30 notices
                        ' the tile. A match that is not noticed still returns True with Result.X
                        ' left at -1. RevealNearby then does nothing and also skips its QuestionMark
                        ' search.
                        If r <= _visibility Then
                            Result.X = dx
                            Result.Y = dy
                        End If

                        Return True
                    End If
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Credits the item, then plays its sound, empties the cell and moves the player onto it.
    ''' Silver, gold and platinum add a random amount, the four special items are switched on
    ''' through SetItemState, and Sopecny and Pieskovec only cost money.
    ''' </summary>
    Private Sub CaughtTreasure(ByVal Item As TileType, ByVal x As Integer, ByVal y As Integer)
        Dim amount As Integer

        Select Case Item

            Case TileType.Striebro
                amount = Session.NextRandom(1, 8)
                Hud.AddMessage(String.Format(Translate(StringResolver.GetString(258557735)), amount), Brushes.White, False)
                _silverCount += amount

            Case TileType.Zlato
                amount = Session.NextRandom(1, 7)
                Hud.AddMessage(String.Format(Translate(StringResolver.GetString(258557893)), amount), Brushes.Gold, False)
                _goldCount += amount

            Case TileType.Platina
                amount = Session.NextRandom(1, 6)
                Hud.AddMessage(String.Format(Translate(StringResolver.GetString(258557921)), amount), Brushes.LightBlue, False)
                _platinumCount += amount

            Case TileType.Pumpa, TileType.Stvorlistok, TileType.Diamant, TileType.Prsten
                SetItemState(Item, True, True)

            Case TileType.Sopecny, TileType.Pieskovec
                ' DigCost also shows the hard-rock message for these two tiles, so the charge and
                ' the message come together.
                _money -= DigCost(Item)

            Case Else
                LogAndShowMessage(String.Format(StringResolver.GetString(258557825), Item.ToString), MsgBoxStyle.Critical, True)
                ' An unknown item leaves the map and the player unchanged.
                Exit Sub
        End Select

        PlayTileSound(Item)
        SetTile(x, y, TileType.Empty)
        MoveTo(x, y)
    End Sub

    ''' <summary>
    ''' Dirt is charged and cleared. Any other tile passed here (QuestionMark or Nieco) is replaced
    ''' by a GetRandomTile result and the function returns False, so MovePlayer keeps the player
    ''' where they are.
    ''' </summary>
    Private Function DigGround(ByVal DigItem As TileType, ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim newTile As TileType
        Dim playDigSound As Boolean = True

        If DigItem = TileType.Dirt Then
            _money -= DigCost(TileType.Dirt)
            newTile = TileType.Empty
            ' Assigning to the function name sets the return value. Every other path leaves it
            ' False.
            DigGround = True
        Else
            newTile = GetRandomTile()
            Select Case newTile
                ' Every GetRandomTile outcome has a case. These seven, and Rope below, cost the
                ' dirt price, while Sopecny and Pieskovec are charged later through
                ' CaughtTreasure.
                Case TileType.Voda, TileType.Platina, TileType.Zlato, TileType.Striebro, TileType.Pumpa, TileType.Stvorlistok, TileType.Diamant
                    _money -= DigCost(TileType.Dirt)

                Case TileType.Rope
                    _money -= DigCost(TileType.Dirt)

                Case TileType.Sopecny, TileType.Pieskovec
                    ' The new Sopecny or Pieskovec tile is written below first. It is collected
                    ' later, when TileEffect fires and TileEffect_Complete calls CaughtTreasure at
                    ' (x, y).
                    TileEffect = New TileTimer()
                    TileEffect.Start(newTile, x, y)

                ' The hazard runs before the SetTile below. The dug cell is therefore still Nieco
                ' or QuestionMark during the flood, and is then written as the Pramen or Zaval
                ' tile.
                Case TileType.Pramen
                    playDigSound = False
                    TriggerHazard(x, y, TileType.Voda)

                Case TileType.Zaval
                    playDigSound = False
                    TriggerHazard(x, y, TileType.Dirt)
            End Select
        End If

        If playDigSound Then PlaySound(SoundEffect.DigDirt, False)

        ' SetTile comes before UpdateNeighborEdges so the neighbours see the new tile when their
        ' masks are computed.
        SetTile(x, y, newTile)
        UpdateNeighborEdges(x, y)

        Return DigGround
    End Function

    ''' <summary>
    ''' Only the four orthogonal neighbours are refreshed, not (PosX, PosY) itself. UpdateEdgeMask
    ''' skips any that are off the map or not diggable.
    ''' </summary>
    Friend Sub UpdateNeighborEdges(ByVal PosX As Integer, ByVal PosY As Integer)
        UpdateEdgeMask(PosX - 1, PosY)
        UpdateEdgeMask(PosX, PosY - 1)
        UpdateEdgeMask(PosX + 1, PosY)
        UpdateEdgeMask(PosX, PosY + 1)
    End Sub

    ''' <summary>
    ''' In the mask, 1 means left is open, 2 up, 4 right and 8 down. Left and down open give 1 + 8 =
    ''' 9, which maps to LiquidCorner5. Only two adjacent sides, three sides or all four have a
    ''' shape. One side, opposite sides or none give Hracia.
    ''' </summary>
    Private Function EdgeForMask(ByVal mask As Integer) As ItemKind
        Select Case mask
            ' Two adjacent open sides: 3 is left and up, 6 is up and right, C is right and down.
            Case &H3S
                Return ItemKind.LiquidCorner1
            Case &H6S
                Return ItemKind.LiquidCorner2
            Case &HCS
                Return ItemKind.LiquidCorner6
            Case &H9S
                Return ItemKind.LiquidCorner5

            ' Three open sides: 7 is left, up and right, E is up, right and down, D is left, right
            ' and down, B is left, up and down.
            Case &H7S
                Return ItemKind.LiquidLeft1
            Case &HES
                Return ItemKind.LiquidLeft2
            Case &HDS
                Return ItemKind.LiquidLeft3
            Case &HBS
                Return ItemKind.LiquidLeft4

            Case &HFS
                Return ItemKind.LiquidFull

            Case Else
                Return ItemKind.Hracia
        End Select
    End Function

    ''' <summary>
    ''' Builds the open-side mask for one diggable cell and stores the matching shape in SpriteMap.
    ''' Neighbours off the map count as closed. For example, an Empty cell above plus an Empty cell
    ''' to the right give 2 + 4 = 6, which is LiquidCorner2.
    ''' </summary>
    Private Sub UpdateEdgeMask(ByVal x As Integer, ByVal y As Integer)
        Dim item As TileType
        Dim mask As Integer
        Dim edge As ItemKind

        If IsInArea(x, y) = False Then Exit Sub
        item = GetTile(x, y)
        ' Cells that are not diggable keep their current SpriteMap entry.
        If IsDiggable(item) = False Then Exit Sub

        If IsInArea(x - 1, y) = True Then
            item = GetTile(x - 1, y)
            If IsFreeForLiquid(item) Then
                mask = 1
            End If
        End If

        If IsInArea(x, y - 1) = True Then
            item = GetTile(x, y - 1)
            If IsFreeForLiquid(item) Then
                mask = mask + &H2S
            End If
        End If

        If IsInArea(x + 1, y) = True Then
            item = GetTile(x + 1, y)
            If IsFreeForLiquid(item) Then
                mask = mask + &H4S
            End If
        End If

        If IsInArea(x, y + 1) = True Then
            item = GetTile(x, y + 1)
            If IsFreeForLiquid(item) Then
                mask = mask + &H8S
            End If
        End If

        edge = EdgeForMask(mask)

        SetEdgeMask(x, y, edge)
    End Sub

    ''' <summary>
    ''' Each listed case has an empty body and leaves the Select, so it reaches the Return True
    ''' below. VB cases do not fall through to Case Else.
    ''' </summary>
    Private Function IsFreeForLiquid(ByVal Item As TileType) As Boolean
        Select Case Item
            Case TileType.Empty
            Case TileType.Pieskovec
            Case TileType.Sopecny
            Case TileType.Striebro
            Case TileType.Zlato
            Case TileType.Platina
            Case TileType.Prsten
            Case TileType.Pumpa
            Case TileType.Stvorlistok
            Case TileType.Diamant
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Uses the same empty-case pattern, so the five listed tiles return True. UpdateEdgeMask uses
    ''' it to decide which cells carry an edge shape.
    ''' </summary>
    Friend Function IsDiggable(ByVal Item As TileType) As Boolean
        Select Case Item
            Case TileType.Dirt
            Case TileType.Nieco
            Case TileType.QuestionMark
            Case TileType.Voda
            Case TileType.Rope
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Picks what a QuestionMark or Nieco holds. The roll is shifted by _playerX - _playerY - 39,
    ''' so deeper rows push i down toward the rarer low bands. At column 20, row 50, a roll of 500
    ''' gives 500 + 20 - 50 - 39 = 431, which is Sopecny.
    ''' </summary>
    Private Function GetRandomTile() As TileType
        Dim i As Integer

        i = Session.NextRandom(1, 1040) + (1 - (40 - _playerX) - _playerY)

        ' The bounds overlap at each edge, but the first test wins, so i = 810 is Pieskovec and i
        ' = 570 is Rope.
        If i >= 810 Then Return TileType.Pieskovec
        If i <= 810 And i >= 570 Then Return TileType.Rope
        If i <= 570 And i >= 400 Then Return TileType.Sopecny
        If i <= 400 And i >= 300 Then Return TileType.Zaval
        If i <= 300 And i >= 240 Then Return TileType.Pramen

        If i <= 240 And i >= 70 Then Return TileType.Striebro
        If i <= 70 And i >= 30 Then Return TileType.Zlato
        If i <= 30 And i >= 2 Then Return TileType.Platina

        ' At the low end, 1 or 2 give Stvorlistok, -1 gives Diamant and -3 gives Pumpa. Values 0,
        ' -2 and anything below -3 fall through to Voda.
        If i <= 2 And i > 0 Then Return TileType.Stvorlistok
        If 0 > i And i > -2 Then Return TileType.Diamant

        If -2 > i And i > -4 Then Return TileType.Pumpa

        Return TileType.Voda
    End Function

    ''' <summary>
    ''' Rope and Voda return fixed prices before any tool discount. Other tiles cost baseCost times
    ''' (10 - tools), where tools counts shovel, pickaxe and Stvorlistok (0 to 3), and having none
    ''' doubles baseCost. A tile with no case keeps baseCost 0 and costs nothing.
    ''' </summary>
    Private Function DigCost(ByRef Item As TileType) As Integer
        Dim tools As Integer
        Dim baseCost As Double

        Select Case Item
            Case TileType.Pieskovec
                baseCost = 0.5
                Hud.AddMessage(StringResolver.GetString(258557865), Brushes.SandyBrown, True)
            Case TileType.Dirt
                baseCost = 1
            Case TileType.Sopecny
                baseCost = 1.5
                Hud.AddMessage(StringResolver.GetString(258557510), Brushes.SaddleBrown, True)
            Case TileType.Rope
                Return 150
            Case TileType.Voda
                If _hasPump = True Then
                    Return 50
                Else
                    Return 150
                End If
        End Select

        If _hasShovel = True Then
            tools = 1
        End If

        If _hasPickaxe = True Then
            tools += 1
        End If

        If _hasClover = True Then
            tools += 1
        End If

        If tools = 0 Then
            baseCost = baseCost * 2
        End If

        ' CInt rounds half to even. Dirt with no tools costs 2 * 10 = 20, and with shovel and
        ' pickaxe it costs 8. Pieskovec with only a shovel is 4.5, which becomes 4, and with all
        ' three it is 3.5, which also becomes 4.
        Return CInt((10 - tools) * baseCost)
    End Function

    ''' <summary>
    ''' Runs a flood (Voda), a cave-in (Dirt) or an explosion (Dynamit) around (PosX, PosY). It
    ''' changes tiles in a square or band, redraws edges there and subtracts the resulting damage
    ''' from _health once at the end. Any other Item does nothing.
    ''' </summary>
    Friend Sub TriggerHazard(ByVal PosX As Integer, ByVal PosY As Integer, ByVal Item As TileType)
        Dim i As Integer
        Dim j As Integer
        ' damage starts at 0, so any path that does not set it leaves _health unchanged at the
        ' end.
        Dim damage As Integer
        Dim radius As Integer
        Dim x As Integer
        Dim y As Integer
        Dim tile As TileType
        Dim span As Integer
        Dim itemName As String = String.Empty
        Dim owned As Boolean

        Select Case Item
            Case TileType.Voda
                PlaySound(SoundEffect.Pramen, False)
                ' For example, radius 4 with a multiplier roll of 3 deals 12 damage.
                radius = Session.NextRandom(1, 10)
                damage = Session.NextRandom(1, 3) * radius
                Hud.AddMessage(String.Format(Translate(StringResolver.GetString(258557547)), 0 - damage), Brushes.DeepSkyBlue, False)
                ' owned is True when the player holds the chosen item, so a flood takes away
                ' one owned item without a message. For Dynamit and Diamant only one unit is
                ' removed.
                tile = ChooseTool(owned, itemName)
                If owned Then
                    Hud.AddMessage(String.Format(Translate(StringResolver.GetString(258557454)), itemName), Brushes.Red, False)
                    SetItemState(tile, False, False)
                End If
                ' The flood covers columns PosX - radius to PosX + radius and rows PosY to PosY +
                ' radius, so it only spreads downward. With radius 4 that is 9 columns by 5 rows.
                ' Only Empty cells fill, but every cell in range gets its neighbours' edges
                ' recomputed.
                span = radius * 2
                x = PosX - radius
                y = PosY
                For i = 0 To span
                    For j = 0 To radius
                        If IsInArea(x + i, y + j) Then
                            If GetTile(x + i, y + j) = TileType.Empty Then
                                SetTile(x + i, y + j, TileType.Voda)
                            End If
                            UpdateNeighborEdges(x + i, y + j)
                        End If
                    Next
                Next

            Case TileType.Dirt
                PlaySound(SoundEffect.Zaval, False)
                radius = Session.NextRandom(1, 6)
                ' Rolls 1 to 3 each take about half of one metal, if any is held. CInt(n / 2 +
                ' 0.5) takes 3 of 5 but 2 of 4, since 2.5 rounds to even. Other rolls cost no
                ' metal.
                Select Case radius

                    Case 1
                        If _platinumCount > 0 Then
                            damage = CInt(_platinumCount / 2 + 0.5)
                            _platinumCount -= damage
                            Hud.AddMessage(String.Format(Translate(StringResolver.GetString(258557651)), 0 - damage), Brushes.Tomato, False)
                        End If
                    Case 2
                        If _goldCount > 0 Then
                            damage = CInt(_goldCount / 2 + 0.5)
                            _goldCount -= damage
                            Hud.AddMessage(String.Format(Translate(StringResolver.GetString(258557683)), 0 - damage), Brushes.Tomato, False)
                        End If
                    Case 3
                        If _silverCount > 0 Then
                            damage = CInt(_silverCount / 2 + 0.5)
                            _silverCount -= damage
                            Hud.AddMessage(String.Format(Translate(StringResolver.GetString(258557679)), 0 - damage), Brushes.Tomato, False)
                        End If
                End Select

                ' radius is reused here. The metal loss above never reaches _health, because damage
                ' is overwritten on the next line.
                radius = Session.NextRandom(1, 2)
                damage = Session.NextRandom(1, 9) * radius
                Hud.AddMessage(String.Format(Translate(StringResolver.GetString(258557581)), 0 - damage), Brushes.Red, False)
                ' The cave-in square is 3 by 3 for radius 1 and 5 by 5 for radius 2, centred on
                ' (PosX, PosY).
                span = radius * 2
                x = PosX - radius
                y = PosY - radius

                For i = 0 To span
                    For j = 0 To span
                        If IsInArea(x + i, y + j) Then
                            If GetTile(x + i, y + j) = TileType.Empty Then
                                ' radius is reused as a one-in-four roll. The square's bounds were
                                ' already fixed in span, x and y.
                                radius = Session.NextRandom(1, 4)
                                If radius = 1 Then
                                    tile = TileType.Nieco
                                Else
                                    tile = TileType.Dirt
                                End If
                                SetTile(x + i, y + j, tile)
                            End If
                            UpdateNeighborEdges(x + i, y + j)
                        End If
                    Next
                Next

            Case TileType.Dynamit
                PlaySound(SoundEffect.Vybuch, False)
                ' The centre cell is overwritten before the blast loop, so the loop does not clear
                ' it. A Prsten appears only in column 2 above row 8, with the compass held and no
                ' ring yet.
                If PosX = 2 And PosY < 8 And _hasRing = False And _hasCompass Then
                    SetTile(PosX, PosY, TileType.Prsten)
                Else
                    SetTile(PosX, PosY, TileType.Zlato)
                End If
                radius = Session.NextRandom(2, 5)
                span = radius * 2
                x = PosX - radius
                y = PosY - radius
                ' Dirt opens up and Nieco becomes a visible QuestionMark. All other tiles in the
                ' square stay as they are.
                For i = 0 To span
                    For j = 0 To span
                        If IsInArea(x + i, y + j) Then
                            tile = GetTile(x + i, y + j)
                            Select Case tile
                                Case TileType.Dirt
                                    SetTile(x + i, y + j, TileType.Empty)
                                Case TileType.Nieco
                                    SetTile(x + i, y + j, TileType.QuestionMark)
                            End Select
                            UpdateNeighborEdges(x + i, y + j)
                        End If
                    Next
                Next

                ' The stick is removed here, at detonation, not when UseDynamite places it.
                SetItemState(TileType.Dynamit, False, False)

                ' CInt rounds the straight-line distance: 4 across and 3 up gives 5, which means
                ' 25 damage. Beyond 7, damage stays 0 and no message is shown.
                i = CInt(Math.Sqrt(((_playerX - PosX) ^ 2) + ((_playerY - PosY) ^ 2)))
                If i <= 3 Then
                    damage = 50
                ElseIf i <= 5 Then
                    damage = 25
                ElseIf i <= 7 Then
                    damage = Session.NextRandom(2, 16)
                End If
                If damage <> 0 Then _
                Hud.AddMessage(String.Format(Translate(StringResolver.GetString(258557271)), 0 - damage), Brushes.Red, False)
        End Select

        ' The one place this method changes health, shared by all three hazards.
        _health -= damage

    End Sub

    ''' <summary>
    ''' Needs no burning fuse, at least one stick and a lit torch, and refuses on the surface or in
    ''' column 41, where the elevator runs. The Dynamit tile is placed under the player, and
    ''' Fuse_Complete later sets off TriggerHazard at that cell.
    ''' </summary>
    Friend Sub UseDynamite()
        If Not Fuse Is Nothing Then
            Exit Sub
        End If
        If _dynamiteCount = 0 Then
            Hud.AddMessage(StringResolver.GetString(258557303), Brushes.White, True)
        Else
            If _torchOn = False Then
                Hud.AddMessage(StringResolver.GetString(258557294), Brushes.White, True)
            Else
                If IsOnGround() = True Or _playerX = 41 Then
                    Hud.AddMessage(StringResolver.GetString(258557190), Brushes.White, True)
                Else
                    SetTile(_playerX, _playerY, TileType.Dynamit)
                    Fuse = New TickNotifier
                    Fuse.Start(_playerX, _playerY)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns an item on or off. State True adds or counts the item, and False removes it, silently
    ''' for most items. Fakla and Lampa also change visibility and their timers, and they report
    ''' both switching on and switching off.
    ''' </summary>
    Friend Sub SetItemState(ByVal Item As TileType, ByVal State As Boolean, ByVal ShowMessage As Boolean)
        Select Case Item
            Case TileType.Lopata
                If ShowMessage Then
                    If State Then
                        Hud.AddMessage(StringResolver.GetString(258557216), Brushes.White, True)
                    End If
                End If
                _hasShovel = State

            Case TileType.Krompac
                If ShowMessage Then
                    If State Then
                        Hud.AddMessage(StringResolver.GetString(258557407), Brushes.White, True)
                    End If
                End If
                _hasPickaxe = State

            Case TileType.Vrtak
                If ShowMessage Then
                    If State Then
                        Hud.AddMessage(StringResolver.GetString(258557432), Brushes.White, True)
                    End If
                End If
                _hasDrill = State

            Case TileType.Fakla
                If ShowMessage Then
                    Hud.AddMessage(CStr(IIf(State, StringResolver.GetString(258557332), StringResolver.GetString(258557360))), Brushes.White, True)
                End If
                _torchOn = State
                ' Switching off takes the 10 back, and the clamp keeps the total at 0 or more. The
                ' value 1500 restarts the countdown that MovePlayer runs.
                Game._visibility += CInt(IIf(State, 10, -10))
                If Game._visibility < 0 Then
                    Game._visibility = 0
                End If
                Game._torchTimer = CInt(IIf(State, 1500, -1))

            Case TileType.Lampa
                If ShowMessage Then
                    Hud.AddMessage(CStr(IIf(State, StringResolver.GetString(258557356), StringResolver.GetString(258556999))), Brushes.White, True)
                End If
                _lampOn = State
                Game._visibility += CInt(IIf(State, 20, -20))
                If Game._visibility < 0 Then
                    Game._visibility = 0
                End If
                Game._lampTimer = CInt(IIf(State, 2000, -1))

            Case TileType.Vedro
                If ShowMessage Then
                    If State Then
                        Hud.AddMessage(StringResolver.GetString(258557025), Brushes.White, True)
                    End If
                End If
                _hasBucket = State

            Case TileType.Pumpa
                If ShowMessage Then
                    If State Then
                        Hud.AddMessage(StringResolver.GetString(258556955), Brushes.DeepSkyBlue, True)
                    End If
                End If
                _hasPump = State

            Case TileType.Stvorlistok
                If ShowMessage Then
                    If State Then
                        Hud.AddMessage(StringResolver.GetString(258556985), Brushes.LawnGreen, True)
                    End If
                End If
                _hasClover = State
                Game._visibility += CInt(IIf(State, 20, -20))
                If Game._visibility < 0 Then
                    Game._visibility = 0
                End If

            ' Counted items: True adds one, and False removes one only if any are left.
            ' ShowMessage matters only when adding.
            Case TileType.Dynamit
                If State Then
                    If ShowMessage Then
                        Hud.AddMessage(StringResolver.GetString(258557136), Brushes.OrangeRed, True)
                    End If
                    _dynamiteCount += 1
                ElseIf _dynamiteCount > 0 Then
                    _dynamiteCount -= 1
                End If

            Case TileType.Diamant
                If State Then
                    If ShowMessage Then
                        Hud.AddMessage(StringResolver.GetString(258557168), Brushes.LightCyan, True)
                    End If
                    _diamondCount += 1
                ElseIf _diamondCount > 0 Then
                    _diamondCount -= 1
                End If

            Case TileType.Primak
                If ShowMessage And State Then
                    Hud.AddMessage(StringResolver.GetString(258557162), Brushes.LightYellow, True)
                End If
                _hasHammer = State

            Case TileType.Prsten
                If ShowMessage And State Then
                    Hud.AddMessage(StringResolver.GetString(258557084), Brushes.LightGoldenrodYellow, True)
                End If
                _hasRing = State
        End Select
    End Sub

    ''' <summary>
    ''' Picks one of the twelve items at random for a flood to take. owned tells whether the player
    ''' has it, and a lit torch or lamp counts as owned. Any other roll returns Empty with owned
    ''' False.
    ''' </summary>
    Private Function ChooseTool(ByRef owned As Boolean, ByRef name As String) As TileType
        ' Twelve outcomes, one per item. name holds the item's name for the warning.
        Select Case Session.NextRandom(1, 12)

            Case 1
                name = Translate(StringResolver.GetString(258557095))
                owned = _hasPickaxe
                Return TileType.Krompac
            Case 2
                name = Translate(StringResolver.GetString(258556752))
                owned = _hasShovel
                Return TileType.Lopata
            Case 3
                name = Translate(StringResolver.GetString(258556767))
                owned = _hasDrill
                Return TileType.Vrtak
            Case 4
                name = Translate(StringResolver.GetString(258556747))
                owned = _torchOn
                Return TileType.Fakla
            Case 5
                name = Translate(StringResolver.GetString(258556791))
                owned = _lampOn
                Return TileType.Lampa
            Case 6
                name = Translate(StringResolver.GetString(258556768))
                owned = _hasBucket
                Return TileType.Vedro
            Case 7
                name = Translate(StringResolver.GetString(258556783))
                owned = _hasPump
                Return TileType.Pumpa
            Case 8
                name = Translate(StringResolver.GetString(258556696))
                owned = _hasClover
                Return TileType.Stvorlistok
            Case 9
                name = Translate(StringResolver.GetString(258556679))
                owned = _dynamiteCount > 0
                Return TileType.Dynamit
            Case 10
                name = Translate(StringResolver.GetString(258556724))
                owned = _diamondCount > 0
                Return TileType.Diamant
            Case 11
                name = Translate(StringResolver.GetString(258556706))
                owned = _hasHammer
                Return TileType.Primak
            Case 12
                name = Translate(StringResolver.GetString(258556881))
                owned = _hasRing
                Return TileType.Prsten
            Case Else
                owned = False
                Return TileType.Empty
        End Select
    End Function

    ''' <summary>
    ''' Acts on the tile under the player. Only a screen change plays the door sound. The Salon
    ''' refusal, Zachod and any other tile exit early with a message.
    ''' </summary>
    Friend Sub EnterBuilding()
        Select Case GetTile(_playerX, _playerY)
            Case TileType.DvereNemoc
                CurrentScreen = Localization.Screen.Nemocnica

            Case TileType.DvereSalon
                ' The Salon needs 5000 money to enter, but the money is not spent here.
                If _money < 5000 Then
                    Hud.AddMessage(StringResolver.GetString(258556890), Brushes.White, True)
                    Exit Sub
                Else
                    CurrentScreen = Localization.Screen.Bar
                End If

            Case TileType.Dvere
                CurrentScreen = Localization.Screen.Banka

            Case TileType.DvereObch
                CurrentScreen = Localization.Screen.Obchod

            Case TileType.Zachod
                PlaySound(SoundEffect.Splash, False)
                Hud.AddMessage(StringResolver.GetString(258556918), Brushes.Brown, True)
                Exit Sub

            Case Else
                Hud.AddMessage(StringResolver.GetString(258556825), Brushes.Red, True)
                Exit Sub
        End Select

        PlaySound(SoundEffect.DoorOpen, False)
    End Sub

    ''' <summary>
    ''' Repaints column 41 so the three-tile cab (top, Elevator, bottom) moves by rows. It does not
    ''' move the player; the caller does. A target above row 3 changes nothing and returns False.
    ''' </summary>
    Friend Function UseElevator(ByVal rows As Integer) As Boolean
        ' rows is the row change. A target below _lowestFloor is refused and returns False.
        If _lowestFloor < _playerY + rows Then
            PlaySound(SoundEffect.NedaSa, False)
            Hud.AddMessage(StringResolver.GetString(258556850), Brushes.White, True)
            Exit Function
        End If

        ' Leaving from surface row 3 costs 30 money. Other rides only play the elevator sound.
        If _playerY + rows >= 3 Then
            If _playerY = 3 Then
                PlaySound(SoundEffect.Peniaze, False)
                _money -= 30
            Else
                PlaySound(SoundEffect.Elevator, False)
            End If

            Dim newY As Integer
            Dim tile As TileType
            ' The old cab's three cells are cleared first, to sky at and above the surface and to
            ' shaft below it. A one-row move then draws the new cab over the overlap. From row 10
            ' to row 20, rows 9 to 11 become Sachta, then rows 19, 20 and 21 become VytahTop,
            ' Elevator and VytahSpodok.
            If IsOnGround() Or _playerY - 1 = 3 Then
                tile = TileType.Obloha
            Else
                tile = TileType.Sachta
            End If

            SetTile(41, _playerY - 1, tile)
            SetTile(41, _playerY, If(IsOnGround(), TileType.Obloha, TileType.Sachta))
            SetTile(41, _playerY + 1, TileType.Sachta)

            newY = _playerY + rows
            ' VytahTopVonku is the top piece when the cab stops at the surface or on the row just
            ' below it.
            If newY = 3 Or newY - 1 = 3 Then
                tile = TileType.VytahTopVonku
            Else
                tile = TileType.VytahTop
            End If

            SetTile(41, newY - 1, tile)
            SetTile(41, newY, TileType.Elevator)
            SetTile(41, newY + 1, TileType.VytahSpodok)

            Return True
        End If
    End Function

    ''' <summary>
    ''' Makes a full ride. Up goes to row 3 and resets the view offset to 0. Down goes to
    ''' _lowestFloor and sets the offset so the player shows on view row 5, for example offset 35 at
    ''' row 40.
    ''' </summary>
    Friend Sub HandleElevator(ByVal up As Boolean)
        Dim rows As Integer
        ' On the surface, up True walks to column 19. False rides down from column 41, or first
        ' walks to the elevator at (41, 3).
        If IsOnGround() Then
            If up Then
                If _playerX <> 19 Then
                    PlaySound(SoundEffect.WalkOut, False)
                    MoveTo(19, _playerY)
                End If
            Else
                If _playerX = 41 Then
                    rows = _lowestFloor - _playerY
                    UseElevator(rows)
                    MoveTo(_playerX, _lowestFloor)
                    GameModule.Board._offset = _playerY - 5
                Else
                    PlaySound(SoundEffect.WalkOut, False)
                    MoveTo(41, 3)
                End If
            End If
        Else
            If _playerX = 41 Then
                If up Then
                    PlaySound(SoundEffect.Elevator, False)
                    rows = _playerY - 3
                    UseElevator(-rows)
                    MoveTo(41, 3)
                    GameModule.Board._offset = 0
                Else
                    If Not _playerY = _lowestFloor Then
                        PlaySound(SoundEffect.Elevator, False)
                        rows = _lowestFloor - _playerY
                        UseElevator(rows)
                        MoveTo(_playerX, _lowestFloor)
                        GameModule.Board._offset = _playerY - 5
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Surface shortcuts: keys 1 to 4 jump to columns 6, 15, 23 and 30 on the current row.
    ''' Underground they do nothing.
    ''' </summary>
    Friend Sub HandleDigitKey(ByVal KeyCode As Keys)
        If IsOnGround() Then
            Select Case KeyCode
                Case Keys.D1
                    MoveTo(6, _playerY)
                Case Keys.D2
                    MoveTo(15, _playerY)
                Case Keys.D3
                    MoveTo(23, _playerY)
                Case Keys.D4
                    MoveTo(30, _playerY)
            End Select
        End If
    End Sub

    Private Function GetTile(ByVal x As Integer, ByVal y As Integer) As TileType
        ' Row-major with 42 columns, so (5, 2) is index 89. There is no bounds check here;
        ' IsInArea gives the valid 42 by 126 range.
        Return TileMap(y * 42 + x)
    End Function

    Private Function IsInArea(ByVal x As Integer, ByVal y As Integer) As Boolean
        If y < 0 Or y >= 126 Then Return False
        If x < 0 Or x >= 42 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Uses the same row-major index as GetTile and is also unchecked. The area loops in this class
    ''' test IsInArea before writing.
    ''' </summary>
    Friend Sub SetTile(ByVal x As Integer, ByVal y As Integer, ByVal tile As TileType)
        TileMap(y * 42 + x) = tile
    End Sub

    ''' <summary>
    ''' SpriteMap runs parallel to TileMap with the same index, holding the edge shape for each
    ''' cell.
    ''' </summary>
    Friend Sub SetEdgeMask(ByVal x As Integer, ByVal y As Integer, ByVal edge As ItemKind)
        SpriteMap(y * 42 + x) = edge
    End Sub

    ''' <summary>
    ''' Row 3 counts as the surface here, for the elevator fare and for the elevator's sky tiles.
    ''' </summary>
    Friend Function IsOnGround() As Boolean
        Return _playerY = 3
    End Function

    ''' <summary>
    ''' Runs when the timer started in DigGround fires. The pending tile is collected through
    ''' CaughtTreasure, which also moves the player there, and clearing the field lets the next dig
    ''' start a new timer.
    ''' </summary>
    Private Sub TileEffect_Complete(ByVal tile As TileType, ByVal x As Integer, ByVal y As Integer) Handles TileEffect.OnTime
        CaughtTreasure(tile, x, y)
        TileEffect.Dispose()
        TileEffect = Nothing
    End Sub

    ''' <summary>
    ''' Runs when the fuse expires. It explodes at the cell where UseDynamite placed the charge,
    ''' then clears Fuse so another stick can be lit.
    ''' </summary>
    Private Sub Fuse_Complete(ByVal x As Integer, ByVal y As Integer) Handles Fuse.OnTime
        PlaySound(SoundEffect.Vybuch, False)
        TriggerHazard(x, y, TileType.Dynamit)
        Fuse.Dispose()
        Fuse = Nothing
    End Sub

End Class
