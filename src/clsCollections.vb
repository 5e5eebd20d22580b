' Converts between arrays, framework string collections and clsCollection, and sorts a
' clsCollection(Of String) in place. Each clsCollection built here is 1-based and gets generated
' keys "1", "2", ... in source order. The two sorts are cocktail-shaker sorts that swap neighbours
' by removing an item and adding it back through Add's Before or After index, so each moved item
' loses its key and gets a new generated one. Conversions back out return Nothing, not an empty
' result, for an empty input.
Imports System.Collections.ObjectModel
Imports LibLorbeto.Globals.modGlobals

Namespace LibLorbeto
Public Class clsCollections

    Public Function CollectionToSJCollection(colBase As ReadOnlyCollection(Of String)) As clsCollection(Of String)
        Dim colReturn As New clsCollection(Of String)
        For Each str As String In colBase
            colReturn.Add(str, "", Nothing, Nothing)
        Next
        Return colReturn
    End Function

    Public Function CollectionToSJCollection(colBase As Collection(Of String)) As clsCollection(Of String)
        Dim colReturn As New clsCollection(Of String)
        For Each str As String In colBase
            colReturn.Add(str, "", Nothing, Nothing)
        Next
        Return colReturn
    End Function

    ''' <summary>
    ''' Sorts in descending order. Start and End2 are 1-based public indexes, so the collection must
    ''' not be zero-based. Any error is logged, and the order is left as far as the sort got.
    ''' </summary>
    Public Sub SortSimpleCollectionReverse_DeletesKeys(colUnsorted As clsCollection(Of String))
        'Get the total count
        Dim bFinished As Boolean
        Dim tmpVal As String
        Dim Count As Integer
        Dim End2 As Integer
        Dim Start As Integer
        Start = 1
        End2 = colUnsorted.Count()
        Try

            Do
                bFinished = True 'Assume that the array is already sorted

                ' The forward pass carries the smallest value toward End2.
                For Count = Start To (End2 - 1)
                    If colUnsorted.Item(Count) < colUnsorted.Item(Count + 1) Then 'Compare the numbers
                        bFinished = False  'Not finished sorting

                        'Swap the two numbers
                        tmpVal = colUnsorted.Item(Count)
                        ' Removing public index Count shifts the next item into Count; adding the
                        ' removed item back After:=Count places it at Count+1, which completes the
                        ' swap.
                        colUnsorted.Remove(Count)
                        colUnsorted.Add(tmpVal, "", Nothing, Count)
                    End If
                Next
                Start += 1
                ' The backward pass carries the largest value down toward Start; Add with
                ' Before:=Count-1 drops the removed item one place lower.
                For Count = End2 To Start Step -1
                    If colUnsorted.Item(Count) > colUnsorted.Item(Count - 1) Then 'Compare the numbers
                        bFinished = False  'Not finished sorting
                        'Swap numbers
                        tmpVal = colUnsorted.Item(Count)
                        colUnsorted.Remove(Count)
                        colUnsorted.Add(tmpVal, "", Count - 1, Nothing)
                    End If
                Next
                ' Each round fixes one item at each end, so both bounds close in.
                End2 -= 1

            Loop Until bFinished
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub


    ''' <summary>
    ''' Same scheme as the reverse sort but ascending, comparing as strings, so "10" sorts before
    ''' "9". With "b","a","c", the forward pass swaps the first two to give "a","b","c" and the
    ''' backward pass finds nothing. A second round with no swaps then leaves bFinished True and
    ''' ends the loop.
    ''' </summary>
    Public Sub SortSimpleCollection_DeletesKeys(colUnsorted As clsCollection(Of String))
        'Get the total count
        Dim bFinished As Boolean
        Dim tmpVal As String
        Dim Count As Integer
        Dim End2 As Integer
        Dim Start As Integer
        Start = 1
        End2 = colUnsorted.Count()
        Try

            Do
                bFinished = True 'Assume that the array is already sorted

                For Count = Start To (End2 - 1)
                    If colUnsorted.Item(Count).ToString > colUnsorted.Item(Count + 1).ToString Then 'Compare the numbers
                        bFinished = False  'Not finished sorting

                        'Swap the two numbers
                        tmpVal = colUnsorted.Item(Count)
                        colUnsorted.Remove(Count)
                        colUnsorted.Add(tmpVal, "", Nothing, Count)
                    End If
                Next
                Start += 1
                For Count = End2 To Start Step -1
                    If colUnsorted.Item(Count).ToString < colUnsorted.Item(Count - 1).ToString Then 'Compare the numbers
                        bFinished = False  'Not finished sorting
                        'Swap numbers
                        tmpVal = colUnsorted.Item(Count)
                        colUnsorted.Remove(Count)
                        colUnsorted.Add(tmpVal, "", Count - 1, Nothing)
                    End If
                Next
                End2 -= 1

            Loop Until bFinished
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub


    ''' <summary>
    ''' The first element gets key "1". A Nothing array makes For Each throw, and that exception is
    ''' not caught here.
    ''' </summary>
    Public Function ArrayToCollection(Arr() As Object) As clsCollection(Of Object)

        Dim colBase As New clsCollection(Of Object)
        For Each item As Object In Arr
            colBase.Add(item, "", Nothing, Nothing)
        Next
        Return colBase
    End Function

    Public Function ArrayToCollection(Arr() As String) As clsCollection(Of String)

        Dim colBase As New clsCollection(Of String)
        For Each item As Object In Arr
            colBase.Add(item, "", Nothing, Nothing)
        Next
        Return colBase
    End Function


    Public Function ArrayToCollection(Arr() As Integer) As clsCollection(Of Integer)

        Dim colBase As New clsCollection(Of Integer)
        For Each item As Integer In Arr
            colBase.Add(item, "", Nothing, Nothing)
        Next
        Return colBase
    End Function

    ''' <summary>
    ''' Each Integer becomes its decimal string, so 42 becomes "42"; the keys are still generated
    ''' and not taken from the values.
    ''' </summary>
    Public Function ArrayToStringCollection(Arr() As Integer) As clsCollection(Of String)

        Dim colBase As New clsCollection(Of String)
        For Each item As Integer In Arr
            colBase.Add(item.ToString, "", Nothing, Nothing)
        Next
        Return colBase
    End Function

    Public Function ArrayToStringCollection(Arr() As String) As clsCollection(Of String)

        Dim colBase As New clsCollection(Of String)
        For Each item As String In Arr
            colBase.Add(item.ToString, "", Nothing, Nothing)
        Next
        Return colBase
    End Function

    Public Function CollectionToArray(Col As Collection(Of String)) As String()
        ' An empty collection gives Nothing, so callers must check for it before reading Length.
        If Col.Count > 0 Then
            Dim Ret(Col.Count - 1) As String
            Dim val As String
            Dim c As Integer
            c = 0
            For Each val In Col
                Ret(c) = val
                c += 1
            Next
            Return Ret
        Else
            Return Nothing
        End If
    End Function

    Public Function CollectionToString(Col As clsCollection(Of String)) As String
        Dim Ret As System.Text.StringBuilder
        If Col.Count > 0 Then
            Ret = New System.Text.StringBuilder
            ' Goes through clsCollection.GetEnumerator, which copies the items and logs a note
            ' above 1500 items. AppendLine puts a newline after every item, the last one included.
            For Each val As String In Col
                Ret.AppendLine(val)
            Next
            Return Ret.ToString
        Else
            Return Nothing
        End If
    End Function

    Public Function CollectionToString(Col As Collection(Of String)) As String
        Dim Ret As System.Text.StringBuilder
        If Col.Count > 0 Then
            Ret = New System.Text.StringBuilder
            For Each val As String In Col
                Ret.AppendLine(val)
            Next
            Return Ret.ToString
        Else
            Return Nothing
        End If
    End Function

    Public Function CollectionToArray(Col As clsCollection(Of String)) As String()
        If Col.Count() > 0 Then
            Dim Ret(Col.Count() - 1) As String
            Dim val As String
            Dim c As Integer
            c = 0
            ' FirstIndex to LastIndex covers the items in either base, while c keeps the array
            ' index 0-based.
            For i As Integer = Col.FirstIndex To Col.LastIndex
                val = Col.Item(i)
                Ret(c) = val
                c += 1
            Next
            Return Ret
        Else
            Return Nothing
        End If
    End Function

    Public Function CollectionToIntegerArray(Col As clsCollection(Of String)) As Integer()
        Try
            If Col.Count() > 0 Then
                Dim Ret(Col.Count() - 1) As Integer
                Dim val As Integer
                Dim c As Integer
                c = 0
                For i As Integer = Col.FirstIndex To Col.LastIndex
                    ' Each string goes through VB's implicit conversion to Integer. A string that
                    ' does not convert, such as "abc", lands in the Catch, so the whole call
                    ' returns Nothing rather than a partial array.
                    val = Col.Item(i)
                    Ret(c) = val.ToString
                    c += 1
                Next
                Return Ret
            Else
                Return Nothing
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return Nothing
        End Try
    End Function

End Class
End Namespace
