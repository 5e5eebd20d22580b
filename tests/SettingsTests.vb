Imports System.Drawing
Imports LibLorbeto.SJFileWatcher

Public Class SettingsTests
    Inherits TempFolderTest

    ''' <summary>
    ''' Polls the condition every 50 ms up to 100 times, about five seconds, returning True at the
    ''' first success; one last check after the loop covers a change that lands during the final
    ''' sleep.
    ''' </summary>
    Private Shared Function WaitFor(Condition As Func(Of Boolean)) As Boolean
        For i = 1 To 100
            If Condition() Then Return True
            Threading.Thread.Sleep(50)
        Next
        Return Condition()
    End Function

    <Fact>
    Public Sub SettingsStoreSavesLoadsAndReloads()
        Dim s As New clsSettings
        s.sSet("Name", "Ann")
        s.sSet("Width", 12.5)
        s.sSet("Flag", True)
        s.sSet("When", New Date(2024, 2, 29, 10, 30, 0))
        s.sSet("Colour", Color.Red)
        s.sSet("Span", TimeSpan.FromMinutes(90))
        s.sSetEncoded("Enc", "a b&c")
        s.sSetTextBlock("Block", "l1" & vbCrLf & "l2")
        ' The file holds "Name,value" lines, as the .bak check below shows, so a key containing a
        ' comma must still read back as one key.
        s.sSet("a,b", "comma")
        Assert.Equal("comma", s.sGet("a,b", "default"))
        s.AddToRecentFileList("Doc", "one.txt")
        s.AddToRecentFileList("Doc", "two.txt")
        ' one.txt is added again; the list expected after loading holds it once, after two.txt.
        s.AddToRecentFileList("Doc", "one.txt")
        Dim file = Path.Combine(Dir, "settings.ini")
        Assert.True(s.SaveSettings(file))
        s.sSet("Name", "Bob")
        ' The second save keeps the previous file as settings.ini.bak, which still has Ann.
        Assert.True(s.SaveSettings(file))
        Assert.Contains("Name,Ann", IO.File.ReadAllText(file & ".bak"))
        Dim l As New clsSettings
        Assert.True(l.LoadSettings(file))
        Assert.Equal("Bob", l.sGet("Name", ""))
        Assert.Equal(12.5, l.sGet("Width", 0.0))
        Assert.True(l.sGet("Flag", False))
        Assert.Equal(New Date(2024, 2, 29, 10, 30, 0), l.sGet("When", Date.MinValue))
        ' Colours are compared by ToArgb because a named Color such as Color.Red and the same
        ' colour built from its ARGB value are not equal under =.
        Assert.Equal(Color.Red.ToArgb, l.sGet("Colour", Color.Blue).ToArgb)
        Assert.Equal(TimeSpan.FromMinutes(90), l.sGet("Span", TimeSpan.Zero))
        Assert.Equal("a b&c", l.sGetEncoded("Enc", ""))
        Assert.Equal("l1" & vbCrLf & "l2", l.sGetTextBlock("Block", ""))
        Assert.Equal("comma", l.sGet("a,b", ""))
        Assert.Equal({"two.txt", "one.txt"}, l.LoadRecentFileList("Doc").ToArray)
        ' The file changed by another program is read back in.
        IO.File.AppendAllText(file, "Late,arrival" & Environment.NewLine)
        ' A settings object that has loaded a file is expected to notice an outside append and
        ' read it in; WaitFor allows about five seconds for that.
        Assert.True(WaitFor(Function() l.sGet("Late", "") = "arrival"))
    End Sub

    <Fact>
    Public Sub SettingRulesAndSetsWithGaps()
        Dim s As New clsSettings
        s.sSet("Span", "abc")
        ' A stored value that does not parse as a TimeSpan gives the default back.
        Assert.Equal(TimeSpan.FromSeconds(3), s.sGet("Span", TimeSpan.FromSeconds(3)))
        s.sSet("a,b", "x")
        s.DeleteSettingByName("a,b")
        Assert.False(s.isSettingPresent("a,b"))
        ' Items p, q, r and t become items 1 to 4 of the set, the second one reachable as the
        ' setting "WORDS_2"; the set name matches without regard to case.
        For Each v In {"p", "q", "r", "t"}
            s.AddToSet("Words", v)
        Next
        ' Deleting item 2 (q) by name and then p by value leaves no first or second item, yet the
        ' reads expect r and t at positions 1 and 2 and a count of 2.
        s.DeleteSettingByName("WORDS_2")
        s.DeleteFromSetByValue("Words", "p")
        Assert.Equal(2, s.SetCount("WORDS"))
        Assert.Equal({"r", "t"}, {CStr(s.ReadFromSet("WORDS", 1)), CStr(s.ReadFromSet("WORDS", 2))})
        Assert.True(s.ValueInSet("Words", "t"))
        ' DeleteASet removes every item, so the count drops to 0.
        s.DeleteASet("WORDS")
        Assert.Equal(0, s.SetCount("WORDS"))
    End Sub

    <Fact>
    Public Sub SJSettingsStore()
        ' The SJSettings store is checked for the same rules after a save and load: comma keys,
        ' set items deleted by name and by value, and the recent-file list; of p, q and r only r
        ' is left, at position 1.
        Dim s As New LibLorbeto.SJSettings.clsSettings
        s.sSet("Name", "Ann")
        s.sSet("Count", 3)
        s.sSet("x,y", "z")
        For Each v In {"p", "q", "r"}
            s.AddToSet("Words", v)
        Next
        s.DeleteSettingByName("WORDS_2")
        s.DeleteFromSetByValue("Words", "p")
        s.AddToRecentFileList("Doc", "a.txt")
        Dim file = Path.Combine(Dir, "sj.ini")
        Assert.True(s.SaveSettings(file))
        Dim l As New LibLorbeto.SJSettings.clsSettings
        Assert.True(l.LoadSettings(file))
        Assert.Equal("Ann", l.sGet("Name", ""))
        Assert.Equal(3, l.sGet("Count", 0))
        Assert.Equal("z", l.sGet("x,y", ""))
        Assert.Equal(1, l.SetCount("WORDS"))
        Assert.Equal("r", CStr(l.ReadFromSet("WORDS", 1)))
        Assert.Equal({"a.txt"}, l.LoadRecentFileList("Doc").ToArray)
    End Sub

    <Fact>
    Public Sub TypedSettingAndPair()
        ' The second setting starts with an empty key and 0, so both the key and the value must
        ' come from the XML.
        Dim n As New clsSettingNew(Of Integer)("Size", -5)
        Dim back As New clsSettingNew(Of Integer)("", 0)
        Assert.True(back.CreateFromXML(n.DataAsXML))
        Assert.Equal("Size", back.Key)
        Assert.Equal(-5, back.Value)
        Dim d As New clsSettingNew(Of Date)("Day", New Date(2024, 1, 2))
        Dim dBack As New clsSettingNew(Of Date)("", Date.MinValue)
        dBack.CreateFromXML(d.DataAsXML)
        Assert.Equal(New Date(2024, 1, 2), dBack.Value)
        ' The colour has an alpha of 255 and is compared by ToArgb, so all four channels must
        ' survive.
        Dim paper As New clsSettingNew(Of Drawing.Color)("Paper", Drawing.Color.FromArgb(255, 250, 240, 230))
        Dim paperBack As New clsSettingNew(Of Drawing.Color)("", Drawing.Color.Empty)
        Assert.True(paperBack.CreateFromXML(paper.DataAsXML))
        Assert.Equal(paper.Value.ToArgb, paperBack.Value.ToArgb)
        Dim pair As New clsSetting
        ' The plain pair reads a Key and Value fragment that has no root element.
        Assert.True(pair.CreateFromXML("<Key>k</Key><Value>v</Value>"))
        Assert.Equal("v", CStr(pair.Value))
    End Sub

    <Fact>
    Public Sub WatchAFolder()
        Dim w As New clsFileWatcher(Dir, "*.txt", False)
        Dim seen As New Concurrent.ConcurrentQueue(Of String)
        ' The handlers may run on threads other than the test's, hence the ConcurrentQueue.
        AddHandler w.FileCreated, Sub(o, e) seen.Enqueue("created " & e.Name)
        AddHandler w.FileDeleted, Sub(o, e) seen.Enqueue("deleted " & e.Name)
        AddHandler w.FileRenamed, Sub(o, e) seen.Enqueue("renamed " & e.Name)
        IO.File.WriteAllText(Path.Combine(Dir, "a.txt"), "x")
        Assert.True(WaitFor(Function() seen.Contains("created a.txt")))
        IO.File.Move(Path.Combine(Dir, "a.txt"), Path.Combine(Dir, "b.txt"))
        Assert.True(WaitFor(Function() seen.Contains("renamed b.txt")))
        ' SuppressOutput is set on FileWatcher, not on w; the 300 ms sleep gives any event for
        ' muted.txt time to arrive while it is set, and the check at the end expects none.
        FileWatcher.SuppressOutput = True
        IO.File.WriteAllText(Path.Combine(Dir, "muted.txt"), "x")
        Threading.Thread.Sleep(300)
        FileWatcher.SuppressOutput = False
        ' While watching is disabled, off.txt is written and left for 300 ms; once watching is
        ' re-enabled the delete must still be reported, while off.txt must not.
        w.DisableWatching()
        IO.File.WriteAllText(Path.Combine(Dir, "off.txt"), "x")
        Threading.Thread.Sleep(300)
        w.EnableWatching()
        IO.File.Delete(Path.Combine(Dir, "b.txt"))
        Assert.True(WaitFor(Function() seen.Contains("deleted b.txt")))
        Assert.DoesNotContain("created muted.txt", seen)
        Assert.DoesNotContain("created off.txt", seen)
        ' CancelWatch stops the watcher at the end of the test.
        w.CancelWatch()
    End Sub
End Class
