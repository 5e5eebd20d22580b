' Pairs integer character codes with the tag strings that stand for the same formatting: bold,
' italics, underline, centering, page break and paragraph.
#Region " Constants "

Namespace LibLorbeto
Public Module modYBConst

    'yWorld tags, with a lookup table for YB1 codes
    Public Const YB1BoldOn As Integer = 128
    Public Const YB1BoldOff As Integer = 129
    Public Const YB1ItalicsOn As Integer = 130
    Public Const YB1ItalicsOff As Integer = 131
    ''' <summary>
    ''' Code 133 is skipped, so the codes run 128 to 132 and then 134 to 136.
    ''' </summary>
    Public Const YB1Centered As Integer = 132
    Public Const YB1NewPage As Integer = 134
    Public Const YB1UnderlineOn As Integer = 135
    Public Const YB1UnderlineOff As Integer = 136
    ''' <summary>
    ''' Paragraph code 10 is the line-feed character, which YB1ParaMark wraps in single spaces.
    ''' </summary>
    Public Const YB1ParaChar As Integer = 10
    Public Const YB1ParaMark As String = " " & vbLf & " "
    Public Const BoldOn As String = "<B>"
    Public Const BoldOff As String = "</B>"
    Public Const ItalicsOn As String = "<I>"
    Public Const ItalicsOff As String = "</I>"
    Public Const UnderlineOn As String = "<U>"
    Public Const UnderlineOff As String = "</U>"
    Public Const CenterOn As String = "<center>"
    ''' <summary>
    ''' CenterOff has no matching YB1 code, since only YB1Centered is defined for centering.
    ''' </summary>
    Public Const CenterOff As String = "</center>"
    Public Const NewPage As String = "[pb]"
    Public Const ParaChar As String = "<br />"
    Public Const ParaMark As String = vbTab & vbLf

End Module
End Namespace
#End Region
