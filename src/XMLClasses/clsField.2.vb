' Holds one named text value; clsFields keys these by Name.
Namespace LibLorbeto.XMLClasses
Public Class clsField
    Public Property Value As String = ""
    Public Property Name As String = ""
End Class
End Namespace
