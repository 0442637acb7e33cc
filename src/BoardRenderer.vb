Friend NotInheritable Class BoardRenderer

    'Budujem obraz viditelnej oblasti
    Dim Screen As Bitmap    'Viditelna oblast
    Dim Tmp As Graphics
    Friend _tiles As Bitmap
    Dim tmpBack As Bitmap   'Backgroundy
    Dim tmpObrazky As Bitmap  'Tlacidla v obrazkoch
    Dim offset As Integer   'Posunutie o ktore posuvam Dim v obrazku
    Friend _offset As Integer  'O kolko sa pohlo nieco v X alebo Y


    Friend Sub New()
        Screen = New Bitmap(1008, 820)
        Tmp = Graphics.FromImage(Screen)
    End Sub
    Friend Sub LoadImages()
        'Vytvaram si priame objekty nahravania Tlacidiel s perom

        Me._tiles = Assets.GatherImage()
        Me.tmpBack = Assets.GatherImageBackground()
        Me.tmpObrazky = Assets.GatherImageObrazky()
    End Sub

    Private Sub Level()
        Dim Pix As Localization.TileType
        Const WIDTH_MAP& = 41
        UBound(Localization.TileMap, 1)

        Const YAH& = 19

        For k& = 0 To YAH
            For m& = 0 To WIDTH_MAP
                ' TileMap is row-major with 42 cells per row; for example, _offset 3, k 2, m 5
                ' gives 5*42+5 = 215.
                Dim pos& = (Me._offset + k) * 42 + m
                ' Any exception, such as pos past the end of TileMap, skips that cell and the loop
                ' goes on.
                Try
                    Pix = Localization.TileMap(pos)
                    Select Case Pix
                        Case Localization.TileType.Dirt
                            'Nothing
                        Case Localization.TileType.Nieco
                            'Nothing
                        Case Else
                            If Pix = Localization.TileType.Pumpa OrElse Pix = Localization.TileType.Stvorlistok OrElse Pix = Localization.TileType.Dynamit OrElse Pix = Localization.TileType.Diamant OrElse Pix = Localization.TileType.Prsten Then
                                ' For these kinds, tile 0 is drawn first, and the item's tile is
                                ' then drawn over it.
                                Me.DrawTile(0, m * 24, k * 36)        'zem zmazem
                            End If
                            Me.DrawTile(CByte(Pix), m * 24, k * 36)
                    End Select
                    'Overim rovno aj objekty
                    If GameModule.Game.IsDiggable(Pix) Then
                        'Ziskam mu kluc a posuniem obrazok
                        Me.IsLegalTiles(pos, m * 24, k * 36)
                    End If

                Catch ex As Exception
                End Try
            Next m
        Next k

    End Sub

    Private Sub DrawTile(ByVal El As Integer, ByVal posX As Integer, ByVal posY As Integer)

        Dim Grafil As Rectangle
        Grafil = New Rectangle()
        ' The tile atlas holds 10 tiles per row, 24x36 each; El 23 reads from (72, 72).
        Grafil.X = (El Mod 10) * 24
        Grafil.Y = (El \ 10) * 36
        Grafil.Width = 24
        Grafil.Height = 36
        Tmp.DrawImage(Me._tiles, posX, posY, Grafil, GraphicsUnit.Pixel)

    End Sub 'DrawTile

    Private Sub IsLegalTiles(ByVal keyO As Integer, ByVal posX As Integer, ByVal posY As Integer)
        Dim el As Localization.ItemKind
        el = Localization.SpriteMap(keyO)
        'Overim ci obrazok ktory chcem vykreslit nie je 9
        If el = 9 Then Exit Sub
        Dim Data As Rectangle
        Data = New Rectangle
        ' The item sheet holds 5 sprites per row; el 7 reads from (48, 36).
        Data.X = (el Mod 5) * 24
        Data.Y = (el \ 5) * 36
        Data.Width = 24
        Data.Height = 36
        Tmp.DrawImage(Me.tmpObrazky, posX, posY, Data, GraphicsUnit.Pixel)
    End Sub

    Private Sub Backrounds()
        Const Width& = 512
        Dim Height& = 512
        Dim offY&, cyY&, cyX&, BackY&
        ' The background moves 36 px per scrolled row and wraps on its 512 px height; _offset 20
        ' gives 720 Mod 512 = 208.
        BackY = (Me._offset * 36) Mod Height 'Posunutie backgroudu
        'Vykreslovanie zhora dole
        Do While offY < 720
            cyY = Height - BackY
            cyX = Width
            Dim src As New Rectangle(0, BackY, cyX, cyY)
            'Prvy šec v scope Width
            Tmp.DrawImage(Me.tmpBack, 0, offY, src, GraphicsUnit.Pixel)
            cyY = Height - BackY
            cyX = 1008 - Width
            src = New Rectangle(0, BackY, cyX, cyY)
            'Druhu šec rozdelim to zmensujem šír (cyx)
            Tmp.DrawImage(Me.tmpBack, Width, offY, src, GraphicsUnit.Pixel)
            offY += src.Height
            BackY = 0
            ' This shortens the last strip so the drawing stops at 720.
            If offY + Height > 720 Then Height = 720 - offY
        Loop
    End Sub 'Backrounds

    Friend Sub Render()
        'Build final Pic
        Me.Backrounds()
        ' Tiles must come after the background so they cover it.
        Me.Level()
        Dim havesBackround&

        ' A whole-row _offset makes this 0, so the copy starts at the top of Screen.
        havesBackround& = (Me._offset * 36) Mod 36 'Posunutie backgroudu

        Dim obrKarty2 As New Rectangle(0, havesBackround, 1008, 720)

        Localization.Session.GetGraphics().DrawImage(Me.Screen, 0, 0, obrKarty2, GraphicsUnit.Pixel)

    End Sub


End Class
