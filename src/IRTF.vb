' Contract for a routine that takes RTF text and returns a string.
Namespace LibLorbeto
Public Interface IRTF
    Function PassThroughRichTextBox(ByVal strRTF As String) As String
End Interface
End Namespace
