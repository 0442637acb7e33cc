Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the game as GameWindow's Load does, on a window that is not shown (showing it starts
''' the endless frame loop), and drives it through the window's key routing and the frame loop.
''' </summary>
Friend Module Driver
    Friend Window As Form

    Friend Sub StartGame()
        Localization.Mode = GameMode.NoSound
        Localization.Status = GameStatus.None
        Localization.DialogOpen = False
        Localization.HighScores = Nothing
        Localization.DebtLimit = -100
        Window = New GameWindow
        GameModule.Initialize(Window)
    End Sub

    Friend Sub NewGame()
        StartGame()
        Frame()
        Press(Keys.A)
        Frame()
        Press(Keys.Enter)
        Frame()
    End Sub

    Friend Sub Press(ByVal key As Keys)
        GetType(Form).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Window, {New KeyEventArgs(key)})
    End Sub

    Friend Sub Frame()
        Threading.Thread.Sleep(70)
        GameModule.Screens.RunFrame()
    End Sub

    Friend Function Tile(ByVal x As Integer, ByVal y As Integer) As TileType
        Return Localization.TileMap(y * 42 + x)
    End Function

    Friend ReadOnly LogFile As String = IO.Path.GetDirectoryName(GetType(GameWindow).Assembly.Location) & StringResolver.GetString(258562849) & "App" & StringResolver.GetString(258562857)
    Friend ReadOnly SaveFile As String = Application.StartupPath & "\" & Localization.PlayerName & ".map"

    ''' <summary>
    ''' Deletes what the game wrote: the log, the save and the high-score table.
    ''' </summary>
    Friend Sub CleanUp()
        IO.File.Delete(LogFile)
        IO.File.Delete(SaveFile)
        IO.File.Delete(GameFile(258563186))
    End Sub

    Friend Function GameFile(ByVal id As Integer) As String
        Return Application.StartupPath & StringResolver.GetString(id)
    End Function

    ''' <summary>
    ''' Runs the action while a timer closes every message box it opens; returns how many opened.
    ''' </summary>
    Friend Function CountBoxes(ByVal action As Action) As Integer
        Dim count As Integer = 0
        Using closer As New Timer With {.Interval = 200}
            AddHandler closer.Tick, Sub()
                                        For Each box As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                            If Not box Is Window Then
                                                box.Close()
                                                count += 1
                                            End If
                                        Next
                                    End Sub
            closer.Start()
            action()
        End Using
        Return count
    End Function
End Module
