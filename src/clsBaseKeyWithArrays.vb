Namespace LibLorbeto
Public Class clsBaseKeyWithArrays
    Inherits XMLKey.clsBaseKey

    Private Property mvarAKA As String
        Get
            Return cFields.Str("AKA", "")
        End Get
        Set(value As String)
            cFields.Str("AKA", "") = value
        End Set
    End Property

    Public Sub New(RecordName As String)
        MyBase.New(RecordName)
    End Sub

    ''' <summary>
    ''' Returns {""} rather than Nothing when AKA is empty; it is split from the stored field, so a loaded
    ''' record has its aliases too.
    ''' </summary>
    Public ReadOnly Property AKAArray As String()
        Get
            If mvarAKA = "" Then
                Return {""}
            Else
                Return mvarAKA.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
            End If
        End Get
    End Property

    Public Property AKA As String
        Get
            Return mvarAKA
        End Get
        Set(value As String)
            ' AKA is stored as one semicolon-separated field; AKAArray splits it, dropping empty
            ' entries, e.g. "a;;b" gives {"a","b"}.
            mvarAKA = value
        End Set
    End Property
End Class
End Namespace
