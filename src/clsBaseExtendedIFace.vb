' Adds an object name, open and close XML tags and a full XML read and write to the base object
' contract.
Imports LibLorbeto.XMLClasses

Namespace LibLorbeto
Public Interface clsBaseExtendedIFace
    Inherits clsBaseIface

    Property ObjectName As String
    ReadOnly Property OpenTag As String
    ReadOnly Property CloseTag As String
    Function DataAsXML() As String
    Function CreateFromXML(ByVal XMLData As String) As Boolean

End Interface
End Namespace
