Imports LibLorbeto.Compat
Imports LibLorbeto.SJTestSuite
Imports LibLorbeto.GenericSortComponent

''' <summary>
''' Checks text, XML-tag, collection, sorting and VB-style string helpers against fixed inputs whose
''' expected results are worked out by hand.
''' </summary>
Public Class CoreTests
    Private ReadOnly Text As New clsText
    Private ReadOnly XML As New LibLorbeto.XMLClasses.clsXml

    ''' <summary>
    ''' Builds a clsCollection of the given strings in order, for calls that take a word list.
    ''' </summary>
    Private Shared Function Words(ParamArray Items() As String) As clsCollection(Of String)
        Dim col As New clsCollection(Of String)
        For Each w In Items
            col.Add(w)
        Next
        Return col
    End Function

    <Fact>
    Public Sub TextHelpers()
        Assert.Equal("'a' ""b""", Text.ConvertFancyQuotes(ChrW(&H2018) & "a" & ChrW(&H2019) & " " & ChrW(&H201C) & "b" & ChrW(&H201D)))
        Assert.Equal(4, Text.Wordcount("One two three four"))
        ' With True the underscore survives while "-" and "!" go.
        Assert.Equal("ab_c", Text.RemoveNonAlphaNumericF("a-b_c!", True))
        Assert.Equal("ac", Text.StripBetweenTagsF("a<x>b</x>c", "<x>", "</x>"))
        ' Counting ignores case: "<WC>" and "<wc>" both count.
        Assert.Equal(2, Text.CountStringInString("a<WC>b<wc>", "<wc>"))
        Assert.Equal("Hello", Text.EatFromEnd("Hello!?!", "!?"))
        Dim found = Text.GetWordLocations("The cat's cat", Words("cat"), False)
        ' Locations are 1-based: "cat" starts at indexes 4 and 10 of "The cat's cat", reported as
        ' 5 and 11.
        Assert.Equal({5, 11}, found.Select(Function(m) m.Loc).ToArray)
        ' The collection is 1-based, so found(1) is the first match, and that match takes in the
        ' possessive "'s".
        Assert.Equal("cat's", found(1).strMatch)
        ' The array is sized from the same case-insensitive count it is filled with.
        Assert.Equal({3, 6, 0}, Text.FindEvery("This is me", "IS"))
        ' Matches do not overlap: in "aaaaa" the "aa" at 1 and 3 leave a lone "a", and the array
        ' again ends in a 0 element.
        Assert.Equal({1, 3, 0}, Text.FindEvery("aaaaa", "aa"))
        ' A "-" among the kept or eaten characters is one character, not a range.
        Assert.Equal("abc-d_e", Text.RemoveNonAlphaNumericF("a!b#c-d_e", "-_"))
        ' Only characters from the set are eaten, so the "!" stays.
        Assert.Equal("Hello!", Text.EatFromEnd("Hello!", " -*"))
        Assert.Equal("ab", Text.TrimNullAndAfter("ab" & vbNullChar & "junk"))
        ' With False case is ignored, so "Cat" at 17 counts as well as "cat" at 5.
        Assert.Equal({5, 17}, Text.GetWordLocations("The cat saw the Cat", Words("cat"), False).Select(Function(m) m.Loc).ToArray)
        ' With False "x" matches the "X" in the text.
        Assert.Equal("b", Text.KeepStringAfter("aXb", "x", False))
        ' Markers alternate: the first "**" opens and the second closes.
        Assert.Equal("a<b>b</b>c", Text.ReplaceAlternatingMarkers("a**b**c", "**", "<b>", "</b>"))
        ' A "]" in the keep list is taken literally.
        Assert.Equal("a]b", Text.RemoveNonAlphaNumericF("a]b!", "]"))
        ' The "." in the word is literal, so "axb" does not match "a.b".
        Assert.False(Text.ContainsWholeWord("see axb", "a.b"))
        ' An en dash separates words.
        Assert.Equal(2, Text.Wordcount("one" & ChrW(&H2013) & "two"))
        Dim blocks = "a]z[x-y]b[c-d"
        ' Only a complete "[...]" block is changed. The "]" before any "[" is ignored, and the
        ' unclosed "[c-d" keeps its "-"; the text is rewritten in place.
        Assert.True(Text.ReplaceWithinBlocks(blocks, "[", "]", "-", "+"))
        Assert.Equal("a]z[x+y]b[c-d", blocks)
    End Sub

    <Fact>
    Public Sub SelfTestPassesAndListsEveryComparison()
        ' RunTestSuite reports through the shared SBReport and Passed, read after the call. The
        ' report doubles as the failure message.
        modTestSuite.RunTestSuite()
        Dim report = modTestSuite.SBReport.ToString
        Assert.True(modTestSuite.Passed, report)
        Assert.Contains("Passed: Remove Selected Punctuation", report)
        Assert.Contains("Passed: Remove Illegal Filename Chars", report)
        ' Exactly 21 comparisons pass, each marked with "Passed: ".
        Assert.Equal(21, report.Split("Passed: ").Length - 1)
    End Sub

    <Fact>
    Public Sub ValuesBetweenTags()
        Dim day As New Date(2024, 2, 29, 13, 45, 0)
        ' Each value is wrapped in its own tags and the pieces are concatenated; each Extract call
        ' finds its value by tag name and converts it back.
        Dim data = XML.EncloseString("a & b", "s") & XML.EncloseInt(-5, "i") & XML.EncloseFloat(2.5, "f") &
            XML.EncloseDate(day, "d") & XML.EncloseBool(True, "b")
        Assert.Equal("a & b", XML.ExtractString(data, "s"))
        Assert.Equal(-5, XML.ExtractInt(data, "i"))
        Assert.Equal(2.5, XML.ExtractFloat(data, "f"))
        Assert.Equal(day, XML.ExtractDate(data, "d"))
        Assert.True(XML.ExtractBool(data, "b"))
        ' Tag matching ignores case, and the first match wins.
        Assert.Equal("1", XML.ExtractFromTags("<A>1</a><a>2</a>", "<a>", "</a>", False))
        ' With True the tags come back with the value.
        Assert.Equal("<a>1</a>", XML.ExtractFromTags("<a>1</a>", "<a>", "</a>", True))
        Dim col As New clsCollection(Of String)
        ' With True the repeated "1" and the empty value are left out.
        XML.ExtractAllBetween("<a>1</a><a>2</a><a>1</a><a></a>", "<a>", "</a>", col, True)
        Assert.Equal({"1", "2"}, col.ToArray)
        col.Clear()
        ' The empty value is skipped here too.
        XML.ExtractAllBetweenOld("<a></a><a>xy</a>", "<a>", "</a>", col, False)
        Assert.Equal({"xy"}, col.ToArray)
        Assert.Equal({"<a>1</a>"}, XML.ExtractXMLArray("<a>1</a>", ""))
        ' Each element keeps its closing "</a>", and the text after the last one adds an empty
        ' element.
        Assert.Equal({"<a>1</a>", "<a>2</a>", ""}, XML.ExtractXMLArray("<a>1</a><a>2</a>", "</a>"))
        ' A "?" ends the MIME64 text; everything before it is decoded.
        Assert.Equal("hello", System.Text.Encoding.UTF8.GetString(XML.DecodeMime64String(XML.EncodeMime64String("hello", True) & "?x")))
    End Sub

    <Fact>
    Public Sub KeyedCollection()
        Dim col As New clsCollection(Of String)
        col.Add("b", "KeyB")
        col.Add("d")
        col.Add("a", "KeyA", 1)
        col.Add("c", "KeyC", Nothing, "b")
        ' The order a, b, c, d follows from "a" inserted before position 1 and "c" placed after
        ' "b".
        Assert.Equal({"a", "b", "c", "d"}, col.ToArray)
        ' Keys ignore case.
        Assert.Equal("b", col.ByKey("keyb"))
        ' "d", added second and without a key, is found by the key "2".
        Assert.Equal("d", col.ByKey("2"))
        ' A key differing only in case counts as a duplicate.
        Assert.Throws(Of ArgumentException)(Sub() col.Add("x", "KEYA"))
        col.Remove("kEyA")
        ' Once "a" is removed by key, position 1 holds "b", so removing 1 leaves c and d.
        col.Remove(1)
        Assert.Equal({"c", "d"}, col.ToArray)
        Dim zb As New clsCollectionZB(Of String)
        zb.Add("z")
        ' The zero-based variant inserts before index 0, so "y" comes ahead of "z".
        zb.Add("y", "", 0)
        Assert.Equal("y", zb(0))
    End Sub

    <Fact>
    Public Sub ConversionsAndSorts()
        Dim cols As New clsCollections
        Dim col = Words("pear", "apple", "fig")
        ' Sorting rewrites the collection in place, first ascending, then descending.
        cols.SortSimpleCollection_DeletesKeys(col)
        Assert.Equal({"apple", "fig", "pear"}, col.ToArray)
        cols.SortSimpleCollectionReverse_DeletesKeys(col)
        Assert.Equal({"pear", "fig", "apple"}, col.ToArray)
        ' Elements of mixed types are accepted.
        Assert.Equal(2, cols.ArrayToCollection({1, "x"}).Count)
        Dim arr As New clsArray
        Dim s() As String = {"b", "a"}
        arr.SortStrings(s)
        Assert.Equal({"a", "b"}, s)
        ' With True case is ignored, so "B" is found.
        Assert.True(arr.ArrayContains(s, "B", True))
        Dim list As New List(Of Version) From {New Version(2, 0), New Version(1, 5)}
        ' The comparer sorts by the named property, here Version.Major.
        list.Sort(New clsComparer(Of Version)("Major", clsComparer(Of Version).SortOrder.Ascending))
        Assert.Equal(1, list(0).Major)
        Dim names As New List(Of Tuple(Of String)) From {Tuple.Create("b"), Tuple.Create(Of String)(Nothing), Tuple.Create("a")}
        names.Sort(New clsComparer(Of Tuple(Of String))("Item1", clsComparer(Of Tuple(Of String)).SortOrder.Ascending))
        ' An item whose property is Nothing sorts before any string.
        Assert.Equal({Nothing, "a", "b"}, names.Select(Function(n) n.Item1).ToArray)
        ' Compare gives 1 when the first string sorts after the second.
        Assert.Equal(1, New clsCompareStrings().Compare("b", "a"))
    End Sub

    <Fact>
    Public Sub VBStringFunctions()
        ' A trailing separator yields a trailing empty element unless the last flag is True.
        Assert.Equal({"l1", "l2", ""}, CompatStd.SplitSJ("l1" & vbCrLf & "l2" & vbCrLf, vbCrLf, False, False))
        Assert.Equal({"l1", "l2"}, CompatStd.SplitSJ("l1" & vbCrLf & "l2" & vbCrLf, vbCrLf, False, True))
        ' With False the separator matches regardless of case.
        Assert.Equal({"a", "b"}, CompatStd.Split("aXXb", "xx", False))
        Assert.Equal("a;b", CompatStd.Join({"a", "b"}, ";"))
        ' With True the empty element and its separator are dropped.
        Assert.Equal("a;b", CompatStd.Join({"a", "", "b"}, ";", True))
        Assert.Equal("a;;b", CompatStd.Join({"a", "", "b"}, ";", False))
        Assert.Equal("ab", CompatStd.Left("abc", 2))
        Assert.Equal("bc", CompatStd.Mid("abc", 2))
        ' Positions are 1-based, and case is ignored by default.
        Assert.Equal(2, CompatStd.Instr("aBc", "b"))
        Assert.Equal("aXc", CompatStd.Replace("abc", "B", "X"))
        ' Val reads the leading number and stops at the first character that cannot extend it;
        ' text with no leading number gives 0.
        Assert.Equal(-12.0, CompatStd.Val("-12abc"))
        Assert.Equal({0.0, 0.0, 0.0}, {CompatStd.Val("abc"), CompatStd.Val(""), CompatStd.Val("x41")})
        Dim nulText = "abc" & vbNullChar & "junk"
        ' Both the forward and the reverse search find the null character at position 4.
        Assert.Equal({4, 4}, {CompatStd.Instr(nulText, vbNullChar, CompareMethod.Binary), CompatStd.InstrRev(nulText, vbNullChar)})
        ' A length past the end is cut to the text.
        Assert.Equal("lo", CompatStd.Mid("hello", 4, 10))
        Assert.Equal({"a", "b"}, CompatStd.Split("a,,b,", ",", True, RemoveBlankEntries:=True))
        Assert.Equal({"a", "b"}, CompatStd.Split("aXbx", "x", False, True))
        ' A count limits the parts, the separator is the whole text, and the case rule holds.
        Assert.Equal({"a", "bXYc"}, CompatStd.Split("aXYbXYc", "XY", 2))
        ' With a count of 2 everything after the first split stays whole, and False lets "X"
        ' split.
        Assert.Equal({"a", "bxc"}, CompatStd.Split("aXbxc", "x", 2, False))
        ' With True only the lower-case "x" splits, so "aXb" holds together.
        Assert.Equal({"aXb", "cxd"}, CompatStd.Split("aXbxcxd", "x", 2, True))
        ' ProperCase also lowers the rest of each word.
        Assert.Equal("Hello World", CompatStd.StrConv("hello wORLD", CompatStd.VbStrConv.ProperCase))
    End Sub
End Class
