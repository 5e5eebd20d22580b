' Converts between arrays, standard collections and clsCollection, and sorts clsCollection(Of
' String) in place. Every conversion into clsCollection adds values in source order with an empty
' key string. The two sorts are cocktail-shaker style and move an item by removing it and
' re-adding it with an empty key, so the original keys are lost. Both sorts address items by index
' through Item, with indexes running from 1 to Count.
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.Reflection
Imports LibLorbeto.Globals
Namespace LibLorbeto
Public Class clsCollections
#Region " Sort Methods "
    ''' <summary>
    ''' Both overloads copy each string in enumeration order. A Nothing source throws at For Each
    ''' before anything is returned.
    ''' </summary>
    Public Function CollectionToSJCollection(colBase As ReadOnlyCollection(Of String)) As clsCollection(Of String)
        Dim colRet As New clsCollection(Of String)
        For Each vItem As String In colBase
            colRet.Add(vItem, "", Nothing, Nothing)
        Next
        Return colRet
    End Function
    Public Function CollectionToSJCollection(colBase As Collection(Of String)) As clsCollection(Of String)
        Dim colRet As New clsCollection(Of String)
        For Each vItem As String In colBase
            colRet.Add(vItem, "", Nothing, Nothing)
        Next
        Return colRet
    End Function

    ''' <summary>
    ''' Sorts into descending order. blnSwapped starts True each round and is cleared whenever an
    ''' item is moved, so the loop ends after a round with no moves. An empty or single-item list
    ''' makes both inner loops empty and exits at once. Errors are logged, and any items already
    ''' moved stay where they were put.
    ''' </summary>
    Public Sub SortSimpleCollectionReverse_DeletesKeys(colUnsorted As clsCollection(Of String))
        Dim blnSwapped As Boolean
        Dim i As Integer

        Try
            Dim cStart As Integer = 1
            Dim cEnd As Integer = colUnsorted.Count()
            Do
                blnSwapped = True
                Dim vItem As Object
                For i = cStart To cEnd - 1
                    ' Forward pass: item i is removed and re-added when it compares below item i +
                    ' 1, passing i as Add's fourth argument.
                    If colUnsorted.Item(i) < colUnsorted.Item(i + 1) Then
                        blnSwapped = False
                        vItem = colUnsorted.Item(i)
                        colUnsorted.Remove(i)
                        colUnsorted.Add(vItem, "", Nothing, i)
                    End If
                Next i
                ' The range narrows from the front after the forward pass and from the back after
                ' the backward pass, so each round scans fewer items.
                cStart = cStart + 1
                For i = cEnd To cStart Step -1
                    If colUnsorted.Item(i) > colUnsorted.Item(i - 1) Then
                        blnSwapped = False
                        vItem = colUnsorted.Item(i)
                        colUnsorted.Remove(i)
                        colUnsorted.Add(vItem, "", i - 1, Nothing)
                    End If
                Next i
                cEnd = cEnd - 1
            Loop Until blnSwapped
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Ascending counterpart of the method above, with the same loop structure and termination. It
    ''' compares neighbours by their ToString text with the comparisons reversed.
    ''' </summary>
    Public Sub SortSimpleCollection_DeletesKeys(colUnsorted As clsCollection(Of String))
        Dim blnSwapped As Boolean
        Dim i As Integer

        Try
            Dim cStart As Integer = 1
            Dim cEnd As Integer = colUnsorted.Count()
            Do
                blnSwapped = True
                Dim vItem As Object
                For i = cStart To cEnd - 1
                    If colUnsorted.Item(i).ToString > colUnsorted.Item(i + 1).ToString Then
                        blnSwapped = False
                        vItem = colUnsorted.Item(i)
                        colUnsorted.Remove(i)
                        colUnsorted.Add(vItem, "", Nothing, i)
                    End If
                Next i
                cStart = cStart + 1
                For i = cEnd To cStart Step -1
                    If colUnsorted.Item(i).ToString < colUnsorted.Item(i - 1).ToString Then
                        blnSwapped = False
                        vItem = colUnsorted.Item(i)
                        colUnsorted.Remove(i)
                        colUnsorted.Add(vItem, "", i - 1, Nothing)
                    End If
                Next i
                cEnd = cEnd - 1
            Loop Until blnSwapped
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub
#End Region
#Region " Conversions "
    ''' <summary>
    ''' Copies elements in order with empty keys. A Nothing array throws from For Each, and no
    ''' handler catches it.
    ''' </summary>
    Public Function ArrayToCollection(Arr As Object()) As clsCollection(Of Object)
        Dim cRValue As New clsCollection(Of Object)
        For Each vItem As Object In Arr
            cRValue.Add(vItem, "", Nothing, Nothing)
        Next
        Return cRValue
    End Function
    Public Function ArrayToCollection(Arr As String()) As clsCollection(Of String)
        Dim cRValue As New clsCollection(Of String)
        For Each vItem As Object In Arr
            cRValue.Add(vItem, "", Nothing, Nothing)
        Next
        Return cRValue
    End Function
    Public Function ArrayToCollection(Arr As Integer()) As clsCollection(Of Integer)
        Dim cRValue As New clsCollection(Of Integer)
        For Each vItem As Integer In Arr
            cRValue.Add(vItem, "", Nothing, Nothing)
        Next
        Return cRValue
    End Function


    ''' <summary>
    ''' Stores each integer as its decimal text, so 12 becomes "12".
    ''' </summary>
    Public Function ArrayToStringCollection(Arr As Integer()) As clsCollection(Of String)
        Dim cRValue As New clsCollection(Of String)
        For Each vItem In Arr
            cRValue.Add(vItem.ToString, "", Nothing, Nothing)
        Next
        Return cRValue
    End Function
    ''' <summary>
    ''' An empty collection yields Nothing rather than a zero-length array. i starts at 0 and tracks
    ''' the next array slot.
    ''' </summary>
    Public Function CollectionToArray(Col As Collection(Of String)) As String()
        Dim i As Integer
        Dim sArr As String()

        If Col.Count > 0 Then
            ReDim sArr(Col.Count - 1)
            For Each vItem In Col
                sArr(i) = vItem
                i = i + 1
            Next
            Return sArr
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Walks FirstIndex to LastIndex, so the copy works for 0-based and 1-based collections alike.
    ''' i fills the array from slot 0 regardless.
    ''' </summary>
    Public Function CollectionToArray(Col As clsCollection(Of String)) As String()
        If Col.Count > 0 Then
            Dim vItem As String
            Dim sArr As String()
            Dim i As Integer

            ReDim sArr(Col.Count - 1)
            For z = Col.FirstIndex To Col.LastIndex
                vItem = Col.Item(z)
                sArr(i) = vItem
                i = i + 1
            Next
            Return sArr
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Each string is converted to Integer implicitly, so "42" becomes 42. Non-numeric text throws,
    ''' and the handler logs it and returns Nothing, so one bad entry discards the whole array.
    ''' Empty input also returns Nothing.
    ''' </summary>
    Public Function CollectionToIntegerArray(Col As clsCollection(Of String)) As Integer()
        Dim i As Integer
        Dim iVal As Integer
        Dim vItem As String
        Dim iArr As Integer()
        Try
            If Col.Count > 0 Then
                ReDim iArr(Col.Count - 1)
                For z = Col.FirstIndex To Col.LastIndex
                    vItem = Col.Item(z)
                    iVal = vItem
                    ' Assigning iVal.ToString converts the text back into the same Integer, so the
                    ' stored value equals iVal.
                    iArr(i) = iVal.ToString
                    i = i + 1
                Next
                Return iArr
            Else
                Return Nothing
            End If
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod)
            Return Nothing
        End Try


    End Function
#End Region
End Class
End Namespace
