Imports LibLorbeto.GARVINIX
Imports LibLorbeto.XMLClasses
Imports SQLite

' The record type a caller keeps in the SQLite store; its ID is the table's key.
Public Class Note
    Implements clsBaseIface
    <PrimaryKey, AutoIncrement>
    Public Property ID As Integer Implements clsBaseIface.ID
    Public Property Title As String = "" Implements clsBaseIface.Title
    Public Property Name As String = "" Implements clsBaseIface.Name
    Public Property MarkForDelete As Boolean Implements clsBaseIface.MarkForDelete
    Public Property Unused As Boolean Implements clsBaseIface.Unused
    Public Property Invisible As Boolean Implements clsBaseIface.Invisible
    Public Property Tags As String = "" Implements clsBaseIface.Tags
    Public ReadOnly Property SplitTags As String() Implements clsBaseIface.SplitTags
        Get
            Return Tags.Split(";"c)
        End Get
    End Property
    Public Property SortOrder As Integer Implements clsBaseIface.SortOrder
    Public Property AKA As String = "" Implements clsBaseIface.AKA
    Public ReadOnly Property AKAArray As String() Implements clsBaseIface.AKAArray
        Get
            Return AKA.Split(";"c)
        End Get
    End Property
    Public Property ImageFile As String = "" Implements clsBaseIface.ImageFile
    Public Property DescText As String = "" Implements clsBaseIface.DescText
    Public Property Notes As String = "" Implements clsBaseIface.Notes
    Public Function HasNote() As Boolean Implements clsBaseIface.HasNote
        Return Notes <> ""
    End Function
    Public Function PassesTagFilter(TagFilter As String) As Boolean Implements clsBaseIface.PassesTagFilter
        Return Tags.Contains(TagFilter)
    End Function
    Public Sub TriggerChangeEvent() Implements clsBaseIface.TriggerChangeEvent
    End Sub
    Public Sub TriggerSaveEvent() Implements clsBaseIface.TriggerSaveEvent
    End Sub
    Public Sub Save() Implements clsBaseIface.Save
    End Sub
    Public Function BaseDataAsXML() As String Implements clsBaseIface.BaseDataAsXML
        Return ""
    End Function
    Public Function BaseCreateFromXML(XMLData As String) As Boolean Implements clsBaseIface.BaseCreateFromXML
        Return True
    End Function
    Public Sub BaseClear() Implements clsBaseIface.BaseClear
    End Sub
End Class

Public Class SQLiteTests
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Async Function KeepRecordsInASQLiteFile(WriteAheadLogging As Boolean) As Task
        Dim file = Path.Combine(Directory.CreateTempSubdirectory("liblorbeto").FullName, "notes.db")
        Dim db As New clsDB(Of Note)
        Await db.OpenDB(file, WriteAheadLogging)
        Dim first As New Note With {.ID = -1, .Title = "First"}
        Assert.Equal(1, Await db.Items.SaveItemAsync(first))
        Assert.True(first.ID > 0)
        Await db.Items.SaveItemAsync(New Note With {.ID = -1, .Title = "Second"})
        first.Title = "Changed"
        Assert.Equal(1, Await db.Items.SaveItemAsync(first))
        Dim again As New clsDB(Of Note)
        Await again.OpenDB(file, WriteAheadLogging)
        Assert.Equal({"Changed", "Second"}, (Await again.Items.GetItemsAsync()).Select(Function(n) n.Title).OrderBy(Function(x) x).ToArray)
        Assert.Equal("Changed", (Await again.Items.GetItemAsync(first.ID)).Title)
        Assert.Null(Await again.Items.GetItemAsync(999))
        Assert.Equal(1, Await again.Items.DeleteItemAsync(first))
        Assert.Single(Await again.Items.GetItemsAsync())
    End Function
End Class
