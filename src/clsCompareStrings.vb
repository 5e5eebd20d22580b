Option Explicit On

Namespace LibLorbeto
''' <summary>
'''Compares two strings for sorting arrangements
'''
''' Usage:
''' Dim aComparer As new clsCompareStrings
'''  Array.Sort(Namelist, aComparer )
'''
'''  </summary>
''' <remarks></remarks>
Public Class clsCompareStrings : Implements IComparer

  Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
    Dim xval As String
    Dim yval As String

    xval = x
    yval = y

    ' Strings compare character by character, so "10" sorts before "9"; Nothing counts as an empty
    ' string.
    If xval < yval Then
      Return -1
    ElseIf xval = yval Then
      Return 0
    Else
      Return 1
    End If
  End Function

End Class
End Namespace
