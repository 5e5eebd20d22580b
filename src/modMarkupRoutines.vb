Option Explicit On

Imports System.Drawing
Imports System.Text.RegularExpressions
Imports LibLorbeto.Compat
Imports LibLorbeto.Compat.modCompatGlobals
Imports LibLorbeto.Globals.modGlobals

Namespace LibLorbeto
Public Module modMarkupRoutines
    Const MaxHighlightCount As Integer = 9
    ''' <summary>
    ''' [hN] uses entry N-1, so [h1] is yellow. The tag number is not the RTF colour index.
    ''' </summary>
    Public HighlightColors() As Color = {Color.Yellow, Color.LightGreen, Color.Turquoise, Color.Pink, _
                                   Color.PaleGoldenrod, Color.LightSalmon, Color.LightSkyBlue}
    Dim HighlightsUsed As Integer = 0

    Public DebugPath As String = ""

    ''' <summary>Returns the Index if the color exists in the highlightcolors, otherwise returns 0
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Index 0 is also the first colour, so 0 can't be told apart from not found.</remarks>
    Public Function GetMarkupColorIndex(cRTF As clsRTF, ByVal Colour As System.Drawing.Color) As Integer

        For c As Integer = 0 To HighlightColors.Length - 1
            ' Comparing ToArgb lets a named colour match the same ARGB value built any other way.
            ' The result is 0-based, unlike [hN] numbers.
            If HighlightColors(c).ToArgb = Colour.ToArgb Then
                Return c
            End If
        Next
        Return 0

    End Function

    ''' <summary>
    ''' Example: "[c]Title[/c]" gives " \pard\qc Title \par\pard ".
    ''' </summary>
    Friend Function MarkupAlignmentToRTF(cRTF As clsRTF, ByVal strMarkup As String) As String
        'open tags [l][r][c] become \pard with the alignment, close tags become \par\pard

        If strMarkup.Contains("[r]") Then

            'when another command follows directly
            strMarkup = Replace(strMarkup, "[r]\", " \pard\qr\")
            'when text follows
            strMarkup = Replace(strMarkup, "[r]", " \pard\qr ")
        End If

        ' The form followed by "\" must run first. Otherwise "[l]\b" would become " \pard\ql \b"
        ' with a stray space.
        strMarkup = Replace(strMarkup, "[l]\", " \pard\ql\")
        strMarkup = Replace(strMarkup, "[l]", " \pard\ql ")
        strMarkup = Replace(strMarkup, "[c]\", " \pard\qc\")
        strMarkup = Replace(strMarkup, "[c]", " \pard\qc ")

        If strMarkup.Contains("[/r]") Then
            ' \s* also removes the spaces and line breaks before a close tag. In a .NET
            ' replacement string only $ is special, so the backslash is kept as written.
            strMarkup = Regex.Replace(strMarkup, "\s*\[/r\]\\", " \par\pard\")
            strMarkup = Regex.Replace(strMarkup, "\s*\[/r\]", " \par\pard ")
        End If

        strMarkup = Regex.Replace(strMarkup, "\s*\[/l\]\\", " \par\pard\")
        strMarkup = Regex.Replace(strMarkup, "\s*\[/l\]", " \par\pard ")

        strMarkup = Regex.Replace(strMarkup, "\s*\[/c\]\\", " \par\pard\")
        strMarkup = Regex.Replace(strMarkup, "\s*\[/c\]", " \par\pard ")
        Return strMarkup
    End Function

    ''' NOTE:  used only internally for other markup routines.
    ''' Changes [h1]..[/h1] up to [h9]..[/h9] to \highlight with the colour from HighlightColors.
    Friend Function MarkupHighlightToRTF(cRTF As clsRTF, ByVal strMarkup As String) As String
        HighlightsUsed = 0
        For intHighlight As Integer = 1 To MaxHighlightCount
            Dim strOpen As String = "[h" & intHighlight & "]"
            Dim strClose As String = "[/h" & intHighlight & "]"
            ' Both this check and the Replace below ignore case, so [H1] is converted too. A tag with
            ' no colour in HighlightColors is left as it is.
            If strMarkup.IndexOf(strOpen, IgnoreCase) >= 0 AndAlso intHighlight <= HighlightColors.Length Then
                Dim HighlightColour As Color = HighlightColors(intHighlight - 1)
                ' The colour must be in the table before its index is read. The index comes from
                ' the table, so with one colour already there, yellow becomes \highlight2. With no
                ' colortbl or fonttbl the index stays 0, and the tag becomes \highlight0, which
                ' means no highlight.
                strMarkup = modColourTable.EnsureColourInRTF(cRTF, strMarkup, HighlightColour)
                Dim ColourIndex As Integer = modColourTable.GetColourIndex(cRTF, strMarkup, HighlightColour)
                ' The space ends the control word, so the text after it isn't read as part of the
                ' word.
                Dim strRTFOpen As String = "\highlight" & ColourIndex & " "
                Dim strRTFClose As String = "\highlight0 "
                HighlightsUsed += 1
                strMarkup = Replace(strMarkup, strOpen, strRTFOpen, 1, -1, CompareMethod.Text)
                strMarkup = Replace(strMarkup, strClose, strRTFClose, 1, -1, CompareMethod.Text)
            End If
        Next
        Return strMarkup
    End Function

    ''' NOTE:  used only internally for other markup routines.
    Friend Function MarkupFontToRTF(cRTF As clsRTF, ByVal strMarkup As String, ByVal TagText As String) As String
        ' Example: "b" turns [b] into "\b\ " and [/b] into "\b0\ ".
        Return MarkupFontToRTF(cRTF, strMarkup, TagText, TagText, TagText & "0")
    End Function
    ''' NOTE:  used only internally for other markup routines.
    Friend Function MarkupFontToRTF(cRTF As clsRTF, ByVal strMarkup As String, ByVal TagText As String, ByVal RTFCode As String) As String
        Return MarkupFontToRTF(cRTF, strMarkup, TagText, RTFCode, RTFCode & "0")
    End Function
    ''' NOTE:  used only internally for other markup routines.
    Friend Function MarkupFontToRTF(cRTF As clsRTF, ByVal strMarkup As String, ByVal TagText As String, ByVal RTFOpenCode As String, ByVal RTFCloseCode As String) As String
        Dim strOpen As String = "[" & TagText & "]" '"[u]"
        Dim strClose As String = "[/" & TagText & "]" '"[/u]"
        Dim strRTFOpen As String = "\" & RTFOpenCode & "\ " '"\ul\ " 
        Dim strRTFClose As String = "\" & RTFCloseCode & "\ " '"\ulnone\ " 

        ' TagText & "]" matches both [x] and [/x], so either form starts the conversion.
        If strMarkup.IndexOf(TagText & "]", IgnoreCase) >= 0 Then
            ' Opening tags at the end with no closing tag after them are removed, not converted.
            strMarkup = RemoveOpenTagsFromEnd(cRTF, strMarkup, strOpen, strClose)
            strMarkup = Replace(strMarkup, strOpen, strRTFOpen)
            strMarkup = Replace(strMarkup, strClose, strRTFClose)

            'when another command follows directly, drop the space
            strMarkup = Replace(strMarkup, strRTFOpen & "\", strRTFOpen.Trim)
            strMarkup = Replace(strMarkup, strRTFClose & "\", strRTFClose.Trim)

        End If

        Return strMarkup
    End Function
    ''' NOTE:  used only internally for other markup routines.
    Friend Function RemoveOpenTagsFromEnd(cRTF As clsRTF, ByVal strMarkup As String, ByVal OpenTag As String, ByVal CloseTag As String) As String
        Dim Junk As Integer = 0
        Dim NewPosition As Integer
        'while the last OpenTag comes after the last CloseTag, remove it (at most 6 times)
        While strMarkup.LastIndexOf(OpenTag) > strMarkup.LastIndexOf(CloseTag)
            Junk += 1
            Try
                NewPosition = strMarkup.LastIndexOf(OpenTag)
                strMarkup = strMarkup.Substring(0, NewPosition) & _
                            strMarkup.Substring(NewPosition + OpenTag.Length)
            Catch ex As System.Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try
            If Junk > 5 Then Exit While
        End While
        Return strMarkup
    End Function
    ''' <summary>NOTE:  used only internally for other markup routines - does NOT escape
    ''' unsupportedMarkup tags like \par or \cell, etcetera.  This function takes something 
    ''' like "[i]abc[/i]" and changes to "&lt;i&gt;abc&lt;/i&gt;"</summary>
    Friend Function ReplaceMarkupTags(cRTF As clsRTF, ByVal strMarkup As String, ByVal TagLetterOnly As String, ByVal HTMLEquivString As String) As String
        Dim strOpenTag As String = "[" & TagLetterOnly & "]"
        Dim strCloseTag As String = "[/" & TagLetterOnly & "]"
        Dim strHTMLOpen As String = "<" & HTMLEquivString & ">"
        Dim strHTMLClose As String = "</" & HTMLEquivString & ">"
        ReplaceMarkupTags = Replace(strMarkup, strOpenTag, strHTMLOpen, 1, -1, CompareMethod.Text)
        ReplaceMarkupTags = Replace(ReplaceMarkupTags, strCloseTag, strHTMLClose, 1, -1, CompareMethod.Text)
        'remove empty tag pairs
        ReplaceMarkupTags = Replace(ReplaceMarkupTags, strHTMLOpen & strHTMLClose, "", 1, -1, CompareMethod.Text)
        ReplaceMarkupTags = Replace(ReplaceMarkupTags, strHTMLOpen & vbCrLf & strHTMLClose, "", 1, -1, CompareMethod.Text)
        ReplaceMarkupTags = Replace(ReplaceMarkupTags, strHTMLOpen & vbLf & strHTMLClose, "", 1, -1, CompareMethod.Text)
    End Function
    ''' <summary>NOTE:  does NOT escape unsupportedMarkup tags like \par or \cell, etcetera. </summary>
    Friend Function ReplaceMarkupTags(cRTF As clsRTF, ByVal strMarkup As String, ByVal TagLetterOnly As String, ByVal HTMLOpenTag As String, ByVal HTMLCloseTag As String) As String
        Dim strOpenTag As String = "[" & TagLetterOnly & "]"
        Dim strCloseTag As String = "[/" & TagLetterOnly & "]"
        Dim strHTMLOpen As String = "<" & HTMLOpenTag & ">"
        Dim strHTMLClose As String = "</" & HTMLCloseTag & ">"

        'move line breaks before close tags to after them
        ReplaceMarkupTags = Replace(strMarkup, vbCrLf & strCloseTag, strCloseTag & vbCrLf)
        ReplaceMarkupTags = Replace(ReplaceMarkupTags, vbLf & strCloseTag, strCloseTag & vbLf)
        ReplaceMarkupTags = Replace(ReplaceMarkupTags, strOpenTag, strHTMLOpen, 1, -1, CompareMethod.Text)
        ' The close tag is built from HTMLCloseTag alone, so the open tag can carry attributes
        ' that the close tag must not.
        ReplaceMarkupTags = Replace(ReplaceMarkupTags, strCloseTag, "</" & HTMLCloseTag & ">", 1, -1, CompareMethod.Text)

        'remove empty tag pairs
        ReplaceMarkupTags = Replace(ReplaceMarkupTags, strHTMLOpen & strHTMLClose, "", 1, -1, CompareMethod.Text)
        ReplaceMarkupTags = Replace(ReplaceMarkupTags, strHTMLOpen & vbCrLf & strHTMLClose, "", 1, -1, CompareMethod.Text)
        ReplaceMarkupTags = Replace(ReplaceMarkupTags, strHTMLOpen & vbLf & strHTMLClose, "", 1, -1, CompareMethod.Text)
    End Function
    ''' Moves line feeds that stand before the Tag to after it (at most 5 passes).
    Public Function TidyMarkupTagFormatting(cRTF As clsRTF, ByVal NewStr As String, ByVal Tag As String) As String
        Dim Index As Integer = 0
        ' Each pass moves the tag past one line feed, so "x\n\n[/b]" takes two passes to become
        ' "x[/b]\n\n". Any line feeds beyond five stay before the tag.
        While NewStr.Contains(vbLf & Tag)
            NewStr = Replace(NewStr, vbLf & Tag, Tag & vbLf)
            Index += 1
            If Index >= 5 Then Exit While
        End While
        Return NewStr
    End Function
    Public Function StripMarkupHighlighting(cRTF As clsRTF, ByVal strMarkup As String) As String
        ' Only a lower-case h matches, with any tag number, for example [/h12].
        Return Regex.Replace(strMarkup, "\[\/*h[0-9]+\]", "")
    End Function
    Public Function StripMarkupAlignment(cRTF As clsRTF, ByVal strMarkup As String) As String
        Return Regex.Replace(strMarkup, "\[\/*[r|c|l]\]", "")
    End Function

    Public Function StripTags(cRTF As clsRTF, ByVal strMarkup As String, ByVal OpenTag As String, ByVal CloseTag As String) As String
        ' Every occurrence is removed, paired or not, and case must match exactly.
        strMarkup = Replace(strMarkup, OpenTag, "")
        strMarkup = Replace(strMarkup, CloseTag, "")
        Return strMarkup
    End Function

    Public Function HTMLToMarkupNew(ByVal strHTML As String) As String
        Try
            ' Extract <body>...</body> contents if present
            Dim mtchBodyTag As Match = Regex.Match(strHTML, "<body\b[^>]*>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim mtchBodyClose As Match = Regex.Match(strHTML, "</body\s*>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim strBodyContent As String
            If mtchBodyTag.Success AndAlso mtchBodyClose.Success AndAlso mtchBodyClose.Index > mtchBodyTag.Index Then
                strBodyContent = strHTML.Substring(mtchBodyTag.Index + mtchBodyTag.Length, mtchBodyClose.Index - (mtchBodyTag.Index + mtchBodyTag.Length))
            Else
                strBodyContent = strHTML
            End If

            ' Replace carriage return/line feed characters: in running text a line break is a space,
            ' and between two tags it is dropped.
            strBodyContent = Regex.Replace(strBodyContent, "(?<=[^>\r\n])[\r\n]+|[\r\n]+(?=[^<\r\n])", " ")
            strBodyContent = Replace(strBodyContent, vbCr, "")
            strBodyContent = Replace(strBodyContent, vbLf, "")

            ' Entities are decoded once the tags are stripped, so an escaped "<" in the text stays text.
            Dim strDecoded As String = strBodyContent

            Dim aryHTML() As String = Regex.Split(strDecoded, "(?=</p\s*>)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim tmpHTML As String
            Dim addMatch As Match
            For intTimes As Integer = 0 To aryHTML.Length - 1
                tmpHTML = aryHTML(intTimes)
                addMatch = Regex.Match(tmpHTML, "<p\b", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                'paragraphs with a text-align style get alignment markup tags
                If addMatch.Success Then
                    tmpHTML = HTMAlignConvert(tmpHTML, "center", "c")
                    tmpHTML = HTMAlignConvert(tmpHTML, "left", "l")
                    tmpHTML = HTMAlignConvert(tmpHTML, "right", "r")
                    aryHTML(intTimes) = tmpHTML
                End If
            Next

            strDecoded = String.Join(vbCrLf, aryHTML)
            ' Convert known HTML4 tags to markup tags, after the split on </p> that they turn into line breaks
            strDecoded = ConvertKnownHTMLTagsToMarkup(strDecoded)
            ' Replace <br/> with linefeeds
            strDecoded = Regex.Replace(strDecoded, "<br\s*/?>", vbCrLf, RegexOptions.IgnoreCase Or RegexOptions.Singleline)

            ' Replace </p> with linefeeds so HTML can be viewed, also </div>, </li>
            strDecoded = Regex.Replace(strDecoded, "</p\s*>", vbCrLf, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            strDecoded = Regex.Replace(strDecoded, "</div\s*>", vbCrLf, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            strDecoded = Regex.Replace(strDecoded, "</li\s*>", vbCrLf, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            strDecoded = cHTML.StripHTMLF(strDecoded)
            strDecoded = System.Web.HttpUtility.HtmlDecode(strDecoded)
            strDecoded = cText.EatJunkFromBothEnds(strDecoded)
            'replace excessive carriage returns
            While strDecoded.Contains(vbCrLf & vbCrLf)
                strDecoded = Replace(strDecoded, vbCrLf & vbCrLf, vbCrLf)
            End While

            Return strDecoded

        Catch ex As Exception
            ' On failure the unconverted input is returned, tags and all.
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

        ' Return the same string that was passed in
        Return strHTML
    End Function


    Public Function ConvertKnownHTMLTagsToMarkup(ByVal strDecoded As String) As String
        Try
            ' Convert known HTML tags to markup tags
            Dim MarkupTags As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
             {"i", "[i]"},
             {"em", "[i]"},
             {"b", "[b]"},
             {"strong", "[b]"},
             {"u", "[u]"},
             {"s", "[s]"},
             {"strike", "[s]"},
             {"del", "[s]"},
             {"mark", "[h1]"}
            }
            For Each Tag In MarkupTags
                ' \b stops <b> from matching <br> or <body>, <s> from <span> or <strong>, <i> from
                ' <img>, and <u> from <ul>. Attributes are dropped. <mark> becomes [h1], the first
                ' highlight colour.
                strDecoded = Regex.Replace(strDecoded, "<" & Tag.Key & "\b[^>]*>", Tag.Value, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                strDecoded = Regex.Replace(strDecoded, "</" & Tag.Key & "\s*>", Tag.Value.Replace("[", "[/"), RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Next

            ' Replace <br/>, </p>, </div> and </li> with linefeeds
            strDecoded = Regex.Replace(strDecoded, "<br\s*/?>", vbCrLf, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            strDecoded = Regex.Replace(strDecoded, "</p\s*>", vbCrLf, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            strDecoded = Regex.Replace(strDecoded, "</div\s*>", vbCrLf, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            strDecoded = Regex.Replace(strDecoded, "</li\s*>", vbCrLf, RegexOptions.IgnoreCase Or RegexOptions.Singleline)

            Return If(strDecoded, "") ' Ensures that if strDecoded is Nothing, an empty string is returned


        Catch ex As Exception
            ' A Nothing input makes Regex.Replace throw, so it ends here and returns an empty
            ' string. Other failures return the text as converted so far.
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

        ' Return the same string that was passed in
        Return If(strDecoded, "")
    End Function

    Private Function HTMAlignConvert(ByVal strHTM As String, ByVal HTMFormatting As String, ByVal MarkupLetter As String) As String
        ' Only "text-align:" with no space after the colon matches, and only its first occurrence
        ' in the chunk. The closing markup tag goes at the end of the chunk.
        If strHTM.IndexOf("text-align:" & HTMFormatting, IgnoreCase) >= 0 Then
            strHTM = cText.ReplaceFirst(strHTM, "text-align:" & HTMFormatting, ">[" & MarkupLetter & "]<")
            strHTM = strHTM & "[/" & MarkupLetter & "]"
        End If
        Return strHTM
    End Function


End Module
End Namespace
