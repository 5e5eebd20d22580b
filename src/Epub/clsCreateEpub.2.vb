Imports LibLorbeto.Globals.modGlobals
Imports LibLorbeto.Compat
Imports LibLorbeto.Compat.modCompatGlobals
Imports System.IO.Compression
Imports System.Text
Imports System.Text.Encoding
Namespace LibLorbeto.Epub
''' <summary>
''' Chapters go into colParts through AddPart, and the image paths found in their HTML go into
''' colImagelist. Both collections are then read by CreateHTML, which builds a single HTML page, and
''' by Create, which builds an EPUB zip. Clear empties both, so one instance can be reused for
''' another book.
''' </summary>
Public Class clsCreateEpub

    ''' <summary>
    ''' Chapters are keyed by their cleaned ID. Index order here is the order of chapters in the
    ''' HTML output, the zip entries, the manifest and the navpoints.
    ''' </summary>
    Private colParts As New clsCollection(Of clsEpubChapter)
    ''' <summary>
    ''' Relative image paths, each stored with itself as the key, so each image gets one manifest
    ''' line and one zip entry however many chapters use it.
    ''' </summary>
    Private colImagelist As New clsCollection(Of String)

    Public ReadOnly Property Parts() As clsCollection(Of clsEpubChapter)
        Get
            Parts = colParts
        End Get
    End Property

    ''' <summary>
    ''' Both collections must be emptied; otherwise images left from an earlier book would still be
    ''' listed and packed by the next Create.
    ''' </summary>
    Public Sub Clear()
        colParts.Clear()
        colImagelist.Clear()
    End Sub

    ''' <summary>
    ''' Rewrites chapter HTML into XHTML-style markup, records the images it references, takes a
    ''' title from the markup if one is there, and stores the chapter. Returns False when the
    ''' cleaned ID is already present. Exceptions are passed back to the caller.
    ''' </summary>
    Public Function AddPart(ByVal ID As String, ByVal SectionTitle As String, ByVal ChapterTitle As String, ByVal ContentBodyAsHTML As String, ByVal SuppressTitle As Boolean) As Boolean
        Dim tmpChapterTitle As String
        Dim cChap As clsEpubChapter

        Try

            ' Empty 'Para' paragraphs are removed before the doubled line breaks are collapsed.
            ContentBodyAsHTML = ContentBodyAsHTML.Replace("<p class='Para'></p>", "")
            ContentBodyAsHTML = cText.RemoveDblCRLF(ContentBodyAsHTML)
            ContentBodyAsHTML = cText.RemoveDblLF(ContentBodyAsHTML)

            ' An ampersand followed by a tab or a space is escaped. An entity such as "&nbsp;" has
            ' no whitespace after the ampersand, so it is left alone. Example: "Tom & Jerry"
            ' becomes "Tom &amp; Jerry".
            ContentBodyAsHTML = CompatStd.Replace(ContentBodyAsHTML, "&" & vbTab, "&amp;" & vbTab)
            ContentBodyAsHTML = CompatStd.Replace(ContentBodyAsHTML, "& ", "&amp; ")
            ' Paragraphs that wrap a center block become centered paragraphs. The forms with a
            ' CRLF between the tags are handled first, then the adjacent forms. These must run
            ' before the generic center replacement below, which would otherwise turn them into
            ' spans inside paragraphs.
            ContentBodyAsHTML = CompatStd.Replace(ContentBodyAsHTML, "<p>" & vbCrLf & "<center>", "<p class='centered'>" & vbCrLf, 1, -1, CompatStd.CompareMethod.Text)
            ContentBodyAsHTML = CompatStd.Replace(ContentBodyAsHTML, "</center>" & vbCrLf & "</p>", "</p>", 1, -1, CompatStd.CompareMethod.Text)
            ContentBodyAsHTML = CompatStd.Replace(ContentBodyAsHTML, "<p><center>", "<p class='centered'>", 1, -1, CompatStd.CompareMethod.Text)
            ContentBodyAsHTML = CompatStd.Replace(ContentBodyAsHTML, "</center></p>", "</p>", 1, -1, CompatStd.CompareMethod.Text)

            ' Any center or u tags still left become spans with CSS classes, and br is written in
            ' self-closed form.
            ContentBodyAsHTML = CompatStd.Replace(ContentBodyAsHTML, "<center>", "<span class='centered'>", 1, -1, CompatStd.CompareMethod.Text)
            ContentBodyAsHTML = CompatStd.Replace(ContentBodyAsHTML, "</center>", "</span>", 1, -1, CompatStd.CompareMethod.Text)
            ContentBodyAsHTML = CompatStd.Replace(ContentBodyAsHTML, "<u>", "<span class='underline'>", 1, -1, CompatStd.CompareMethod.Text)
            ContentBodyAsHTML = CompatStd.Replace(ContentBodyAsHTML, "</u>", "</span>", 1, -1, CompatStd.CompareMethod.Text)
            ContentBodyAsHTML = CompatStd.Replace(ContentBodyAsHTML, "<br>", "<br />", 1, -1, CompatStd.CompareMethod.Text)
            ' The uppercase image tag start is rewritten so that ExtractImages, which searches for
            ' "<img", finds these tags too.
            ContentBodyAsHTML = CompatStd.Replace(ContentBodyAsHTML, "<IMG SRC=", "<img src=", 1, -1, CompatStd.CompareMethod.Text)
            ' Runs after all rewriting, because ExtractImages only looks inside "<img ... />"
            ' fragments.
            ExtractImages(ContentBodyAsHTML)

            ' A non-empty title found in the chapter markup replaces the ChapterTitle argument. An
            ' empty result keeps the argument.
            tmpChapterTitle = ExtractChapterTitle(ContentBodyAsHTML)
            If tmpChapterTitle.Length > 0 Then
                ' ... We just preferred what we found in the text over what VBA handed us here
                ChapterTitle = tmpChapterTitle
            End If

            cChap = New clsEpubChapter
            With cChap
                .RawTitle = ChapterTitle
                .SectionTitle = SectionTitle
                ' The ID is passed through cFile.CleanStringF and reused as the XHTML file name.
                ' Two raw IDs that clean to the same text therefore count as duplicates.
                .ID = cFile.CleanStringF(ID)
                .Content = ContentBodyAsHTML
                .SuppressTitle = SuppressTitle
                .Filename = .ID & ".xhtml"

                ' AddUnique with the cleaned ID decides the return value. Images found by
                ' ExtractImages above stay in colImagelist even when the chapter is rejected.
                If colParts.AddUnique(cChap, .ID) = True Then
                    AddPart = True
                Else
                    AddPart = False
                End If
            End With

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Builds the page with the String overload and writes it to OutputFileWithPath. An exception
    ''' while building or writing returns False instead of being thrown.
    ''' </summary>
    Public Function CreateHTML(ByVal HTMLEncoding As String, ByVal OutputFileWithPath As String, ByVal CSS As String, ByVal HtmlHEAD As String, ByVal Booktitle As String, ByVal AuthorName As String) As Boolean
        Dim myOutput As String

        Try

            myOutput = CreateHTML(HTMLEncoding, CSS, HtmlHEAD, Booktitle, AuthorName)
            cFile.WriteAsciiForced(OutputFileWithPath, myOutput)
            CreateHTML = True

        Catch ex As Exception
            CreateHTML = False
        End Try

    End Function

    ''' <summary>
    ''' Builds one HTML document from HtmlHEAD, a title, the inline CSS and the body of every
    ''' chapter in order. Any exception, including the one for an empty chapter list, makes it
    ''' return an empty string.
    ''' </summary>
    Public Function CreateHTML(ByVal HTMLEncoding As String, ByVal CSS As String, ByVal HtmlHEAD As String, ByVal Booktitle As String, ByVal AuthorName As String) As String
        Dim HTMLStart As String
        Dim HTMLEnd As String
        Dim myOutput As StringBuilder
        Dim TitleTag As String

        Try

            If colParts.Count = 0 Then Throw New Exception("You need to add chapters before using CreateHTML")

            HTMLStart = ""
            HTMLEnd = ""
            myOutput = New StringBuilder
            ' Marker in the title element, replaced below by the book title and the author name,
            ' each passed through TextToHtmlConst and joined with " by ".
            TitleTag = "@@#$TITLE$#@@"

            HTMLStart = HtmlHEAD & vbCrLf
            If HTMLEncoding <> "" Then
                ' Only the literal "utf-8" in the supplied head is swapped. An empty HTMLEncoding
                ' keeps the head unchanged.
                HTMLStart = CompatStd.Replace(HTMLStart, "utf-8", HTMLEncoding)
            End If

            HTMLStart = HTMLStart & "<title>" & TitleTag & "</title>" & vbCrLf
            HTMLStart = HTMLStart & "<style type=text/css>" & vbCrLf
            HTMLStart = HTMLStart & CSS & vbCrLf
            HTMLStart = HTMLStart & "</style>" & vbCrLf
            HTMLStart = HTMLStart & "</head>" & vbCrLf
            HTMLStart = HTMLStart & "<body>" & vbCrLf

            HTMLEnd = "</body>" & vbCrLf
            HTMLEnd = HTMLEnd & "</html>" & vbCrLf

            myOutput.Append(CompatStd.Replace(HTMLStart, TitleTag, cHTML.TextToHtmlConst(Booktitle) & " by " & cHTML.TextToHtmlConst(AuthorName)))

            ' Each chapter is rendered through its full XHTML template, and only the content of
            ' its body element is appended, so the per-chapter heads are not repeated.
            For Each cChap As clsEpubChapter In colParts

                myOutput.AppendLine(cXML.Extract(cChap.ParsedContent, "body"))

            Next

            myOutput.Append(HTMLEnd)
            CreateHTML = myOutput.ToString

        Catch ex As Exception
            CreateHTML = ""
        End Try

    End Function

    ''' <summary>
    ''' Builds the EPUB. The output file is seeded with the EpubBase resource bytes and opened as a
    ''' zip for update. Then container.xml, the cover page, chapter XHTML files, toc.ncx,
    ''' content.opf, the cover image, chapter images and the stylesheet are added as entries. It
    ''' needs at least one chapter and an existing cover file. Failures are logged and rethrown.
    ''' </summary>
    Public Function Create(ByVal SourceFolder As String, ByVal OutputFileWithPath As String, ByVal CSS As String, ByVal Booktitle As String, ByVal LanguageCode As String, ByVal ISBN_or_ID As String, ByVal AuthorSurnameFirst As String, ByVal Author As String, ByVal CoverFile As String) As Boolean
        ' ... Please note that we will not accept any "subfolder" architecture. We will just pick up the files in Images sub folder
        '     However, we will keep the subfolder name for the images folder, 
        '     and we will still connect to the original location when taking images out with VB

        ' ... General path and progress
        Dim SourcePathWithSlash As String
        Dim TOCHeader As StringBuilder
        Dim ChaptersLinesForTOC As StringBuilder
        Dim ChpNavpointsLine As String
        Dim ChpTOCLine As String
        Dim ChpNavpoints As StringBuilder
        Dim ChpTOC As StringBuilder

        ' ... Current Epub
        Dim EpubFile As ZipArchive

        ' ... Current File
        Dim FileContent As String
        Dim FileContentAsXHTML As String

        ' ... Control Amounts
        Dim ChapterSortOrder As Integer
        Dim ChapterTOCSortOrder As Integer
        Dim ChpCurrent As clsEpubChapter

        Try

            ' Any earlier output is removed before the base archive is written again.
            cFile.EraseFile(OutputFileWithPath)

            If Me.colParts.Count = 0 Then Throw New Exception("You need to add chapters to the Epub before using Create")
            If cFile.FileExists(CoverFile) = False Then Throw New Exception("Cover file not found while trying to generate epub: " & CoverFile)
            ' An empty ID becomes "-", so the identifier placeholders in the NCX and the OPF are
            ' never left blank.
            If ISBN_or_ID.Length = 0 Then ISBN_or_ID = "-"


            '... Folder resources
            SourcePathWithSlash = cFile.PathOnly(OutputFileWithPath)

            '... Constants and Templates ------------------------------------------------------------------------------
            ChpTOC = New StringBuilder
            ChpNavpoints = New StringBuilder
            ChpNavpointsLine = My.Resources.epub_navpoints_line
            ChpTOCLine = My.Resources.epub_TOC_line

            '... Main outputs
            TOCHeader = New StringBuilder
            ChaptersLinesForTOC = New StringBuilder

            '... Create Epub machine.
            Try

                cFile.MkMissingDir(SourcePathWithSlash)

                ' FileMode.Create truncates any existing file. The base resource bytes become the
                ' archive that ZipFile.Open extends.
                Dim sw As IO.FileStream = IO.File.Open(OutputFileWithPath, IO.FileMode.Create)
                sw.Write(My.Resources.EpubBase, 0, My.Resources.EpubBase.Length)
                sw.Dispose()
            Catch ex As Exception
                Throw New Exception("Could not create the output file " & OutputFileWithPath)
            End Try

            '... Open the Epub zip and write base Epub mimetype file
            EpubFile = ZipFile.Open(OutputFileWithPath, ZipArchiveMode.Update, ASCII)

            ' Written as ASCII. The ASCII branch writes Content.Length bytes, which matches the
            ' encoded length because each character becomes exactly one byte.
            AddStringToZip(EpubFile, "META-INF/container.xml", My.Resources.epub_container_file, True)

            '... Create the chapters
            FileContent = ""
            FileContentAsXHTML = ""

            ChapterSortOrder = 0
            ChapterTOCSortOrder = 0

            '>>>> Cover
            Dim LineWithImage As String
            ' The cover page is added now. The cover's manifest line always says cover.jpg and
            ' jpeg, and the file at CoverFile is stored under that name further down, whatever its
            ' own extension.
            AddStringToZip(EpubFile, "OEBPS/cover.xhtml", My.Resources.epub_cover_page, True)
            LineWithImage = My.Resources.epub_image_line
            LineWithImage = LineWithImage.Replace("@picname@", "CoverPic")
            LineWithImage = LineWithImage.Replace("@picfile@", "cover.jpg")
            LineWithImage = LineWithImage.Replace("@format@", "jpeg")
            ChaptersLinesForTOC.AppendLine(LineWithImage)

            '>>>> Images
            For Each ImgFile As String In colImagelist
                LineWithImage = My.Resources.epub_image_line
                LineWithImage = LineWithImage.Replace("@picname@", cFile.FileWithoutExt(ImgFile))
                LineWithImage = LineWithImage.Replace("@picfile@", ImgFile)
                LineWithImage = LineWithImage.Replace("@format@", TranslateImageExt(cFile.ExtOnly(ImgFile)))
                ChaptersLinesForTOC.AppendLine(LineWithImage)
            Next

            '>>>> Chapters
            ChapterSortOrder = ChapterSortOrder + 1
            ' Every "@" in the TOC line template is replaced, not just one.
            FileContentAsXHTML = ChpTOCLine.Replace("@", "Cover")
            TOCHeader.AppendLine(FileContentAsXHTML)
            FileContent = ChpNavpointsLine
            FileContent = FileContent.Replace("@SortOrder@", ChapterSortOrder)
            FileContent = FileContent.Replace("@ChapterTitle@", "Cover")
            FileContent = FileContent.Replace("@ChapterNum@", "Cover")
            FileContent = FileContent.Replace("@ChapterFile@", "cover.xhtml")
            ChpNavpoints.AppendLine(FileContent)

            ' Walks the collection by index from FirstIndex to LastIndex, so the zip entries,
            ' manifest items, TOC lines and navpoints all follow insertion order.
            For ChapterIndex As Integer = colParts.FirstIndex To colParts.LastIndex
                ChpCurrent = colParts.Item(ChapterIndex)

                '   ... Add file part data (if requested)
                AddStringToZip(EpubFile, "OEBPS/" & ChpCurrent.Filename, ChpCurrent.ParsedContent, False)

                '        ... Add Table of contents
                ChpTOC.AppendLine(ChpCurrent.ChapterLineForTOC)

                ' Both counters advance together, so ChapterSortOrder stays exactly one ahead of
                ' ChapterTOCSortOrder because of the cover.
                ChapterSortOrder = ChapterSortOrder + 1
                ChapterTOCSortOrder = ChapterTOCSortOrder + 1
                FileContentAsXHTML = ChpTOCLine.Replace("@", ChapterTOCSortOrder)
                TOCHeader.AppendLine(FileContentAsXHTML)

                FileContent = ChpNavpointsLine
                FileContent = FileContent.Replace("@SortOrder@", ChapterSortOrder)
                FileContent = FileContent.Replace("@ChapterTitle@", ChpCurrent.TitleForTOC)
                FileContent = FileContent.Replace("@ChapterNum@", ChapterTOCSortOrder)
                FileContent = FileContent.Replace("@ChapterFile@", ChpCurrent.Filename)
                ChpNavpoints.AppendLine(FileContent)
            Next

            ' The cover's manifest item comes after all chapter items.
            ChpTOC.AppendLine("<item id=""IDCover"" href=""cover.xhtml"" media-type=""application/xhtml+xml""/>")

            '    ... Generate TOC file
            Dim tmpTOCFile As String
            tmpTOCFile = My.Resources.epub_ncx_file
            tmpTOCFile = tmpTOCFile.Replace("@IsbnOrID@", ISBN_or_ID)
            tmpTOCFile = tmpTOCFile.Replace("@title@", Web.HttpUtility.HtmlEncode(Booktitle))
            tmpTOCFile = tmpTOCFile.Replace("@authorrev@", Web.HttpUtility.HtmlEncode(AuthorSurnameFirst))
            ' Depth 1 because every navpoint sits at the same level.
            tmpTOCFile = tmpTOCFile.Replace("@depth@", 1)
            tmpTOCFile = tmpTOCFile.Replace("@navpoints@", ChpNavpoints.ToString)
            AddStringToZip(EpubFile, "OEBPS/toc.ncx", tmpTOCFile.ToString, False)

            '... Base package file
            Dim PackageFile As String
            PackageFile = My.Resources.epub_opf_template
            PackageFile = PackageFile.Replace("@title@", Web.HttpUtility.HtmlEncode(Booktitle))
            PackageFile = PackageFile.Replace("@langcode@", LanguageCode)
            PackageFile = PackageFile.Replace("@ISBN@", ISBN_or_ID)
            PackageFile = PackageFile.Replace("@AuthorRev@", Web.HttpUtility.HtmlEncode(AuthorSurnameFirst))
            PackageFile = PackageFile.Replace("@Author@", Web.HttpUtility.HtmlEncode(Author))
            PackageFile = PackageFile.Replace("@chapters@", ChpTOC.ToString())
            ' The stylesheet reference points to css/style.css, the entry that receives the CSS
            ' argument near the end.
            PackageFile = PackageFile.Replace("@stylesheet@", My.Resources.epub_stylesheet_line.Replace("@", "css/style.css"))
            PackageFile = PackageFile.Replace("@images@", ChaptersLinesForTOC.ToString)
            PackageFile = PackageFile.Replace("@TOC@", TOCHeader.ToString)
            ' The guide and font placeholders are blanked so no template marker is left in the
            ' package file.
            PackageFile = PackageFile.Replace("@Guide@", "")
            PackageFile = PackageFile.Replace("@fontline@", "")
            AddStringToZip(EpubFile, "OEBPS/content.opf", PackageFile, False)

            AddFileToZip(EpubFile, "OEBPS/cover.jpg", CoverFile)

            '... CSS knot
            '... IMAGES!!!!!
            For Each ImgFile As String In colImagelist
                ' The entry has the same name as the manifest's href and the chapters' src.
                AddFileToZip(EpubFile, "OEBPS/" & ImgFile, System.IO.Path.Combine(SourceFolder, ImgFile))
            Next

            '... CSS knot FINISHED
            AddStringToZip(EpubFile, "OEBPS/css/style.css", CSS, True)

            '... Exit and save file
            EpubFile.Dispose()

            ' Reached only after Dispose, the point at which update-mode changes are written into
            ' the file.
            Create = True

        Catch ex As Exception
            ' Logged together with the method, then rethrown. The output file may already exist in
            ' part at this point.
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Uses CompressionLevel.Optimal.
    ''' </summary>
    Private Function AddStringToZip(ByVal Zip As ZipArchive, ByVal FilenameRelative As String, ByVal Content As String, ByVal AsciiEncoding As Boolean) As Boolean
        Return AddStringToZip(Zip, FilenameRelative, Content, CompressionLevel.Optimal, AsciiEncoding)
    End Function


    ''' <summary>
    ''' Creates one entry and writes Content either as ASCII or as UTF-8 bytes. Returns False, after
    ''' logging, if the entry cannot be created or written, so callers do not stop.
    ''' </summary>
    Private Function AddStringToZip(ByVal Zip As ZipArchive, ByVal FilenameRelative As String, ByVal Content As String, ByVal Compressionlevel As CompressionLevel, ByVal AsciiEncoding As Boolean) As Boolean
        '... True if success, false otherwise
        Dim z As IO.Stream

        Try

            '... Add
            z = Zip.CreateEntry(FilenameRelative, Compressionlevel).Open

            If AsciiEncoding Then
                ' ASCII encoding turns characters outside 0 to 127 into '?', one byte each, so
                ' Content.Length equals the byte count.
                z.Write(System.Text.Encoding.ASCII.GetBytes(Content), 0, Content.Length)
            Else
                ' UTF-8 can use several bytes per character, so the length of the byte array is
                ' used, not the string length.
                Dim Utf8Bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(Content)
                z.Write(Utf8Bytes, 0, Utf8Bytes.Length)
            End If

            ' Closing the entry stream finishes the entry's data before the next entry is created.
            z.Close()

            Return True
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    Private Function AddFileToZip(ByVal Zip As ZipArchive, ByVal FilenameRelative As String, ByVal FileToAdd As String) As Boolean
        Return AddFileToZip(Zip, FilenameRelative, FileToAdd, CompressionLevel.Optimal)
    End Function
    ''' <summary>
    ''' Copies a file from disk into the archive under FilenameRelative. A missing source file is
    ''' logged and gives False, so Create goes on without it.
    ''' </summary>
    Private Function AddFileToZip(ByVal Zip As ZipArchive, ByVal FilenameRelative As String, ByVal FileToAdd As String, ByVal Compressionlevel As CompressionLevel) As Boolean
        '... True if success, false otherwise

        Try

            '... Add
            System.IO.Compression.ZipFileExtensions.CreateEntryFromFile(Zip, FileToAdd, FilenameRelative)
            Return True
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns a file extension into the media subtype used in the manifest. Example: "JPG" gives
    ''' "jpeg", "PNG" gives "png".
    ''' </summary>
    Private Function TranslateImageExt(ByVal Ext As String) As String
        If Ext.ToLower = "jpg" Then Return "jpeg"
        Return Ext.ToLower
    End Function

    ''' <summary>
    ''' Looks for a title in a paragraph of class 'chapter'. Double quotes become single quotes
    ''' first, so a single pattern covers both quoting styles. It tries the title attribute, then
    ''' the text after the opening tag, then the whole paragraph stripped of HTML. An empty result
    ''' tells AddPart to keep its own title.
    ''' </summary>
    Private Function ExtractChapterTitle(ByVal HTML As String) As String
        Dim tmpReturn As String

        HTML = CompatStd.Replace(HTML, CompatStd.Chr(34), "'")
        tmpReturn = ""

        tmpReturn = cXML.ExtractBetweenTags(HTML, "<p class='chapter' title='", ">")
        If tmpReturn.Length = 0 Then tmpReturn = cXML.ExtractBetweenTags(HTML, "<p class='chapter'>", ">")
        If tmpReturn.Length = 0 Then
            tmpReturn = cXML.ExtractWithTags(HTML, "<p class='chapter'", "</p>")
            If Not cHTML.StripHTMLF(tmpReturn) Is Nothing Then
                tmpReturn = cHTML.StripHTMLF(tmpReturn)
            End If
        End If
        ' Removes a trailing " /" or "</p" that the search up to ">" can leave attached to the
        ' extracted text.
        If tmpReturn.EndsWith(" /") Then tmpReturn = tmpReturn.Substring(0, tmpReturn.Length - 2)
        If tmpReturn.EndsWith("</p") Then tmpReturn = tmpReturn.Substring(0, tmpReturn.Length - 3)

        ExtractChapterTitle = cText.TrimQuotes(tmpReturn)

    End Function

    ''' <summary>
    ''' For each "&lt;img ... /&gt;" fragment, records the first quote-delimited prefix that
    ''' contains ".jpg" or ".png" as an image path, adding each path only once.
    ''' </summary>
    Private Sub ExtractImages(ByVal HTML As String)

        Dim Imagelist As New clsCollection(Of String)
        Dim ImgFile As String

        cXML.ExtractAllBetween(HTML, "<img", "/>", Imagelist, False)

        For Each LineSrc As String In Imagelist

            ' Removes leading characters until the fragment starts at an attribute name.
            LineSrc = cText.RemoveNonAlphaFromStart(LineSrc)

            '... Pick the _minimum_ position for a " or '. Might help avoid mistakes.
            Dim firstQuotationMark = 0
            Dim QuoteMarkAtSingleQuotes As Integer = LineSrc.IndexOf("'")
            Dim QuoteMarkAtTwoQuotes As Integer = LineSrc.IndexOf(Chr(34))
            Dim SafetyCounter = 1

            Do
                '... Get smallest value, greater than 0
                If QuoteMarkAtSingleQuotes < 0 And QuoteMarkAtTwoQuotes >= 0 Then
                    firstQuotationMark = QuoteMarkAtTwoQuotes
                ElseIf QuoteMarkAtSingleQuotes >= 0 And QuoteMarkAtTwoQuotes < 0 Then
                    firstQuotationMark = QuoteMarkAtSingleQuotes
                ElseIf QuoteMarkAtSingleQuotes < 0 And QuoteMarkAtTwoQuotes < 0 Then
                    firstQuotationMark = -1
                ElseIf QuoteMarkAtSingleQuotes < QuoteMarkAtTwoQuotes Then
                    firstQuotationMark = QuoteMarkAtSingleQuotes
                ElseIf QuoteMarkAtTwoQuotes < QuoteMarkAtSingleQuotes Then
                    firstQuotationMark = QuoteMarkAtTwoQuotes
                End If

                ' Stops when no quote is left, or when the quote is at position 0, where the text
                ' before it would be empty.
                If firstQuotationMark <= 0 Then Exit Do

                ' Example: "src='pics/a.png' alt='x'". The first quote is at 4, and "src=" has no
                ' extension. The next single quote is at 15, giving "src='pics/a.png". Removing
                ' "src=" and the quotes leaves "pics/a.png".
                ImgFile = LineSrc.Substring(0, firstQuotationMark)
                If ImgFile.ToLower.Contains(".jpg") = True Or ImgFile.ToLower.Contains(".png") = True Then

                    ImgFile = CompatStd.Replace(ImgFile, "src=", "")
                    ImgFile = cText.StripSingleQuotes(ImgFile)
                    ImgFile = cText.StripDblQuotes(ImgFile)

                    ' A path already recorded ends the search for this fragment, as does a newly
                    ' added one. Either way, one image is taken per tag.
                    If colImagelist.ContainsKey(ImgFile) = True Then Exit Do

                    colImagelist.Add(ImgFile, ImgFile)
                    Exit Do

                End If

                '... Next index - I still could use the markup length here, but
                '... XHTML1.1 forces us to stay in the UTF8 world properly, so we don't have to.
                QuoteMarkAtSingleQuotes = LineSrc.IndexOf("'", QuoteMarkAtSingleQuotes + 1)
                QuoteMarkAtTwoQuotes = LineSrc.IndexOf(Chr(34), QuoteMarkAtTwoQuotes + 1)

                ' Caps the search at 200 iterations per fragment.
                SafetyCounter += 1

            Loop Until SafetyCounter > 200       '... Safety measure against eternal loop. Not likely, but at least the loop is safe now.

        Next

    End Sub

End Class

''' <summary>
''' Data for one chapter, plus rendering of its XHTML file, its manifest line and its title forms
''' from resource templates.
''' </summary>
Public Class clsEpubChapter
    Public RawTitle As String = ""
    Public ID As String = ""
    Public Filename As String = ""
    Public Content As String = ""
    Public SuppressTitle As Boolean
    Public BookTitle As String = ""
    Public SectionTitle As String = ""

    Public Function PlainTitle() As String
        Return RawTitle
    End Function

    ''' <summary>
    ''' Returns the same text as EncodedChapterTitle: RawTitle passed through
    ''' cHTML.HTMLConstToCharF, then HTML-encoded. It is used as the navpoint label.
    ''' </summary>
    Public Function TitleForTOC() As String
        Return Web.HttpUtility.HtmlEncode(cHTML.HTMLConstToCharF(RawTitle))
    End Function

    Public Function EncodedChapterTitle() As String
        Return Web.HttpUtility.HtmlEncode(cHTML.HTMLConstToCharF(RawTitle))
    End Function

    ''' <summary>
    ''' SectionTitle is HTML-encoded directly, without the HTMLConstToCharF step used for chapter
    ''' titles.
    ''' </summary>
    Public Function EncodedSectionTitle() As String
        Return Web.HttpUtility.HtmlEncode(SectionTitle)
    End Function

    Public ReadOnly Property ParsedContent() As String
        Get
            Dim tmp As String = My.Resources.epub_chapter_content

            If SuppressTitle Then
                tmp = tmp.Replace("@ChapterTitle@", "")
            Else
                tmp = tmp.Replace("@ChapterTitle@", EncodedChapterTitle())
            End If
            tmp = tmp.Replace("@Body@", Content)
            If SuppressTitle Then
                tmp = tmp.Replace("@ChapterContentTitle@", "")
            Else
                tmp = tmp.Replace("@ChapterContentTitle@", ChapterHeadingForContent)
            End If

            ParsedContent = tmp

        End Get
    End Property

    ''' <summary>
    ''' The manifest item for this chapter, built from its ID and its file name.
    ''' </summary>
    Public ReadOnly Property ChapterLineForTOC As String
        Get
            Return My.Resources.epub_chapter_line.Replace("@ChapterID@", ID).Replace("@ChapterFile@", Filename)
        End Get
    End Property

    ''' <summary>
    ''' Heading inserted into the chapter body, carrying the chapter ID and the encoded title.
    ''' </summary>
    Private ReadOnly Property ChapterHeadingForContent As String
        Get
            Dim tmp As String = My.Resources.epub_chapter_heading

            tmp = tmp.Replace("@ChapterID@", ID)
            If SuppressTitle Then
                tmp = tmp.Replace("@ChapterTitle@", "")
            Else
                tmp = tmp.Replace("@ChapterTitle@", EncodedChapterTitle())
            End If
            ChapterHeadingForContent = tmp
        End Get
    End Property
End Class
End Namespace
