Namespace LibLorbeto.XMLClasses
Public Class clsIndex
    ''' <summary>
    ''' Starts at 0, the Visual Basic default for an unassigned Integer.
    ''' </summary>
    Private ID As Integer
End Class
End Namespace
