Imports LibLorbeto.Globals.modGlobals
Imports LibLorbeto.XMLClasses
Imports SQLite

Namespace LibLorbeto.Database
''' <summary>
''' handles a sqlite database.
''' </summary>
Public Class clsDB(Of t As {New, clsBaseIface})
    Private mvarDBConnection As SQLiteAsyncConnection
    Private mvarDBFileName As String = ""
    Private OpenFlags As SQLiteOpenFlags = SQLiteOpenFlags.ReadWrite Or SQLiteOpenFlags.Create
    ''' <summary>
    ''' The record calls on the opened database; OpenDB hands them its connection.
    ''' </summary>
    Public ReadOnly Items As New DBItem(Of t)
    Public Async Function OpenDB(FileWithPath As String, WriteAheadLogging As Boolean) As Task 'must have path
        Try
            mvarDBFileName = FileWithPath
            mvarDBConnection = New SQLiteAsyncConnection(mvarDBFileName, OpenFlags, True)
            ' This creates the table only if it is missing and adds new columns to an existing
            ' one.
            Await mvarDBConnection.CreateTableAsync(Of t)()
            Items.Init(mvarDBConnection)
            If WriteAheadLogging Then Await mvarDBConnection.EnableWriteAheadLoggingAsync()
        Catch ex As Exception
            ' The error is only logged, so the awaited task still completes normally when opening
            ' fails.
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function
End Class

''' <summary>
''' Contains the DBItems (items as sqlite tables).
''' </summary>
Public Class DBItem(Of T As {New, clsBaseIface})
    Private DBConnection As SQLiteAsyncConnection
    Private Initialised As Boolean = False
    Public Sub Init(DBConn As SQLiteAsyncConnection)
        DBConnection = DBConn
        ' A Nothing connection leaves the flag False, so later calls throw.
        If DBConnection IsNot Nothing Then Initialised = True
    End Sub

    ''' <summary>
    ''' raise an error incase the programmer isnt using the Init sub properly.
    ''' </summary>
    Private Sub CheckInit()
        If Initialised = False Then Throw New Exception("You must call INIT before using functions in the ItemDB class")
    End Sub

    ''' <summary> Returns the items. </summary>
    Public Async Function GetItemsAsync() As Task(Of List(Of T))
        CheckInit()
        Return Await DBConnection.Table(Of T)().ToListAsync()
    End Function

    ''' <summary>
    ''' Returns an item based on ID. 
    ''' </summary>
    Public Async Function GetItemAsync(ID As Integer) As Task(Of T)
        CheckInit()
        ' Returns Nothing when no row has this ID.
        Return Await DBConnection.Table(Of T).Where(Function(i) i.ID = ID).FirstOrDefaultAsync()
    End Function

    ''' <summary>
    ''' Inserts or updates an item. 
    ''' </summary>
    Public Async Function SaveItemAsync(item As T) As Task(Of Integer)
        CheckInit()
        ' IDs of zero or above count as existing rows and are updated, and only negative IDs
        ' insert. An ID with no matching row updates nothing and returns 0.
        If item.ID >= 0 Then
            Return Await DBConnection.UpdateAsync(item)
        Else
            Return Await DBConnection.InsertAsync(item)
        End If
    End Function

    ''' <summary>
    ''' Delete an Item.
    ''' </summary>
    Public Async Function DeleteItemAsync(item As T) As Task(Of Integer)
        CheckInit()
        Return Await DBConnection.DeleteAsync(item)
    End Function
End Class
End Namespace
