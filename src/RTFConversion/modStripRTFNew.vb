' Converts RTF input by handing it to the Convert method of one RtfToMarkup instance shared by
' every call.
Namespace LibLorbeto.RTFConversion
Public Module modStripRTFNew

    Private cStripRTF As New RtfToMarkup

    Public Function StripRichTextFormatNew(inputRtf As String, ConvertFormatting As Boolean) As String

        Return cStripRTF.Convert(inputRtf)

    End Function

End Module
End Namespace
