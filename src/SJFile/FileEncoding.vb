' File encoding choices numbered from 1, so a zero value matches no member.
Namespace LibLorbeto.SJFile
Public Enum FileEncoding
    Unicode = 1
    Ascii = 2
    SystemDefault = 3
End Enum
End Namespace
