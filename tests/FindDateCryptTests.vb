Imports LibLorbeto.SJFind

''' <summary>
''' Checks forward, backward, regex and whole-word search, the date helpers, scramble round trips
''' and the delay event.
''' </summary>
Public Class FindDateCryptTests
    ''' <summary>
    ''' Returns a clsFind loaded with Text and set up to look for Search in the given direction.
    ''' </summary>
    Private Shared Function Finder(Text As String, Search As String, Optional Direction As SearchDirection = SearchDirection.Forwards) As clsFind
        Dim f As New clsFind
        f.SetText(Text)
        f.SetupSearch(New FindOptions With {.EnteredSearchString = Search, .Direction = Direction}, True)
        Return f
    End Function

    <Fact>
    Public Sub FindInText()
        Dim f = Finder("cat sat cat", "cat")
        ' True starts from the beginning, False goes on from the last match, and -1 means no more;
        ' offsets are 0-based.
        Assert.Equal(0, f.Find(True))
        Assert.Equal(8, f.Find(False))
        Assert.Equal(-1, f.Find(False))
        Assert.Equal({0, 8}, f.FindAll().Select(Function(m) m.Loc).ToArray)
        ' Searching backwards from the end, "CAT" matches, since case is ignored unless Sensitive
        ' is set.
        Assert.Equal(8, Finder("cat sat CAT", "cat", SearchDirection.Backwards).Find(True))
        ' FindAll backwards lists matches from last to first.
        Assert.Equal({12, 8, 4, 0}, Finder("cat cat cat cat", "cat", SearchDirection.Backwards).FindAll().Select(Function(m) m.Loc).ToArray)
        ' The "@Regex " prefix turns the rest into a regular expression.
        f = Finder("a cat, category", "@Regex c\w+")
        Assert.Equal({"cat", "category"}, f.FindAll().Select(Function(m) m.strMatch).ToArray)
        ' "$" matches empty at the end of "a b", offset 3.
        Assert.Equal({3}, Finder("a b", "@Regex $").FindAll().Select(Function(m) m.Loc).ToArray)
        Dim whole As New clsFind
        whole.SetText("category cat")
        whole.SetupSearch(New FindOptions With {.EnteredSearchString = "Cat", .WholeWord = True, .Sensitive = True, .Direction = SearchDirection.Forwards}, True)
        ' The case-sensitive "Cat" matches neither word, and "category" is no whole word.
        Assert.Equal(-1, whole.Find(True))
        whole.CurrentFind.Sensitive = False
        ' Later Find calls read CurrentFind, so clearing Sensitive takes effect without a new
        ' setup, and "cat" at 9 is found.
        Assert.Equal(9, whole.Find(True))
        whole.SetStartFrom(10)
        ' Starting at 10, past the only whole-word match, finds nothing.
        Assert.Equal(-1, whole.Find(False))
    End Sub

    <Fact>
    Public Sub DatesAndLocale()
        Dim ds As New clsDateSubs
        Dim day As New Date(2024, 2, 29)
        ' Formats follow the current culture, so the expected text is built the same way.
        Assert.Equal(day.ToString(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern), ds.ShortFormatDate(day))
        Assert.Equal("no date", ds.FormatDayMonth("no date"))
        Assert.Equal(day, ds.DateValue(day.ToString("d")))
        ' 2024 is a leap year, so a day either side of 29 February gives 1 March and 28 February.
        Assert.Equal(New Date(2024, 3, 1), ds.DatePlus(day, 1))
        Assert.Equal(New Date(2024, 2, 28), ds.DateMinus(day, 1))
        ' The $YEAR$, $DD$ and $TODAY$ tokens are replaced, and the other text stays.
        Assert.Equal("x" & Now.ToString("yyyy") & "-" & Now.ToString("dd") & "-" & ds.ShortFormatDate(Now), ds.ConvertMyDateVar("x$YEAR$-$DD$-$TODAY$"))
        Assert.Equal("January", ds(1))
        Assert.Equal(Globalization.CultureInfo.CurrentUICulture.DateTimeFormat.DateSeparator, ds.DateSeparator)
    End Sub

    <Fact>
    Public Sub ScrambleAndUnscramble()
        Dim enc As New clsEncrypt, dec As New clsDecrypt
        For Each s In {"user@host", "a&b <c> ""q"""}
            ' Each pair of calls must round-trip text with "&", "<", ">" and quotes.
            Assert.Equal(s, dec.DecryptWithUnwrap(enc.EncryptThenWrap(s)))
            Assert.Equal(s, dec.DecryptWithUnwrapW(enc.EncryptThenWrapW(s)))
            Assert.Equal(s, dec.DecryptVB6(enc.EncryptVB6(s)))
            Assert.Equal(s, dec.DecryptW(enc.EncryptW(s)))
            ' XOR with the same key twice restores the text.
            Assert.Equal(s, enc.CryptStringWithXOR(enc.CryptStringWithXOR(s, "key"), "key"))
        Next
        Assert.NotEqual("user@host", enc.EncryptThenWrap("user@host"))
    End Sub

    <Fact>
    Public Sub DelayRaisesDoEventNow()
        Dim d As New clsDelay, raised As Integer
        AddHandler d.DoEventNow, Sub() raised += 1
        Dim sw = Diagnostics.Stopwatch.StartNew
        d.Delay(0.3)
        Assert.True(sw.ElapsedMilliseconds >= 250)
        ' The 0.3-second delay raised the event three times.
        Assert.Equal(3, raised)
        d.DoEvents()
        d.RegularDoEvents()
        d.RegularDoEvents()
        ' The three calls after the delay add two raises between them.
        Assert.Equal(5, raised)
    End Sub
End Class
