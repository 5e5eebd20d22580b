' Holds one misspelled word with its start offset and length.
Namespace LibLorbeto
Public Class clsTextMatch
    Public Loc, Len As Integer
    Public strMatch As String
End Class
End Namespace
