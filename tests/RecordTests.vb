Imports LibLorbeto.XMLClasses
Imports LibLorbeto.XMLKey

' The small record classes a caller of the library defines.
Public Class Chapter
    Inherits LibLorbeto.XMLClasses.clsBaseExtended
    ''' <summary>
    ''' Chapter takes its base from the XMLClasses namespace and Scene below from the root
    ''' namespace, so both base classes are exercised by the same database tests.
    ''' </summary>
    Public Sub New()
        MyBase.New("Chapter")
    End Sub
End Class

Public Class Scene
    Inherits LibLorbeto.clsBaseExtended
    Public Sub New()
        MyBase.New("Scene")
    End Sub
End Class

''' <summary>
''' The name passed to the base is the element the record's XML uses, as the &lt;Person&gt; XML read
''' at the end of StringKeyedDatabaseFile shows.
''' </summary>
Public Class Person
    Inherits clsBaseKeyWithArrays
    Public Sub New()
        MyBase.New("Person")
    End Sub
End Class

' A record that cannot be written.
Public Class Unwritable
    Inherits clsBaseKeyWithArrays
    ''' <summary>
    ''' Unwritable uses the same "Person" name as Person; its DataAsXML always throws, which
    ''' StringKeyedDatabaseFile uses to make Save fail.
    ''' </summary>
    Public Sub New()
        MyBase.New("Person")
    End Sub
    Public Overrides Function DataAsXML() As String
        Throw New IOException("not writable")
    End Function
End Class

Public Class RecordTests
    Inherits TempFolderTest

    <Fact>
    Public Sub RecordToXMLAndBack()
        ' The & in the title checks escaping; AKA is stored as one ";" string and read back split
        ' into AKAArray, while Tags stays a single string.
        Dim r As New Chapter With {.ID = 5, .Title = "One & Two", .DescText = "desc", .Tags = "a;b", .AKA = "x;y", .Notes = "n", .SortOrder = 3}
        r.cFields.Bool("Done") = True
        r.cFields.Int("Words") = -5
        ' Numbers and dates are written under a comma-decimal culture and read back under another.
        Dim culture = Globalization.CultureInfo.CurrentCulture
        ' The culture is switched only while the number and the date are set and is restored
        ' before they are read back, so the stored text must not depend on the culture.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
        r.cFields.Float("Ratio") = 1.5
        r.cFields.DateTime("When") = New Date(2024, 2, 29, 10, 30, 0)
        Globalization.CultureInfo.CurrentCulture = culture
        r.cFields.Str("Mood") = "calm"
        ' A string of "0" must come back as the string "0".
        r.cFields.Str("Zero") = "0"
        r.cFields.AddToCollection("my_list", "p")
        ' "p" is added twice, yet the read-back list holds it once.
        r.cFields.AddToCollection("my_list", "p")
        r.cFields.AddToCollection("my_list", "q")
        r.cValues("k") = "v"
        Dim back As New Chapter
        Assert.True(back.CreateFromXML(r.DataAsXML))
        ' ID and SortOrder are compared as text so all six values fit one string array.
        Assert.Equal({"5", "One & Two", "desc", "a;b", "n", "3"}, {back.ID.ToString, back.Title, back.DescText, back.Tags, back.Notes, back.SortOrder.ToString})
        Assert.Equal({"x", "y"}, back.AKAArray)
        ' The record's default indexer reads a Boolean field by name.
        Assert.True(back("Done"))
        Assert.Equal(-5, back.cFields.Int("Words"))
        Assert.Equal(1.5, back.cFields.Float("Ratio"))
        Assert.Equal(New Date(2024, 2, 29, 10, 30, 0), back.cFields.DateTime("When"))
        Assert.Equal("calm", back.Strs("Mood"))
        Assert.Equal("0", back.Strs("Zero"))
        ' A field that was never set gives the default passed in, here True.
        Assert.True(back.cFields.Bool("Missing", True))
        Assert.Equal({"p", "q"}, back.cFields.Collection("my_list").ToArray)
        Assert.True(back.cFields.RemoveFromCollection("my_list", "p"))
        Assert.Equal("v", back.cValues("k"))
        back.cValues("k") = "old"
        ' The "old" value set just before is replaced by the one from the XML.
        Assert.True(back.cValues.CreateFromXML(r.cValues.DataAsXML, False))
        Assert.Equal("v", back.cValues("k"))
    End Sub

    <Fact>
    Public Sub GenericCollectionAndDatabaseFile()
        Dim db As New clsBaseDB(Of Chapter)("Book")
        For Each t In {"Cherry", "Apple"}
            Assert.True(db.Add(New Chapter With {.Title = t}))
        Next
        ' IDs are handed out in the order of Add, so Apple gets 2; ByKey takes the ID as a string.
        Assert.Equal(2, db.ByKey("2").ID)
        Assert.Equal("Apple", db.ByID(2).Title)
        ' Positions start at 1: index 0, like the unknown ID 9 below, gives a record whose ID is
        ' -1 instead of throwing.
        Assert.Equal(-1, db.ByIndex(0).ID)
        Assert.Equal(-1, db.ByID(9).ID)
        ' Banana goes in at position 2 and Date after the record with key "1" (Cherry), giving the
        ' order checked below; they receive IDs 3 and 4.
        Assert.True(db.Inserted(New Chapter With {.Title = "Banana"}, 2))
        Assert.True(db.InsertAfterKey(New Chapter With {.Title = "Date"}, "1"))
        Assert.Equal({"Cherry", "Date", "Banana", "Apple"}, Enumerable.Range(1, 4).Select(Function(i) db.ByIndex(i).Title).ToArray)
        ' AlphaSort reorders by title but each record keeps its ID, as the lookups by ID after it
        ' show.
        Assert.True(db.AlphaSort())
        Assert.Equal({"Apple", "Banana", "Cherry", "Date"}, Enumerable.Range(1, 4).Select(Function(i) db(i).Title).ToArray)
        Assert.Equal({"Cherry", "Apple"}, {db.ByID(1).Title, db.ByID("2").Title})
        ' The lowercase "date" still finds Date's ID 4 when False is passed.
        Assert.Equal(4, db.IDByTitle("date", False))
        Dim file = Path.Combine(Dir, "book.xml")
        Assert.True(db.Save(file))
        Dim loaded As New clsBaseDB(Of Chapter)("Book")
        Assert.True(loaded.Load(file))
        Assert.Equal({"Apple", "Banana", "Cherry", "Date"}, Enumerable.Range(1, 4).Select(Function(i) loaded(i).Title).ToArray)
        ' "banana" in lowercase removes Banana; then the record now at position 1, Apple, is
        ' flagged and dropped by RemoveFlagged.
        loaded.RemoveByName("banana")
        loaded.ByIndex(1).MarkForDelete = True
        loaded.RemoveFlagged()
        Assert.Equal({"Cherry", "Date"}, Enumerable.Range(1, 2).Select(Function(i) loaded(i).Title).ToArray)
        ' IDs survive saving and loading and are not renumbered after removals.
        Assert.Equal("Date", loaded.ByID(4).Title)

        Dim rootDb As New LibLorbeto.clsBaseDB(Of Scene)("Scenes")
        rootDb.Add(New Scene With {.Title = "S1", .SortOrder = 2})
        rootDb.Add(New Scene With {.Title = "S2"})
        ' The same file is overwritten with the Scene store.
        Assert.True(rootDb.Save(file))
        Dim rootLoaded As New LibLorbeto.clsBaseDB(Of Scene)("Scenes")
        Assert.True(rootLoaded.Load(file))
        Assert.Equal(2, rootLoaded.ByID(1).SortOrder)
        rootLoaded.RemoveByName("S1")
        Assert.Equal(1, rootLoaded.Count)
        ' S2 keeps ID 2 after S1 is removed.
        Assert.Equal("S2", rootLoaded.ByID(2).Title)
    End Sub

    <Fact>
    Public Sub StringKeyedDatabaseFile()
        Dim db As New clsBaseKeyDB(Of Person)("People")
        Dim ann As New Person With {.Key = "ann", .Name = "Ann", .AKA = "Annie;Nan"}
        Assert.True(db.Add(ann))
        ' The key can be given as a second argument instead of on the record.
        Assert.True(db.Add(New Person With {.Name = "Bob"}, "bob"))
        ' Update finds the record by Key and replaces its Name.
        Assert.True(db.Update(New Person With {.Key = "bob", .Name = "Robert"}))
        ' Keys and names are looked up without regard to case.
        Assert.Equal("Robert", db("BOB").Name)
        Assert.Equal("ann", db.ByName("ANN").Key)
        Assert.Equal({"ann", "bob"}, db.Select(Function(p) p.Key).ToArray)
        Dim file = Path.Combine(Dir, "people.xml")
        Assert.True(db.Save(file))
        ' A store that cannot be written leaves the file as it was.
        Dim broken As New clsBaseKeyDB(Of Unwritable)("People")
        broken.Add(New Unwritable With {.Key = "x"})
        ' Save returns False, and the Person file written just before still loads with both
        ' records below.
        Assert.False(broken.Save(file))
        Dim loaded As New clsBaseKeyDB(Of Person)("People")
        Assert.True(loaded.Load(file))
        Assert.Equal({"Annie", "Nan"}, loaded.Item("ann").AKAArray)
        loaded("ann").MarkForDelete = True
        loaded.RemoveFlagged()
        Assert.True(loaded.Remove("bob"))
        Assert.Equal(0, loaded.Count)
        ' A record with only a Name takes the Name as its key.
        Dim named As New Person
        Assert.True(named.CreateFromXML("<Person><Fields><Field_Name>Cleo</Field_Name></Fields></Person>"))
        Assert.Equal("Cleo", named.Key)
    End Sub
End Class
