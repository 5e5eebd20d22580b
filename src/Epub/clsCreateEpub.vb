Option Explicit On
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports LibLorbeto.Compat
Imports LibLorbeto.Compat.CompatStd
Imports LibLorbeto.Globals
Namespace LibLorbeto.Epub
''' <summary>
''' Collects chapters and their images, then writes them out as an epub archive or a single HTML
''' page. Parts are keyed by cleaned ID and images by bare filename.
''' </summary>
Public Class clsCreateEpub
    Public ErrorList As New List(Of String)
    Private colParts As New clsCollection(Of clsEpubChapter)
    Private colImagelist As New clsCollection(Of String)
#Region "Addition methods"
    Public ReadOnly Property Parts() As clsCollection(Of clsEpubChapter)
        Get
            Return colParts
        End Get
    End Property
    ''' <summary>
    ''' Empties the errors, parts and images so the object can build another book.
    ''' </summary>
    Public Sub Clear()
        ErrorList.Clear()
        colParts.Clear()
        colImagelist.Clear()
    End Sub

#End Region
    ''' <summary>
    ''' Cleans one chapter's HTML, records its images and adds it under its cleaned ID. Returns
    ''' Nothing and logs when that ID already exists; other failures are added to ErrorList, logged
    ''' and rethrown.
    ''' </summary>
    Public Function AddPart(ByVal ID As String, ByVal SectionTitle As String, ByVal ChapterTitle As String, ByVal ContentBodyAsHTML As String, ByVal SuppressTitle As Boolean, ByVal BookCode As String, ByVal UseSuppliedChapterTitle As Boolean) As clsEpubChapter
        Try

            Dim nextpartID As Integer = 0
            'Tidy everything up - there are linefeeds inserted by LibreOffice in the HTML - remove them
            ContentBodyAsHTML = ContentBodyAsHTML.Replace("<p class='Para'></p>", "") 'LibreOffice occasionally leaves these about. When it does, the framesets don't work properly in the SBO
            ContentBodyAsHTML = cText.RemoveDblCRLF(ContentBodyAsHTML)
            ContentBodyAsHTML = cText.RemoveDblLF(ContentBodyAsHTML)
            ' Only an ampersand followed by a tab or space is escaped; "&amp; " is untouched
            ' because its "&" is followed by "a".
            ContentBodyAsHTML = Replace(ContentBodyAsHTML, "&" & vbTab, "&amp;" & vbTab)
            ContentBodyAsHTML = Replace(ContentBodyAsHTML, "& ", "&amp; ")
            ' <center> tags around <p>
            ContentBodyAsHTML = Replace(ContentBodyAsHTML, "<p>" & vbCrLf & "<center>", "<p class='centered'>" & vbCrLf, , , CompareMethod.Text)
            ContentBodyAsHTML = Replace(ContentBodyAsHTML, "</center>" & vbCrLf & "</p>", "</p>", , , CompareMethod.Text)
            ContentBodyAsHTML = Replace(ContentBodyAsHTML, "<p><center>", "<p class='centered'>", , , CompareMethod.Text)
            ContentBodyAsHTML = Replace(ContentBodyAsHTML, "</center></p>", "</p>", , , CompareMethod.Text)
            ContentBodyAsHTML = Replace(ContentBodyAsHTML, "<center>", "<span class='centered'>", , , CompareMethod.Text)
            ContentBodyAsHTML = Replace(ContentBodyAsHTML, "</center>", "</span>", , , CompareMethod.Text)
            ContentBodyAsHTML = Replace(ContentBodyAsHTML, "<u>", "<span class='underline'>", , , CompareMethod.Text)
            ContentBodyAsHTML = Replace(ContentBodyAsHTML, "</u>", "</span>", , , CompareMethod.Text)
            ContentBodyAsHTML = Replace(ContentBodyAsHTML, "<br>", "<br />", , , CompareMethod.Text)
            ContentBodyAsHTML = Replace(ContentBodyAsHTML, "<IMG SRC=", "<img src=", , , CompareMethod.Text)

            'Extract images into the image list
            ExtractImages(ContentBodyAsHTML)

            ' Pick up the chapter title if there is one (paras in h HTML element are ignored - these are special cases)

            Dim GivenChapterTitle As String = ExtractChapterTitle(ContentBodyAsHTML)
            ' A title found in the content always overrides the supplied ChapterTitle, whatever
            ' UseSuppliedChapterTitle says.
            If GivenChapterTitle.Length > 0 Then
                ChapterTitle = GivenChapterTitle
            End If

            Dim tempAddPart As New clsEpubChapter
            tempAddPart.RawTitle = ChapterTitle
            tempAddPart.SectionTitle = SectionTitle
            ' Two IDs that clean to the same string collide, and the second part is rejected.
            tempAddPart.XhtmlID = cFile.CleanStringF(ID)
            tempAddPart.Content = ContentBodyAsHTML
            tempAddPart.SuppressTitle = SuppressTitle
            tempAddPart.Filename = tempAddPart.XhtmlID & ".xhtml"
            tempAddPart.RawBookCode = BookCode
            tempAddPart.UseSuppliedChapterTitle = UseSuppliedChapterTitle


            If colParts.AddUnique(tempAddPart, tempAddPart.XhtmlID) Then
                Return tempAddPart
            Else
                cLog.Add("Could not add part " & tempAddPart.TitleForTOC & " with ID " & tempAddPart.XhtmlID & " as the ID already exists in the ebook. Failed.")
                Return Nothing
            End If

        Catch ex As Exception
            ErrorList.Add($"{ex.Message} in {MethodBase.GetCurrentMethod().Name}")
            cLog.AddAction(ex, MethodBase.GetCurrentMethod())
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Joins the body of every part into one HTML page. Returns an empty string on any failure,
    ''' including when no parts exist.
    ''' </summary>
    Public Function CreateHTML(ByVal HTMLEncoding As String, ByVal CSS As String, ByVal HtmlHEAD As String, ByVal Booktitle As String, ByVal AuthorName As String) As String
        Try

            ' Check for no parts
            If colParts.Count = 0 Then Throw New Exception("You need to add chapters before using CreateHTML")

            Dim htmlstart As String = ""
            Dim htmlend As String = ""
            Dim sbHTML As New StringBuilder
            ' Placeholder for the page title; it is replaced once with the encoded book title and
            ' author.
            Dim strTitleMarker As String = "@@#$TITLE$#@@"

            ' Generate the fixed parts of all the HTML files.

            'Start of file and in head

            htmlstart = HtmlHEAD & vbCrLf
            ' Every "utf-8" in the head, matched case-sensitively, is swapped for the given
            ' encoding.
            If HTMLEncoding <> "" Then
                htmlstart = Replace(htmlstart, "utf-8", HTMLEncoding)
            End If
            htmlstart = htmlstart & "<title>" & strTitleMarker & "</title>" & vbCrLf
            htmlstart = htmlstart & "<style type=text/css>" & vbCrLf
            htmlstart = htmlstart & CSS & vbCrLf
            htmlstart = htmlstart & "</style>" & vbCrLf
            htmlstart = htmlstart & "</head>" & vbCrLf
            htmlstart = htmlstart & "<body>" & vbCrLf

            htmlend = "</body>" & vbCrLf
            htmlend = htmlend & "</html>" & vbCrLf

            'Put them together into our single file
            sbHTML.Append(Replace(htmlstart, strTitleMarker, cHTML.TextToHtmlConst(Booktitle) & " by " & cHTML.TextToHtmlConst(AuthorName)))

            ' Loop on the parts collection and get the parsed content from each part
            For Each p As clsEpubChapter In colParts

                ' Only the body of each part is kept, so each part's own head is dropped.
                sbHTML.AppendLine(cXML.Extract(p.ParsedContent, "body"))

            Next p

            sbHTML.Append(htmlend)

            ' Return the result
            Return sbHTML.ToString

        Catch ex As Exception
            ' No point in saving the log here because this is called from createeverything
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds the whole epub at OutputFileWithPath. Steps run in order: check the inputs, write the
    ''' base archive from resources, then add the container, cover page, chapters, NCX, OPF, cover
    ''' image, chapter images and CSS. Any failure is logged and rethrown, and the partly built
    ''' archive stays on disk.
    ''' </summary>
    Public Function Create(ByVal SourceFolder As String, ByVal OutputFileWithPath As String, ByVal CSS As String, ByVal Booktitle As String, ByVal LanguageCode As String, ByVal ISBN_or_ID As String, ByVal AuthorSurnameFirst As String, ByVal Author As String, ByVal CoverFile As String, ByVal Blurb As String, ByVal Publisher As String, ByVal Pubdate_ISO8601 As String, ByVal BookTags As String) As Boolean
        Try
            ' Before we do anything, make sure the destination epub is deleted, otherwise the zip is just updated and extra files creep in!
            cFile.EraseFile(OutputFileWithPath)
            Dim html As New StringBuilder

            ' Check for no parts
            If colParts.Count = 0 Then Throw New ApplicationException("You need to add chapters to the Epub before using Create")
            ' The cover is checked before anything is written, so a bad cover leaves the old
            ' output erased and no new file.
            If CoverFile.Length = 0 Then Throw New ApplicationException("You must specify a cover file in your Epub recipe setup.")
            If Not (cFile.FileExists(CoverFile)) Then Throw New ApplicationException("Cover file not found while trying to generate epub: " & CoverFile)

            Dim xml_description_element As String = ""
            Dim xml_publisher_element As String = ""
            Dim xml_pubdate_element As String = ""
            Dim xml_subject_elements As String = ""

            ' Set up the blurb, publisher pubdate and subject elements
            If Blurb.Trim.Length > 0 Then xml_description_element = "<dc:description>" & HttpUtility.HtmlEncode(Blurb) & "</dc:description>"
            If Publisher.Trim.Length > 0 Then xml_publisher_element = "<dc:publisher>" & HttpUtility.HtmlEncode(Publisher) & "</dc:publisher>"
            If Pubdate_ISO8601.Trim.Length > 0 Then xml_pubdate_element = "<dc:date>" & HttpUtility.HtmlEncode(Pubdate_ISO8601) & "</dc:date>"

            ' Commas count as separators too. Empty entries are dropped but tags are not trimmed,
            ' so "a, b" gives "a" and " b".
            BookTags = Replace(BookTags, ",", ";") ' Replace accidental commas with semi-colon separators.
            Dim booktagarray() As String = BookTags.Split({";"c}, System.StringSplitOptions.RemoveEmptyEntries)
            For Each book_tag As String In booktagarray
                xml_subject_elements &= "    <dc:subject>" & HttpUtility.HtmlEncode(book_tag) & "</dc:subject>" & vbLf
            Next

            ' Set up the cover lines
            Dim coverfilename As String = ""
            Dim coverformat As String = ""
            ' Whatever the source name, the cover is stored as cover.jpg, cover.jpeg or cover.png,
            ' and the manifest and cover page use that same name.
            If cFile.ExtOnly(CoverFile).ToLower = "jpg" Then
                coverfilename = "cover.jpg"
                coverformat = "jpeg"
            ElseIf cFile.ExtOnly(CoverFile).ToLower = "jpeg" Then
                coverfilename = "cover.jpeg"
                coverformat = "jpeg"
            ElseIf cFile.ExtOnly(CoverFile).ToLower = "png" Then
                coverfilename = "cover.png"
                coverformat = "png"
            Else
                Throw New ApplicationException("Cover file " & CoverFile & " is not jpg, png or jpeg")
            End If

            ' An empty ID is written as "-" in both the NCX and the OPF.
            If ISBN_or_ID.Length = 0 Then ISBN_or_ID = "-"

            ' Set up the html elements
            Dim tempOutputpath As String = cFile.PathOnly(OutputFileWithPath)
            Dim toc_content_lines As New StringBuilder
            Dim ncx_toc_item As New StringBuilder
            Dim navpoint_line_template As String = My.Resources.epub_navpoints_line ' Read here so that to minimise file reads in loop
            Dim opf_toc_line_template As String = My.Resources.epub_TOC_line ' Read here so that to minimise file reads in loop
            Dim opf_toc_content As New StringBuilder
            Dim opf_manifest_images As New StringBuilder

            ' Write out the Epub base file to the destination file
            Try
                cFile.MkMissingDir(tempOutputpath)
                Using fs As FileStream = File.Open(OutputFileWithPath, FileMode.Create)
                    fs.Write(My.Resources.epubbase, 0, My.Resources.epubbase.Length)
                    fs.Dispose()
                End Using
            Catch ex As Exception
                Throw New Exception("Could not create the output file " & OutputFileWithPath, ex)

            End Try

            ' Open the destination file
            Using ziploader As ZipArchive = ZipFile.Open(OutputFileWithPath, ZipArchiveMode.Update, System.Text.Encoding.ASCII)

                ' Add the container.xml file - tells the reader where to find the rest of the ebook
                AddStringToZip(ziploader, "META-INF/container.xml", My.Resources.epub_container_file, True)

                ' Base the NCX file and some navpoint bits on the two-level book/chapter structure
                Dim tempTOC_line As String = ""
                Dim tempNavpoints_line As String = ""
                Dim opf_spine_itemref_sortorder As Integer = 0
                Dim ncx_maxdepth As Integer = 0

                ' Write the cover page
                Dim coverpage As String = My.Resources.epub_cover_page
                coverpage = Replace(coverpage, "@picfile@", coverfilename)
                AddStringToZip(ziploader, "OEBPS/cover.xhtml", coverpage, True)

                ' Add the cover and the other images to the manifest
                Dim imageline As String = My.Resources.epub_image_line
                imageline = imageline.Replace("@picname@", "CoverPic")
                imageline = imageline.Replace("@picfile@", coverfilename)
                imageline = imageline.Replace("@format@", coverformat)
                opf_manifest_images.AppendLine(imageline)
                For Each imageFilepath As String In colImagelist
                    Dim justFilename As String = IO.Path.GetFileName(imageFilepath.Replace("\", "/"))
                    imageline = My.Resources.epub_image_line
                    imageline = imageline.Replace("@picname@", "id" & cFile.FileWithoutExt(justFilename))
                    imageline = imageline.Replace("@picfile@", justFilename)
                    imageline = imageline.Replace("@format@", TranslateImageExt(cFile.ExtOnly(justFilename)))
                    opf_manifest_images.AppendLine(imageline)
                Next

                ' Add the cover line to the spine
                ' NB the epub spine is 1-based, not zero-based!
                opf_spine_itemref_sortorder += 1
                tempTOC_line = opf_toc_line_template.Replace("@", "Cover")
                opf_toc_content.AppendLine(tempTOC_line)
                tempNavpoints_line = navpoint_line_template
                tempNavpoints_line = tempNavpoints_line.Replace("@SortOrder@", opf_spine_itemref_sortorder)
                tempNavpoints_line = tempNavpoints_line.Replace("@ChapterTitle@", "Cover")
                tempNavpoints_line = tempNavpoints_line.Replace("@ChapterNum@", "Cover")
                tempNavpoints_line = tempNavpoints_line.Replace("@ChapterFile@", "cover.xhtml")
                ncx_toc_item.AppendLine(tempNavpoints_line)

                ' Write out the chapters
                For chapterindex As Integer = colParts.FirstIndex To colParts.LastIndex
                    Dim p As clsEpubChapter = colParts.Item(chapterindex)

                    ' Correct the path for images in p.Content
                    For Each imageFilepath As String In colImagelist
                        Dim justFilename As String = IO.Path.GetFileName(imageFilepath.Replace("\", "/")) ' Forward slashes are separators everywhere, so justFilename gets everything right
                        If imageFilepath.Length <> justFilename.Length Then
                            Dim imgSrcPattern As String = "(<img\b[^>]*?\bsrc\s*=\s*[""'])([^""']+)([""'])"
                            Dim imgSrcRegex As New Regex(imgSrcPattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                            ' Later passes leave already bare srcs as they are, so running once
                            ' per listed image gives the same result as running once.
                            p.Content = imgSrcRegex.Replace(p.Content, Function(M As Match)
                                                                           Dim s As String = IO.Path.GetFileName(M.Groups(2).Value.Split({"?"c, "#"c})(0).Replace("\", "/"))
                                                                           If colImagelist.ContainsKey(s) Then
                                                                               Return M.Groups(1).Value & s & M.Groups(3).Value
                                                                           Else
                                                                               Return M.Value
                                                                           End If
                                                                       End Function)
                        End If

                    Next

                    ' Chapters are written as UTF-8; the container, cover page and CSS go through
                    ' ASCII, where any non-ASCII character becomes "?".
                    AddStringToZip(ziploader, "OEBPS/" & p.Filename, p.ParsedContent, False)
                    ' Add the lines for this part to the TOC/content files and put in a navpoint
                    toc_content_lines.AppendLine(p.ChapterLineForTOC)

                    opf_spine_itemref_sortorder += 1
                    ncx_maxdepth += 1
                    ' ncx_maxdepth counts chapters here, not depth; the NCX depth is always
                    ' written as 1. The spine line takes the part's ID, as its manifest line does.
                    tempTOC_line = opf_toc_line_template.Replace("@", p.XhtmlID) ' This allows importing of all the TOC lines and the filenames from the opf subdir in a single concat instead of some iterative searches
                    opf_toc_content.AppendLine(tempTOC_line)
                    tempNavpoints_line = navpoint_line_template
                    tempNavpoints_line = tempNavpoints_line.Replace("@SortOrder@", opf_spine_itemref_sortorder)
                    tempNavpoints_line = tempNavpoints_line.Replace("@ChapterTitle@", p.TitleForTOC())
                    tempNavpoints_line = tempNavpoints_line.Replace("@ChapterNum@", ncx_maxdepth)
                    tempNavpoints_line = tempNavpoints_line.Replace("@ChapterFile@", p.Filename)
                    ncx_toc_item.AppendLine(tempNavpoints_line)
                Next

                ' Finish off the opf manifest for the opf file
                toc_content_lines.AppendLine("<item id=""IDCover"" href=""cover.xhtml"" media-type=""application/xhtml+xml""/>")


                ' Write the ncx file
                Dim ContentFile As String = My.Resources.epub_ncx_file
                ContentFile = ContentFile.Replace("@IsbnOrID@", ISBN_or_ID)
                ' The language code and ID are inserted as given, so they must already be valid XML
                ' text; the title, author names, blurb, publisher, date and tags are encoded.
                ContentFile = ContentFile.Replace("@title@", HttpUtility.HtmlEncode(Booktitle))
                ContentFile = ContentFile.Replace("@authorrev@", HttpUtility.HtmlEncode(AuthorSurnameFirst))
                ContentFile = ContentFile.Replace("@depth@", 1)
                ContentFile = ContentFile.Replace("@navpoints@", ncx_toc_item.ToString)
                AddStringToZip(ziploader, "OEBPS/toc.ncx", ContentFile.ToString, False)


                ' Write the opf file
                Dim opffile As String = My.Resources.epub_opf_template
                opffile = opffile.Replace("@title@", HttpUtility.HtmlEncode(Booktitle))
                opffile = opffile.Replace("@langcode@", LanguageCode)
                opffile = opffile.Replace("@ISBN@", ISBN_or_ID)
                opffile = opffile.Replace("@AuthorRev@", HttpUtility.HtmlEncode(AuthorSurnameFirst))
                opffile = opffile.Replace("@Author@", HttpUtility.HtmlEncode(Author))
                opffile = opffile.Replace("@chapters@", toc_content_lines.ToString)
                opffile = opffile.Replace("@stylesheet@", My.Resources.epub_stylesheet_line.Replace("@", "css/style.css"))
                opffile = opffile.Replace("@images@", opf_manifest_images.ToString)
                opffile = opffile.Replace("@TOC@", opf_toc_content.ToString)
                opffile = opffile.Replace("@description@", xml_description_element)
                opffile = opffile.Replace("@date@", xml_pubdate_element)
                opffile = opffile.Replace("@publisher@", xml_publisher_element)
                opffile = opffile.Replace("@subject@", xml_subject_elements)
                opffile = opffile.Replace("@Guide@", "")
                opffile = opffile.Replace("@fontline@", "")
                AddStringToZip(ziploader, "OEBPS/content.opf", opffile, False)

                ' Copy the cover file in
                AddFileToZip(ziploader, "OEBPS/" & coverfilename, CoverFile)

                ' Write out the images
                For Each imageFilepath As String In colImagelist
                    ' Relative image paths are resolved against SourceFolder. The entry has the
                    ' plain name that the manifest and the chapters' img src use.
                    imageFilepath = imageFilepath.Replace("\", "/")
                    If Not (IO.Path.IsPathRooted(imageFilepath)) Then
                        imageFilepath = IO.Path.Combine(SourceFolder, imageFilepath)
                    End If
                    Dim justFilename As String = IO.Path.GetFileName(imageFilepath)
                    ' A missing or unreadable image stops the whole build.
                    If Not (AddFileToZip(ziploader, "OEBPS/" & justFilename, imageFilepath)) Then
                        Throw New Exception("File not found when creating epub: " & imageFilepath)
                    End If
                Next

                ' Write out the CSS
                AddStringToZip(ziploader, "OEBPS/css/style.css", CSS, True)

                ' Dispose of the output file
                ziploader.Dispose()

            End Using

            ' Return true for success
            Return True

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Throw 'Rethrow the error

        End Try
    End Function

    ''' <summary>
    ''' Failures are logged and reported as False, not thrown.
    ''' </summary>
    Private Function AddStringToZip(ByVal Zip As ZipArchive, ByVal FilenameRelative As String, ByVal Content As String, ByVal AsciiEncoding As Boolean) As Boolean
        Return AddStringToZip(Zip, FilenameRelative, Content, CompressionLevel.Optimal, AsciiEncoding)
    End Function

    Private Function AddStringToZip(ByVal Zip As ZipArchive, ByVal FilenameRelative As String, ByVal Content As String, ByVal Compressionlevel As CompressionLevel, ByVal AsciiEncoding As Boolean) As Boolean
        Try
            Dim zipwriter As Stream = Zip.CreateEntry(FilenameRelative, Compressionlevel).Open
            Dim arData() As Byte
            If AsciiEncoding = True Then
                arData = System.Text.Encoding.ASCII.GetBytes(Content)
            Else
                arData = System.Text.Encoding.UTF8.GetBytes(Content)
            End If
            zipwriter.Write(arData, 0, arData.Length)
            zipwriter.Close()
            Return True

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns False, after logging, when the file is missing or cannot be read.
    ''' </summary>
    Private Function AddFileToZip(ByVal Zip As ZipArchive, ByVal FilenameRelative As String, ByVal FileToAdd As String) As Boolean
        Return AddFileToZip(Zip, FilenameRelative, FileToAdd, CompressionLevel.Optimal)
    End Function

    Private Function AddFileToZip(ByVal Zip As ZipArchive, ByVal FilenameRelative As String, ByVal FileToAdd As String, ByVal Compressionlevel As CompressionLevel) As Boolean
        Try
            ZipFileExtensions.CreateEntryFromFile(Zip, FileToAdd, FilenameRelative)
            Return True

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps an extension to the image media subtype: "jpg" becomes "jpeg", others are only
    ''' lowercased, so "PNG" gives "png".
    ''' </summary>
    Private Function TranslateImageExt(ByVal Ext As String) As String
        If Ext.ToLower = "jpg" Then
            Return "jpeg"
        Else
            Return Ext.ToLower
        End If
    End Function
    ''' <summary>
    ''' Returns the title from the first paragraph of class chapter, or an empty string when none is
    ''' found, so the supplied title is kept. Double quotes are made single first so the searches
    ''' only need single-quote forms.
    ''' </summary>
    Private Function ExtractChapterTitle(ByVal HTML As String) As String

        ' Convert all double quotes in the html to single quotes
        HTML = Replace(HTML, ascii_DblQuote, "'")

        Dim tempResult As String = ""

        ' Look for the chapter title in a paragraph with the chapter class
        ' If there, then this is the tag stated title and is used as is for the title in the body of the page, and title in the TOC. So use it and store it in part.
        tempResult = cXML.ExtractBetweenTags(HTML, "<p class='chapter' title='", "'")
        If tempResult.Length = 0 Then
            ' Takes the text up to the next ">", so "<p class='chapter'>Dawn</p>" gives "Dawn</p";
            ' the "</p" is cut off below.
            tempResult = cXML.ExtractBetweenTags(HTML, "<p class='chapter'>", ">")
        End If
        If tempResult.Length = 0 Then
            ' Last resort takes the whole paragraph, whatever its attributes, and strips the
            ' markup.
            tempResult = cXML.ExtractWithTags(HTML, "<p class='chapter'", "</p>")
            If cHTML.StripHTMLF(tempResult) IsNot Nothing Then tempResult = cHTML.StripHTMLF(tempResult)
        End If
        ' If it's a selfclosing tag, then take it out
        If tempResult.EndsWith(" /") Then tempResult = tempResult.Substring(0, tempResult.Length - 2)

        ' If it's unclosed, take it out
        If tempResult.EndsWith("</p") Then tempResult = tempResult.Substring(0, tempResult.Length - 3)

        ' Finally if there are quotes remain, get them all out.
        tempResult = cText.TrimQuotes(tempResult)

        ' Return the resulting value, as plain text: the titles are encoded when they are written.
        Return HttpUtility.HtmlDecode(tempResult)
    End Function

    ''' <summary>
    ''' Adds each jpg, jpeg or png img src to the image list, keyed by bare filename; the path is
    ''' kept as written, so it may be relative. For example "img/a.png?v=2" is stored as "img/a.png"
    ''' under the key "a.png".
    ''' </summary>
    Private Sub ExtractImages(ByVal HTML As String)
        Dim imgSrcPattern As String = "<img\b[^>]*?\bsrc\s*=\s*[""']([^""']+)[""']"

        Dim imgSrcRegex As New Regex(imgSrcPattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        For Each imgSrcMatch As Match In imgSrcRegex.Matches(HTML)
            If imgSrcMatch.Success Then

                Dim imagepath As String = imgSrcMatch.Groups(1).Value.Trim()
                If imagepath.Length = 0 Then
                    Continue For  ' skip empty src path
                End If

                ' Remove query string or and anchors from path
                Dim sepIndex As Integer = imagepath.IndexOfAny(New Char() {"?"c, "#"c})
                If sepIndex >= 0 Then
                    imagepath = imagepath.Substring(0, sepIndex)
                End If

                ' Check extension
                Dim fileExt As String = IO.Path.GetExtension(imagepath)
                If Not (String.Equals(fileExt, ".jpg", StringComparison.OrdinalIgnoreCase) _
                        OrElse String.Equals(fileExt, ".jpeg", StringComparison.OrdinalIgnoreCase) _
                        OrElse String.Equals(fileExt, ".png", StringComparison.OrdinalIgnoreCase)) Then
                    cLog.Add("Invalid image [not jpg, jpeg or png]. Not added: " & imagepath)
                    Continue For  ' skip unsupported image types
                End If

                ' Add image if it doesn't exist in the collection
                Dim justFilename As String = IO.Path.GetFileName(imagepath)
                ' A filename already listed is skipped, so the first path wins.
                If Not (colImagelist.ContainsKey(justFilename)) Then
                    colImagelist.Add(imagepath, justFilename, Nothing, Nothing)
                End If

            End If
        Next
    End Sub

End Class
End Namespace
