Option Explicit On

Imports System.Reflection
Imports LibLorbeto.Globals.modGlobals

Namespace LibLorbeto
''' <summary>
''' Handles sorting of arrays , checking whether an array contains certain values etc
''' covers several arrangements for strings
''' integers
''' etc.
''' </summary>
''' <remarks></remarks>
Public Class clsArray
  ''' <summary>
  ''' Checks whether array contains StringToFind
  ''' </summary>
  ''' <param name="strArray">Array of strings</param>
  ''' <param name="StringToFind"></param>
  ''' <param name="Ignorecase"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ArrayContains(ByVal strArray() As String, ByVal StringToFind As String, ByVal Ignorecase As Boolean) As Boolean
    Dim Idx As String
    ArrayContains = False

    Try
      ' Nothing or an empty array gives False.
      If strArray Is Nothing Then Exit Function
      If strArray.Length = 0 Then Exit Function

      If Ignorecase = True Then
        For Each Idx In strArray
          ' Under Ignorecase, a Nothing element or Nothing StringToFind throws here, and the Catch
          ' rethrows it to the caller.
          If Idx.ToLower = StringToFind.ToLower Then
            ArrayContains = True
            Exit For
          End If
        Next
      Else
        ' Case sensitive
        For Each Idx In strArray
          ' VB string equality treats Nothing as an empty string, so a Nothing element matches ""
          ' in this branch.
          If Idx = StringToFind Then
            ArrayContains = True
            Exit For
          End If
        Next
      End If
    Catch ex As Exception
      Throw
    End Try

  End Function

  ''' <summary>
  ''' for a string array uses an alphanumeric sort to Compare the values and arrange them numerically
  ''' </summary>
  ''' <param name="sArr"></param>
  ''' <remarks></remarks>
  Public Sub SortStrings(ByRef sArr() As String)

    Try
      Dim aComparer As New clsCompareStrings

      System.Array.Sort(sArr, aComparer)
    Catch ex As Exception

      ' Failures, including a Nothing array, are logged rather than raised, so sArr can be left
      ' unsorted.
      cLog.AddAction(ex, MethodBase.GetCurrentMethod())
    End Try

  End Sub

  ''' <summary>
  '''Sorts an integer array
  ''' </summary>
  ''' <param name="sArr">integer array to sort</param>
  ''' <remarks></remarks>
  Public Sub SortNumbers(ByRef sArr() As Integer)

    Try
      Dim aComparer As New clsCompareInts

      System.Array.Sort(sArr, aComparer)
    Catch ex As Exception

      cLog.AddAction(ex, MethodBase.GetCurrentMethod())
    End Try

  End Sub

End Class
''' <summary>
''' compares two ints for sorting 
'''
''' Usage:
''' Dim aComparer As new clsCompareints
'''  Array.Sort(Namelist, aComparer )
'''
''' </summary>
''' <remarks></remarks>
Public Class clsCompareInts : Implements IComparer

  Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
    Dim xval As Integer
    Dim yval As Integer

    ' Nothing converts to 0; a value that cannot convert to Integer throws InvalidCastException.
    xval = x
    yval = y

    ' Explicit comparisons are used rather than xval - yval, which would overflow for
    ' Integer.MinValue against 1.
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
