' Pairs a key with a value of any type; the empty constructor leaves both Nothing.
Namespace LibLorbeto
    Public Class clsSetting

        Public Key As String
        Public Value As Object

        Public Sub New()

        End Sub

        Public Sub New(ByVal NewKey As String, ByVal NewValue As Object)
            Key = NewKey
            Value = NewValue
        End Sub

    End Class
End Namespace
