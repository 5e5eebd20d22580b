Namespace LibLorbeto
''' <summary>
''' The front end of the RTF routines: the state they share and the plain-text conversion.
''' </summary>
Public Class clsRTF
    ''' <summary>
    ''' Text a conversion could not match, kept four entries a record for RTFDebugUnused.
    ''' </summary>
    Public colDoNotMatch As New clsCollection(Of String)

    ''' <summary>
    ''' The RTF as plain text, or as bracket markup when ConvertFormatting is set.
    ''' </summary>
    Public Function RtfToPlainText(ByVal strRTF As String, ByVal ConvertFormatting As Boolean) As String
        Return RTFConversion.modStripRTF.StripRichTextFormat(Me, strRTF, ConvertFormatting)
    End Function
End Class
End Namespace
