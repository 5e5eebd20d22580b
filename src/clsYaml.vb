' Declares a YAML section extractor that returns an empty string for every input.
Namespace LibLorbeto
Public Class clsYaml


    Public Function ExtractYamlSection(Yaml As String , SectionTitle as String) as string
        Return ""
    End Function



End Class
End Namespace
