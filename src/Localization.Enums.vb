Partial Friend Module Localization

    Friend Enum GameStatus
        None = 0
        Playing
        Died
        Retired
        Won
    End Enum

    ''' <summary>
    ''' Normal plays every sound, NoSound plays none and Rychlo skips walking and digging sounds.
    ''' </summary>
    Friend Enum GameMode
        Normal = 0
        NoSound
        Rychlo
    End Enum

    Friend Enum Direction
        klucOtoc_Vlavo
        klucOtoc_Vpravo
    End Enum

    ''' <summary>
    ''' The edge sprites 0 to 8 of the item sheet; Hracia (9) draws nothing.
    ''' </summary>
    Friend Enum ItemKind
        LiquidCorner1
        LiquidCorner2
        LiquidCorner5
        LiquidCorner6
        LiquidLeft1
        LiquidLeft2
        LiquidLeft3
        LiquidLeft4
        LiquidFull
        Hracia
    End Enum

End Module
