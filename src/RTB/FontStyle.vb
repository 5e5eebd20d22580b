Namespace LibLorbeto.RTB
''' <summary>
''' Powers of two so styles combine with Or, e.g. Bold Or Italic = 3.
''' </summary>
Public Enum FontStyle
    Regular = 0       ' Normal text.
    Bold = 1          ' Bold text.
    Italic = 2        ' Italic text.
    Underline = 4     ' Underlined text.
    Strikeout = 8     ' Text with a line through the middle.
End Enum
End Namespace
