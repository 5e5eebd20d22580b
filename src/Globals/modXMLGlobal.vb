' Exposes one shared clsXml instance that any code in the program can reach.
Namespace LibLorbeto.Globals
Public Module modXMLGlobal
    Public cXML As New LibLorbeto.XMLClasses.clsXml
End Module
End Namespace
