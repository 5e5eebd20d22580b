' Wraps a KeyedCollection to give a VB Collection-style list. Items keep their insertion order,
' and each has a string key that is matched after lowercasing. An item can be reached by key, by
' numeric ID key, or by a public index that starts at 1 unless ZeroBased is set. Every public
' index becomes an inner 0-based position by subtracting ZBOffset. Items added without a key get a
' numeric string key from GenKey, which is what ByID and ContainsID look up.
Imports System.Collections.ObjectModel
Imports LibLorbeto.Globals.modGlobals


Namespace LibLorbeto
Partial Public Class clsCollection(Of T)
    Implements IEnumerable(Of T)

    ''' <summary>
    ''' Above this many items, GetEnumerator writes a log note on every call; it does not limit the
    ''' size.
    ''' </summary>
    Private Const WarningIfOverCount As Integer = 1500 'This can be checked regularly and the dev can confirm performance impact of using the enumerator
    Protected Friend cCol As clsCol
    Private mvarZeroBased As Boolean

    Sub New()
        cCol = New clsCol
    End Sub

    Public ReadOnly Property ZBOffset() As Integer
        Get
            If mvarZeroBased Then Return 0 Else Return 1
        End Get
    End Property
    Public ReadOnly Property FirstIndex() As Integer
        Get
            If mvarZeroBased Then Return 0 Else Return 1
        End Get
    End Property
    Public ReadOnly Property LastIndex() As Integer
        Get
            ' With three items, 1-based gives 3 and 0-based gives 2. When empty, LastIndex falls
            ' below FirstIndex, so a For loop from FirstIndex to LastIndex runs zero times.
            If mvarZeroBased Then Return Count() - 1 Else Return Count()
        End Get
    End Property

    Protected Friend Property ZeroBased() As Boolean
        Get
            Return mvarZeroBased
        End Get
        Set(ByVal value As Boolean)
            mvarZeroBased = value
        End Set
    End Property

    ''' <summary>
    ''' Removes any entry under the same lowercased key and then appends, so the replacement lands
    ''' at the end rather than in the old slot. Any exception is swallowed and reported as False.
    ''' </summary>
    Public Function AddUnique(Item As T, Key As String) As Boolean
        Try
            ' Appending "" turns a Nothing key into an empty string so ToLower cannot fail; Add
            ' then swaps an empty key for a generated one.
            Key = Key & ""
            Key = Key.ToLower
            If cCol.Contains(Key) = True Then cCol.Remove(Key)
            Add(Item, Key, Nothing, Nothing)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds Item as VB's Collection does: a blank or Nothing key gets one from GenKey, Before or After
    ''' take a public index or an item already held, and a duplicate key fails.
    ''' </summary>
    Public Sub Add(Item As T, Optional Key As String = "", Optional Before As Object = Nothing, Optional After As Object = Nothing)
        If String.IsNullOrEmpty(Key) Then Key = GenKey()
        Dim NewItem As New clsItem With {.Key = Key, .Item = Item}
        If Before IsNot Nothing Then
            ' A position outside 0..Count makes Insert throw ArgumentOutOfRangeException; a
            ' position equal to Count appends.
            cCol.Insert(PositionOf(Before), NewItem)
        ElseIf After IsNot Nothing Then
            ' In a 1-based collection, After:=2 resolves to position 1, so the new item goes to
            ' position 2, which is public index 3.
            cCol.Insert(PositionOf(After) + 1, NewItem)
        Else
            cCol.Add(NewItem)
        End If
    End Sub

    ''' <summary>
    ''' The inner position of a public index, or of the first item equal to Target.
    ''' </summary>
    Private Function PositionOf(Target As Object) As Integer
        ' Any Integer is read as a public index, so in a clsCollection(Of Integer) an Integer
        ' passed as Before or After is never searched for as an item.
        If TypeOf Target Is Integer Then Return CInt(Target) - ZBOffset
        For i As Integer = 0 To cCol.Count - 1
            If Object.Equals(cCol(i).Item, Target) Then Return i
        Next
        Throw New ArgumentException("Item to add before or after is not present")
    End Function

    Private Function GenKey() As String
        Dim i As Integer
        ' Starts from Count+1 and counts up past keys already in use. For example, with keys "1",
        ' "2", "4" it tries "4", finds it taken and returns "5".
        i = (cCol.Count) + 1
        Do While cCol.Contains(i.ToString) = True
            i += 1
        Loop
        Return i.ToString
    End Function

    Public Function IndexOfKey(Key As String) As Integer
        Dim i As Integer
        ' ToLower throws on Nothing. The result is the inner 0-based position, not a public index,
        ' or -1 when the key is absent.
        Key = Key.ToLower

        If cCol.Contains(Key) Then
            For i = 0 To cCol.Count - 1
                If cCol(i).Key.ToLower = Key Then
                    Return i
                End If
            Next
        End If
        Return -1
    End Function

    Public Function Contains(Key As Integer) As Boolean
        ' Tests for a key made of the number's digits, not for a position; lowercasing digits
        ' changes nothing.
        Return cCol.Contains(Key.ToString.ToLower)
    End Function

    Public Function ContainsID(ID As Integer) As Boolean
        Return cCol.Contains(ID.ToString)
    End Function

    Public Function KeyFromID(ID As Integer) As String
        Try
            ' Returns the lowercased key of the entry keyed by the ID's digits. A missing key
            ' makes the lookup throw, which is turned into "".
            Return cCol(ID.ToString).Key.ToLower
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function KeyFromIndex(Index As Integer) As String
        Try
            Return cCol(Index - ZBOffset).Key
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function Contains(Key As String) As Boolean
        If String.IsNullOrEmpty(Key) Then Return False

        If cCol.Contains(Key.ToLower) = True Then
            Return True
        End If

        If cCol.Contains(Key) = True Then
            Return True
        End If

        Return False
    End Function

    Public Function ContainsKey(Key As String) As Boolean
        If String.IsNullOrEmpty(Key) Then
            Return False
        Else
            Return cCol.Contains(Key.ToLower)
        End If
    End Function

    Public Function Count() As Integer
        Return cCol.Count
    End Function

    Public Sub Clear()
        cCol.Clear()
    End Sub

    Default Public ReadOnly Property ByIndex(ByVal Index As Integer) As T
        Get
            Try
                ' An empty collection returns the default of T for any index instead of throwing.
                ' Otherwise a bad index becomes an Exception that wraps the original.
                If cCol.Count = 0 Then Return Nothing Else Return cCol(Index - ZBOffset).Item
            Catch ex As Exception
                Throw New Exception("Index '" & Index & "' out of bounds", ex)
            End Try
        End Get
    End Property

    Public Sub AddRange(items As IEnumerable(Of T))
        If items IsNot Nothing Then
            For Each item As T In items
                Add(item, "", Nothing, Nothing)
            Next
        End If
    End Sub

    Public ReadOnly Property ByID(ByVal ID As Integer) As T
        Get
            Try

                ' ID is matched as a key string, not as a position, so after removals ByID(2) and
                ' ByIndex(2) can return different items.
                Return cCol(ID.ToString).Item
            Catch ex As Exception
                Throw New Exception("ID " & ID & " not present", ex)
            End Try
        End Get
    End Property

    Public ReadOnly Property ByKey(ByVal Key As String) As T
        Get
            Try
                Return cCol(Key.ToLower).Item
            Catch ex As Exception
                Throw New Exception("Key '" & Key.ToLower & "' not present", ex)
            End Try
        End Get
    End Property

    Public ReadOnly Property ByKeyOrNothing(ByVal Key As String) As T
        Get
            Try
                ' Returns the default of T for a missing, empty or Nothing key, where ByKey would
                ' throw.
                If ContainsKey(Key) Then
                    Return cCol(Key.ToLower).Item
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw
            End Try
        End Get
    End Property

    Public ReadOnly Property Item(ByVal Index As Integer) As T
        Get
            Try
                Return cCol(Index - ZBOffset).Item
            Catch ex As Exception
                Throw New Exception("Index '" & Index & "' out of bounds", ex)
            End Try
        End Get
    End Property

    Public ReadOnly Property Item(ByVal Key As String) As T
        Get
            Try
                Return cCol(Key.ToLower).Item
            Catch ex As Exception
                Throw New Exception("Key '" & Key.ToLower & "' not present", ex)
            End Try
        End Get
    End Property

    Public Sub Remove(ByVal Index As Integer)
        Try
            cCol.RemoveAt(Index - ZBOffset)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Throw New Exception("Index '" & Index & "' out of bounds", ex)
        End Try
    End Sub

    Public Sub Remove(ByVal Key As String)
        Try
            ' Absent keys are ignored. A Nothing key throws in ToLower, and that exception is
            ' logged but not passed on.
            If cCol.Contains(Key.ToLower) = True Then cCol.Remove(Key.ToLower)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Try
            If cCol.Count > WarningIfOverCount Then
                cLog.AddAction("'GetEnumerator' is very slow for larger collections. Using a counter is better.")
            End If
            ' Copying into a List gives the loop a snapshot, so Add or Remove inside a For Each
            ' over this collection does not disturb it. The cost is a full copy per call.
            Dim objLck As New List(Of T)

            For Each Item As clsItem In cCol
                objLck.Add(Item.Item)
            Next
            Return objLck.GetEnumerator
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Throw
        End Try


    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

    ''' <summary>
    ''' The key index is built from the lowercased clsItem.Key, so any lookup string must be
    ''' lowercase to match. Contains below lowercases for itself; the inherited indexer does not.
    ''' </summary>
    Protected Friend Class clsCol
        Inherits KeyedCollection(Of String, clsItem)

        Public Function GetKey(Item As clsItem) As String
            Return Item.Key.ToLower
        End Function

        Protected Overrides Function GetKeyForItem(Item As clsItem) As String
            Return Item.Key.ToLower
        End Function

        Protected Overrides Sub InsertItem(index As Integer, item As clsItem)
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As clsItem)
            MyBase.SetItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
        End Sub
        Public Overrides Function GetHashCode() As Integer
            Return MyBase.GetHashCode
        End Function
        Public Function Contains(Key As String) As Boolean
            Return MyBase.Contains(Key.ToLower)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return MyBase.Equals(obj)
        End Function

        Public Function Value(index As Integer) As T
            Return MyBase.Item(index).Item
        End Function
    End Class

    Public Class clsItem
        Public Key As String
        Public Item As T
    End Class

End Class

End Namespace
