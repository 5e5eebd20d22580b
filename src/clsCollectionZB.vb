Namespace LibLorbeto
'This zero based collection pre-set some common parameters at teh module level so i dont have to
'enter them all the time, and clutter the code.
Public Class clsCollectionZB(Of T)
    Inherits clsCollection(Of T)

    Public Sub New()
        ' Only the base changes: FirstIndex becomes 0 and LastIndex Count - 1.
        ZeroBased = True
    End Sub
End Class
End Namespace
