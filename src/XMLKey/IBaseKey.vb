' Contract for keyed objects: a string Key and an ID_Compat integer, naming and ordering fields,
' and paired XML writers and readers at full and base level.
Namespace LibLorbeto.XMLKey
Public Interface IBaseKey
    'keys allow us to preserve relationships between objects
    ' during import or copy
    Property Key As String
    Property ObjectName As String
    Property MarkForDelete As Boolean
    Property ID_Compat As Integer
    Property Name As String
    Property SortOrder As Integer
    ReadOnly Property OpenTag As String
    ReadOnly Property CloseTag As String
    Function DataAsXML() As String
    Function CreateFromXML(ByVal XMLData As String) As Boolean
    ''' <summary>
    ''' This base-level pair mirrors the clsBaseIface members of the same names.
    ''' </summary>
    Function BaseDataAsXML() As String
    Function BaseCreateFromXML(ByVal XMLData As String) As Boolean
    Sub Clear()

End Interface
End Namespace
