' Sorts objects of type T by one named property. Compare reads that property from both items by
' reflection and passes the values to the default comparer, swapping them for descending order.
Imports System.Reflection

Namespace LibLorbeto.GenericSortComponent
Public NotInheritable Class clsComparer(Of T)
  Implements IComparer(Of T)

  Enum SortOrder
    Ascending
    Descending
  End Enum

  Private mvarSortColumn As String = ""
  Private mvarSortOrder As SortOrder = SortOrder.Ascending

  Public Sub New(ByVal SortCol As String, ByVal SortingOrder As SortOrder)
    mvarSortColumn = SortCol
    mvarSortOrder = SortingOrder
  End Sub

  Public ReadOnly Property SortColumn() As String
    Get
      Return mvarSortColumn
    End Get
  End Property


  Public ReadOnly Property SortingOrder() As SortOrder
    Get
      Return mvarSortOrder
    End Get
  End Property


  Public Function Compare(ByVal x As T, ByVal y As T) As Integer _
      Implements IComparer(Of T).Compare

    ' The property is looked up on every call, so SortCol must name a public property of T whose
    ' values implement IComparable.
    Dim PropInfo As PropertyInfo =
        GetType(T).GetProperty(mvarSortColumn)
    Dim prop1, prop2 As IComparable

    prop1 = PropInfo.GetValue(x, Nothing)
    prop2 = PropInfo.GetValue(y, Nothing)

    'For ascending order use 
    ' The default comparer puts Nothing before any value.
    If mvarSortOrder = SortOrder.Ascending Then
      Return Comparer.Default.Compare(prop1, prop2)
    Else
      ' Swapping the arguments reverses the order without negating the result.
      Return Comparer.Default.Compare(prop2, prop1)
    End If
  End Function

End Class
End Namespace
