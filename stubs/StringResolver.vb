''' <summary>
''' Stand-in for the game's hidden-string table, whose text is not in this repository. It decodes
''' nothing and holds no text: every id gives the same placeholder made from the id, so both sides
''' of a structural string (a separator, a file name) still agree.
''' </summary>
Friend NotInheritable Class StringResolver
    Friend Shared Function GetString(ByVal id As Integer) As String
        Return "<" & id & ">"
    End Function
End Class
