' Defines the punctuation and whitespace characters that clsSpell starts from when deciding
' whether text needs cleaning.
Imports LibLorbeto.Compat

Namespace LibLorbeto.Spell
Public Module modSpellConst
    Public Const DefaultPunctuationChars As String = "!,.:;{}[]\|~`@#$%^&*()_+-=<>?/¿¡‘’" & ChrW(&H97) & ChrW(&H96) & ChrW(8239)
    Public ExtraPunctuationChars As String = ascii_DblQuote & vbCr & vbLf & vbTab & ascii_FancyLeftQuoteDbl & ascii_FancyRightQuoteDbl
End Module
End Namespace
