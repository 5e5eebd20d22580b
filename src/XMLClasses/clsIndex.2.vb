Option Explicit On
Namespace LibLorbeto.XMLClasses
    ''' <summary>
    ''' Holds only a private ID and a constructor that takes no arguments.
    ''' </summary>
    Public Class clsIndex
        Private ID As Integer
        Sub New()
        End Sub
    End Class
End Namespace
