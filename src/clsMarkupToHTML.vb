' Converts mark-up text into HTML paragraphs. Convert picks the route: text containing "<html>"
' has its keywords and highlights stripped and whatever follows the first "<html>" is returned;
' text starting with "<tex>" gives an empty result; anything else loses its tex, rtf, comment and
' highlight blocks before ConvertMarkup scans it one character at a time. The scan builds one
' paragraph at a time in a StringBuilder, together with a stack of open formatting tags and an
' alignment class, and flushes them at each line break. The keyword list is loaded once per
' instance and shared by the constructor and StripMarkupFormatting, while CleanToPlainText reuses
' the marker removal on its own path.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace LibLorbeto
''' <summary>
''' Convert QoQ 8 mark-up into suitable HTML.
''' </summary>
Public Class clsMarkupToHTML

    ''' <summary>
    ''' FinishParagraph maps any class it does not recognise, this one included, to "&lt;p
    ''' class='Para'&gt;".
    ''' </summary>
    Private Const DEFAULT_PARAGRAPH_CLASS As String = "Para"

    ''' <summary>
    ''' Guards the keyword load, so later Initialise calls, such as the one in
    ''' StripMarkupFormatting, do not reload the list.
    ''' </summary>
    Private MarkupKeywordsInitialised As Boolean = False
    Private colMarkupKeywords As clsCollection(Of String) = New clsCollection(Of String)
    ' Matches mark-up highlight markers.
    Private Shared ReadOnly HighlightPattern As Regex = New Regex("\[h[0-9]+\]|\[/h[0-9]+\]", RegexOptions.Compiled Or RegexOptions.IgnoreCase)

    Public Sub New()
        Initialise()
    End Sub

    ''' <summary>
    ''' Sets up the markup keywords
    ''' </summary>
    Private Sub Initialise()

        If Not MarkupKeywordsInitialised Then

            ' The resource holds one keyword per CRLF-separated line; empty entries from blank
            ' lines or a trailing CRLF are skipped at the next check.
            Dim MarkupKeywords() As String = Compat.CompatStd.Split(My.Resources.MarkupKeywords, Compat.modCompatGlobals.vbCrLf)

            For Each keyword As String In MarkupKeywords
                If keyword.Length > 0 Then
                    colMarkupKeywords.Add(keyword, keyword)
                End If
            Next keyword

            MarkupKeywordsInitialised = True

        End If

    End Sub

    ''' <summary>
    ''' Converts QoQ 8 mark-up into HTML, using CSS stylesheet
    ''' </summary>
    ''' <param name="strMarkup">The mark-up text.</param>
    ''' <returns>Converted HTML string</returns>
    ''' <remarks>Restricted mark-up functionality not processed here.</remarks>
    Public Overloads Function MarkupToHTMLExport(strMarkup As String, ignoreDocFont As Boolean) As String
        If String.IsNullOrEmpty(strMarkup) Then
            Return String.Empty
        End If

        Return Convert(strMarkup)
    End Function

    ''' <summary>
    ''' Converts mark-up into HTML while preserving intentional paragraph separations.
    ''' </summary>
    ''' <param name="strMarkup">The mark-up text to process.</param>
    ''' <returns>Converted HTML string.</returns>
    Public Overloads Function Convert(ByVal strMarkup As String) As String
        If String.IsNullOrEmpty(strMarkup) Then
            Return String.Empty
        End If

        ' The HTML check comes before the tex check, so text that starts with "<tex>" but contains
        ' "<html>" anywhere is still handled as HTML.
        If ContainsHtmlDocument(strMarkup) Then
            Return ConvertHtmlScene(strMarkup)
        End If

        If StartsWithTexDocument(strMarkup) Then
            Return String.Empty
        End If

        Dim working As String = strMarkup
        working = RemoveTexBlocks(working)
        working = RemoveRtfBlocks(working)
        working = RemoveComments(working)
        working = RemoveHighlightMarkup(working)

        Dim html As String = ConvertMarkup(working)
        html = FixNestedParagraphs(html)
        ' The lookarounds match exactly two hyphens: "a--b" becomes "a—b", while "---" is left
        ' alone.
        html = Regex.Replace(html, "(?<!-)--(?!-)", "—")
        ' Trim also drops the trailing CRLF that FinishParagraph appends after the last paragraph.
        Return html.Trim()
    End Function

    Private Function StartsWithTexDocument(ByVal value As String) As Boolean
        If String.IsNullOrEmpty(value) Then
            Return False
        End If

        Return value.TrimStart().StartsWith("<tex>", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function ContainsHtmlDocument(ByVal value As String) As Boolean
        If String.IsNullOrEmpty(value) Then
            Return False
        End If

        ' Matches "<html>" anywhere in the text, case-insensitively, whereas CleanToPlainText
        ' checks only the start.
        Return value.IndexOf("<html>", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Function ConvertHtmlScene(ByVal value As String) As String
        Dim working As String = value
        working = StripMarkupFormatting(working)

        ' The marker is searched for after stripping because removing keywords shifts positions;
        ' if it is no longer found, the result is empty.
        Dim index As Integer = working.IndexOf("<html>", StringComparison.OrdinalIgnoreCase)
        If index < 0 Then
            Return String.Empty
        End If

        ' Drops everything up to and including the first "<html>".
        working = working.Substring(index + "<html>".Length)
        Return working.Trim()
    End Function

    ''' <summary>
    ''' Strips the QoQ 8 mark-up from the text, preserving intended separations.
    ''' </summary>
    ''' <param name="strMarkup">String to be processed.</param>
    ''' <returns>normalised string</returns>
    Public Function StripMarkupFormatting(ByVal strMarkup As String) As String

        Initialise()

        Dim sCleaned As String
        sCleaned = strMarkup

        ' Remove all the mark-up words
        For i As Integer = colMarkupKeywords.FirstIndex To colMarkupKeywords.LastIndex
            sCleaned = Compat.CompatStd.Replace(sCleaned, colMarkupKeywords(i), "")
        Next i

        ' Remove all the mark-up highlights
        sCleaned = StripMarkupHighlighting(sCleaned)

        Return sCleaned

    End Function

    ''' <summary>
    ''' Remove all mark-up highlights, include those that have a map entry,
    ''' </summary>
    ''' <param name="strMarkup">String to be processed.</param>
    ''' <returns>normalised string</returns>
    Private Function StripMarkupHighlighting(ByVal strMarkup As String) As String

        Dim regEx As Regex

        ' Unlike HighlightPattern this is case-sensitive, so "[H1]" survives, and it accepts any
        ' number of slashes, such as "[//h2]".
        regEx = New Regex("\[\/*h[0-9]+\]", RegexOptions.None)
        StripMarkupHighlighting = regEx.Replace(strMarkup, "")

    End Function

    ''' <summary>
    ''' Removes non-designated markup, while preserving mark-up that is
    ''' recongnised or could be used by the target word processor, while
    ''' also accounting for intetnded separations.
    ''' </summary>
    ''' <param name="strContent">The string to be processed.</param>
    ''' <returns>normalised-content string</returns>
    ''' <remarks>Prepares a string for storage or exchange</remarks>
    Public Function CleanToPlainText(ByVal strContent As String) As String

        ' Only a leading "<html>" is tested, and it discards the whole content.
        If strContent.StartsWith("<html>", StringComparison.CurrentCultureIgnoreCase) Then
            strContent = ""
        Else
            ' Remove TEX blocks
            strContent = RemoveTexBlocks(strContent)

            ' Remove RTF commands
            strContent = RemoveRtfBlocks(strContent)

            ' Remove comments marked up by /* */
            strContent = RemoveComments(strContent)

            ' Remove HTM blocks marked up by <htm and </htm>
            strContent = RemoveBetweenMarkers(strContent, "<htm ", " /htm>")

            ' Remove solo markups marked up with [ ]
            strContent = RemoveBetweenMarkers(strContent, "[", "]")

        End If

        Return strContent

    End Function

    Private Function RemoveTexBlocks(ByVal value As String) As String
        Return RemoveBetweenMarkers(value, "<tex", "/tex>")
    End Function

    Private Function RemoveRtfBlocks(ByVal value As String) As String
        Return RemoveBetweenMarkers(value, "<rtf", "/rtf>")
    End Function

    Private Function RemoveComments(ByVal value As String) As String
        Return RemoveBetweenMarkers(value, "/*", "*/")
    End Function

    Private Function RemoveBetweenMarkers(ByVal value As String, ByVal openingMarker As String, ByVal closingMarker As String) As String
        Dim working As String = value
        Dim searchIndex As Integer = 0

        While True
            Dim start As Integer = working.IndexOf(openingMarker, searchIndex, StringComparison.OrdinalIgnoreCase)
            If start < 0 Then
                Exit While
            End If

            Dim endIndex As Integer = working.IndexOf(closingMarker, start + openingMarker.Length, StringComparison.OrdinalIgnoreCase)
            If endIndex < 0 Then
                Exit While
            End If

            Dim removeLength As Integer = endIndex + closingMarker.Length - start
            working = working.Remove(start, removeLength)
            ' Resuming at start works because the removal shifted the following text left onto
            ' that position, so back-to-back blocks are also removed.
            searchIndex = start
        End While

        Return working
    End Function

    Private Function RemoveHighlightMarkup(ByVal value As String) As String
        Return HighlightPattern.Replace(value, String.Empty)
    End Function

    ''' <summary>
    ''' Returns True when the tag is consumed. On False the caller emits the "[" as literal text.
    ''' The tag is trimmed and lowercased, so "[ B ]" counts as bold. Alignment tags set the class
    ''' for the whole paragraph, the last one winning; closing alignment tags are swallowed without
    ''' resetting it.
    ''' </summary>
    Private Function ProcessMarkupTag(ByVal tag As String, ByVal paragraph As StringBuilder, ByVal formattingStack As Stack(Of String), ByRef paragraphClass As String) As Boolean
        Select Case tag.Trim().ToLowerInvariant()
            Case "c"
                paragraphClass = "centered"
                Return True
            Case "/c"
                Return True
            Case "l"
                paragraphClass = "left"
                Return True
            Case "/l"
                Return True
            Case "r"
                paragraphClass = "right"
                Return True
            Case "/r"
                Return True
            Case "b"
                paragraph.Append("<b>")
                formattingStack.Push("b")
                Return True
            Case "/b"
                CloseFormattingTag("b", paragraph, formattingStack)
                Return True
            Case "i"
                paragraph.Append("<i>")
                formattingStack.Push("i")
                Return True
            Case "/i"
                CloseFormattingTag("i", paragraph, formattingStack)
                Return True
            Case "u"
                paragraph.Append("<span class='underline'>")
                formattingStack.Push("u")
                Return True
            Case "/u"
                CloseFormattingTag("u", paragraph, formattingStack)
                Return True
            Case "s"
                paragraph.Append("<del>")
                formattingStack.Push("s")
                Return True
            Case "/s"
                CloseFormattingTag("s", paragraph, formattingStack)
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Keeps the HTML well nested when tags close out of order: every tag above the target is
    ''' closed, then reopened afterwards. With "b" then "i" open, "[/b]" appends
    ''' "&lt;/i&gt;&lt;/b&gt;&lt;i&gt;" and leaves "i" open. A closing tag that is not open at all
    ''' closes and reopens everything, leaving the stack as it was.
    ''' </summary>
    Private Sub CloseFormattingTag(ByVal tag As String, ByVal paragraph As StringBuilder, ByVal formattingStack As Stack(Of String))
        ' A closing tag with nothing open is dropped silently.
        If formattingStack.Count = 0 Then
            Return
        End If

        If formattingStack.Peek().Equals(tag, StringComparison.OrdinalIgnoreCase) Then
            formattingStack.Pop()
            paragraph.Append(GetClosingHtmlTag(tag))
            Return
        End If

        Dim pendingTags As New List(Of String)()

        While formattingStack.Count > 0
            Dim current As String = formattingStack.Pop()
            paragraph.Append(GetClosingHtmlTag(current))

            If current.Equals(tag, StringComparison.OrdinalIgnoreCase) Then
                Exit While
            End If

            pendingTags.Add(current)
        End While

        ' Reopens in reverse pop order so the stack returns to its earlier nesting.
        For i As Integer = pendingTags.Count - 1 To 0 Step -1
            Dim reopenTag As String = pendingTags(i)
            paragraph.Append(GetOpeningHtmlTag(reopenTag))
            formattingStack.Push(reopenTag)
        Next
    End Sub

    Private Function GetOpeningHtmlTag(ByVal markupTag As String) As String
        Select Case markupTag.ToLowerInvariant()
            Case "b"
                Return "<b>"
            Case "i"
                Return "<i>"
            Case "u"
                Return "<span class='underline'>"
            Case "s"
                Return "<del>"
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Neither alignment nor open formatting carries over to the next line; unclosed tags are
    ''' closed by FinishParagraph.
    ''' </summary>
    Private Sub StartNewParagraph(ByVal output As StringBuilder, ByVal paragraph As StringBuilder, ByVal formattingStack As Stack(Of String), ByRef paragraphClass As String)
        FinishParagraph(output, paragraph, formattingStack, paragraphClass)
        paragraph.Clear()
        formattingStack.Clear()
        paragraphClass = DEFAULT_PARAGRAPH_CLASS
    End Sub

    ''' <summary>
    ''' Escapes the characters that would otherwise be read as HTML markup or break a double-quoted
    ''' attribute.
    ''' </summary>
    Private Sub AppendEscapedText(ByVal Paragraph As StringBuilder, ByVal character As Char)
        Select Case character
            Case "&"c
                Paragraph.Append("&amp;")

            Case "<"c
                Paragraph.Append("&lt;")

            Case ">"c
                Paragraph.Append("&gt;")

            Case """"c
                Paragraph.Append("&quot;")

            Case Else
                Paragraph.Append(character)

        End Select

    End Sub

    ''' <summary>
    ''' An empty paragraph writes nothing, even when an alignment was set.
    ''' </summary>
    Private Sub FinishParagraph(ByVal output As StringBuilder, ByVal paragraph As StringBuilder, ByVal formattingStack As Stack(Of String), ByVal paragraphClass As String)
        If paragraph.Length = 0 Then
            Return
        End If

        ' The stack enumerates from the most recently opened tag, so close in that order
        Dim suffix As New StringBuilder()
        For i As Integer = 0 To formattingStack.Count - 1
            suffix.Append(GetClosingHtmlTag(formattingStack(i)))
        Next

        Dim paragraphTag As String

        ' The class is compared case-insensitively, and anything not listed falls back to 'Para'.
        Select Case paragraphClass.ToLowerInvariant()
            Case "centered"
                paragraphTag = "<p class='centered'>"
            Case "right"
                paragraphTag = "<p class='right'>"
            Case "left"
                paragraphTag = "<p class='left'>"
            Case Else
                paragraphTag = "<p class='Para'>"
        End Select

        output.Append(paragraphTag)
        output.Append(paragraph.ToString())
        output.Append(suffix.ToString())
        output.Append("</p>")
        output.Append(Compat.modCompatGlobals.vbCrLf)
    End Sub

    ''' <summary>
    ''' Whitespace-only paragraphs count as empty, so blank lines make no &lt;p&gt;. Emitted tag
    ''' HTML does count, so a line holding only "[b]" still yields "&lt;b&gt;&lt;/b&gt;" in a
    ''' paragraph.
    ''' </summary>
    Private Function HasParagraphContent(ByVal paragraph As StringBuilder) As Boolean
        If paragraph.Length = 0 Then
            Return False
        End If

        Dim content As String = paragraph.ToString()
        For i As Integer = 0 To content.Length - 1
            If Not Char.IsWhiteSpace(content(i)) Then
                Return True
            End If
        Next

        Return False
    End Function

    Private Function GetClosingHtmlTag(ByVal markupTag As String) As String
        Select Case markupTag.ToLowerInvariant()
            Case "b"
                Return "</b>"
            Case "i"
                Return "</i>"
            Case "u"
                Return "</span>"
            Case "s"
                Return "</del>"
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' At each position the checks run in a fixed order: raw htm block first, then bracket tag,
    ''' then line break, then escaped text. Each branch advances index itself before continuing.
    ''' </summary>
    Private Function ConvertMarkup(ByVal strMarkup As String) As String
        Dim output As New StringBuilder()
        Dim paragraph As New StringBuilder()
        Dim formattingStack As New Stack(Of String)()
        Dim paragraphClass As String = DEFAULT_PARAGRAPH_CLASS

        Dim index As Integer = 0
        While index < strMarkup.Length
            Dim current As Char = strMarkup(index)

            ' Tried at every character, so "<htm" is recognised even in the middle of a word.
            If TryProcessHtmlBlock(strMarkup, index, output, paragraph, formattingStack, paragraphClass) Then
                Continue While
            End If

            If current = "["c Then
                ' The closing bracket may lie on a later line. For an unrecognised tag such as
                ' "[x]" only the "[" is written here, and the rest is then copied as ordinary
                ' text.
                Dim closeBracket As Integer = strMarkup.IndexOf("]"c, index + 1)
                If closeBracket >= 0 Then
                    Dim tag As String = strMarkup.Substring(index + 1, closeBracket - index - 1)
                    If ProcessMarkupTag(tag, paragraph, formattingStack, paragraphClass) Then
                        index = closeBracket + 1
                        Continue While
                    End If
                End If
            End If

            If current = Compat.modCompatGlobals.vbCr OrElse current = Compat.modCompatGlobals.vbLf Then
                ' CRLF counts as a single break, while a lone CR or LF each count as one; a second
                ' break in a row finds an empty paragraph.
                If current = Compat.modCompatGlobals.vbCr AndAlso index + 1 < strMarkup.Length AndAlso strMarkup(index + 1) = Compat.modCompatGlobals.vbLf Then
                    index += 1
                End If

                If HasParagraphContent(paragraph) Then
                    StartNewParagraph(output, paragraph, formattingStack, paragraphClass)
                Else
                    ' An empty line also discards any pending alignment: in "[c]" CRLF "Text", the
                    ' "[c]" adds no text, so "Text" gets class 'Para'.
                    paragraph.Clear()
                    formattingStack.Clear()
                    paragraphClass = DEFAULT_PARAGRAPH_CLASS
                End If

                index += 1
                Continue While
            End If

            AppendEscapedText(paragraph, current)
            index += 1
        End While

        ' Flushes the last paragraph when the text does not end in a line break.
        If HasParagraphContent(paragraph) Then
            FinishParagraph(output, paragraph, formattingStack, paragraphClass)
        End If

        Return output.ToString()
    End Function

    ''' <summary>
    ''' Appends the raw text between "&lt;htm" and "/htm&gt;" to the current paragraph without
    ''' escaping it or splitting it on line breaks, and moves index past the closer through ByRef.
    ''' Without a closer it returns False, and the "&lt;" is then escaped as "&amp;lt;".
    ''' </summary>
    Private Function TryProcessHtmlBlock(ByVal strMarkup As String, ByRef index As Integer, ByVal output As StringBuilder, ByVal paragraph As StringBuilder, ByVal formattingStack As Stack(Of String), ByRef paragraphClass As String) As Boolean
        Dim openingTag As String = "<htm"
        Dim closingTag As String = "/htm>"

        ' Stops the comparison from reading past the end of the string.
        If index + openingTag.Length > strMarkup.Length Then
            Return False
        End If

        If String.Compare(strMarkup, index, openingTag, 0, openingTag.Length, StringComparison.OrdinalIgnoreCase) <> 0 Then
            Return False
        End If

        Dim contentEnd As Integer = strMarkup.IndexOf(closingTag, index + openingTag.Length, StringComparison.OrdinalIgnoreCase)
        If contentEnd < 0 Then
            Return False
        End If

        Dim contentStart As Integer = index + openingTag.Length
        Dim contentLength As Integer = contentEnd - contentStart

        If contentLength > 0 Then
            paragraph.Append(strMarkup.Substring(contentStart, contentLength))
        End If

        index = contentEnd + closingTag.Length

        Return True
    End Function

    ''' <summary>
    ''' Handles a paragraph whose whole content is another &lt;p&gt; element, as raw htm blocks can
    ''' produce: "&lt;p class='Para'&gt;&lt;p&gt;x&lt;/p&gt;&lt;/p&gt;" becomes "&lt;p
    ''' class='Para'&gt;&lt;/p&gt;", then CRLF, then "&lt;p&gt;x&lt;/p&gt;". Singleline lets the
    ''' inner paragraph span lines, and the lazy match stops at its first "&lt;/p&gt;".
    ''' </summary>
    Private Function FixNestedParagraphs(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return value
        End If

        Return Regex.Replace(value, "(<p\b[^>]*>)\s*(<p\b[^>]*>.*?</p>)\s*</p>", "$1</p>" & Compat.modCompatGlobals.vbCrLf & "$2", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    End Function

End Class
End Namespace
