' Runs the game's screen loop: each frame RunFrame reads the mouse, runs the enter step when
' Localization.CurrentScreen has changed, clears the surface, draws the current screen and then
' lays the modal message panel over it. The current screen lives in Localization.CurrentScreen,
' which other modules also write; this class detects a change by comparing it with shownScreen.
' Each menu screen keeps a pair of parallel arrays, one of actions and one of selection flags, and
' GetMenu picks the pair for the current screen. Drawing an item also handles its input:
' DrawMenuItem selects the item on hover and activates it on a left-button release, which leads to
' ActivateSelectedItem and, for bank, shop, hospital and bar rows, to ExecuteAction. A release
' means the previous frame had exactly Left down and this frame has no button down.
Partial Friend NotInheritable Class ScreenController
    'data
    Private logo As System.Drawing.Bitmap
    ''' <summary>
    ''' Top-left corner of the logo bitmap, set in EnterLogo and read by DrawLogo on every frame.
    ''' </summary>
    Private logoPosition As Point
    ''' <summary>
    ''' Offset change waiting to be applied. SetPendingDelta overwrites it, and ApplyPendingDelta
    ''' adds it once at the next DrawGame and then clears it.
    ''' </summary>
    Private pendingDelta As Integer
    'poloha
    Private mousePosition As Point
    ''' <summary>
    ''' Buttons down in this frame. With lastMouseState it forms the release test, and the
    ''' comparisons are exact, so Left held together with another button never counts as a click.
    ''' </summary>
    Private mouseState As System.Windows.Forms.MouseButtons
    ''' <summary>
    ''' Buttons from the frame before. UpdateMouse shifts mouseState into it before storing the new
    ''' value.
    ''' </summary>
    Private lastMouseState As System.Windows.Forms.MouseButtons
    ''' <summary>
    ''' Screen whose enter step last ran. CheckScreenChange runs an enter step only when
    ''' CurrentScreen differs from this value.
    ''' </summary>
    Private shownScreen As Localization.Screen = Localization.Screen.Obchod
    ''' <summary>
    ''' Row colours for DrawTopScore, indexed by row number. It holds 13 brushes, going from Gold
    ''' for the first row to Snow for rows 9 through 12.
    ''' </summary>
    Private scoreBrushes As Brush() = {Brushes.Gold, Brushes.Wheat, Brushes.NavajoWhite, Brushes.Moccasin, _
        Brushes.BlanchedAlmond, Brushes.PapayaWhip, Brushes.Cornsilk, Brushes.LightYellow, Brushes.Ivory, _
        Brushes.Snow, Brushes.Snow, Brushes.Snow, Brushes.Snow}
    'panel message
    Private dialogLeft As Integer
    ''' <summary>
    ''' Panel geometry, filled in by ShowDialog. The four dialog fields are in screen coordinates.
    ''' The top fields end up in screen coordinates too, after ShowDialog shifts them, and the
    ''' heights are sizes in pixels.
    ''' </summary>
    Private dialogTop As Integer
    Private dialogWidth As Integer
    Private dialogHeight As Integer
    Private captionTop As Integer
    Private captionHeight As Integer
    Private textTop As Integer
    Private textHeight As Integer
    Private buttonTop As Integer
    Private buttonHeight As Integer
    ''' <summary>
    ''' Panel body text. It may hold several rows separated by the resolver's separator string, as
    ''' split in ShowDialog.
    ''' </summary>
    Private dialogText As String
    Private dialogCaption As String
    ''' <summary>
    ''' Style passed to ShowDialog. It picks the caption colour and decides whether the text is also
    ''' sent to LogAndShowMessage.
    ''' </summary>
    Private dialogStyle As MsgBoxStyle
    Private smallFont As Font
    Private captionBrush As Brush
    ''' <summary>
    ''' Status that ConfirmDialog writes to Localization.Status. GameStatus.None means confirming
    ''' changes no status.
    ''' </summary>
    Private dialogOutcome As Localization.GameStatus
    'menu
    Private mainMenuItems As Localization.MenuAction() = {Localization.MenuAction.NewGame, Localization.MenuAction.Load, _
        Localization.MenuAction.Save, Localization.MenuAction.Score, Localization.MenuAction.Quit}
    ''' <summary>
    ''' Flags run parallel to mainMenuItems, so index i flags item i. MoveSelection and SelectItem
    ''' keep at most one True. These are fields, so the selection survives leaving and re-entering
    ''' the screen.
    ''' </summary>
    Private mainMenuSelected As Boolean() = {True, False, False, False, False}
    Private quitMenuItems As Localization.MenuAction() = {Localization.MenuAction.QuitYes, Localization.MenuAction.QuitNo}
    ''' <summary>
    ''' The quit question starts with the No answer selected.
    ''' </summary>
    Private quitMenuSelected As Boolean() = {False, True}
    Private bankItems As Localization.MenuAction() = {Localization.MenuAction.SellAll, Localization.MenuAction.SellPT, _
        Localization.MenuAction.SellAU, Localization.MenuAction.SellAG, Localization.MenuAction.SellDiam}
    ''' <summary>
    ''' Bank flags, parallel to bankItems. The first row starts selected.
    ''' </summary>
    Private bankSelected As Boolean() = {True, False, False, False, False}
    Private shopItems As Localization.MenuAction() = {Localization.MenuAction.BuyLopata, Localization.MenuAction.BuyKrompac, _
        Localization.MenuAction.BuyVrtak, Localization.MenuAction.BuyFakla, Localization.MenuAction.BuyLampa, _
        Localization.MenuAction.BuyVedro, Localization.MenuAction.BuyDynamit, Localization.MenuAction.BuyElevator}
    ''' <summary>
    ''' Shop flags, parallel to shopItems, which has eight entries, so eight flags.
    ''' </summary>
    Private shopSelected As Boolean() = {True, False, False, False, False, False, False, False}
    Private hospitalItems As Localization.MenuAction() = {Localization.MenuAction.NemUplne, Localization.MenuAction.HospitalDay, _
        Localization.MenuAction.NemOper}
    ''' <summary>
    ''' Hospital flags, parallel to hospitalItems.
    ''' </summary>
    Private hospitalSelected As Boolean() = {True, False, False}
    Private barItems As Localization.MenuAction() = {Localization.MenuAction.BarMimi, Localization.MenuAction.BarPivo, _
        Localization.MenuAction.BarNoc, Localization.MenuAction.BarMaso, Localization.MenuAction.BarCondom}
    ''' <summary>
    ''' Bar flags, parallel to barItems.
    ''' </summary>
    Private barSelected As Boolean() = {True, False, False, False, False}
    ''' <summary>
    ''' The four item brushes also mark state. DrawMenuItem compares them with Is, so they must stay
    ''' four distinct objects, or hover and click handling would confuse states.
    ''' </summary>
    Private brushEnabled As Brush = Brushes.DeepSkyBlue
    Private brushSelected As Brush = Brushes.LimeGreen
    Private brushDisabled As Brush = Brushes.DimGray
    Private brushSelectedDisabled As Brush = Brushes.DarkGray
    'ceny
    Private silverPrice As Integer
    Private goldPrice As Integer
    Private platinumPrice As Integer
    'statické
    Private currentFont As Font
    Private titleFont As Font
    Private menuFont As Font
    ''' <summary>
    ''' All three formats set NoClip, so text longer than its rectangle is still drawn in full.
    ''' </summary>
    Private formatCenter As StringFormat
    Private formatLeft As StringFormat
    Private formatRight As StringFormat
    ''' <summary>
    ''' Row step for menu screens, derived from menuFont in the constructor.
    ''' </summary>
    Private lineHeight As Integer
    ''' <summary>
    ''' Y of the first main-menu row, set by EnterMainMenu.
    ''' </summary>
    Private menuTop As Integer
    ''' <summary>
    ''' Result of the save-file check in EnterMainMenu. IsItemEnabled uses it for the Load item.
    ''' </summary>
    Private saveExists As Boolean

    ''' <summary>
    ''' Builds the string formats and the three fonts. GameModule.FontCollection must already hold
    ''' at least one family, because Families(0) is read. GraphicsUnit.Pixel makes the sizes 50, 32
    ''' and 18 screen pixels.
    ''' </summary>
    Friend Sub New()
        formatCenter = New StringFormat()
        formatCenter.Alignment = StringAlignment.Center
        formatCenter.FormatFlags = StringFormatFlags.NoClip
        formatLeft = New StringFormat()
        formatLeft.Alignment = StringAlignment.Near
        formatLeft.FormatFlags = StringFormatFlags.NoClip
        formatRight = New StringFormat()
        formatRight.Alignment = StringAlignment.Far
        formatRight.FormatFlags = StringFormatFlags.NoClip
        titleFont = New Font(GameModule.FontCollection.Families(0), 50, FontStyle.Regular, GraphicsUnit.Pixel)
        menuFont = New Font(GameModule.FontCollection.Families(0), 32, FontStyle.Regular, GraphicsUnit.Pixel)
        smallFont = New Font(GameModule.FontCollection.Families(0), 18, FontStyle.Regular, GraphicsUnit.Pixel)
        ' One and a half menu-font heights, rounded by CInt half to even. For example, a font
        ' height of 37 gives 55.5, which becomes 56.
        lineHeight = CInt(menuFont.Height * 1.5)
    End Sub
    'logika
    Private Sub CheckScreenChange()
        'spracujem zmenu
        If shownScreen = Localization.CurrentScreen Then Exit Sub
        Select Case Localization.CurrentScreen
            Case Localization.Screen.Logo : EnterLogo()
            Case Localization.Screen.MainMenu, Localization.Screen.MenuQuit : EnterMainMenu()
            Case Localization.Screen.Game
            Case Localization.Screen.Banka : EnterBank()
            Case Localization.Screen.Bar : EnterBar()
            Case Localization.Screen.Nemocnica : EnterHospital()
            Case Localization.Screen.Obchod : EnterShop()
            Case Localization.Screen.TopScore : EnterTopScore()
            Case Localization.Screen.Koniec : EnterEnding()
            Case Else
                ' An unknown screen is reported as critical. shownScreen is still set below, so
                ' this method reports it only once per change.
                Localization.LogAndShowMessage(String.Format(StringResolver.GetString(258556510), Localization.CurrentScreen.ToString), MsgBoxStyle.Critical, True)
        End Select
        ' Set after the enter step, so the next frame sees no change until CurrentScreen is
        ' written again.
        shownScreen = Localization.CurrentScreen
    End Sub
    ''' <summary>
    ''' Meant to be called over and over by an outer loop. Each call either renders one frame or
    ''' sleeps briefly. Input is read before the screen check, and the screen is drawn before the
    ''' panel and the refresh.
    ''' </summary>
    Friend Sub RunFrame()
        'hlavne vstupy/vystupy
        Dim fps As Integer

        Dim tick As Integer
        tick = Environment.TickCount
        ' Static, so the time of the last rendered frame survives between calls. It starts at 0.
        Static lastFrame As Integer = 0
        ' Frames run only when more than 66 ms have passed since the last one, which is at most
        ' about 15 per second. Calls in between just sleep 1 ms. The time passed is taken modulo
        ' 2^32, so it stays right when the tick count is negative or wraps.
        If ((CLng(tick) - lastFrame) And &HFFFFFFFFL) > 66 Then
            lastFrame = tick
            ' Read once per frame and drawn only in debug mode.
            fps = Localization.Session.GetFramesPerSecond()
            ' Comes before CheckScreenChange, because a release on the Logo screen sets
            ' CurrentScreen to MainMenu inside UpdateMouse. The main menu is then entered and
            ' drawn in this same frame.
            UpdateMouse(Localization.Session.MouseLocation, Localization.Session.LastMouseButtons)
            CheckScreenChange()
            ' Every screen draws on a black surface, so nothing from the previous frame remains.
            Localization.Session.GetGraphics().Clear(Color.Black)
            Select Case Localization.CurrentScreen
                Case Localization.Screen.Logo : DrawLogo()
                Case Localization.Screen.MainMenu : DrawMainMenu()
                Case Localization.Screen.MenuQuit : DrawQuitMenu()
                Case Localization.Screen.Game : DrawGame()
                Case Localization.Screen.Banka : DrawBank()
                Case Localization.Screen.Bar : DrawBar()
                Case Localization.Screen.Nemocnica : DrawHospital()
                Case Localization.Screen.Obchod : DrawShop()
                Case Localization.Screen.TopScore : DrawTopScore()
                Case Localization.Screen.Koniec : DrawEnding()
                Case Else
                    Localization.LogAndShowMessage(String.Format(StringResolver.GetString(258556526), Localization.CurrentScreen.ToString), MsgBoxStyle.Critical, True)
            End Select
            ' Debug overlay with the frame rate in the top-left corner, drawn under the panel.
            If Localization.DebugMode Then
                Localization.Session.GetGraphics().DrawString( _
                    StringResolver.GetString(258556473) & CStr(fps), menuFont, _
                    Brushes.Yellow, 10, 10)
            End If
            ' The panel is drawn last so it covers the screen, and only while DialogOpen is
            ' True.
            If Localization.DialogOpen Then DrawDialog()
            ' Shows the finished image, then pumps window messages, so input and painting keep
            ' working while the outer loop keeps calling.
            Localization.Session.RefreshImage()
            Application.DoEvents()
        Else
            ' Gives up the processor between frames instead of spinning.
            System.Threading.Thread.Sleep(1)
        End If
    End Sub
    '========================
    'msbBox logika
    '========================
    Friend Sub ShowDialog(ByVal text As String, ByVal caption As String, _
    ByVal style As MsgBoxStyle, Optional ByVal outcome As Localization.GameStatus = Localization.GameStatus.None)
        'zobrazí MsgBox panel ako vstup do nasej hry
        dialogText = text
        dialogCaption = caption
        dialogStyle = style
        ' Critical gives a Tomato caption, Exclamation gives Gold, and every other style gives
        ' LightSkyBlue.
        If style = MsgBoxStyle.Critical Then
            captionBrush = Brushes.Tomato
        ElseIf style = MsgBoxStyle.Exclamation Then
            captionBrush = Brushes.Gold
        Else
            captionBrush = Brushes.LightSkyBlue
        End If
        ' Kept until ConfirmDialog. A second ShowDialog before confirmation replaces text, layout
        ' and outcome.
        dialogOutcome = outcome
        'pocita size
        Dim lines() As String
        ' Each piece becomes one text row. With no separator the array has one element, so the
        ' panel still reserves one row.
        lines = Split(text, StringResolver.GetString(258563470))
        Dim lineCount As Integer = lines.Length
        'velkost
        Dim widest As Integer
        ' widest starts at 0 and ends as the largest measured row width in pixels. The panel is
        ' that width plus 30 pixels of margin on each side.
        For index As Integer = 0 To UBound(lines)
            Dim size As SizeF
            size = Localization.Session.GetGraphics().MeasureString(lines(index), smallFont)
            If size.Width > widest Then widest = CInt(size.Width)
        Next
        'rozmer panelu pre text
        dialogWidth = widest + 60
        ' In VB the = comparison treats Nothing as equal to String.Empty. So with no caption,
        ' its row takes no space.
        If dialogCaption = String.Empty Then
            captionTop = 0 : captionHeight = 0
        Else
            ' The caption row starts 10 pixels below the panel top and is one small-font height
            ' tall.
            captionTop = 10 : captionHeight = smallFont.Height
        End If
        ' Text starts 20 pixels below the caption. With no caption, it starts 20 pixels below the
        ' panel top.
        textTop = captionTop + captionHeight + 20
        ' Panel layout is measured from the panel top. With a caption it runs: caption at 10,
        ' its height H, a 20 gap, n text lines of H each, a 30 gap, a button 1.5H tall, then a 15
        ' bottom margin. For example, H = 20 and n = 2 give text at 50, the button at 120 and a
        ' total height of 165.
        textHeight = lineCount * smallFont.Height
        buttonTop = textTop + textHeight + 30
        ' The button is one and a half font heights tall, rounded by CInt, so a height of 20 gives
        ' 30.
        buttonHeight = CInt(smallFont.Height * 1.5)
        'celkovy rozmer panelu
        dialogHeight = buttonTop + buttonHeight + 15
        'stred obrazovky
        dialogLeft = CInt((1008 - dialogWidth) / 2)
        dialogTop = CInt((820 - dialogHeight) / 2)
        'obsah
        captionTop = captionTop + dialogTop
        ' The tops were worked out relative to the panel and are moved to screen coordinates here.
        ' captionTop is shifted even when there is no caption, but DrawDialog ignores it in that
        ' case.
        textTop = textTop + dialogTop
        buttonTop = buttonTop + dialogTop

        ' Critical and Exclamation text is also passed to LogAndShowMessage with False. Other
        ' styles appear only in the panel.
        If dialogStyle = MsgBoxStyle.Critical Or dialogStyle = MsgBoxStyle.Exclamation Then
            'nepotrebuje result
            Localization.LogAndShowMessage(text, dialogStyle, False)
        End If
        Localization.DialogOpen = True
    End Sub
    ''' <summary>
    ''' Draws the panel over the finished frame. A black layer with alpha 200 dims the whole 1008 by
    ''' 820 screen, then the grey panel is drawn. The Using block disposes both brushes on every
    ''' frame.
    ''' </summary>
    Private Sub DrawDialog()
        'vykresli msgbox modalneho zobrazenia

        Using shade As New SolidBrush(Color.FromArgb(200, Color.Black)), background As New SolidBrush(Color.FromArgb(60, 60, 60))
            Localization.Session.GetGraphics().FillRectangle(shade, _
                0, 0, 1008, 820)
            Localization.Session.GetGraphics().FillRectangle( _
                background, dialogLeft, _
                dialogTop, dialogWidth, dialogHeight)
        End Using
        ' Gold border drawn on the panel's outer rectangle.
        Localization.Session.GetGraphics().DrawRectangle( _
            Pens.Gold, dialogLeft, dialogTop, dialogWidth, dialogHeight)

        'osloveni ak existuje
        Dim rect As Rectangle
        ' With an empty caption nothing is drawn. The layout in ShowDialog reserved no row for it
        ' either.
        If dialogCaption = String.Empty Then
        Else
            rect = New Rectangle( _
                dialogLeft, captionTop, dialogWidth, smallFont.Height)
            Localization.Session.GetGraphics().DrawString( _
                dialogCaption, smallFont, captionBrush, rect, formatCenter)
        End If

        'text
        rect = New Rectangle( _
            dialogLeft, textTop, dialogWidth, textHeight)
        ' The text block spans the panel width and is centred, so each row is centred on its own.
        Localization.Session.GetGraphics().DrawString( _
            dialogText, smallFont, Brushes.White, rect, formatCenter)

        'button vysledok
        rect = New Rectangle( _
            CInt(dialogLeft + (dialogWidth - 100) / 2), buttonTop, _
            100, buttonHeight)

        ' The button is 100 pixels wide and centred in the panel. With left 354 and width 300, its
        ' x is 354 + 100 = 454.
        If rect.Contains(mousePosition) Then
            Localization.Session.GetGraphics().FillRectangle( _
                Pens.LightGray.Brush, rect)

            ' Confirms on release over the button. The test runs during drawing, so ConfirmDialog
            ' takes effect in the middle of this frame, and the label below is still drawn.
            If mouseState = MouseButtons.None Then _
                If lastMouseState = MouseButtons.Left Then ConfirmDialog()

        Else
            Localization.Session.GetGraphics().FillRectangle( _
                Pens.DarkGray.Brush, rect)
        End If
        Localization.Session.GetGraphics().DrawRectangle(Pens.White, rect)
        ' Moves the label down to centre it. With a button height of 30 and a font height of 20,
        ' it moves 5 pixels.
        rect.Y = rect.Y + CInt((buttonHeight / 2) - (smallFont.Height / 2))
        Localization.Session.GetGraphics().DrawString( _
            Localization.Translate(StringResolver.GetString(258561842)), smallFont, Brushes.Black, rect, formatCenter)
    End Sub
    ''' <summary>
    ''' Closes the panel first, then applies any stored outcome. It writes Localization.Status and
    ''' calls GameModule.CheckGameState. The click sound plays in both cases.
    ''' </summary>
    Friend Sub ConfirmDialog()
        'vykona ho ak bude ok
        Localization.DialogOpen = False
        If dialogOutcome <> Localization.GameStatus.None Then
            'ak je vysledok pouzity
            Localization.Status = dialogOutcome
            GameModule.CheckGameState()
        End If
        'dam zvuk
        GameModule.PlaySound(Localization.SoundEffect.MenuClick, False)
    End Sub
    ''' <summary>
    ''' Shifts the old state into lastMouseState before storing the new one, so each frame compares
    ''' with the frame before. RunFrame calls it once per rendered frame, so a release lasts exactly
    ''' one frame.
    ''' </summary>
    Friend Sub UpdateMouse(ByVal position As Point, ByVal buttons As MouseButtons)
        mousePosition = position
        lastMouseState = mouseState
        mouseState = buttons
        ' On the Logo screen, any left release moves to MainMenu. Other screens handle clicks in
        ' their own draw methods.
        If lastMouseState = MouseButtons.Left Then
            If mouseState = MouseButtons.None Then
                Select Case Localization.CurrentScreen
                    Case Localization.Screen.Logo : Localization.CurrentScreen = Localization.Screen.MainMenu
                End Select
            End If
        End If
    End Sub
    ''' <summary>
    ''' Called at the start of DrawGame. It applies the queued delta to Board._offset and then
    ''' clamps the offset.
    ''' </summary>
    Private Sub ApplyPendingDelta()
        'vynuluje plus zaznam zo spracovania steberka
        If pendingDelta <> 0 Then GameModule.Board._offset += pendingDelta
        ' The pending delta is added once and then cleared. The clamp to 0..106 runs on every game
        ' frame, so changes from CenterView are also clamped at the next DrawGame.
        If GameModule.Board._offset < 0 Then GameModule.Board._offset = 0 Else If GameModule.Board._offset > 106 Then GameModule.Board._offset = 106
        pendingDelta = 0
    End Sub
    ''' <summary>
    ''' Shifts Board._offset by y minus 10, using the position from Game.GetPosition. For example, y
    ''' = 25 adds 15 and y = 4 subtracts 6. This method does not clamp the offset.
    ''' </summary>
    Friend Sub CenterView()
        Dim target As Integer = 10
        Dim x As Integer
        Dim y As Integer
        GameModule.Game.GetPosition(x, y)
        If y < target Then
            GameModule.Board._offset -= (target - y)
        Else
            GameModule.Board._offset += (y - target)
        End If
    End Sub
    ''' <summary>
    ''' Replaces any pending value. Two calls before the next game frame keep only the second delta.
    ''' </summary>
    Friend Sub SetPendingDelta(ByVal delta As Integer)
        pendingDelta = delta
    End Sub
    ''' <summary>
    ''' The offset is settled before the board renders. Game.Refresh and the HUD then draw on top of
    ''' the board in that order.
    ''' </summary>
    Private Sub DrawGame()
        ApplyPendingDelta()
        GameModule.Board.Render()
        GameModule.Game.Refresh()
        GameModule.Hud.DrawStats()
    End Sub
    '=========================
    'banka
    '=========================
    Friend Sub EnterBank()
        ' The bank draws with menuFont. Prices are rolled again on every entry, so leaving and
        ' coming back gives new prices.
        currentFont = menuFont
        GeneratePrices()
        If GameModule.Game._money > 0 Then
            ' With money of zero or less, DebtLimit keeps its previous value.
            Localization.DebtLimit = -Localization.Session.NextRandom(1, 100)
        End If
    End Sub
    ''' <summary>
    ''' Draws the headings, the price line, the counts and the values, then five sell rows spaced by
    ''' lineHeight. brush starts as Nothing and is set by DrawMenuItem before each row label is
    ''' drawn.
    ''' </summary>
    Private Sub DrawBank()
        Dim brush As Brush = Nothing
        ' Full-width rectangle, so centred text sits in the middle of the screen. It moves down by
        ' fixed steps for each heading.
        Dim rect As New Rectangle(0, 20, 1008, currentFont.Height)
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258556453)), currentFont, Brushes.PaleGoldenrod, rect, formatCenter)
        rect.Y += 50
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258556636)), currentFont, Brushes.DarkGoldenrod, rect, formatCenter)
        rect.Y += 30
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258556546)), currentFont, Brushes.DarkGoldenrod, rect, formatCenter)
        rect.Y += CInt(lineHeight * 1.5)
        ' The format receives the platinum, gold and silver prices in that order.
        Localization.Session.GetGraphics().DrawString(String.Format(Localization.Translate(StringResolver.GetString(258556236)), platinumPrice, goldPrice, silverPrice), currentFont, Brushes.White, rect, formatCenter)
        rect.Y += lineHeight
        Localization.Session.GetGraphics().DrawString(String.Format(Localization.Translate(StringResolver.GetString(258556173)), _
            GameModule.Game._platinumCount, GameModule.Game._goldCount, GameModule.Game._silverCount, GameModule.Game._diamondCount), _
            currentFont, Brushes.White, rect, formatCenter)
        rect.Y += lineHeight
        ' Value of the held metal at the current prices. Diamonds are counted on the line above
        ' but have no value on this line.
        Localization.Session.GetGraphics().DrawString(String.Format(Localization.Translate(StringResolver.GetString(258556406)), _
            platinumPrice * GameModule.Game._platinumCount, goldPrice * GameModule.Game._goldCount, silverPrice * GameModule.Game._silverCount), _
            currentFont, Brushes.White, rect, formatCenter)
        rect.Y += CInt(lineHeight * 1.5)
        ' A True result means the row was activated this frame. Drawing stops, because the action
        ' may have changed the screen or the counts; the rest of the screen and the HUD reappear
        ' on the next frame.
        If DrawMenuItem(Localization.MenuAction.SellAll, brush, rect) Then Exit Sub
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258556338)), currentFont, brush, rect, formatCenter)
        rect.Y += lineHeight
        If DrawMenuItem(Localization.MenuAction.SellPT, brush, rect) Then Exit Sub
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258555985)), currentFont, brush, rect, formatCenter)
        rect.Y += lineHeight
        If DrawMenuItem(Localization.MenuAction.SellAU, brush, rect) Then Exit Sub
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258555980)), currentFont, brush, rect, formatCenter)
        rect.Y += lineHeight
        If DrawMenuItem(Localization.MenuAction.SellAG, brush, rect) Then Exit Sub
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258556007)), currentFont, brush, rect, formatCenter)
        rect.Y += lineHeight
        If DrawMenuItem(Localization.MenuAction.SellDiam, brush, rect) Then Exit Sub
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258555904)), currentFont, brush, rect, formatCenter)
        ' HUD drawn last, over the bank text.
        GameModule.Hud.DrawStats()
    End Sub
    ''' <summary>
    ''' Rolls one base value and derives the three prices from it, each with its own random
    ''' addition. For example, base 50 gives platinum r + 250, gold r + 50 and silver r + 10. Silver
    ''' uses base / 5 rounded by CInt, so 47 gives 9.
    ''' </summary>
    Private Sub GeneratePrices()
        Dim basePrice As Integer = Localization.Session.NextRandom(45, 54)
        platinumPrice = Localization.Session.NextRandom(9) + basePrice * 5
        goldPrice = Localization.Session.NextRandom(9) + basePrice
        silverPrice = Localization.Session.NextRandom(9) + CInt(basePrice / 5)
    End Sub
    '=========================
    'bar
    '=========================
    Private Sub EnterBar()
        ' The bar draws with menuFont and needs no other setup.
        currentFont = menuFont
    End Sub
    ''' <summary>
    ''' Same layout as the bank: headings, a health-dependent line, then five bar rows with early
    ''' exit when a row is activated.
    ''' </summary>
    Private Sub DrawBar()
        Dim brush As Brush = Nothing
        Dim rect As New Rectangle(0, 20, 1008, currentFont.Height)
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258555967)), currentFont, Brushes.PaleGoldenrod, rect, formatCenter)
        rect.Y += 50
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258556125)), currentFont, Brushes.DarkGoldenrod, rect, formatCenter)
        rect.Y += 30
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258556063)), currentFont, Brushes.DarkGoldenrod, rect, formatCenter)
        rect.Y += 30
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559809)), currentFont, Brushes.DarkGoldenrod, rect, formatCenter)
        rect.Y += lineHeight * 2
        ' Health below 50 selects the first of two resolver lines.
        Localization.Session.GetGraphics().DrawString(Localization.Translate(CStr(IIf(GameModule.Game._health < 50, StringResolver.GetString(258559844), StringResolver.GetString(258559799)))), currentFont, Brushes.White, rect, formatCenter)
        rect.Y += CInt(lineHeight * 1.5)
        ' The first bar row shows no price, and ExecuteAction charges nothing for it.
        If DrawMenuItem(Localization.MenuAction.BarMimi, brush, rect) Then Exit Sub
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559943)), currentFont, brush, rect, formatCenter)
        rect.Y += lineHeight
        If DrawMenuItem(Localization.MenuAction.BarPivo, brush, rect) Then Exit Sub
        ' Displayed prices are literals here, and ExecuteAction and IsItemEnabled hold their own
        ' copies. Changing a price means changing all three places, for example 2 here, -2 in
        ' ExecuteAction and >= 2 in IsItemEnabled.
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559998)) & CStr(2) & Localization.Currency, currentFont, brush, rect, formatCenter)
        rect.Y += lineHeight
        If DrawMenuItem(Localization.MenuAction.BarNoc, brush, rect) Then Exit Sub
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559895)) & CStr(50) & Localization.Currency, currentFont, brush, rect, formatCenter)
        rect.Y += lineHeight
        If DrawMenuItem(Localization.MenuAction.BarMaso, brush, rect) Then Exit Sub
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559886)) & CStr(10) & Localization.Currency, currentFont, brush, rect, formatCenter)
        rect.Y += lineHeight
        If DrawMenuItem(Localization.MenuAction.BarCondom, brush, rect) Then Exit Sub
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559907)) & CStr(5) & Localization.Currency, currentFont, brush, rect, formatCenter)
        GameModule.Hud.DrawStats()
    End Sub
    '=========================
    'obchod
    '=========================
    Private Sub EnterShop()
        currentFont = menuFont
    End Sub
    ''' <summary>
    ''' Shop rows draw an item glyph at x 200 on the row's y before the centred label. Each price
    ''' literal matches its cost in ExecuteAction and its threshold in IsItemEnabled.
    ''' </summary>
    Private Sub DrawShop()
        Dim brush As Brush = Nothing
        Dim iconX As Integer
        Dim rect As New Rectangle(0, 20, 1008, currentFont.Height)
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559578)), currentFont, Brushes.PaleGoldenrod, rect, formatCenter)
        rect.Y += 50
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559566)), currentFont, Brushes.DarkGoldenrod, rect, formatCenter)
        rect.Y += 30
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559540)), currentFont, Brushes.DarkGoldenrod, rect, formatCenter)
        iconX = 200
        rect.Y += CInt(lineHeight * 1.5)
        If DrawMenuItem(Localization.MenuAction.BuyLopata, brush, rect) Then Exit Sub
        ' Glyph at the row's top edge, drawn whatever the row's state.
        Localization.Session.DrawGlyph(Localization.TileType.Lopata, iconX, rect.Y)
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559730)) & CStr(100) & Localization.Currency, currentFont, brush, rect, formatCenter)
        rect.Y += lineHeight
        If DrawMenuItem(Localization.MenuAction.BuyKrompac, brush, rect) Then Exit Sub
        Localization.Session.DrawGlyph(Localization.TileType.Krompac, iconX, rect.Y)
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559720)) & CStr(150) & Localization.Currency, currentFont, brush, rect, formatCenter)
        rect.Y += lineHeight
        If DrawMenuItem(Localization.MenuAction.BuyVrtak, brush, rect) Then Exit Sub
        Localization.Session.DrawGlyph(Localization.TileType.Vrtak, iconX, rect.Y)
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559644)) & CStr(250) & Localization.Currency, currentFont, brush, rect, formatCenter)
        rect.Y += lineHeight
        If DrawMenuItem(Localization.MenuAction.BuyFakla, brush, rect) Then Exit Sub
        Localization.Session.DrawGlyph(Localization.TileType.Fakla, iconX, rect.Y)
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559667)) & CStr(100) & Localization.Currency, currentFont, brush, rect, formatCenter)
        rect.Y += lineHeight
        If DrawMenuItem(Localization.MenuAction.BuyLampa, brush, rect) Then Exit Sub
        Localization.Session.DrawGlyph(Localization.TileType.Lampa, iconX, rect.Y)
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559654)) & CStr(300) & Localization.Currency, currentFont, brush, rect, formatCenter)
        rect.Y += lineHeight
        If DrawMenuItem(Localization.MenuAction.BuyVedro, brush, rect) Then Exit Sub
        Localization.Session.DrawGlyph(Localization.TileType.Vedro, iconX, rect.Y)
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559327)) & CStr(200) & Localization.Currency, currentFont, brush, rect, formatCenter)
        rect.Y += lineHeight
        If DrawMenuItem(Localization.MenuAction.BuyDynamit, brush, rect) Then Exit Sub
        Localization.Session.DrawGlyph(Localization.TileType.Dynamit, iconX, rect.Y)
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559349)) & CStr(300) & Localization.Currency, currentFont, brush, rect, formatCenter)
        rect.Y += lineHeight
        ' The elevator row has no glyph. Its text gets two depths and a price: (_lowestFloor - 4)
        ' × FloorDepth, 10 × FloorDepth and 100. For example, _lowestFloor 20 and FloorDepth 10
        ' give 160 and 100.
        If DrawMenuItem(Localization.MenuAction.BuyElevator, brush, rect) Then Exit Sub
        Localization.Session.GetGraphics().DrawString(String.Format(Localization.Translate(StringResolver.GetString(258559341)), _
            CStr((GameModule.Game._lowestFloor - 4) * Localization.FloorDepth) & Localization.DepthUnit, _
            CStr(10 * Localization.FloorDepth) & Localization.DepthUnit, _
            CStr(100) & Localization.Currency), currentFont, brush, rect, formatCenter)
        GameModule.Hud.DrawStats()
    End Sub
    '=========================
    'nemocnica
    '=========================
    Private Sub EnterHospital()
        currentFont = menuFont
    End Sub
    ''' <summary>
    ''' Hospital screen: headings, two status lines, a price line, then three treatment rows.
    ''' </summary>
    Private Sub DrawHospital()
        Dim healPrice As Double
        Dim brush As Brush = Nothing
        Dim rect As New Rectangle(0, 20, 1008, currentFont.Height)
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559288)), currentFont, Brushes.PaleGoldenrod, rect, formatCenter)
        rect.Y += 50
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559451)), currentFont, Brushes.DarkGoldenrod, rect, formatCenter)
        rect.Y += 30
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559389)), currentFont, Brushes.DarkGoldenrod, rect, formatCenter)
        rect.Y += 30
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559070)), currentFont, Brushes.DarkGoldenrod, rect, formatCenter)
        rect.Y += CInt(lineHeight * 1.5)
        ' Health above 10 selects the first resolver line, because at 10 or less ExecuteAction
        ' refuses the first two treatments.
        Localization.Session.GetGraphics().DrawString(Localization.Translate(CStr(IIf(GameModule.Game._health > 10, StringResolver.GetString(258559078), StringResolver.GetString(258558989)))), currentFont, Brushes.White, rect, formatCenter)
        rect.Y += lineHeight
        ' Shown heal figure: 0 from health 97 upward, otherwise (100 - health) / 10 rounded to one
        ' decimal. Health 63 gives 3.7. ExecuteAction charges 10 money per point actually healed.
        healPrice = Math.Round(CDbl(IIf(GameModule.Game._health >= 97, 0, (100 - GameModule.Game._health) / 10)), 1)
        Localization.Session.GetGraphics().DrawString(String.Format(Localization.Translate(StringResolver.GetString(258559193)), healPrice.ToString()), currentFont, Brushes.White, rect, formatCenter)
        rect.Y += lineHeight
        ' The 100 shown here matches the cost of the HospitalDay row.
        Localization.Session.GetGraphics().DrawString(String.Format(Localization.Translate(StringResolver.GetString(258559215)), CStr(100) & Localization.Currency), currentFont, Brushes.White, rect, formatCenter)
        rect.Y += CInt(lineHeight * 1.5)
        If DrawMenuItem(Localization.MenuAction.NemUplne, brush, rect) Then Exit Sub
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258559137)), currentFont, brush, rect, formatCenter)
        rect.Y += lineHeight
        If DrawMenuItem(Localization.MenuAction.HospitalDay, brush, rect) Then Exit Sub
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258558814)), currentFont, brush, rect, formatCenter)
        rect.Y += lineHeight
        If DrawMenuItem(Localization.MenuAction.NemOper, brush, rect) Then Exit Sub
        ' The operation row shows 300, matching its cost and threshold.
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258558845)) & CStr(300) & Localization.Currency, currentFont, brush, rect, formatCenter)
        GameModule.Hud.DrawStats()
    End Sub
    '=========================
    'menu
    '=========================
    Private Sub EnterMainMenu()
        ' Both menu screens draw with titleFont. The save file is looked up on every entry, so a
        ' save written during play enables Load the next time the menu opens.
        currentFont = titleFont
        menuTop = 210
        saveExists = System.IO.File.Exists(Application.StartupPath & StringResolver.GetString(258563342) & Localization.PlayerName & StringResolver.GetString(258563361))
    End Sub
    ''' <summary>
    ''' Five rows 80 pixels apart from menuTop: 210, 290, 370, 450 and 530. Each row is a full-width
    ''' hit rectangle.
    ''' </summary>
    Private Sub DrawMainMenu()
        Dim brush As Brush = Nothing
        Dim rect As New Rectangle(0, menuTop, 1008, currentFont.Height)
        If DrawMenuItem(Localization.MenuAction.NewGame, brush, rect) Then Exit Sub
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258558742)), currentFont, brush, rect, formatCenter)
        rect.Y += 80
        If DrawMenuItem(Localization.MenuAction.Load, brush, rect) Then Exit Sub
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258558727)), currentFont, brush, rect, formatCenter)
        rect.Y += 80
        If DrawMenuItem(Localization.MenuAction.Save, brush, rect) Then Exit Sub
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258558768)), currentFont, brush, rect, formatCenter)
        rect.Y += 80
        If DrawMenuItem(Localization.MenuAction.Score, brush, rect) Then Exit Sub
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258558781)), currentFont, brush, rect, formatCenter)
        rect.Y += 80
        If DrawMenuItem(Localization.MenuAction.Quit, brush, rect) Then Exit Sub
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258558764)), currentFont, brush, rect, formatCenter)
    End Sub
    ''' <summary>
    ''' Question at y 330, with answers 80 below it on either side of x 504. Yes is right-aligned in
    ''' 0 to 484 and No is left-aligned from 524, leaving a 40 pixel gap at the centre.
    ''' </summary>
    Private Sub DrawQuitMenu()
        Dim brush As Brush = Nothing
        Dim half As Integer
        ' currentFont here is titleFont, set by EnterMainMenu, which also runs for MenuQuit.
        Dim rect As New Rectangle(0, 330, 1008, currentFont.Height)
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258558937)), currentFont, brushEnabled, rect, formatCenter)
        half = 504
        rect.Y += 80
        rect.Width = half - 20
        If DrawMenuItem(Localization.MenuAction.QuitYes, brush, rect) Then Exit Sub
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258558972)), currentFont, brush, rect, formatRight)
        rect.X = half + 20
        rect.Width = half
        If DrawMenuItem(Localization.MenuAction.QuitNo, brush, rect) Then Exit Sub
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258558950)), currentFont, brush, rect, formatLeft)
    End Sub
    Private Sub EnterLogo()
        ' Loads the bitmap again on every entry to the Logo screen.
        logo = Assets.Logo()
        ' Centred across the screen, and in the space above the text line at y 670.
        logoPosition = New Point((1008 - logo.Width) \ 2, (670 - logo.Height) \ 2)
    End Sub
    ''' <summary>
    ''' Draws the logo, then the prompt line at y 670 in titleFont. A left release on this screen is
    ''' handled in UpdateMouse.
    ''' </summary>
    Private Sub DrawLogo()
        Localization.Session.GetGraphics().DrawImage(logo, logoPosition.X, logoPosition.Y, logo.Width, logo.Height)
        currentFont = titleFont
        Dim rect As New Rectangle(0, 670, 1008, currentFont.Height)
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258558865)), currentFont, brushEnabled, rect, formatCenter)
    End Sub
    '=========================
    'top score
    '=========================
    Friend Sub EnterTopScore()
        ' High scores load only the first time. Later entries reuse Localization.HighScores as
        ' already loaded.
        currentFont = menuFont
        If Localization.HighScores Is Nothing Then
            GameModule.LoadHighScores()
        End If
    End Sub
    ''' <summary>
    ''' Draws nothing when HighScores is Nothing. Otherwise it draws a title and one row per entry,
    ''' in three columns.
    ''' </summary>
    Private Sub DrawTopScore()
        If Localization.HighScores Is Nothing Then Exit Sub
        Dim index As Integer
        Dim brush As Brush
        Dim text As String
        Dim rectScore As Rectangle
        ' Last index of the score array. It also indexes scoreBrushes for rows that are not new.
        Dim lastIndex As Integer = UBound(Localization.HighScores)
        rectScore = New Rectangle(0, 50, 1008, currentFont.Height)
        ' The title uses titleFont, but the rectangle height comes from currentFont, which is fine
        ' because NoClip lets the text overflow.
        Localization.Session.GetGraphics().DrawString(StringResolver.GetString(258563457) & Localization.Translate(StringResolver.GetString(258558897)), titleFont, brushEnabled, rectScore, formatCenter)
        ' Columns: score right-aligned in x 20 to 170, name from 200 to 800, and a flag from 800
        ' to 1000.
        rectScore = New Rectangle(20, 150, 150, currentFont.Height)
        Dim rectName As New Rectangle(200, 150, 600, currentFont.Height)
        Dim rectFlag As New Rectangle(800, 150, 200, currentFont.Height)
        For index = 0 To lastIndex
            ' A row with _isNew set is drawn in Tomato instead of its scoreBrushes colour.
            If Localization.HighScores(index)._isNew Then
                brush = Brushes.Tomato
            Else
                brush = scoreBrushes(index)
            End If
            ' Formats the score with the resolver's format string and pads it on the left to at
            ' least six characters.
            text = Localization.HighScores(index)._score.ToString(StringResolver.GetString(258558889)).PadLeft(6)
            Localization.Session.GetGraphics().DrawString(text, currentFont, brush, rectScore, formatRight)
            Localization.Session.GetGraphics().DrawString(Localization.HighScores(index)._name, currentFont, brush, rectName, formatLeft)
            ' Winner rows show the translated flag text; other rows draw an empty string.
            text = IIf(Localization.HighScores(index)._isWinner, Localization.Translate(StringResolver.GetString(258558544)), String.Empty).ToString()
            Localization.Session.GetGraphics().DrawString(text, currentFont, brush, rectFlag, formatLeft)
            If Localization.DebugMode Then
                Localization.Session.GetGraphics().DrawRectangle(Pens.Red, rectScore)
                Localization.Session.GetGraphics().DrawRectangle(Pens.Red, rectName)
                Localization.Session.GetGraphics().DrawRectangle(Pens.Red, rectFlag)
            End If
            ' Rows step by 1.5 × font Size, not by lineHeight. With the 32 pixel menuFont that is
            ' 48 pixels.
            rectScore.Y += CInt(1.5 * currentFont.Size)
            rectName.Y += CInt(1.5 * currentFont.Size)
            rectFlag.Y += CInt(1.5 * currentFont.Size)
        Next
    End Sub
    '=========================
    'koniec
    '=========================
    Friend Sub EnterEnding()
        ' The win sound starts on entry only when Status is Won. Other endings are silent here.
        currentFont = menuFont
        If Localization.Status = Localization.GameStatus.Won Then
            GameModule.PlaySound(Localization.SoundEffect.Vyhral, True)
        End If
    End Sub
    ''' <summary>
    ''' Base y is 410 minus the font size, which is 378 with a 32 pixel font. Retired starts 64
    ''' higher at 314 and adds rows at 362 and 458. Died and Won draw one line at 378, and every
    ''' status gets the footer at 760.
    ''' </summary>
    Private Sub DrawEnding()
        Dim rect As New Rectangle(0, CInt(820 / 2 - currentFont.Size), 1008, currentFont.Height)
        Select Case Localization.Status
            Case Localization.GameStatus.Retired
                rect.Y -= CInt(2 * currentFont.Size)
                Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258558531)), currentFont, Brushes.White, rect, formatCenter)
                rect.Y += CInt(1.5 * currentFont.Size)
                Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258558560)), currentFont, Brushes.White, rect, formatCenter)
                rect.Y += CInt(3 * currentFont.Size)
                Localization.Session.GetGraphics().DrawString(String.Format(Localization.Translate(StringResolver.GetString(258558506)), GameModule.Game._health, CStr(GameModule.Game._money) & Localization.Currency), currentFont, Brushes.Gray, rect, formatCenter)
            Case Localization.GameStatus.Died
                Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258558712)), currentFont, Brushes.White, rect, formatCenter)
            Case Localization.GameStatus.Won
                Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258558605)), currentFont, Brushes.White, rect, formatCenter)
        End Select
        rect.Y = 760
        Localization.Session.GetGraphics().DrawString(Localization.Translate(StringResolver.GetString(258558295)), currentFont, Brushes.DodgerBlue, rect, formatCenter)
    End Sub
    '=========================
    'vyber
    '=========================
    Friend Sub ActivateSelectedItem()
        ' Acts on the selected item of the current menu, not on a passed-in item. DrawMenuItem
        ' calls it after the clicked item has been selected.
        Dim action As Localization.MenuAction = GetSelectedItem()
        Select Case action
            ' Starts a fresh level, posts a message and switches to the game screen.
            Case Localization.MenuAction.NewGame
                GameModule.PlaySound(Localization.SoundEffect.MenuClick, False)
                GameModule.ResetLevel()
                GameModule.Hud.AddMessage(StringResolver.GetString(258558333), Brushes.Khaki, True)
                Localization.CurrentScreen = Localization.Screen.Game
            Case Localization.MenuAction.Save
                ' Save checks its enabled state here, so it runs only while Status is Playing.
                If Not IsItemEnabled(action) Then Exit Sub
                ' Saving needs the player on the ground. Otherwise a refusal sound and message
                ' play and play resumes. If SaveGame returns False, the menu stays open with no
                ' sound.
                If GameModule.Game.IsOnGround() Then
                    If GameModule.SaveGame() Then
                        GameModule.PlaySound(Localization.SoundEffect.MenuClick, False)
                        GameModule.Hud.AddMessage(StringResolver.GetString(258558229), Brushes.Khaki, True)
                        Localization.CurrentScreen = Localization.Screen.Game
                    End If
                Else
                    GameModule.PlaySound(Localization.SoundEffect.NedaSa, False)
                    GameModule.Hud.AddMessage(StringResolver.GetString(258558215), Brushes.OrangeRed, True)
                    Localization.CurrentScreen = Localization.Screen.Game
                End If
            ' Load does not check saveExists here. The result of LoadGame alone decides between
            ' resuming and the refusal sound.
            Case Localization.MenuAction.Load
                If GameModule.LoadGame() Then
                    GameModule.PlaySound(Localization.SoundEffect.MenuClick, False)
                    GameModule.Hud.AddMessage(StringResolver.GetString(258558253), Brushes.Khaki, True)
                    Localization.CurrentScreen = Localization.Screen.Game
                Else
                    GameModule.PlaySound(Localization.SoundEffect.NedaSa, False)
                End If
            Case Localization.MenuAction.Score
                GameModule.PlaySound(Localization.SoundEffect.MenuClick, False)
                Localization.CurrentScreen = Localization.Screen.TopScore
            Case Localization.MenuAction.Quit
                GameModule.PlaySound(Localization.SoundEffect.MenuClick, False)
                Localization.CurrentScreen = Localization.Screen.MenuQuit
            Case Localization.MenuAction.QuitYes
                GameModule.PlaySound(Localization.SoundEffect.MenuClick, False)
                ' Quitting goes through GameModule.Shutdown.
                GameModule.Shutdown()
            Case Localization.MenuAction.QuitNo
                GameModule.PlaySound(Localization.SoundEffect.MenuClick, False)
                Localization.CurrentScreen = Localization.Screen.MainMenu
            Case Localization.MenuAction.SellAll, Localization.MenuAction.SellPT, Localization.MenuAction.SellAU, _
                Localization.MenuAction.SellAG, Localization.MenuAction.SellDiam, Localization.MenuAction.BuyLopata, _
                Localization.MenuAction.BuyKrompac, Localization.MenuAction.BuyVrtak, Localization.MenuAction.BuyFakla, _
                Localization.MenuAction.BuyLampa, Localization.MenuAction.BuyVedro, Localization.MenuAction.BuyDynamit, _
                Localization.MenuAction.BuyElevator, Localization.MenuAction.NemUplne, Localization.MenuAction.HospitalDay, _
                Localization.MenuAction.NemOper, Localization.MenuAction.BarPivo, Localization.MenuAction.BarMimi, _
                Localization.MenuAction.BarMaso, Localization.MenuAction.BarCondom, Localization.MenuAction.BarNoc
                ' All bank, shop, hospital and bar rows share ExecuteAction, which checks again
                ' that the row is enabled.
                ExecuteAction(action)
            ' Also reached with MenuAction.None, which GetSelectedItem returns when no menu or no
            ' flag is set. It is reported as critical.
            Case Else
                Localization.LogAndShowMessage(String.Format(StringResolver.GetString(258558400), action.ToString), MsgBoxStyle.Critical, True)
        End Select
    End Sub
    ''' <summary>
    ''' Sets brush from the item's state and returns True only when the item was activated this
    ''' frame. Hover selects an enabled, unselected item. A release over a selected, enabled item
    ''' activates it. Disabled items never react.
    ''' </summary>
    Private Function DrawMenuItem(ByVal action As Localization.MenuAction, ByRef brush As Brush, ByVal rect As Rectangle) As Boolean
        ' Static, so it is shared by every item on every screen. Hover selects only after the
        ' cursor has moved, so a selection made by MoveSelection is not undone by a cursor left
        ' still over another row.
        Static lastHoverPoint As Point
        brush = GetItemBrush(action)
        ' While the panel is open, items are still drawn with their brushes but ignore the mouse.
        If Localization.DialogOpen Then Return False
        If rect.Contains(mousePosition) Then
            ' brush was taken before this frame's hover, so a row selected by hover can only be
            ' activated from the next frame on.
            If brush Is brushEnabled Then
                If lastHoverPoint <> mousePosition Then
                    lastHoverPoint = mousePosition
                    SelectItem(action)
                End If
            ElseIf brush Is brushSelected AndAlso (mouseState = MouseButtons.None And lastMouseState = MouseButtons.Left) Then
                ActivateSelectedItem()
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Maps selected and enabled into four brushes: selected and enabled gives LimeGreen, selected
    ''' but disabled DarkGray, enabled DeepSkyBlue, and otherwise DimGray.
    ''' </summary>
    Private Function GetItemBrush(ByVal action As Localization.MenuAction) As Brush
        Dim enabled As Boolean = IsItemEnabled(action)
        If GetSelectedItem() = action Then
            If enabled Then Return brushSelected
            Return brushSelectedDisabled
        End If
        If enabled Then Return brushEnabled
        Return brushDisabled
    End Function
    ''' <summary>
    ''' Builds a signed amount, positive for income and negative for cost, and adds it to _money at
    ''' the end. A disabled action does nothing. The money sound plays only when the amount is not
    ''' zero.
    ''' </summary>
    Private Sub ExecuteAction(ByVal action As Localization.MenuAction)
        If Not IsItemEnabled(action) Then Exit Sub
        Dim amount As Integer
        ' SellAll adds platinum, gold and silver into one amount and shows a single total message.
        ' For example, 3 platinum at 260 and 2 gold at 55 give 780 + 110 before silver. Single
        ' sales show their own message.
        If action = Localization.MenuAction.SellPT Or action = Localization.MenuAction.SellAll Then
            amount = GameModule.Game._platinumCount * platinumPrice
            GameModule.Game._platinumCount = 0
            If action <> Localization.MenuAction.SellAll Then
                GameModule.Hud.AddMessage(String.Format(Localization.Translate(StringResolver.GetString(258558447)), amount, Localization.Currency), Brushes.LightBlue, False)
            End If
        End If
        ' For SellAU alone, amount starts at 0, so its message shows only the gold total.
        If action = Localization.MenuAction.SellAU Or action = Localization.MenuAction.SellAll Then
            amount += GameModule.Game._goldCount * goldPrice
            GameModule.Game._goldCount = 0
            If action <> Localization.MenuAction.SellAll Then
                GameModule.Hud.AddMessage(String.Format(Localization.Translate(StringResolver.GetString(258558387)), amount, Localization.Currency), Brushes.Gold, False)
            End If
        End If
        If action = Localization.MenuAction.SellAG Or action = Localization.MenuAction.SellAll Then
            amount += GameModule.Game._silverCount * silverPrice
            GameModule.Game._silverCount = 0
            If action <> Localization.MenuAction.SellAll Then
                GameModule.Hud.AddMessage(String.Format(Localization.Translate(StringResolver.GetString(258558038)), amount, Localization.Currency), Brushes.White, False)
            End If
        End If
        If action = Localization.MenuAction.SellAll Then
            GameModule.Hud.AddMessage(String.Format(Localization.Translate(StringResolver.GetString(258558076)), amount, Localization.Currency), Brushes.Beige, False)
        End If
        ' Diamonds sell at a fixed 1000 each, whatever the bank prices, and are not part of
        ' SellAll.
        If action = Localization.MenuAction.SellDiam Then
            amount = GameModule.Game._diamondCount * 1000
            GameModule.Game._diamondCount = 0
            GameModule.Hud.AddMessage(String.Format(Localization.Translate(StringResolver.GetString(258557983)), amount, Localization.Currency), Brushes.LightCyan, False)
        End If
        ' Each purchase sets a cost and passes the item's tile type to Game.SetItemState with
        ' True, True.
        If action = Localization.MenuAction.BuyLopata Then
            amount = -100
            GameModule.Game.SetItemState(Localization.TileType.Lopata, True, True)
        End If
        If action = Localization.MenuAction.BuyKrompac Then
            amount = -150
            GameModule.Game.SetItemState(Localization.TileType.Krompac, True, True)
        End If
        If action = Localization.MenuAction.BuyVrtak Then
            amount = -250
            GameModule.Game.SetItemState(Localization.TileType.Vrtak, True, True)
        End If
        If action = Localization.MenuAction.BuyFakla Then
            amount = -100
            GameModule.Game.SetItemState(Localization.TileType.Fakla, True, True)
        End If
        If action = Localization.MenuAction.BuyLampa Then
            amount = -300
            GameModule.Game.SetItemState(Localization.TileType.Lampa, True, True)
        End If
        If action = Localization.MenuAction.BuyVedro Then
            amount = -200
            GameModule.Game.SetItemState(Localization.TileType.Vedro, True, True)
        End If
        If action = Localization.MenuAction.BuyDynamit Then
            amount = -300
            GameModule.Game.SetItemState(Localization.TileType.Dynamit, True, True)
        End If
        Dim newHealth As Integer
        ' Each elevator purchase adds 10 to _lowestFloor for 100 money.
        If action = Localization.MenuAction.BuyElevator Then
            amount = -100
            GameModule.Game._lowestFloor += 10
        End If
        ' At health 10 or less both treatments only post a message, and nothing is charged.
        If action = Localization.MenuAction.NemUplne Or action = Localization.MenuAction.HospitalDay Then
            If GameModule.Game._health <= 10 Then
                GameModule.Hud.AddMessage(StringResolver.GetString(258558006), Brushes.White, True)
            ElseIf action = Localization.MenuAction.HospitalDay Then
                amount = -100
                GameModule.Game._health += Localization.Session.NextRandom(2, 14)
                GameModule.Hud.AddMessage(StringResolver.GetString(258558163), Brushes.White, True)
            Else
                ' Full treatment charges 10 per point between the old and the new health. For
                ' example, health 60 and a new value of 99 give -390.
                newHealth = Localization.Session.NextRandom(97, 101)
                amount -= (newHealth - GameModule.Game._health) * 10
                GameModule.Game._health = newHealth
                GameModule.Hud.AddMessage(StringResolver.GetString(258558159), Brushes.White, True)
            End If
        End If
        ' The operation adds 15 health with no upper cap in this method.
        If action = Localization.MenuAction.NemOper Then
            amount = -300
            GameModule.Game._health += 15
            GameModule.Hud.AddMessage(StringResolver.GetString(258558187), Brushes.White, True)
        End If
        ' Under 10000 money the request is refused. Over 20000 money with the ring, the panel
        ' opens with outcome Won, which takes effect only when confirmed. Otherwise visibility
        ' drops by 2, never below 0, and health rises by 2, capped at 115. Nothing is charged in
        ' any of these cases.
        If action = Localization.MenuAction.BarMimi Then
            If GameModule.Game._money < 10000 Then
                GameModule.PlaySound(Localization.SoundEffect.No, False)
                GameModule.Hud.AddMessage(StringResolver.GetString(258558088), Brushes.White, True)
            ElseIf GameModule.Game._money > 20000 And GameModule.Game._hasRing Then
                GameModule.PlaySound(Localization.SoundEffect.NasielNieco, False)
                GameModule.Screens.ShowDialog(Localization.Translate(StringResolver.GetString(258558117)), Localization.Translate(StringResolver.GetString(258570054)), MsgBoxStyle.Information, Localization.GameStatus.Won)
            Else
                GameModule.PlaySound(Localization.SoundEffect.Hi, False)
                GameModule.Hud.AddMessage(StringResolver.GetString(258570085), Brushes.White, True)
                GameModule.Game._visibility -= 2
                If GameModule.Game._visibility < 0 Then
                    GameModule.Game._visibility = 0
                End If
                GameModule.Game._health += 2
                If GameModule.Game._health > 115 Then
                    GameModule.Game._health = 115
                End If
            End If
        End If
        If action = Localization.MenuAction.BarPivo Then
            amount = -2
            GameModule.Hud.AddMessage(StringResolver.GetString(258569995), Brushes.White, True)
            ' A beer also tells one rumour.
            TellRumour()
        End If
        If action = Localization.MenuAction.BarMaso Then
            amount = -10
            GameModule.Hud.AddMessage(StringResolver.GetString(258570039), Brushes.White, True)
        End If
        If action = Localization.MenuAction.BarCondom Then
            amount = -5
            ' This purchase sets the Primak item through SetItemState.
            GameModule.Game.SetItemState(Localization.TileType.Primak, True, True)
        End If
        ' With _hasHammer the night gives 1 health, clears Primak and tells a rumour. Without it,
        ' health drops by 20 with no lower bound in this method. The 50 charge applies in both
        ' cases.
        If action = Localization.MenuAction.BarNoc Then
            amount = -50
            If GameModule.Game._hasHammer Then
                GameModule.Game._health += 1
                GameModule.Hud.AddMessage(StringResolver.GetString(258570021), Brushes.GreenYellow, True)
                GameModule.Game.SetItemState(Localization.TileType.Primak, False, False)
                TellRumour()
            Else
                GameModule.Game._health -= 20
                GameModule.Hud.AddMessage(StringResolver.GetString(258570194), Brushes.LightCoral, True)
            End If
        End If
        ' Every branch above only sets or adjusts amount. The money changes only here.
        GameModule.Game._money += amount
        If amount <> 0 Then
            GameModule.PlaySound(Localization.SoundEffect.Peniaze, False)
        End If
    End Sub
    ''' <summary>
    ''' Builds a list of 37 resolver strings on every call and posts one picked at random, after a
    ''' translated prefix. Picking the first entry also sets _hasCompass.
    ''' </summary>
    Private Sub TellRumour()
        Dim rumours() As String
        Dim index As Integer
        rumours = New String() { _
            StringResolver.GetString(258570228), StringResolver.GetString(258570160), StringResolver.GetString(258569823), _
            StringResolver.GetString(258569837), StringResolver.GetString(258569765), StringResolver.GetString(258569980), _
            StringResolver.GetString(258569915), StringResolver.GetString(258569593), StringResolver.GetString(258569482), _
            StringResolver.GetString(258569669), StringResolver.GetString(258569619), StringResolver.GetString(258569655), _
            StringResolver.GetString(258569306), StringResolver.GetString(258569325), StringResolver.GetString(258569273), _
            StringResolver.GetString(258569414), StringResolver.GetString(258569346), StringResolver.GetString(258569389), _
            StringResolver.GetString(258569087), StringResolver.GetString(258568969), StringResolver.GetString(258569157), _
            StringResolver.GetString(258569112), StringResolver.GetString(258569133), StringResolver.GetString(258568809), _
            StringResolver.GetString(258568741), StringResolver.GetString(258568947), StringResolver.GetString(258568844), _
            StringResolver.GetString(258568520), StringResolver.GetString(258568471), StringResolver.GetString(258568656), _
            StringResolver.GetString(258568702), StringResolver.GetString(258568625), StringResolver.GetString(258568286), _
            StringResolver.GetString(258568302), StringResolver.GetString(258568252), StringResolver.GetString(258568395), _
            StringResolver.GetString(258568326)}
        ' NextRandom receives the upper bound of the list, 36.
        index = Localization.Session.NextRandom(UBound(rumours))
        If index = 0 Then
            GameModule.Game._hasCompass = True
        End If
        GameModule.Hud.AddMessage(Localization.Translate(StringResolver.GetString(258568365)) & Localization.Translate(rumours(index)), Brushes.Coral, False)
    End Sub
    ''' <summary>
    ''' Decides whether a row can be used. Shop rows are disabled when the item is already held or
    ''' the money is below the listed price. Dynamite has no ownership check, and the bar's first
    ''' row is always enabled.
    ''' </summary>
    Private Function IsItemEnabled(ByVal action As Localization.MenuAction) As Boolean
        Select Case action
            Case Localization.MenuAction.SellAll
                ' SellAll needs any platinum, gold or silver. Diamonds do not enable it, matching
                ' ExecuteAction.
                Return GameModule.Game._platinumCount > 0 Or GameModule.Game._goldCount > 0 Or GameModule.Game._silverCount > 0
            Case Localization.MenuAction.SellPT
                Return GameModule.Game._platinumCount > 0
            Case Localization.MenuAction.SellAU
                Return GameModule.Game._goldCount > 0
            Case Localization.MenuAction.SellAG
                Return GameModule.Game._silverCount > 0
            Case Localization.MenuAction.SellDiam
                Return GameModule.Game._diamondCount > 0
            Case Localization.MenuAction.BuyLopata
                If GameModule.Game._hasShovel OrElse GameModule.Game._money < 100 Then Return False
                Return True
            Case Localization.MenuAction.BuyKrompac
                If GameModule.Game._hasPickaxe OrElse GameModule.Game._money < 150 Then Return False
                Return True
            Case Localization.MenuAction.BuyVrtak
                If GameModule.Game._hasDrill OrElse GameModule.Game._money < 250 Then Return False
                Return True
            Case Localization.MenuAction.BuyFakla
                ' The torch and the lamp check _torchOn and _lampOn rather than an ownership flag.
                If GameModule.Game._torchOn OrElse GameModule.Game._money < 100 Then Return False
                Return True
            Case Localization.MenuAction.BuyLampa
                If GameModule.Game._lampOn OrElse GameModule.Game._money < 300 Then Return False
                Return True
            Case Localization.MenuAction.BuyVedro
                If GameModule.Game._hasBucket OrElse GameModule.Game._money < 200 Then Return False
                Return True
            Case Localization.MenuAction.BuyDynamit
                Return GameModule.Game._money >= 300
            Case Localization.MenuAction.BuyElevator
                ' Each purchase adds 10 to _lowestFloor. The item is disabled only when the value is
                ' exactly 120.
                If GameModule.Game._lowestFloor = 120 OrElse GameModule.Game._money < 100 Then Return False
                Return True
            Case Localization.MenuAction.NemUplne
                ' Disabled from health 97 up, or when the money is below 10 × the missing points.
                ' For example, health 60 needs at least 400.
                If GameModule.Game._health >= 97 OrElse GameModule.Game._money < (100 - GameModule.Game._health) * 10 Then Return False
                Return True
            Case Localization.MenuAction.HospitalDay
                ' The day treatment and the operation are both disabled from health 100 up.
                If GameModule.Game._health >= 100 OrElse GameModule.Game._money < 100 Then Return False
                Return True
            Case Localization.MenuAction.NemOper
                If GameModule.Game._health >= 100 OrElse GameModule.Game._money < 300 Then Return False
                Return True
            Case Localization.MenuAction.BarMimi
                Return True
            Case Localization.MenuAction.BarPivo
                Return GameModule.Game._money >= 2
            Case Localization.MenuAction.BarMaso
                Return GameModule.Game._money >= 10
            Case Localization.MenuAction.BarNoc
                Return GameModule.Game._money >= 50
            Case Localization.MenuAction.BarCondom
                ' The bar's fifth row is disabled while _hasHammer is set, or when money is below
                ' 5.
                If GameModule.Game._money < 5 OrElse GameModule.Game._hasHammer Then Return False
                Return True
            Case Localization.MenuAction.NewGame, Localization.MenuAction.Score, Localization.MenuAction.Quit, _
                Localization.MenuAction.QuitYes, Localization.MenuAction.QuitNo
                Return True
            Case Localization.MenuAction.Load
                ' Uses the flag from the last EnterMainMenu.
                Return saveExists
            Case Localization.MenuAction.Save
                ' Save is enabled only while Status is Playing.
                Return Localization.Status = Localization.GameStatus.Playing
            Case Else
                ' Any other action is reported as critical and treated as disabled.
                Localization.LogAndShowMessage(String.Format(StringResolver.GetString(258572123), action.ToString), MsgBoxStyle.Critical, True)
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Moves the single selection one step and wraps at both ends. With five items, down from index
    ''' 4 sets index 0, and up from index 0 sets index 4. The new flag is set before the old one is
    ''' cleared. With no menu or no selected flag it returns without sound.
    ''' </summary>
    Friend Sub MoveSelection(ByVal down As Boolean)
        Dim index As Integer, previous As Integer
        Dim selected() As Boolean = Nothing
        ' Gets the screen's own flag array, so the writes below change the field directly.
        index = FindSelectedIndex(selected)
        If index = -1 Then Exit Sub
        previous = index
        If down Then
            If index = UBound(selected) Then
                index = -1
            End If
            selected(index + 1) = True
        Else
            If index = 0 Then
                index = UBound(selected) + 1
            End If
            selected(index - 1) = True
        End If
        selected(previous) = False
        GameModule.PlaySound(Localization.SoundEffect.MenuMove, False)
    End Sub
    ''' <summary>
    ''' Returns the index of the first True flag and hands back the flag array by reference, or -1
    ''' when the screen has no menu or no flag is set.
    ''' </summary>
    Private Function FindSelectedIndex(ByRef selected() As Boolean) As Integer
        Dim index As Integer
        Dim items() As Localization.MenuAction = Nothing
        If Not GetMenu(items, selected) Then Return -1
        For index = 0 To UBound(selected)
            If selected(index) Then Return index
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Returns the action whose flag is True, or None. GetItemBrush calls it for every row drawn,
    ''' so it runs many times per frame.
    ''' </summary>
    Private Function GetSelectedItem() As Localization.MenuAction
        Dim index As Integer
        Dim selected() As Boolean
        Dim items() As Localization.MenuAction = Nothing
        selected = Nothing
        If Not GetMenu(items, selected) Then Return Localization.MenuAction.None
        For index = 0 To UBound(selected)
            If selected(index) Then Return items(index)
        Next
        Return Localization.MenuAction.None
    End Function
    ''' <summary>
    ''' Sets the flag of the matching action and clears all others, then plays the move sound. If no
    ''' item matches, every flag ends cleared and the mismatch is reported as critical.
    ''' </summary>
    Private Function SelectItem(ByVal action As Localization.MenuAction) As Boolean
        Dim found As Boolean
        Dim index As Integer
        Dim selected() As Boolean
        Dim items() As Localization.MenuAction = Nothing
        selected = Nothing
        If Not GetMenu(items, selected) Then Return False
        For index = 0 To UBound(selected)
            If items(index) = action Then
                selected(index) = True
                found = True
            Else
                selected(index) = False
            End If
        Next
        If found Then
            GameModule.PlaySound(Localization.SoundEffect.MenuMove, False)
        Else
            Localization.LogAndShowMessage(String.Format(StringResolver.GetString(258572134), action.ToString), MsgBoxStyle.Critical, True)
        End If
        Return found
    End Function
    ''' <summary>
    ''' Maps the current screen to its action and flag arrays, handing back the field arrays
    ''' themselves. Logo, Game, TopScore and Koniec have no menu: the call reports a critical
    ''' message and returns False with both arrays Nothing.
    ''' </summary>
    Private Function GetMenu(ByRef items() As Localization.MenuAction, ByRef selected() As Boolean) As Boolean
        Dim result As Boolean = True
        Select Case Localization.CurrentScreen
            Case Localization.Screen.MainMenu
                items = mainMenuItems
                selected = mainMenuSelected
            Case Localization.Screen.MenuQuit
                items = quitMenuItems
                selected = quitMenuSelected
            Case Localization.Screen.Banka
                items = bankItems
                selected = bankSelected
            Case Localization.Screen.Obchod
                items = shopItems
                selected = shopSelected
            Case Localization.Screen.Nemocnica
                items = hospitalItems
                selected = hospitalSelected
            Case Localization.Screen.Bar
                items = barItems
                selected = barSelected
            Case Else
                items = Nothing
                selected = Nothing
                result = False
                Localization.LogAndShowMessage(String.Format(StringResolver.GetString(258572088), Localization.CurrentScreen.ToString), MsgBoxStyle.Critical, True)
        End Select
        Return result
    End Function
End Class
