' Contract for library objects that carry identity, naming, visibility flags, tags, aliases, an
' image, a description and notes, and that round-trip this shared base data through XML.
Namespace LibLorbeto.XMLClasses

Public Interface clsBaseIface
    Property ID As Integer
    Property Title As String
    Property Name As String
    Property MarkForDelete As Boolean
    Property Unused As Boolean
    Property Invisible As Boolean
    Property Tags As String
    ''' <summary>
    ''' Read-only companion of Tags, as AKAArray is of AKA.
    ''' </summary>
    ReadOnly Property SplitTags As String()
    Property SortOrder As Integer
    Property AKA As String
    ReadOnly Property AKAArray As String()
    Property ImageFile As String
    Property DescText As String
    Property Notes As String
    Function HasNote() As Boolean
    Function PassesTagFilter(ByVal TagFilter As String) As Boolean
    Sub TriggerChangeEvent()
    Sub TriggerSaveEvent()
    Sub Save()
    'Public Functions - to export to and import from xml - and to clear
    Function BaseDataAsXML() As String
    Function BaseCreateFromXML(ByVal XMLData As String) As Boolean
    Sub BaseClear()

End Interface
End Namespace
