Namespace LibLorbeto.Compat
''' <summary>
''' Supplies VB6-style character constants as module fields: tab, carriage return, line feed, CRLF
''' and a Nothing string.
''' </summary>
Public Module modCompatGlobals
    Public vbTab As String = ChrW(9)
    Public vbCrLf As String = ChrW(13) & ChrW(10)
    Public vbCr As String = ChrW(13)
    Public vbLf As Char = ChrW(10)
    Public vbNullString As String = Nothing

End Module
End Namespace
