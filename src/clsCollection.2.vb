' Stores values of type T in an ordered, string-keyed list, wrapping each value and its key in a
' clsItem held by the inner KeyedCollection cCol. Key lookups lowercase the supplied key first.
' Positional access subtracts ZBOffset, so callers use 0-based or 1-based indexes depending on the
' ZeroBased flag, which clsCollectionZB sets at construction. Integer IDs are looked up as keys
' equal to their decimal text, and failed lookups are rethrown with the index, ID or key in the
' message.
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.Reflection
Imports LibLorbeto.Globals

Namespace LibLorbeto
Partial Public Class clsCollection(Of T)
    ''' <summary>
    ''' Items are indexed by their Key field through GetKeyForItem. No comparer is given to the
    ''' base, so key matching is exact and case-sensitive, which is why callers lowercase keys
    ''' first. Inserting a duplicate key makes the base class throw ArgumentException.
    ''' </summary>
    Protected Friend Class clsCol : Inherits KeyedCollection(Of String, clsItem)
        Public Overloads Function GetKey(ByVal Item As clsItem) As String
            Return Item.Key
        End Function
        Protected Overrides Function GetKeyForItem(ByVal Item As clsItem) As String
            Return Item.Key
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
        ''' <summary>
        ''' Lowercases the key before searching, so a null Key throws NullReferenceException here.
        ''' </summary>
        Public Overloads Function Contains(Key As String) As Boolean
            Return MyBase.Contains(Key.ToLower)
        End Function
        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            Return MyBase.Equals(obj)
        End Function
    End Class
    Public Class clsItem
        Public Key As String
        Public Item As T
    End Class

    Protected Friend cCol As clsCol = New clsCol
    ''' <summary>
    ''' Any entry with the same lowercased key is removed before adding, so the key is free when Add
    ''' runs. Any exception, including one from a null Key, becomes a False result instead of
    ''' propagating.
    ''' </summary>
    Public Function AddUnique(Item As T, Key As String) As Boolean
        Try
            If cCol.Contains(Key.ToLower) Then
                cCol.Remove(Key.ToLower)
            End If
            Add(Item, Key, Nothing, Nothing)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Counts up from Count + 1 to the first unused numeric key. With three items keyed "1", "2"
    ''' and "4", it tries "4", finds it taken, and returns "5".
    ''' </summary>
    Private Function GenKey() As String
        Dim z As Integer = cCol.Count + 1
        While cCol.Contains(z.ToString)
            z += 1
        End While
        Return z.ToString
    End Function
    ''' <summary>
    ''' Returns the raw 0-based position in cCol, with no ZBOffset applied, or -1 if the key is
    ''' absent. The Contains check avoids a full scan for missing keys.
    ''' </summary>
    Public Function IndexOfKey(Key As String) As Integer
        Key = Key.ToLower
        If cCol.Contains(Key) Then
            For a As Integer = 0 To cCol.Count - 1
                If cCol(a).Key = Key Then
                    Return a
                End If
            Next
        End If
        Return -1
    End Function
    ''' <summary>
    ''' An integer is matched as the key equal to its decimal text, so 7 is searched as "7".
    ''' ContainsID does the same.
    ''' </summary>
    Public Function Contains(Key As Integer) As Boolean
        Return cCol.Contains(Key.ToString)
    End Function
    Public Function ContainsID(ID As Integer) As Boolean
        Return cCol.Contains(ID.ToString)
    End Function
    ''' <summary>
    ''' A hit returns the same text as ID.ToString. A missing ID raises KeyNotFoundException, which
    ''' is turned into an empty string.
    ''' </summary>
    Public Function KeyFromID(ID As Integer) As String
        Try
            Return cCol.Item(ID.ToString).Key
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Function KeyFromIndex(Index As Integer) As String
        Try
            Return cCol.Item(Index - ZBOffset).Key
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Function Contains(Key As String) As Boolean
        If String.IsNullOrEmpty(Key) Then Return False
        Return cCol.Contains(Key.ToLower)
    End Function
    Public Function ContainsKey(Key As String) As Boolean
        If String.IsNullOrEmpty(Key) Then Return False
        Return cCol.Contains(Key.ToLower)
    End Function
    Public Function Count() As Integer
        Return cCol.Count
    End Function
    Public Sub Clear()
        cCol.Clear()
    End Sub
    ''' <summary>
    ''' Subtracts ZBOffset to reach cCol's 0-based position. In 1-based mode, index 1 reads position
    ''' 0, while index 0 (position -1) fails and is rethrown with the index in the message.
    ''' </summary>
    Default Public ReadOnly Property ByIndex(Index As Integer) As T
        Get
            Try
                Return cCol.Item(Index - ZBOffset).Item
            Catch ex As Exception
                Throw New Exception("Index '" & Index & "' out of bounds", ex)
            End Try
        End Get
    End Property
    Public ReadOnly Property ByID(ID As Integer) As T
        Get
            Try
                Return cCol.Item(ID.ToString).Item
            Catch ex As Exception
                Throw New Exception("ID " & ID & " not present", ex)
            End Try
        End Get
    End Property
    Public ReadOnly Property ByKey(Key As String) As T
        Get
            Try
                Return cCol.Item(Key.ToLower).Item
            Catch ex As Exception
                Throw New Exception("Key '" & Key & "' not present", ex)
            End Try
        End Get
    End Property
    Public ReadOnly Property Item(Index As Integer) As T
        Get
            Try
                Return cCol.Item(Index - ZBOffset).Item
            Catch ex As Exception
                Throw New Exception("Index '" & Index & "' out of bounds", ex)
            End Try
        End Get
    End Property
    Public ReadOnly Property Item(Key As String) As T
        Get
            Try
                Return cCol.Item(Key.ToLower).Item
            Catch ex As Exception
                Throw New Exception("Key '" & Key & "' not present", ex)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' A bad index is logged and then rethrown wrapped. Remove(Key) below instead logs and returns.
    ''' </summary>
    Public Sub Remove(Index As Integer)
        Try
            cCol.RemoveAt(Index - ZBOffset)
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod)
            Throw New Exception("Index '" & Index & "' out of bounds", ex)
        End Try
    End Sub
    ''' <summary>
    ''' An absent key does nothing. Only exceptions such as a null Key reach the handler, where they
    ''' are logged but not rethrown.
    ''' </summary>
    Public Sub Remove(Key As String)
        Try
            If cCol.Contains(Key.ToLower) Then
                cCol.Remove(Key.ToLower)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Copies every value into a new Collection(Of T) and enumerates that snapshot, so later
    ''' changes to cCol do not affect the iteration. Each call costs a full copy, and sizes above
    ''' 200 are logged.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator
        If cCol.Count > 200 Then
            cLog.AddAction("'GetEnumerator' is very slow for larger collections")
        End If
        Dim Temp As New Collection(Of T)
        For Each vItem As clsItem In cCol
            Temp.Add(vItem.Item)
        Next
        Return Temp.GetEnumerator
    End Function
    ''' <summary>
    ''' Builds the same snapshot but returns the Collection itself. Its threshold is 500, and it
    ''' reuses GetEnumerator's message text.
    ''' </summary>
    Public Function GetEnumerable() As IEnumerable
        If cCol.Count > 500 Then
            cLog.AddAction("'GetEnumerator' is very slow for larger collections")
        End If
        Dim Temp As New Collection(Of T)
        For Each vItem As clsItem In cCol
            Temp.Add(vItem.Item)
        Next
        Return Temp
    End Function
    ''' <summary>
    ''' FirstIndex to LastIndex bounds a loop over ByIndex in either mode. When the collection is
    ''' empty, LastIndex is one below FirstIndex, so the loop does not run.
    ''' </summary>
    Public ReadOnly Property FirstIndex As Integer
        Get
            If mvarZeroBased Then
                Return 0
            Else
                Return 1
            End If
        End Get
    End Property
    Public ReadOnly Property LastIndex As Integer
        Get
            If mvarZeroBased Then
                Return Count() - 1
            Else
                Return Count()
            End If
        End Get
    End Property
    Public ReadOnly Property ZBOffset As Integer
        Get
            If mvarZeroBased = True Then
                Return 0
            Else
                Return 1
            End If
        End Get
    End Property
    ''' <summary>
    ''' Items are not moved when this changes, so flipping it with items present shifts every caller
    ''' index by one.
    ''' </summary>
    Protected Friend Property ZeroBased As Boolean
        Get
            Return mvarZeroBased
        End Get
        Set
            mvarZeroBased = Value
        End Set
    End Property
End Class


''' <summary>
''' Setting ZeroBased after the base constructor makes indexes run from 0 to Count - 1 from first
''' use.
''' </summary>
Public Class clsCollectionZB(Of T)
    Inherits clsCollection(Of T)

    Public Sub New()
        MyBase.New()
        ZeroBased = True
    End Sub
End Class
End Namespace
