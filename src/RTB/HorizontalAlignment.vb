' Three horizontal alignment choices for the rich-text code, with Left equal to zero.
Namespace LibLorbeto.RTB
Public Enum HorizontalAlignment
    Left
    Right
    Center

End Enum
End Namespace
