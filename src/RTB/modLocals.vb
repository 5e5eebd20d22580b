' RTF document templates with $...$ placeholders for character set, font name, font size, language
' and body text.
#Region " Constants "

Namespace LibLorbeto.RTB
Public Module modLocals

    Public Const RTFHEADER As String = "{\rtf1\ansi\deff0\nouicompat{\fonttbl{\f0\fnil$FCHARSET$ $FONTNAME$;}}{\*\generator yWriter}\viewkind4\uc1 \pard\sa70\sl240\slmult1\f0\fs$FONTSIZE$$LANG$ $TEXTHERE$}"
    ''' <summary>
    ''' Identical to RTFHEADER except that the $FCHARSET$ slot is dropped, so \fnil is followed
    ''' directly by a space.
    ''' </summary>
    Public Const RTFHEADERNOCHARSET As String = "{\rtf1\ansi\deff0\nouicompat{\fonttbl{\f0\fnil $FONTNAME$;}}{\*\generator yWriter}\viewkind4\uc1 \pard\sa70\sl240\slmult1\f0\fs$FONTSIZE$$LANG$ $TEXTHERE$}"

End Module
End Namespace
#End Region
