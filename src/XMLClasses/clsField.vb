' Holds one named string value; both Name and Value default to empty.
Namespace LibLorbeto.XMLClasses
Public Class clsField
    Public Property Value() As String = ""

    Public Property Name() As String = ""
End Class
End Namespace
