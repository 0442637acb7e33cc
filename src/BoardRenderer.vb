Friend NotInheritable Class BoardRenderer

    'Budujem obraz viditelnej oblasti
    Dim _view As Bitmap    'Viditelna oblast
    Dim _graphics As Graphics
    Friend _tiles As Bitmap
    Dim _background As Bitmap   'Backgroundy
    Dim _edgeSprites As Bitmap  'Tlacidla v obrazkoch
    Dim offset As Integer   'Posunutie o ktore posuvam Dim v obrazku
    Friend _offset As Integer  'O kolko sa pohlo nieco v X alebo Y


    Friend Sub New()
        _view = New Bitmap(1008, 820)
        _graphics = Graphics.FromImage(_view)
    End Sub
    Friend Sub LoadImages()
        'Vytvaram si priame objekty nahravania Tlacidiel s perom

        Me._tiles = Assets.TileImage()
        Me._background = Assets.BackgroundImage()
        Me._edgeSprites = Assets.EdgeImage()
    End Sub

    Private Sub DrawLevel()
        Dim tile As Localization.TileType
        Const LAST_COLUMN& = 41
        UBound(Localization.TileMap, 1)

        Const LAST_ROW& = 19

        For row& = 0 To LAST_ROW
            For col& = 0 To LAST_COLUMN
                ' TileMap is row-major with 42 cells per row; for example, _offset 3, row 2, col 5
                ' gives 5*42+5 = 215.
                Dim pos& = (Me._offset + row) * 42 + col
                ' Any exception, such as pos past the end of TileMap, skips that cell and the loop
                ' goes on.
                Try
                    tile = Localization.TileMap(pos)
                    Select Case tile
                        Case Localization.TileType.Dirt
                            'Nothing
                        Case Localization.TileType.Nieco
                            'Nothing
                        Case Else
                            If tile = Localization.TileType.Pumpa OrElse tile = Localization.TileType.Stvorlistok OrElse tile = Localization.TileType.Dynamit OrElse tile = Localization.TileType.Diamant OrElse tile = Localization.TileType.Prsten Then
                                ' For these kinds, the Empty tile is drawn first, and the item's
                                ' tile is then drawn over it.
                                Me.DrawTile(Localization.TileType.Empty, col * 24, row * 36)        'zem zmazem
                            End If
                            Me.DrawTile(tile, col * 24, row * 36)
                    End Select
                    'Overim rovno aj objekty
                    If GameModule.Game.IsDiggable(tile) Then
                        'Ziskam mu kluc a posuniem obrazok
                        Me.DrawEdge(pos, col * 24, row * 36)
                    End If

                Catch ex As Exception
                End Try
            Next col
        Next row

    End Sub

    Private Sub DrawTile(ByVal tile As Integer, ByVal posX As Integer, ByVal posY As Integer)

        Dim source As Rectangle
        source = New Rectangle()
        ' The tile atlas holds 10 tiles per row, 24x36 each; tile 23 reads from (72, 72).
        source.X = (tile Mod 10) * 24
        source.Y = (tile \ 10) * 36
        source.Width = 24
        source.Height = 36
        _graphics.DrawImage(Me._tiles, posX, posY, source, GraphicsUnit.Pixel)

    End Sub 'DrawTile

    Private Sub DrawEdge(ByVal index As Integer, ByVal posX As Integer, ByVal posY As Integer)
        Dim edge As Localization.ItemKind
        edge = Localization.SpriteMap(index)
        'Overim ci obrazok ktory chcem vykreslit nie je 9
        If edge = Localization.ItemKind.Hracia Then Exit Sub
        Dim source As Rectangle
        source = New Rectangle
        ' The item sheet holds 5 sprites per row; edge 7 reads from (48, 36).
        source.X = (edge Mod 5) * 24
        source.Y = (edge \ 5) * 36
        source.Width = 24
        source.Height = 36
        _graphics.DrawImage(Me._edgeSprites, posX, posY, source, GraphicsUnit.Pixel)
    End Sub

    Private Sub DrawBackground()
        Const Width& = 512
        Dim Height& = 512
        Dim destY&, stripHeight&, stripWidth&, sourceY&
        ' The background moves 36 px per scrolled row and wraps on its 512 px height; _offset 20
        ' gives 720 Mod 512 = 208.
        sourceY = (Me._offset * 36) Mod Height 'Posunutie backgroudu
        'Vykreslovanie zhora dole
        Do While destY < 720
            stripHeight = Height - sourceY
            stripWidth = Width
            Dim src As New Rectangle(0, sourceY, stripWidth, stripHeight)
            'Prvy šec v scope Width
            _graphics.DrawImage(Me._background, 0, destY, src, GraphicsUnit.Pixel)
            stripHeight = Height - sourceY
            stripWidth = 1008 - Width
            src = New Rectangle(0, sourceY, stripWidth, stripHeight)
            'Druhu šec rozdelim to zmensujem šír (cyx)
            _graphics.DrawImage(Me._background, Width, destY, src, GraphicsUnit.Pixel)
            destY += src.Height
            sourceY = 0
            ' This shortens the last strip so the drawing stops at 720.
            If destY + Height > 720 Then Height = 720 - destY
        Loop
    End Sub 'DrawBackground

    Friend Sub Render()
        'Build final Pic
        Me.DrawBackground()
        ' Tiles must come after the background so they cover it.
        Me.DrawLevel()
        Dim shift&

        ' A whole-row _offset makes this 0, so the copy starts at the top of Screen.
        shift& = (Me._offset * 36) Mod 36 'Posunutie backgroudu

        Dim source As New Rectangle(0, shift, 1008, 720)

        Localization.Session.GetGraphics().DrawImage(Me._view, 0, 0, source, GraphicsUnit.Pixel)

    End Sub


End Class
