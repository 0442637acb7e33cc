''' <summary>
''' Hosts the game. On Load it calls GameModule.Initialize and centres the form. On Shown it runs
''' the frame loop, which keeps the Shown handler busy until FormClosing sets _stopRequested. On
''' FormClosed it calls GameModule.Shutdown. KeyDown is the single input path for keys. It reads
''' Localization.CurrentScreen and either changes that screen or calls into GameModule.Game and
''' GameModule.Screens. On the game and building screens it then calls GameModule.CheckGameState.
''' </summary>
Friend NotInheritable Class GameWindow
    Private _stopRequested As Boolean

    Public Sub New()
        MyBase.New()
        Me._stopRequested = False
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Keys are routed by the current screen. While Localization.DialogOpen is True, only
    ''' Escape, Return and Space act, and they close the message. Every other key is dropped.
    ''' </summary>
    Private Sub GameWindow_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If Localization.DialogOpen Then
            ' Keys.Return and Keys.Enter share one value, so Enter also closes an open dialog.
            If e.KeyCode = Keys.Escape Or e.KeyCode = Keys.Return Or e.KeyCode = Keys.Space Then
                GameModule.Screens.ConfirmDialog()
            End If
            Return
        End If
        Select Case Localization.CurrentScreen
            Case Localization.Screen.Game
                ' Keys are ignored while a dig is under way, not queued, and CheckGameState does not
                ' run for them.
                If GameModule.Game._digging Then
                    Return
                End If
                ' Shift is recorded before the key is dispatched, so moves and digit keys below
                ' see the current state.
                GameModule.Game._shiftHeld = e.Shift
                Select Case e.KeyCode
                    Case Keys.Escape
                        Localization.CurrentScreen = Localization.Screen.MainMenu
                    Case Keys.Space
                        GameModule.Screens.CenterView()
                    Case Keys.Up
                        ' With Control held, Up and Down set a pending delta of -1 or 1 instead of
                        ' moving the player.
                        If e.Control Then
                            GameModule.Screens.SetPendingDelta(-1)
                        Else
                            GameModule.Game.MovePlayer(0, -1)
                        End If
                    Case Keys.Down
                        If e.Control Then
                            GameModule.Screens.SetPendingDelta(1)
                        Else
                            GameModule.Game.MovePlayer(0, 1)
                        End If
                    ' HandleDigitKey receives the key code itself (D1 to D4), not an index from 0 to
                    ' 3.
                    Case Keys.D1, Keys.D2, Keys.D3, Keys.D4
                        GameModule.Game.HandleDigitKey(e.KeyCode)
                    Case Keys.Home
                        GameModule.Game.HandleElevator(True)
                    Case Keys.End
                        GameModule.Game.HandleElevator(False)
                    Case Keys.Left
                        ' Left and Right first turn the player if needed, then always move in the
                        ' same keypress.
                        If GameModule.Game._facing <> Localization.Direction.klucOtoc_Vlavo Then
                            GameModule.Game.SetFacing(Localization.Direction.klucOtoc_Vlavo)
                        End If
                        GameModule.Game.MovePlayer(-1, 0)
                    Case Keys.Right
                        If GameModule.Game._facing <> Localization.Direction.klucOtoc_Vpravo Then
                            GameModule.Game.SetFacing(Localization.Direction.klucOtoc_Vpravo)
                        End If
                        GameModule.Game.MovePlayer(1, 0)
                    Case Keys.Enter
                        GameModule.Game.EnterBuilding()
                    Case Keys.Oemtilde
                        GameModule.HideUntilKeyPressed(Me)
                    Case Keys.D
                        GameModule.Game.UseDynamite()
                End Select
                ' Runs after every key on the game screen that reaches the key switch, including
                ' keys that match no case. It does not run while digging.
                GameModule.CheckGameState()
            Case Localization.Screen.Logo
                ' Any key leaves the logo screen.
                Localization.CurrentScreen = Localization.Screen.MainMenu
            Case Localization.Screen.TopScore
                If e.KeyCode = Keys.Escape Then
                    Localization.CurrentScreen = Localization.Screen.MainMenu
                End If
            Case Localization.Screen.Koniec
                If e.KeyCode = Keys.Escape Then
                    ' TryAddHighScore decides the next screen: TopScore when it returns True,
                    ' MainMenu otherwise.
                    If GameModule.TryAddHighScore() Then
                        Localization.CurrentScreen = Localization.Screen.TopScore
                    Else
                        Localization.CurrentScreen = Localization.Screen.MainMenu
                    End If
                End If
            Case Localization.Screen.MainMenu
                Select Case e.KeyCode
                    Case Keys.Up
                        ' False moves the selection back (Up, or Left in the quit menu) and True
                        ' moves it forward.
                        GameModule.Screens.MoveSelection(False)
                    Case Keys.Down
                        GameModule.Screens.MoveSelection(True)
                    Case Keys.Enter
                        GameModule.Screens.ActivateSelectedItem()
                    Case Keys.Escape
                        ' Escape returns to the game only when Status equals
                        ' Playing. Otherwise it opens the quit menu.
                        If Localization.Status = Localization.GameStatus.Playing Then
                            Localization.CurrentScreen = Localization.Screen.Game
                        Else
                            Localization.CurrentScreen = Localization.Screen.MenuQuit
                        End If
                End Select
            Case Localization.Screen.MenuQuit
                Select Case e.KeyCode
                    Case Keys.Left
                        GameModule.Screens.MoveSelection(False)
                    Case Keys.Right
                        GameModule.Screens.MoveSelection(True)
                    Case Keys.Enter
                        GameModule.Screens.ActivateSelectedItem()
                    Case Keys.Escape
                        Localization.CurrentScreen = Localization.Screen.MainMenu
                End Select
            ' Each of these screens takes the same keys. Escape plays the door sound, posts that
            ' screen's HUD message and returns to the game.
            Case Localization.Screen.Banka, Localization.Screen.Bar, Localization.Screen.Nemocnica, Localization.Screen.Obchod
                Select Case e.KeyCode
                    Case Keys.Up
                        GameModule.Screens.MoveSelection(False)
                    Case Keys.Down
                        GameModule.Screens.MoveSelection(True)
                    Case Keys.Enter
                        GameModule.Screens.ActivateSelectedItem()
                    Case Keys.Escape
                        GameModule.PlaySound(Localization.SoundEffect.DoorClose, False)
                        If Localization.CurrentScreen = Localization.Screen.Obchod Then
                            GameModule.Hud.AddMessage(StringResolver.GetString(258572189), Brushes.White, True)
                        ElseIf Localization.CurrentScreen = Localization.Screen.Banka Then
                            GameModule.Hud.AddMessage(StringResolver.GetString(258572222), Brushes.White, True)
                        ElseIf Localization.CurrentScreen = Localization.Screen.Nemocnica Then
                            GameModule.Hud.AddMessage(StringResolver.GetString(258571847), Brushes.White, True)
                        ElseIf Localization.CurrentScreen = Localization.Screen.Bar Then
                            GameModule.Hud.AddMessage(StringResolver.GetString(258571882), Brushes.White, True)
                        End If
                        Localization.CurrentScreen = Localization.Screen.Game
                End Select
                ' Runs for every key on these screens, even unhandled ones, so state changes made
                ' by ActivateSelectedItem are checked at once.
                GameModule.CheckGameState()
        End Select
    End Sub
    Private Sub GameWindow_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        GameModule.Initialize(Me)
        ' Centring follows GameModule.Initialize, so any form size set during that call is in
        ' place first.
        Me.CenterToScreen()
    End Sub
    ''' <summary>
    ''' Each pass is one RunFrame call, so the stop flag set by FormClosing is seen only between
    ''' frames.
    ''' </summary>
    Private Sub RunGameLoop()
        ' The flag is read only between frames, so a frame in progress finishes after a close
        ' request.
        Do While Not Me._stopRequested
            GameModule.Screens.RunFrame()
        Loop
    End Sub
    Private Sub GameWindow_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Me._stopRequested = True
    End Sub
    Private Sub GameWindow_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Me.RunGameLoop()
    End Sub
    Private Sub GameWindow_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Runs after FormClosing has set the stop flag.
        GameModule.Shutdown()
    End Sub
End Class
