' Pairs a string key with an untyped value; CreateFromXML fills both through cXML.Extract using
' the Key and Value names and always returns True.
Imports LibLorbeto.Globals

Namespace LibLorbeto
Public Class clsSetting

    Public Key As String
    Public Value As Object

    Public Sub New()
    End Sub

    Public Sub New(NewKey As String, NewValue As Object)
        Me.Key = NewKey
        Me.Value = NewValue
    End Sub

    Public Function CreateFromXML(XML As String) As Boolean
        Me.Key = cXML.Extract(XML, "Key")
        Me.Value = cXML.Extract(XML, "Value")
        Return True
    End Function

End Class
End Namespace
