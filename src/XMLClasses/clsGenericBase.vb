Imports LibLorbeto.Globals

Namespace LibLorbeto.XMLClasses
''' <summary>
''' A keyed collection of components. Each item is stored under its ID as text, and misses on lookup
''' return a blank item with ID -1 instead of throwing.
''' </summary>
Public Class clsGenericBase(Of t As {clsBaseIface, New})
    Implements IEnumerable
    Private colData As clsCollection(Of t) = New clsCollection(Of t)
    ''' <summary>
    ''' Return the ID of a component based on its name
    ''' </summary>
    ''' <param name="Title">Title of the component</param>
    ''' <param name="CaseSensitive">Whether the search is case sensitive (recommended this is true)</param>
    ''' <returns>The ID of the matching title, -1 if no matches found</returns>
    ''' <remarks></remarks>
    Public Function IDByTitle(Title As String, CaseSensitive As Boolean) As Integer
        ' -1 is returned when no title matches, since a blank's ID is also -1.
        IDByTitle = -1
        Dim item As t
        For i As Integer = colData.FirstIndex To colData.LastIndex
            item = colData(i)
            ' An exact match counts even when CaseSensitive is False. With duplicate titles, the
            ' earliest item in index order wins.
            If item.Title = Title Or (CaseSensitive = False And item.Title.ToLower = Title.ToLower) Then
                IDByTitle = item.ID
                Exit For
            End If
        Next
    End Function
    ''' <summary>
    ''' Return the item at the specified key
    ''' </summary>
    ''' <param name="Key">Key</param>
    ''' <returns>The item at the matching key.  Returns a blank component if none exist.</returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property Item(Key As String) As t
        Get
            Return ByKey(Key)
        End Get
    End Property
    ''' <summary>
    ''' Return the item at the specified index
    ''' </summary>
    ''' <param name="Index">Index</param>
    ''' <returns>The item at the specified index, or a blank component if the index is out of range.</returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property Item(Index As Integer) As t
        Get
            Return ByIndex(Index)
        End Get
    End Property
    ''' <summary>
    ''' Return the item at the index specified by Key
    ''' </summary>
    ''' <param name="Key">Key</param>
    ''' <returns>The item at the matching key.  Returns a blank component if none exist.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ByKey(Key As String) As t
        Get
            If ContainsKey(Key) Then
                Return colData.Item(Key)
            Else
                Return cBlank
            End If
        End Get
    End Property
    ''' <summary>
    ''' Return the item with a matching ID
    ''' </summary>
    ''' <param name="ID">ID</param>
    ''' <returns>The item with a matching ID.  If no components exist with that ID, returns a blank component.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ByID(ID As Integer) As t
        Get
            ' Items are keyed by the text form of their ID, so the integer lookup converts it and
            ' looks up by key.
            If Contains(ID.ToString()) Then
                Return colData.Item(ID.ToString())
            Else
                Return cBlank
            End If
        End Get
    End Property
    ''' <summary>
    '''  Return the item with a matching ID
    ''' </summary>
    ''' <param name="ID">ID</param>
    ''' <returns>The item with a matching ID.  If no components exist with that ID, returns a blank component.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ByID(ID As String) As t
        Get
            If Contains(ID) Then
                Return colData.Item(ID)
            Else
                Return cBlank
            End If
        End Get
    End Property
    ''' <summary>
    ''' Return the component object at the specified Index
    ''' </summary>
    ''' <param name="Index">Index to use.</param>
    ''' <returns>The component object at the specified index, or a blank component if the index is out of range.</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ByIndex(Index As Integer) As t
        Get
            If Index < 1 Or Index > Count Then
                Return cBlank
            Else
                Return colData(Index)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Return the number of items in the collection
    ''' </summary>
    ''' <returns>Number of items in the collection</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Count() As Integer
        Get
            ' An unset list is reported as empty rather than throwing.
            If colData Is Nothing Then
                Return 0
            Else
                Return colData.Count
            End If
        End Get
    End Property
    ''' <summary>
    ''' Return whether an ID is used in the collection
    ''' </summary>
    ''' <param name="ID">ID to check against.</param>
    ''' <returns>True if ID is used in the collection.  False otherwise.</returns>
    ''' <remarks></remarks>
    Public Function IDUsed(ID As String) As Boolean
        Return Contains(ID)
    End Function
    ''' <summary>
    ''' Get the ID at the specified index
    ''' </summary>
    ''' <param name="Index">Index to get ID at</param>
    ''' <returns>Returns -1 if there is no ID, which signals that the index is invalid.</returns>
    ''' <remarks></remarks>
    Public Function IDFromIndex(Index As Integer) As Integer
        If Index > 0 And Index <= colData.Count Then
            Return colData(Index).ID
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Return whether the collection contains an object with matching ID
    ''' </summary>
    ''' <param name="ID">ID to check collection against</param>
    ''' <returns>True if an object with matching ID exists in collection.  False otherwise.</returns>
    ''' <remarks></remarks>
    Public Function Contains(ID As Integer) As Boolean
        Return colData.Contains(ID.ToString())
    End Function
    ''' <summary>
    ''' Return whether the collection contains an object with matching ID
    ''' </summary>
    ''' <param name="ID">ID to check collection against</param>
    ''' <returns>True if an object with matching ID exists in collection.  False otherwise.</returns>
    ''' <remarks></remarks>
    Public Function Contains(ID As String) As Boolean
        Return colData.Contains(ID)
    End Function
    ''' <summary>
    ''' Return whether the collection contains an object with matching Key
    ''' </summary>
    ''' <param name="Key">Key to check collection against</param>
    ''' <returns>True if an object with matching key exists in collection.  False otherwise.</returns>
    ''' <remarks></remarks>
    Public Function ContainsKey(Key As String) As Boolean
        Return colData.Contains(Key)
    End Function
    ''' <summary>
    ''' Get the first index of the collection
    ''' </summary>
    ''' <value>The first index of the underlying collection.</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FirstIndex() As Integer
        Get
            Return colObjects.FirstIndex
        End Get
    End Property
    ''' <summary>
    ''' Get the last index of the collection
    ''' </summary>
    ''' <value>The last index of the underlying collection.</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LastIndex() As Integer
        Get
            Return colObjects.LastIndex
        End Get
    End Property
    ''' <summary>
    ''' Determine the index of an object with a matching ID.
    ''' </summary>
    ''' <param name="ID">ID to find</param>
    ''' <returns>Returns the index of the object.  Returns -1 if no entry matching the ID is found.</returns>
    ''' <remarks></remarks>
    Public Function IndexFromID(ID As Integer) As Integer
        Try
            For i As Integer = colData.FirstIndex To colData.LastIndex
                If colData(i).ID = ID Then
                    Return i
                End If
            Next
        Catch ex As Exception
            ' Errors are logged and the method falls through to return -1, the same as not found.
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Clear the collection.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Clear()
        Try
            ' Each item is reset with BaseClear before removal. If a reset throws, the error is
            ' logged and the list is still emptied.
            For i As Integer = colData.FirstIndex To colData.LastIndex
                colData(i).BaseClear()
            Next
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
        colData.Clear()
    End Sub
    ''' <summary>
    ''' Replace the item at the specified index with a new one.
    ''' </summary>
    ''' <param name="Record">Item to replace.</param>
    ''' <param name="Key">Key to replace the item at.</param>
    ''' <remarks></remarks>
    Public Sub Update(Record As t, Key As String)
        ' Because Add appends, an updated item moves to the end of the collection.
        RemoveByKey(Key)
        Add(Record, Key)

    End Sub
    ''' <summary>
    ''' Remove the item at the specified index
    ''' </summary>
    ''' <param name="Key">Key to remove item at.</param>
    ''' <remarks></remarks>
    Public Sub Remove(Key As String)
        RemoveByKey(Key)
    End Sub
    ''' <summary>
    ''' Remove the item at the specified index
    ''' </summary>
    ''' <param name="Key">Key to remove item at.</param>
    ''' <remarks></remarks>
    Public Sub RemoveByKey(Key As String)
        Try
            ' A key that is not present is ignored, so removing twice is harmless.
            If colData.Contains(Key) Then
                colData.Remove(Key)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
    ''' <summary>
    ''' Remove item with specified ID from the collection.
    ''' </summary>
    ''' <param name="ID">ID to remove</param>
    ''' <remarks></remarks>
    Public Sub RemoveByID(ID As Integer)
        Try
            RemoveByKey(ID.ToString())
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
    ''' <summary>
    ''' Remove item at the specified index from the collection.
    ''' </summary>
    ''' <param name="Index">Index to remove</param>
    ''' <remarks></remarks>
    Public Sub RemoveByIndex(Index As Integer)
        If Index >= colData.FirstIndex And Index <= colData.LastIndex Then
            colData.Remove(Index)
        End If
    End Sub
    ''' <summary>
    ''' Add a component to the collection.
    ''' </summary>
    ''' <param name="cObject">cObject to add</param>
    ''' <param name="Key">Key to place object at.</param>
    ''' <returns>Returns whether the object was successfully added or not.</returns>
    ''' <remarks></remarks>
    Public Function Add(cObject As t, Key As String) As Boolean
        Try
            ' Adding under a key that is in use replaces the old item. The new one goes to the
            ' end, not into the old item's position.
            If (colData.Contains(Key)) Then
                colData.Remove(Key)
            End If
            colData.Add(cObject, Key)
            Return True
        Catch ex As Exception
            ' Failures are logged and reported as False rather than thrown.
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Add a component, generating it an ID if it doesn't already have one.
    ''' </summary>
    ''' <param name="cObject">cObject to add</param>
    ''' <returns>True if the object was inserted successfully.  False otherwise.</returns>
    ''' <remarks></remarks>
    Public Function Add(cObject As t) As Boolean
        Return Added(cObject)
    End Function
    ''' <summary>
    ''' Add a component, generating it an ID if it doesn't already have one.
    ''' </summary>
    ''' <param name="cObject">Component to add</param>
    ''' <returns>True if the object was added successfully.  False otherwise.</returns>
    ''' <remarks></remarks>
    Public Function Added(cObject As t) As Boolean
        Try
            ' An ID of zero or below counts as unassigned. A positive ID is kept as given and
            ' becomes the key, replacing any item already stored under it.
            If cObject.ID <= 0 Then
                cObject.ID = GenerateID()
            End If
            Return Add(cObject, cObject.ID.ToString())
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Insert a cObject before a specified index
    ''' </summary>
    ''' <param name="cObject">Object to insert</param>
    ''' <param name="BeforeIndex">Index to insert before</param>
    ''' <returns>True if the component was inserted successfully, false otherwise.</returns>
    ''' <remarks></remarks>
    Public Function Inserted(cObject As t, BeforeIndex As Integer) As Boolean
        If cObject.ID <= 0 Then
            cObject.ID = GenerateID()
        End If
        Dim iLast As Integer = colData.LastIndex
        Dim sKey As String = cObject.ID.ToString
        Try
            If iLast = 0 Then
                colData.Add(cObject, sKey)
                Return True
            End If
            ' An index past the end appends instead of failing.
            If BeforeIndex > iLast Then
                colData.Add(cObject, sKey)
            ElseIf BeforeIndex <= iLast Then
                colData.Add(cObject, sKey, BeforeIndex)
            End If
            Return True
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Insert a cObject before the object at a specified key
    ''' </summary>
    ''' <param name="cObject">Object to insert</param>
    ''' <param name="DestKey">Key of the object to insert before</param>
    ''' <returns>True if the component was inserted successfully, false otherwise.</returns>
    ''' <remarks></remarks>
    Public Function InsertBeforeKey(cObject As t, DestKey As String) As Boolean
        If cObject.ID <= 0 Then
            cObject.ID = GenerateID()
        End If
        Dim iLast As Integer = colData.LastIndex
        Dim sKey As String = cObject.ID.ToString
        Try
            If iLast = 0 Then
                colData.Add(cObject, sKey)
                Return True
            End If
            Dim destObject As t = Me.ByKey(DestKey)
            ' A destination key that is not found comes back as the blank with ID -1, so the new
            ' item is appended instead.
            If destObject.ID = -1 Then
                colData.Add(cObject, sKey)
            Else
                colData.Add(cObject, sKey, destObject)
            End If
            Return True
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Insert a cObject after a specified index
    ''' </summary>
    ''' <param name="cObject">Object to insert</param>
    ''' <param name="AfterIndex">Index to insert after</param>
    ''' <returns>True if the component was inserted successfully, false otherwise.</returns>
    ''' <remarks></remarks>
    Public Function InsertedAfter(cObject As t, AfterIndex As Integer) As Boolean

        If cObject.ID <= 0 Then
            cObject.ID = GenerateID()
        End If
        Dim iLast As Integer = colData.LastIndex
        Dim sKey As String = cObject.ID.ToString
        Try
            If iLast = 0 Then
                colData.Add(cObject, sKey)
                Return True
            End If
            ' An index at or past the last position appends.
            If AfterIndex >= iLast Then
                colData.Add(cObject, sKey)
            ElseIf AfterIndex >= colData.FirstIndex Then
                ' The item goes directly after the object currently at AfterIndex.
                colData.Add(cObject, sKey, , colData(AfterIndex))
            End If
            Return True
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Insert a cObject after the object at a specified key
    ''' </summary>
    ''' <param name="cObject">Object to insert</param>
    ''' <param name="DestKey">Key of the object to insert after.</param>
    ''' <returns>True if the component was inserted successfully, false otherwise.</returns>
    ''' <remarks></remarks>
    Public Function InsertAfterKey(cObject As t, DestKey As String) As Boolean

        If cObject.ID <= 0 Then
            cObject.ID = GenerateID()
        End If
        Dim iLast As Integer = colData.LastIndex
        Dim sKey As String = cObject.ID.ToString
        Try
            ' Emptiness is tested with Count here, and with the last index in the other insert
            ' methods.
            If Me.Count = 0 Then
                colData.Add(cObject, sKey)
                Return True
            End If
            Dim destObject As t = Me.ByKey(DestKey)
            ' A missing destination key appends the item rather than failing.
            If destObject.ID = -1 Then
                colData.Add(cObject, sKey)
            Else
                colData.Add(cObject, sKey, , destObject)
            End If
            Return True
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Create a blank cObject
    ''' </summary>
    ''' <value>A blank cObject</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property cBlank() As t
        Get
            ' A new blank is built on every call. Changes to a returned blank are never stored,
            ' and repeated misses never share one object. ID -1 is the not-found signal that
            ' callers test.
            Dim obj As t = New t()
            obj.Title = "N/A"
            obj.ID = -1
            Return obj
        End Get
    End Property
    ''' <summary>
    ''' Generate an ID to use
    ''' </summary>
    ''' <returns>An ID that is not used in the collection.</returns>
    ''' <remarks></remarks>
    Private Function GenerateID() As Integer
        If colData.Count = 0 Then
            ' An empty collection always hands out 1.
            Return 1
        Else
            ' The search starts one past the last index and steps up until an unused value is
            ' found, so the result never clashes with an existing entry.
            Dim iIndex As Integer = colData.LastIndex + 1
            While colData.Contains(iIndex)
                iIndex += 1
            End While
            Return iIndex
        End If
    End Function
    ''' <summary>
    ''' Re-sort the collection using the sort order of the items in the collection.
    ''' </summary>
    ''' <returns>True if the resort succeeded, false otherwise</returns>
    ''' <remarks></remarks>
    Public Function ResortUsingSortOrder() As Boolean
        Try
            Dim bSorted As Boolean
            Dim obj1 As t, obj2 As t
            Dim i As Integer = colObjects.FirstIndex
            ' Each pass swaps an out-of-order neighbour pair by removing the later item and
            ' reinserting it before position j. Passes repeat from the front until one makes no
            ' swap.
            Do
                bSorted = True
                For j As Integer = i To colObjects.LastIndex - 1
                    obj1 = colData(j)
                    obj2 = colData(j + 1)
                    If obj2.SortOrder < obj1.SortOrder Then
                        bSorted = False
                        RemoveByID(obj2.ID)
                        ' If reinsertion fails, the item is appended so it is not lost. The method
                        ' then returns False with the collection only partly sorted and the sort
                        ' orders not renumbered.
                        If Not Inserted(obj2, j) Then
                            Added(obj2)
                            cLog.AddAction("Error while sorting - could not put " & obj2.Title & " back.")
                            Return False
                        End If
                    End If
                Next
            Loop Until bSorted
            ' Sort orders are rewritten to match positions, so after a successful sort duplicate
            ' or gapped values become consecutive. Example: values 10, 3, 7 end as the first three
            ' index values in the new order.
            For k As Integer = colObjects.FirstIndex To colObjects.LastIndex
                Dim obj As t = colObjects(k)
                obj.SortOrder = k
            Next
            Return True
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sort the collection alphabetically
    ''' </summary>
    ''' <returns>True if sort succeeded, false otherwise.</returns>
    ''' <remarks></remarks>
    Public Function AlphaSort() As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim bSorted As Boolean
            Dim obj1 As t, obj2 As t
            Dim i As Integer = colObjects.FirstIndex
            Do
                bSorted = True
                For j As Integer = i To colObjects.LastIndex - 1
                    obj1 = colObjects(j)
                    obj2 = colObjects(j + 1)
                    ' The < operator on strings follows the Option Compare setting in effect,
                    ' which decides whether case affects the order.
                    If obj2.Title < obj1.Title Then
                        bSorted = False
                        RemoveByID(obj2.ID)
                        If Not Inserted(obj2, j) Then
                            Added(obj2)
                            cLog.AddAction("Error while sorting - could not put " & obj2.Title & " back.")
                            Return bSuccess
                        End If
                    End If
                Next
            Loop Until bSorted

            ' Sort orders are renumbered to positions here too, so a later ResortUsingSortOrder
            ' keeps the alphabetical order.
            For k As Integer = colData.FirstIndex To colData.LastIndex
                Dim obj As t = colData(k)
                obj.SortOrder = k
            Next
            bSuccess = True
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' Sort the collection using the order of the array provided.  This should be a collection of IDs.
    ''' </summary>
    ''' <param name="colIDs"></param>
    ''' <remarks></remarks>
    Public Sub SortByID(colIDs As clsCollection(Of String))
        Dim colObjectsSorted As clsCollection(Of t) = New clsCollection(Of t)
        For k As Integer = colIDs.FirstIndex To colIDs.LastIndex
            ' Only IDs in the list survive; items whose IDs are not listed are dropped. An ID that
            ' is not found adds a blank item with ID -1 in its place.
            colObjectsSorted.Add(ByID(colIDs(k)), "")
        Next
        ' colData.Clear is called directly rather than Clear, so the items carried into the sorted
        ' list are not reset by BaseClear.
        Me.colData.Clear()
        For k As Integer = colObjectsSorted.FirstIndex To colObjectsSorted.LastIndex
            Dim obj As t = colObjectsSorted(k)
            colData.Add(obj, obj.ID.ToString)
        Next

    End Sub
    ''' <summary>
    ''' Sort the collection using the order of the array provided.  This should be a collection of IDs.
    ''' </summary>
    ''' <param name="colIDs"></param>
    ''' <remarks></remarks>
    Public Sub SortByID(colIDs As clsCollection(Of Integer))
        Dim colObjectsSorted As clsCollection(Of t) = New clsCollection(Of t)
        For k As Integer = colIDs.FirstIndex To colIDs.LastIndex
            Dim ID As Integer = colIDs(k)
            colObjectsSorted.Add(ByID(ID), "")
        Next
        Me.colData.Clear()
        For k As Integer = colObjectsSorted.FirstIndex To colObjectsSorted.LastIndex
            Dim obj As t = colObjectsSorted(k)
            colData.Add(obj, obj.ID.ToString)
        Next

    End Sub
    ''' <summary>
    ''' Change the sort order of an object in a collection so it is directly before or after another object and resort the collection.
    ''' </summary>
    ''' <param name="SourceID">Source ID.  The sort order of this ID will be temporarially modified.</param>
    ''' <param name="DestID">Destination ID.  The source ID will be put directly before or after the object with this ID.</param>
    ''' <returns>True if the sort is successful, false otherwise.</returns>
    ''' <remarks></remarks>
    Public Function ChangeSortOrder(SourceID As Integer, DestID As Integer) As Boolean
        Try
            Dim obj As t = Me.colData.ByID(SourceID)
            Dim iOriginalSortOrder As Integer = obj.SortOrder
            obj = Me.colData.ByID(DestID)
            Dim iNewSortOrder As Integer = obj.SortOrder
            Dim bAfterDest As Boolean
            ' Every item after the destination is bumped up by one. This opens a free sort value
            ' just after the destination for the source to take.
            For iIndex As Integer = Me.colData.FirstIndex To Me.colData.LastIndex
                obj = Me.ByIndex(iIndex)
                If obj.ID = DestID Then
                    bAfterDest = True
                Else
                    If bAfterDest Then
                        obj.SortOrder = obj.SortOrder + 1
                    End If
                End If
            Next
            obj = ByID(SourceID)
            ' This comparison uses the values after the bump above, so a source that sat after the
            ' destination has been bumped as well.
            If obj.SortOrder < ByID(DestID).SortOrder Then
                ' If the source sat before the destination, it takes the destination's value plus
                ' one and lands just after it. If it sat after, it takes the destination's old
                ' value and the destination moves up one, so the source lands just before it.
                ' Equal values change nothing. Example: A=1, B=2, C=3, D=4. Moving D onto B gives
                ' A, D, B, C. Moving A onto C gives B, C, A, D.
                ByID(SourceID).SortOrder = iNewSortOrder + 1
            ElseIf obj.SortOrder > ByID(DestID).SortOrder Then
                ByID(SourceID).SortOrder = iNewSortOrder
                ByID(DestID).SortOrder = iNewSortOrder + 1
            End If
            ' The resort renumbers every SortOrder to its position, so the gaps left by the bump
            ' disappear.
            ResortUsingSortOrder()
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Enumeration walks the underlying list in its current order.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return colData.GetEnumerator()
    End Function
    ''' <summary>
    ''' This returns the live underlying list, not a copy. Changes made through it skip the key
    ''' handling in this class.
    ''' </summary>
    Public ReadOnly Property colObjects As clsCollection(Of t)
        Get
            Return colData
        End Get
    End Property
End Class
End Namespace
