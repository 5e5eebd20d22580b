Imports LibLorbeto.Database
Imports LibLorbeto.XMLClasses

' The record type a caller keeps in the SQLite store, built on the library's clsBase.
Public Class Note
    Inherits clsBase
End Class

Public Class SQLiteTests
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Async Function KeepRecordsInASQLiteFile(WriteAheadLogging As Boolean) As Task
        ' Each theory case gets its own new temporary folder, so the two cases never share a
        ' database file.
        Dim file = Path.Combine(Directory.CreateTempSubdirectory("liblorbeto").FullName, "notes.db")
        Dim db As New clsDB(Of Note)
        Await db.OpenDB(file, WriteAheadLogging)
        ' An ID of -1 marks a new record; SaveItemAsync returns 1 for the saved row and gives the
        ' record a positive ID.
        Dim first As New Note With {.ID = -1, .Title = "First", .Tags = "draft"}
        Assert.Equal(1, Await db.Items.SaveItemAsync(first))
        Assert.True(first.ID > 0)
        Dim second As New Note With {.ID = -1, .Title = "Second"}
        Await db.Items.SaveItemAsync(second)
        Await db.Items.SaveItemAsync(New Note With {.ID = -1, .Title = "Third"})
        first.Title = "Changed"
        ' Saving a record that already has an ID updates it, which is why only "Changed" and
        ' "Third" are listed later.
        Assert.Equal(1, Await db.Items.SaveItemAsync(first))
        Assert.Equal(1, Await db.Items.DeleteItemAsync(second))
        Dim again As New clsDB(Of Note)
        Await again.OpenDB(file, WriteAheadLogging)
        ' The titles are sorted because the order GetItemsAsync returns is not relied on.
        Assert.Equal({"Changed", "Third"}, (Await again.Items.GetItemsAsync()).Select(Function(n) n.Title).OrderBy(Function(x) x).ToArray)
        Dim read = Await again.Items.GetItemAsync(first.ID)
        Assert.Equal(("Changed", "draft"), (read.Title, read.Tags))
        ' A deleted record reads back as Nothing.
        Assert.Null(Await again.Items.GetItemAsync(second.ID))
    End Function
End Class
