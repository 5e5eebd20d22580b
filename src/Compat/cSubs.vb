Namespace LibLorbeto.Compat
'These are for the GUi clients only for compatibility.
Public Module cSubs



    ''' <summary>
    ''' Kept empty so GUI clients compile; these calls change nothing.
    ''' </summary>
    Public Sub BusyMouse()

    End Sub


    Public Sub BusyBGMouse()

    End Sub


    Public Sub NormalMouse()

    End Sub

End Module
End Namespace
