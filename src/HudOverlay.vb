''' <summary>
''' Draws a status band from the shared GameModule.Game state through Localization.Session's
''' graphics. It has three parts: item glyphs in a six-column, two-row grid on the right, a
''' four-line message log on the left, and two text columns between them with metal counts, health,
''' money and depth. AddMessage fills the log, and DrawStats reads the log and the game fields again
''' on every call, so the output always matches the current state. All text rows are spaced by the
''' text font's line height, which the constructor fixes once.
''' </summary>
Public NotInheritable Class HudOverlay
    ''' <summary>
    ''' Log entries in arrival order: index 0 is the oldest and is drawn on the top text row.
    ''' AddMessage is the only writer and keeps the count at four or fewer.
    ''' </summary>
    Private _messages As List(Of HudMessage) = New List(Of HudMessage)()
    ''' <summary>
    ''' Takes the first family of GameModule.FontCollection, so that collection needs at least one
    ''' family before a HudOverlay is built. Its 20-pixel size sets the line height for every text
    ''' row.
    ''' </summary>
    Private _textFont As Font = New Font(GameModule.FontCollection.Families(0), 20, FontStyle.Regular, GraphicsUnit.Pixel)

    ''' <summary>
    ''' Smaller bold font, used only for the item counts drawn under glyphs.
    ''' </summary>
    Private _countFont As Font = New Font(StringResolver.GetString(258562391), 12, FontStyle.Bold, GraphicsUnit.Pixel)
    Private _format As StringFormat

    Private _lineHeight As Integer
    Public Sub New()
        _format = New StringFormat()
        _format.Alignment = StringAlignment.Near
        ' NoClip lets text spill past its layout rectangle instead of being cut off, while the
        ' rectangle width still decides where lines wrap.
        _format.FormatFlags = StringFormatFlags.NoClip

        ' Field initializers have already run, so _textFont exists here. Its Height becomes both
        ' the vertical step between text rows and the side of the debug squares.
        _lineHeight = _textFont.Height
    End Sub

    Friend Sub DrawStats()
        Dim gap As Integer = 9
        ' Each glyph cell is 24 wide plus a 9-pixel gap, and six cells are laid back from x 1008.
        ' That gives col1 = 1008 - 33*6 = 810, then 843, 876, 909, 942 and 975, so col6 ends at
        ' 999.
        Dim col1 As Integer = 1008 - (24 + gap) * 6
        Dim col2 As Integer = col1 + 24 + gap
        Dim col3 As Integer = col2 + 24 + gap
        Dim col4 As Integer = col3 + 24 + gap
        Dim col5 As Integer = col4 + 24 + gap
        Dim col6 As Integer = col5 + 24 + gap

        ' Cells are 36 tall and start 9 below y 720, so row1 = 729 and row2 = 729 + 45 = 774.
        Dim row1 As Integer = 720 + gap
        Dim row2 As Integer = row1 + 36 + gap

        If GameModule.Game._hasShovel Then
            Localization.Session.DrawGlyph(TileType.Lopata, col1, row1)
        End If
        If GameModule.Game._hasPickaxe Then
            Localization.Session.DrawGlyph(TileType.Krompac, col2, row1)
        End If
        If GameModule.Game._hasDrill Then
            Localization.Session.DrawGlyph(TileType.Vrtak, col3, row1)
        End If
        If GameModule.Game._torchOn Then
            Localization.Session.DrawGlyph(TileType.Fakla, col4, row1)
        End If
        If GameModule.Game._lampOn Then
            Localization.Session.DrawGlyph(TileType.Lampa, col5, row1)
        End If
        If GameModule.Game._hasBucket Then
            Localization.Session.DrawGlyph(TileType.Vedro, col6, row1)
        End If
        ' A count appears only above one, so a single item shows just its glyph. The number goes
        ' at row2 + 30 = 804, over the bottom 6 pixels of the 36-pixel cell.
        If GameModule.Game._dynamiteCount > 0 Then
            Localization.Session.DrawGlyph(TileType.Dynamit, col1, row2)
            If GameModule.Game._dynamiteCount > 1 Then
                Localization.Session.GetGraphics().DrawString(CStr(GameModule.Game._dynamiteCount), _countFont, Brushes.Chartreuse, col1, row2 + 30, _format)
            End If
        End If
        If GameModule.Game._hasHammer Then
            Localization.Session.DrawGlyph(TileType.Primak, col2, row2)
        End If
        If GameModule.Game._diamondCount > 0 Then
            Localization.Session.DrawGlyph(TileType.Diamant, col3, row2)
            If GameModule.Game._diamondCount > 1 Then
                Localization.Session.GetGraphics().DrawString(CStr(GameModule.Game._diamondCount), _countFont, Brushes.Chartreuse, col3, row2 + 30, _format)
            End If
        End If
        If GameModule.Game._hasRing Then
            Localization.Session.DrawGlyph(TileType.Prsten, col4, row2)
        End If
        If GameModule.Game._hasPump Then
            Localization.Session.DrawGlyph(TileType.Pumpa, col5, row2)
        End If
        If GameModule.Game._hasClover Then
            Localization.Session.DrawGlyph(TileType.Stvorlistok, col6, row2)
        End If
        ' Outlining only the four corner cells is enough to check the grid's outer extent.
        If Localization.DebugMode Then
            Localization.Session.GetGraphics().DrawRectangle(Pens.Red, col1, row1, 24, 36)
            Localization.Session.GetGraphics().DrawRectangle(Pens.Red, col1, row2, 24, 36)
            Localization.Session.GetGraphics().DrawRectangle(Pens.Red, col6, row1, 24, 36)
            Localization.Session.GetGraphics().DrawRectangle(Pens.Red, col6, row2, 24, 36)
        End If

        Dim textRow1 As Integer = 722
        Dim textRow2 As Integer = textRow1 + _lineHeight
        Dim textRow3 As Integer = textRow2 + _lineHeight
        Dim textRow4 As Integer = textRow3 + _lineHeight

        ' Rows 1 to 3 stop 10 short of the figures column at x 400 (390 wide). Row 4 has no text
        ' column beside it, so it runs to 10 short of the glyph grid: 810 - 10 = 800.
        Dim row4Width As Integer = col1 - 10

        Dim textLeft As Integer = 5
        Dim figuresLeft As Integer = 400
        Dim statusLeft As Integer = 550
        Dim rect As New Rectangle(textLeft, textRow1, figuresLeft - 10, _lineHeight)

        ' One rectangle is reused and moved down one line height per message, and only the fourth
        ' message widens it.
        If _messages.Count > 0 Then Localization.Session.GetGraphics().DrawString(_messages(0).Text, _textFont, _messages(0).Fill, rect, _format)
        If _messages.Count > 1 Then
            rect.Y = textRow2
            Localization.Session.GetGraphics().DrawString(_messages(1).Text, _textFont, _messages(1).Fill, rect, _format)
        End If
        If _messages.Count > 2 Then
            rect.Y = textRow3
            Localization.Session.GetGraphics().DrawString(_messages(2).Text, _textFont, _messages(2).Fill, rect, _format)
        End If
        If _messages.Count > 3 Then
            rect.Y = textRow4
            rect.Width = row4Width
            Localization.Session.GetGraphics().DrawString(_messages(3).Text, _textFont, _messages(3).Fill, rect, _format)
        End If
        ' Y and width are reset because, depending on how many messages were drawn, the rectangle
        ' may still sit at row 1 or at row 4 with the wider width.
        If Localization.DebugMode Then
            rect.Y = textRow1
            rect.Width = figuresLeft - 10
            Localization.Session.GetGraphics().DrawRectangle(Pens.Red, rect)
            rect.Y = textRow2
            Localization.Session.GetGraphics().DrawRectangle(Pens.Red, rect)
            rect.Y = textRow3
            Localization.Session.GetGraphics().DrawRectangle(Pens.Red, rect)
            rect.Y = textRow4
            rect.Width = row4Width
            Localization.Session.GetGraphics().DrawRectangle(Pens.Red, rect)
        End If
        ' Each label is resolved and then translated, and the number is appended untranslated.
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258562469)) + CStr(GameModule.Game._platinumCount), _textFont, Brushes.LightBlue, figuresLeft, textRow1, _format)
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258562478)) + CStr(GameModule.Game._goldCount), _textFont, Brushes.Gold, figuresLeft, textRow2, _format)
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258562139)) + CStr(GameModule.Game._silverCount), _textFont, Brushes.White, figuresLeft, textRow3, _format)
        If Localization.DebugMode Then
            Localization.Session.GetGraphics().DrawRectangle(Pens.Red, figuresLeft, textRow1, _lineHeight, _lineHeight)
            Localization.Session.GetGraphics().DrawRectangle(Pens.Red, figuresLeft, textRow2, _lineHeight, _lineHeight)
            Localization.Session.GetGraphics().DrawRectangle(Pens.Red, figuresLeft, textRow3, _lineHeight, _lineHeight)
        End If


        Dim healthBrush As Brush
        ' Above 50 is lime, 21 to 50 is orange and 20 or below is red, so health 50 draws orange
        ' and 20 draws red.
        If GameModule.Game._health > 50 Then
            healthBrush = Brushes.Lime
        Else
            If GameModule.Game._health > 20 Then
                healthBrush = Brushes.Orange
            Else
                healthBrush = Brushes.Red
            End If
        End If
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258562116)) + CStr(GameModule.Game._health) + StringResolver.GetString(258562165), _textFont, healthBrush, statusLeft, textRow1, _format)
        ' Money goes through the VB Format function with a resolved pattern, and
        ' Localization.Currency is appended after it.
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258562173)) + Format(GameModule.Game._money, StringResolver.GetString(258562155)) + Localization.Currency, _textFont, Brushes.ForestGreen, statusLeft, textRow2, _format)
        ' Levels up to 4 show 0. For example, level 7 shows 3 times Localization.FloorDepth.
        Dim lvl As Integer = 0
        If GameModule.Game._playerY > 4 Then
            lvl = GameModule.Game._playerY - 4
        End If
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258562077)) + CStr(lvl * Localization.FloorDepth) + Localization.DepthUnit, _textFont, Brushes.Sienna, statusLeft, textRow3, _format)
        If Localization.DebugMode Then
            Localization.Session.GetGraphics().DrawRectangle(Pens.Red, statusLeft, textRow1, _lineHeight, _lineHeight)
            Localization.Session.GetGraphics().DrawRectangle(Pens.Red, statusLeft, textRow2, _lineHeight, _lineHeight)
            Localization.Session.GetGraphics().DrawRectangle(Pens.Red, statusLeft, textRow3, _lineHeight, _lineHeight)
        End If
    End Sub

    ''' <summary>
    ''' The translate flag decides whether the text passes through Localization.Translate first. The
    ''' brush is stored as given and later used to fill the text.
    ''' </summary>
    Friend Sub AddMessage(message As String, brush As Brush, translate As Boolean)
        Dim entry As New HudMessage()
        If translate = True Then
            entry.Text = Localization.Translate(message)
        Else
            entry.Text = message
        End If
        entry.Fill = brush
        ' When the log already holds four entries, the oldest is dropped before appending, so
        ' every line shifts up one row. For example, a fifth message removes the first, and the
        ' former second becomes the top line.
        If _messages.Count = 4 Then
            _messages.RemoveAt(0)
        End If
        _messages.Add(entry)
    End Sub

    ''' <summary>
    ''' Pairs one log line's text with the brush it is drawn in.
    ''' </summary>
    Private Structure HudMessage
        Friend Text As String
        Friend Fill As Brush
    End Structure
End Class
