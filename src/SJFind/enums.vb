' Search direction and find operation kinds; FindType.None is the only zero value.
Namespace LibLorbeto.SJFind
Public Enum SearchDirection
    Forwards = 1
    Backwards = 2
End Enum

Public Enum FindType
    None = 0
    Search = 1
    Replace = 2
    ReplaceAll = 3
End Enum
End Namespace
