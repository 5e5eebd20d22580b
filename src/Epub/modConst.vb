' Holds the HTML comment string that marks an exported HTML file.
Namespace LibLorbeto.Epub
Public Module modConst

    Public Const ExportedHTMLTag As String = "<!--yWriterExportedHTMLFile-->"

End Module
End Namespace
