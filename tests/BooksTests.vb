Imports System.IO.Compression
Imports System.Xml.Linq
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Validation
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports LibLorbeto.DocX
Imports LibLorbeto.Epub

''' <summary>
''' Builds an EPUB and a joined HTML page from a two-chapter book, writes and reads a DOCX, and
''' checks the Amazon search address; all files go under Dir, from TempFolderTest.
''' </summary>
Public Class BooksTests
    Inherits TempFolderTest

    ''' <summary>
    ''' Lays out a source folder with an image under img and a cover beside it. It then adds two
    ''' chapters whose markup carries the awkward cases: a bare "&amp;", an image name with a space
    ''' and a query, and an escaped "&amp;amp;" inside a paragraph of class chapter.
    ''' </summary>
    Private Function MakeBook() As clsCreateEpub
        Directory.CreateDirectory(Path.Combine(Dir, "src", "img"))
        File.WriteAllBytes(Path.Combine(Dir, "src", "img", "my pic.png"), {137, 80, 78, 71})
        File.WriteAllBytes(Path.Combine(Dir, "Cover.JPG"), {255, 216, 255})
        Dim book As New clsCreateEpub
        book.AddPart("dawn", "Part One", "Dawn", "<p>First & light.</p><p><img src=""img/my pic.png?v=3"" alt=""pic""/></p>", False, "", False)
        book.AddPart("dusk", "Part One", "Dusk", "<p class='chapter'>Evening &amp; Night</p><p>Night falls.</p>", False, "", False)
        Return book
    End Function

    <Fact>
    Public Sub MakeAnEpub()
        Dim epub = Path.Combine(Dir, "out", "book.epub")
        Assert.True(MakeBook().Create(Path.Combine(Dir, "src"), epub, "p { margin: 0; }", "A Book & More", "en", "978-0-00", "Doe, Jane", "Jane Doe", Path.Combine(Dir, "Cover.JPG"), "A blurb & more", "Press", "2024-02-29", "one;two"))
        Using zip = ZipFile.OpenRead(epub)
            ' EPUB readers require the mimetype entry to come first and to be stored uncompressed,
            ' so its length equals its compressed length.
            Dim first = zip.Entries(0)
            Assert.Equal("mimetype", first.FullName)
            Assert.Equal(first.Length, first.CompressedLength)
            Assert.Equal("application/epub+zip", New StreamReader(first.Open()).ReadToEnd)
            Dim read = Function(name As String) XDocument.Load(zip.GetEntry(name).Open())
            Dim container = read("META-INF/container.xml")
            ' The package file is found the way a reader finds it, through the rootfile in
            ' META-INF/container.xml, rather than by a fixed name.
            Dim opfName = container.Descendants().First(Function(e) e.Name.LocalName = "rootfile").Attribute("full-path").Value
            Dim opf = read(opfName)
            ' Manifest hrefs are keyed by id; they are relative to OEBPS, so each is looked up
            ' below as "OEBPS/" & href.
            Dim items = opf.Descendants().Where(Function(e) e.Name.LocalName = "item").ToDictionary(Function(e) e.Attribute("id").Value, Function(e) e.Attribute("href").Value)
            ' Every manifest entry is in the zip, and the spine names manifest ids only.
            For Each href In items.Values
                Assert.NotNull(zip.GetEntry("OEBPS/" & href))
            Next
            Dim spine = opf.Descendants().Where(Function(e) e.Name.LocalName = "itemref").Select(Function(e) items(e.Attribute("idref").Value)).ToArray
            ' The generated cover page comes first in the reading order, ahead of the chapters in
            ' the order they were added.
            Assert.Equal({"cover.xhtml", "dawn.xhtml", "dusk.xhtml"}, spine)
            ' The "?v=3" query is dropped from the image's name, and "Cover.JPG" is stored as
            ' "cover.jpg".
            Assert.Contains("my pic.png", items.Values)
            Assert.Contains("cover.jpg", items.Values)
            ' XElement.Value is already unescaped, so the replaces accept a singly escaped
            ' description ("A blurb & more" becomes "A blurb &amp; more") and a doubly escaped one
            ' ("&amp;" becomes "&amp;amp;", then back to "&amp;").
            Assert.Equal("A blurb &amp; more", opf.Descendants().First(Function(e) e.Name.LocalName = "description").Value.Replace("&", "&amp;").Replace("&amp;amp;", "&amp;"))
            Dim ncx = read("OEBPS/toc.ncx")
            ' The second chapter's label comes from its paragraph of class chapter, unescaped, not
            ' from its title "Dusk".
            Assert.Equal({"Cover", "Dawn", "Evening & Night"}, ncx.Descendants().Where(Function(e) e.Name.LocalName = "text" AndAlso e.Parent.Name.LocalName = "navLabel").Select(Function(e) e.Value).ToArray)
            Dim chapter = read("OEBPS/dawn.xhtml")
            Assert.Equal("my pic.png", chapter.Descendants().First(Function(e) e.Name.LocalName = "img").Attribute("src").Value)
            ' The raw chapter text is read so that the bare "&" of the first chapter shows up
            ' escaped.
            Assert.Contains("First &amp; light.", New StreamReader(zip.GetEntry("OEBPS/dawn.xhtml").Open()).ReadToEnd)
            Assert.NotNull(zip.GetEntry("OEBPS/css/style.css"))
        End Using
    End Sub

    <Fact>
    Public Sub JoinChaptersIntoOneHtmlPage()
        ' The title reads "<title> by <author>", and the chapters are joined in the order they
        ' were added.
        Dim html = MakeBook().CreateHTML("", "p {}", "<html><head>", "A Book", "Jane Doe")
        Assert.Contains("<title>A Book by Jane Doe</title>", html)
        Assert.True(html.IndexOf("First &amp; light.") < html.IndexOf("Night falls."))
        ' A book with no chapters gives an empty string.
        Assert.Equal("", New clsCreateEpub().CreateHTML("", "", "", "", ""))
    End Sub

    <Fact>
    Public Sub WriteAndReadADocx()
        Dim docx = Path.Combine(Dir, "out.docx")
        ' The markup covers centring, bold, italic, underline, strike, a page break, an [h1] span
        ' and a named style, and it ends with a bold tag left open.
        Dim markup = "[c][b]Title[/b][/c]" & vbCrLf & "Plain [i]it[/i] [u]b[/u] [s]x[/s]" & vbCrLf & "[pb]The [h1]lamp[/h1] was lit." & vbCrLf & "[style=chh]Heading" & vbCrLf & "Last [b]words"
        Assert.True(New clsWriteDocX().WriteMarkup(markup, docx, "Liberation Serif", 11))
        Using doc = WordprocessingDocument.Open(docx, False)
            Assert.Empty(New OpenXmlValidator().Validate(doc))
            Assert.Contains("Liberation Serif", doc.MainDocumentPart.Document.InnerXml)
            ' Word sizes run in half-points, so the 11-point font appears as 22.
            Assert.Contains("w:val=""22""", doc.MainDocumentPart.Document.InnerXml)
            ' The text after a page break starts the new page.
            Dim paras = doc.MainDocumentPart.Document.Body.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph).ToList
            Assert.True(paras.FindIndex(Function(p) p.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Break).Any) < paras.FindIndex(Function(p) p.InnerText.Contains("The lamp was lit.")))
        End Using
        Dim back = New clsReadDocX().ReadFileToMarkup(docx)
        Assert.Contains("[c][b]Title[/b][/c]", back)
        Assert.Contains("Plain [i]it[/i] [u]b[/u] [s]x[/s]", back)
        Assert.Contains("Heading", back)
        ' The bold left open at the end comes back closed.
        Assert.Contains("Last [b]words[/b]", back)
        ' Runs inside a hyperlink are read, and a run's formatting covers each of its texts.
        Dim linked = Path.Combine(Dir, "link.docx")
        Using doc = WordprocessingDocument.Create(linked, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            doc.AddMainDocumentPart().Document = New W.Document(New W.Body(New W.Paragraph(New W.Hyperlink(New W.Run(New W.Text("site"))),
                New W.Run(New W.RunProperties(New W.Bold), New W.Text("a"), New W.Break, New W.Text("b")))))
        End Using
        ' The hyperlink's run gives plain "site". The bold run, whose two texts are split by a
        ' break, gives each text its own [b] pair with nothing between them.
        Assert.Contains("site[b]a[/b][b]b[/b]", New clsReadDocX().ReadFileToMarkup(linked))
    End Sub

    <Fact>
    Public Sub HtmlToYBook1Text()
        Dim yb As New clsyBook
        Dim text = "<html><head><title>x</title></head><body><b>Bold</b> and <i>it</i><BR>next</body></html>"
        ' The text is rewritten in place, so the assertions read the same variable, expecting the
        ' bold and italic tags as the characters 128 to 131 in open-close order.
        yb.HtmlToYBOOK1Text(text)
        Assert.StartsWith(ChrW(128) & "Bold" & ChrW(129) & " and " & ChrW(130) & "it" & ChrW(131) & " ", text)
        Assert.EndsWith(" next", text)
        Assert.DoesNotContain("<", text)
        ' Text without HTML passes through ConvertToyBook1Formatting unchanged.
        Assert.Equal("plain", yb.ConvertToyBook1Formatting("plain"))
    End Sub

    <Fact>
    Public Sub SeekOnAmazonOpensTheSearchAddress()
        ' Test binaries sit in bin/<config>/<framework>, so the parent folder's name is the build
        ' configuration. It is used to find the browser program built the same way, four levels up
        ' under stubs.
        Dim testBin = AppContext.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
        Dim config = Path.GetFileName(Path.GetDirectoryName(testBin))
        Dim browser = Path.GetFullPath(Path.Combine(testBin, "..", "..", "..", "..", "stubs", "Browser", "bin", config, "net10.0"))
        Dim log = Path.Combine(Dir, "browser.log")
        ' Putting that folder first on PATH makes the desktop launcher's name resolve to the
        ' browser program, which writes each address to the log set next; both variables pass to
        ' child processes.
        Environment.SetEnvironmentVariable("PATH", browser & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Environment.SetEnvironmentVariable("BROWSER_STAND_IN_LOG", log)
        Call New clsAmazon().SeekOnAmazon("The Time Machine, by H. G. Wells [1895]", True, "tag-20")
        ' The browser runs as its own process, so the test waits up to 100 × 50 ms = 5 seconds for
        ' the log to appear.
        For i = 1 To 100
            If File.Exists(log) Then Exit For
            Threading.Thread.Sleep(50)
        Next
        ' From "The Time Machine, by H. G. Wells [1895]" the expected keywords keep only "Time
        ' Machine Wells", with spaces as %20 and one at each end, followed by the associate tag
        ' and the books index.
        Assert.Equal("https://www.amazon.com/gp/search?ie=UTF8&keywords=%20Time%20Machine%20Wells%20&tag=tag-20&index=books&linkCode=ur2&camp=1789&creative=9325", File.ReadAllText(log).Trim)
    End Sub
End Class
